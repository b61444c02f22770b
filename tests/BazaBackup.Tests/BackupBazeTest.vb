''' <summary>
''' Runs the program twice on a 300,000-byte Baza.db with a backup argument starting 1 and checks
''' that the target's extension picks the format: Baza.7z must unpack with xz as plain LZMA and
''' Baza.zip as a gzip stream, each back to the original bytes.
''' </summary>
Public Class BackupBazeTest
    <Fact>
    Public Sub Backup_u_7z_je_LZMA_a_u_zip_je_gzip_datoteke()
        Dim mapa As String = NovaMapa("BackupBaze")
        Dim baza As String = Path.Combine(mapa, "Baza.db")
        File.WriteAllBytes(baza, Podatci())

        Assert.Equal(0, Pokreni("1*" & baza & "*" & mapa & "/Baza.7z*1", mapa).ExitCode)
        Assert.Equal(Podatci(), Xz(mapa & "/Baza.7z"))

        Assert.Equal(0, Pokreni("1*" & baza & "*" & mapa & "/Baza.zip*1", mapa).ExitCode)
        Using gzip As New Compression.GZipStream(File.OpenRead(mapa & "/Baza.zip"), Compression.CompressionMode.Decompress), izlaz As New MemoryStream()
            gzip.CopyTo(izlaz)
            Assert.Equal(Podatci(), izlaz.ToArray())
        End Using
    End Sub
End Class
