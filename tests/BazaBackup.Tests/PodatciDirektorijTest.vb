''' <summary>
''' Tests the program's whole-folder modes, where an argument starting 3 packs a data folder into an
''' archive and one starting 2 unpacks it over another folder, with the stubs folder as the last
''' field. Each test builds its own source tree and old folder, then compares trees through Stablo
''' as sorted relative-path:content lines. The cases are a round trip through .7z and .zip, a run
''' with no argument, a restore refused for a missing file, and a backup held back while
''' Fakturiranje runs.
''' </summary>
Public Class PodatciDirektorijTest
    ' A data folder of the test's own, with the three files that a restore looks for and a subfolder.
    Private Shared Function NoviPodatci(ByVal mapa As String, Optional ByVal datoteke As String() = Nothing) As String
        Dim podatci As String = Path.Combine(mapa, "DrabeRauriranje")
        Directory.CreateDirectory(Path.Combine(podatci, "Slike"))
        ' A caller's list replaces the default four, and Slike/logo.png lands inside the Slike
        ' folder made above, which must exist before the file is written.
        For Each naziv As String In If(datoteke, {"Baza.db", "FakturiranjeLog.db", "Jezici.sqlite", "Slike/logo.png"})
            File.WriteAllText(Path.Combine(podatci, naziv), naziv & " " & mapa)
        Next
        Return podatci
    End Function

    ' A data folder that a restore replaces.
    Private Shared Function StariPodatci(ByVal mapa As String) As String
        Dim podatci As String = Path.Combine(mapa, "Podatci", "DrabeRauriranje")
        Directory.CreateDirectory(podatci)
        File.WriteAllText(Path.Combine(podatci, "stari.txt"), "stari")
        Return podatci
    End Function

    Private Shared Function Stablo(ByVal mapa As String) As String()
        ' All paths share the root mapa, so sorting full paths orders them as their relative
        ' paths, which gives equal arrays for equal trees.
        Return Directory.GetFiles(mapa, "*", SearchOption.AllDirectories).OrderBy(Function(f) f).
            Select(Function(f) Path.GetRelativePath(mapa, f) & ":" & File.ReadAllText(f)).ToArray()
    End Function

    <Fact>
    Public Sub Backup_u_7z_i_zip_pa_restore_vraca_stablo_i_cuva_stari_direktorij()
        ' The program's temporary folder (SpecialFolder.InternetCache is empty under Mono), as on a new machine.
        If Directory.Exists("/DRABERAURIRANJE") Then Directory.Delete("/DRABERAURIRANJE", True)
        For Each nastavak As String In {".7z", ".zip"}
            Dim mapa As String = NovaMapa("Podatci" & nastavak)
            Dim izvor As String = NoviPodatci(mapa)
            Dim backup As String = mapa & "/Backup" & nastavak
            Assert.Equal(0, Pokreni("3*" & izvor & "*" & backup & "*" & Stubovi, mapa).ExitCode)

            Dim podatci As String = StariPodatci(mapa)
            Assert.Equal(0, Pokreni("2*" & backup & "*" & podatci & "*0*" & Stubovi, mapa).ExitCode)

            Assert.Equal(Stablo(izvor), Stablo(podatci))
            ' Exactly one Backup_ folder must hold the replaced data, so the old folder is moved
            ' aside once rather than deleted.
            Dim stari As String = Assert.Single(Directory.GetDirectories(Path.Combine(mapa, "Podatci"), "Backup_*"))
            Assert.Matches("^Backup_\d\d_\d\d_\d{4}_\d\d_\d\d$", Path.GetFileName(stari))
            Assert.Equal({"stari.txt:stari"}, Stablo(stari))
            Assert.Contains("UpdateBaze.exe RESTORE*" & podatci & vbLf, File.ReadAllText(Path.Combine(mapa, "stubs.log")))
        Next
    End Sub

    <Fact>
    Public Sub Bez_argumenta_sprema_zadani_direktorij_na_Desktop()
        Dim mapa As String = NovaMapa("BezArgumenta")
        Dim drabera As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Drabera d.o.o.")
        Try
            Dim izvor As String = NoviPodatci(drabera)
            Assert.Equal(0, Pokreni("", mapa).ExitCode)

            Dim backup As String = Assert.Single(Directory.GetFiles(Path.Combine(mapa, "Desktop"), "DrabeRauriranje_*.7z"))
            ' The .7z is a plain LZMA stream whose content is a zip archive, so xz unpacks it
            ' before it is extracted.
            File.WriteAllBytes(mapa & "/Backup.zip", Xz(backup))
            Compression.ZipFile.ExtractToDirectory(mapa & "/Backup.zip", mapa & "/Raspakirano")
            Assert.Equal(Stablo(izvor), Stablo(mapa & "/Raspakirano/DrabeRauriranje"))
        Finally
            Directory.Delete(drabera, True)
        End Try
    End Sub

    <Fact>
    Public Sub Restore_arhive_bez_Jezici_sqlite_ne_mijenja_direktorij()
        Dim mapa As String = NovaMapa("NeispravanBackup")
        Dim izvor As String = NoviPodatci(mapa, {"Baza.db", "FakturiranjeLog.db"})
        ' includeBaseDirectory True puts DrabeRauriranje at the archive's root, as in the
        ' program's own backups.
        Compression.ZipFile.CreateFromDirectory(izvor, mapa & "/Backup.zip", Compression.CompressionLevel.Optimal, True)
        Dim podatci As String = StariPodatci(mapa)

        ' The program then waits on its message box: the test ends it.
        Assert.NotEqual(0, Pokreni("2*" & mapa & "/Backup.zip*" & podatci & "*0*" & Stubovi, mapa, 20000).ExitCode)

        Assert.Equal({"stari.txt:stari"}, Stablo(podatci))
        ' No Backup_ folder means the missing Jezici.sqlite is found before the old folder is
        ' moved aside.
        Assert.Empty(Directory.GetDirectories(Path.Combine(mapa, "Podatci"), "Backup_*"))
    End Sub

    <Fact>
    Public Sub Backup_ceka_dok_radi_Fakturiranje()
        Dim mapa As String = NovaMapa("Cekanje")
        Dim izvor As String = NoviPodatci(mapa)
        Dim backup As String = mapa & "/Backup.zip"
        File.Copy("/bin/sleep", mapa & "/Fakturiranje")
        Dim fakturiranje As Process = Process.Start(mapa & "/Fakturiranje", "600")
        Dim program As Process = Zapocni("3*" & izvor & "*" & backup & "*" & Stubovi, mapa)
        Try
            ' The backup file must not appear while the process named Fakturiranje runs, and it
            ' must appear within 60 seconds once that process is killed.
            Threading.Thread.Sleep(12000)
            Assert.False(File.Exists(backup))
        Finally
            fakturiranje.Kill()
        End Try
        Assert.True(program.WaitForExit(60000))
        Assert.True(File.Exists(backup))
    End Sub
End Class
