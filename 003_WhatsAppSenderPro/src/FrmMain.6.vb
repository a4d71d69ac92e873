' Runs the stage picker for a school complex, where each stage works in its own SQL Server
' database and the user picks or adds one before the main form continues.
' EnsureComplexSchoolSelected loads the stage list and shows a modal list of stage buttons. Its
' add button opens ShowAddComplexSchoolDialog, which only validates input and builds an entry; the
' picker then inserts that entry and reloads the list. Entering a stage calls
' EnsureComplexSchoolDatabase, which first clones the current database by backup and restore if
' the target is missing, and then activates the stage. The entry's database name comes from
' BuildComplexSchoolDatabaseName and its stage code from GetComplexStageCode.
Imports System.Text.RegularExpressions
Imports System.IO
Imports ClosedXML.Excel
Imports System.Data.SqlClient
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the user enters a stage and its database setup and activation finish
    ''' without error. Closing the picker in any other way returns False. If loading the list or
    ''' building the dialog throws, an error message is shown and the result is False.
    ''' </summary>
    Private Function EnsureComplexSchoolSelected() As Boolean
        Try
            ' The closures below capture this variable. The add handler reassigns it after an
            ' insert, so rebuildStageButtons and the duplicate check in the add dialog both see
            ' the reloaded list.
            Dim complexSchools = LoadComplexSchools()

            ' The Using block disposes the dialog and its controls once ShowDialog returns,
            ' including on the Return inside the block.
            Using form As New Form

                form.Text = "اختيار المرحلة - DRAVOVO"
                form.StartPosition = FormStartPosition.CenterScreen
                form.FormBorderStyle = FormBorderStyle.FixedDialog
                form.MaximizeBox = False
                form.MinimizeBox = False
                form.ShowInTaskbar = False
                form.ClientSize = New Size(720, 520)
                form.BackColor = Color.FromArgb(245, 247, 250)
                form.RightToLeft = RightToLeft.Yes
                ' With RightToLeftLayout on, the form is mirrored, so the Left values given to its
                ' child controls are measured from the right edge on screen.
                form.RightToLeftLayout = True
                form.Font = New Font("Cairo", 9.0F, FontStyle.Regular)

                Dim header As New Panel
                header.Dock = DockStyle.Top
                header.Height = 105
                header.BackColor = Color.FromArgb(7, 42, 91)
                form.Controls.Add(header)

                Dim titleLabel As New Label
                titleLabel.Text = "اختر المرحلة"
                titleLabel.AutoSize = False
                titleLabel.Left = 28
                titleLabel.Top = 18
                titleLabel.Width = 664
                titleLabel.Height = 38
                titleLabel.TextAlign = ContentAlignment.MiddleRight
                titleLabel.Font = New Font("Cairo", 16.0F, FontStyle.Bold)
                titleLabel.ForeColor = Color.White
                titleLabel.BackColor = Color.Transparent
                header.Controls.Add(titleLabel)

                ' The activation code is read with an empty default and trimmed. It is used only
                ' as text in the subtitle.
                Dim ActivationCode As String = GetSystemSetting("PlatformActivationSchoolCode", "").Trim()
                Dim subtitleLabel As New Label
                subtitleLabel.Text = "مجمع المدارس  •  رقم التفعيل: " & ActivationCode
                subtitleLabel.AutoSize = False
                subtitleLabel.Left = 28
                subtitleLabel.Top = 60
                subtitleLabel.Width = 664
                subtitleLabel.Height = 26
                subtitleLabel.TextAlign = ContentAlignment.MiddleRight
                subtitleLabel.Font = New Font("Cairo", 9.0F, FontStyle.Regular)
                subtitleLabel.ForeColor = Color.FromArgb(220, 230, 242)
                subtitleLabel.BackColor = Color.Transparent
                header.Controls.Add(subtitleLabel)

                Dim helpLabel As New Label
                helpLabel.Text = "اختر المرحلة التي تريد العمل عليها"
                helpLabel.AutoSize = False
                helpLabel.Left = 35
                helpLabel.Top = 122
                helpLabel.Width = 650
                helpLabel.Height = 28
                helpLabel.TextAlign = ContentAlignment.MiddleRight
                helpLabel.Font = New Font("Cairo", 10.0F, FontStyle.Bold)
                helpLabel.ForeColor = Color.FromArgb(55, 65, 80)
                form.Controls.Add(helpLabel)

                ' A top-down flow with wrapping off gives one scrolling column. Each stage button
                ' takes 610 + 2×8 margin, and the panel adds 2×6 padding, for 638 of the panel's
                ' 650 width.
                Dim layoutPanel As New FlowLayoutPanel
                layoutPanel.Left = 35
                layoutPanel.Top = 156
                layoutPanel.Width = 650
                layoutPanel.Height = 270
                layoutPanel.FlowDirection = FlowDirection.TopDown
                layoutPanel.WrapContents = False
                layoutPanel.AutoScroll = True
                layoutPanel.Padding = New Padding(6)
                layoutPanel.BackColor = Color.White
                layoutPanel.BorderStyle = BorderStyle.FixedSingle
                form.Controls.Add(layoutPanel)

                ' Both closures share this selection state. selectedSchool is what the Enter
                ' handler acts on, and selectedStageButton is the button currently drawn as
                ' highlighted.
                Dim selectedStageButton As Button = Nothing
                Dim selectedSchool As ComplexSchoolEntry = Nothing

                ' Puts the previously highlighted button back to the default blue, flat with no
                ' border, then draws the clicked one in amber with a 2-pixel border. At most one
                ' stage button looks selected at a time.
                Dim selectStage As Action(Of Button, ComplexSchoolEntry) =
                    Sub(senderButton, school)
                        selectedSchool = school

                        If selectedStageButton IsNot Nothing Then
                            selectedStageButton.BackColor = Color.FromArgb(31, 120, 210)
                            selectedStageButton.ForeColor = Color.White
                            selectedStageButton.FlatAppearance.BorderSize = 0
                        End If

                        selectedStageButton = senderButton

                        selectedStageButton.BackColor = Color.FromArgb(255, 232, 160)
                        selectedStageButton.ForeColor = Color.FromArgb(95, 65, 0)
                        selectedStageButton.FlatAppearance.BorderSize = 2
                        selectedStageButton.FlatAppearance.BorderColor = Color.FromArgb(245, 158, 11)
                    End Sub

                Dim enterButton As New Button
                enterButton.Text = "دخول المرحلة"
                enterButton.Left = 505
                enterButton.Top = 450
                enterButton.Width = 180
                enterButton.Height = 46
                enterButton.FlatStyle = FlatStyle.Flat
                enterButton.FlatAppearance.BorderSize = 0
                enterButton.BackColor = Color.FromArgb(0, 166, 100)
                enterButton.ForeColor = Color.White
                enterButton.Font = New Font("Cairo", 10.0F, FontStyle.Bold)
                enterButton.Cursor = Cursors.Hand
                form.Controls.Add(enterButton)

                Dim addSchoolButton As New Button
                addSchoolButton.Text = "+ إضافة مرحلة"
                addSchoolButton.Left = 300
                addSchoolButton.Top = 450
                addSchoolButton.Width = 185
                addSchoolButton.Height = 46
                addSchoolButton.FlatStyle = FlatStyle.Flat
                addSchoolButton.FlatAppearance.BorderSize = 0
                addSchoolButton.BackColor = Color.FromArgb(7, 42, 91)
                addSchoolButton.ForeColor = Color.White
                addSchoolButton.Font = New Font("Cairo", 9.5F, FontStyle.Bold)
                addSchoolButton.Cursor = Cursors.Hand
                form.Controls.Add(addSchoolButton)

                Dim cancelButton As New Button
                cancelButton.Text = "خروج"
                cancelButton.Left = 35
                cancelButton.Top = 450
                cancelButton.Width = 135
                cancelButton.Height = 46
                cancelButton.FlatStyle = FlatStyle.Flat
                cancelButton.FlatAppearance.BorderSize = 0
                cancelButton.BackColor = Color.FromArgb(118, 128, 143)
                cancelButton.ForeColor = Color.White
                cancelButton.Font = New Font("Cairo", 9.5F, FontStyle.Bold)
                cancelButton.Cursor = Cursors.Hand
                form.Controls.Add(cancelButton)

                ' Clears the panel and forgets the highlighted button, so selectStage never
                ' restyles a button that was removed. selectedSchool is left unchanged, so after a
                ' rebuild Enter still acts on the earlier choice, even though no button is
                ' highlighted.
                Dim rebuildStageButtons As Action =
                    Sub()
                        layoutPanel.Controls.Clear()
                        selectedStageButton = Nothing

                        For Each school In complexSchools
                            ' Each handler gets its own entry variable to capture, so a click
                            ' always passes the stage that belongs to its own button.
                            Dim entry = school

                            Dim stageButton As New Button
                            stageButton.Text = entry.SchoolName & "    " & entry.StageName
                            stageButton.Width = 610
                            stageButton.Height = 44
                            stageButton.Margin = New Padding(8)
                            stageButton.TextAlign = ContentAlignment.MiddleCenter
                            stageButton.FlatStyle = FlatStyle.Flat
                            stageButton.FlatAppearance.BorderSize = 0
                            stageButton.BackColor = Color.FromArgb(31, 120, 210)
                            stageButton.ForeColor = Color.White
                            stageButton.Font = New Font("Cairo", 9.5F, FontStyle.Bold)
                            stageButton.Cursor = Cursors.Hand

                            AddHandler stageButton.Click, Sub() selectStage.Invoke(stageButton, entry)
                            layoutPanel.Controls.Add(stageButton)
                        Next
                    End Sub

                rebuildStageButtons.Invoke()

                ' Only the Enter handler sets this flag, and only after every setup step succeeds.
                ' Exit, Escape or the title-bar close leave it False.
                Dim operationSucceeded As Boolean = False

                ' The three buttons are disabled while the database is prepared, which can take a
                ' long time when a new one is restored. This blocks repeat clicks and an exit
                ' midway. The steps run in order: ensure the database, record the complex school
                ' type, then set the active school. Any failure shows the message and leaves the
                ' dialog open for another try.
                AddHandler enterButton.Click,
                    Sub()
                        If selectedSchool Is Nothing Then
                            AppMsg.Warning("اختر المرحلة أولاً.")
                            Exit Sub
                        End If

                        enterButton.Enabled = False
                        addSchoolButton.Enabled = False
                        cancelButton.Enabled = False

                        Try
                            EnsureComplexSchoolDatabase(selectedSchool.DatabaseName, selectedSchool.SchoolName, selectedSchool.MinistryNumber)
                            SaveCurrentSchoolType("Complex")
                            ModuleConnection.SetActiveSchool(selectedSchool.StageCode, selectedSchool.SchoolName, selectedSchool.MinistryNumber, selectedSchool.DatabaseName)
                            operationSucceeded = True
                            ' Setting DialogResult before Close ends the modal loop with OK. The
                            ' return value still comes from operationSucceeded, not from
                            ' DialogResult.
                            form.DialogResult = DialogResult.OK
                            form.Close()
                        Catch ex As Exception
                            AppMsg.Error("تعذر تهيئة قاعدة المدرسة: " & ex.Message)
                        Finally
                            ' This runs on success and on failure alike. After a success it
                            ' re-enables buttons on a form that is already closing.
                            enterButton.Enabled = True
                            addSchoolButton.Enabled = True
                            cancelButton.Enabled = True
                        End Try
                    End Sub

                ' A Nothing result means the add dialog was cancelled. After InsertComplexSchool,
                ' the list is reloaded from storage instead of appending addDialog, so the buttons
                ' show what was actually stored.
                AddHandler addSchoolButton.Click,
                    Sub()
                        Try
                            Dim addDialog = ShowAddComplexSchoolDialog(complexSchools)
                            If addDialog Is Nothing Then Exit Sub

                            InsertComplexSchool(addDialog)
                            complexSchools = LoadComplexSchools()
                            rebuildStageButtons.Invoke()
                        Catch ex As Exception
                            AppMsg.Error("تعذر إضافة المرحلة: " & ex.Message)
                        End Try
                    End Sub

                AddHandler cancelButton.Click, Sub() form.Close()
                ' The Enter key presses enterButton and the Escape key presses cancelButton, which
                ' closes the dialog without setting the success flag.
                form.AcceptButton = enterButton
                form.CancelButton = cancelButton

                ' ShowDialog blocks until the form closes. Its result is ignored, and the flag
                ' decides the return value.
                form.ShowDialog(Me)
                Return operationSucceeded

            End Using

        Catch ex As Exception
            AppMsg.Error("تعذر تجهيز مدارس المجمع:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows a modal form and returns a filled ComplexSchoolEntry when Save passes validation. It
    ''' returns Nothing when the form is cancelled or closed. Nothing is written to storage here;
    ''' the caller inserts the entry.
    ''' </summary>
    Private Function ShowAddComplexSchoolDialog(existingSchools As List(Of ComplexSchoolEntry)) As ComplexSchoolEntry
        Using form As New Form
            Dim stageCombo As ComboBox = Nothing
            Dim schoolNameBox As TextBox = Nothing
            Dim ministryNumberBox As TextBox = Nothing
            Dim savedSchool As ComplexSchoolEntry = Nothing

            form.Text = "إضافة مدرسة للمجمع"
            form.StartPosition = FormStartPosition.CenterParent
            form.FormBorderStyle = FormBorderStyle.FixedDialog
            form.MaximizeBox = False
            form.MinimizeBox = False
            form.ShowInTaskbar = False
            form.ClientSize = New Size(540, 390)
            form.BackColor = Color.White
            form.RightToLeft = RightToLeft.Yes
            form.RightToLeftLayout = True
            form.Font = New Font("Cairo", 9.0F)

            Dim titleLabel As New Label
            titleLabel.Text = "بيانات المدرسة"
            titleLabel.AutoSize = False
            titleLabel.Left = 30
            titleLabel.Top = 18
            titleLabel.Width = 480
            titleLabel.Height = 36
            titleLabel.TextAlign = ContentAlignment.MiddleCenter
            titleLabel.Font = New Font("Cairo", 13.0F, FontStyle.Bold)
            titleLabel.ForeColor = Color.FromArgb(7, 42, 91)
            form.Controls.Add(titleLabel)

            Dim stageNameLabel As New Label
            stageNameLabel.Text = "المرحلة"
            stageNameLabel.Left = 330
            stageNameLabel.Top = 75
            stageNameLabel.Width = 150
            stageNameLabel.Height = 25
            form.Controls.Add(stageNameLabel)

            stageCombo = New ComboBox
            stageCombo.DropDownStyle = ComboBoxStyle.DropDownList
            stageCombo.Left = 60
            stageCombo.Top = 72
            stageCombo.Width = 260
            stageCombo.Height = 30
            ' These item texts must match the cases in GetComplexStageCode exactly, or the stage
            ' gets the code "SCHOOL". Because the list is DropDownList, users can pick only these
            ' five names.
            stageCombo.Items.AddRange(New Object() {
            "رياض أطفال",
            "الطفولة المبكرة",
            "الابتدائي",
            "المتوسط",
            "الثانوي"
        })
            ' The first stage is preselected, so the stage text is normally never empty when Save
            ' is pressed.
            If stageCombo.Items.Count > 0 Then stageCombo.SelectedIndex = 0
            form.Controls.Add(stageCombo)

            Dim schoolNameLabel As New Label
            schoolNameLabel.Text = "اسم المدرسة"
            schoolNameLabel.Left = 330
            schoolNameLabel.Top = 130
            schoolNameLabel.Width = 150
            schoolNameLabel.Height = 25
            form.Controls.Add(schoolNameLabel)

            schoolNameBox = New TextBox
            schoolNameBox.Left = 60
            schoolNameBox.Top = 127
            schoolNameBox.Width = 260
            schoolNameBox.Height = 30
            schoolNameBox.TextAlign = HorizontalAlignment.Center
            form.Controls.Add(schoolNameBox)

            Dim numberLabel As New Label
            numberLabel.Text = "الرقم الوزاري"
            numberLabel.Left = 330
            numberLabel.Top = 185
            numberLabel.Width = 150
            numberLabel.Height = 25
            form.Controls.Add(numberLabel)

            ministryNumberBox = New TextBox
            ministryNumberBox.Left = 60
            ministryNumberBox.Top = 182
            ministryNumberBox.Width = 260
            ministryNumberBox.Height = 30
            ministryNumberBox.TextAlign = HorizontalAlignment.Center
            ' Left-to-right entry for the ministry number, inside an otherwise right-to-left form.
            ministryNumberBox.RightToLeft = RightToLeft.No
            form.Controls.Add(ministryNumberBox)

            Dim noteLabel As New Label
            noteLabel.Text =
            "لكل مرحلة قاعدة مستقلة، بينما الاشتراك والتفعيل تابعان للمجمع."
            noteLabel.Left = 40
            noteLabel.Top = 235
            noteLabel.Width = 460
            noteLabel.Height = 45
            noteLabel.TextAlign = ContentAlignment.MiddleCenter
            noteLabel.ForeColor = Color.FromArgb(100, 110, 125)
            form.Controls.Add(noteLabel)

            Dim saveButton As New Button
            saveButton.Text = "حفظ وإضافة"
            saveButton.Left = 300
            saveButton.Top = 310
            saveButton.Width = 180
            saveButton.Height = 42
            saveButton.FlatStyle = FlatStyle.Flat
            saveButton.FlatAppearance.BorderSize = 0
            saveButton.BackColor = Color.FromArgb(0, 166, 100)
            saveButton.ForeColor = Color.White
            saveButton.Font = New Font("Cairo", 9.5F, FontStyle.Bold)

            Dim cancelButton As New Button
            cancelButton.Text = "إلغاء"
            cancelButton.Left = 60
            cancelButton.Top = 310
            cancelButton.Width = 140
            cancelButton.Height = 42
            cancelButton.FlatStyle = FlatStyle.Flat
            cancelButton.FlatAppearance.BorderSize = 0
            cancelButton.BackColor = Color.FromArgb(120, 130, 145)
            cancelButton.ForeColor = Color.White
            cancelButton.Font = New Font("Cairo", 9.0F, FontStyle.Bold)

            ' Checks run in order: stage, school name, then ministry number. Each failure warns
            ' the user, moves focus to the field at fault, and keeps the form open. All three
            ' inputs are trimmed first, so input made only of spaces counts as empty.
            AddHandler saveButton.Click,
                Sub()
                    Dim selectedStage = stageCombo.Text.Trim()
                    Dim schoolName = schoolNameBox.Text.Trim()
                    Dim ministryNumber = ministryNumberBox.Text.Trim()

                    If String.IsNullOrWhiteSpace(selectedStage) Then
                        AppMsg.Warning("اختر المرحلة أولاً.")
                        stageCombo.Focus()
                        Exit Sub
                    End If

                    If String.IsNullOrWhiteSpace(schoolName) Then
                        AppMsg.Warning("أدخل اسم المدرسة.")
                        schoolNameBox.Focus()
                        Exit Sub
                    End If

                    If String.IsNullOrWhiteSpace(ministryNumber) Then
                        AppMsg.Warning("أدخل الرقم الوزاري.")
                        ministryNumberBox.Focus()
                        Exit Sub
                    End If

                    ' A complex may hold each stage only once, whatever the school name. The check
                    ' compares the trimmed StageName of every existing entry with the chosen
                    ' stage.
                    If existingSchools IsNot Nothing AndAlso existingSchools.Any(
                        Function(x) x.StageName.Trim() = selectedStage) Then
                        AppMsg.Warning("مرحلة " & selectedStage & " موجودة مسبقاً.")
                        stageCombo.Focus()
                        Exit Sub
                    End If

                    ' Derived fields are set here. For example, "الابتدائي" gets StageCode
                    ' "PRIMARY", and a ministry number "12-345" gets DatabaseName from
                    ' BuildComplexSchoolDatabaseName as the prefix plus "12345".
                    savedSchool = New ComplexSchoolEntry With {
                    .SchoolName = schoolName,
                    .MinistryNumber = ministryNumber,
                    .StageName = selectedStage,
                    .StageCode = GetComplexStageCode(selectedStage),
                    .StageOrder = GetComplexStageOrder(selectedStage),
                    .DatabaseName = BuildComplexSchoolDatabaseName(ministryNumber)
                }

                    form.DialogResult = DialogResult.OK
                    form.Close()
                End Sub

            AddHandler cancelButton.Click, Sub() form.Close()

            form.Controls.Add(saveButton)
            form.Controls.Add(cancelButton)

            form.ShowDialog(Me)

            ' savedSchool is still Nothing unless the Save handler got past every check before the
            ' form closed.
            Return savedSchool
        End Using
    End Function

    ''' <summary>
    ''' Maps the trimmed Arabic stage name to a fixed English code. Any name not listed, including
    ''' an empty one, maps to "SCHOOL".
    ''' </summary>
    Private Function GetComplexStageCode(stageName As String) As String
        Select Case stageName.Trim()
            Case "رياض أطفال" : Return "KINDERGARTEN"
            Case "الطفولة المبكرة" : Return "EARLY"
            Case "الابتدائي" : Return "PRIMARY"
            Case "المتوسط" : Return "MIDDLE"
            Case "الثانوي" : Return "SECONDARY"
            Case Else : Return "SCHOOL"
        End Select
    End Function

    ''' <summary>
    ''' Keeps only ASCII letters and digits, then upper-cases them. For example, "12-345/a" becomes
    ''' "DRAVOVO_SCHOOL_12345A". Numbers that differ only in punctuation or letter case map to the
    ''' same database.
    ''' </summary>
    Private Function BuildComplexSchoolDatabaseName(ministryNumber As String) As String
        ' A Nothing input is treated as empty, and every character outside ASCII letters and
        ' digits is removed.
        Dim safeMinistryNumber = Regex.Replace(If(ministryNumber, ""), "[^0-9A-Za-z]", "")
        If safeMinistryNumber = "" Then
            ' This fallback runs when nothing is left after stripping. For example, a number
            ' written only in Arabic-Indic digits such as "١٢٣" becomes 10 random hex characters,
            ' so each call gives a different database name.
            safeMinistryNumber = Guid.NewGuid().ToString("N").Substring(0, 10)
        End If
        Return "DRAVOVO_SCHOOL_" & safeMinistryNumber.ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Makes sure the named database exists and belongs to the given ministry number. If it is
    ''' missing, it is created by backing up the current database and restoring the copy under the
    ''' new name, and then SchoolInfo is rewritten. If it already exists, only SchoolCode is
    ''' checked, and a mismatch throws without changing anything.
    ''' </summary>
    Private Sub EnsureComplexSchoolDatabase(databaseName As String, schoolName As String, ministryNumber As String)
        If String.IsNullOrWhiteSpace(databaseName) Then
            Throw New Exception("اسم قاعدة المدرسة غير صالح.")
        End If

        ' The source database is the catalog of the application's current connection string, with
        ' a fixed name used when that catalog is empty.
        Dim masterBuilder As New SqlConnectionStringBuilder(ModuleConnection.ConnectionString)
        Dim sourceDatabaseName = masterBuilder.InitialCatalog
        If String.IsNullOrWhiteSpace(sourceDatabaseName) Then sourceDatabaseName = "WhatsAppSenderPro"
        Dim databaseWasCreated As Boolean = False

        ' Server-level work such as the existence check, backup and restore runs against master,
        ' because the target database may not exist yet.
        masterBuilder.InitialCatalog = "master"
        Using masterConnection As New SqlConnection(masterBuilder.ConnectionString)
            masterConnection.Open()

            Using checkCommand As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE name=@DbName;", masterConnection)
                checkCommand.Parameters.AddWithValue("@DbName", databaseName)

                If Convert.ToInt32(checkCommand.ExecuteScalar()) = 0 Then
                    databaseWasCreated = True
                    Dim backupPath = ""
                    Dim dataPath = ""
                    Dim logPath = ""

                    ' Reads the instance's default backup, data and log folders. A NULL property
                    ' turns into an empty string through DBNull.ToString, and that trips the check
                    ' that follows.
                    Using pathCommand As New SqlCommand("SELECT CONVERT(NVARCHAR(4000),SERVERPROPERTY('InstanceDefaultBackupPath')) AS BackupPath, CONVERT(NVARCHAR(4000),SERVERPROPERTY('InstanceDefaultDataPath')) AS DataPath, CONVERT(NVARCHAR(4000),SERVERPROPERTY('InstanceDefaultLogPath')) AS LogPath;", masterConnection)
                        Using reader = pathCommand.ExecuteReader()
                            If reader.Read() Then
                                backupPath = reader("BackupPath").ToString()
                                dataPath = reader("DataPath").ToString()
                                logPath = reader("LogPath").ToString()
                            End If
                        End Using
                    End Using

                    If backupPath.Trim() = "" OrElse dataPath.Trim() = "" OrElse logPath.Trim() = "" Then
                        Throw New Exception("تعذر تحديد مسارات SQL Server الافتراضية.")
                    End If

                    ' A GUID file name keeps concurrent or leftover backups from colliding. The
                    ' path is on the SQL Server machine, not necessarily the client.
                    Dim tempBackupPath = System.IO.Path.Combine(backupPath, "DRAVOVO_COMPLEX_" & Guid.NewGuid().ToString("N") & ".bak")
                    ' Database names cannot be passed as parameters, so the name is bracket-quoted
                    ' with any "]" doubled.
                    Dim escapedSourceDb = sourceDatabaseName.Replace("]", "]]")
                    ' COPY_ONLY takes the backup without affecting the source's normal backup
                    ' sequence, and INIT overwrites any file at that path. A CommandTimeout of 0
                    ' means no client-side timeout, since backups of large databases can run long.
                    Using backupCommand As New SqlCommand("BACKUP DATABASE [" & escapedSourceDb & "] TO DISK=@BackupPath WITH COPY_ONLY, INIT;", masterConnection)
                        backupCommand.CommandTimeout = 0
                        backupCommand.Parameters.AddWithValue("@BackupPath", tempBackupPath)
                        backupCommand.ExecuteNonQuery()
                    End Using

                    Dim dataLogicalName = ""
                    Dim logLogicalName = ""
                    ' FILELISTONLY lists the backup's logical file names. The first data file
                    ' ("D") and the first log file ("L") are kept for the MOVE clauses.
                    Using fileListCommand As New SqlCommand("RESTORE FILELISTONLY FROM DISK=@BackupPath;", masterConnection)
                        fileListCommand.CommandTimeout = 0
                        fileListCommand.Parameters.AddWithValue("@BackupPath", tempBackupPath)
                        Using fileListReader = fileListCommand.ExecuteReader()
                            While fileListReader.Read()
                                Dim fileType = fileListReader("Type").ToString()
                                If fileType = "D" AndAlso dataLogicalName = "" Then
                                    dataLogicalName = fileListReader("LogicalName").ToString()
                                ElseIf fileType = "L" AndAlso logLogicalName = "" Then
                                    logLogicalName = fileListReader("LogicalName").ToString()
                                End If
                            End While
                        End Using
                    End Using

                    If dataLogicalName = "" OrElse logLogicalName = "" Then
                        Throw New Exception("تعذر قراءة ملفات قاعدة DRAVOVO الأساسية.")
                    End If

                    ' The new files go in the instance default folders. For example,
                    ' DRAVOVO_SCHOOL_12345A becomes DRAVOVO_SCHOOL_12345A.mdf and
                    ' DRAVOVO_SCHOOL_12345A_log.ldf. This gives them names separate from the
                    ' source's own files.
                    Dim dataFilePath = System.IO.Path.Combine(dataPath, databaseName & ".mdf")
                    Dim logFilePath = System.IO.Path.Combine(logPath, databaseName & "_log.ldf")
                    Dim escapedDatabaseName = databaseName.Replace("]", "]]")
                    ' The logical names and paths go in as N'...' literals with single quotes
                    ' doubled. RECOVERY brings the restored database online right away.
                    Dim restoreSql = "RESTORE DATABASE [" & escapedDatabaseName & "] FROM DISK=@BackupPath WITH MOVE N'" &
                        dataLogicalName.Replace("'", "''") & "' TO N'" & dataFilePath.Replace("'", "''") & "', MOVE N'" &
                        logLogicalName.Replace("'", "''") & "' TO N'" & logFilePath.Replace("'", "''") & "', RECOVERY;"

                    ' The Finally deletes the temporary backup whether the restore succeeds or
                    ' throws.
                    Try
                        Using restoreCommand As New SqlCommand(restoreSql, masterConnection)
                            restoreCommand.CommandTimeout = 0
                            restoreCommand.Parameters.AddWithValue("@BackupPath", tempBackupPath)
                            restoreCommand.ExecuteNonQuery()
                        End Using
                    Finally

                        Try
                            ' A failed delete is ignored both by the T-SQL TRY/CATCH and by the
                            ' empty VB Catch, so a cleanup error never hides the restore's own
                            ' exception.
                            Using deleteBackupCommand As New SqlCommand("BEGIN TRY EXEC master.dbo.xp_delete_file 0,@BackupPath; END TRY BEGIN CATCH END CATCH;", masterConnection)
                                deleteBackupCommand.Parameters.AddWithValue("@BackupPath", tempBackupPath)
                                deleteBackupCommand.ExecuteNonQuery()
                            End Using
                        Catch
                        End Try
                    End Try
                End If
            End Using
        End Using

        ' From here on, work happens inside the target database itself, using the same server and
        ' credentials.
        Dim databaseBuilder As New SqlConnectionStringBuilder(ModuleConnection.ConnectionString)
        databaseBuilder.InitialCatalog = databaseName

        Using databaseConnection As New SqlConnection(databaseBuilder.ConnectionString)
            databaseConnection.Open()

            ' For a database that already existed, the first SchoolInfo row's SchoolCode must
            ' match the ministry number, ignoring case and surrounding spaces. An empty table
            ' gives "" and fails. So do "12-345" and "12345", which share one database name but
            ' differ as codes.
            If Not databaseWasCreated Then
                Using schoolCheckCommand As New SqlCommand("SELECT TOP 1 SchoolCode FROM dbo.SchoolInfo", databaseConnection)
                    Dim existingMinistryNumber = Convert.ToString(schoolCheckCommand.ExecuteScalar()).Trim()
                    If Not String.Equals(existingMinistryNumber, ministryNumber.Trim(), StringComparison.OrdinalIgnoreCase) Then
                        Throw New InvalidOperationException("قاعدة المدرسة لا تطابق الرقم الوزاري المحدد؛ لم تُعدل أي بيانات.")
                    End If
                End Using
                Return
            End If

            ' A new database is a copy of the source, so its SchoolInfo still describes the
            ' source's school. That data is overwritten in every row, or a row is inserted if the
            ' table is empty. If the table is missing, error 50001 is thrown.
            Dim sql As String =
            "IF OBJECT_ID(N'dbo.SchoolInfo',N'U') IS NULL " &
            "THROW 50001, N'جدول SchoolInfo غير موجود في قاعدة المدرسة.', 1; " &
            "IF EXISTS (SELECT 1 FROM dbo.SchoolInfo) " &
            "BEGIN UPDATE dbo.SchoolInfo SET SchoolName=@SchoolName, SchoolCode=@SchoolCode; END " &
            "ELSE " &
            "BEGIN INSERT INTO dbo.SchoolInfo (SchoolName,SchoolCode) VALUES (@SchoolName,@SchoolCode); END;"

            ' The ministry number stored here as SchoolCode is the value the existing-database
            ' check compares against on later entries.
            Using updateCommand As New SqlCommand(sql, databaseConnection)
                updateCommand.Parameters.AddWithValue("@SchoolName", schoolName)
                updateCommand.Parameters.AddWithValue("@SchoolCode", ministryNumber)
                updateCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
