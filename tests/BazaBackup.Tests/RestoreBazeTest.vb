Public Class RestoreBazeTest
    <Fact>
    Public Sub Restore_iz_7z_i_zip_vraca_datoteku_i_pokrece_UpdateBaze_i_Fakturiranje()
        For Each nastavak As String In {".7z", ".zip"}
            Dim mapa As String = NovaMapa("RestoreBaze" & nastavak)
            Dim baza As String = Path.Combine(mapa, "Baza.db")
            File.WriteAllBytes(baza, Podatci())
            Assert.Equal(0, Pokreni("1*" & baza & "*" & mapa & "/Backup" & nastavak & "*7", mapa).ExitCode)

            ' A folder that is missing, with a space in its name, written as <SPACE>.
            Assert.Equal(0, Pokreni("0*" & mapa & "/Backup" & nastavak & "*" & mapa & "/Nova<SPACE>baza/Baza.db*7*0*" & Stubovi, mapa).ExitCode)

            Assert.Equal(Podatci(), File.ReadAllBytes(mapa & "/Nova baza/Baza.db"))
            Dim log As String = File.ReadAllText(Path.Combine(mapa, "stubs.log"))
            Assert.Contains("UpdateBaze.exe UPDATE*0*7*" & mapa & "/Nova<SPACE>baza" & vbLf, log)
            Assert.Contains("Fakturiranje.exe", log)
        Next
    End Sub

    <Fact>
    Public Sub Restore_iz_ostecenog_backupa_javlja_gresku_i_cuva_staru_bazu()
        For Each nastavak As String In {".7z", ".zip"}
            Dim mapa As String = NovaMapa("OstecenBackup" & nastavak)
            Dim baza As String = Path.Combine(mapa, "Baza.db")
            Dim backup As String = mapa & "/Backup" & nastavak
            File.WriteAllBytes(baza, Podatci())
            Assert.Equal(0, Pokreni("1*" & baza & "*" & backup & "*7", mapa).ExitCode)
            ' A backup with a block of zeros in its middle, as from a bad sector.
            Dim bajtovi As Byte() = File.ReadAllBytes(backup)
            Array.Clear(bajtovi, bajtovi.Length \ 2, 512)
            File.WriteAllBytes(backup, bajtovi)
            File.WriteAllText(baza, "stara baza")

            ' The program then waits on its error box: the test ends it.
            Assert.NotEqual(0, Pokreni("0*" & backup & "*" & baza & "*7*0*" & Stubovi, mapa, 20000).ExitCode)

            Assert.Equal("stara baza", File.ReadAllText(baza))
            Assert.False(File.Exists(Path.Combine(mapa, "stubs.log")))
        Next
    End Sub
End Class
