' Builds and wires the fingerprint attendance "pull logs" screen: a header, a wizard steps bar, a
' device selection grid, and a pull area with status, progress and counters.
' ShowAttendancePullLogs first checks that fingerprinting is enabled, then makes sure the tables
' exist. It resets the shared pull state (pending logs, successful device ids, busy flag) and
' disconnects devices before it creates any control. The labels, buttons, grid and stages it
' creates are stored in form fields, so members outside this method can update them after it
' returns. ConfigureAttendancePullDeviceGrid defines the grid columns, and the selection handler
' here matches them by name. Once layout is done, the grid is loaded and the wizard opens at stage
' 1, with the start button hidden until devices are connected.
Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Rebuilds the whole page on every call: it creates new controls, new field references and new
    ''' handlers each time. The order is guard, then table and state setup, then control
    ''' construction, then wiring, then layout, and finally grid loading.
    ''' </summary>
    Private Sub ShowAttendancePullLogs()
        ' When fingerprinting is off, the method only shows a message and returns. No table is
        ' touched, no state is cleared, and no page is built.
        If Not IsFingerprintEnabled() Then
            ShowFingerprintDisabledMessage()
            Return
        End If

        ' Both tables are ensured here, well before LoadAttendancePullDevicesGrid runs at the end
        ' of the method.
        EnsureFingerprintDevicesTable()
        EnsureManualAttendanceTable()
        BeginAttendanceDailyWizard()
        ' Any earlier device connections are dropped first. The pending logs and successful device
        ' ids from an earlier visit are then cleared, so a new pull never reuses a previous run's
        ' results. The busy flag is reset so the screen starts out idle.
        DisconnectAttendancePullDevices()
        attendancePullPendingLogs.Clear()
        attendancePullSuccessfulDeviceIds.Clear()
        attendancePullScreenBusy = False

        ' The header is found through child names (pnlPageHeader, lblPageTitle, lblPageSubTitle,
        ' pnlHeaderAccent). Any child that is missing is simply skipped. If the header itself is
        ' missing, row 0 of the root table stays empty.
        Dim page As Panel = CreatePageContainer("سحب تسجيلات البصمة", "اختيار الأجهزة والاتصال بها ثم سحب السجلات وحفظها في السيرفر")
        page.SuspendLayout()
        page.BackColor = Color.FromArgb(247, 249, 252)
        page.AutoScroll = False
        Dim pageHeader As Control = page.Controls("pnlPageHeader")
        If pageHeader IsNot Nothing Then
            ' The header is taken out of the page's own docking and moved into the 74-pixel first
            ' row of the root table, where Dock Fill makes it fill that row.
            page.Controls.Remove(pageHeader)
            pageHeader.Dock = DockStyle.Fill
            pageHeader.Margin = New Padding(0)
            pageHeader.Padding = New Padding(30, 14, 30, 5)
            Dim headerTitle As Label = TryCast(pageHeader.Controls("lblPageTitle"), Label)
            Dim headerSub As Label = TryCast(pageHeader.Controls("lblPageSubTitle"), Label)
            Dim headerAccent As Panel = TryCast(pageHeader.Controls("pnlHeaderAccent"), Panel)
            If headerTitle IsNot Nothing Then
                headerTitle.Height = 35
                headerTitle.Font = New Font("Cairo", 12.5F, FontStyle.Bold)
            End If
            If headerSub IsNot Nothing Then
                headerSub.Height = 25
                headerSub.Font = New Font("Cairo", 8.5F, FontStyle.Regular)
            End If
            If headerAccent IsNot Nothing Then
                ' Pins the 5×57 accent bar 50 pixels in from the header's right edge. For example,
                ' a width of 900 puts it at x=850, and a width below 50 clamps it to 0. The Resize
                ' handler repeats the same formula because the Fill-docked header changes width
                ' with the window.
                headerAccent.SetBounds(Math.Max(0, pageHeader.ClientSize.Width - 50), 15, 5, 57)
                AddHandler pageHeader.Resize, Sub()
                                                  headerAccent.SetBounds(Math.Max(0, pageHeader.ClientSize.Width - 50), 15, 5, 57)
                                              End Sub
            End If
        End If

        ' Root layout with three rows: the header (74 px), the steps bar (54 px), and the framed
        ' content, which takes all remaining height.
        Dim pageLayout As New TableLayoutPanel()
        pageLayout.Name = "tblAttendancePullRoot"
        pageLayout.Dock = DockStyle.Fill
        pageLayout.Margin = New Padding(0)
        pageLayout.Padding = New Padding(0)
        pageLayout.BackColor = Color.FromArgb(247, 249, 252)
        pageLayout.RightToLeft = RightToLeft.No
        pageLayout.ColumnCount = 1
        pageLayout.RowCount = 3
        pageLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        pageLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 74))
        pageLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 54))
        pageLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        If pageHeader IsNot Nothing Then
            pageLayout.Controls.Add(pageHeader, 0, 0)
        End If
        ' The steps bar is built with the argument 1 and placed in the 54-pixel second row.
        pageLayout.Controls.Add(CreateAttendanceWizardStepsBar(1), 0, 1)

        ' غلاف خارجي عام للشاشة: هذا هو الإطار الذي يجعل الصفحة "على تصميم واحد"
        ' بدل وجود فراغ داخلي خارج الإطار العام.
        Dim outerFrame As New Panel()
        outerFrame.Dock = DockStyle.Fill
        outerFrame.Margin = New Padding(0)
        outerFrame.Padding = New Padding(14, 8, 14, 8)
        outerFrame.BackColor = Color.FromArgb(247, 249, 252)
        outerFrame.RightToLeft = RightToLeft.No

        ' A rounded surface with a thin border and a 14-pixel radius. Its 8-pixel padding keeps
        ' the inner content off the drawn border.
        Dim pullFrame As New AttendanceSurfacePanel()
        pullFrame.Name = "pnlAttendancePullOuterFrame"
        pullFrame.Dock = DockStyle.Fill
        pullFrame.Margin = New Padding(0)
        pullFrame.Padding = New Padding(8)
        pullFrame.BackColor = Color.White
        pullFrame.BorderColor = Color.FromArgb(8, 31, 78)
        pullFrame.BorderWidth = 0.5!
        pullFrame.CornerRadius = 14

        Dim pullContentFrame As New Panel()
        pullContentFrame.Name = "pnlAttendancePullInnerFrame"
        pullContentFrame.Dock = DockStyle.Fill
        pullContentFrame.Margin = New Padding(0)
        pullContentFrame.Padding = New Padding(0)
        pullContentFrame.BackColor = Color.White
        pullContentFrame.RightToLeft = RightToLeft.No

        ' Content rows are: section title 28, device stage (fills), an empty 4-pixel spacer, work
        ' stage 74, and bottom bar 46. Only the device stage grows with the window. This layout is
        ' kept in attendancePullMainLayout below.
        Dim contentLayout As New TableLayoutPanel()
        contentLayout.Dock = DockStyle.Fill
        contentLayout.Margin = New Padding(0)
        contentLayout.Padding = New Padding(0)
        contentLayout.BackColor = Color.White
        contentLayout.RightToLeft = RightToLeft.No
        contentLayout.ColumnCount = 1
        contentLayout.RowCount = 5
        contentLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        contentLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        contentLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        contentLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 4))
        contentLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 74))
        contentLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))

        Dim loadingHeader As New Panel()
        loadingHeader.Dock = DockStyle.Fill
        loadingHeader.Margin = New Padding(0)
        loadingHeader.BackColor = Color.White
        loadingHeader.RightToLeft = RightToLeft.No

        Dim loadingTitle As New Label()
        loadingTitle.Dock = DockStyle.Right
        loadingTitle.Width = 390
        loadingTitle.Text = "الأجهزة وسجلات الحضور والانصراف"
        loadingTitle.Font = New Font("Cairo", 10.5F, FontStyle.Bold)
        loadingTitle.ForeColor = Color.FromArgb(8, 31, 78)
        loadingTitle.TextAlign = ContentAlignment.MiddleRight
        loadingTitle.Padding = New Padding(0, 0, 4, 0)

        Dim loadingNote As New Label()
        loadingNote.Dock = DockStyle.Fill
        loadingNote.Text = "لا يتم اعتماد الغياب إلا بعد نجاح السحب من جميع الأجهزة المفعلة"
        loadingNote.Font = New Font("Cairo", 7.7F, FontStyle.Regular)
        loadingNote.ForeColor = Color.FromArgb(115, 125, 140)
        loadingNote.TextAlign = ContentAlignment.MiddleLeft
        loadingNote.Padding = New Padding(4, 0, 0, 0)
        ' Adds the Fill-docked note before the Right-docked title, so the title is docked first
        ' and claims its 390 pixels while the note takes what is left. Adding them in the other
        ' order would let the note spread under the title.
        loadingHeader.Controls.Add(loadingNote)
        loadingHeader.Controls.Add(loadingTitle)
        contentLayout.Controls.Add(loadingHeader, 0, 0)

        Dim devicesStage As New AttendanceSurfacePanel()
        devicesStage.Dock = DockStyle.Fill
        devicesStage.Margin = New Padding(0)
        devicesStage.Padding = New Padding(8, 2, 8, 2)
        devicesStage.BackColor = Color.White
        devicesStage.BorderColor = Color.FromArgb(8, 31, 78)
        devicesStage.BorderWidth = 0.5!
        devicesStage.CornerRadius = 14

        Dim devicesLayout As New TableLayoutPanel()
        devicesLayout.Dock = DockStyle.Fill
        devicesLayout.Margin = New Padding(0)
        devicesLayout.Padding = New Padding(0)
        devicesLayout.BackColor = Color.White
        devicesLayout.RightToLeft = RightToLeft.No
        devicesLayout.ColumnCount = 1
        devicesLayout.RowCount = 3
        devicesLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        devicesLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        devicesLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        devicesLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim devicesHeader As New Panel()
        devicesHeader.Dock = DockStyle.Fill
        devicesHeader.Margin = New Padding(0)
        devicesHeader.BackColor = Color.FromArgb(249, 251, 254)
        devicesHeader.RightToLeft = RightToLeft.No

        Dim devicesTitle As New Label()
        devicesTitle.Dock = DockStyle.Right
        devicesTitle.Width = 230
        devicesTitle.Text = "1. اختيار الأجهزة"
        devicesTitle.Font = New Font("Cairo", 9.0F, FontStyle.Bold)
        devicesTitle.ForeColor = Color.FromArgb(35, 45, 65)
        devicesTitle.TextAlign = ContentAlignment.MiddleRight
        devicesTitle.Padding = New Padding(0, 0, 12, 0)

        ' The summary label is stored in a field and starts at zero counts.
        ' UpdateAttendancePullDeviceSummary refreshes it whenever a selection checkbox changes.
        lblAttendancePullDeviceSummary = New Label()
        lblAttendancePullDeviceSummary.Dock = DockStyle.Fill
        lblAttendancePullDeviceSummary.Text = "الأجهزة: 0   |   المتصل: 0"
        lblAttendancePullDeviceSummary.Font = New Font("Cairo", 7.7F, FontStyle.Regular)
        lblAttendancePullDeviceSummary.ForeColor = Color.FromArgb(100, 110, 125)
        lblAttendancePullDeviceSummary.TextAlign = ContentAlignment.MiddleLeft
        lblAttendancePullDeviceSummary.Padding = New Padding(12, 0, 0, 0)
        ' Same docking order as the section header: Fill first, then the Right-docked title, so
        ' the title keeps its 230 pixels.
        devicesHeader.Controls.Add(lblAttendancePullDeviceSummary)
        devicesHeader.Controls.Add(devicesTitle)

        Dim devicesToolsPanel As New Panel()
        devicesToolsPanel.Dock = DockStyle.Fill
        devicesToolsPanel.Margin = New Padding(0)
        devicesToolsPanel.Padding = New Padding(8, 4, 8, 4)
        devicesToolsPanel.BackColor = Color.White
        devicesToolsPanel.RightToLeft = RightToLeft.No

        ' A right-docked strip that sizes itself to its contents. With FlowDirection RightToLeft,
        ' the first control added sits at the far right, so the order on screen from right to left
        ' is connect, select all, clear selection, date picker, date label.
        Dim devicesActions As New FlowLayoutPanel()
        devicesActions.Dock = DockStyle.Right
        devicesActions.AutoSize = True
        devicesActions.AutoSizeMode = AutoSizeMode.GrowAndShrink
        devicesActions.FlowDirection = FlowDirection.RightToLeft
        devicesActions.WrapContents = False
        devicesActions.Margin = New Padding(0)
        devicesActions.Padding = New Padding(0)
        devicesActions.BackColor = Color.White
        devicesActions.RightToLeft = RightToLeft.No

        btnAttendancePullConnect = CreateManualAttendanceActionButton("اتصال بالأجهزة المحددة", Color.FromArgb(0, 150, 90), 176)
        ' Heights are forced to 34 on every action button so they line up in the 44-pixel tools
        ' row, whose 4-pixel top and bottom padding leave 36 pixels.
        btnAttendancePullConnect.Height = 34
        btnAttendancePullConnect.Margin = New Padding(5, 0, 0, 0)

        Dim btnSelectAllPullDevices As Button = CreateManualAttendanceActionButton("تحديد الكل", Color.FromArgb(230, 234, 241), 105)
        btnSelectAllPullDevices.Height = 34
        btnSelectAllPullDevices.ForeColor = Color.FromArgb(35, 45, 65)
        btnSelectAllPullDevices.Margin = New Padding(5, 0, 0, 0)

        Dim btnUnselectAllPullDevices As Button = CreateManualAttendanceActionButton("إلغاء التحديد", Color.FromArgb(245, 247, 250), 112)
        btnUnselectAllPullDevices.Height = 34
        btnUnselectAllPullDevices.ForeColor = Color.FromArgb(70, 80, 95)
        btnUnselectAllPullDevices.Margin = New Padding(5, 0, 0, 0)

        ' The picker starts at attendanceWizardDate, which is read only after
        ' BeginAttendanceDailyWizard has run above. The custom format and the disabled
        ' right-to-left settings keep the date digits in left-to-right order.
        dtpAttendancePullDate = New DateTimePicker()
        dtpAttendancePullDate.Format = DateTimePickerFormat.Custom
        dtpAttendancePullDate.CustomFormat = "yyyy/MM/dd"
        dtpAttendancePullDate.Font = New Font("Cairo", 8.5F, FontStyle.Regular)
        dtpAttendancePullDate.Width = 135
        dtpAttendancePullDate.Height = 34
        dtpAttendancePullDate.Value = attendanceWizardDate
        dtpAttendancePullDate.RightToLeft = RightToLeft.No
        dtpAttendancePullDate.RightToLeftLayout = False
        dtpAttendancePullDate.Margin = New Padding(5, 2, 0, 0)

        Dim lblPullDate As New Label()
        lblPullDate.Text = "تاريخ السجلات"
        lblPullDate.Width = 90
        lblPullDate.Height = 34
        lblPullDate.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        lblPullDate.ForeColor = Color.FromArgb(70, 80, 95)
        lblPullDate.TextAlign = ContentAlignment.MiddleRight
        lblPullDate.Margin = New Padding(5, 0, 0, 0)

        devicesActions.Controls.Add(btnAttendancePullConnect)
        devicesActions.Controls.Add(btnSelectAllPullDevices)
        devicesActions.Controls.Add(btnUnselectAllPullDevices)
        devicesActions.Controls.Add(dtpAttendancePullDate)
        devicesActions.Controls.Add(lblPullDate)
        devicesToolsPanel.Controls.Add(devicesActions)

        ' The grid goes into a field because the handlers wired below and the loader at the end of
        ' the method both reach it through that field.
        dgvAttendancePullDevices = New DataGridView()
        ConfigureAttendancePullDeviceGrid(dgvAttendancePullDevices)

        devicesLayout.Controls.Add(devicesHeader, 0, 0)
        devicesLayout.Controls.Add(devicesToolsPanel, 0, 1)
        devicesLayout.Controls.Add(dgvAttendancePullDevices, 0, 2)
        devicesStage.Controls.Add(devicesLayout)
        contentLayout.Controls.Add(devicesStage, 0, 1)

        Dim workStage As New AttendanceSurfacePanel()
        workStage.Dock = DockStyle.Fill
        workStage.Margin = New Padding(0)
        workStage.Padding = New Padding(8, 2, 8, 2)
        workStage.BackColor = Color.FromArgb(250, 252, 255)
        workStage.BorderColor = Color.FromArgb(8, 31, 78)
        workStage.BorderWidth = 0.5!
        workStage.CornerRadius = 14

        ' Work area with three columns of 33/34/33 percent. Rows are: title 34, status (fills),
        ' progress 30, counter and elapsed 42, start button 52. Cell (0,3) stays empty so the
        ' counter sits in the centre column and the elapsed time on the right.
        Dim workLayout As New TableLayoutPanel()
        workLayout.Dock = DockStyle.Fill
        workLayout.Margin = New Padding(0)
        workLayout.Padding = New Padding(0)
        workLayout.BackColor = Color.Transparent
        workLayout.RightToLeft = RightToLeft.No
        workLayout.ColumnCount = 3
        workLayout.RowCount = 5
        workLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33))
        workLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 34))
        workLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33))
        workLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        workLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        workLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        workLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        workLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))

        Dim workTitle As New Label()
        workTitle.Dock = DockStyle.Fill
        workTitle.Text = "2. سحب التسجيلات وحفظها"
        workTitle.Font = New Font("Cairo", 10.0F, FontStyle.Bold)
        workTitle.ForeColor = Color.FromArgb(8, 31, 78)
        workTitle.TextAlign = ContentAlignment.MiddleRight
        workTitle.Padding = New Padding(0, 0, 8, 0)
        workLayout.Controls.Add(workTitle, 0, 0)
        workLayout.SetColumnSpan(workTitle, 3)

        ' A 0–100 scale, indented 42 pixels on each side. It spans all three columns of the
        ' 30-pixel row.
        prgAttendancePull = New ProgressBar()
        prgAttendancePull.Dock = DockStyle.Fill
        prgAttendancePull.Margin = New Padding(42, 4, 42, 4)
        prgAttendancePull.Style = ProgressBarStyle.Continuous
        prgAttendancePull.Minimum = 0
        prgAttendancePull.Maximum = 100
        prgAttendancePull.Value = 0
        workLayout.Controls.Add(prgAttendancePull, 0, 2)
        workLayout.SetColumnSpan(prgAttendancePull, 3)

        lblAttendancePullCounter = New Label()
        lblAttendancePullCounter.Dock = DockStyle.Fill
        lblAttendancePullCounter.Text = "0 سجل"
        lblAttendancePullCounter.Font = New Font("Cairo", 10.2F, FontStyle.Bold)
        lblAttendancePullCounter.ForeColor = Color.FromArgb(24, 119, 242)
        lblAttendancePullCounter.TextAlign = ContentAlignment.MiddleCenter
        workLayout.Controls.Add(lblAttendancePullCounter, 1, 3)

        lblAttendancePullElapsed = New Label()
        lblAttendancePullElapsed.Dock = DockStyle.Fill
        lblAttendancePullElapsed.Text = "الوقت المنصرم  00:00:00"
        lblAttendancePullElapsed.Font = New Font("Cairo", 9.4F, FontStyle.Bold)
        lblAttendancePullElapsed.ForeColor = Color.FromArgb(8, 31, 78)
        lblAttendancePullElapsed.TextAlign = ContentAlignment.MiddleCenter
        workLayout.Controls.Add(lblAttendancePullElapsed, 2, 3)

        lblAttendancePullStatus = New Label()
        lblAttendancePullStatus.Dock = DockStyle.Fill
        lblAttendancePullStatus.Text = "اختر الأجهزة ثم اتصل بها، وبعد ظهور حالة متصل يمكنك بدء السحب."
        lblAttendancePullStatus.Font = New Font("Cairo", 9.0F, FontStyle.Regular)
        lblAttendancePullStatus.ForeColor = Color.FromArgb(95, 105, 120)
        lblAttendancePullStatus.TextAlign = ContentAlignment.MiddleCenter
        lblAttendancePullStatus.Padding = New Padding(22, 8, 22, 8)
        workLayout.Controls.Add(lblAttendancePullStatus, 0, 1)
        workLayout.SetColumnSpan(lblAttendancePullStatus, 3)

        Dim attendancePullStartDock As New Panel()
        attendancePullStartDock.Dock = DockStyle.Fill
        attendancePullStartDock.Margin = New Padding(0)
        attendancePullStartDock.BackColor = Color.Transparent

        ' Starts hidden and disabled, matching the status text that asks for devices to be
        ' connected first. The selection handler below puts it back into this state whenever a
        ' selection changes.
        btnAttendancePullStart = CreateManualAttendanceActionButton("سحب التسجيلات", Color.FromArgb(24, 119, 242), 180)
        btnAttendancePullStart.Height = 34
        btnAttendancePullStart.Enabled = False
        btnAttendancePullStart.Visible = False
        btnAttendancePullStart.Top = 0
        btnAttendancePullStart.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        attendancePullStartDock.Controls.Add(btnAttendancePullStart)
        ' Right-aligns the button by hand. For example, a dock 300 pixels wide with a 180-pixel
        ' button gives Left=120, and a dock narrower than the button clamps Left to 0. The line
        ' after the handler applies the formula once before the dock is laid out, and later
        ' resizes correct it.
        AddHandler attendancePullStartDock.Resize, Sub()
                                                       btnAttendancePullStart.Left = Math.Max(0, attendancePullStartDock.ClientSize.Width - btnAttendancePullStart.Width)
                                                   End Sub
        btnAttendancePullStart.Left = Math.Max(0, attendancePullStartDock.ClientSize.Width - btnAttendancePullStart.Width)
        workLayout.Controls.Add(attendancePullStartDock, 2, 4)

        workStage.Controls.Add(workLayout)
        contentLayout.Controls.Add(workStage, 0, 3)

        ' These references are kept after the method returns, so other members can reach the
        ' content layout and the two stages without searching the control tree.
        attendancePullMainLayout = contentLayout

        attendancePullDevicesStage = devicesStage
        attendancePullWorkStage = workStage

        Dim bottomBar As New Panel()
        bottomBar.Dock = DockStyle.Fill
        bottomBar.Margin = New Padding(0)
        bottomBar.BackColor = Color.White
        bottomBar.RightToLeft = RightToLeft.No

        ' The back button is anchored rather than docked, at the top-left of the bar. BringToFront
        ' below keeps it drawn above the note label that fills the whole bar.
        Dim backButton As Button = CreateStandardScreenBackButton("btnBackAttendancePull")
        backButton.Left = 0
        backButton.Top = 6
        backButton.Anchor = AnchorStyles.Top Or AnchorStyles.Left

        Dim bottomNote As New Label()
        bottomNote.Dock = DockStyle.Fill
        bottomNote.Text = "بعد الحفظ تتم معالجة السجلات تلقائيًا ثم تفتح شاشة التحضير لعرض الغائبين والمتأخرين."
        bottomNote.Font = New Font("Cairo", 7.8F, FontStyle.Regular)
        bottomNote.ForeColor = Color.FromArgb(105, 115, 130)
        bottomNote.TextAlign = ContentAlignment.MiddleRight
        bottomNote.Padding = New Padding(0, 0, 8, 0)
        bottomBar.Controls.Add(bottomNote)
        bottomBar.Controls.Add(backButton)
        backButton.BringToFront()
        contentLayout.Controls.Add(bottomBar, 0, 4)

        pullContentFrame.Controls.Add(contentLayout)
        pullFrame.Controls.Add(pullContentFrame)
        outerFrame.Controls.Add(pullFrame)
        pageLayout.Controls.Add(outerFrame, 0, 2)

        ' BringToFront puts the root table at the front of the z-order, so it docks last and fills
        ' the space left by any other docked children of the page.
        page.Controls.Add(pageLayout)
        pageLayout.BringToFront()

        AddHandler btnSelectAllPullDevices.Click, AddressOf btnPullAttendanceSelectAll_Click
        AddHandler btnUnselectAllPullDevices.Click, AddressOf btnPullAttendanceClearAll_Click
        AddHandler btnAttendancePullConnect.Click, AddressOf ConnectSelectedAttendancePullDevices
        AddHandler btnAttendancePullStart.Click, AddressOf btnPullAttendanceStart_Click
        AddHandler backButton.Click, AddressOf btnPullAttendanceBack_Click
        ' A checkbox click leaves the cell in a dirty edit state, and the grid raises
        ' CellValueChanged only after that edit is committed. The dirty-state handler is wired
        ' alongside the value handler below.
        AddHandler dgvAttendancePullDevices.CurrentCellDirtyStateChanged, AddressOf dgvAttendancePullDevices_CurrentCellDirtyStateChanged
        AddHandler dgvAttendancePullDevices.CellValueChanged,
            Sub(sender As Object, e As DataGridViewCellEventArgs)
                ' Ignores header cells (index -1) and every column except the checkbox. Any tick
                ' or untick makes the earlier connection outdated. For example, unticking a device
                ' after connecting hides and disables the start button again, returns the wizard
                ' to stage 1, and recounts the summary.
                If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso dgvAttendancePullDevices.Columns(e.ColumnIndex).Name = "SelectedDevice" Then
                    btnAttendancePullStart.Enabled = False
                    btnAttendancePullStart.Visible = False
                    ShowAttendancePullWizardStage(1)
                    UpdateAttendancePullDeviceSummary()
                End If
            End Sub
        ' The formatting handler is attached before the grid is loaded, so every loaded row passes
        ' through it.
        AddHandler dgvAttendancePullDevices.CellFormatting, AddressOf AttendancePullDevices_CellFormatting

        ' Resumes and forces layout so that controls get their real sizes. This raises the Resize
        ' handlers that place the accent bar and the start button, all before the grid is filled
        ' and the stage is shown.
        page.ResumeLayout(True)
        page.PerformLayout()
        ' Loading runs only after the columns are configured and every handler is attached. The
        ' wizard stage is set last.
        LoadAttendancePullDevicesGrid()
        ShowAttendancePullWizardStage(1)
    End Sub

    ''' <summary>
    ''' Sets up the device grid's look and columns. The grid itself is right-to-left, unlike the
    ''' rest of the page, so the first column (the checkbox) appears at the right edge. Fill weights
    ''' are relative shares among visible columns: 45+145+135+92+78+72 = 567, so the checkbox gets
    ''' about 8 percent of the width and the device name about 26 percent.
    ''' </summary>
    Private Sub ConfigureAttendancePullDeviceGrid(dgv As DataGridView)
        dgv.Dock = DockStyle.Fill
        dgv.Margin = New Padding(0)
        dgv.RightToLeft = RightToLeft.Yes
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.AllowUserToResizeRows = False
        dgv.AllowUserToResizeColumns = False
        dgv.AllowUserToOrderColumns = False
        dgv.RowHeadersVisible = False
        dgv.MultiSelect = False
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.BackgroundColor = Color.White
        dgv.BorderStyle = BorderStyle.None
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.GridColor = Color.FromArgb(230, 234, 240)
        dgv.EnableHeadersVisualStyles = False
        dgv.ColumnHeadersHeight = 24
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.RowTemplate.Height = 22
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        dgv.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(8, 31, 78)
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 7.5F, FontStyle.Bold)
        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgv.DefaultCellStyle.BackColor = Color.White
        dgv.DefaultCellStyle.ForeColor = Color.FromArgb(35, 45, 65)
        dgv.DefaultCellStyle.Font = New Font("Cairo", 7.6F, FontStyle.Regular)
        dgv.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgv.DefaultCellStyle.SelectionBackColor = Color.FromArgb(235, 243, 255)
        dgv.DefaultCellStyle.SelectionForeColor = Color.FromArgb(25, 40, 65)
        dgv.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(250, 252, 255)

        ' Columns are cleared first, so running this on a grid that already has columns does not
        ' produce duplicate names, which would break the lookups by name.
        dgv.Columns.Clear()
        Dim chk As New DataGridViewCheckBoxColumn()
        chk.Name = "SelectedDevice"
        chk.HeaderText = "تحديد"
        chk.FillWeight = 45
        ' Explicit Boolean true and false values make the checkbox cell's Value read as True or
        ' False.
        chk.TrueValue = True
        chk.FalseValue = False
        dgv.Columns.Add(chk)

        Dim idCol As New DataGridViewTextBoxColumn()
        ' A hidden column that carries each row's device identifier without showing it. Hidden
        ' columns take no part in the fill-weight split.
        idCol.Name = "DeviceID"
        idCol.Visible = False
        dgv.Columns.Add(idCol)
        dgv.Columns.Add("DeviceName", "اسم الجهاز")
        dgv.Columns.Add("Address", "العنوان")
        dgv.Columns.Add("ConnectionStatus", "حالة الاتصال")
        dgv.Columns.Add("FingerprintStudentCount", "المستخدمون")
        dgv.Columns.Add("PulledCount", "حركات الجهاز")
        dgv.Columns("DeviceName").FillWeight = 145
        dgv.Columns("Address").FillWeight = 135
        dgv.Columns("ConnectionStatus").FillWeight = 92
        dgv.Columns("FingerprintStudentCount").FillWeight = 78
        dgv.Columns("PulledCount").FillWeight = 72
        ' Every visible column except the checkbox is read-only. Ticking a device is therefore the
        ' only edit a user can make, and that is the change the selection handler reacts to.
        dgv.Columns("DeviceName").ReadOnly = True
        dgv.Columns("Address").ReadOnly = True
        dgv.Columns("ConnectionStatus").ReadOnly = True
        dgv.Columns("FingerprintStudentCount").ReadOnly = True
        dgv.Columns("PulledCount").ReadOnly = True
    End Sub

End Class
