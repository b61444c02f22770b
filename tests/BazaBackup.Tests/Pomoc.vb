' The tests run the program and share its temporary folders: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Pomoc
    Public ReadOnly Korijen As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../.."))
    Public ReadOnly Stubovi As String = Path.Combine(Korijen, "stubs", "bin")

    ' A new folder of the test's own, on the file system of "/", where the program keeps its temporary folders.
    Public Function NovaMapa(ByVal naziv As String) As String
        Dim mapa As String = Path.Combine("/BazaBackupTest", naziv)
        If Directory.Exists(mapa) Then Directory.Delete(mapa, True)
        Directory.CreateDirectory(mapa)
        Return mapa
    End Function

    ' Starts the program as the README does; HOME and TMPDIR (where the stand-ins log) point at the test's folder.
    Public Function Zapocni(ByVal argument As String, ByVal mapa As String) As Process
        Dim info As New ProcessStartInfo("mono") With {.UseShellExecute = False}
        info.ArgumentList.Add(Path.Combine(Korijen, "src/bin/Debug/net48/BazaBackup.exe"))
        info.ArgumentList.Add(argument)
        info.Environment("MONO_IOMAP") = "all"
        info.Environment("HOME") = mapa
        info.Environment("TMPDIR") = mapa
        Return Process.Start(info)
    End Function

    ' Runs the program until it ends by itself, else ends it after the given time.
    Public Function Pokreni(ByVal argument As String, ByVal mapa As String, Optional ByVal milisekundi As Integer = 60000) As Process
        Dim proces As Process = Zapocni(argument, mapa)
        If Not proces.WaitForExit(milisekundi) Then
            proces.Kill(True)
            proces.WaitForExit()
        End If
        Return proces
    End Function

    ' Unpacks a plain .lzma file with xz, as another program would.
    Public Function Xz(ByVal datoteka As String) As Byte()
        Dim info As New ProcessStartInfo("xz", "--format=lzma -dc " & datoteka) With {.RedirectStandardOutput = True}
        Using proces As Process = Process.Start(info), izlaz As New MemoryStream()
            proces.StandardOutput.BaseStream.CopyTo(izlaz)
            proces.WaitForExit()
            Assert.Equal(0, proces.ExitCode)
            Return izlaz.ToArray()
        End Using
    End Function

    Public Function Podatci() As Byte()
        Return Enumerable.Range(0, 300000).Select(Function(i) CByte((i Mod 1000) * (i \ 1000) Mod 251)).ToArray()
    End Function
End Module
