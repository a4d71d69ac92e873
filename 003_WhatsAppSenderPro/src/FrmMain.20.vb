' Backup, restore and contact-grid screens of the main form. Database backups go to a local folder
' chosen by GetBestLocalBackupFolder, and are then copied to OneDrive and Google Drive folders
' when those sync clients are running. CheckBackupFolders reuses the same folder lookups to report
' which targets are usable. Restore works through the master database so it can take the target
' database offline while it is replaced. The groups page and contact-grid handlers read from and
' write to the WhatsAppContacts data and keep the select-all header in step with the row
' checkboxes.
Imports ZXing
Imports System.IO
Imports System.Data.SqlClient
Partial Public Class FrmMain
    Inherits Form

#Region "Restore Database Backup"
    ''' <summary>
    ''' Builds a borderless right-to-left confirmation dialog in code and returns True only when the
    ''' Yes button was pressed. Closing the dialog any other way leaves the captured flag False.
    ''' </summary>
    Private Function ShowStyledConfirm(title As String, messageText As String) As Boolean
        ' Accent colour components, used for the header band and the painted frame.
        Const BgR As Integer = 245, BgG As Integer = 124, BgB As Integer = 0  ' #F57C00
        Dim confirmed As Boolean = False
        Dim dlg As New Form()
        dlg.Text = title
        dlg.StartPosition = FormStartPosition.CenterParent
        dlg.FormBorderStyle = FormBorderStyle.None
        dlg.Size = New Size(440, 250)
        dlg.BackColor = Color.White
        dlg.RightToLeft = RightToLeft.Yes
        dlg.RightToLeftLayout = True
        dlg.ShowInTaskbar = False
        Dim dlgAccent As Color = Color.FromArgb(BgR, BgG, BgB)
        ' The dialog has no border, so the Paint handler draws a 2-pixel accent rectangle around
        ' the client area to serve as its frame.
        AddHandler dlg.Paint,
            Sub(s, ev)
                Using framePen As New Pen(dlgAccent, 2)
                    ev.Graphics.DrawRectangle(
                        framePen,
                        0, 0, dlg.ClientSize.Width - 1, dlg.ClientSize.Height - 1)
                End Using
            End Sub
        Dim pnlTop As New Panel()
        pnlTop.Dock = DockStyle.Top
        pnlTop.Height = 52
        pnlTop.BackColor = dlgAccent
        Dim lblTitle As New Label()
        lblTitle.Text = title
        lblTitle.Dock = DockStyle.Fill
        lblTitle.Font = New Font("Cairo", 12.0F, FontStyle.Bold)
        lblTitle.ForeColor = Color.White
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        lblTitle.RightToLeft = RightToLeft.Yes
        pnlTop.Controls.Add(lblTitle)
        Dim lblMessage As New Label()
        lblMessage.Text = messageText
        lblMessage.Left = 30
        lblMessage.Top = 75
        lblMessage.Width = dlg.Width - 60
        lblMessage.Height = 120
        lblMessage.Font = New Font("Cairo", 10.0F, FontStyle.Regular)
        lblMessage.ForeColor = Color.FromArgb(35, 45, 65)
        lblMessage.TextAlign = ContentAlignment.MiddleLeft
        lblMessage.RightToLeft = RightToLeft.Yes
        Dim btnYes As New Button()
        btnYes.Text = "نعم، استرجع"
        btnYes.Width = 145
        btnYes.Height = 40
        ' With the 440-pixel width, Yes sits at 440\2+10=230 and No at 220-125-10=85, leaving a
        ' gap around the centre line. Both buttons sit at Top 250-58=192.
        btnYes.Left = dlg.Width \ 2 + 10
        btnYes.Top = dlg.Height - 58
        btnYes.FlatStyle = FlatStyle.Flat
        btnYes.FlatAppearance.BorderSize = 0
        btnYes.BackColor = Color.FromArgb(192, 57, 43)
        btnYes.ForeColor = Color.White
        btnYes.Font = New Font("Cairo", 10.0F, FontStyle.Bold)
        btnYes.Cursor = Cursors.Hand
        ' The lambda captures the local confirmed flag, so the value set here is what the function
        ' returns after ShowDialog comes back.
        AddHandler btnYes.Click,
            Sub(s, ev)
                confirmed = True
                dlg.Close()
            End Sub
        Dim btnNo As New Button()
        btnNo.Text = "إلغاء"
        btnNo.Width = 125
        btnNo.Height = 40
        btnNo.Left = dlg.Width \ 2 - btnNo.Width - 10
        btnNo.Top = dlg.Height - 58
        btnNo.FlatStyle = FlatStyle.Flat
        btnNo.FlatAppearance.BorderSize = 0
        btnNo.BackColor = Color.FromArgb(120, 130, 145)
        btnNo.ForeColor = Color.White
        btnNo.Font = New Font("Cairo", 10.0F, FontStyle.Bold)
        btnNo.Cursor = Cursors.Hand
        AddHandler btnNo.Click, Sub(s, ev) dlg.Close()
        dlg.Controls.Add(pnlTop)
        dlg.Controls.Add(lblMessage)
        dlg.Controls.Add(btnYes)
        dlg.Controls.Add(btnNo)
        ' Modal forms are not disposed on Close, so Dispose runs explicitly once ShowDialog
        ' returns.
        dlg.ShowDialog(Me)
        dlg.Dispose()
        Return confirmed
    End Function

    ''' <summary>
    ''' Restores the database named in ConnectionString from a .bak file, replacing the current
    ''' database. It throws if the file or the catalog name is missing, and rethrows any SQL
    ''' failure.
    ''' </summary>
    Private Sub RestoreDatabaseBackup(backupFile As String)
        If Not IO.File.Exists(backupFile) Then
            Throw New Exception("ملف النسخة الاحتياطية غير موجود.")
        End If

        ' The connection is retargeted to master, because a session cannot restore the database it
        ' is currently using.
        Dim builder As New SqlClient.SqlConnectionStringBuilder(ConnectionString)

        Dim dbName As String = builder.InitialCatalog

        If dbName.Trim = "" Then
            Throw New Exception("تعذر معرفة اسم قاعدة البيانات.")
        End If

        builder.InitialCatalog = "master"

        Using conn As New SqlClient.SqlConnection(builder.ConnectionString)
            conn.Open()

            ' Identifiers cannot be passed as parameters, so the name is bracket-quoted with any
            ' ']' doubled. For example, a]b becomes [a]]b].
            Dim safeDbName As String = dbName.Replace("]", "]]")

            ' SINGLE_USER WITH ROLLBACK IMMEDIATE drops other sessions so RESTORE can get
            ' exclusive access. REPLACE overwrites the existing database, and the final step
            ' reopens it to everyone.
            Dim sql As String =
                "ALTER DATABASE [" & safeDbName & "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE; " &
                "RESTORE DATABASE [" & safeDbName & "] FROM DISK = @BackupFile WITH REPLACE, RECOVERY; " &
                "ALTER DATABASE [" & safeDbName & "] SET MULTI_USER;"

            Using cmd As New SqlClient.SqlCommand(sql, conn)
                ' A timeout of 0 lets a long restore run without a client-side timeout.
                cmd.CommandTimeout = 0
                cmd.Parameters.AddWithValue("@BackupFile", backupFile)
                Try
                    cmd.ExecuteNonQuery()
                Catch
                    Try
                        Using resetCmd As New SqlClient.SqlCommand("ALTER DATABASE [" & safeDbName & "] SET MULTI_USER;", conn)
                            resetCmd.ExecuteNonQuery()
                        End Using
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        End Using
    End Sub
#End Region
#Region "Backup Folders Check"
    ''' <summary>
    ''' Reports readiness of each backup target in one message. The local folder counts as ready
    ''' only if it already exists and accepts a test write. A cloud target counts as ready when its
    ''' client process runs and the parent of its backup folder exists, since the backup subfolder
    ''' itself may not exist until the first backup.
    ''' </summary>
    Private Sub CheckBackupFolders()
        Try
            Dim basicPath As String = GetBestLocalBackupFolder()
            Dim basicReady As Boolean = CanUseExistingBackupFolder(basicPath)

            Dim oneDrivePath As String = GetOneDriveBackupFolder()
            Dim oneDriveReady As Boolean = False

            If oneDrivePath.Trim <> "" Then
                oneDriveReady = IsProcessRunning("OneDrive") AndAlso IO.Directory.Exists(IO.Directory.GetParent(oneDrivePath).FullName)
            End If

            Dim googleDrivePath As String = GetGoogleDriveBackupFolder()
            Dim googleDriveReady As Boolean = False

            If googleDrivePath.Trim <> "" Then
                googleDriveReady = IsProcessRunning("GoogleDriveFS") AndAlso IO.Directory.Exists(IO.Directory.GetParent(googleDrivePath).FullName)
            End If

            Dim msg As String =
            "النسخة الأساسية: " & If(basicReady, "جاهزة", "غير جاهزة") & vbCrLf &
            "OneDrive: " & If(oneDriveReady, "جاهز", "غير مثبت أو غير مشغل") & vbCrLf &
            "Google Drive: " & If(googleDriveReady, "جاهز", "غير مثبت أو غير مشغل")

            ShowStyledMessage("فحص مسارات النسخ الاحتياطي", msg, "info")

        Catch ex As Exception
            ShowStyledMessage("خطأ", "حدث خطأ أثناء فحص المسارات." & vbCrLf & ex.Message, "error")
        End Try
    End Sub
    ''' <summary>
    ''' Process names are matched without the .exe extension. Any failure while enumerating
    ''' processes is treated as not running.
    ''' </summary>
    Private Function IsProcessRunning(processName As String) As Boolean
        Try
            Dim processes() As Process = Process.GetProcessesByName(processName)
            Return processes IsNot Nothing AndAlso processes.Length > 0
        Catch
            Return False
        End Try
    End Function
#End Region
#Region "Backup Database Manual"
    Private Sub btnCreateBackup_Click(sender As Object, e As EventArgs)
        Try
            Dim result As String = CreateDatabaseBackup()
            ' An empty result means CreateDatabaseBackup already showed a warning about the
            ' missing database name, so no success dialog is shown.
            If result.Trim <> "" Then
                ShowStyledMessage("تم إنشاء النسخة الاحتياطية", result, "success")
            End If
        Catch ex As Exception
            AppMsg.Error("تعذر إنشاء النسخة الاحتياطية:" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub btnOpenBackupFolder_Click(sender As Object, e As EventArgs)
        Try
            Dim folder As String = GetBestLocalBackupFolder()

            If Not IO.Directory.Exists(folder) Then
                IO.Directory.CreateDirectory(folder)
            End If

            ' The folder is created first, so the shell always has an existing path to open.
            Process.Start(folder)
        Catch ex As Exception
            AppMsg.Warning("تعذر فتح مجلد النسخ الاحتياطي")
        End Try
    End Sub

    ''' <summary>
    ''' Writes a full backup to the local folder, then copies that file to each cloud folder that
    ''' was found. It returns a multi-line status text. A failed cloud copy is only noted in the
    ''' text, but a failed local backup throws to the caller.
    ''' </summary>
    Private Function CreateDatabaseBackup() As String
        Dim result As New Text.StringBuilder()
        Dim localFolder As String = GetBestLocalBackupFolder()
        If Not IO.Directory.Exists(localFolder) Then
            IO.Directory.CreateDirectory(localFolder)
        End If

        Dim databaseName As String = GetCurrentDatabaseName()
        If databaseName.Trim = "" Then
            AppMsg.Warning("تعذر معرفة اسم قاعدة البيانات من الاتصال")
            Return ""
        End If
        Dim safeDatabaseName As String = databaseName.Replace("]", "]]")
        ' The file name is stamped to the second with the pattern yyyyMMdd_HHmmss, so two backups
        ' in the same second share one name.
        Dim backupName As String = "DRAVOVO_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".bak"
        Dim backupFile As String = IO.Path.Combine(localFolder, backupName)
        Using conn As New SqlClient.SqlConnection(ConnectionString)
            conn.Open()
            ' The path goes in as the @Path parameter, while the database name is spliced in
            ' escaped. The path is resolved by the SQL Server instance. The File.Copy calls below
            ' find the file only when the server and this application see the same file system.
            Dim sql As String =
            "DECLARE @BackupPath NVARCHAR(4000); " &
            "SET @BackupPath = @Path; " &
            "BACKUP DATABASE [" & safeDatabaseName & "] " &
            "TO DISK = @BackupPath " &
            "WITH INIT, NAME = N'DRAVOVO Platform Backup', STATS = 10;"
            Using cmd As New SqlClient.SqlCommand(sql, conn)
                cmd.CommandTimeout = 0
                cmd.Parameters.AddWithValue("@Path", backupFile)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        result.AppendLine("تم إنشاء النسخة بنجاح")
        result.AppendLine(backupFile)
        Dim oneDriveFolder As String = GetOneDriveBackupFolder()
        If oneDriveFolder.Trim <> "" Then
            Try
                If Not IO.Directory.Exists(oneDriveFolder) Then
                    IO.Directory.CreateDirectory(oneDriveFolder)
                End If
                Dim oneDriveFile As String = IO.Path.Combine(oneDriveFolder, backupName)
                ' Overwrite is True, so a copy with the same name in the cloud folder is replaced.
                IO.File.Copy(backupFile, oneDriveFile, True)
                result.AppendLine("OneDrive: تم حفظ النسخة بنجاح.")
            Catch
                result.AppendLine("OneDrive: تعذر حفظ النسخة.")
            End Try
        Else
            result.AppendLine("OneDrive: غير مفعّل.")
        End If

        Dim googleDriveFolder As String = GetGoogleDriveBackupFolder()
        If googleDriveFolder.Trim <> "" Then
            Try
                If Not IO.Directory.Exists(googleDriveFolder) Then
                    IO.Directory.CreateDirectory(googleDriveFolder)
                End If
                Dim googleDriveFile As String = IO.Path.Combine(googleDriveFolder, backupName)
                IO.File.Copy(backupFile, googleDriveFile, True)
                result.AppendLine("Google Drive: تم حفظ النسخة بنجاح.")
            Catch
                result.AppendLine("Google Drive: تعذر حفظ النسخة.")
            End Try
        Else
            result.AppendLine("Google Drive: غير مفعّل.")
        End If
        Return result.ToString().Trim()
    End Function

    ''' <summary>
    ''' Picks the first ready fixed drive other than the one holding the Windows folder. For
    ''' example, with Windows on C:\ and a fixed D:\, the result is a folder under D:\. If there is
    ''' no such drive, or enumeration fails, it falls back to a fixed path on C:.
    ''' </summary>
    Private Function GetBestLocalBackupFolder() As String
        Try
            Dim systemDrive As String = IO.Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.Windows))
            Dim drives() As IO.DriveInfo = IO.DriveInfo.GetDrives()
            ' أولًا: أي درايف ثابت غير درايف النظام
            For Each d As IO.DriveInfo In drives
                ' Drive names are compared case-insensitively by upper-casing both sides.
                If d.IsReady AndAlso d.DriveType = IO.DriveType.Fixed AndAlso d.Name.ToUpper <> systemDrive.ToUpper Then
                    Return IO.Path.Combine(d.Name, "zenletra7Backups")
                End If
            Next
        Catch
        End Try
        Return "C:\zenletra7Backups"
    End Function

    ''' <summary>
    ''' Returns the backup subfolder inside the first OneDrive root that exists. The order is the
    ''' business variable, then the consumer one, then the generic one. It returns an empty string
    ''' when the client is not running, none of the roots exists, or an error occurs.
    ''' </summary>
    Private Function GetOneDriveBackupFolder() As String
        Try
            ' لا نستخدمها إلا إذا كانت العملية تعمل
            If Not IsProcessRunning("OneDrive") Then Return ""
            Dim businessPath As String = Environment.GetEnvironmentVariable("OneDriveCommercial")
            Dim consumerPath As String = Environment.GetEnvironmentVariable("OneDriveConsumer")
            Dim genericPath As String = Environment.GetEnvironmentVariable("OneDrive")

            If Not String.IsNullOrWhiteSpace(businessPath) AndAlso IO.Directory.Exists(businessPath) Then
                Return IO.Path.Combine(businessPath, "zenletra7Backups")
            End If
            If Not String.IsNullOrWhiteSpace(consumerPath) AndAlso IO.Directory.Exists(consumerPath) Then
                Return IO.Path.Combine(consumerPath, "zenletra7Backups")
            End If
            If Not String.IsNullOrWhiteSpace(genericPath) AndAlso IO.Directory.Exists(genericPath) Then
                Return IO.Path.Combine(genericPath, "zenletra7Backups")
            End If
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Searches every ready drive for a Google Drive root, trying English and Arabic folder names
    ''' both at the drive root and under a Google Drive folder. The first match wins.
    ''' </summary>
    Private Function GetGoogleDriveBackupFolder() As String
        Try
            If Not IsProcessRunning("GoogleDriveFS") Then Return ""
            For Each d As IO.DriveInfo In IO.DriveInfo.GetDrives()
                ' The per-drive Try lets an error on one drive skip only that drive, instead of
                ' ending the whole scan.
                Try
                    If Not d.IsReady Then Continue For
                    Dim root As String = d.RootDirectory.FullName
                    Dim candidates As New List(Of String)
                    candidates.Add(IO.Path.Combine(root, "My Drive"))
                    candidates.Add(IO.Path.Combine(root, "ملفاتي"))
                    candidates.Add(IO.Path.Combine(root, "Google Drive", "My Drive"))
                    candidates.Add(IO.Path.Combine(root, "Google Drive", "ملفاتي"))
                    For Each candidate In candidates
                        If IO.Directory.Exists(candidate) Then
                            Return IO.Path.Combine(candidate, "zenletra7Backups")
                        End If
                    Next
                Catch
                End Try
            Next
        Catch
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Checks writability by creating and deleting a small probe file. It does not create a missing
    ''' folder, and any exception means the folder is unusable.
    ''' </summary>
    Private Function CanUseExistingBackupFolder(folderPath As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(folderPath) Then Return False
            If Not IO.Directory.Exists(folderPath) Then Return False
            Dim testFile As String = IO.Path.Combine(folderPath, "dravovo_test_write.tmp")
            IO.File.WriteAllText(testFile, "test", System.Text.Encoding.UTF8)
            If IO.File.Exists(testFile) Then
                IO.File.Delete(testFile)
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the trimmed Initial Catalog, or an empty string if ConnectionString cannot be
    ''' parsed.
    ''' </summary>
    Private Function GetCurrentDatabaseName() As String
        Try
            Dim builder As New SqlClient.SqlConnectionStringBuilder(ConnectionString)
            If Not builder.InitialCatalog Is Nothing Then
                Return builder.InitialCatalog.Trim()
            End If
        Catch
        End Try
        Return ""
    End Function

#End Region

    ''' <summary>
    ''' Rebuilds the groups page from scratch each time it is called. The refresh button simply
    ''' calls it again, and back returns to the contacts page.
    ''' </summary>
    Private Sub ShowGroups()

        Dim page As Panel = CreatePageContainer(
    "المجموعات",
    "عرض مجموعات الطلاب وأولياء الأمور حسب البيانات المستوردة"
)
        Dim lblGroupsCount As New Label()
        lblGroupsCount.Name = "lblGroupsCount"
        lblGroupsCount.Text = "عدد المجموعات: " & GetGroupsCount().ToString()
        lblGroupsCount.AutoSize = False
        lblGroupsCount.Left = 35
        lblGroupsCount.Top = 95
        lblGroupsCount.Width = 250
        lblGroupsCount.Height = 35
        lblGroupsCount.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        lblGroupsCount.TextAlign = ContentAlignment.MiddleLeft
        lblGroupsCount.Font = New Font("Cairo", 11.0F, FontStyle.Bold)
        lblGroupsCount.ForeColor = Color.FromArgb(35, 45, 65)
        lblGroupsCount.BackColor = Color.White

        page.Controls.Add(lblGroupsCount)
        lblGroupsCount.BringToFront()
        Dim dgvGroups As New DataGridView()
        dgvGroups.Name = "dgvGroups"
        dgvGroups.Left = 35
        dgvGroups.Top = 140
        ' The grid fills the page with 35-pixel margins and stops 230 pixels above the bottom,
        ' leaving room for the button row at page.Height-80.
        dgvGroups.Width = page.Width - 70
        dgvGroups.Height = page.Height - 230
        dgvGroups.Anchor =
    AnchorStyles.Top Or
    AnchorStyles.Bottom Or
    AnchorStyles.Left Or
    AnchorStyles.Right
        page.Controls.Add(dgvGroups)
        dgvGroups.DataSource = GetGroupsTable()
        StyleModernGrid(dgvGroups)
        ' Columns are configured only if present, because GetGroupsTable returns a column-less
        ' table when loading fails.
        If dgvGroups.Columns.Contains("GroupName") Then
            With dgvGroups.Columns("GroupName")
                .HeaderText = "اسم المجموعة"
                .DisplayIndex = 0
                .FillWeight = 65
                .MinimumWidth = 220
            End With
        End If

        If dgvGroups.Columns.Contains("StudentsCount") Then
            With dgvGroups.Columns("StudentsCount")
                .HeaderText = "عدد الطلاب"
                .DisplayIndex = 1
                .FillWeight = 25
                .MinimumWidth = 120
            End With
        End If

        Dim buttonsY As Integer = page.Height - 80
        Dim btnHeight As Integer = 40
        Dim btnWidth As Integer = 130
        Dim btnRefresh As New Button()
        btnRefresh.Name = "btnRefreshGroups"
        btnRefresh.Text = "تحديث"
        btnRefresh.Width = btnWidth
        btnRefresh.Height = btnHeight
        btnRefresh.Left = page.Width - btnWidth - 35
        btnRefresh.Top = buttonsY
        btnRefresh.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        StyleActionButton(btnRefresh, Color.FromArgb(80, 120, 180))
        AddHandler btnRefresh.Click, Sub() ShowGroups()
        page.Controls.Add(btnRefresh)
        Dim btnBack As Button = CreateStandardScreenBackButton("btnBackGroups")
        btnBack.Left = 35
        btnBack.Top = buttonsY
        btnBack.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left

        AddHandler btnBack.Click, Sub() ShowContacts()

        page.Controls.Add(btnBack)
        ' The buttons are brought to the top of the z-order so other page controls cannot cover
        ' them.
        btnRefresh.BringToFront()
        btnBack.BringToFront()

    End Sub

    ''' <summary>
    ''' Counts active contacts per group. A contact with a null IsActive counts as active, and all
    ''' contacts with a null group fall into one placeholder group. On error, it shows a message and
    ''' returns the empty table.
    ''' </summary>
    Private Function GetGroupsTable() As DataTable
        Dim dt As New DataTable()

        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()
                Dim sql As String =
"SELECT ISNULL(GroupName, N'بدون مجموعة') AS GroupName, " &
"COUNT(*) AS StudentsCount " &
"FROM WhatsAppContacts " &
"WHERE ISNULL(IsActive, 1) = 1 " &
"GROUP BY ISNULL(GroupName, N'بدون مجموعة') " &
"ORDER BY GroupName"

                Using cmd As New SqlCommand(sql, conn)
                    Using adapter As New SqlDataAdapter(cmd)
                        adapter.Fill(dt)
                    End Using
                End Using
            End Using

        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء تحميل المجموعات:" & vbCrLf & ex.Message)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' The hover effect lifts a tile by 2 pixels on enter and lowers it by 2 on leave. The tile
    ''' returns to its place only when enter and leave events arrive in matched pairs.
    ''' </summary>
    Private Sub SectionTile_MouseEnter(sender As Object, e As EventArgs)
        Dim tile As Panel = GetSectionTilePanel(sender)
        If tile IsNot Nothing Then
            tile.Top -= 2
        End If
    End Sub

    Private Sub SectionTile_MouseLeave(sender As Object, e As EventArgs)
        Dim tile As Panel = GetSectionTilePanel(sender)
        If tile IsNot Nothing Then
            tile.Top += 2
        End If
    End Sub

    ''' <summary>
    ''' A label inside a tile resolves to its parent panel, so hovering the tile's text moves the
    ''' whole tile.
    ''' </summary>
    Private Function GetSectionTilePanel(sender As Object) As Panel
        If sender Is Nothing Then Return Nothing

        If TypeOf sender Is Panel Then
            Return DirectCast(sender, Panel)
        End If

        If TypeOf sender Is Label Then
            Dim lbl As Label = DirectCast(sender, Label)
            If TypeOf lbl.Parent Is Panel Then
                Return DirectCast(lbl.Parent, Panel)
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Toggles all checkboxes. If every row is already checked, all are cleared; otherwise all are
    ''' checked. With no rows, allSelected stays True, so the header ends as ☐.
    ''' </summary>
    Private Sub btnSelectAllContacts_Click(sender As Object, e As EventArgs)

        Try
            If dgvContactsMain Is Nothing Then
                Exit Sub
            End If

            If Not dgvContactsMain.Columns.Contains("SelectStudent") Then
                AppMsg.Warning("عمود التحديد غير موجود")
                Exit Sub
            End If

            ' Pending edits are committed first so the checkbox being edited is counted with its
            ' new value.
            dgvContactsMain.EndEdit()
            dgvContactsMain.CommitEdit(DataGridViewDataErrorContexts.Commit)

            Dim allSelected As Boolean = True

            For Each row As DataGridViewRow In dgvContactsMain.Rows
                If row.IsNewRow Then Continue For

                Dim isChecked As Boolean = False

                If row.Cells("SelectStudent").Value IsNot Nothing AndAlso
                   row.Cells("SelectStudent").Value IsNot DBNull.Value Then
                    ' Null, DBNull and unparseable values all count as unchecked.
                    Boolean.TryParse(row.Cells("SelectStudent").Value.ToString(), isChecked)
                End If

                If Not isChecked Then
                    allSelected = False
                    Exit For
                End If
            Next

            Dim newValue As Boolean = Not allSelected

            For Each row As DataGridViewRow In dgvContactsMain.Rows
                If row.IsNewRow Then Continue For
                row.Cells("SelectStudent").Value = newValue
            Next

            dgvContactsMain.EndEdit()

            dgvContactsMain.Columns("SelectStudent").HeaderText = If(newValue, "☑", "☐")

            dgvContactsMain.Refresh()
            dgvContactsMain.ClearSelection()
            dgvContactsMain.CurrentCell = Nothing

        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء تحديد الطلاب:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebinds only the contacts grid data, without rebuilding the page. The duplicate-count helper
    ''' column is hidden, and duplicate-phone highlighting is reapplied after the rebind.
    ''' </summary>
    Private Sub RefreshContactsGridOnly()
        If dgvContactsMain IsNot Nothing Then
            dgvContactsMain.SuspendLayout()
            dgvContactsMain.DataSource = GetContactsTable()
            If dgvContactsMain.Columns.Contains("PhoneDuplicateCount") Then
                dgvContactsMain.Columns("PhoneDuplicateCount").Visible = False
            End If
            HighlightDuplicatePhoneNumbers(dgvContactsMain)
            dgvContactsMain.ResumeLayout()
        End If
    End Sub

    ''' <summary>
    ''' Checkbox cells normally commit only when focus leaves the cell. Committing on the dirty
    ''' event updates Value immediately, so the header recount sees the click.
    ''' </summary>
    Private Sub dgvContacts_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs)
        Dim dgv As DataGridView = DirectCast(sender, DataGridView)
        If dgv.IsCurrentCellDirty Then
            dgv.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
        UpdateContactsSelectHeader(dgv)
    End Sub

    ''' <summary>
    ''' Shows ☑ only when at least one data row exists and every row is checked; otherwise it shows
    ''' ☐. It stops at the first unchecked row.
    ''' </summary>
    Private Sub UpdateContactsSelectHeader(dgv As DataGridView)
        If dgv Is Nothing OrElse Not dgv.Columns.Contains("SelectStudent") Then Exit Sub

        Dim hasRows As Boolean = False
        Dim allChecked As Boolean = True

        For Each row As DataGridViewRow In dgv.Rows
            If row.IsNewRow Then Continue For
            hasRows = True

            Dim isChecked As Boolean = False
            If row.Cells("SelectStudent").Value IsNot Nothing AndAlso
               row.Cells("SelectStudent").Value IsNot DBNull.Value Then
                Boolean.TryParse(row.Cells("SelectStudent").Value.ToString(), isChecked)
            End If

            If Not isChecked Then
                allChecked = False
                Exit For
            End If
        Next

        dgv.Columns("SelectStudent").HeaderText =
        If(hasRows AndAlso allChecked, "☑", "☐")

        ' The column is invalidated so the header repaints with the new glyph.
        dgv.InvalidateColumn(dgv.Columns("SelectStudent").Index)
    End Sub

    ''' <summary>
    ''' The editor opens only when CanModifyPlatformData allows it. On OK, the contacts page and the
    ''' sidebar subscription info are reloaded to reflect the new contact.
    ''' </summary>
    Private Sub btnAddContact_Click(sender As Object, e As EventArgs)
        If CanModifyPlatformData() Then
            Using frm As New FrmStudentEditor()
                If frm.ShowDialog(Me) = DialogResult.OK Then
                    ShowContacts()
                    LoadSidebarSubscriptionInfo()
                End If
            End Using
        End If
    End Sub

End Class
