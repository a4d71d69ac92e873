' Partial form code that swaps pages in and out of the main content panel and builds the sidebar
' accordion that leads to them. Pages are either built in code, with a container, a host panel,
' anchored buttons and a back button, or made from forms that are embedded as child controls.
' Every page's exit routes to btnBackToDashboard_Click, whether through its back button, a
' BackRequested event or the embedded form's FormClosed event. Sidebar buttons that are created in
' code are made lazily by Ensure… methods, which must run before BuildSidebarAccordion places them
' into sections. Teachers and contacts are read from SQL Server through parameterized commands,
' and any failure is reported with AppMsg.
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Soft-deletes a teacher by clearing IsActive, so the row stays in the table and only drops
    ''' out of GetTeachersTable. It returns False when no row matched the ID, and also on any
    ''' exception after showing the error. It returns True only when at least one row was updated.
    ''' </summary>
    Private Function DeleteTeacher(teacherID As Integer) As Boolean
        Try
            Using cn As New SqlClient.SqlConnection(ConnectionString)
                cn.Open()

                ' The ID is passed as a parameter rather than concatenated into the SQL text.
                ' UpdatedAt takes the database server's clock, not the client's.
                Dim sql As String = "UPDATE Teachers SET IsActive = 0, UpdatedAt = GETDATE() WHERE TeacherID = @TeacherID"

                Using cmd As New SqlClient.SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@TeacherID", teacherID)

                    If cmd.ExecuteNonQuery() = 0 Then
                        Return False
                    End If
                End Using
            End Using

            Return True

        Catch ex As Exception
            AppMsg.[Error]("حدث خطأ أثناء حذف المعلم:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads active teachers, sorted by name, for binding to a grid. On failure the error is shown
    ''' and the table is still returned, so callers never receive Nothing.
    ''' </summary>
    Private Function GetTeachersTable() As DataTable
        Dim dt As New DataTable

        Try
            Using cn As New SqlClient.SqlConnection(ConnectionString)
                cn.Open()

                ' ISNULL(IsActive, 1) treats rows whose flag was never set as active. Only rows
                ' explicitly set to 0, as DeleteTeacher does, are hidden.
                Dim sql As String =
                "SELECT TeacherID, NationalID, FullName, PhoneNumber, Specialization FROM Teachers WHERE ISNULL(IsActive, 1) = 1 ORDER BY FullName"

                Using cmd As New SqlClient.SqlCommand(sql, cn)
                    Using da As New SqlClient.SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
            End Using

        Catch ex As Exception
            AppMsg.[Error]("حدث خطأ أثناء تحميل بيانات المعلمين:" & vbCrLf & ex.Message)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' A grid normally keeps a checkbox edit pending until the cell loses focus. Committing as soon
    ''' as the cell turns dirty makes the new value visible at once, so the header refresh that
    ''' follows counts the click that just happened.
    ''' </summary>
    Private Sub dgvTeachers_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs)
        Dim grid As DataGridView = DirectCast(sender, DataGridView)

        If grid.IsCurrentCellDirty Then
            grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If

        UpdateTeachersSelectHeader(grid)
    End Sub
    ''' <summary>
    ''' When the contacts grid was never built, the whole page is built by ShowContacts. Otherwise
    ''' only the data is rebound and the column layout reapplied, which keeps the existing page in
    ''' place.
    ''' </summary>
    Private Sub btnRefreshContacts_Click(sender As Object, e As EventArgs)
        Try
            If dgvContactsMain Is Nothing Then
                ShowContacts()
            Else
                dgvContactsMain.SuspendLayout()
                dgvContactsMain.DataSource = Nothing
                dgvContactsMain.DataSource = DbHelper.GetContactsTable()
                ' Formatting and locking must follow the rebind, because the columns are
                ' regenerated from the new table.
                FormatContactsGridColumns(dgvContactsMain)
                LockContactsGridEditing(dgvContactsMain)
                dgvContactsMain.ClearSelection()
                ' With no current cell, no row looks selected after the refresh.
                dgvContactsMain.CurrentCell = Nothing

                ' The count label is looked up by name across all nested controls of the content
                ' panel, and is updated only if the current page has one.
                If pnlMainContent.Controls.Find("lblStudentsCount", True).Length > 0 Then
                    DirectCast(pnlMainContent.Controls.Find("lblStudentsCount", True)(0), Label).Text =
                    "عدد الطلاب: " & GetActiveStudentsCount().ToString()
                End If

                dgvContactsMain.ResumeLayout()
            End If

        Catch ex As Exception
            ' Layout was suspended before the failing step, so it is resumed here as well;
            ' otherwise the grid would stop redrawing its layout.
            If dgvContactsMain IsNot Nothing Then
                dgvContactsMain.ResumeLayout()
            End If

            AppMsg.[Error]("حدث خطأ أثناء تحديث بيانات الطلاب:" & vbCrLf & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Every column step is guarded by Contains, so a table that lacks a column simply skips it.
    ''' DisplayIndex sets the order 0 to 5: selection, national ID, name, grade, class, phone.
    ''' Because the grid is right-to-left, index 0 shows at the right edge. FullName alone uses Fill
    ''' and takes whatever width the fixed columns leave.
    ''' </summary>
    Private Sub FormatContactsGridColumns(dgv As DataGridView)
        If dgv Is Nothing Then Exit Sub

        dgv.RightToLeft = RightToLeft.Yes

        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgv.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        If dgv.Columns.Contains("SelectStudent") Then
            dgv.Columns("SelectStudent").HeaderText = "تحديد"
            dgv.Columns("SelectStudent").DisplayIndex = 0
            dgv.Columns("SelectStudent").Width = 70
            dgv.Columns("SelectStudent").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        If dgv.Columns.Contains("ContactID") Then
            dgv.Columns("ContactID").Visible = False
        End If

        If dgv.Columns.Contains("NationalID") Then
            dgv.Columns("NationalID").HeaderText = "رقم الهوية"
            dgv.Columns("NationalID").DisplayIndex = 1
            dgv.Columns("NationalID").Width = 140
            dgv.Columns("NationalID").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        If dgv.Columns.Contains("FullName") Then
            dgv.Columns("FullName").HeaderText = "اسم الطالب"
            dgv.Columns("FullName").DisplayIndex = 2
            dgv.Columns("FullName").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End If

        If dgv.Columns.Contains("GradeName") Then
            dgv.Columns("GradeName").HeaderText = "الصف"
            dgv.Columns("GradeName").DisplayIndex = 3
            dgv.Columns("GradeName").Width = 130
            dgv.Columns("GradeName").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        If dgv.Columns.Contains("ClassName") Then
            dgv.Columns("ClassName").HeaderText = "الفصل"
            dgv.Columns("ClassName").DisplayIndex = 4
            dgv.Columns("ClassName").Width = 130
            dgv.Columns("ClassName").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        If dgv.Columns.Contains("PhoneNumber") Then
            dgv.Columns("PhoneNumber").HeaderText = "جوال ولي الأمر"
            dgv.Columns("PhoneNumber").DisplayIndex = 5
            dgv.Columns("PhoneNumber").Width = 150
            dgv.Columns("PhoneNumber").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If
    End Sub

    ''' <summary>
    ''' The import form is shown inside the main content area instead of as a separate window.
    ''' Closing it returns to the dashboard through its FormClosed event.
    ''' </summary>
    Private Sub btnImportExcel_Click(sender As Object, e As EventArgs)
        ClearMainContent()
        pnlMainContent.Padding = New Padding(0)

        Dim hostPanel As New Panel()
        hostPanel.Dock = DockStyle.Fill
        hostPanel.Margin = New Padding(0)
        hostPanel.Padding = New Padding(0)
        hostPanel.BackColor = Color.FromArgb(245, 247, 250)
        pnlMainContent.Controls.Add(hostPanel)

        Dim frm As New FrmImportContactsExcel()
        ' A form must stop being top-level before WinForms lets it be added to another control's
        ' Controls collection.
        frm.TopLevel = False
        frm.FormBorderStyle = FormBorderStyle.None
        frm.ControlBox = False
        frm.ShowIcon = False
        frm.ShowInTaskbar = False
        frm.Margin = New Padding(0)
        frm.Padding = New Padding(0)
        frm.Dock = DockStyle.Fill
        AddHandler frm.FormClosed, AddressOf btnBackToDashboard_Click
        hostPanel.Controls.Add(frm)
        frm.Show()
        frm.BringToFront()
    End Sub

    Private Sub btnSchoolInfo_Click(sender As Object, e As EventArgs) Handles btnSchoolInfo.Click
        ShowSchoolInfo()
    End Sub

    Private Sub btnStudents_Click(sender As Object, e As EventArgs) Handles btnStudents.Click
        ShowContacts()
    End Sub

    Private Sub btnSettings_Click(sender As Object, e As EventArgs) Handles btnSettings.Click
        ShowWelcomeScreen()
    End Sub


    ''' <summary>
    ''' The host panel sits 25 px in from each side and 120 px from the top, leaving 15 px at the
    ''' bottom; for example, a 1000×700 container gives a 950×565 host. The anchors then keep those
    ''' margins as the container resizes.
    ''' </summary>
    Private Sub ShowUnifiedMessageInsideMain()
        Dim pnlContainer As Panel = CreatePageContainer("إرسال موحد", "إرسال إشعار تطبيق ولي الأمر أو SMS أو رسائل عبر واتساب")
        pnlContainer.SuspendLayout()

        Dim pnlHost As New Panel()
        pnlHost.Name = "pnlUnifiedSendHost"
        pnlHost.Left = 25
        pnlHost.Top = 120
        pnlHost.Width = pnlContainer.ClientSize.Width - 50
        pnlHost.Height = pnlContainer.ClientSize.Height - 135
        pnlHost.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pnlHost.BackColor = Color.White

        Dim ucUnifiedSend As New UC_SendUnifiedMessage()
        ucUnifiedSend.Dock = DockStyle.Fill
        ucUnifiedSend.BackColor = Color.White
        ucUnifiedSend.RightToLeft = RightToLeft.Yes
        ' When the user control raises its own back request, the handler goes straight to the
        ' dashboard.
        AddHandler ucUnifiedSend.BackRequested, AddressOf btnBackToDashboard_Click
        pnlHost.Controls.Add(ucUnifiedSend)
        pnlContainer.Controls.Add(pnlHost)

        Dim btnBack As Button = CreateStandardScreenBackButton("btnBackUnifiedSend")
        btnBack.Left = 35
        ' This uses Height rather than ClientSize, so the offset includes any border of the
        ' container.
        btnBack.Top = pnlContainer.Height - 60
        btnBack.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left

        ' The control's timers are stopped before leaving, so they do not keep firing for a page
        ' that is no longer shown.
        AddHandler btnBack.Click,
            Sub()
                ucUnifiedSend.StopAllTimers()
                btnBackToDashboard_Click()
            End Sub

        pnlContainer.Controls.Add(btnBack)
        btnBack.BringToFront()

        pnlContainer.ResumeLayout()
    End Sub

    ''' <summary>
    ''' historyHost is a local that the export lambdas capture. They cast it to FrmMessageLogs only
    ''' when clicked, and a failed export is reported instead of thrown. The host panel leaves a 50
    ''' px strip at the bottom for the row of buttons and the hint.
    ''' </summary>
    Private Sub ShowMessageLogsPage()
        Dim historyHost As Form = Nothing
        Dim pnlContainer As Panel = CreatePageContainer("سجل الإرسال", "متابعة رسائل واتساب المرسلة وحالة القبول أو الفشل")
        pnlContainer.SuspendLayout()

        Dim pnlHistoryHost As New Panel()
        pnlHistoryHost.Name = "pnlMessageLogsHost"
        pnlHistoryHost.Left = 35
        pnlHistoryHost.Top = 145
        pnlHistoryHost.Width = pnlContainer.ClientSize.Width - 70
        pnlHistoryHost.Height = pnlContainer.ClientSize.Height - 195
        pnlHistoryHost.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pnlHistoryHost.BackColor = Color.White
        pnlContainer.Controls.Add(pnlHistoryHost)

        historyHost = New FrmMessageLogs()
        historyHost.TopLevel = False
        historyHost.FormBorderStyle = FormBorderStyle.None
        historyHost.Dock = DockStyle.Fill
        historyHost.BackColor = Color.White

        pnlHistoryHost.Controls.Add(historyHost)
        historyHost.Show()
        historyHost.BringToFront()

        Dim btnExportExcel As New Button()
        btnExportExcel.Name = "btnExportExcel"
        btnExportExcel.Text = "تصدير Excel"
        btnExportExcel.Width = 145
        btnExportExcel.Height = 38
        ' The button row is laid out from the right: Excel sits 35 px in from the right edge and 8
        ' px above the bottom. PDF sits 14 px to its left, and the hint another 14 px further
        ' left. The anchors keep the row on the bottom-right corner.
        btnExportExcel.Left = pnlContainer.ClientSize.Width - 35 - btnExportExcel.Width
        btnExportExcel.Top = pnlContainer.ClientSize.Height - btnExportExcel.Height - 8
        btnExportExcel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnExportExcel.FlatStyle = FlatStyle.Flat
        btnExportExcel.FlatAppearance.BorderSize = 0
        btnExportExcel.BackColor = Color.FromArgb(0, 150, 90)
        btnExportExcel.ForeColor = Color.White
        btnExportExcel.Font = New Font("Cairo", 9, FontStyle.Bold)
        btnExportExcel.Cursor = Cursors.Hand
        AddHandler btnExportExcel.Click,
        Sub(sender As Object, e As EventArgs)
            Try
                Dim histForm As FrmMessageLogs = DirectCast(historyHost, FrmMessageLogs)

                histForm.ExportLogsToExcel()

            Catch ex As Exception
                AppMsg.[Error]("حدث خطأ أثناء تصدير Excel:" & vbCrLf & ex.Message)
            End Try
        End Sub
        pnlContainer.Controls.Add(btnExportExcel)

        Dim btnExportPdf As New Button()
        btnExportPdf.Name = "btnExportPdf"
        btnExportPdf.Text = "تصدير PDF"
        btnExportPdf.Width = 145
        btnExportPdf.Height = 38
        btnExportPdf.Left = btnExportExcel.Left - btnExportPdf.Width - 14
        btnExportPdf.Top = btnExportExcel.Top
        btnExportPdf.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnExportPdf.FlatStyle = FlatStyle.Flat
        btnExportPdf.FlatAppearance.BorderSize = 0
        btnExportPdf.BackColor = Color.FromArgb(180, 50, 50)
        btnExportPdf.ForeColor = Color.White
        btnExportPdf.Font = New Font("Cairo", 9, FontStyle.Bold)
        btnExportPdf.Cursor = Cursors.Hand
        AddHandler btnExportPdf.Click,
           Sub(sender As Object, e As EventArgs)
               Try
                   Dim histForm As FrmMessageLogs = DirectCast(historyHost, FrmMessageLogs)

                   histForm.ExportLogsToPdf()

               Catch ex As Exception
                   AppMsg.[Error]("حدث خطأ أثناء تصدير PDF:" & vbCrLf & ex.Message)
               End Try
           End Sub

        pnlContainer.Controls.Add(btnExportPdf)

        Dim lblHint As New Label()
        lblHint.Name = "lblMessageDetailsHint"
        lblHint.Text = "لعرض تفاصيل الإرسال اضغط مرتين على الصف"
        lblHint.AutoSize = False
        lblHint.Width = 320
        lblHint.Height = 24
        lblHint.Left = btnExportPdf.Left - lblHint.Width - 14
        ' The hint is centred vertically on the buttons: (38 − 24) / 2 = 7, so its top is 7 px
        ' below the buttons' top.
        lblHint.Top = btnExportPdf.Top + CInt((btnExportPdf.Height - lblHint.Height) / 2)
        lblHint.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        lblHint.Font = New Font("Cairo", 8, FontStyle.Regular)
        lblHint.ForeColor = Color.FromArgb(105, 115, 130)
        lblHint.BackColor = Color.Transparent
        lblHint.TextAlign = ContentAlignment.MiddleRight
        lblHint.RightToLeft = RightToLeft.Yes
        pnlContainer.Controls.Add(lblHint)

        Dim btnBack As Button = CreateStandardScreenBackButton("btnBackMessageLogs")

        btnBack.Left = 35
        btnBack.Top = pnlContainer.ClientSize.Height - btnBack.Height - 7
        btnBack.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left

        AddHandler btnBack.Click,
            Sub()
                btnBackToDashboard_Click()
            End Sub

        pnlContainer.Controls.Add(btnBack)

        ' These are raised in the z-order so the bottom controls draw above anything else in the
        ' container.
        btnExportExcel.BringToFront()
        btnExportPdf.BringToFront()
        lblHint.BringToFront()
        btnBack.BringToFront()

        ' Passing True applies pending layout on resume; the explicit PerformLayout then settles
        ' the anchored positions once every control is in place.
        pnlContainer.ResumeLayout(True)
        pnlContainer.PerformLayout()

    End Sub

    ''' <summary>
    ''' Removes every label whose trimmed text equals the given caption, anywhere in the form's
    ''' control tree.
    ''' </summary>
    Private Sub RemoveProgramHeaderCaption()
        RemoveLabelByTextRecursive(Me, "برنامج إرسال رسائل واتساب")
    End Sub

    Private Sub RemoveLabelByTextRecursive(parentCtrl As Control, searchText As String)
        ' The loop runs backwards because removing a child shifts the indexes of the ones after
        ' it. A label that matches is removed and disposed but not searched further; any other
        ' container is searched recursively.
        For i As Integer = parentCtrl.Controls.Count - 1 To 0 Step -1
            Dim child As Control = parentCtrl.Controls(i)

            If TypeOf child Is Label AndAlso child.Text.Trim() = searchText.Trim() Then
                parentCtrl.Controls.Remove(child)
                child.Dispose()
            ElseIf child.HasChildren Then
                RemoveLabelByTextRecursive(child, searchText)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The End statement ends the process at once, without raising the form's closing events.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles btnCloseApp.Click
        End
    End Sub

    Private Sub btnMessageLogs_Click(sender As Object, e As EventArgs) Handles btnMessageLogs.Click
        ShowMessageLogsPage()
    End Sub

    ''' <summary>
    ''' The accordion is rebuilt when it was never made, has been disposed or has a different
    ''' parent. When it is still attached to the sidebar, it is only resized. The subscription card,
    ''' school switch and close button are placed after it, and the subscription area is arranged
    ''' last.
    ''' </summary>
    Private Sub FormatSidebarButtons()
        If pnlSidebar Is Nothing Then Exit Sub

        pnlSidebar.SuspendLayout()

        ' Message logs stays reachable through btnMessageLogs_Click but is not shown as a sidebar
        ' button.
        btnMessageLogs.Visible = False

        If sidebarAccordionHost Is Nothing OrElse sidebarAccordionHost.IsDisposed OrElse sidebarAccordionHost.Parent IsNot pnlSidebar Then
            BuildSidebarAccordion()
        Else
            ResizeSidebarAccordion()
        End If

        EnsureSidebarSubscriptionCard()
        EnsureSidebarSchoolSwitchButton()
        StyleSidebarCloseButton()
        ArrangeSidebarSubscriptionArea()

        pnlSidebar.ResumeLayout(True)
        pnlSidebar.PerformLayout()
    End Sub

    ''' <summary>
    ''' Any previous accordion is removed first, so calling this twice does not stack two hosts.
    ''' </summary>
    Private Sub BuildSidebarAccordion()
        RemoveSidebarAccordion()

        sidebarAccordionHost = New Windows.Forms.FlowLayoutPanel()
        sidebarAccordionHost.Name = "flpSidebarAccordion"
        sidebarAccordionHost.Left = 0
        sidebarAccordionHost.Top = 105
        sidebarAccordionHost.Width = pnlSidebar.ClientSize.Width
        ' The host starts 105 px down and leaves 60 px below it, never shrinking under 100 px; for
        ' example, a 600 px sidebar gives 600 − 165 = 435 px.
        sidebarAccordionHost.Height = Math.Max(100, pnlSidebar.ClientSize.Height - 165)
        sidebarAccordionHost.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        sidebarAccordionHost.FlowDirection = FlowDirection.TopDown
        sidebarAccordionHost.WrapContents = False
        sidebarAccordionHost.AutoScroll = False
        sidebarAccordionHost.Padding = New Padding(5, 3, 5, 3)
        sidebarAccordionHost.Margin = New Padding(0)
        sidebarAccordionHost.BackColor = Color.FromArgb(20, 31, 56) ' 1. لون خلفية الشريط (داكن جداً)
        ' Even though the app is Arabic, the accordion lays out left-to-right.
        sidebarAccordionHost.RightToLeft = RightToLeft.No
        pnlSidebar.Controls.Add(sidebarAccordionHost)
        sidebarAccordionHost.BringToFront()

        ' تأكد أن أزرار المنصة موجودة على الشريط قبل إنشاء الأقسام.
        EnsureSidebarPlatformSettingsButton()
        ' The sections below take these button fields directly, so each one must already exist.
        EnsureSidebarSecondaryDevicesButton()
        EnsureSidebarFingerprintSettingsButton()
        EnsureSidebarDisplayDashboardButton()
        EnsureSidebarSubscriptionsButton()
        EnsureSidebarStudentActionsButton()
        EnsureSidebarAnnouncementsButton()
        EnsureZenletra7TechnicalSupportButton()

        ' Removing the handler before adding it keeps exactly one subscription when the accordion
        ' is rebuilt. RemoveHandler does nothing if the handler was not attached.
        RemoveHandler Button2.Click, AddressOf btnNoorUploadDashboard_Click
        AddHandler Button2.Click, AddressOf btnNoorUploadDashboard_Click

        ' تحديد ترتيب العناصر وتوزيعها داخل الأقسام
        CreateSidebarAccordionSection("الرئيسية", New Button() {btnSettings, btnSidebarPlatformSettings, btnDashboard})
        CreateSidebarAccordionSection("إدارة البيانات", New Button() {btnStudents, btnTeachers, btnSchoolInfo, btnImport})
        CreateSidebarAccordionSection("التواصل والمتابعة", New Button() {btnMessages, btnAttendance, Button2, btnSidebarFingerprintSettings})
        CreateSidebarAccordionSection("التقارير والخدمات", New Button() {btnReports, btnSidebarStudentActions, btnSidebarTechnicalSupport})
        CreateSidebarAccordionSection("الأخبار والإعلانات", New Button() {btnSidebarAnnouncements})
        CreateSidebarAccordionSection("Dashboard | شاشة المتابعة", New Button() {btnSidebarDisplayDashboard})
        CreateSidebarAccordionSection("إدارة الأجهزة الفرعية", New Button() {btnSidebarSecondaryDevices})
        CreateSidebarAccordionSection("الاشتراكات", New Button() {btnSidebarSubscriptions})

        ResizeSidebarAccordion()
    End Sub

    ''' <summary>
    ''' The button is created only when missing or disposed, and its Click handler is attached only
    ''' then, so repeated calls never add duplicate handlers. The other Ensure… methods follow the
    ''' same pattern.
    ''' </summary>
    Private Sub EnsureSidebarDisplayDashboardButton()
        If btnSidebarDisplayDashboard Is Nothing OrElse btnSidebarDisplayDashboard.IsDisposed Then
            btnSidebarDisplayDashboard = New Button()
            btnSidebarDisplayDashboard.Name = "btnSidebarDisplayDashboard"
            btnSidebarDisplayDashboard.Text = "Dashboard - شاشة المتابعة"
            AddHandler btnSidebarDisplayDashboard.Click, AddressOf btnSidebarDisplayDashboard_Click
        End If
    End Sub


    ''' <summary>
    ''' Opens the local dashboard in the default browser. Only the port is taken from the
    ''' dashboard's appsettings.json, while the host and the http scheme stay fixed.
    ''' </summary>
    Private Sub btnSidebarDisplayDashboard_Click(sender As Object, e As EventArgs)
        Try
            Dim psi As New ProcessStartInfo()

            Dim dashboardUrl As String = "http://localhost:7070"

            Dim dashboardSettingsPath As String = IO.Path.Combine(Application.StartupPath, "Dashboard", "appsettings.json")

            If IO.File.Exists(dashboardSettingsPath) Then
                Try
                    Dim dashboardSettingsText As String = IO.File.ReadAllText(dashboardSettingsPath, System.Text.Encoding.UTF8)

                    ' The pattern captures the first "Url" value starting with http or https,
                    ' ignoring case.
                    Dim urlPattern As String = """Url""\s*:\s*""(?<url>https?://[^""]+)"""
                    Dim match As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(
                        dashboardSettingsText,
                        urlPattern,
                        System.Text.RegularExpressions.RegexOptions.IgnoreCase
                    )

                    If match.Success Then
                        Dim configuredUri As Uri = Nothing

                        If Uri.TryCreate(match.Groups("url").Value, UriKind.Absolute, configuredUri) Then
                            ' Only the port is kept. For example, a configured https URL on port
                            ' 8080 opens the local http address on port 8080. A URL with no
                            ' explicit port yields the scheme default, 80 or 443.
                            If configuredUri.Port > 0 Then
                                dashboardUrl = "http://localhost:" & configuredUri.Port.ToString()
                            End If
                        End If
                    End If

                Catch
                End Try
            End If

            psi.FileName = dashboardUrl
            ' With shell execute on, the URL is opened by the system's default handler, usually
            ' the browser.
            psi.UseShellExecute = True

            Process.Start(psi)

        Catch ex As Exception
            AppMsg.[Error]("تعذر فتح لوحة العرض." & vbCrLf &
            "تأكد من تشغيل خدمة لوحة العرض على هذا الجهاز." & vbCrLf & vbCrLf &
            ex.Message)
        End Try
    End Sub

    Private Sub EnsureSidebarSecondaryDevicesButton()
        If btnSidebarSecondaryDevices Is Nothing OrElse btnSidebarSecondaryDevices.IsDisposed Then
            btnSidebarSecondaryDevices = New Button()
            btnSidebarSecondaryDevices.Name = "btnSidebarSecondaryDevices"
            btnSidebarSecondaryDevices.Text = "إدارة الأجهزة الفرعية"
            AddHandler btnSidebarSecondaryDevices.Click, AddressOf OpenSecondaryDevicesPreview
        End If
    End Sub

    ''' <summary>
    ''' Blocked on secondary devices and for users without the USERS_MANAGE permission. Otherwise it
    ''' replaces the content with the embedded preview form, which returns to the dashboard when
    ''' closed.
    ''' </summary>
    Private Sub OpenSecondaryDevicesPreview(sender As Object, e As EventArgs)
        If ModuleConnection.IsSecondaryDevice OrElse Not SecurityManager.HasPermission("USERS_MANAGE") Then
            AppMsg.Warning("هذه الشاشة مخصصة لمدير المدرسة على الجهاز الرئيسي فقط.")
            Exit Sub
        End If

        If pnlMainContent Is Nothing Then Exit Sub

        pnlMainContent.SuspendLayout()
        Try
            ClearMainContent()

            Dim frm As New FrmSecondaryDevicesPreview()
            frm.TopLevel = False
            frm.FormBorderStyle = FormBorderStyle.None
            frm.Dock = DockStyle.Fill
            AddHandler frm.FormClosed, AddressOf btnBackToDashboard_Click
            pnlMainContent.Controls.Add(frm)
            frm.Show()
            frm.BringToFront()
        Finally
            ' Layout is resumed in Finally, so the content panel recovers even if building the
            ' form throws.
            pnlMainContent.ResumeLayout()
        End Try
    End Sub

    Private Sub EnsureSidebarPlatformSettingsButton()
        If btnSidebarPlatformSettings Is Nothing OrElse btnSidebarPlatformSettings.IsDisposed Then
            btnSidebarPlatformSettings = New Button()
            btnSidebarPlatformSettings.Name = "btnSidebarPlatformSettings"
            btnSidebarPlatformSettings.Text = "إعداد المنصة"
            AddHandler btnSidebarPlatformSettings.Click, AddressOf btnSidebarPlatformSettings_Click
        End If
    End Sub

    ''' <summary>
    ''' Sidebar click handlers such as this one just delegate to the page-building method.
    ''' </summary>
    Private Sub btnSidebarPlatformSettings_Click(sender As Object, e As EventArgs)
        ShowSettingsTiles()
    End Sub

    Private Sub EnsureSidebarFingerprintSettingsButton()
        If btnSidebarFingerprintSettings Is Nothing OrElse btnSidebarFingerprintSettings.IsDisposed Then
            btnSidebarFingerprintSettings = New Button()
            btnSidebarFingerprintSettings.Name = "btnSidebarFingerprintSettings"
            btnSidebarFingerprintSettings.Text = "إعداد البصمة"
            AddHandler btnSidebarFingerprintSettings.Click, AddressOf btnSidebarFingerprintSettings_Click
        End If
    End Sub

    Private Sub btnSidebarFingerprintSettings_Click(sender As Object, e As EventArgs)
        ShowFingerprintTiles()
    End Sub

    Private Sub EnsureSidebarAnnouncementsButton()
        If btnSidebarAnnouncements Is Nothing OrElse btnSidebarAnnouncements.IsDisposed Then
            btnSidebarAnnouncements = New Button()
            btnSidebarAnnouncements.Name = "btnSidebarAnnouncements"
            btnSidebarAnnouncements.Text = "إضافة خبر / إعلان"
            AddHandler btnSidebarAnnouncements.Click, AddressOf btnSidebarAnnouncements_Click
        End If
    End Sub

    Private Sub btnSidebarAnnouncements_Click(sender As Object, e As EventArgs)
        ShowAnnouncementsPage()
    End Sub

    Private Sub EnsureSidebarSubscriptionsButton()
        If btnSidebarSubscriptions Is Nothing OrElse btnSidebarSubscriptions.IsDisposed Then
            btnSidebarSubscriptions = New Button()
            btnSidebarSubscriptions.Name = "btnSidebarSubscriptions"
            btnSidebarSubscriptions.Text = "الاشتراكات"
            AddHandler btnSidebarSubscriptions.Click, AddressOf btnSidebarSubscriptions_Click
        End If
    End Sub

    Private Sub btnSidebarSubscriptions_Click(sender As Object, e As EventArgs)
        ShowSubscriptionsPage()
    End Sub

End Class
