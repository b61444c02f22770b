' Stand-in for UpdateBaze.exe and Fakturiranje.exe, other programs that can't be had; both
' projects build this file into stubs/bin. It appends one line, its own name and the
' arguments it got, to stubs.log in the temporary folder (TMPDIR, else /tmp), and exits 0.
Module Program
    Sub Main(ByVal args As String())
        IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetTempPath(), "stubs.log"), AppDomain.CurrentDomain.FriendlyName & " " & String.Join(" ", args) & vbLf)
    End Sub
End Module
