Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Threading

''' <summary>
''' Module-level fields carry state between Main, which fills them from the command line on the UI
''' thread, and RunUpdate, which reads them on a background thread after the form is shown.
''' </summary>
Module Program

    ''' <summary>
    ''' Fixed root that holds one job folder per version plus a Backups subfolder; it is created on
    ''' demand by RunUpdate.
    ''' </summary>
    Private Const UpdateRootFolder As String = "C:\ProgramData\DRAVOVO\Updates"

    ''' <summary>
    ''' Created by Main before Application.Run. RunUpdate, ShowStage and DownloadUpdateFile all
    ''' assume it is already set.
    ''' </summary>
    Private updaterForm As FrmUpdater = Nothing

    ''' <summary>
    ''' Filled once from args(0) to args(5) in Main and not changed afterwards.
    ''' </summary>
    Private downloadUrl As String = ""
    Private expectedSha256 As String = ""
    Private targetExePath As String = ""
    Private targetProcessId As Integer = 0
    Private newVersion As String = ""
    Private updateNotes As String = ""

    ''' <summary>
    ''' Computed at the start of RunUpdate. RestoreBackup and the cleanup step depend on these paths
    ''' staying fixed for the whole run.
    ''' </summary>
    Private backupFolder As String = ""
    Private targetFolder As String = ""
    Private extractFolder As String = ""
    Private zipPath As String = ""

    ''' <summary>
    ''' Set to True only as the last step of a fully successful RunUpdate. Main reads it after the
    ''' form closes to decide whether to launch the target program.
    ''' </summary>
    Private updateCompletedSuccessfully As Boolean = False

    ''' <summary>
    ''' WinForms and message boxes require a single-threaded apartment on the main thread.
    ''' </summary>
    <STAThread>
    Public Sub Main(args As String())

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Try

            ' All six positional arguments are required. With fewer, only a warning is shown and
            ' nothing is downloaded or touched.
            If args Is Nothing OrElse args.Length < 6 Then

                MessageBox.Show(
                    "بيانات التحديث غير مكتملة.",
                    "IxteNex",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)

                Return
            End If

            downloadUrl = args(0).Trim()
            expectedSha256 = args(1).Trim()
            targetExePath = args(2).Trim()

            ' A missing or non-numeric process id leaves targetProcessId at 0, which makes
            ' WaitForZenletra7ToClose skip waiting entirely.
            Integer.TryParse(args(3), targetProcessId)

            newVersion = args(4).Trim()
            updateNotes = args(5).Trim()

            If String.IsNullOrWhiteSpace(downloadUrl) Then
                Throw New Exception("رابط ملف التحديث غير موجود.")
            End If

            If String.IsNullOrWhiteSpace(targetExePath) Then
                Throw New Exception("مسار برنامج DRAVOVO غير موجود.")
            End If

            ' The install folder is the directory of the target executable. Every extracted file
            ' is copied relative to this folder.
            targetFolder = Path.GetDirectoryName(targetExePath)

            If String.IsNullOrWhiteSpace(targetFolder) OrElse
               Not Directory.Exists(targetFolder) Then

                Throw New Exception("تعذر تحديد مجلد تثبيت DRAVOVO.")
            End If

            ' The update work starts only from the Shown handler, so the window is visible before
            ' any stage text or progress is reported.
            updaterForm = New FrmUpdater()
            updaterForm.SetVersion(newVersion)

            AddHandler updaterForm.Shown, AddressOf FrmUpdater_Shown

            Application.Run(updaterForm)

            ' Application.Run blocks until the form is closed, so this check sees the flag that
            ' the worker thread set before the user closed the window.
            If updateCompletedSuccessfully Then
                StartDravovo()
            End If

        Catch ex As Exception

            MessageBox.Show(
                ex.Message,
                "IxteNex",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)

        End Try

    End Sub

    ''' <summary>
    ''' Runs the update on a separate thread so the form's message loop stays free to repaint while
    ''' RunUpdate blocks on sleeps, downloads and copies.
    ''' </summary>
    Private Sub FrmUpdater_Shown(sender As Object, e As EventArgs)

        Dim updateThread As New Thread(AddressOf RunUpdate)

        ' As a background thread it is terminated if the form is closed mid-update, which also
        ' ends the process.
        updateThread.IsBackground = True
        updateThread.Start()

    End Sub

    ''' <summary>
    ''' Stages run in a fixed order: wait for the target to exit, download, verify the hash,
    ''' extract, back up, copy into the install folder, check the executable. Any exception lands in
    ''' the outer Catch and is shown on the form.
    ''' </summary>
    Private Sub RunUpdate()

        Try

            ShowStage("جاري تجهيز التحديث...", 2, 900)

            Directory.CreateDirectory(UpdateRootFolder)

            ' Invalid file-name characters in the version become underscores, for example
            ' "2.1/beta" becomes "2.1_beta". The result names both the job folder and the zip
            ' file.
            Dim safeVersion As String = SanitizeFolderName(newVersion)

            ' An empty or blank version falls back to a timestamp, so the job folder name is never
            ' empty.
            If safeVersion = "" Then
                safeVersion = DateTime.Now.ToString("yyyyMMddHHmmss")
            End If

            Dim updateJobFolder As String =
                Path.Combine(UpdateRootFolder, safeVersion)

            Directory.CreateDirectory(updateJobFolder)

            zipPath =
                Path.Combine(
                    updateJobFolder,
                    "DRAVOVO_Update_" & safeVersion & ".zip")

            extractFolder =
                Path.Combine(
                    updateJobFolder,
                    "Extracted")

            ' The backup folder name adds the current time to the version, so rerunning the same
            ' version never overwrites an earlier backup.
            backupFolder =
                Path.Combine(
                    UpdateRootFolder,
                    "Backups",
                    safeVersion & "_" & DateTime.Now.ToString("yyyyMMdd_HHmmss"))

            ShowStage("جاري إغلاق منصة DRAVOVO بأمان...", 5, 700)

            ' Files of a running program cannot be overwritten reliably, so the update waits for
            ' the given process to exit before anything is copied.
            WaitForZenletra7ToClose(targetProcessId)

            ShowStage("جاري تنزيل ملفات التحديث...", 8, 700)

            ServicePointManager.SecurityProtocol =
                SecurityProtocolType.Tls12

            ' A leftover zip from an earlier run of the same version is removed. A failed delete
            ' is ignored because FileMode.Create in the download overwrites the file anyway.
            If File.Exists(zipPath) Then
                Try
                    File.Delete(zipPath)
                Catch
                End Try
            End If

            DownloadUpdateFile(downloadUrl, zipPath)

            If Not File.Exists(zipPath) Then
                Throw New Exception("لم يتم تنزيل ملف التحديث.")
            End If

            ShowStage("تم تنزيل ملفات التحديث", 55, 700)

            ShowStage("جاري التحقق من سلامة ملف التحديث...", 60, 900)

            ' The hash check runs only when a hash was passed. With an empty argument the download
            ' is used unverified.
            If Not String.IsNullOrWhiteSpace(expectedSha256) Then

                Dim actualSha256 As String = CalculateSha256(zipPath)

                ' CalculateSha256 returns lowercase hex, and the comparison ignores case, so an
                ' uppercase expected hash still matches.
                If Not String.Equals(
                    actualSha256,
                    expectedSha256,
                    StringComparison.OrdinalIgnoreCase) Then

                    ' A zip that fails the check is deleted before the error is raised, so it is
                    ' never extracted on a later step.
                    Try
                        File.Delete(zipPath)
                    Catch
                    End Try

                    Throw New Exception(
                        "فشل التحقق من سلامة ملف التحديث." & Environment.NewLine &
                        "لم يتم تعديل ملفات DRAVOVO.")
                End If

            End If

            ShowStage("تم التحقق من سلامة التحديث", 65, 700)

            ShowStage("جاري تجهيز ملفات التحديث...", 68, 800)

            ' The extract folder is recreated empty because ExtractToDirectory fails when a file
            ' it would write already exists.
            If Directory.Exists(extractFolder) Then
                Directory.Delete(extractFolder, True)
            End If

            Directory.CreateDirectory(extractFolder)

            ZipFile.ExtractToDirectory(zipPath, extractFolder)

            Dim sourceFiles As String() =
                Directory.GetFiles(
                    extractFolder,
                    "*",
                    SearchOption.AllDirectories)

            ' An archive that holds only empty folders yields no files and is rejected here,
            ' before any backup or copy.
            If sourceFiles Is Nothing OrElse sourceFiles.Length = 0 Then
                Throw New Exception("ملف التحديث لا يحتوي على ملفات صالحة.")
            End If

            ShowStage("تم تجهيز ملفات التحديث", 72, 600)

            ShowStage("جاري إنشاء نسخة احتياطية آمنة...", 74, 900)

            Directory.CreateDirectory(backupFolder)

            Dim processed As Integer = 0

            For Each sourceFile In sourceFiles

                Dim relativePath As String =
                    GetRelativeFilePath(
                        extractFolder,
                        sourceFile)

                Dim targetFile As String =
                    Path.Combine(
                        targetFolder,
                        relativePath)

                ' Only files that the update will overwrite are backed up. Files that are new in
                ' the update have no backup, so RestoreBackup leaves them in place.
                If File.Exists(targetFile) Then

                    Dim backupFile As String =
                        Path.Combine(
                            backupFolder,
                            relativePath)

                    Dim backupDirectory As String =
                        Path.GetDirectoryName(backupFile)

                    If Not String.IsNullOrWhiteSpace(backupDirectory) AndAlso
                       Not Directory.Exists(backupDirectory) Then

                        Directory.CreateDirectory(backupDirectory)
                    End If

                    File.Copy(
                        targetFile,
                        backupFile,
                        True)

                End If

                processed += 1

                ' The backup stage maps progress to the 74–80 band. For example, with 10 files,
                ' after 5 the value is 74 + CInt(0.5 * 6) = 77.
                Dim backupProgress As Integer =
                    74 + CInt((processed / Math.Max(1, sourceFiles.Length)) * 6)

                updaterForm.SetProgress(
                    Math.Min(80, backupProgress))

            Next

            ShowStage("جاري تثبيت الإصدار الجديد...", 82, 1100)

            ' Only a failure in the copy loop triggers a restore. Failures during backup happen
            ' before any install file is changed.
            Try

                Dim installed As Integer = 0

                For Each sourceFile In sourceFiles

                    Dim relativePath As String =
                        GetRelativeFilePath(
                            extractFolder,
                            sourceFile)

                    Dim targetFile As String =
                        Path.Combine(
                            targetFolder,
                            relativePath)

                    Dim targetDirectory As String =
                        Path.GetDirectoryName(targetFile)

                    If Not String.IsNullOrWhiteSpace(targetDirectory) AndAlso
                       Not Directory.Exists(targetDirectory) Then

                        Directory.CreateDirectory(targetDirectory)
                    End If

                    File.Copy(
                        sourceFile,
                        targetFile,
                        True)

                    installed += 1

                    ' The install stage maps progress to the 82–95 band. With 10 files, after 5
                    ' the value is 82 + CInt(6.5) = 88, because CInt rounds half to even.
                    Dim installProgress As Integer =
                        82 + CInt((installed / Math.Max(1, sourceFiles.Length)) * 13)

                    updaterForm.SetProgress(
                        Math.Min(95, installProgress))

                Next

            Catch ex As Exception

                ' If RestoreBackup itself fails, its exception replaces the one below and carries
                ' its own message.
                updaterForm.SetStatus(
                    "حدث خطأ، جاري إعادة النسخة السابقة...")

                RestoreBackup(
                    backupFolder,
                    targetFolder)

                Throw New Exception(
                    "فشل تثبيت التحديث وتمت إعادة النسخة السابقة." & Environment.NewLine &
                    ex.Message)

            End Try

            ' Cleanup failures are ignored. The extracted copy is no longer needed, and the zip is
            ' kept in the job folder.
            ShowStage("جاري إنهاء عملية التحديث...", 97, 800)

            Try
                If Directory.Exists(extractFolder) Then
                    Directory.Delete(extractFolder, True)
                End If
            Catch
            End Try

            ' After copying, the target executable must exist. Otherwise the backup is put back
            ' and the run counts as failed.
            If Not File.Exists(targetExePath) Then
                RestoreBackup(backupFolder, targetFolder)
                Throw New Exception("لم يتم العثور على ملف تشغيل DRAVOVO بعد التحديث.")
            End If

            ShowStage("تم تثبيت التحديث بنجاح", 100, 900)

            ' The flag is set before SetCompleted so that Main already sees True whenever the user
            ' closes the completed form.
            updateCompletedSuccessfully = True

            updaterForm.SetCompleted(newVersion)

        Catch ex As Exception

            updateCompletedSuccessfully = False

            ' The form is normally present by now. The message-box branch only covers a run
            ' without a form.
            If updaterForm IsNot Nothing Then
                updaterForm.SetError(ex.Message)
            Else
                MessageBox.Show(
                    ex.Message,
                    "IxteNex",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Streams the response straight to disk in 8 KB chunks and maps the download to the 8–55
    ''' progress band. HTTP errors surface as WebException from GetResponse.
    ''' </summary>
    Private Sub DownloadUpdateFile(url As String, destinationPath As String)

        Dim request As HttpWebRequest =
            CType(WebRequest.Create(url), HttpWebRequest)

        request.Method = "GET"
        request.UserAgent = "IxteNex"
        ' Timeout covers getting the response and ReadWriteTimeout covers each read, both set to
        ' 30 seconds.
        request.Timeout = 30000
        request.ReadWriteTimeout = 30000

        Using response As HttpWebResponse =
            CType(request.GetResponse(), HttpWebResponse)

            ' ContentLength is -1 when the server sends no length. In that case the loop writes
            ' data without reporting per-chunk progress.
            Dim totalBytes As Long = response.ContentLength

            Using responseStream As Stream = response.GetResponseStream()

                Using fileStream As FileStream =
                    New FileStream(
                        destinationPath,
                        FileMode.Create,
                        FileAccess.Write,
                        FileShare.None)

                    Dim buffer(8191) As Byte
                    Dim totalRead As Long = 0
                    Dim bytesRead As Integer
                    Dim lastPercent As Integer = -1

                    Do
                        bytesRead = responseStream.Read(
                            buffer,
                            0,
                            buffer.Length)

                        ' Read returns 0 only at the end of the stream, which ends the download.
                        If bytesRead <= 0 Then
                            Exit Do
                        End If

                        fileStream.Write(
                            buffer,
                            0,
                            bytesRead)

                        totalRead += bytesRead

                        If totalBytes > 0 Then

                            ' For example, 500 of 1000 bytes gives 50%, so the stage value is 8 +
                            ' CInt(23.5) = 32.
                            Dim downloadPercent As Integer =
                                CInt((totalRead * 100) / totalBytes)

                            Dim stageProgress As Integer =
                                8 + CInt((downloadPercent * 47) / 100)

                            updaterForm.SetProgress(
                                Math.Min(55, stageProgress))

                            ' The status text changes only when the whole percentage changes,
                            ' which avoids resetting it on every 8 KB chunk.
                            If downloadPercent <> lastPercent Then

                                updaterForm.SetStatus(
                                    "جاري تنزيل ملفات التحديث... " &
                                    downloadPercent.ToString() & "%")

                                lastPercent = downloadPercent

                            End If

                        End If

                    Loop

                End Using

            End Using

        End Using

        ' Forces the end of the download band even when no length was known and no progress was
        ' reported.
        updaterForm.SetProgress(55)

    End Sub

    Private Sub StartDravovo()

        Dim startInfo As New ProcessStartInfo()

        startInfo.FileName = targetExePath
        startInfo.WorkingDirectory = targetFolder
        ' Shell execution starts the program as its own process, independent of this updater,
        ' which then exits.
        startInfo.UseShellExecute = True

        Process.Start(startInfo)

    End Sub

    ''' <summary>
    ''' Waits at most 20 seconds for the given process to exit. If it is still running afterwards,
    ''' the update stops before any file is touched.
    ''' </summary>
    Private Sub WaitForZenletra7ToClose(processId As Integer)

        ' A process id of 0 or less, including a failed parse in Main, means there is nothing to
        ' wait for.
        If processId <= 0 Then
            Return
        End If

        Try

            ' GetProcessById throws ArgumentException when no process has this id. The Catch below
            ' treats that as already closed.
            Dim targetProcess As Process = Process.GetProcessById(processId)

            If targetProcess.HasExited Then
                Return
            End If

            targetProcess.WaitForExit(20000)

            If Not targetProcess.HasExited Then
                Throw New Exception("تعذر إغلاق DRAVOVO لإتمام التحديث.")
            End If

        Catch ex As ArgumentException
            ' العملية تم إغلاقها مسبقاً
        End Try

    End Sub

    ''' <summary>
    ''' Hashes the whole file as a stream and returns 64 lowercase hex characters without
    ''' separators, the format compared in RunUpdate.
    ''' </summary>
    Private Function CalculateSha256(filePath As String) As String

        Using fileStream As FileStream = File.OpenRead(filePath)

            Using sha As SHA256 = SHA256.Create()

                Dim hash As Byte() =
                    sha.ComputeHash(fileStream)

                Return BitConverter.ToString(hash) _
                    .Replace("-", "") _
                    .ToLowerInvariant()
            End Using

        End Using

    End Function

    ''' <summary>
    ''' Turns a full path under rootFolder into a path relative to it, so the same relative path can
    ''' be joined onto the install folder or the backup folder.
    ''' </summary>
    Private Function GetRelativeFilePath(rootFolder As String,
                                         fullFilePath As String) As String

        ' A trailing separator is appended so that a root "C:\X\Ex" cannot match a sibling such as
        ' "C:\X\Extra\a.dll".
        Dim normalizedRoot As String =
            rootFolder.TrimEnd(Path.DirectorySeparatorChar) _
            & Path.DirectorySeparatorChar

        If fullFilePath.StartsWith(
            normalizedRoot,
            StringComparison.OrdinalIgnoreCase) Then

            ' For example, root "C:\U\Extracted" and file "C:\U\Extracted\bin\a.dll" give
            ' "bin\a.dll".
            Return fullFilePath.Substring(normalizedRoot.Length)
        End If

        ' A path outside the root keeps only its file name, so it lands at the top of the
        ' destination folder.
        Return Path.GetFileName(fullFilePath)

    End Function

    ''' <summary>
    ''' Copies every file in the backup tree back over the install folder, creating subfolders as
    ''' needed. It only overwrites files and never deletes any.
    ''' </summary>
    Private Sub RestoreBackup(sourceBackupFolder As String,
                              destinationTargetFolder As String)

        Try

            ' A missing backup folder means nothing was backed up, so there is nothing to restore.
            If Not Directory.Exists(sourceBackupFolder) Then
                Return
            End If

            Dim backupFiles As String() =
                Directory.GetFiles(
                    sourceBackupFolder,
                    "*",
                    SearchOption.AllDirectories)

            For Each backupFile In backupFiles

                Dim relativePath As String =
                    GetRelativeFilePath(
                        sourceBackupFolder,
                        backupFile)

                Dim restoreTarget As String =
                    Path.Combine(
                        destinationTargetFolder,
                        relativePath)

                Dim restoreDirectory As String =
                    Path.GetDirectoryName(restoreTarget)

                If Not String.IsNullOrWhiteSpace(restoreDirectory) AndAlso
                   Not Directory.Exists(restoreDirectory) Then

                    Directory.CreateDirectory(restoreDirectory)
                End If

                File.Copy(
                    backupFile,
                    restoreTarget,
                    True)

            Next

        Catch ex As Exception
            ' Any copy failure stops the restore partway. The rethrown message marks it as
            ' incomplete and appends the original error.
            Throw New Exception(
                "تعذر إعادة النسخة السابقة بالكامل." & Environment.NewLine &
                ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Null gives "". Otherwise the value is trimmed and each invalid file-name character is
    ''' replaced with an underscore, never removed.
    ''' </summary>
    Private Function SanitizeFolderName(value As String) As String

        If value Is Nothing Then
            Return ""
        End If

        Dim result As String = value.Trim()

        For Each invalidChar As Char In Path.GetInvalidFileNameChars()
            result = result.Replace(invalidChar, "_"c)
        Next

        Return result

    End Function

    ''' <summary>
    ''' Sets the stage text and progress, then blocks the calling worker thread so each stage stays
    ''' visible for at least the given time.
    ''' </summary>
    Private Sub ShowStage(text As String,
                          progress As Integer,
                          minimumMilliseconds As Integer)

        updaterForm.SetStatus(text)
        updaterForm.SetProgress(progress)

        ' Passing 0 or a negative value skips the pause.
        If minimumMilliseconds > 0 Then
            Thread.Sleep(minimumMilliseconds)
        End If

    End Sub

End Module
