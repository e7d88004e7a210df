' Runs one backup or restore job, chosen by a mode number read from the command line, showing
' progress in lbOpis and closing itself through Timer1. MainSub runs once the form is shown and
' fills the shared fields. It then starts a BackgroundWorker directly for modes 0 and 1, or turns
' on timerCekanjeFakturiranje for modes 2 and 3. That timer starts the directory worker only once
' no running process has "Fakturiranje" in its name. Each worker reports its outcome through the
' shared daljeBackround flag, which the completed handlers read to show success or arm Timer1.
' Single-file jobs use ZIP, GZip or LZMA by extension, directory jobs archive the whole data
' folder, and restores finish by running an external update program.
Imports System.IO
Imports System.IO.Compression

Public Class FormaBackup

    ''' <summary>
    ''' Job mode: 0 restores one file, 1 backs up one file, 2 restores the whole data folder and 3
    ''' backs it up. Any other number is parsed, but no branch of either Select Case acts on it.
    ''' </summary>
    Private _Radnja As Byte
    ''' <summary>
    ''' Passed to the update program after a mode-0 restore. It is -1 when the program starts with
    ''' no arguments.
    ''' </summary>
    Private IDFirme As Integer
    Private strFileIN As String
    Private strFileOUT As String
    ''' <summary>
    ''' Parsed from the argument text, where "0" gives False and any other text gives True.
    ''' </summary>
    Private UACEnabled As Boolean
    ''' <summary>
    ''' Holds either the full path of UpdateBaze.exe or the folder that contains it. The launch code
    ''' checks the ending and appends the executable name only when it is missing.
    ''' </summary>
    Private strUpdateBazePath As String
    ''' <summary>
    ''' Success flag shared between threads. DoWork handlers and RestoreFileGreska set it before the
    ''' worker finishes, and the RunWorkerCompleted handlers read it afterwards to decide between
    ''' success and Timer1.
    ''' </summary>
    Private daljeBackround As Boolean

    Public Property Radnja() As Byte
        Get
            Return _Radnja
        End Get
        Set(ByVal Value As Byte)
            _Radnja = Value
        End Set
    End Property

    ''' <summary>
    ''' Scratch folder under the internet cache. In mode 3 it holds the temporary uncompressed zip
    ''' that is later LZMA-compressed.
    ''' </summary>
    Private _SeljenjeDirektorij As String
    ''' <summary>
    ''' Data folder that mode 3 archives and mode 2 replaces.
    ''' </summary>
    Private _PodatciDirektorij As String


    ''' <summary>
    ''' The arguments are joined with no separator, "&lt;SPACE&gt;" is turned back into a space, and
    ''' the result is split on "*" with field 0 as the mode. For example, the arguments
    ''' "1*C:\a.db*D:\b.7z*5" give mode 1, input C:\a.db, output D:\b.7z and IDFirme 5.
    ''' </summary>
    Sub MainSub()
        Dim c = String.Empty
        Dim cmd As New System.Text.StringBuilder()
        For Each p As String In My.Application.CommandLineArgs
            If p.Length > 0 Then
                cmd.Append(p.Replace("<SPACE>", " "))
            End If
        Next
        c = cmd.ToString()

        ' Set before the mode is known because both the no-argument path and the mode-3 worker use
        ' it.
        _SeljenjeDirektorij = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache) & "\DRABERAURIRANJE"
        ' With no arguments the job becomes mode 3: the common application data folder is backed
        ' up to a .7z on the desktop. The form closes at once if that folder is missing.
        ' strUpdateBazePath stays unset, which is fine because the mode-3 worker and its completed
        ' handler never read it.
        If c.Length = 0 Then
            Radnja = 3
            strFileIN = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            ' Stamp in the form day_month_year__hour_minute, so two runs in the same minute
            ' produce the same output name.
            Dim strVrijeme As String = Format(Now(), "dd_MM_yyyy__HH_mm")
            strFileOUT = Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\DrabeRauriranje_" & strVrijeme & ".7z"
            _PodatciDirektorij = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Drabera d.o.o." & "\DrabeRauriranje"
            IDFirme = -1
            If Not Directory.Exists(_SeljenjeDirektorij) Then
                Directory.CreateDirectory(_SeljenjeDirektorij)
            End If
            If Directory.Exists(_PodatciDirektorij) Then
                c = "3*" & _PodatciDirektorij & "*" & strFileOUT
            Else
                Me.Close()
                Exit Sub
            End If
        Else
            ' CByte throws for text that is not a number from 0 to 255. Each mode reads a fixed
            ' number of fields: 0 needs six, 1 needs four, 2 needs five and 3 needs four.
            ' Supplying fewer makes the Split index throw.
            Radnja = CByte(c.Split("*")(0))
            Select Case Radnja
                Case 0
                    ' Mode 0 layout: archive to restore, target database file, IDFirme, UAC flag,
                    ' then the update program path.
                    strFileIN = c.Split("*")(1)
                    strFileOUT = c.Split("*")(2)
                    IDFirme = CInt(c.Split("*")(3))
                    If c.Split("*")(4) = "0" Then
                        UACEnabled = False
                    Else
                        UACEnabled = True
                    End If
                    strUpdateBazePath = c.Split("*")(5)
                Case 1
                    strFileIN = c.Split("*")(1)
                    strFileOUT = c.Split("*")(2)
                    IDFirme = CInt(c.Split("*")(3))
                Case 2
                    ' Mode 2 layout: archive, data folder to replace, UAC flag, then the update
                    ' program path. This mode has no output file.
                    strFileIN = c.Split("*")(1)
                    _PodatciDirektorij = c.Split("*")(2)
                    If c.Split("*")(3) = "0" Then
                        UACEnabled = False
                    Else
                        UACEnabled = True
                    End If
                    strUpdateBazePath = c.Split("*")(4)
                Case 3
                    _PodatciDirektorij = c.Split("*")(1)
                    strFileOUT = c.Split("*")(2)
                    strUpdateBazePath = c.Split("*")(3)
                Case Else
            End Select
        End If

        ' Mode 2 writes into _PodatciDirektorij and has no strFileOUT, so only the other modes
        ' make sure the output file's parent folder exists.
        If Radnja <> 2 Then
            Dim dirIzlazni = Directory.GetParent(strFileOUT)
            If Not dirIzlazni.Exists Then
                dirIzlazni.Create()
            End If
        End If

        Select Case Radnja
            Case 0
                Me.BackgroundWorkerRestore.RunWorkerAsync()
            Case 1
                BackgroundWorkerBackup.RunWorkerAsync()
            Case 2, 3
                ' DoEvents repaints the label before the process-polling timer takes over.
                lbOpis.Text = "Pripremam..."
                Application.DoEvents()
                timerCekanjeFakturiranje.Enabled = True
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Recursive packer. Each subfolder is packed into its own nested .zip built in a matching
    ''' folder under strRadniDirektorij and added to the parent with the comment "dir", and plain
    ''' files are added with the comment "file". RaspakirajDirektorij reads exactly this layout
    ''' back. Files are always stored uncompressed, and only the nested folder archives use Deflate
    ''' when JeZip is True.
    ''' </summary>
    Private Function ZapakirajDirektorij(ByVal strDirektorijIn As String, ByVal strRadniDirektorij As String, ByVal Storer As ZipStorer, ByVal JeZip As Boolean, ByVal _JE_TRENUTNA_BAZA_DIREKTORIJ As Boolean) As Boolean
        Dim diIN As New DirectoryInfo(strDirektorijIn)
        Dim fiIN As FileInfo
        Dim strSubDirektoriji() = Directory.GetDirectories(strDirektorijIn)
        Dim Subdirektorij As ZipStorer

        If strSubDirektoriji.Length > 0 Then
            For i As Integer = 0 To strSubDirektoriji.Length - 1
                diIN = New DirectoryInfo(strSubDirektoriji(i))
                ' The working subfolder is recreated empty, so leftovers from an earlier run
                ' cannot end up in the nested archive.
                If Directory.Exists(strRadniDirektorij & "/" & diIN.Name) Then
                    Directory.Delete(strRadniDirektorij & "/" & diIN.Name, True)
                End If
                Directory.CreateDirectory(strRadniDirektorij & "/" & diIN.Name)

                Dim strZipDat As String = strRadniDirektorij & "/" & diIN.Name & ".zip"
                Dim strNazivDat As String = diIN.Name
                Subdirektorij = ZipStorer.Create(strZipDat, "dir")
                ' Recursive calls pass False, so the Baza.db and Jezici.sqlite substitution
                ' applies only to the top-level folder.
                ZapakirajDirektorij(strSubDirektoriji(i), strRadniDirektorij & "/" & diIN.Name, Subdirektorij, JeZip, False)
                ' The nested archive is closed before it is added, so its central directory is
                ' written and the parent receives a complete file.
                Subdirektorij.Close()
                If JeZip = True Then
                    Storer.AddFile(ZipStorer.Compression.Deflate, strZipDat, strNazivDat, "dir")
                Else
                    Storer.AddFile(ZipStorer.Compression.Store, strZipDat, strNazivDat, "dir")
                End If

            Next
        End If
        Dim strFiles() = Directory.GetFiles(strDirektorijIn)
        If strFiles.Length > 0 Then
            For i As Integer = 0 To strFiles.Length - 1
                fiIN = New FileInfo(strFiles(i))
                ' At the top level, these two names are taken from the folder of strFileIN instead
                ' of from the folder being packed.
                If (_JE_TRENUTNA_BAZA_DIREKTORIJ = True) AndAlso ((fiIN.Name = "Baza.db") Or (fiIN.Name = "Jezici.sqlite")) Then
                    Storer.AddFile(ZipStorer.Compression.Store, Path.GetDirectoryName(strFileIN) & "/" & fiIN.Name, fiIN.Name, "file")
                Else
                    Storer.AddFile(ZipStorer.Compression.Store, strFiles(i), fiIN.Name, "file")
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' A .zip target is written directly with Optimal compression. For any other extension, an
    ''' uncompressed zip is built in the scratch folder and then LZMA-compressed into strFileOUT, so
    ''' the data is compressed only once. Because includeBaseDirectory is True, every entry sits
    ''' under the data folder's own name, which the mode-2 restore looks for.
    ''' </summary>
    Private Sub BackgroundWorkerSeljenjeBackup_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerSeljenjeBackup.DoWork
        Try
            lbOpis.Text = "Upisujem u datoteku ..."
            Application.DoEvents()
            If Path.GetExtension(strFileOUT).ToUpper = ".ZIP" Then
                ' ZipFile.CreateFromDirectory throws if the destination file already exists, so
                ' any earlier file of that name is removed first.
                If File.Exists(strFileOUT) Then File.Delete(strFileOUT)
                System.IO.Compression.ZipFile.CreateFromDirectory(_PodatciDirektorij, strFileOUT, IO.Compression.CompressionLevel.Optimal, True)
            Else
                Dim strZipTEMPFile = _SeljenjeDirektorij & "\DrabeRauriranje.zip"
                If Not Directory.Exists(_SeljenjeDirektorij) Then
                    Directory.CreateDirectory(_SeljenjeDirektorij)
                End If
                If File.Exists(strZipTEMPFile) Then File.Delete(strZipTEMPFile)
                System.IO.Compression.ZipFile.CreateFromDirectory(_PodatciDirektorij, strZipTEMPFile, IO.Compression.CompressionLevel.NoCompression, True)

                LZMA.Kompresor.CompressFileLZMA(strZipTEMPFile, strFileOUT)
                ' The temporary zip is deleted only on success. After a failure it stays in place
                ' until the next run deletes it before rebuilding.
                File.Delete(strZipTEMPFile)
            End If
            daljeBackround = True
        Catch ex As Exception
            PrikaziGresku(ex.Message)
            daljeBackround = False
        End Try
    End Sub

    Private Sub BackgroundWorkerSeljenjeRestore_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerSeljenjeRestore.DoWork
        Try
            lbOpis.Text = "Raspakiravam datoteku ..."
            Application.DoEvents()
            ' 1. Stage: Unpack into a temporary directory
            Dim strTemporaryDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache) & "\DRABERAURIRANJE\BACKUP_SVE"
            ' We check here if the root of the data directory is the same as the root of the temporary directory
            If Path.GetPathRoot(strTemporaryDirectory) <> Path.GetPathRoot(_PodatciDirektorij) Then
                ' Directory.Move cannot cross volumes, so the extraction folder is placed on the
                ' same drive root as the data folder. The later Move calls then only rename
                ' folders.
                strTemporaryDirectory = Path.Combine(Path.GetPathRoot(_PodatciDirektorij), "DRABERAURIRANJE_TEMP")
            End If
            ' ExtractToDirectory does not overwrite files that already exist, so the extraction
            ' folder starts empty.
            If Directory.Exists(strTemporaryDirectory) Then
                Directory.Delete(strTemporaryDirectory, True)
            End If
            Directory.CreateDirectory(strTemporaryDirectory)
            Dim strUnzipTempFile As String
            If Path.GetExtension(strFileIN).ToUpper <> ".ZIP" Then
                ' The decompressed zip is written inside the extraction folder itself. It stays
                ' there as a file next to the extracted folder, which is why the fallback below
                ' searches only subfolders.
                strUnzipTempFile = strTemporaryDirectory & "\DrabeRauriranje.zip"
                LZMA.Kompresor.DecompressFileLZMA(strFileIN, strUnzipTempFile)
            Else
                strUnzipTempFile = strFileIN
            End If
            System.IO.Compression.ZipFile.ExtractToDirectory(strUnzipTempFile, strTemporaryDirectory)
            ' 2. Stage: Check if the content seems valid
            lbOpis.Text = "Provjeravam datoteke ..."
            Application.DoEvents()
            ' The folder named like the default data folder is preferred. Otherwise the first
            ' subfolder returned is used. For example, an archive built from a folder named "Data"
            ' extracts to ...\Data, and that folder is chosen when it is the only one.
            Dim strSourceDirectory As String = Path.Combine(strTemporaryDirectory, "DrabeRauriranje")
            If Not Directory.Exists(strSourceDirectory) Then
                Dim lsSubdirectories = Directory.GetDirectories(strTemporaryDirectory)
                If lsSubdirectories.Length > 0 Then
                    strSourceDirectory = lsSubdirectories(0)
                End If
            End If
            ' The extracted folder counts as a backup only if all three database files are present
            ' at its top level.
            Dim JeBackup As Boolean = True
            If Directory.Exists(strSourceDirectory) Then
                If Not File.Exists(Path.Combine(strSourceDirectory, "Baza.db")) Then JeBackup = False
                If Not File.Exists(Path.Combine(strSourceDirectory, "FakturiranjeLog.db")) Then JeBackup = False
                If Not File.Exists(Path.Combine(strSourceDirectory, "Jezici.sqlite")) Then JeBackup = False
            Else
                JeBackup = False
            End If

            If Not JeBackup Then
                PrikaziGresku("Backup datoteka nije ispravna !!!")
                ' Exits without setting daljeBackround, which stays False for this run, so the
                ' completed handler arms Timer1 and the form closes.
                Exit Sub
            End If

            ' 3. Stage: Replace existing data directory
            lbOpis.Text = "Provjeravam odredišnu mapu ..."
            Application.DoEvents()
            Dim strBackupDirectory As String = Nothing
            If Directory.Exists(_PodatciDirektorij) Then
                ' The current data folder is kept as a sibling named Backup_ with a timestamp to
                ' the minute. If a folder with that name already exists, Move throws and the outer
                ' Catch reports the error before anything is replaced.
                strBackupDirectory = Path.Combine(Directory.GetParent(_PodatciDirektorij).FullName, "Backup_" & Format(Now(), "dd_MM_yyyy_HH_mm"))
                Directory.Move(_PodatciDirektorij, strBackupDirectory)
            End If
            lbOpis.Text = "Kopiram datoteke ..."
            Application.DoEvents()
            Try
                Directory.Move(strSourceDirectory, _PodatciDirektorij)
            Catch ex As Exception
                Dim exMessage = "Ne mogu postaviti raspakirane podatke: " & ex.Message
                ' Try to restore the previous data directory
                If Not String.IsNullOrEmpty(strBackupDirectory) AndAlso Directory.Exists(strBackupDirectory) AndAlso Not Directory.Exists(_PodatciDirektorij) Then
                    Try
                        Directory.Move(strBackupDirectory, _PodatciDirektorij)
                        exMessage = exMessage & Environment.NewLine & "Vraćen je prethodni direktorij podataka."
                    Catch exIgnore As Exception
                        exMessage = exMessage & Environment.NewLine & "Povrat prethodnog direktorija podataka nije uspio: " & exIgnore.Message
                    End Try
                End If
                ' The error is rethrown with the rollback result in its text. The outer Catch
                ' shows it and marks the job as failed.
                Throw New Exception(exMessage, ex)
            End Try

            ' 4. Stage: Running the database update process
            lbOpis.Text = "Provjeravam strukturu baze ..."
            Application.DoEvents()
            ' The update program receives "RESTORE*" plus the data folder. Spaces are encoded as
            ' "<SPACE>", the same convention MainSub decodes.
            Dim strArgumenti As String = "RESTORE" & "*" & _PodatciDirektorij
            Dim ProcessInstall As New System.Diagnostics.Process

            Try
                With ProcessInstall.StartInfo
                    .Arguments = strArgumenti.Replace(" ", "<SPACE>")
                    .WindowStyle = ProcessWindowStyle.Normal
                    .FileName = IIf(strUpdateBazePath.EndsWith("UpdateBaze.exe"), strUpdateBazePath, Path.Combine(strUpdateBazePath, "UpdateBaze.exe")).ToString
                    .UseShellExecute = True
                End With
                ProcessInstall.Start()
                ' The worker waits by polling HasExited while pumping messages. If the update
                ' program fails to start, the error is shown but the restore is still marked
                ' successful at the next step.
                While True
                    If ProcessInstall.HasExited = True Then
                        Exit While
                    End If
                    Application.DoEvents()
                End While
            Catch ex As Exception
                PrikaziGresku(ex.Message)
            End Try
            daljeBackround = True
        Catch ex As Exception
            daljeBackround = False
            PrikaziGresku(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps č, ć, ž, š and đ and their capitals to plain Latin letters and leaves every other
    ''' character as it is. For example, "Čađa" becomes "Cada".
    ''' </summary>
    Public Function NeHr(ByVal strvrati As String) As String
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
    ''' Recursive copy that overwrites target files. If copying a file fails and the error message
    ''' contains ".db", the target database is rebuilt from the source file through
    ''' RestoreFileGreska instead. Any other failure skips that file without a message.
    ''' </summary>
    Private Function KopirajDirektorij(ByVal strDirIn As String, ByVal strdirOut As String) As Boolean
        Dim strSubDirektoriji() = Directory.GetDirectories(strDirIn)
        For i As Integer = 0 To strSubDirektoriji.Length - 1
            Dim diIN = New DirectoryInfo(strSubDirektoriji(i))
            If Not Directory.Exists(strdirOut & "/" & diIN.Name) Then
                Directory.CreateDirectory(strdirOut & "/" & diIN.Name)
            End If
            KopirajDirektorij(diIN.FullName, strdirOut & "/" & diIN.Name)
        Next

        Dim strFiles() = Directory.GetFiles(strDirIn)
        For i As Integer = 0 To strFiles.Length - 1
            Dim fiIN As New FileInfo(strFiles(i))
            Try
                If File.Exists(strdirOut & "/" & fiIN.Name) Then
                    File.Delete(strdirOut & "/" & fiIN.Name)
                End If
                File.Copy(strFiles(i), strdirOut & "/" & fiIN.Name)
            Catch ex As Exception
                If ex.Message.Contains(".db") Then
                    RestoreFileGreska(strFiles(i), strdirOut & "/" & fiIN.Name)
                End If
            End Try
        Next
    End Function

    ''' <summary>
    ''' Reverse of ZapakirajDirektorij. The target folder is wiped and recreated. A "dir" entry is
    ''' extracted as a sibling .zip, unpacked recursively into a folder of the same name, and the
    ''' temporary .zip is then deleted. Entries with any other comment are ignored.
    ''' </summary>
    Private Function RaspakirajDirektorij(ByVal strFileIn As String, ByVal strDirektorijOut As String) As Boolean
        If Directory.Exists(strDirektorijOut) Then
            Directory.Delete(strDirektorijOut, True)
        End If
        Directory.CreateDirectory(strDirektorijOut)

        Dim Storer As ZipStorer = ZipStorer.Open(strFileIn, FileAccess.Read)
        Dim dir As List(Of ZipStorer.ZipFileEntry) = Storer.ReadCentralDir
        For i As Integer = 0 To dir.Count - 1
            Dim jeDirektorij As String = dir(i).Comment
            Select Case jeDirektorij
                Case ("dir")
                    ' Every entry name goes through PutanjaUnutarDirektorija, so extraction stays
                    ' inside strDirektorijOut.
                    Dim strCilj As String = PutanjaUnutarDirektorija(strDirektorijOut, dir(i).FilenameInZip)
                    Storer.ExtractFile(dir(i), strCilj & ".zip")
                    RaspakirajDirektorij(strCilj & ".zip", strCilj)
                    File.Delete(strCilj & ".zip")
                Case ("file")
                    Storer.ExtractFile(dir(i), PutanjaUnutarDirektorija(strDirektorijOut, dir(i).FilenameInZip))
                Case Else
            End Select
        Next
        Storer.Close()
    End Function

    ''' <summary>
    ''' Resolves strNaziv against the folder and rejects any result outside it or equal to it. For
    ''' example, with folder C:\out, the name "a\b" gives C:\out\a\b, which is accepted. "..\x"
    ''' gives C:\x and "D:\x" stays D:\x, and both throw. An empty name resolves to C:\out\ itself
    ''' and fails the length check. The prefix comparison ignores case.
    ''' </summary>
    Private Function PutanjaUnutarDirektorija(ByVal strDirektorij As String, ByVal strNaziv As String) As String
        Dim strBaza As String = Path.GetFullPath(strDirektorij)
        If Not strBaza.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            strBaza &= Path.DirectorySeparatorChar
        End If
        Dim strPuna As String = Path.GetFullPath(Path.Combine(strBaza, strNaziv))
        ' The trailing separator added above stops a sibling such as C:\outer from passing the
        ' prefix check for C:\out.
        If strPuna.Length <= strBaza.Length OrElse Not strPuna.StartsWith(strBaza, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Naziv datoteke u arhivi nije ispravan: " & strNaziv)
        End If
        Return strPuna
    End Function

    ''' <summary>
    ''' Mode 1: a .zip target gets a single-entry ZipStorer archive, and any other extension gets
    ''' raw LZMA output of the one file.
    ''' </summary>
    Private Sub BackgroundWorkerBackup_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerBackup.DoWork
        Try
            lbOpis.Text = "Upisujem u datoteku ..."
            Application.DoEvents()
            If Path.GetExtension(strFileOUT).ToUpperInvariant() = ".ZIP" Then
                SpremiZipDatoteku(strFileIN, strFileOUT)
            Else
                LZMA.Kompresor.CompressFileLZMA(strFileIN, strFileOUT)
            End If
            daljeBackround = True
        Catch ex As Exception
            PrikaziGresku(ex.Message)
            daljeBackround = False
        End Try
    End Sub

    ''' <summary>
    ''' Shared by both backup workers. On success PromijeniSliku also enables Timer1, so the form
    ''' closes either way. The only difference is whether the success text and the link are shown
    ''' first.
    ''' </summary>
    Private Sub BackgroundWorkerBackup_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorkerBackup.RunWorkerCompleted, BackgroundWorkerSeljenjeBackup.RunWorkerCompleted
        If daljeBackround Then
            Try
                lbOpis.Text = "Spremanje podataka je uspješno završeno"
                PromijeniSliku()
                Application.DoEvents()

            Catch ex As Exception
            End Try
        Else
            Timer1.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Mode 0: the archive is decompressed over strFileOUT. If that fails with an error mentioning
    ''' Baza.db, the archive is decompressed to a temporary Baza.db and the target is rebuilt in
    ''' place by RestoreFileGreska. Either way, the update program then runs against the target's
    ''' folder.
    ''' </summary>
    Private Sub BackgroundWorkerRestore_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerRestore.DoWork
        Try
            Dim JeGreskaUBazi As Boolean = False
            lbOpis.Text = "Raspakiravam datoteku ..."
            Application.DoEvents()
            Try
                If Path.GetExtension(strFileIN).ToUpperInvariant() = ".ZIP" Then
                    RaspakirajZipIliStariGzip(strFileIN, strFileOUT)
                Else
                    LZMA.Kompresor.DecompressFileLZMA(strFileIN, strFileOUT)
                End If
            Catch ex As Exception
                ' Only errors whose message names Baza.db switch to the rebuild path. All other
                ' errors reach the outer Catch.
                If ex.Message.IndexOf("Baza.db", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    JeGreskaUBazi = True
                Else
                    Throw
                End If
            End Try
            If JeGreskaUBazi Then
                ' napravi kopiju u temp direktoriju pa kopiraj bazu
                Dim strPrivremeniDirektorij As String = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache)
                If Not Directory.Exists(strPrivremeniDirektorij & "\DRABERAURIRANJE") Then
                    Directory.CreateDirectory(strPrivremeniDirektorij & "\DRABERAURIRANJE")
                Else
                    If File.Exists(strPrivremeniDirektorij & "\DRABERAURIRANJE\Baza.db") Then
                        File.Delete(strPrivremeniDirektorij & "\DRABERAURIRANJE\Baza.db")
                    End If
                End If
                Dim strBazaTemp = strPrivremeniDirektorij & "\DRABERAURIRANJE\Baza.db"
                If Path.GetExtension(strFileIN).ToUpperInvariant() = ".ZIP" Then
                    ' The temporary target is named Baza.db. A .zip archive therefore passes the
                    ' name check in RaspakirajZipDatoteku only if its single entry is also named
                    ' Baza.db.
                    RaspakirajZipIliStariGzip(strFileIN, strBazaTemp)
                Else
                    LZMA.Kompresor.DecompressFileLZMA(strFileIN, strBazaTemp)
                End If
                ' When the rebuild fails, RestoreFileGreska has already shown the error and set
                ' daljeBackround to False.
                If Not RestoreFileGreska(strBazaTemp, strFileOUT) Then Exit Sub

            End If

            ' provjeri ispravnost baze kopirane
            lbOpis.Text = "Provjeravam strukturu baze ..."
            Application.DoEvents()
            ' For example, IDFirme 5 and strFileOUT C:\Podaci\Baza.db give "UPDATE*0*5*C:\Podaci".
            Dim strArgumenti As String = "UPDATE*0*" & IDFirme.ToString & "*" & Path.GetDirectoryName(strFileOUT)
            Dim ProcessInstall As New System.Diagnostics.Process

            Try
                With ProcessInstall.StartInfo
                    .Arguments = strArgumenti.Replace(" ", "<SPACE>")
                    .WindowStyle = ProcessWindowStyle.Hidden
                    .FileName = IIf(Me.strUpdateBazePath.EndsWith("UpdateBaze.exe"), Me.strUpdateBazePath, Path.Combine(Me.strUpdateBazePath, "UpdateBaze.exe")).ToString
                    .UseShellExecute = True
                End With
                ProcessInstall.Start()
                While True
                    If ProcessInstall.HasExited = True Then
                        Exit While
                    End If
                    Application.DoEvents()
                End While
            Catch ex As Exception
                PrikaziGresku(ex.Message)
            End Try
            daljeBackround = True
        Catch ex As Exception
            daljeBackround = False
            PrikaziGresku(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the database at strCiljnaBaza from the copy at strFilePath, table by table. Target
    ''' views, triggers and tables are dropped, tables are recreated from the attached copy's SQL
    ''' and filled with its rows, and then the copy's indexes, triggers and views are created. Views and
    ''' triggers go first and come back last because they depend on the tables; creating triggers
    ''' after the row copy keeps them from firing on the copied rows.
    ''' </summary>
    Private Function RestoreFileGreska(ByVal strFilePath As String, ByVal strCiljnaBaza As String) As Boolean
        ' New=False makes the target an existing file to open. Every change from BeginTransaction
        ' to Commit is undone together if any statement fails.
        Using Connection As New Data.SQLite.SQLiteConnection("Data Source=" & strCiljnaBaza & ";Version=3;New=False;Compress=True;")
            Dim CommandSQLite As Data.SQLite.SQLiteCommand
            Dim tnT As Data.SQLite.SQLiteTransaction = Nothing

            Try
                Connection.Open()
                ' The copy is attached under the schema name BB. Unqualified names below refer to
                ' the target, and "BB." names refer to the copy.
                CommandSQLite = New Data.SQLite.SQLiteCommand("ATTACH DATABASE @putanja AS BB", Connection)
                CommandSQLite.Parameters.AddWithValue("@putanja", Path.GetFullPath(strFilePath))
                CommandSQLite.ExecuteNonQuery()
                CommandSQLite.Parameters.Clear()

                ' Each query's rows are buffered here and the reader is closed before the shared
                ' command object runs the DROP or CREATE statements.
                Dim tabelaSpisak As New DataTable("Prava")
                tabelaSpisak.Columns.Add("naziv", GetType(String))
                tabelaSpisak.Columns.Add("sql", GetType(String))
                tabelaSpisak.Columns.Add("type", GetType(String))
                ' Unqualified SQLITE_MASTER is the target's schema, so this lists the target's own
                ' views.
                CommandSQLite.CommandText = "SELECT name, sql, type FROM SQLITE_MASTER where type='view'"

                Dim readerSqlite As Data.SQLite.SQLiteDataReader
                readerSqlite = CommandSQLite.ExecuteReader()
                While readerSqlite.Read
                    tabelaSpisak.Rows.Add(readerSqlite(0), readerSqlite(1), readerSqlite(2))
                End While
                readerSqlite.Close()
                readerSqlite = Nothing
                tnT = Connection.BeginTransaction
                For i As Integer = 0 To tabelaSpisak.Rows.Count - 1
                    CommandSQLite.CommandText = "DROP VIEW " & tabelaSpisak.Rows(i).Item("naziv").ToString
                    CommandSQLite.ExecuteNonQuery()
                Next
                tabelaSpisak.Rows.Clear()

                CommandSQLite.CommandText = "SELECT name, sql, type FROM SQLITE_MASTER where type='trigger'"

                readerSqlite = CommandSQLite.ExecuteReader()
                While readerSqlite.Read
                    tabelaSpisak.Rows.Add(readerSqlite(0), readerSqlite(1), readerSqlite(2))
                End While
                readerSqlite.Close()
                readerSqlite = Nothing
                For i As Integer = 0 To tabelaSpisak.Rows.Count - 1
                    CommandSQLite.CommandText = "DROP trigger " & tabelaSpisak.Rows(i).Item("naziv").ToString
                    CommandSQLite.ExecuteNonQuery()
                Next
                tabelaSpisak.Rows.Clear()

                ' INSTR is case-sensitive. It skips SQLite's internal tables and any table whose
                ' name contains lowercase "sqlite" or "XP_PROC". Tables are processed shortest
                ' name first, then alphabetically, so "Log" comes before "Artikli".
                CommandSQLite.CommandText = "SELECT name, sql, type FROM SQLITE_MASTER where INSTR(name, 'sqlite') = 0 AND INSTR(name, 'XP_PROC') = 0 AND type='table' ORDER BY LENGTH(name), name"

                Dim reader As Data.SQLite.SQLiteDataReader
                reader = CommandSQLite.ExecuteReader()
                While reader.Read
                    tabelaSpisak.Rows.Add(reader(0), reader(1), reader(2))
                End While
                reader.Close()
                reader = Nothing

                For i As Integer = 0 To tabelaSpisak.Rows.Count - 1
                    CommandSQLite.CommandText = "DROP TABLE " & tabelaSpisak.Rows(i).Item("naziv").ToString
                    CommandSQLite.ExecuteNonQuery()
                Next

                ' The same filter and order are read from the copy, so each table is recreated
                ' from the copy's own CREATE text.
                CommandSQLite.CommandText = "SELECT name, sql, type FROM BB.SQLITE_MASTER where INSTR(name, 'sqlite') = 0 AND INSTR(name, 'XP_PROC') = 0 AND type='table' ORDER BY LENGTH(name), name"
                tabelaSpisak.Rows.Clear()

                reader = CommandSQLite.ExecuteReader()
                While reader.Read
                    tabelaSpisak.Rows.Add(reader(0), reader(1), reader(2))
                End While
                reader.Close()
                reader = Nothing

                For i As Integer = 0 To tabelaSpisak.Rows.Count - 1
                    CommandSQLite.CommandText = tabelaSpisak.Rows(i).Item("sql").ToString
                    CommandSQLite.ExecuteNonQuery()
                    ' Because the table was just created from the copy's SQL, the column order
                    ' matches and SELECT * lines up. For example, table Kupci gives "INSERT INTO
                    ' Kupci SELECT * FROM BB.Kupci".
                    CommandSQLite.CommandText = ("INSERT INTO " & tabelaSpisak.Rows(i).Item("naziv").ToString & " SELECT * FROM BB." & tabelaSpisak.Rows(i).Item("naziv").ToString)
                    CommandSQLite.ExecuteNonQuery()
                Next

                ' Indexes with NULL sql are the automatic ones behind PRIMARY KEY and UNIQUE
                ' constraints. The CREATE TABLE statements already rebuilt those, so they are
                ' skipped here.
                CommandSQLite.CommandText = "SELECT name, sql, type FROM BB.SQLITE_MASTER where type='trigger' OR (type='index' AND sql IS NOT NULL)"
                readerSqlite = CommandSQLite.ExecuteReader
                tabelaSpisak.Rows.Clear()

                While readerSqlite.Read
                    tabelaSpisak.Rows.Add(readerSqlite(0), readerSqlite(1), readerSqlite(2))
                End While
                readerSqlite.Close()
                readerSqlite = Nothing

                For i As Integer = 0 To tabelaSpisak.Rows.Count - 1
                    CommandSQLite.CommandText = tabelaSpisak.Rows(i).Item("sql").ToString
                    CommandSQLite.ExecuteNonQuery()
                Next

                CommandSQLite.CommandText = "SELECT name, sql, type FROM BB.SQLITE_MASTER where type='view'"
                tabelaSpisak.Rows.Clear()

                readerSqlite = CommandSQLite.ExecuteReader
                While readerSqlite.Read
                    tabelaSpisak.Rows.Add(readerSqlite(0), readerSqlite(1), readerSqlite(2))
                End While
                readerSqlite.Close()
                readerSqlite = Nothing

                For i As Integer = 0 To tabelaSpisak.Rows.Count - 1
                    CommandSQLite.CommandText = tabelaSpisak.Rows(i).Item("sql").ToString
                    CommandSQLite.ExecuteNonQuery()
                Next

                tnT.Commit()
                ' SQLite cannot run VACUUM inside a transaction, so it runs only after the commit.
                CommandSQLite.CommandText = "VACUUM"
                CommandSQLite.ExecuteNonQuery()

                daljeBackround = True
            Catch ex As Exception
                If tnT IsNot Nothing Then tnT.Rollback()
                PrikaziGresku(ex.Message)
                daljeBackround = False
            Finally
                Connection.Close()
            End Try
        End Using
        ' The result is the shared flag, so this return value and daljeBackround always agree.
        Return daljeBackround
    End Function

    Private Sub BackgroundWorkerRestore_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorkerRestore.RunWorkerCompleted, BackgroundWorkerSeljenjeRestore.RunWorkerCompleted
        Try
            If daljeBackround Then
                lbOpis.Text = "Uvoz podataka je uspješno završen"
                PromijeniSliku()
                Application.DoEvents()
                Dim strInternetPutanjaFakturiranje As String = String.Empty
                ' Here any path ending in "exe" is treated as a file, and the program started
                ' after restore is looked up in the same folder. Errors from this launch are
                ' swallowed by the empty Catch.
                If Me.strUpdateBazePath.EndsWith("exe") Then
                    strInternetPutanjaFakturiranje = Path.GetDirectoryName(Me.strUpdateBazePath)
                Else
                    strInternetPutanjaFakturiranje = strUpdateBazePath
                End If

                Dim ProcessInstall As New System.Diagnostics.Process
                ProcessInstall.StartInfo.FileName = strInternetPutanjaFakturiranje & "\Fakturiranje.exe"
                ProcessInstall.Start()
            Else
                Timer1.Enabled = True
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Worker threads call this method, so the call is marshalled to the form's thread and the
    ''' message box gets the form as its owner.
    ''' </summary>
    Private Sub PrikaziGresku(ByVal poruka As String)
        If InvokeRequired Then
            Invoke(New Action(Of String)(AddressOf PrikaziGresku), poruka)
        Else
            MessageBox.Show(Me, poruka, "Greška", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Writes a one-entry Deflate archive whose entry is named after the source file.
    ''' RaspakirajZipDatoteku later accepts it only into a destination with that same file name.
    ''' </summary>
    Private Sub SpremiZipDatoteku(ByVal sourceFile As String, ByVal destinationFile As String)
        If Not File.Exists(sourceFile) Then
            Throw New FileNotFoundException("Izvorna datoteka za sigurnosnu kopiju ne postoji.", sourceFile)
        End If

        If File.Exists(destinationFile) Then
            File.Delete(destinationFile)
        End If

        Dim zipWriter As ZipStorer = Nothing
        Try
            zipWriter = ZipStorer.Create(destinationFile, "InFakturiranje backup")
            zipWriter.AddFile(ZipStorer.Compression.Deflate, sourceFile, Path.GetFileName(sourceFile), "Baza podataka")
        Finally
            If zipWriter IsNot Nothing Then
                zipWriter.Close()
            End If
        End Try
    End Sub

    Private Sub RaspakirajZipIliStariGzip(ByVal sourceFile As String, ByVal destinationFile As String)
        ' Files that fail the header test are decoded as GZip instead.
        If JeStandardnaZipDatoteka(sourceFile) Then
            RaspakirajZipDatoteku(sourceFile, destinationFile)
            Exit Sub
        End If

        RaspakirajStariGzip(sourceFile, destinationFile)
    End Sub

    Private Function JeStandardnaZipDatoteka(ByVal sourceFile As String) As Boolean
        If Not File.Exists(sourceFile) Then
            Throw New FileNotFoundException("Datoteka sigurnosne kopije ne postoji.", sourceFile)
        End If

        Dim zipHeader(1) As Byte
        Using dataStream As New FileStream(sourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' True only if at least two bytes can be read and they equal 80 and 75. A file shorter
            ' than two bytes returns False and goes to the GZip path.
            Return dataStream.Read(zipHeader, 0, zipHeader.Length) = zipHeader.Length AndAlso
                   zipHeader(0) = 80 AndAlso
                   zipHeader(1) = 75
        End Using
    End Function

    Private Sub RaspakirajZipDatoteku(ByVal sourceFile As String, ByVal destinationFile As String)
        Dim zipReader As ZipStorer = Nothing
        Dim dir As List(Of ZipStorer.ZipFileEntry)
        Try
            zipReader = ZipStorer.Open(sourceFile, FileAccess.Read)
            If zipReader Is Nothing Then
                Throw New InvalidDataException("ZIP datoteka sigurnosne kopije nije ispravna.")
            End If

            dir = zipReader.ReadCentralDir()
            ' Rejects archives with more or fewer than one entry, or whose entry file name differs
            ' (ignoring case) from the destination's file name.
            If dir.Count <> 1 OrElse Not String.Equals(Path.GetFileName(dir(0).FilenameInZip), Path.GetFileName(destinationFile), StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("ZIP datoteka ne sadrži očekivanu bazu podataka.")
            End If

            If Not zipReader.ExtractFile(dir(0), destinationFile) Then
                Throw New InvalidDataException("Nije moguće raspakirati bazu podataka iz ZIP datoteke.")
            End If
        Finally
            If zipReader IsNot Nothing Then
                zipReader.Close()
            End If
        End Try
    End Sub

    Private Sub RaspakirajStariGzip(ByVal sourceFile As String, ByVal destinationFile As String)
        If Not File.Exists(sourceFile) Then
            Throw New FileNotFoundException("Datoteka sigurnosne kopije ne postoji.", sourceFile)
        End If

        ' A VB array declared with upper bound 65535 holds 65536 bytes, so the data is copied in
        ' 64 KB chunks.
        Dim buffer(65535) As Byte
        Using dataStream As New FileStream(sourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using zipStream As New System.IO.Compression.GZipStream(dataStream, IO.Compression.CompressionMode.Decompress)
                ' FileMode.Create truncates an existing destination before any data is written.
                Using destinationStream As New FileStream(destinationFile, FileMode.Create, FileAccess.Write, FileShare.None)
                    Dim bytesRead As Integer
                    Do
                        bytesRead = zipStream.Read(buffer, 0, buffer.Length)
                        If bytesRead > 0 Then
                            destinationStream.Write(buffer, 0, bytesRead)
                        End If
                    Loop While bytesRead > 0
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Switches the picture, shows the link that lets the user close at once, and arms Timer1. The
    ''' return value is always 1.
    ''' </summary>
    Public Function PromijeniSliku() As Byte
        slika.Image = My.Resources.backup1
        LinkLabel1.Visible = True
        Timer1.Enabled = True
        Return 1
    End Function

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Timer1 closes the form on its first tick, both after success and after failure.
        Me.Close()
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Timer1.Enabled = False
        Me.Close()
    End Sub

    Private Sub FormaBackup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The worker handlers set lbOpis.Text and other controls directly from their threads. This
        ' setting turns off the check that would otherwise throw on those calls.
        Control.CheckForIllegalCrossThreadCalls = False
    End Sub

    ''' <summary>
    ''' Polls until no process name contains "Fakturiranje", then starts the directory restore for
    ''' mode 2 or the directory backup for every other mode that reaches here.
    ''' </summary>
    Private Sub timerCekanjeFakturiranje_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerCekanjeFakturiranje.Tick
        Dim JePokrenuto As Boolean = True

        For Each Prc As Process In Process.GetProcesses
            ' Contains is case-sensitive and matches any process whose name includes the text. A
            ' process that ended after the list was taken has no name and is skipped.
            Dim strNaziv As String = String.Empty
            Try
                strNaziv = Prc.ProcessName
            Catch ex As InvalidOperationException
            End Try
            If strNaziv.Contains("Fakturiranje") Then
                lbOpis.Text = "Za nastavak postupka potrebno je ugasiti drabeRauriranje !!!"
                Application.DoEvents()
                JePokrenuto = False
                Exit For
            End If
        Next


        If JePokrenuto Then
            If Radnja = 2 Then
                BackgroundWorkerSeljenjeRestore.RunWorkerAsync()
            Else
                BackgroundWorkerSeljenjeBackup.RunWorkerAsync()
            End If
        End If
        ' The timer stays enabled only while a matching process was found, so the worker is
        ' started once.
        timerCekanjeFakturiranje.Enabled = Not JePokrenuto
    End Sub

    ''' <summary>
    ''' BeginInvoke posts MainSub to the message queue, so it runs after Shown returns and the form
    ''' has been painted.
    ''' </summary>
    Private Sub FormaBackup_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Application.DoEvents()
        Try
            If InvokeRequired Then
                Invoke(New MainSubDelegate(AddressOf MainSub))
            Else
                BeginInvoke(New MainSubDelegate(AddressOf MainSub))
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Delegate Sub MainSubDelegate()
End Class
