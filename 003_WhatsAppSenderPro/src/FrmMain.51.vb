' Runs the manual student attendance screen. It reads and stores a per-date day mode (normal,
' holiday or remote), and any mode other than normal blocks recording and makes the grid
' read-only. It creates the attendance and device punch tables when they are absent, fills the
' grade and class filter lists, and loads one grid row per active student for the chosen date. The
' selected grade narrows the class list, and the grid query combines the grade, class and search
' filters with that date's saved record. A status filter then hides rows in place, and bulk status
' changes touch only the rows it leaves visible.
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits Form

    ' ============================================================
    ' Manual Attendance UI
    ' ============================================================

    Private Function ReadManualAttendanceDayMode(targetDate As Date) As String
        ' The day-mode table helper runs before every read, so this query never depends on an
        ' earlier call having prepared the table.
        EnsureManualAttendanceDayModeTable()
        Using cn As New SqlConnection(ConnectionString)
            cn.Open()
            Using cmd As New SqlCommand("SELECT DayMode FROM dbo.Zenletra7AttendanceDayModes WHERE AttendanceDate=@day", cn)
                cmd.Parameters.Add("@day", SqlDbType.Date).Value = targetDate.Date
                Dim value As Object = cmd.ExecuteScalar()
                ' A date with no stored row, or with a NULL mode, counts as "NORMAL". Any other
                ' stored text is returned unchanged.
                Return If(value Is Nothing OrElse value Is DBNull.Value, "NORMAL", Convert.ToString(value))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Maps a stored mode code to its Arabic label. Every value except "HOLIDAY" and "REMOTE" falls
    ''' to the in-person label, including "NORMAL" and unknown codes.
    ''' </summary>
    Private Function AttendanceDayModeLabel(mode As String) As String
        Select Case mode
            Case "HOLIDAY" : Return "إجازة - لا يحتسب غياب الطلاب"
            Case "REMOTE" : Return "تعليق الحضور والتحويل إلى الدراسة عن بُعد"
            Case Else : Return "يوم دراسي حضوري"
        End Select
    End Function

    ''' <summary>
    ''' Acts as a guard for recording actions. It returns True only for "NORMAL". For any other mode
    ''' it shows a warning naming the day's state and returns False, so callers must stop when it is
    ''' False.
    ''' </summary>
    Private Function CanRecordManualAttendanceOnDay(targetDate As Date) As Boolean
        Dim mode = ReadManualAttendanceDayMode(targetDate)
        If mode = "NORMAL" Then Return True
        AppMsg.Warning("هذا اليوم مسجل كـ " & AttendanceDayModeLabel(mode) & vbCrLf &
                       "لا يمكن اعتماد حضور أو غياب أو إرسال إشعارات غياب لهذا اليوم.")
        Return False
    End Function

    ''' <summary>
    ''' Reflects the stored mode of the picker's date in the UI. It returns quietly when the picker
    ''' or the grid has not been created yet.
    ''' </summary>
    Private Sub RefreshManualAttendanceDayModeUi()
        If dtpManualAttendanceDate Is Nothing OrElse dgvManualAttendance Is Nothing Then Return
        Dim mode = ReadManualAttendanceDayMode(dtpManualAttendanceDate.Value.Date)
        ' Locking the whole grid keeps cell edits from being possible on a holiday or remote day.
        ' This matches the refusal in CanRecordManualAttendanceOnDay.
        dgvManualAttendance.ReadOnly = (mode <> "NORMAL")
        If lblManualAttendanceDayState IsNot Nothing Then
            lblManualAttendanceDayState.Text = AttendanceDayModeLabel(mode)
            ' Gray text marks a normal day, and a warm orange-brown marks a day where recording is
            ' blocked.
            lblManualAttendanceDayState.ForeColor = If(mode = "NORMAL", Color.FromArgb(105, 115, 130), Color.FromArgb(170, 65, 30))
        End If
    End Sub

    ''' <summary>
    ''' Builds a borderless modal dialog for the picker's date. The user chooses a mode, and saving
    ''' upserts it into the day-mode table. On a successful save the screen's mode display and
    ''' status filter are refreshed.
    ''' </summary>
    Private Sub ShowManualAttendanceDayModeDialog()
        If dtpManualAttendanceDate Is Nothing Then Return
        ' The date is captured once here, so the save handler writes to this day even if the
        ' picker changes while the dialog is open.
        Dim targetDate As Date = dtpManualAttendanceDate.Value.Date
        Dim currentMode As String = ReadManualAttendanceDayMode(targetDate)
        Using frm As New Form()
            frm.FormBorderStyle = FormBorderStyle.None
            frm.ClientSize = New Size(520, 330)
            frm.StartPosition = FormStartPosition.CenterParent
            frm.ShowInTaskbar = False
            frm.BackColor = Color.FromArgb(247, 249, 252)
            frm.RightToLeft = RightToLeft.No
            frm.Font = New Font("Cairo", 9.0F)

            ' A borderless form has no frame of its own. The region is rounded again on every
            ' resize and the border is redrawn on every paint, so the shape follows size changes.
            Dim layoutRound As Action = Sub()
                                            FrmMessageLogs.ApplyRoundedWindow(frm, 18)
                                            DrawManualAttendanceFormBorder(frm)
                                        End Sub
            AddHandler frm.Resize, Sub() layoutRound()
            AddHandler frm.Paint, Sub(s, e) DrawManualAttendanceFormBorder(frm)
            ' Runs once before the form is shown, because Resize may not fire for the initial
            ' ClientSize.
            layoutRound()

            Dim header As New Panel With {.BackColor = Color.FromArgb(8, 31, 78)}
            header.SetBounds(0, 0, 520, 69)
            frm.Controls.Add(header)

            Dim lblTitle As New Label With {
                .Text = "حالة اليوم الدراسي",
                .Font = New Font("Cairo", 12.0F, FontStyle.Bold),
                .ForeColor = Color.White,
                .TextAlign = ContentAlignment.MiddleCenter,
                .RightToLeft = RightToLeft.Yes
            }
            lblTitle.SetBounds(12, 11, 496, 44)
            header.Controls.Add(lblTitle)

            ' The picker text is rewritten as year/month/day when it splits into three parts, with
            ' a four-digit last part and a first part of at most two characters.
            Dim dateParts As String() = dtpManualAttendanceDate.Text.Trim().Split("/"c)
            Dim dateText As String = dtpManualAttendanceDate.Text.Trim()
            ' Example: "5/3/2024" becomes "2024/03/05". The last part moves to the front and the
            ' other two are zero-padded. Text in any other shape is shown as it stands.
            If dateParts.Length = 3 AndAlso dateParts(2).Trim().Length = 4 AndAlso dateParts(0).Trim().Length <= 2 Then
                dateText = dateParts(2).Trim() & "/" & dateParts(1).Trim().PadLeft(2, "0"c) & "/" & dateParts(0).Trim().PadLeft(2, "0"c)
            End If

            Dim lblDate As New Label With {
                .Text = "اختر حالة يوم " & dateText,
                .Font = New Font("Cairo", 9.2F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(35, 54, 83),
                .RightToLeft = RightToLeft.Yes,
                .TextAlign = ContentAlignment.MiddleCenter
            }
            lblDate.SetBounds(20, 81, 480, 30)
            frm.Controls.Add(lblDate)

            Dim cmbDayMode As New ComboBox With {
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .Font = New Font("Cairo", 9.0F),
                .RightToLeft = RightToLeft.Yes
            }
            cmbDayMode.SetBounds(35, 119, 450, 35)
            cmbDayMode.Items.Add("دوام حضوري عادي")
            cmbDayMode.Items.Add("إجازة / إجازة مطولة")
            cmbDayMode.Items.Add("تعليق الدراسة الحضورية والتحويل عن بُعد")
            ' The combo index encodes the mode: 0 is NORMAL, 1 is HOLIDAY and 2 is REMOTE. Unknown
            ' stored modes open on index 0. The save handler relies on the same order.
            cmbDayMode.SelectedIndex = If(currentMode = "HOLIDAY", 1, If(currentMode = "REMOTE", 2, 0))
            frm.Controls.Add(cmbDayMode)

            Dim lblNote As New Label With {
                .Font = New Font("Cairo", 8.0F),
                .ForeColor = Color.FromArgb(91, 105, 124),
                .RightToLeft = RightToLeft.Yes,
                .TextAlign = ContentAlignment.MiddleCenter
            }
            lblNote.SetBounds(31, 171, 458, 64)
            frm.Controls.Add(lblNote)

            ' Rewrites the explanatory note to describe the consequences of the selected mode. It
            ' runs on each selection change and once right away, so the note is filled before the
            ' dialog appears.
            Dim refreshNote As Action = Sub()
                                            Select Case cmbDayMode.SelectedIndex
                                                Case 1
                                                    lblNote.Text = "يوم إجازة: لا يحتسب الطلاب غياباً، ولا تُفتح الحصص في برنامج الحضور." & vbCrLf & "حضور المعلمين يبقى مستقلاً ويتابع من خلال البصمة."
                                                Case 2
                                                    lblNote.Text = "تعليق الدراسة الحضورية: يتم تسجيل الحضور كحضور عن بُعد، ويجب تفعيل عمود الفصل في برنامج الحضور." & vbCrLf & "في صفحة المعلمين يتحول إلى الحالة المقابلة: تكليفات."
                                                Case Else
                                                    lblNote.Text = "اليوم الدراسي العادي: يتم احتساب الحضور والغياب كالمعتاد عبر برنامج الحضور والتطبيق في صفحة المعلمين."
                                            End Select
                                        End Sub
            AddHandler cmbDayMode.SelectedIndexChanged, Sub() refreshNote()
            refreshNote()

            Dim bar As New Panel With {.BackColor = Color.White}
            bar.SetBounds(0, 251, 520, 79)
            frm.Controls.Add(bar)

            Dim btnSave As New Button With {
                .Text = "اعتماد حالة اليوم",
                .BackColor = Color.FromArgb(8, 74, 145),
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Cairo", 9.0F, FontStyle.Bold)
            }
            btnSave.FlatAppearance.BorderSize = 1
            btnSave.FlatAppearance.BorderColor = Color.FromArgb(52, 105, 169)
            btnSave.SetBounds(272, 13, 207, 43)
            bar.Controls.Add(btnSave)
            ' Rounding is reapplied on Resize because the rounded shape is tied to the button's
            ' size at the time of the call.
            ApplyManualAttendanceRoundedControl(btnSave, 9)
            AddHandler btnSave.Resize, Sub() ApplyManualAttendanceRoundedControl(btnSave, 9)

            Dim btnClose As New Button With {
                .Text = "إلغاء",
                .BackColor = Color.FromArgb(237, 242, 248),
                .ForeColor = Color.FromArgb(43, 62, 86),
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Cairo", 9.0F, FontStyle.Bold),
                .DialogResult = DialogResult.Cancel
            }
            btnClose.FlatAppearance.BorderColor = Color.FromArgb(210, 220, 231)
            btnClose.SetBounds(41, 13, 207, 43)
            bar.Controls.Add(btnClose)
            ApplyManualAttendanceRoundedControl(btnClose, 9)
            AddHandler btnClose.Resize, Sub() ApplyManualAttendanceRoundedControl(btnClose, 9)
            frm.CancelButton = btnClose

            AddHandler btnSave.Click,
                Sub()
                    ' Reverses the index order used above, so index 2 saves "REMOTE", index 1
                    ' "HOLIDAY" and anything else "NORMAL".
                    Dim newMode = If(cmbDayMode.SelectedIndex = 2, "REMOTE", If(cmbDayMode.SelectedIndex = 1, "HOLIDAY", "NORMAL"))
                    EnsureManualAttendanceDayModeTable()
                    Try
                        Using cn As New SqlConnection(ConnectionString)
                            cn.Open()
                            ' Updates the row if the date already has one, otherwise inserts it.
                            ' An update also overwrites CreatedBy and CreatedAt with the current
                            ' user and server time, so those columns record the last change.
                            Dim sql = "IF EXISTS(SELECT 1 FROM dbo.Zenletra7AttendanceDayModes WHERE AttendanceDate=@day)
               UPDATE dbo.Zenletra7AttendanceDayModes SET DayMode=@mode, CreatedBy=@createdBy, CreatedAt=GETDATE() WHERE AttendanceDate=@day
               ELSE
               INSERT INTO dbo.Zenletra7AttendanceDayModes(AttendanceDate,DayMode,CreatedBy,CreatedAt) VALUES(@day,@mode,@createdBy,GETDATE());"
                            Using cmd As New SqlCommand(sql, cn)
                                cmd.Parameters.Add("@day", SqlDbType.Date).Value = targetDate.Date
                                cmd.Parameters.Add("@mode", SqlDbType.NVarChar, 20).Value = newMode
                                cmd.Parameters.Add("@createdBy", SqlDbType.NVarChar, 120).Value = CurrentUserFullName
                                cmd.ExecuteNonQuery()
                            End Using
                        End Using
                    Catch ex As Exception
                        MsgBox("تعذر حفظ حالة اليوم الدراسي: " & ex.Message, vbCritical)
                        ' Returning without setting DialogResult keeps the dialog open after a
                        ' failed save, so the user can retry or cancel.
                        Return
                    End Try
                    ' Assigning DialogResult on a modal form closes it, and ShowDialog below then
                    ' returns OK.
                    frm.DialogResult = DialogResult.OK
                End Sub

            ' Only a saved change refreshes the screen. A cancel leaves the grid and label
            ' untouched.
            If frm.ShowDialog(Me) = DialogResult.OK Then
                RefreshManualAttendanceDayModeUi()
                ApplyManualAttendanceStatusFilter()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Idempotent schema setup for student attendance and raw device punches. Each CREATE or ALTER
    ''' runs only when its object or column is missing, so repeated calls are harmless. The unique
    ''' key on ContactID and AttendanceDate allows one attendance record per student per day. The
    ''' unique index over the punch fields makes a repeated insert of an identical punch fail.
    ''' </summary>
    Private Sub EnsureManualAttendanceTable()
        Using cn As New SqlConnection(ConnectionString)
            cn.Open()
            Dim sql As String =
                "IF OBJECT_ID(N'dbo.StudentAttendance', N'U') IS NULL BEGIN CREATE TABLE dbo.StudentAttendance (" &
                "AttendanceID INT IDENTITY(1,1) NOT NULL PRIMARY KEY, " &
                "ContactID INT NOT NULL, " &
                "AttendanceDate DATE NOT NULL, " &
                "AttendanceStatus NVARCHAR(20) NOT NULL, " &
                "LateMinutes INT NOT NULL CONSTRAINT DF_StudentAttendance_LateMinutes DEFAULT(0), " &
                "FirstPunchTime DATETIME NULL, " &
                "LastPunchTime DATETIME NULL, " &
                "DeviceID INT NULL, " &
                "Notes NVARCHAR(500) NULL, " &
                "SourceName NVARCHAR(30) NOT NULL CONSTRAINT DF_StudentAttendance_Source DEFAULT(N'Manual'), " &
                "CreatedAt DATETIME NOT NULL CONSTRAINT DF_StudentAttendance_CreatedAt DEFAULT(GETDATE()), " &
                "UpdatedAt DATETIME NULL, " &
                "CONSTRAINT UQ_StudentAttendance_ContactDate UNIQUE(ContactID, AttendanceDate)); END; " &
                "IF COL_LENGTH(N'dbo.StudentAttendance', N'FirstPunchTime') IS NULL ALTER TABLE dbo.StudentAttendance ADD FirstPunchTime DATETIME NULL; " &
                "IF COL_LENGTH(N'dbo.StudentAttendance', N'LastPunchTime') IS NULL ALTER TABLE dbo.StudentAttendance ADD LastPunchTime DATETIME NULL; " &
                "IF COL_LENGTH(N'dbo.StudentAttendance', N'DeviceID') IS NULL ALTER TABLE dbo.StudentAttendance ADD DeviceID INT NULL; " &
                "IF OBJECT_ID(N'dbo.AttendanceDeviceLogs', N'U') IS NULL BEGIN CREATE TABLE dbo.AttendanceDeviceLogs (" &
                "LogID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, " &
                "DeviceID INT NOT NULL, " &
                "EnrollNumber NVARCHAR(50) NOT NULL, " &
                "PunchTime DATETIME NOT NULL, " &
                "VerifyMode INT NOT NULL CONSTRAINT DF_AttendanceDeviceLogs_Verify DEFAULT(0), " &
                "InOutMode INT NOT NULL CONSTRAINT DF_AttendanceDeviceLogs_InOut DEFAULT(0), " &
                "WorkCode INT NOT NULL CONSTRAINT DF_AttendanceDeviceLogs_WorkCode DEFAULT(0), " &
                "CreatedAt DATETIME NOT NULL CONSTRAINT DF_AttendanceDeviceLogs_Created DEFAULT(GETDATE())); END; " &
                "IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE object_id = OBJECT_ID(N'dbo.AttendanceDeviceLogs') AND name = N'UX_AttendanceDeviceLogs_UniquePunch') " &
                "BEGIN CREATE UNIQUE INDEX UX_AttendanceDeviceLogs_UniquePunch ON dbo.AttendanceDeviceLogs (DeviceID, EnrollNumber, PunchTime, VerifyMode, InOutMode, WorkCode); END;"
            Using cmd As New SqlCommand(sql, cn)
                ' Raises the command timeout above the default, leaving extra time for the batch
                ' of existing-object checks and possible table or index creation.
                cmd.CommandTimeout = 60
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds the grade list. It starts with the "الكل" entry, which the loaders treat as no
    ''' filter, followed by the distinct non-empty grades of active contacts. Contacts with a NULL
    ''' IsActive count as active.
    ''' </summary>
    Private Sub LoadManualAttendanceGrades()
        If cmbManualAttendanceGrade Is Nothing Then Exit Sub
        cmbManualAttendanceGrade.Items.Clear()
        cmbManualAttendanceGrade.Items.Add("الكل")
        Using cn As New SqlConnection(ConnectionString)
            cn.Open()
            Dim sql As String =
                "SELECT DISTINCT ISNULL(GradeName, N'') AS GradeName " &
                "FROM WhatsAppContacts " &
                "WHERE ISNULL(IsActive, 1) = 1 " &
                "AND ISNULL(GradeName, N'') <> N'' " &
                "ORDER BY GradeName"
            Using cmd As New SqlCommand(sql, cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        cmbManualAttendanceGrade.Items.Add(rd("GradeName").ToString())
                    End While
                End Using
            End Using
        End Using
        ' Selecting the first entry resets the grade filter to "الكل". The class list is then
        ' reloaded so it matches that selection.
        cmbManualAttendanceGrade.SelectedIndex = 0
        LoadManualAttendanceClasses()
    End Sub

    ''' <summary>
    ''' Rebuilds the class list for the selected grade. The "الكل" entry is first, followed by the
    ''' classes found for that grade among active contacts.
    ''' </summary>
    Private Sub LoadManualAttendanceClasses()
        If cmbManualAttendanceClass Is Nothing Then Exit Sub
        cmbManualAttendanceClass.Items.Clear()
        cmbManualAttendanceClass.Items.Add("الكل")

        Dim gradeFilter As String = ""
        If cmbManualAttendanceGrade IsNot Nothing AndAlso cmbManualAttendanceGrade.SelectedItem IsNot Nothing Then
            Dim selectedGrade As String = cmbManualAttendanceGrade.SelectedItem.ToString()
            ' An empty string means no grade filter. The SQL checks @GradeName = N'' to skip the
            ' grade condition entirely.
            If selectedGrade <> "الكل" Then gradeFilter = selectedGrade
        End If

        Using cn As New SqlConnection(ConnectionString)
            cn.Open()
            Dim sql As String =
                "SELECT DISTINCT ISNULL(ClassName, N'') AS ClassName " &
                "FROM WhatsAppContacts " &
                "WHERE ISNULL(IsActive, 1) = 1 " &
                "AND ISNULL(ClassName, N'') <> N'' " &
                "AND (@GradeName = N'' OR ISNULL(GradeName, N'') = @GradeName) " &
                "ORDER BY ClassName"
            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@GradeName", gradeFilter)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        cmbManualAttendanceClass.Items.Add(rd("ClassName").ToString())
                    End While
                End Using
            End Using
        End Using
        cmbManualAttendanceClass.SelectedIndex = 0
    End Sub

    ''' <summary>True while the loader adds a row, so the grid's CellValueChanged handler leaves its values as read.</summary>
    Private manualAttendanceGridLoading As Boolean

    ''' <summary>
    ''' Loads one row per active student matching the grade, class and search filters. Each row is
    ''' paired with that student's attendance record for the picker's date, or with the default
    ''' status when no record exists.
    ''' </summary>
    Private Sub LoadManualAttendanceGrid()
        If dgvManualAttendance Is Nothing Then Exit Sub
        dgvManualAttendance.Rows.Clear()

        Dim gradeFilter As String = ""
        Dim classFilter As String = ""
        Dim searchText As String = ""

        If cmbManualAttendanceGrade IsNot Nothing AndAlso cmbManualAttendanceGrade.SelectedItem IsNot Nothing Then
            Dim selectedGrade As String = cmbManualAttendanceGrade.SelectedItem.ToString()
            If selectedGrade <> "الكل" Then gradeFilter = selectedGrade
        End If

        If cmbManualAttendanceClass IsNot Nothing AndAlso cmbManualAttendanceClass.SelectedItem IsNot Nothing Then
            Dim selectedClass As String = cmbManualAttendanceClass.SelectedItem.ToString()
            If selectedClass <> "الكل" Then classFilter = selectedClass
        End If

        ' Gray text is treated as placeholder text, so the search box is ignored while it shows
        ' the gray color.
        If txtManualAttendanceSearch IsNot Nothing AndAlso txtManualAttendanceSearch.ForeColor <> Color.Gray Then
            searchText = txtManualAttendanceSearch.Text.Trim()
        End If

        ' When the date picker does not exist, today's date is used.
        Dim targetDate As Date = Date.Today
        If dtpManualAttendanceDate IsNot Nothing Then targetDate = dtpManualAttendanceDate.Value.Date

        Dim defaultStatus As String = GetManualAttendanceDefaultStatus()

        Using cn As New SqlConnection(ConnectionString)
            cn.Open()
            Dim sql As String =
                "SELECT C.ContactID, " &
                "ISNULL(C.NationalID, N'') AS NationalID, " &
                "ISNULL(C.FullName, N'') AS StudentName, " &
                "ISNULL(C.GradeName, N'') AS GradeName, " &
                "ISNULL(C.ClassName, N'') AS ClassName, " &
                "A.FirstPunchTime, " &
                "A.LastPunchTime, " &
                "ISNULL(NULLIF(LTRIM(RTRIM(A.AttendanceStatus)), N''), @DefaultAttendanceStatus) AS AttendanceStatus, " &
                "ISNULL(A.LateMinutes, 0) AS LateMinutes, " &
                "ISNULL(A.Notes, N'') AS Notes " &
                "FROM WhatsAppContacts C " &
                "LEFT JOIN StudentAttendance A " &
                "ON A.ContactID = C.ContactID " &
                "AND A.AttendanceDate = @AttendanceDate " &
                "WHERE ISNULL(C.IsActive, 1) = 1 " &
                "AND (@GradeName = N'' OR ISNULL(C.GradeName, N'') = @GradeName) " &
                "AND (@ClassName = N'' OR ISNULL(C.ClassName, N'') = @ClassName) " &
                "AND (@SearchText = N'' " &
                "OR ISNULL(C.FullName, N'') LIKE @SearchLike " &
                "OR ISNULL(C.NationalID, N'') LIKE @SearchLike) " &
                "ORDER BY C.GradeName, C.ClassName, C.FullName"

            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.Add("@AttendanceDate", SqlDbType.Date).Value = targetDate
                cmd.Parameters.Add("@GradeName", SqlDbType.NVarChar, 100).Value = gradeFilter
                cmd.Parameters.Add("@ClassName", SqlDbType.NVarChar, 100).Value = classFilter
                cmd.Parameters.Add("@SearchText", SqlDbType.NVarChar, 200).Value = searchText
                ' The search term is wrapped in % wildcards, so it matches anywhere in the full
                ' name or national ID. An empty term disables both conditions through @SearchText
                ' = N''.
                cmd.Parameters.Add("@SearchLike", SqlDbType.NVarChar, 210).Value = "%" & searchText & "%"
                cmd.Parameters.Add("@DefaultAttendanceStatus", SqlDbType.NVarChar, 20).Value = defaultStatus

                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim firstPunchText As String = ""
                        Dim lastPunchText As String = ""

                        If Not IsDBNull(rd("FirstPunchTime")) Then
                            Dim firstPunchDate As DateTime = Convert.ToDateTime(rd("FirstPunchTime"))
                            ' The first punch format depends on the fingerprint setting. Example:
                            ' 14:05:30 shows as "02:05 PM" when fingerprint is enabled and as
                            ' "14:05:30" when it is not. The last punch always uses the 12-hour
                            ' form.
                            firstPunchText = firstPunchDate.ToString(If(IsFingerprintEnabled(), "hh:mm tt", "HH:mm:ss"))
                        End If

                        If Not IsDBNull(rd("LastPunchTime")) Then
                            Dim lastPunchDate As DateTime = Convert.ToDateTime(rd("LastPunchTime"))
                            lastPunchText = lastPunchDate.ToString("hh:mm tt")
                        End If

                        Dim dbStatus As String = Convert.ToString(rd("AttendanceStatus")).Trim()
                        If dbStatus = "" Then dbStatus = defaultStatus

                        Dim dbLateMins As Integer = 0
                        If Not IsDBNull(rd("LateMinutes")) Then
                            ' TryParse sets the value to 0 when parsing fails, so unreadable
                            ' minutes display as zero.
                            Integer.TryParse(Convert.ToString(rd("LateMinutes")), dbLateMins)
                        End If
                        ' If status is not متأخر -> reset displayed minutes
                        If dbStatus <> "متأخر" Then dbLateMins = 0

                        ' No punch today: show 'لم يبصم' for absent or excused students
                        If IsFingerprintEnabled() AndAlso firstPunchText = "" Then
                            ' With fingerprint enabled, a student who has no first punch and whose
                            ' status is one of these three absence or excuse values gets a marker
                            ' text in the punch column instead of a blank.
                            If dbStatus = "غائب" OrElse dbStatus = "مستأذن" OrElse dbStatus = "غياب بعذر" Then
                                firstPunchText = "لم يبصم"
                            End If
                        End If

                        ' The flag is set around each Rows.Add call, so value-change handling that
                        ' fires while the row is inserted sees the values as loaded.
                        manualAttendanceGridLoading = True
                        dgvManualAttendance.Rows.Add(
                            Convert.ToInt32(rd("ContactID")),
                            Convert.ToString(rd("NationalID")),
                            Convert.ToString(rd("StudentName")),
                            Convert.ToString(rd("GradeName")),
                            Convert.ToString(rd("ClassName")),
                            firstPunchText,
                            lastPunchText,
                            dbStatus,
                            dbLateMins,
                            Convert.ToString(rd("Notes"))
                        )
                        manualAttendanceGridLoading = False
                    End While
                End Using
            End Using
        End Using

        ' The summary is recomputed and the status filter reapplied, so a fresh load respects the
        ' status currently selected.
        UpdateManualAttendanceSummary()
        ApplyManualAttendanceStatusFilter()
    End Sub

    ''' <summary>
    ''' Hides rows in place rather than reloading. A row stays visible when "الكل" is selected or
    ''' when its trimmed status equals the chosen status. The day-state label then shows the visible
    ''' count.
    ''' </summary>
    Private Sub ApplyManualAttendanceStatusFilter()
        If dgvManualAttendance Is Nothing Then Exit Sub

        Dim selectedStatus As String = "الكل"
        If cmbManualAttendanceStatus IsNot Nothing AndAlso cmbManualAttendanceStatus.SelectedItem IsNot Nothing Then
            selectedStatus = cmbManualAttendanceStatus.SelectedItem.ToString()
        End If

        Try
            ' A DataGridView refuses to hide the row holding the current cell. Clearing the
            ' current cell first lets every row be hidden.
            dgvManualAttendance.CurrentCell = Nothing

            Dim visibleCount As Integer = 0
            For Each row As DataGridViewRow In dgvManualAttendance.Rows
                If row.IsNewRow Then Continue For
                Dim rowStatus As String = Convert.ToString(row.Cells("AttendanceStatus").Value).Trim()
                Dim shouldShow As Boolean = (selectedStatus = "الكل") OrElse (rowStatus = selectedStatus)
                row.Visible = shouldShow
                If shouldShow Then visibleCount += 1
            Next

            If lblManualAttendanceDayState IsNot Nothing Then
                If selectedStatus = "الكل" Then
                    ' This overwrites the label's text and color with the filter summary,
                    ' replacing the day-mode text set by RefreshManualAttendanceDayModeUi.
                    lblManualAttendanceDayState.Text = "جاهز للمراجعة   •   المعروض " & visibleCount.ToString() & " طالب"
                Else
                    lblManualAttendanceDayState.Text = "فرز الحالة: " & selectedStatus & "   •   المعروض " & visibleCount.ToString() & " طالب"
                End If
                lblManualAttendanceDayState.ForeColor = Color.FromArgb(105, 115, 130)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Applies one status to every visible row, so under a status filter only the filtered rows
    ''' change. The late minutes are zeroed unless the new status is "متأخر", the same rule the
    ''' loader applies.
    ''' </summary>
    Private Sub SetAllManualAttendanceStatus(statusText As String)
        If dgvManualAttendance Is Nothing Then Exit Sub

        For Each row As DataGridViewRow In dgvManualAttendance.Rows
            If row.IsNewRow OrElse Not row.Visible Then Continue For
            row.Cells("AttendanceStatus").Value = statusText
            If statusText <> "متأخر" Then
                row.Cells("LateMinutes").Value = 0
            End If
        Next

        UpdateManualAttendanceSummary()
        ' The filter is reapplied after the change. Example: with the filter on "غائب", setting
        ' every row to another status hides all of them, and the count shows 0.
        ApplyManualAttendanceStatusFilter()
    End Sub

End Class
