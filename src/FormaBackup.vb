''' <summary>
''' A Windows Forms progress window that backs up or restores data files, with the job chosen by
''' command-line arguments parsed in MainSub, which the Shown event queues to run once the form is
''' visible. MainSub sets Radnja and the path fields. Modes 0 and 1 start a background worker at
''' once. Modes 2 and 3 first poll through a timer until no process whose name matches the checked
''' text is running, and then start the directory worker. Each DoWork handler reports success only
''' through daljeBackground, which the shared RunWorkerCompleted handlers read. Every ending path
''' enables Timer1, whose tick closes the form.
''' </summary>
Public Class FormaBackup
    ''' <summary>
    ''' Mode code taken from the first '*' field: 0 restores a single file, 1 backs up a single
    ''' file, 2 restores the whole data directory and 3 backs it up; the form reads it again in
    ''' MainSub and in the waiting timer.
    ''' </summary>
    Public Property Radnja As Byte

    ''' <summary>
    ''' Number passed as the third field of the UPDATE argument string given to the update
    ''' executable after a single-file restore; it is -1 when the program runs with no arguments.
    ''' </summary>
    Private IDFirme As Integer
    Private strFileIN As String
    Private strFileOUT As String
    Private UACEnabled As Boolean
    ''' <summary>
    ''' May be a folder or a full path ending in the executable name; the update launches and the
    ''' completion handler handle both shapes.
    ''' </summary>
    Private strUpdateBazePath As String
    ''' <summary>
    ''' Success flag written at the end of each DoWork handler and read by the RunWorkerCompleted
    ''' handlers; it stays False (its default) when a worker leaves early.
    ''' </summary>
    Private daljeBackground As Boolean
    ''' <summary>
    ''' Scratch folder under the Internet cache, created in MainSub and used for temporary archives
    ''' and extraction.
    ''' </summary>
    Private _SeljenjeDirektorij As String
    ''' <summary>
    ''' Root of the data directory that modes 2 and 3 archive or replace as a whole.
    ''' </summary>
    Private _PodatciDirektorij As String

    ''' <summary>
    ''' Decodes the arguments into fields, makes sure the output folder exists, and then starts the
    ''' matching worker or the waiting timer; it runs on the UI thread through the BeginInvoke in
    ''' the Shown handler.
    ''' </summary>
    Public Sub MainSub()
        Dim strArguments As String = String.Empty
        Dim sbArguments As New System.Text.StringBuilder

        ' Arguments are joined with no separator, so the '*' characters alone split fields, and
        ' "<SPACE>" turns back into a real space; for example the args "1*C:\My<SPACE>Data\a.db"
        ' and "*D:\b.zip*5" become "1*C:\My Data\a.db*D:\b.zip*5".
        For Each argument As String In My.Application.CommandLineArgs
            If argument.Length > 0 Then
                sbArguments.Append(argument.Replace("<SPACE>", " "))
            End If
        Next
        strArguments = sbArguments.ToString()

        ' Created up front because both directory workers write temporary archives here without
        ' checking for it.
        _SeljenjeDirektorij = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache) & "\DRABERAURIRANJE"
        If Not IO.Directory.Exists(_SeljenjeDirektorij) Then
            IO.Directory.CreateDirectory(_SeljenjeDirektorij)
        End If

        ' With no arguments the program falls back to mode 3: it packs the common application data
        ' folder into a .7z on the desktop, named with a day_month_year__hour_minute stamp. If
        ' that folder is missing it returns quietly and starts no worker.
        If strArguments.Length = 0 Then
            Radnja = 3

            strFileIN = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            Dim strDateTime As String = Format(Now(), "dd_MM_yyyy__HH_mm")
            strFileOUT = Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\DrabeRauriranje_" & strDateTime & ".7z"
            _PodatciDirektorij = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Drabera d.o.o.\DrabeRauriranje"
            IDFirme = -1


            If Not IO.Directory.Exists(_PodatciDirektorij) Then
                Return
            End If

            strArguments = "3*" & _PodatciDirektorij & "*" & strFileOUT

        Else
            ' CByte throws if the first field is not numeric. Only codes 0–3 fill any fields
            ' below, and each case indexes Split results directly, so a string with too few '*'
            ' fields throws IndexOutOfRangeException.
            Radnja = CByte(strArguments.Split("*".ToCharArray())(0))
            Select Case Radnja
                Case 0
                    'seljenje sve
                    'argument = 0 * file ulaz * file Izlaz * IDFirme * UACEnabled * UpdateBazePath
                    strFileIN = strArguments.Split("*".ToCharArray())(1)
                    strFileOUT = strArguments.Split("*".ToCharArray())(2)
                    IDFirme = CInt(strArguments.Split("*".ToCharArray())(3))
                    ' Only the exact text "0" means False; any other value, empty text included,
                    ' sets True.
                    If strArguments.Split("*".ToCharArray())(4) = "0" Then
                        UACEnabled = False
                    Else
                        UACEnabled = True

                    End If
                    strUpdateBazePath = strArguments.Split("*".ToCharArray())(5)
                Case 1
                    'argument = 1 * file ulaz * file Izlaz * IDFirme
                    strFileIN = strArguments.Split("*".ToCharArray())(1)
                    strFileOUT = strArguments.Split("*".ToCharArray())(2)
                    IDFirme = CInt(strArguments.Split("*".ToCharArray())(3))
                Case 2
                    'seljenje podataka
                    'argument = 2 * File Ulaza   *Folder Izlaza * UACEnabled*  UpdatePath
                    strFileIN = strArguments.Split("*".ToCharArray())(1)
                    _PodatciDirektorij = strArguments.Split("*".ToCharArray())(2)
                    If strArguments.Split("*".ToCharArray())(3) = "0" Then
                        UACEnabled = False
                    Else
                        UACEnabled = True
                    End If
                    strUpdateBazePath = strArguments.Split("*".ToCharArray())(4)
                Case 3
                    'seljenje podataka
                    _PodatciDirektorij = strArguments.Split("*".ToCharArray())(1)
                    strFileOUT = strArguments.Split("*".ToCharArray())(2)
                    strUpdateBazePath = strArguments.Split("*".ToCharArray())(3)
            End Select
        End If

        ' Mode 2 never sets strFileOUT, so it is skipped here; GetParent would fail on a null
        ' path.
        If Radnja <> 2 Then
            If Not IO.Directory.GetParent(strFileOUT).Exists Then
                IO.Directory.GetParent(strFileOUT).Create()
            End If
        End If


        ' Modes 2 and 3 do not start a worker directly. They enable the timer, which starts the
        ' directory worker only once no matching process is found.
        Select Case Radnja
            Case 0
                BackgroundWorkerRestore.RunWorkerAsync()
            Case 1
                BackgroundWorkerBackup.RunWorkerAsync()
            Case 2
                lbOpis.Text = "Pripremam..."
                Application.DoEvents()
                timerCekanjeFakturiranje.Enabled = True
            Case 3
                lbOpis.Text = "Pripremam..."
                Application.DoEvents()
                timerCekanjeFakturiranje.Enabled = True

        End Select


    End Sub


    ''' <summary>
    ''' Packs a folder tree into nested archives. Each subfolder is zipped on its own into a .zip
    ''' beside a fresh same-named working folder, and that .zip is added to the parent archive with
    ''' entry comment "dir". Plain files are added uncompressed with comment "file".
    ''' RaspakirajDirektorij relies on these two comments to rebuild the tree. The last flag swaps
    ''' the two database files for the copies next to strFileIN; the recursive calls pass False, so
    ''' only the top folder gets this swap.
    ''' </summary>
    Private Function ZapakirajDirektorij(ByVal strDirektorijIn As String, ByVal strRadniDirektorij As String, ByVal Storer As IO.Compression.ZipStorer, ByVal JeZip As Boolean, _JE_TRENUTNA_BAZA_DIREKTORIJ As Boolean) As Boolean
        Dim izadir As New IO.DirectoryInfo(strDirektorijIn)
        Dim izafil As IO.FileInfo
        Dim DirektorijiPunjenje() As String = System.IO.Directory.GetDirectories(strDirektorijIn)
        If DirektorijiPunjenje.Length > 0 Then
            For b = 0 To DirektorijiPunjenje.Length - 1 Step 1
                izadir = New IO.DirectoryInfo(DirektorijiPunjenje(b))
                ' The working subfolder is deleted and recreated so leftovers from an earlier run
                ' do not end up in the nested archive.
                If System.IO.Directory.Exists(strRadniDirektorij & "/" & izadir.Name) Then
                    IO.Directory.Delete(strRadniDirektorij & "/" & izadir.Name, True)
                End If
                System.IO.Directory.CreateDirectory(strRadniDirektorij & "/" & izadir.Name)

                Dim ZIP_IN As String = strRadniDirektorij & "/" & izadir.Name & ".zip"
                Dim ZIP_OUT As String = izadir.Name
                Dim DirStorer As IO.Compression.ZipStorer = IO.Compression.ZipStorer.Create(ZIP_IN, "dir")
                ZapakirajDirektorij(DirektorijiPunjenje(b), strRadniDirektorij & "/" & izadir.Name, DirStorer, JeZip, False)

                ' The child archive must be closed before AddFile reads it; otherwise its central
                ' directory has not been written and the nested .zip is incomplete.
                DirStorer.Close()
                If JeZip Then
                    Storer.AddFile(System.IO.Compression.ZipStorer.Compression.Deflate, ZIP_IN, ZIP_OUT, "dir")
                Else
                    Storer.AddFile(System.IO.Compression.ZipStorer.Compression.Store, ZIP_IN, ZIP_OUT, "dir")
                End If

            Next
        End If
        Dim DatotekeVrati() As String = IO.Directory.GetFiles(strDirektorijIn)
        If DatotekeVrati.Length > 0 Then
            For b = 0 To DatotekeVrati.Length - 1 Step 1
                izafil = New IO.FileInfo(DatotekeVrati(b))
                If (_JE_TRENUTNA_BAZA_DIREKTORIJ = True) AndAlso (izafil.Name = "Baza.db" Or izafil.Name = "Jezici.sqlite") Then
                    Storer.AddFile(System.IO.Compression.ZipStorer.Compression.Store, System.IO.Path.GetDirectoryName(strFileIN) & "/" & izafil.Name, izafil.Name, "file")
                Else
                    Storer.AddFile(System.IO.Compression.ZipStorer.Compression.Store, DatotekeVrati(b), izafil.Name, "file")
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Archives the whole data directory. A .zip target is written directly with Optimal
    ''' compression. Any other extension first gets an uncompressed zip in the scratch folder, and
    ''' that zip is then passed to LZMA.Kompresor.CompressFileLZMA, so the final file holds the zip
    ''' in a second layer.
    ''' </summary>
    Private Sub BackgroundWorkerSeljenjeBackup_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerSeljenjeBackup.DoWork
        Try
            lbOpis.Text = "Upisujem u datoteku ..."
            Application.DoEvents()

            ' The extension test ignores case, so ".Zip" and ".ZIP" both take the direct path.
            If (IO.Path.GetExtension(strFileOUT).ToUpper() = ".ZIP") Then
                If IO.File.Exists(strFileOUT) Then
                    IO.File.Delete(strFileOUT)
                End If
                ' includeBaseDirectory True puts the folder's own name at the top of the archive;
                ' the restore worker expects exactly that top folder inside the extracted tree.
                IO.Compression.ZipFile.CreateFromDirectory(_PodatciDirektorij, strFileOUT,
                                           System.IO.Compression.CompressionLevel.Optimal,
                                           True
                    )
            Else
                Dim strBackupZip As String = _SeljenjeDirektorij & "\DrabeRauriranje.zip"
                If IO.File.Exists(strBackupZip) Then
                    IO.File.Delete(strBackupZip)
                End If
                IO.Compression.ZipFile.CreateFromDirectory(_PodatciDirektorij, strBackupZip,
                                          System.IO.Compression.CompressionLevel.NoCompression,
                                          True
                    )

                LZMA.Kompresor.CompressFileLZMA(strBackupZip, strFileOUT)
                ' The temporary zip is removed only after the compressor returns; if it throws,
                ' the file stays until the next run deletes it above.
                IO.File.Delete(strBackupZip)
            End If

            daljeBackground = True

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Greška", MessageBoxButtons.OK, MessageBoxIcon.Error)

            daljeBackground = False
        End Try
    End Sub

    ''' <summary>
    ''' Restores the data directory from an archive: unpack into a temp folder, check for the three
    ''' required files, rename the current directory to a timestamped backup, move the extracted
    ''' folder into place, then run the update executable and wait for it.
    ''' </summary>
    Private Sub BackgroundWorkerSeljenjeRestore_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerSeljenjeRestore.DoWork

        Try
            lbOpis.Text = "Raspakiravam datoteku ..."
            Application.DoEvents()


            Dim TempDirektorij As String = System.Environment.GetFolderPath(Environment.SpecialFolder.InternetCache) & "\DRABERAURIRANJE\BACKUP_SVE"
            ' Directory.Move cannot cross volumes, so when the cache folder sits on a different
            ' drive root than the data directory, the temp folder is placed at the data
            ' directory's root instead.
            If IO.Path.GetPathRoot(TempDirektorij) <> IO.Path.GetPathRoot(_PodatciDirektorij) Then
                TempDirektorij = IO.Path.Combine(IO.Path.GetPathRoot(_PodatciDirektorij), "DRABERAURIRANJE_TEMP")
            End If


            If IO.Directory.Exists(TempDirektorij) Then
                IO.Directory.Delete(TempDirektorij, True)
            End If
            IO.Directory.CreateDirectory(TempDirektorij)

            Dim strZipFileRestore As String = strFileIN
            ' Non-.zip input is taken to be the LZMA layer written by the backup worker and is
            ' first turned back into a zip inside the temp folder.
            If IO.Path.GetExtension(strFileIN).ToUpper() <> ".ZIP" Then
                strZipFileRestore = TempDirektorij & "\DrabeRauriranje.zip"
                LZMA.Kompresor.DecompressFileLZMA(strFileIN, strZipFileRestore)
            End If

            IO.Compression.ZipFile.ExtractToDirectory(strZipFileRestore, TempDirektorij)


            lbOpis.Text = "Provjeravam datoteke ..."
            Application.DoEvents()

            Dim JeFile_Backup_Valid As Boolean = True
            ' The archive counts as valid only if the top folder holds all three named files; if
            ' any one is missing, the restore stops before the existing data is touched.
            If IO.Directory.Exists(System.IO.Path.Combine(TempDirektorij, "DrabeRauriranje")) = True Then
                If IO.File.Exists(System.IO.Path.Combine(TempDirektorij, "DrabeRauriranje", "Baza.db")) = False Then
                    JeFile_Backup_Valid = False
                End If
                If IO.File.Exists(System.IO.Path.Combine(TempDirektorij, "DrabeRauriranje", "FakturiranjeLog.db")) = False Then
                    JeFile_Backup_Valid = False
                End If
                If IO.File.Exists(System.IO.Path.Combine(TempDirektorij, "DrabeRauriranje", "Jezici.sqlite")) = False Then
                    JeFile_Backup_Valid = False
                End If
            Else
                JeFile_Backup_Valid = False
            End If

            If JeFile_Backup_Valid = False Then
                MsgBox("Backup datoteka nije ispravna !!!")
                ' Leaving here skips setting daljeBackground. It keeps its earlier value, False
                ' unless set before, so the completion handler only enables Timer1 and the form
                ' closes.
                Exit Sub
            End If

            lbOpis.Text = "Provjeravam odredišnu mapu ..."
            Application.DoEvents()

            If IO.Directory.Exists(_PodatciDirektorij) Then
                ' The current directory is moved aside as Backup_ followed by a minute-level
                ' timestamp in the same parent folder, so the old data is kept next to the
                ' restored copy.
                IO.Directory.Move(_PodatciDirektorij, System.IO.Path.Combine(IO.Directory.GetParent(_PodatciDirektorij).FullName, "Backup_" & Format(Now(), "dd_MM_yyyy_HH_mm")))
            End If
            lbOpis.Text = "Kopiram datoteke ..."
            Application.DoEvents()
            IO.Directory.Move(System.IO.Path.Combine(TempDirektorij, "DrabeRauriranje"), _PodatciDirektorij)

            lbOpis.Text = "Provjeravam strukturu baze ..."
            Application.DoEvents()
            Dim strParametri As String = "RESTORE" & "*" & _PodatciDirektorij
            Dim procesUpdate As New Process
            Try
                With procesUpdate.StartInfo
                    ' Spaces are encoded as "<SPACE>", the same marker MainSub decodes here, so a
                    ' path with spaces stays in one argument.
                    .Arguments = strParametri.Replace(" ", "<SPACE>")
                    .WindowStyle = ProcessWindowStyle.Normal
                    .FileName = If(strUpdateBazePath.EndsWith("UpdateBaze.exe"), strUpdateBazePath, System.IO.Path.Combine(strUpdateBazePath, "UpdateBaze.exe"))
                    .UseShellExecute = True
                End With
                procesUpdate.Start()
                ' Busy-waits on HasExited while pumping messages with DoEvents, so the form keeps
                ' repainting until the updater exits; launch errors are shown but do not fail the
                ' restore.
                Do
                    If procesUpdate.HasExited Then
                        Exit Do
                    Else
                        System.Windows.Forms.Application.DoEvents()
                    End If
                Loop
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Greška", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            daljeBackground = True

        Catch ex As Exception
            daljeBackground = False
            MessageBox.Show(ex.Message, "Greška", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Replaces the five Croatian letters with diacritics, in lower and upper case, by plain ASCII
    ''' letters; for example "Đurđa Šimić" becomes "Durda Simic". Other characters pass through
    ''' unchanged.
    ''' </summary>
    Function NeHr(ByVal strvrati As String) As String
        strvrati = strvrati.Replace("č", "c")
        strvrati = strvrati.Replace("ž", "z")
        strvrati = strvrati.Replace("ć", "c")
        strvrati = strvrati.Replace("š", "s")
        strvrati = strvrati.Replace("đ", "d")

        strvrati = strvrati.Replace("Č", "C")
        strvrati = strvrati.Replace("Ž", "Z")
        strvrati = strvrati.Replace("Ć", "C")
        strvrati = strvrati.Replace("Š", "S")
        strvrati = strvrati.Replace("Đ", "D")
        Return strvrati
    End Function

    ''' <summary>
    ''' Copies a folder tree recursively, overwriting files that already exist. A copy error whose
    ''' message mentions ".db" falls back to RestoreFileGreska, which rebuilds the target database
    ''' in place from the source file; any other error is rethrown.
    ''' </summary>
    Private Function KopirajDirektorij(ByVal strDirIn As String, ByVal strdirOut As String) As Boolean
        Dim DirektorijiPunjenje() As String = System.IO.Directory.GetDirectories(strDirIn)


        For b = 0 To DirektorijiPunjenje.Length - 1 Step 1
            Dim izadir As New IO.DirectoryInfo(DirektorijiPunjenje(b))
            If Not System.IO.Directory.Exists(strdirOut & "/" & izadir.Name) Then
                System.IO.Directory.CreateDirectory(strdirOut & "/" & izadir.Name)
            End If
            KopirajDirektorij(izadir.FullName, strdirOut & "/" & izadir.Name)
        Next

        Dim izafil As IO.FileInfo
        Dim cjelDatotekeVrati() As String = IO.Directory.GetFiles(strDirIn)
        For b = 0 To cjelDatotekeVrati.Length - 1 Step 1
            izafil = New IO.FileInfo(cjelDatotekeVrati(b))
            Try
                If IO.File.Exists(strdirOut & "/" & izafil.Name) Then
                    IO.File.Delete(strdirOut & "/" & izafil.Name)
                End If
                IO.File.Copy(cjelDatotekeVrati(b), strdirOut & "/" & izafil.Name)
            Catch ex As Exception
                If ex.Message.Contains(".db") Then
                    RestoreFileGreska(cjelDatotekeVrati(b), strdirOut & "/" & izafil.Name)
                Else
                    Throw
                End If
            End Try

        Next
    End Function

    ''' <summary>
    ''' Reverses ZapakirajDirektorij. The target folder is cleared first. Entries with comment "dir"
    ''' are extracted as a .zip, unpacked recursively into a same-named subfolder and then deleted.
    ''' Entries with comment "file" are extracted directly, and entries with any other comment are
    ''' skipped.
    ''' </summary>
    Private Function RaspakirajDirektorij(ByVal strFileIn As String, ByVal strDirektorijOut As String) As Boolean
        If System.IO.Directory.Exists(strDirektorijOut) Then
            IO.Directory.Delete(strDirektorijOut, True)
        End If
        IO.Directory.CreateDirectory(strDirektorijOut)

        Dim Storer As IO.Compression.ZipStorer = IO.Compression.ZipStorer.Open(strFileIn, IO.FileAccess.Read)

        Try
            Dim dir As List(Of IO.Compression.ZipStorer.ZipFileEntry) = Storer.ReadCentralDir()

            For x = 0 To dir.Count - 1 Step 1
                ' Each entry name is checked before anything is written, so a name such as "..\x"
                ' that resolves outside the target folder throws and stops the whole unpack.
                ProvjeriPutanjuUnutar(strDirektorijOut, strDirektorijOut & "/" & dir(x).FilenameInZip)
                Select Case dir(x).Comment
                    Case "dir"
                        Storer.ExtractFile(dir(x), strDirektorijOut & "/" & dir(x).FilenameInZip & ".zip")
                        RaspakirajDirektorij(strDirektorijOut & "/" & dir(x).FilenameInZip & ".zip", strDirektorijOut & "/" & dir(x).FilenameInZip)
                        IO.File.Delete(strDirektorijOut & "/" & dir(x).FilenameInZip & ".zip")

                    Case "file"
                        Storer.ExtractFile(dir(x), strDirektorijOut & "/" & dir(x).FilenameInZip)
                End Select


            Next

        Finally
            ' Finally closes the archive even when a check or extraction throws, so the source
            ' file is not left open.
            Storer.Close()
        End Try
    End Function

    ''' <summary>
    ''' Throws when the full form of the path does not start with the full form of the base folder.
    ''' The trailing separator keeps a sibling from matching: with base C:\out, the path C:\outX\a
    ''' becomes C:\outX\a, which does not start with C:\out\ and so is rejected.
    ''' </summary>
    Private Sub ProvjeriPutanjuUnutar(ByVal strBaza As String, ByVal strPutanja As String)
        Dim strKorijen As String = IO.Path.GetFullPath(strBaza)
        If Not strKorijen.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
            strKorijen &= IO.Path.DirectorySeparatorChar
        End If
        Dim strPuna As String = IO.Path.GetFullPath(strPutanja)
        If Not strPuna.StartsWith(strKorijen, StringComparison.OrdinalIgnoreCase) Then
            Throw New IO.IOException("Neispravan naziv datoteke u arhivi: " & strPutanja)
        End If
    End Sub

    Private Sub BackgroundWorkerBackup_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerBackup.DoWork
        Try

            lbOpis.Text = "Upisujem u datoteku ..."
            Application.DoEvents()

            ' The extension is the text after the last '.', so "a.b.zip" gives "zip". A name with
            ' no dot is compared as a whole and goes to LZMA.
            Dim pomoc() As String = strFileOUT.Split(".".ToCharArray)

            If pomoc(pomoc.Length - 1).ToUpper = "ZIP" Then
                CompressFile(strFileIN, strFileOUT)
            Else
                LZMA.Kompresor.CompressFileLZMA(strFileIN, strFileOUT)
            End If

            daljeBackground = True

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Greška", MessageBoxButtons.OK, MessageBoxIcon.Error)

            daljeBackground = False
        End Try
    End Sub

    ''' <summary>
    ''' Shared by both backup workers. On success it shows the message and calls PromijeniSliku,
    ''' which starts the close timer; on failure it enables Timer1 directly, so the form closes
    ''' either way.
    ''' </summary>
    Private Sub BackgroundWorkerBackup_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorkerBackup.RunWorkerCompleted, BackgroundWorkerSeljenjeBackup.RunWorkerCompleted
        If daljeBackground = True Then
            Try
                lbOpis.Text = "Spremanje podataka je uspješno završeno"
                PromijeniSliku()

                Application.DoEvents()
            Catch ex As Exception

            End Try
        Else
            Me.Timer1.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Restores a single file from strFileIN into strFileOUT, then runs the update executable
    ''' hidden with "UPDATE*0*&lt;IDFirme&gt;*&lt;target folder&gt;".
    ''' </summary>
    Private Sub BackgroundWorkerRestore_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerRestore.DoWork
        Try
            Dim JeTrebaReset As Boolean = False

            lbOpis.Text = "Raspakiravam datoteku ..."
            Application.DoEvents()


            Dim pomoc() As String = strFileIN.Split(".".ToCharArray)

            Try
                If pomoc(pomoc.Length - 1).ToUpper = "ZIP" Then
                    DecompressFile(strFileIN, strFileOUT)
                Else
                    LZMA.Kompresor.DecompressFileLZMA(strFileIN, strFileOUT)
                End If
            Catch ex As Exception
                ' A decompression error whose message mentions Baza.db is treated as the target
                ' being unwritable. The backup is then unpacked to the cache folder and merged
                ' into the existing file through SQL. Any other error is rethrown to the outer
                ' handler.
                If ex.Message.Contains("Baza.db") Then
                    JeTrebaReset = True
                Else
                    Throw
                End If
            End Try

            If JeTrebaReset Then
                Dim strPodatciDir As String = System.Environment.GetFolderPath(Environment.SpecialFolder.InternetCache)
                If System.IO.Directory.Exists(strPodatciDir & "\DRABERAURIRANJE") = False Then
                    System.IO.Directory.CreateDirectory(strPodatciDir & "\DRABERAURIRANJE")
                Else
                ' A Baza.db left over in the cache folder is deleted before the archive is
                ' unpacked there again.
                If System.IO.File.Exists(strPodatciDir & "\DRABERAURIRANJE\Baza.db") Then
                    System.IO.File.Delete(strPodatciDir & "\DRABERAURIRANJE\Baza.db")
                End If
                End If
                Dim strBackupFileIn As String = strPodatciDir & "\DRABERAURIRANJE\Baza.db"


                If pomoc(pomoc.Length - 1).ToUpper = "ZIP" Then
                    DecompressFile(strFileIN, strBackupFileIn)
                Else
                    LZMA.Kompresor.DecompressFileLZMA(strFileIN, strBackupFileIn)
                End If

                RestoreFileGreska(strBackupFileIn, strFileOUT)

            End If


            lbOpis.Text = "Provjeravam strukturu baze ..."
            Application.DoEvents()

            ' Field order matters to the updater: the action word, the literal "0", the numeric ID
            ' and the folder that holds the restored file, joined with '*'.
            Dim strParametri As String = "UPDATE" & "*" & "0" & "*" & IDFirme.ToString & "*" & System.IO.Path.GetDirectoryName(strFileOUT)

            Dim procesUpdate As New Process
            Try
                With procesUpdate.StartInfo
                    .Arguments = strParametri.Replace(" ", "<SPACE>")
                    .WindowStyle = ProcessWindowStyle.Hidden
                    .FileName = If(strUpdateBazePath.EndsWith("UpdateBaze.exe"), strUpdateBazePath, System.IO.Path.Combine(strUpdateBazePath, "UpdateBaze.exe"))
                    .UseShellExecute = True
                End With
                procesUpdate.Start()
                Do
                    If procesUpdate.HasExited Then
                        Exit Do
                    Else
                        System.Windows.Forms.Application.DoEvents()
                    End If
                Loop
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Greška", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try


            daljeBackground = True

        Catch ex As Exception
            daljeBackground = False
            MessageBox.Show(ex.Message, "Greška", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the database at strBazaOut from the file at strFilePath, which is attached as BB.
    ''' The target's views, triggers and tables are dropped first, in that order, so nothing still
    ''' refers to a table being dropped. Tables from BB are then recreated and filled, followed by
    ''' triggers and then views, so each object exists before anything that needs it. Returns True
    ''' on success; on any error it rolls back, shows the message and returns False.
    ''' </summary>
    Private Function RestoreFileGreska(ByVal strFilePath As String, ByVal strBazaOut As String) As Boolean
        Using dbConnection As New SQLite.SQLiteConnection("Data Source=" & strBazaOut & ";Version=3;New=False;Compress=True;")
            Dim transakcija As SQLite.SQLiteTransaction = Nothing

            Try
                dbConnection.Open()

                Dim cmmkop As New SQLite.SQLiteCommand("ATTACH DATABASE @putanja AS BB", dbConnection)
                cmmkop.Parameters.AddWithValue("@putanja", strFilePath)
                cmmkop.ExecuteNonQuery()
                cmmkop.Parameters.Clear()

                Dim dt As New System.Data.DataTable("Prava")
                dt.Columns.Add("naziv", GetType(String))
                dt.Columns.Add("sql", GetType(String))
                dt.Columns.Add("type", GetType(String))

                ' Views are read before the transaction starts; the reader is closed before the
                ' next command uses the same command object.
                cmmkop.CommandText = "SELECT name, sql, type FROM SQLITE_MASTER where type='view'"
                Dim drPogledi As SQLite.SQLiteDataReader = cmmkop.ExecuteReader()
                While drPogledi.Read
                    dt.Rows.Add(New Object() {drPogledi.Item(0), drPogledi.Item(1), drPogledi.Item(2)})
                End While
                drPogledi.Close()
                drPogledi = Nothing

                transakcija = dbConnection.BeginTransaction()

                For b = 0 To dt.Rows.Count - 1 Step 1
                    cmmkop.CommandText = "DROP VIEW " & dt.Rows(b).Item("naziv").ToString
                    cmmkop.ExecuteNonQuery()
                Next

                dt.Rows.Clear()

                cmmkop.CommandText = "SELECT name, sql, type FROM SQLITE_MASTER where type='trigger'"
                Dim drOkidaci As SQLite.SQLiteDataReader = cmmkop.ExecuteReader()
                While drOkidaci.Read
                    dt.Rows.Add(New Object() {drOkidaci.Item(0), drOkidaci.Item(1), drOkidaci.Item(2)})
                End While
                drOkidaci.Close()
                drOkidaci = Nothing

                For b = 0 To dt.Rows.Count - 1 Step 1
                    cmmkop.CommandText = "DROP trigger " & dt.Rows(b).Item("naziv").ToString
                    cmmkop.ExecuteNonQuery()
                Next
                dt.Rows.Clear()


                ' Tables whose names contain "sqlite" or "XP_PROC" are left out, so internal
                ' tables such as sqlite_sequence are neither dropped nor copied. Sorting by name
                ' length and then by name gives a fixed order.
                cmmkop.CommandText = "SELECT name, sql, type FROM SQLITE_MASTER where INSTR(name, 'sqlite') = 0 AND INSTR(name, 'XP_PROC') = 0 AND type='table' ORDER BY LENGTH(name), name"
                Dim drTablice As SQLite.SQLiteDataReader = cmmkop.ExecuteReader()
                While drTablice.Read
                    dt.Rows.Add(New Object() {drTablice.Item(0), drTablice.Item(1), drTablice.Item(2)})
                End While
                drTablice.Close()
                drTablice = Nothing
                For b = 0 To dt.Rows.Count - 1 Step 1
                    cmmkop.CommandText = "DROP TABLE " & dt.Rows(b).Item("naziv").ToString
                    cmmkop.ExecuteNonQuery()
                Next

                cmmkop.CommandText = "SELECT name, sql, type FROM BB.SQLITE_MASTER where INSTR(name, 'sqlite') = 0 AND INSTR(name, 'XP_PROC') = 0 AND type='table' ORDER BY LENGTH(name), name"

                dt.Rows.Clear()
                Dim drTabliceBB As SQLite.SQLiteDataReader = cmmkop.ExecuteReader()
                While drTabliceBB.Read
                    dt.Rows.Add(New Object() {drTabliceBB.Item(0), drTabliceBB.Item(1), drTabliceBB.Item(2)})
                End While
                drTabliceBB.Close()
                drTabliceBB = Nothing

                For b = 0 To dt.Rows.Count - 1 Step 1
                    ' Runs the stored CREATE statement unqualified, so the table is made in the
                    ' main database, then copies every row with INSERT … SELECT * from the
                    ' attached copy; this relies on the column order being the same in both.
                    cmmkop.CommandText = dt.Rows(b).Item("sql").ToString
                    cmmkop.ExecuteNonQuery()
                    cmmkop.CommandText = "INSERT INTO " & dt.Rows(b).Item("naziv").ToString & " SELECT * FROM BB." & dt.Rows(b).Item("naziv").ToString
                    cmmkop.ExecuteNonQuery()
                Next

                cmmkop.CommandText = "SELECT name, sql, type FROM BB.SQLITE_MASTER where type='trigger'"
                Dim drOkidaciBB As SQLite.SQLiteDataReader = cmmkop.ExecuteReader()
                dt.Rows.Clear()
                While drOkidaciBB.Read
                    dt.Rows.Add(New Object() {drOkidaciBB.Item(0), drOkidaciBB.Item(1), drOkidaciBB.Item(2)})
                End While
                drOkidaciBB.Close()
                drOkidaciBB = Nothing
                For b = 0 To dt.Rows.Count - 1 Step 1

                    cmmkop.CommandText = dt.Rows(b).Item("sql").ToString
                    cmmkop.ExecuteNonQuery()
                Next

                cmmkop.CommandText = "SELECT name, sql, type FROM BB.SQLITE_MASTER where type='view'"
                dt.Rows.Clear()
                Dim drPoglediBB As SQLite.SQLiteDataReader = cmmkop.ExecuteReader()
                While drPoglediBB.Read
                    dt.Rows.Add(New Object() {drPoglediBB.Item(0), drPoglediBB.Item(1), drPoglediBB.Item(2)})
                End While
                drPoglediBB.Close()
                drPoglediBB = Nothing

                For b = 0 To dt.Rows.Count - 1 Step 1

                    cmmkop.CommandText = dt.Rows(b).Item("sql").ToString
                    cmmkop.ExecuteNonQuery()
                Next

                transakcija.Commit()


                ' VACUUM runs after Commit because SQLite refuses to vacuum inside an open
                ' transaction; it compacts the file after the large drop and reinsert.
                cmmkop.CommandText = "VACUUM"
                cmmkop.ExecuteNonQuery()

                Return True

            Catch ex As Exception
                ' Rollback only when BeginTransaction was reached; errors during ATTACH or the
                ' first read leave transakcija as Nothing.
                If transakcija IsNot Nothing Then
                    transakcija.Rollback()
                End If
                MsgBox(ex.Message)
                Return False
            Finally
                dbConnection.Close()
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Shared by both restore workers. On success it shows the message, starts the close timer
    ''' through PromijeniSliku and launches the main application executable from the update path's
    ''' folder. If the path ends in "exe", its directory is used: "C:\App\x.exe" gives "C:\App".
    ''' Errors, a failed launch included, are swallowed.
    ''' </summary>
    Private Sub BackgroundWorkerRestore_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorkerRestore.RunWorkerCompleted, BackgroundWorkerSeljenjeRestore.RunWorkerCompleted
        Try
            If daljeBackground = True Then
                lbOpis.Text = "Uvoz podataka je uspješno završen"

                PromijeniSliku()

                Application.DoEvents()

                Dim StrPutanjaDoEXE As String = String.Empty

                If strUpdateBazePath.EndsWith("exe") Then
                    StrPutanjaDoEXE = System.IO.Path.GetDirectoryName(strUpdateBazePath)
                Else
                    StrPutanjaDoEXE = strUpdateBazePath
                End If

                Dim proc As New System.Diagnostics.Process
                proc.StartInfo.FileName = StrPutanjaDoEXE & "\Fakturiranje.exe"
                proc.Start()

            Else
                Me.Timer1.Enabled = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Gzips one file by reading it fully into memory and writing it to a GZipStream in a single
    ''' call, so memory use grows with the file size.
    ''' </summary>
    Sub CompressFile(ByVal sourceFile As String, ByVal destinationFile As String)
        ' make sure the source file is there
        If Not IO.File.Exists(sourceFile) Then
            Throw New IO.FileNotFoundException()
        End If

        ' kill destination zip if it exists
        If IO.File.Exists(destinationFile) Then IO.File.Delete(destinationFile)

        ' make a reference to a zip file 
        Dim zippedFile As IO.FileStream = Nothing
        ' The output file is deleted above, so OpenOrCreate always starts from an empty file and
        ' no old trailing bytes remain.
        Dim fileToBeZipped As IO.FileStream = Nothing
        Dim zipStream As IO.Compression.GZipStream = Nothing

        Dim bytes() As Byte = Nothing
        Try
            ' get the file we want to use
            fileToBeZipped = New IO.FileStream( _
            sourceFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)

            ' It's better to read memory in large chunks and since
            ' we accept files as large as 1G each, I thought 
            ' it appropriate to use large chunks
            ReDim bytes(0 To fileToBeZipped.Length - 1)

            ' file an array of bytes
            fileToBeZipped.Read(bytes, 0, bytes.Length)


            ' this is the file we want to create 
            zippedFile = New IO.FileStream( _
            destinationFile, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)

            ' now create a compression stream both files are needed
            zipStream = New IO.Compression.GZipStream( _
            zippedFile, IO.Compression.CompressionMode.Compress, True)


            ' now write the array of bytes to the 
            ' compression stream
            zipStream.Write(bytes, 0, bytes.Length)
        Catch e As ApplicationException
        Finally
            ' all streams must be closed 
            If fileToBeZipped IsNot Nothing Then fileToBeZipped.Close()
            ' The GZipStream is closed before the file stream because closing it writes the gzip
            ' footer; leaveOpen True keeps the file open for that write.
            If zipStream IsNot Nothing Then zipStream.Close()
            If zippedFile IsNot Nothing Then zippedFile.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Unpacks a gzip file into memory and writes the result out in one piece. The destination is
    ''' deleted and recreated only after decompression has succeeded, so a corrupt source leaves an
    ''' existing destination untouched.
    ''' </summary>
    Sub DecompressFile(ByVal sourceFile As String, ByVal destinationFile As String)
        ' make sure the source file is there
        If Not IO.File.Exists(sourceFile) Then
            Throw New IO.FileNotFoundException()
        End If

        Dim fileToDecompress As IO.FileStream = Nothing
        Dim decompressedFile As IO.FileStream = Nothing
        Dim uncompressedStream As IO.Compression.GZipStream = Nothing
        Dim bytes() As Byte = Nothing

        Dim bytesRead As Integer
        Dim totalBytesRead As Integer = 0
        Dim byteCount As Integer = 0

        Dim len As Integer
        Dim decompressedBytes() As Byte

        Try
            ' get the file we want to use
            fileToDecompress = New IO.FileStream( _
              sourceFile, IO.FileMode.Open)

            ' wrap the file stream in a compression stream
            ' and remember to open it for decompression
            uncompressedStream = New IO.Compression.GZipStream( _
              fileToDecompress, IO.Compression.CompressionMode.Decompress, True)

            'This call is required for a GZipStream
            ' ... no other type of stream
            bytes = New Byte(0 To 4) {}
            ' The last four bytes of a gzip file hold the uncompressed length, little-endian,
            ' modulo 2^32. They are read to presize the buffer, and the position is reset to 0
            ' before decompression starts.
            Dim pos As Integer = CInt(fileToDecompress.Length) - 4
            fileToDecompress.Position = pos
            fileToDecompress.Read(bytes, 0, 4)
            fileToDecompress.Position = 0
            len = BitConverter.ToInt32(bytes, 0)

            ' Array.Resize on a Nothing array creates a new one. For a 1,000-byte original the
            ' buffer starts at 1,100 bytes.
            Array.Resize(decompressedBytes, len + 100) 'adding slightly more than just needed.

            'Do until bytes read = 0
            Do While True
                ' make room for more bytes
                If decompressedBytes.Length < (totalBytesRead + 100) Then
                    ' When fewer than 100 free bytes remain, the buffer grows to totalBytesRead +
                    ' 100, so each Read of up to 100 bytes at offset byteCount always fits.
                    Array.Resize(decompressedBytes, totalBytesRead + 100)
                End If

                ' the next 100 bytes from the compressed file 
                bytesRead = uncompressedStream.Read(decompressedBytes, byteCount, 100)

                ' 0 bytes read means that we have filled byte array
                If bytesRead = 0 Then
                    Exit Do
                End If

                totalBytesRead += bytesRead
                byteCount += bytesRead
            Loop

            ' kill destination zip if it exists
            If IO.File.Exists(destinationFile) Then IO.File.Delete(destinationFile)

            ' create a file for the binary output
            decompressedFile = New IO.FileStream( _
              destinationFile, IO.FileMode.Create)

            ' write all bytes
            decompressedFile.Write(decompressedBytes, 0, totalBytesRead)
            decompressedFile.Flush()
        Catch ex As Exception
            Throw
        Finally

            ' all streams must be closed
            If fileToDecompress IsNot Nothing Then
                fileToDecompress.Close()
            End If

            If uncompressedStream IsNot Nothing Then
                uncompressedStream.Close()
            End If

            If decompressedFile IsNot Nothing Then
                decompressedFile.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Marks completion visually by swapping the picture and showing the link, and enables Timer1
    ''' so the form closes on its next tick unless the link closes it first; it always returns 1.
    ''' </summary>
    Public Function PromijeniSliku() As Byte
        slika.Image = My.Resources.backup1
        LinkLabel1.Visible = True
        Me.Timer1.Enabled = True

        Return 1
    End Function

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Me.Close()
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Timer1.Enabled = False
        Me.Close()
    End Sub

    Private Sub FormaBackup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Turns off the cross-thread check so the DoWork handlers can set lbOpis.Text from worker
        ' threads without raising InvalidOperationException.
        Control.CheckForIllegalCrossThreadCalls = False
    End Sub

    ''' <summary>
    ''' Each tick scans the running processes. While any name contains the checked text, it shows
    ''' the warning and keeps the timer on. Once none match, it starts the directory restore in mode
    ''' 2 or the directory backup in any other mode, then switches itself off so the worker starts
    ''' only once.
    ''' </summary>
    Private Sub timerCekanjeFakturiranje_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerCekanjeFakturiranje.Tick

        Dim fakturiranjeUgaseno As Boolean = True

        For Each pro As Process In Process.GetProcesses
            If pro.ProcessName.Contains("Fakturiranje") = True Then
                lbOpis.Text = "Za nastavak postupka potrebno je ugasiti drabeRauriranje !!!"
                Application.DoEvents()
                fakturiranjeUgaseno = False
                Exit For
            End If
        Next

        If fakturiranjeUgaseno = True Then
            If Radnja = 2 Then
                BackgroundWorkerSeljenjeRestore.RunWorkerAsync()
            Else
                BackgroundWorkerSeljenjeBackup.RunWorkerAsync()
            End If
        End If

        Me.timerCekanjeFakturiranje.Enabled = Not fakturiranjeUgaseno
    End Sub

    ''' <summary>
    ''' BeginInvoke queues MainSub to run after Shown returns, so the form is painted before
    ''' argument parsing and worker start-up. Any exception there is swallowed, and the form simply
    ''' stays open.
    ''' </summary>
    Private Sub FormaBackup_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Application.DoEvents()
        Try
            If Me.InvokeRequired Then
                Dim d As New MainSubDelegate(AddressOf MainSub)
                Me.Invoke(d, New Object() {})
            Else
                Dim d As New MainSubDelegate(AddressOf MainSub)
                Me.BeginInvoke(d, New Object() {})
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Delegate Sub MainSubDelegate()

End Class
