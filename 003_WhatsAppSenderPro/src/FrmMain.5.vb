' Hands selected attendance rows to an external Noor bridge through files, and writes the bridge's
' results back into the database. WriteNoorQueueFile turns the rows into a protocol-2 JSON batch
' tagged with a database identity taken from the connection string. It writes the batch as the
' pending file in the local bridge folder and also as a copy in the user's Downloads folder. A
' Windows Forms timer polls every 2.5 seconds. Each tick imports tab-separated .result files whose
' identity matches, applies them in one transaction per file, and reloads the upload grid when
' something was applied. The same partial class also runs form startup: Load styles the layout,
' and Shown checks activation and the complex-school choice before loading data once.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports zkemkeeper

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the JSON by hand, writing fields in a fixed order through the two Append helpers.
    ''' Every row must have the eight named cells. If AttendanceID or ContactID is not numeric,
    ''' Convert.ToInt32 throws before any file is written. The method returns the path of the
    ''' Downloads copy, not the bridge path.
    ''' </summary>
    Private Function WriteNoorQueueFile(batchId As Guid, attendanceDate As Date, selectedRows As List(Of DataGridViewRow)) As String
        Dim json As New StringBuilder()
        json.Append("{")
        ' Result files are accepted only when header field 1 is "2", so this version number and
        ' the readers below must change together.
        AppendNoorJsonNumber(json, "protocol", 2)
        json.Append(",")
        AppendNoorJsonString(json, "batchId", batchId.ToString("D"))
        json.Append(",")
        ' The result readers compare against this same identity, so results produced for another
        ' server or catalog are ignored.
        AppendNoorJsonString(json, "databaseId", GetNoorDatabaseIdentity())
        json.Append(",")
        AppendNoorJsonString(json, "attendanceDate", attendanceDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        json.Append(",")
        ' The round-trip "o" format with the invariant culture keeps the timestamp the same
        ' whatever the user's locale settings are.
        AppendNoorJsonString(json, "generatedAtUtc", DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture))
        json.Append(",")
        AppendNoorJsonString(json, "schoolName", GetAttendanceNotificationSchoolName())
        json.Append(",")
        ' The items key is written directly because its value is an array, which neither helper
        ' can produce.
        json.Append(""""c)
        json.Append("items")
        json.Append(""""c)
        json.Append(":[")

        For index = 0 To selectedRows.Count - 1
            ' Puts a comma before every element except the first. An empty selection yields
            ' "items":[].
            If index > 0 Then json.Append(",")
            Dim row = selectedRows(index)
            json.Append("{")
            AppendNoorJsonNumber(json, "attendanceId", Convert.ToInt32(row.Cells("AttendanceID").Value))
            json.Append(",")
            AppendNoorJsonNumber(json, "contactId", Convert.ToInt32(row.Cells("ContactID").Value))
            json.Append(",")
            AppendNoorJsonString(json, "nationalId", Convert.ToString(row.Cells("NationalID").Value))
            json.Append(",")
            AppendNoorJsonString(json, "studentName", Convert.ToString(row.Cells("StudentName").Value))
            json.Append(",")
            AppendNoorJsonString(json, "gradeName", Convert.ToString(row.Cells("GradeName").Value))
            json.Append(",")
            AppendNoorJsonString(json, "className", Convert.ToString(row.Cells("ClassName").Value))
            json.Append(",")
            AppendNoorJsonString(json, "attendanceStatus", Convert.ToString(row.Cells("AttendanceStatus").Value))
            json.Append(",")
            AppendNoorJsonString(json, "noorStatus", Convert.ToString(row.Cells("NoorStatus").Value))
            json.Append("}")
        Next

        json.Append("]}")

        Dim noorDirectory = GetNoorBridgeDirectory()
        Directory.CreateDirectory(noorDirectory)

        Dim jsonText = json.ToString()
        Dim finalPath = Path.Combine(noorDirectory, "pending-batch.json")
        Dim tempPath = finalPath & ".tmp"
        ' Writing to a .tmp file first means a reader of pending-batch.json sees either the
        ' previous batch or the complete new one, never a half-written file. UTF8Encoding(False)
        ' leaves out the byte order mark.
        File.WriteAllText(tempPath, jsonText, New UTF8Encoding(False))
        ' File.Replace needs an existing destination and File.Move fails when one exists, hence
        ' the branch. Only one pending batch is kept, and each new batch overwrites the last.
        If File.Exists(finalPath) Then
            File.Replace(tempPath, finalPath, Nothing)
        Else
            File.Move(tempPath, finalPath)
        End If

        Dim downloadsDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
        Directory.CreateDirectory(downloadsDirectory)
        ' The date and batch GUID make each Downloads copy unique, so copies accumulate. The
        ' DRAVOVO-Noor- prefix is the same one ImportNoorBridgeResults scans for in Downloads.
        Dim fileName = "DRAVOVO-Noor-" & attendanceDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & "-" & batchId.ToString("D") & ".json"
        Dim downloadPath = Path.Combine(downloadsDirectory, fileName)
        File.WriteAllText(downloadPath, jsonText, New UTF8Encoding(False))
        Return downloadPath
    End Function

    ''' <summary>
    ''' Writes "name":"value". A Nothing value becomes an empty string through JsonEscapeNoor.
    ''' Property names are not escaped, so callers pass only plain literals.
    ''' </summary>
    Private Sub AppendNoorJsonString(builder As StringBuilder, propertyName As String, propertyValue As String)
        builder.Append(""""c & propertyName & """")
        builder.Append(":")
        builder.Append(""""c & JsonEscapeNoor(propertyValue) & """")
    End Sub

    ''' <summary>
    ''' The invariant culture keeps the number as plain ASCII digits with an optional leading minus
    ''' sign.
    ''' </summary>
    Private Sub AppendNoorJsonNumber(builder As StringBuilder, propertyName As String, propertyValue As Integer)
        builder.Append(""""c & propertyName & """")
        builder.Append(":")
        builder.Append(propertyValue.ToString(CultureInfo.InvariantCulture))
    End Sub

    Private Function JsonEscapeNoor(value As String) As String
        If value Is Nothing Then Return ""
        Dim builder As New StringBuilder(value.Length + 16)
        For Each character In value
            Select Case character
                Case """"c
                    builder.Append("\""")
                Case "\"c
                    builder.Append("\\")
                Case ControlChars.Back
                    builder.Append("\b")
                Case ControlChars.FormFeed
                    builder.Append("\f")
                Case ControlChars.Lf
                    builder.Append("\n")
                Case ControlChars.Cr
                    builder.Append("\r")
                Case ControlChars.Tab
                    builder.Append("\t")
                Case Else
                    If character < " "c Then
                        builder.Append("\u")
                        builder.Append(AscW(character).ToString("x4"))
                    Else
                        builder.Append(character)
                    End If
            End Select
        Next
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Joins the trimmed, upper-cased server and catalog with a pipe. For example, Data Source
    ''' "srv\sql" and Initial Catalog "School" give "SRV\SQL|SCHOOL". Result headers carry this text
    ''' base64-encoded and must decode to exactly the same string.
    ''' </summary>
    Private Function GetNoorDatabaseIdentity() As String
        Dim connectionBuilder As New SqlConnectionStringBuilder(ConnectionString)
        Return connectionBuilder.DataSource.Trim().ToUpperInvariant() & "|" & connectionBuilder.InitialCatalog.Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Shared by the batch writer and the result poller, which reads its results subfolder.
    ''' </summary>
    Private Function GetNoorBridgeDirectory() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DRAVOVO", "NoorBridge")
    End Function

    ''' <summary>
    ''' Guid.Empty means no batch exists, so nothing is updated. Both UPDATEs run as one command,
    ''' marking the batch and all its items Error. Any exception is swallowed, so reporting a
    ''' failure can never throw back into the caller.
    ''' </summary>
    Private Sub MarkNoorBatchAsError(batchId As Guid, errorMessage As String)
        If batchId = Guid.Empty Then Return
        Try
            Using connection = New SqlConnection(ConnectionString)
                connection.Open()
                Using command = New SqlCommand("UPDATE dbo.NoorUploadBatches SET BatchState = N'Error', UpdatedAt = GETDATE() WHERE BatchID = @BatchID; UPDATE dbo.NoorUploadItems SET UploadState = N'Error', ResultMessage = @Message, UpdatedAt = GETDATE() WHERE BatchID = @BatchID;", connection)
                    command.Parameters.Add("@BatchID", SqlDbType.UniqueIdentifier).Value = batchId
                    command.Parameters.Add("@Message", SqlDbType.NVarChar, 1000).Value = errorMessage
                    command.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Stopping first ensures repeated starts never leave two timers polling. The Windows Forms
    ''' timer ticks on the UI thread, so the file and database work runs there.
    ''' </summary>
    Private Sub StartNoorResultTimer()
        StopNoorResultTimer()
        noorResultTimer = New Timer With {.Interval = 2500}
        AddHandler noorResultTimer.Tick, AddressOf NoorResultTimer_Tick
        noorResultTimer.Start()
    End Sub

    ''' <summary>
    ''' Safe to call when no timer exists. Clearing the field lets StartNoorResultTimer create a
    ''' fresh timer later.
    ''' </summary>
    Private Sub StopNoorResultTimer()
        If noorResultTimer IsNot Nothing Then
            Try
                noorResultTimer.Stop()
                RemoveHandler noorResultTimer.Tick, AddressOf NoorResultTimer_Tick
                noorResultTimer.Dispose()
            Catch
            End Try
            noorResultTimer = Nothing
        End If
    End Sub

    Private Sub NoorResultTimer_Tick(sender As Object, e As EventArgs)
        ' A missing or disposed grid means the upload screen has gone, so polling stops itself.
        If dgvNoorUpload Is Nothing OrElse dgvNoorUpload.IsDisposed Then
            StopNoorResultTimer()
            Return
        End If

        ' The grid is reloaded only when at least one result file was applied, which avoids a
        ' reload on every idle tick.
        If ImportNoorBridgeResults() Then LoadNoorUploadGrid()
    End Sub

    ''' <summary>
    ''' Gathers .result files from the bridge results folder and DRAVOVO-Noor-*.result files from
    ''' Downloads. Returns True only if at least one file was applied.
    ''' </summary>
    Private Function ImportNoorBridgeResults() As Boolean
        Dim resultsDirectory = Path.Combine(GetNoorBridgeDirectory(), "results")
        Dim resultPaths = New List(Of String)
        If Directory.Exists(resultsDirectory) Then
            resultPaths.AddRange(Directory.GetFiles(resultsDirectory, "*.result"))
        End If

        Dim downloadsDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
        If Directory.Exists(downloadsDirectory) Then
            resultPaths.AddRange(Directory.GetFiles(downloadsDirectory, "DRAVOVO-Noor-*.result"))
        End If

        If resultPaths.Count = 0 Then Return False

        Dim anyImported = False
        ' Any exception for a file, such as unreadable text, invalid base64, a database error or a
        ' failed move, is swallowed. The file then stays where it is and is tried again on the
        ' next tick.
        For Each resultPath In resultPaths
            Try
                Dim lines = File.ReadAllLines(resultPath, Encoding.UTF8)
                If lines.Length = 0 Then Continue For

                ' Pre-check: the version must be "2" and field 4 must decode to this database's
                ' identity. Files that fail are skipped and left in place, so they are re-read on
                ' every tick.
                Dim header = lines(0).Split(ControlChars.Tab)
                If header.Length < 5 OrElse header(1) <> "2" _
                    OrElse Encoding.UTF8.GetString(Convert.FromBase64String(header(4))) <> GetNoorDatabaseIdentity() Then Continue For

                ' A file that passed the pre-check is moved to processed even when
                ' ImportSingleNoorResult returns False, for example because of a bad marker or
                ' batch GUID.
                If ImportSingleNoorResult(resultPath) Then anyImported = True

                ' The processed folder sits under the bridge results folder, including for files
                ' found in Downloads.
                Dim processedDirectory = Path.Combine(resultsDirectory, "processed")
                Directory.CreateDirectory(processedDirectory)
                ' The millisecond timestamp prefix keeps names distinct when a result file with
                ' the same name arrives again.
                Dim processedFile = DateTime.Now.ToString("yyyyMMddHHmmssfff") & "_" & Path.GetFileName(resultPath)
                File.Move(resultPath, Path.Combine(processedDirectory, processedFile))
            Catch
            End Try
        Next

        Return anyImported
    End Function

    ''' <summary>
    ''' The header fields are a marker, the version "2", the batch GUID and, in field 4, the base64
    ''' identity; field 3 is not read. Each later line holds attendanceId, state and a base64
    ''' message, separated by tabs. Header problems return False without touching the database.
    ''' After a commit the method returns True, even when no line matched.
    ''' </summary>
    Private Function ImportSingleNoorResult(resultPath As String) As Boolean
        Dim lines = File.ReadAllLines(resultPath, Encoding.UTF8)
        If lines.Length < 2 Then Return False
        Dim header = lines(0).Split(ControlChars.Tab)
        If header.Length < 4 OrElse header(0) <> "DRAVOVO-NOOR-RESULT" OrElse header(1) <> "2" Then Return False
        If header.Length < 5 Then Return False
        ' Invalid base64 throws a FormatException here, which reaches the catch in
        ' ImportNoorBridgeResults.
        If Encoding.UTF8.GetString(Convert.FromBase64String(header(4))) <> GetNoorDatabaseIdentity() Then Return False
        Dim batchId As Guid
        If Not Guid.TryParse(header(2), batchId) Then Return False

        Using connection = New SqlConnection(ConnectionString)
            connection.Open()
            Using transaction = connection.BeginTransaction()
                Try
                    For index = 1 To lines.Length - 1
                        If String.IsNullOrWhiteSpace(lines(index)) Then Continue For
                        Dim values = lines(index).Split(ControlChars.Tab)
                        Dim attendanceId As Integer
                        ' Blank lines, lines with fewer than three fields and lines with a
                        ' non-integer attendance ID are skipped without failing the file.
                        If values.Length < 3 OrElse Not Integer.TryParse(values(0), attendanceId) Then Continue For

                        Dim state = values(1).Trim()
                        ' Lines with a state the upload grid knows (Saved, Matched, Filled,
                        ' NotFound, NeedsReview or Error) are applied. Lines with any other state
                        ' leave their item row unchanged.
                        If Array.IndexOf({"Saved", "Matched", "Filled", "NotFound", "NeedsReview", "Error"}, state) < 0 Then Continue For

                        Dim message = ""
                        Try
                            ' If the message is not valid base64, the raw field text is stored
                            ' instead.
                            message = Encoding.UTF8.GetString(Convert.FromBase64String(values(2)))
                        Catch
                            message = values(2)
                        End Try

                        ' Filtering on both BatchID and AttendanceID means a line for an
                        ' attendance outside this batch updates nothing.
                        Using command = New SqlCommand("UPDATE dbo.NoorUploadItems SET UploadState = @UploadState, ResultMessage = @ResultMessage, UpdatedAt = GETDATE() WHERE BatchID = @BatchID AND AttendanceID = @AttendanceID", connection, transaction)
                            command.Parameters.Add("@UploadState", SqlDbType.NVarChar, 30).Value = state
                            command.Parameters.Add("@ResultMessage", SqlDbType.NVarChar, 1000).Value = message
                            command.Parameters.Add("@BatchID", SqlDbType.UniqueIdentifier).Value = batchId
                            command.Parameters.Add("@AttendanceID", SqlDbType.Int).Value = attendanceId
                            command.ExecuteNonQuery()
                        End Using
                    Next

                    ' Recomputes the batch state from all its items. It is Saved, and ConfirmedAt
                    ' is stamped, only when every item is Saved. It is InProgress when any item is
                    ' Matched or Filled, and Queued otherwise. Example: three items with 2 Saved
                    ' and 1 NotFound give SavedItems 2 ≠ 3 and FilledItems 0, so Queued. This also
                    ' overwrites an Error state set by MarkNoorBatchAsError.
                    Using command = New SqlCommand("UPDATE B SET BatchState = CASE WHEN X.TotalItems > 0 AND X.SavedItems = X.TotalItems THEN N'Saved' WHEN X.FilledItems > 0 THEN N'InProgress' ELSE N'Queued' END, UpdatedAt = GETDATE(), ConfirmedAt = CASE WHEN X.TotalItems > 0 AND X.SavedItems = X.TotalItems THEN GETDATE() ELSE B.ConfirmedAt END FROM dbo.NoorUploadBatches B CROSS APPLY (SELECT COUNT(*) AS TotalItems, SUM(CASE WHEN I.UploadState = N'Saved' THEN 1 ELSE 0 END) AS SavedItems, SUM(CASE WHEN I.UploadState IN (N'Matched', N'Filled') THEN 1 ELSE 0 END) AS FilledItems FROM dbo.NoorUploadItems I WHERE I.BatchID = B.BatchID) X WHERE B.BatchID = @BatchID", connection, transaction)
                        command.Parameters.Add("@BatchID", SqlDbType.UniqueIdentifier).Value = batchId
                        command.ExecuteNonQuery()
                    End Using

                    ' The file's item updates and the batch recount take effect together or not at
                    ' all.
                    transaction.Commit()
                Catch
                    ' Rollback errors are ignored so the original exception is the one rethrown.
                    Try
                        transaction.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Tries three usual Chrome install paths and starts the first that exists, passing the portal
    ''' URL quoted. If none exists, the URL is opened through the shell's default handler. Any
    ''' failure is shown in a message box.
    ''' </summary>
    Private Sub OpenNoorInChrome()
        Try
            Dim chromeCandidates = {
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Google", "Chrome", "Application", "chrome.exe"),
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "Google", "Chrome", "Application", "chrome.exe"),
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Google", "Chrome", "Application", "chrome.exe")
            }

            For Each chromePath In chromeCandidates
                If Not String.IsNullOrWhiteSpace(chromePath) AndAlso File.Exists(chromePath) Then
                    Process.Start(New ProcessStartInfo With {
                        .FileName = chromePath,
                        .Arguments = """" & NoorPortalUrl & """",
                        .UseShellExecute = True
                    })
                    Return
                End If
            Next

            Process.Start(New ProcessStartInfo With {
                .FileName = NoorPortalUrl,
                .UseShellExecute = True
            })
        Catch ex As Exception
            MessageBox.Show("تعذر فتح Google Chrome:" & Environment.NewLine & ex.Message, "الرفع إلى نور", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub NoorUploadGrid_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If dgvNoorUpload Is Nothing OrElse e.RowIndex < 0 Then Exit Sub
        Dim row = dgvNoorUpload.Rows(e.RowIndex)
        ' The row's Tag holds its upload state, compared case-insensitively. A row with no Tag
        ' gives an empty string and keeps its style, as does any state not listed, such as Queued.
        Select Case Convert.ToString(row.Tag).ToLowerInvariant()
            Case "saved"
                row.DefaultCellStyle.BackColor = Color.FromArgb(229, 247, 238)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(0, 125, 82)
            Case "notfound", "error"
                row.DefaultCellStyle.BackColor = Color.FromArgb(255, 235, 235)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(190, 55, 55)
            Case "needsreview"
                row.DefaultCellStyle.BackColor = Color.FromArgb(255, 244, 222)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(183, 102, 18)
            Case "matched", "filled"
                row.DefaultCellStyle.BackColor = Color.FromArgb(231, 241, 253)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(38, 100, 175)
        End Select
    End Sub

    ''' <summary>
    ''' The form starts fully transparent while the sidebar, header and panels are styled and
    ''' arranged.
    ''' </summary>
    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Opacity = 0
        Me.DoubleBuffered = True
        tmrClock.Start()

        ApplySideMenuStyle()
        FormatSidebarButtons()
        RemoveProgramHeaderCaption()
        ApplyMainHeaderStyle()
        BuildHeaderZenletra7Logo()
        If btnSchoolInfo IsNot Nothing Then
            btnSchoolInfo.Text = "بيانات المدرسة"
            btnSchoolInfo.Visible = True
            btnSchoolInfo.Enabled = True
        End If

        pnlBody.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        pnlSidebar.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        pnlMainContent.RightToLeft = System.Windows.Forms.RightToLeft.Yes

        ArrangeMainLayout()
        ArrangeBodyPanels()

        pnlMainContent.BackColor = Color.FromArgb(247, 249, 252)

        InitializePlatformReadOnlyProtection()
        InitializeSystemStatisticsIdleMode()
    End Sub

    Private Sub StartPlatformPresenceTimer()
        ' Secondary devices never report presence. The null check keeps repeated calls from
        ' creating a second timer.
        If IsSecondaryDevice OrElse platformPresenceTimer IsNot Nothing Then Return

        platformPresenceTimer = New Timer With {.Interval = 30000}
        AddHandler platformPresenceTimer.Tick, AddressOf PlatformPresenceTick
        platformPresenceTimer.Start()
        ' Calls the handler directly so the first presence report goes out now rather than after
        ' 30 seconds.
        PlatformPresenceTick(Me, EventArgs.Empty)
    End Sub

    Private Sub FrmMain_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Try
            If Me.IsDisposed OrElse Me.WindowState = FormWindowState.Minimized Then Exit Sub
            ' تحديث بصري خفيف بعد العودة من نافذة أخرى
            Me.BeginInvoke(New MethodInvoker(
                Sub()
                    Try
                        If Me.IsDisposed Then Exit Sub
                        Me.Invalidate(False)
                        If pnlMainContent IsNot Nothing AndAlso Not pnlMainContent.IsDisposed Then
                            pnlMainContent.Invalidate(False)
                        End If
                    Catch
                    End Try
                End Sub))
        Catch
        End Try
    End Sub

    Private Sub FrmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Shown can fire again, so the flag makes startup run only once.
        If startupLoadingCompleted Then Exit Sub
        If Not EnsurePlatformActivation() Then
            Me.Close()
            Exit Sub
        End If
        ' For a complex activation, the school chosen at login must match the active database and
        ' ministry number, ignoring case. If either is empty or differs, the form closes.
        If IsComplexActivation() Then
            Dim chosenDb = If(FrmLogin.SelectedComplexSchoolDatabase, "").Trim()
            Dim chosenCode = If(FrmLogin.SelectedComplexSchoolCode, "").Trim()
            Dim activeDb = If(ActiveSchoolDatabase, "").Trim()
            Dim activeCode = If(ActiveSchoolMinistryNumber, "").Trim()
            If chosenDb = "" OrElse chosenCode = "" _
                OrElse Not String.Equals(chosenDb, activeDb, StringComparison.OrdinalIgnoreCase) _
                OrElse Not String.Equals(chosenCode, activeCode, StringComparison.OrdinalIgnoreCase) Then
                AppMsg.Error("لم يتم تثبيت اختيار مدرسة المجمع بشكل صحيح أثناء تسجيل الدخول. أعد تسجيل الدخول واختر المدرسة.")
                Me.Close()
                Exit Sub
            End If
        End If
        ' The flag is set before the long load, so a later Shown event cannot start a second load.
        startupLoadingCompleted = True
        StartPlatformPresenceTimer()
        OpenScreenWithWait("جاري تشغيل النظام وتحميل البيانات...", AddressOf LoadApplicationStartup)
        ScheduleZenletra7ReleaseNotesAfterLoading()
    End Sub

    ''' <summary>
    ''' Runs under OpenScreenWithWait. Device registration, the session and subscription info need a
    ''' working connection. Student totals, the status bar and the welcome screen load either way.
    ''' </summary>
    Private Sub LoadApplicationStartup()
        CheckForDesktopUpdate()
        If DbHelper.TestConnection() Then
            RegisterCurrentSchoolDevice()
            If Not IsSecondaryDevice Then InitializeWhatsAppSchoolSession()
            LoadSidebarSubscriptionInfo()
        Else
            ShowSidebarSubscriptionUnavailable("تعذر الاتصال بقاعدة البيانات")
        End If

        LoadTotalStudents()
        UpdateStatusBar()
        ShowWelcomeScreen()
    End Sub

    Private Sub PlayFingerprintThankYou()
        ' The voice plays only when the device SDK object exists and reports a connection.
        ' Playback errors are shown to the user.
        If fingerprintSdk IsNot Nothing AndAlso fingerprintSdkConnected Then
            Try
                fingerprintSdk.PlayVoiceByIndex(0)
            Catch ex As Exception
                AppMsg.Error("تعذر تشغيل صوت الجهاز:" & vbCrLf & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Secondary devices return the result of TryGetSecondaryMainComplexActivation. On the main
    ''' device, a stored activation code with the complex prefix counts only when its view flag is
    ''' "1" and its activated device key equals this device's key. Otherwise the result falls back
    ''' to the prefix of the PlatformActivationSchoolCode setting.
    ''' </summary>
    Private Function IsComplexActivation() As Boolean
        If IsSecondaryDevice Then
            Dim sd As String = "", sc As String = "", sn As String = ""
            Return TryGetSecondaryMainComplexActivation(sd, sc, sn)
        End If
        Dim activationView As String = "", activationCode As String = "", deviceKey As String = "", activatedDeviceKey As String = ""
        If TryReadMainComplexActivation(activationView, activationCode, deviceKey, activatedDeviceKey) AndAlso activationCode.StartsWith(COMPLEX_CODE_PREFIX, StringComparison.OrdinalIgnoreCase) Then
            Return activationView = "1" AndAlso activatedDeviceKey <> "" AndAlso String.Equals(activatedDeviceKey, GetPlatformDeviceKey(), StringComparison.OrdinalIgnoreCase)
        End If
        Return GetSystemSetting("PlatformActivationSchoolCode", "").Trim().ToUpperInvariant().StartsWith(COMPLEX_CODE_PREFIX, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
