Partial Public Class FrmMain
    Inherits Form


    ' بادئة رموز تفعيل المجمعات

    Private Sub BindAttendanceReportSummary(dt As DataTable)
        ' Unbinds the grid before the per-student summary table is built and bound, so nothing
        ' from the previous view stays attached while the new table is put together.
        dgvAttendanceReport.DataSource = Nothing

        ' Integer count columns hold running totals that the loop below increments.
        ' AttendancePercent is a string so it can carry a formatted value such as "85.0%".
        Dim dtSummary As New DataTable()
        dtSummary.Columns.Add("ContactID", GetType(Integer))
        dtSummary.Columns.Add("NationalID", GetType(String))
        dtSummary.Columns.Add("StudentName", GetType(String))
        dtSummary.Columns.Add("GradeName", GetType(String))
        dtSummary.Columns.Add("ClassName", GetType(String))
        dtSummary.Columns.Add("TotalDays", GetType(Integer))
        dtSummary.Columns.Add("PresentCount", GetType(Integer))
        dtSummary.Columns.Add("LateCount", GetType(Integer))
        dtSummary.Columns.Add("AbsentCount", GetType(Integer))
        dtSummary.Columns.Add("ExcusedCount", GetType(Integer))
        dtSummary.Columns.Add("ExcusedAbsenceCount", GetType(Integer))
        dtSummary.Columns.Add("LateMinutes", GetType(Integer))
        dtSummary.Columns.Add("AttendancePercent", GetType(String))

        ' Maps each ContactID to its single summary row. The first daily row seen for a contact
        ' supplies its NationalID, name, grade and class, and every later row for that contact
        ' only adds to the counters. Input order therefore decides which identity text is kept if
        ' it varies between rows.
        Dim dictByContact As New Dictionary(Of Integer, DataRow)
        For Each r As DataRow In dt.Rows
            ' ContactID must be convertible to Integer on every input row; it is the grouping key.
            Dim cid As Integer = Convert.ToInt32(r("ContactID"))
            Dim row As DataRow = Nothing
            If Not dictByContact.TryGetValue(cid, row) Then
                row = dtSummary.NewRow()
                row("ContactID") = cid
                row("NationalID") = r("NationalID").ToString()
                row("StudentName") = r("StudentName").ToString()
                row("GradeName") = r("GradeName").ToString()
                row("ClassName") = r("ClassName").ToString()
                ' Counters start at zero so the increments below can read them back with
                ' Convert.ToInt32 without meeting DBNull.
                row("TotalDays") = 0
                row("PresentCount") = 0
                row("LateCount") = 0
                row("AbsentCount") = 0
                row("ExcusedCount") = 0
                row("ExcusedAbsenceCount") = 0
                row("LateMinutes") = 0
                dtSummary.Rows.Add(row)
                dictByContact.Add(cid, row)
            End If

            ' Each input row counts as one day, whatever its status. A row whose status matches
            ' none of the cases below still raises TotalDays and so lowers the percentage.
            row("TotalDays") = Convert.ToInt32(row("TotalDays")) + 1

            ' Status text is trimmed and then compared exactly. Each of the five known values
            ' raises its own counter (present, late, absent, excused, excused absence) in the same
            ' order as the columns above.
            Dim st As String = r("AttendanceStatus").ToString().Trim()
            Select Case st
                Case "حاضر"
                    row("PresentCount") = Convert.ToInt32(row("PresentCount")) + 1
                Case "متأخر"
                    row("LateCount") = Convert.ToInt32(row("LateCount")) + 1
                Case "غائب"
                    row("AbsentCount") = Convert.ToInt32(row("AbsentCount")) + 1
                Case "مستأذن"
                    row("ExcusedCount") = Convert.ToInt32(row("ExcusedCount")) + 1
                Case "غياب بعذر"
                    row("ExcusedAbsenceCount") = Convert.ToInt32(row("ExcusedAbsenceCount")) + 1
            End Select

            ' Late minutes are summed from every row for the contact, not only rows with the late
            ' status.
            row("LateMinutes") = Convert.ToInt32(row("LateMinutes")) + Convert.ToInt32(r("LateMinutes"))
        Next

        ' Second pass: the percentages can only be worked out once every daily row has been
        ' counted.
        For Each row As DataRow In dtSummary.Rows
            Dim total As Integer = Convert.ToInt32(row("TotalDays"))
            ' Late days count as attended. Absent, excused and excused-absence days do not.
            Dim presentLike As Integer = Convert.ToInt32(row("PresentCount")) + Convert.ToInt32(row("LateCount"))
            ' The zero check avoids dividing by zero. Example: 20 days with 15 present and 2 late
            ' gives 17 / 20 * 100 = 85.0, shown as "85.0%". Three days with 2 present gives
            ' 66.666…, rounded to 66.7.
            Dim pct As Decimal = If(total = 0, 0D, Math.Round(CDec(presentLike) / total * 100D, 1))
            row("AttendancePercent") = pct.ToString("0.0") & "%"
        Next

        ' Binding comes before formatting, because the formatter can only set headers on columns
        ' that already exist in the grid.
        dgvAttendanceReport.DataSource = dtSummary
        FormatAttendanceReportSummaryColumns()
    End Sub

    ''' <summary>
    ''' Headers and relative widths for the daily log view. ContactID stays bound but hidden, so row
    ''' data still carries the key.
    ''' </summary>
    Private Sub FormatAttendanceReportDailyColumns()
        If dgvAttendanceReport.Columns.Contains("ContactID") Then dgvAttendanceReport.Columns("ContactID").Visible = False
        SetAttendanceReportColumn("AttendanceDate", "التاريخ", 85)
        SetAttendanceReportColumn("NationalID", "رقم الهوية", 95)
        SetAttendanceReportColumn("StudentName", "اسم الطالب", 180)
        SetAttendanceReportColumn("GradeName", "الصف", 100)
        SetAttendanceReportColumn("ClassName", "الفصل", 80)
        SetAttendanceReportColumn("FirstPunch", "أول بصمة", 80)
        SetAttendanceReportColumn("LastPunch", "آخر بصمة", 80)
        SetAttendanceReportColumn("AttendanceStatus", "الحالة", 80)
        SetAttendanceReportColumn("LateMinutes", "دقائق التأخر", 75)
        SetAttendanceReportColumn("Notes", "ملاحظات", 140)
    End Sub

    ''' <summary>
    ''' Summary-view counterpart of the daily formatter. It covers the columns built in
    ''' BindAttendanceReportSummary and likewise hides ContactID.
    ''' </summary>
    Private Sub FormatAttendanceReportSummaryColumns()
        If dgvAttendanceReport.Columns.Contains("ContactID") Then dgvAttendanceReport.Columns("ContactID").Visible = False
        SetAttendanceReportColumn("NationalID", "رقم الهوية", 90)
        SetAttendanceReportColumn("StudentName", "اسم الطالب", 180)
        SetAttendanceReportColumn("GradeName", "الصف", 100)
        SetAttendanceReportColumn("ClassName", "الفصل", 80)
        SetAttendanceReportColumn("TotalDays", "إجمالي الأيام", 75)
        SetAttendanceReportColumn("PresentCount", "حضور", 65)
        SetAttendanceReportColumn("LateCount", "تأخر", 65)
        SetAttendanceReportColumn("AbsentCount", "غياب", 65)
        SetAttendanceReportColumn("ExcusedCount", "استئذان", 65)
        SetAttendanceReportColumn("ExcusedAbsenceCount", "غياب بعذر", 75)
        SetAttendanceReportColumn("LateMinutes", "مجموع التأخر", 80)
        SetAttendanceReportColumn("AttendancePercent", "نسبة الحضور", 80)
    End Sub

    ''' <summary>
    ''' Any column missing from the bound table is skipped without error. That lets each formatter
    ''' run whatever table is bound. fillWeight sets the column's width relative to the other
    ''' columns, not a pixel width.
    ''' </summary>
    Private Sub SetAttendanceReportColumn(columnName As String, headerText As String, fillWeight As Single)
        If dgvAttendanceReport Is Nothing OrElse Not dgvAttendanceReport.Columns.Contains(columnName) Then Exit Sub
        dgvAttendanceReport.Columns(columnName).HeaderText = headerText
        dgvAttendanceReport.Columns(columnName).FillWeight = fillWeight
    End Sub

    Private Sub AttendanceReportGrid_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Header clicks (RowIndex -1) are ignored. Drill-down only works in the summary view,
        ' which is recognised by the combo box's displayed text.
        If e.RowIndex < 0 OrElse dgvAttendanceReport Is Nothing OrElse cmbAttendanceReportView Is Nothing Then Exit Sub
        If cmbAttendanceReportView.Text <> "ملخص الطلاب" Then Exit Sub

        Dim row As DataGridViewRow = dgvAttendanceReport.Rows(e.RowIndex)
        If Not dgvAttendanceReport.Columns.Contains("StudentName") Then Exit Sub

        ' Jumps from a summary row to that student's daily records. The flag is set, the search
        ' box is filled with the student's name, the view is switched to the daily log, and then
        ' the report is reloaded. ForeColor is set to the normal text colour so the search text
        ' does not look like placeholder text.
        attendanceReportShowingStudentDetails = True
        txtAttendanceReportSearch.Text = Convert.ToString(row.Cells("StudentName").Value)
        txtAttendanceReportSearch.ForeColor = Color.FromArgb(35, 45, 65)
        cmbAttendanceReportView.SelectedItem = "السجل اليومي"
        LoadAttendanceReportData()
    End Sub

    Private Sub OpenUsersManagementInsideMain()
        ' Permission is checked before anything is cleared, so a denied user keeps the current
        ' main content.
        If Not SecurityManager.HasPermission("USERS_VIEW") Then
            AppMsg.Warning("لا تملك صلاحية الوصول إلى إدارة المستخدمين.")
            Exit Sub
        End If

        If pnlMainContent Is Nothing Then Exit Sub
        ' Layout is suspended while the content is swapped. The Finally block makes sure layout
        ' resumes even if clearing or building the form throws.
        pnlMainContent.SuspendLayout()
        Try
            ClearMainContent()
            ' TopLevel = False is what allows a Form to be added as a child control of the panel.
            ' Without a border and docked to Fill, it looks like part of the main window.
            Dim frm As New FrmUsersManagement() With {
                .TopLevel = False,
                .FormBorderStyle = FormBorderStyle.None,
                .ControlBox = False,
                .ShowIcon = False,
                .ShowInTaskbar = False,
                .Dock = DockStyle.Fill
            }
            ' Closing the embedded users form brings back the settings tiles instead of leaving
            ' the panel empty.
            AddHandler frm.FormClosed, Sub(s, e) ShowSettingsTiles()
            pnlMainContent.Controls.Add(frm)
            frm.Show()
            frm.BringToFront()
        Finally
            pnlMainContent.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' يقرأ إعدادات تفعيل المجمع من قاعدة الجهاز الرئيسي.
    ''' </summary>
    Private Function TryReadMainComplexActivation(ByRef activated As String, ByRef complexCode As String, ByRef complexName As String, ByRef deviceKey As String) As Boolean
        ' Outputs are cleared first, so on any failure the caller sees empty strings and not stale
        ' values.
        activated = ""
        complexCode = ""
        complexName = ""
        deviceKey = ""
        Try
            ' Keeps the server and credentials from the shared connection string but always points
            ' at the WhatsAppSenderPro catalog, and uses a 10-second connect timeout.
            Dim b As New SqlClient.SqlConnectionStringBuilder(ModuleConnection.ConnectionString)
            b.InitialCatalog = "WhatsAppSenderPro"
            b.ConnectTimeout = 10
            Using cn As New SqlClient.SqlConnection(b.ConnectionString)
                cn.Open()
                ' Conditional aggregation turns the four key/value settings into one row with one
                ' column each. An aggregate without GROUP BY returns one row even when no settings
                ' match, with NULL for every missing setting.
                Using cmd As New SqlClient.SqlCommand("SELECT MAX(CASE WHEN SettingName=N'PlatformActivated' THEN SettingValue END), MAX(CASE WHEN SettingName=N'PlatformActivationSchoolCode' THEN SettingValue END), MAX(CASE WHEN SettingName=N'PlatformActivationSchoolName' THEN SettingValue END), MAX(CASE WHEN SettingName=N'PlatformActivationDeviceKey' THEN SettingValue END) FROM dbo.SystemSettings WHERE SettingName IN (N'PlatformActivated',N'PlatformActivationSchoolCode',N'PlatformActivationSchoolName',N'PlatformActivationDeviceKey')", cn)
                    cmd.CommandTimeout = 10
                    Using dr = cmd.ExecuteReader()
                        If Not dr.Read() Then Return False
                        ' Missing settings become empty strings, and values are trimmed before the
                        ' caller compares them.
                        activated = If(dr.IsDBNull(0), "", Convert.ToString(dr.GetValue(0))).Trim()
                        complexCode = If(dr.IsDBNull(1), "", Convert.ToString(dr.GetValue(1))).Trim()
                        complexName = If(dr.IsDBNull(2), "", Convert.ToString(dr.GetValue(2))).Trim()
                        deviceKey = If(dr.IsDBNull(3), "", Convert.ToString(dr.GetValue(3))).Trim()
                    End Using
                End Using
            End Using
            Return True
        Catch
            ' Any connection or query error is reported only as False. The caller then falls back
            ' to the local activation check.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Check used on a secondary device. It succeeds only if the main database says
    ''' PlatformActivated is "1" and the stored code starts with COMPLEX_CODE_PREFIX. Otherwise
    ''' errorText explains the refusal so the caller can show it.
    ''' </summary>
    Private Function TryGetSecondaryMainComplexActivation(ByRef complexCode As String, ByRef complexName As String, ByRef errorText As String) As Boolean
        complexCode = ""
        complexName = ""
        errorText = ""
        Try
            Dim b As New SqlClient.SqlConnectionStringBuilder(ModuleConnection.ConnectionString)
            b.InitialCatalog = "WhatsAppSenderPro"
            b.ConnectTimeout = 10
            Using cn As New SqlClient.SqlConnection(b.ConnectionString)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT MAX(CASE WHEN SettingName=N'PlatformActivated' THEN SettingValue END), MAX(CASE WHEN SettingName=N'PlatformActivationSchoolCode' THEN SettingValue END), MAX(CASE WHEN SettingName=N'PlatformActivationSchoolName' THEN SettingValue END) FROM dbo.SystemSettings WHERE SettingName IN (N'PlatformActivated',N'PlatformActivationSchoolCode',N'PlatformActivationSchoolName')", cn)
                    cmd.CommandTimeout = 10
                    Using dr = cmd.ExecuteReader()
                        If Not dr.Read() Then
                            errorText = "تعذر قراءة تفعيل المجمع من الجهاز الرئيسي."
                            Return False
                        End If
                        Dim activated As String = If(dr.IsDBNull(0), "", Convert.ToString(dr.GetValue(0))).Trim()
                        complexCode = If(dr.IsDBNull(1), "", Convert.ToString(dr.GetValue(1))).Trim()
                        complexName = If(dr.IsDBNull(2), "", Convert.ToString(dr.GetValue(2))).Trim()
                        ' Both conditions must hold. Prefix matching ignores case.
                        If activated <> "1" OrElse Not complexCode.StartsWith(COMPLEX_CODE_PREFIX, StringComparison.OrdinalIgnoreCase) Then
                            errorText = "الجهاز الرئيسي لا يملك تفعيل مجمع صالحًا. لن يُطلب تفعيل مستقل من الجهاز الفرعي."
                            Return False
                        End If
                    End Using
                End Using
            End Using
            Return True
        Catch ex As Exception
            ' Exceptions, including connection timeouts, are passed on as user-facing text with
            ' the exception message appended.
            errorText = "تعذر التحقق من تفعيل المجمع عبر الجهاز الرئيسي: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decides at startup whether the app may run. Secondary devices depend entirely on the main
    ''' database. On the main device, central settings with a non-blank code are checked first;
    ''' otherwise local settings are checked; otherwise the activation dialog decides.
    ''' </summary>
    Private Function EnsurePlatformActivation() As Boolean
        If IsSecondaryDevice Then
            Dim secondaryComplexCode As String = ""
            Dim secondaryComplexName As String = ""
            Dim denialText As String = ""
            If TryGetSecondaryMainComplexActivation(secondaryComplexCode, secondaryComplexName, denialText) Then
                Return True
            End If
            AppMsg.Error(denialText)
            Return False
        End If

        Dim mainStatus As String = ""
        Dim mainComplexCode As String = ""
        Dim mainComplexName As String = ""
        Dim mainDeviceKey As String = ""
        Dim readMainStatus = TryReadMainComplexActivation(mainStatus, mainComplexCode, mainComplexName, mainDeviceKey)

        ' The central record is trusted only if it was read and holds a code. A blank code or a
        ' failed read moves on to the local check below.
        If readMainStatus AndAlso Not String.IsNullOrWhiteSpace(mainComplexCode) Then
            If mainStatus <> "1" Then
                AppMsg.Error("التفعيل المركزي غير نشط. لم يتم تغيير أي بيانات.")
                Return False
            End If
            ' A blank stored key is refused, so an activation without a key cannot match. The key
            ' comparison ignores case.
            If mainDeviceKey = "" OrElse Not String.Equals(mainDeviceKey, GetPlatformDeviceKey(), StringComparison.OrdinalIgnoreCase) Then
                AppMsg.Error("مفتاح الجهاز لا يطابق التفعيل المركزي. استخدم الاستعادة عبر OTP؛ لن يفتح معالج تأسيس جديد.")
                Return False
            End If
            Return True
        End If

        ' Local fallback. When the local code lacks COMPLEX_CODE_PREFIX,
        ' SaveActivatedSchoolIdentity is called with the local code and name, and activation is
        ' still accepted.
        If IsPlatformActivatedLocally() Then
            Dim localComplexCode As String = GetSystemSetting("PlatformActivationSchoolCode", "").Trim()
            Dim localComplexName As String = GetSystemSetting("PlatformActivationSchoolName", "").Trim()
            If Not localComplexCode.StartsWith(COMPLEX_CODE_PREFIX, StringComparison.OrdinalIgnoreCase) Then
                SaveActivatedSchoolIdentity(localComplexCode, localComplexName)
            End If
            Return True
        End If

        ' Only reached when neither the central nor the local check passed. The dialog's result
        ' becomes the activation result.
        Return ShowPlatformActivationDialog()
    End Function

    Private Function IsPlatformActivatedLocally() As Boolean
        ' Any PlatformActivated value other than "1", including a missing setting that defaults to
        ' "0", means not activated.
        If GetSystemSetting("PlatformActivated", "0") <> "1" Then Return False

        ' على الجهاز الرئيسي يجب أن يطابق مفتاح الجهاز المحفوظ.
        If Not IsSecondaryDevice Then
            Dim activationDeviceKey As String = GetSystemSetting("PlatformActivationDeviceKey", "").Trim()
            If activationDeviceKey = "" Then
                Return False
            End If
            Return String.Equals(activationDeviceKey, GetPlatformDeviceKey(), StringComparison.OrdinalIgnoreCase)
        End If

        ' Secondary devices skip the device-key comparison once the flag is "1".
        Return True
    End Function

    Private Sub InitializeWhatsAppSchoolSession()
        ' An already valid session only needs its devices synced. Otherwise saved credentials are
        ' tried once. If both fail, nothing is shown and the method just returns without a
        ' session.
        If Zenletra7WhatsAppService.HasValidSchoolSession Then
            Zenletra7WhatsAppService.SyncSchoolDevices()
            Exit Sub
        End If

        If Zenletra7WhatsAppService.HasSavedSchoolCredentials Then
            Dim result = Zenletra7WhatsAppService.OpenSavedSchoolSession()
            If result.Success Then
                Zenletra7WhatsAppService.SyncSchoolDevices()
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' نافذة ربط كود تفعيل المدرسة بخدمة واتساب.
    ''' </summary>
    Private Sub ShowWhatsAppSchoolLinkDialog(schoolCode As String)
        ' Modal dialog that links the given school code to the WhatsApp service. Using disposes
        ' the form and its controls once ShowDialog returns.
        Using frm As New Form() With {
            .Text = "ربط خدمة واتساب",
            .StartPosition = FormStartPosition.CenterParent,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MaximizeBox = False,
            .MinimizeBox = False,
            .ShowInTaskbar = False,
            .ClientSize = New Size(500, 300),
            .BackColor = Color.White,
            .RightToLeft = RightToLeft.Yes,
            .RightToLeftLayout = True,
            .Font = New Font("Cairo", 9)
        }

            Dim accent As New Panel With {.Dock = DockStyle.Right, .Width = 7, .BackColor = Color.FromArgb(0, 153, 102)}

            Dim lblTitle As New Label With {.Text = "ربط خدمة واتساب بالمدرسة", .Location = New Point(28, 20), .Size = New Size(430, 38), .Font = New Font("Cairo", 14, FontStyle.Bold), .ForeColor = Color.FromArgb(8, 37, 88), .TextAlign = ContentAlignment.MiddleRight}
            Dim lblDesc As New Label With {.Text = "أدخل كود تفعيل المدرسة مرة واحدة. سيتم حفظه مشفرًا على هذا الجهاز.", .Location = New Point(28, 60), .Size = New Size(430, 42), .ForeColor = Color.FromArgb(105, 116, 135), .TextAlign = ContentAlignment.MiddleRight}
            Dim lblSchool As New Label With {.Text = "الرقم الوزاري: " & schoolCode, .Location = New Point(28, 108), .Size = New Size(430, 28), .Font = New Font("Cairo", 9, FontStyle.Bold), .ForeColor = Color.FromArgb(35, 50, 75), .TextAlign = ContentAlignment.MiddleRight}

            ' The code is masked and typed left-to-right even though the dialog is right-to-left.
            ' MaxLength caps the input at 100 characters.
            Dim txtCode As New TextBox With {.Location = New Point(28, 142), .Size = New Size(430, 34), .Font = New Font("Consolas", 11), .RightToLeft = RightToLeft.No, .TextAlign = HorizontalAlignment.Center, .UseSystemPasswordChar = True, .MaxLength = 100}
            Dim lblError As New Label With {.Location = New Point(28, 180), .Size = New Size(430, 36), .ForeColor = Color.FromArgb(220, 65, 65), .TextAlign = ContentAlignment.MiddleRight}

            Dim btnSave As New Button With {.Text = "ربط الخدمة", .Location = New Point(288, 230), .Size = New Size(170, 42), .BackColor = Color.FromArgb(0, 153, 102), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Cairo", 9, FontStyle.Bold), .Cursor = Cursors.Hand}
            btnSave.FlatAppearance.BorderSize = 0

            ' Setting DialogResult closes the dialog on click without a handler. The save button
            ' has no DialogResult, so it closes the dialog only through its handler.
            Dim btnLater As New Button With {.Text = "لاحقًا", .Location = New Point(158, 230), .Size = New Size(115, 42), .BackColor = Color.White, .ForeColor = Color.FromArgb(55, 65, 85), .FlatStyle = FlatStyle.Flat, .Font = New Font("Cairo", 9, FontStyle.Bold), .Cursor = Cursors.Hand, .DialogResult = DialogResult.Cancel}
            btnLater.FlatAppearance.BorderColor = Color.FromArgb(190, 200, 215)

            ' Runs when the save button is clicked and, because it is the AcceptButton, when Enter
            ' is pressed.
            AddHandler btnSave.Click, Sub()
                                          Dim key As String = txtCode.Text.Trim()
                                          ' An empty or whitespace code is rejected locally
                                          ' without calling the service.
                                          If String.IsNullOrWhiteSpace(key) Then
                                              lblError.Text = "أدخل كود التفعيل أولاً."
                                              txtCode.Focus()
                                              Exit Sub
                                          End If

                                          ' The button is disabled and relabelled during the call
                                          ' to block repeated clicks. The call runs on the UI
                                          ' thread, so the wait cursor is set by hand.
                                          btnSave.Enabled = False
                                          Dim previousText = btnSave.Text
                                          btnSave.Text = "جاري الربط..."

                                          Cursor.Current = Cursors.WaitCursor
                                          Dim success As Boolean
                                          Dim result = Zenletra7WhatsAppService.OpenAndRememberSchoolSession(schoolCode, key)
                                          success = result.Success
                                          ' The service message is shown on both success and
                                          ' failure. On success the dialog closes right after, so
                                          ' the message is only seen when linking fails.
                                          lblError.Text = result.Message
                                          Cursor.Current = Cursors.Default

                                          btnSave.Enabled = True
                                          btnSave.Text = previousText

                                          ' Only a successful link closes the dialog with OK. On
                                          ' failure it stays open for another try.
                                          If success Then
                                              frm.DialogResult = DialogResult.OK
                                              frm.Close()
                                          End If
                                      End Sub

            ' Enter triggers the save handler and Escape acts as "later".
            frm.AcceptButton = btnSave
            frm.CancelButton = btnLater
            frm.Controls.Add(btnLater)
            frm.Controls.Add(btnSave)
            frm.Controls.Add(lblError)
            frm.Controls.Add(txtCode)
            frm.Controls.Add(lblSchool)
            frm.Controls.Add(lblDesc)
            frm.Controls.Add(lblTitle)
            frm.Controls.Add(accent)

            ' Shown modally over the main form. The result is not checked here.
            frm.ShowDialog(Me)
        End Using
    End Sub



End Class
