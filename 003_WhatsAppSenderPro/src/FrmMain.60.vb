' Builds the fingerprint-device management page inside the main form and saves devices typed into
' it. ShowFingerprintDevices first calls EnsureFingerprintDevicesTable, then nests the page header
' and a four-row body (add card, spacer, manage card, back-button row) in a root table. It stores
' the input controls in form-level fields, wires their events, and finally loads the device list
' and resets the form. SaveFingerprintDeviceFromArtForm reads those same fields, validates them,
' and hands the values and currentFingerprintDeviceId to SaveFingerprintDevice. It tells
' duplicate-key SQL errors apart from other failures.
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits Form

    Private Sub ShowFingerprintDevices()
        ' Runs before any control is built, and so before the device list is loaded at the end of
        ' this method.
        EnsureFingerprintDevicesTable()

        Dim page = CreatePageContainer("إدارة أجهزة البصمة", "إضافة الأجهزة وتعديلها والتحكم بها عبر الشبكة")
        ' Layout is suspended while the many property and child changes below are made, and
        ' resumed once at the end by ResumeLayout(True).
        page.SuspendLayout()
        page.BackColor = Color.FromArgb(247, 249, 252)
        ' The root table docks to fill the page and sizes its own rows, so the page itself does
        ' not scroll.
        page.AutoScroll = False

        ' The header is looked up by name. If the page container did not create one, root row 0
        ' stays empty but still takes its 115 pixels.
        Dim header = page.Controls("pnlPageHeader")

        Dim root As New TableLayoutPanel()
        root.Name = "tblFingerprintDevicesRoot"
        root.Dock = DockStyle.Fill
        root.Margin = New Padding(0)
        root.Padding = New Padding(0)
        root.BackColor = Color.FromArgb(247, 249, 252)
        root.RightToLeft = RightToLeft.No
        root.ColumnCount = 1
        root.RowCount = 2
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' Row 0 holds the moved page header at a fixed height. Row 1 takes all remaining height
        ' for the body layout.
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 115.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        If header IsNot Nothing Then
            ' The header is taken out of the page and placed in root's first cell. Docked to fill,
            ' it then takes the whole 115-pixel row.
            page.Controls.Remove(header)
            header.Dock = DockStyle.Fill
            header.Margin = New Padding(0)
            root.Controls.Add(header, 0, 0)
        End If

        Dim layout As New TableLayoutPanel()
        layout.Name = "tblFingerprintDevicesPage"
        layout.Dock = DockStyle.Fill
        layout.Margin = New Padding(0)
        layout.Padding = New Padding(18, 10, 18, 10)
        layout.BackColor = Color.FromArgb(247, 249, 252)
        layout.RightToLeft = RightToLeft.No
        layout.ColumnCount = 1
        layout.RowCount = 4
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' Body rows are the add card (215 px), an 8-px gap, the manage card taking the rest, and a
        ' 56-px strip for the back button.
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 215.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 8.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0F))

        Dim addCard As New Panel()
        addCard.Name = "pnlFingerprintAddCard"
        addCard.Dock = DockStyle.Fill
        addCard.Margin = New Padding(0)
        addCard.Padding = New Padding(8)
        addCard.BackColor = Color.White
        addCard.BorderStyle = BorderStyle.FixedSingle

        Dim addGrid As New TableLayoutPanel()
        addGrid.Dock = DockStyle.Fill
        addGrid.Margin = New Padding(0)
        addGrid.Padding = New Padding(0)
        addGrid.BackColor = Color.White
        ' With RightToLeft on, column 0 is drawn at the right edge, so name, address and
        ' connection type read right to left.
        addGrid.RightToLeft = RightToLeft.Yes
        addGrid.ColumnCount = 3
        addGrid.RowCount = 4
        addGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 36.0F))
        addGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 36.0F))
        addGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 27.0F))
        addGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))
        addGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
        addGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
        addGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))

        Dim addTitle = CreateFingerprintCardTitle("إضافة جهاز", Color.FromArgb(35, 105, 190))
        addGrid.Controls.Add(addTitle, 0, 0)
        addGrid.SetColumnSpan(addTitle, 3)

        ' These prompt strings are repeated verbatim in the GetFingerprintArtText calls of
        ' SaveFingerprintDeviceFromArtForm. Change both places together.
        txtFpDeviceName = CreateFingerprintArtTextBox("أدخل اسم الجهاز", RightToLeft.No, HorizontalAlignment.Center)
        txtFpAddress = CreateFingerprintArtTextBox("أدخل عنوان IP أو اسم النطاق", RightToLeft.No, HorizontalAlignment.Center)
        ' The default port is 4370. The allowed range 1 to 65535 is the full TCP port range, so
        ' Convert.ToInt32 on save always gets a value in range.
        nudFpPort = CreateFingerprintArtNumber(4370, 1, 65535)
        cmbFpType = CreateFingerprintArtCombo()
        ' The combo's text is later passed to GetFingerprintDeviceTypeCode, so these item captions
        ' are what gets mapped to a type code. Index 2 preselects the third item, fingerprint plus
        ' face.
        cmbFpType.Items.Clear()
        cmbFpType.Items.Add("بصمة إصبع")
        cmbFpType.Items.Add("تعرف على الوجه")
        cmbFpType.Items.Add("بصمة إصبع + وجه")
        cmbFpType.SelectedIndex = 2

        ' The IP and DNS buttons share one FlowLayoutPanel, so checking one unchecks the other. IP
        ' starts checked, which makes saving validate the address as IPv4 by default.
        rbFpIp = New RadioButton()
        rbFpIp.Text = "IP"
        rbFpIp.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
        rbFpIp.ForeColor = Color.FromArgb(35, 45, 65)
        rbFpIp.AutoSize = True
        rbFpIp.Checked = True
        rbFpIp.Margin = New Padding(8, 4, 8, 0)

        rbFpDns = New RadioButton()
        rbFpDns.Text = "DNS"
        rbFpDns.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
        rbFpDns.ForeColor = Color.FromArgb(35, 45, 65)
        rbFpDns.AutoSize = True
        rbFpDns.Margin = New Padding(8, 4, 8, 0)

        ' This autosized flow panel is docked right and flows right to left, so the radio buttons
        ' sit against the right edge of their cell. The host panel fills the cell behind it in
        ' white.
        Dim connectionTypePanel As New FlowLayoutPanel()
        connectionTypePanel.AutoSize = True
        connectionTypePanel.AutoSizeMode = AutoSizeMode.GrowAndShrink
        connectionTypePanel.Dock = DockStyle.Right
        connectionTypePanel.Margin = New Padding(0)
        connectionTypePanel.Padding = New Padding(0)
        connectionTypePanel.RightToLeft = RightToLeft.No
        connectionTypePanel.FlowDirection = FlowDirection.RightToLeft
        connectionTypePanel.WrapContents = False
        connectionTypePanel.BackColor = Color.White
        connectionTypePanel.Controls.Add(rbFpIp)
        connectionTypePanel.Controls.Add(rbFpDns)

        Dim connectionTypeHost As New Panel()
        connectionTypeHost.Dock = DockStyle.Fill
        connectionTypeHost.Margin = New Padding(0)
        connectionTypeHost.Padding = New Padding(0)
        connectionTypeHost.BackColor = Color.White
        connectionTypeHost.RightToLeft = RightToLeft.No
        connectionTypeHost.Controls.Add(connectionTypePanel)

        ' The checkbox state is passed straight to SaveFingerprintDevice as the last argument. It
        ' starts checked, so new devices are saved as active unless the user clears it.
        chkFpActive = New CheckBox()
        chkFpActive.Text = "مفعل"
        chkFpActive.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
        chkFpActive.ForeColor = Color.FromArgb(65, 130, 45)
        chkFpActive.Checked = True
        chkFpActive.AutoSize = True
        chkFpActive.Margin = New Padding(8, 4, 8, 0)

        Dim activoPanel As New FlowLayoutPanel()
        activoPanel.AutoSize = True
        activoPanel.AutoSizeMode = AutoSizeMode.GrowAndShrink
        activoPanel.Dock = DockStyle.Right
        activoPanel.Margin = New Padding(0)
        activoPanel.Padding = New Padding(0)
        activoPanel.RightToLeft = RightToLeft.No
        activoPanel.FlowDirection = FlowDirection.RightToLeft
        activoPanel.WrapContents = False
        activoPanel.BackColor = Color.White
        activoPanel.Controls.Add(chkFpActive)

        Dim activoHost As New Panel()
        activoHost.Dock = DockStyle.Fill
        activoHost.Margin = New Padding(0)
        activoHost.Padding = New Padding(0)
        activoHost.BackColor = Color.White
        activoHost.RightToLeft = RightToLeft.No
        activoHost.Controls.Add(activoPanel)

        addGrid.Controls.Add(CreateFingerprintFieldPanel("اسم الجهاز", txtFpDeviceName), 0, 1)
        addGrid.Controls.Add(CreateFingerprintFieldPanel("العنوان", txtFpAddress), 1, 1)
        addGrid.Controls.Add(CreateFingerprintFieldPanel("الاتصال عبر IP أو DNS", connectionTypeHost), 2, 1)
        addGrid.Controls.Add(CreateFingerprintFieldPanel("نوع الجهاز", cmbFpType), 0, 2)
        addGrid.Controls.Add(CreateFingerprintFieldPanel("المنفذ", nudFpPort), 1, 2)
        addGrid.Controls.Add(CreateFingerprintFieldPanel("حالة الجهاز", activoHost), 2, 2)

        ' Because this panel flows right to left, the first button added (Connect) appears
        ' rightmost and Ping leftmost.
        Dim addActions As New FlowLayoutPanel()
        addActions.AutoSize = True
        addActions.AutoSizeMode = AutoSizeMode.GrowAndShrink
        addActions.Dock = DockStyle.Right
        addActions.Margin = New Padding(0)
        addActions.Padding = New Padding(0)
        addActions.RightToLeft = RightToLeft.No
        addActions.FlowDirection = FlowDirection.RightToLeft
        addActions.WrapContents = False
        addActions.BackColor = Color.White

        Dim btnFpConnect = CreateFingerprintArtButton("اتصال", Color.FromArgb(76, 145, 45), 104)
        Dim btnFpAdd = CreateFingerprintArtButton("إضافة جهاز", Color.FromArgb(35, 105, 190), 120)
        btnFpAdd.Tag = "ADD"
        Dim btnFpEdit = CreateFingerprintArtButton("تعديل", Color.FromArgb(245, 124, 0), 94)
        Dim btnFpDelete = CreateFingerprintArtButton("حذف", Color.FromArgb(210, 55, 65), 94)
        Dim btnFpPing = CreateFingerprintArtButton("Ping", Color.FromArgb(225, 228, 233), 94)
        btnFpPing.ForeColor = Color.FromArgb(35, 45, 65)
        btnFpPing.FlatAppearance.BorderColor = Color.FromArgb(205, 211, 220)
        btnFpPing.FlatAppearance.BorderSize = 1

        btnFpConnect.Margin = New Padding(4, 2, 0, 0)
        btnFpAdd.Margin = New Padding(4, 2, 0, 0)
        btnFpEdit.Margin = New Padding(4, 2, 0, 0)
        btnFpDelete.Margin = New Padding(4, 2, 0, 0)
        btnFpPing.Margin = New Padding(4, 2, 0, 0)

        ' The add order below sets the on-screen order right to left: Connect, Add, Edit, Delete,
        ' Ping.
        addActions.Controls.Add(btnFpConnect)
        addActions.Controls.Add(btnFpAdd)
        addActions.Controls.Add(btnFpEdit)
        addActions.Controls.Add(btnFpDelete)
        addActions.Controls.Add(btnFpPing)

        Dim addActionsHost As New Panel()
        addActionsHost.Dock = DockStyle.Fill
        addActionsHost.Margin = New Padding(5, 1, 5, 0)
        addActionsHost.Padding = New Padding(0)
        addActionsHost.BackColor = Color.White
        addActionsHost.RightToLeft = RightToLeft.No
        addActionsHost.Controls.Add(addActions)

        addGrid.Controls.Add(addActionsHost, 0, 3)
        addGrid.SetColumnSpan(addActionsHost, 3)

        addCard.Controls.Add(addGrid)

        Dim manageCard As New Panel()
        manageCard.Name = "pnlFingerprintManageCard"
        manageCard.Dock = DockStyle.Fill
        manageCard.Margin = New Padding(0)
        manageCard.Padding = New Padding(8)
        manageCard.BackColor = Color.White
        manageCard.BorderStyle = BorderStyle.FixedSingle

        Dim manageGrid As New TableLayoutPanel()
        manageGrid.Dock = DockStyle.Fill
        manageGrid.Margin = New Padding(0)
        manageGrid.Padding = New Padding(0)
        manageGrid.BackColor = Color.White
        manageGrid.RightToLeft = RightToLeft.Yes
        ' With RightToLeft on, column 0 (device list, 43%) is on the right and column 1 (time
        ' controls, 57%) on the left.
        manageGrid.ColumnCount = 2
        manageGrid.RowCount = 2
        manageGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 43.0F))
        manageGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 57.0F))
        manageGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        manageGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim editTitle = CreateFingerprintCardTitle("التعديل على الأجهزة", Color.FromArgb(123, 31, 162))
        manageGrid.Controls.Add(editTitle, 0, 0)
        manageGrid.SetColumnSpan(editTitle, 2)

        Dim devicesBodyGrid As New TableLayoutPanel()
        devicesBodyGrid.Dock = DockStyle.Fill
        devicesBodyGrid.Margin = New Padding(4, 3, 4, 3)
        devicesBodyGrid.Padding = New Padding(0)
        devicesBodyGrid.BackColor = Color.White
        devicesBodyGrid.RightToLeft = RightToLeft.No
        devicesBodyGrid.ColumnCount = 1
        devicesBodyGrid.RowCount = 2
        devicesBodyGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        devicesBodyGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 22.0F))
        devicesBodyGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim devicesTitle As New Label()
        devicesTitle.Dock = DockStyle.Fill
        devicesTitle.Margin = New Padding(0)
        devicesTitle.Text = "قائمة الأجهزة"
        devicesTitle.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        devicesTitle.ForeColor = Color.FromArgb(35, 45, 65)
        devicesTitle.RightToLeft = RightToLeft.No
        devicesTitle.AutoSize = False
        devicesTitle.TextAlign = ContentAlignment.MiddleRight
        devicesTitle.Padding = New Padding(0, 0, 4, 0)

        ' This list is a form-level field. Changing its selection runs
        ' LoadSelectedFingerprintDeviceIntoArtForm, which is wired further down.
        lstFingerprintDevices = New ListBox()
        lstFingerprintDevices.Dock = DockStyle.Fill
        lstFingerprintDevices.Margin = New Padding(0)
        lstFingerprintDevices.Font = New Font("Cairo", 8.0F, FontStyle.Regular)
        lstFingerprintDevices.RightToLeft = RightToLeft.Yes
        lstFingerprintDevices.BorderStyle = BorderStyle.FixedSingle
        lstFingerprintDevices.BackColor = Color.White
        lstFingerprintDevices.ForeColor = Color.FromArgb(35, 45, 65)
        ' With IntegralHeight off, the list fills its docked cell exactly instead of shrinking to
        ' a whole number of item rows.
        lstFingerprintDevices.IntegralHeight = False

        devicesBodyGrid.Controls.Add(devicesTitle, 0, 0)
        devicesBodyGrid.Controls.Add(lstFingerprintDevices, 0, 1)

        Dim deviceTimeGrid As New TableLayoutPanel()
        deviceTimeGrid.Dock = DockStyle.Fill
        deviceTimeGrid.Margin = New Padding(4, 3, 4, 3)
        deviceTimeGrid.Padding = New Padding(0)
        deviceTimeGrid.BackColor = Color.White
        deviceTimeGrid.RightToLeft = RightToLeft.No
        deviceTimeGrid.ColumnCount = 1
        deviceTimeGrid.RowCount = 2
        deviceTimeGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        deviceTimeGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 22.0F))
        deviceTimeGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim deviceTimeTitle As New Label()
        deviceTimeTitle.Dock = DockStyle.Fill
        deviceTimeTitle.Margin = New Padding(0)
        deviceTimeTitle.Text = "إدارة وقت الجهاز والتحكم به"
        deviceTimeTitle.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        deviceTimeTitle.ForeColor = Color.FromArgb(35, 45, 65)
        deviceTimeTitle.RightToLeft = RightToLeft.No
        deviceTimeTitle.AutoSize = False
        deviceTimeTitle.TextAlign = ContentAlignment.MiddleRight
        deviceTimeTitle.Padding = New Padding(0, 0, 4, 0)

        ' A 3x2 grid with RightToLeft on, so column 0 (Read time, Send time) is on the right and
        ' the date picker sits in the left column.
        Dim timeActionsGrid As New TableLayoutPanel()
        timeActionsGrid.Dock = DockStyle.Fill
        timeActionsGrid.Margin = New Padding(0)
        timeActionsGrid.Padding = New Padding(0)
        timeActionsGrid.BackColor = Color.White
        timeActionsGrid.RightToLeft = RightToLeft.Yes
        timeActionsGrid.ColumnCount = 3
        timeActionsGrid.RowCount = 2
        timeActionsGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 34.0F))
        timeActionsGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 34.0F))
        timeActionsGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 32.0F))
        timeActionsGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        timeActionsGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

        Dim btnFpReadTime = CreateFingerprintWhiteActionButton("قراءة وقت الجهاز")
        Dim btnFpCopyTime = CreateFingerprintWhiteActionButton("نسخ وقت الكمبيوتر للجهاز")
        Dim btnFpSendTime = CreateFingerprintWhiteActionButton("إرسال الوقت المحدد للجهاز")
        Dim btnFpRestart = CreateFingerprintWhiteActionButton("إعادة تشغيل الجهاز")
        btnFpReadTime.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        btnFpCopyTime.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        btnFpSendTime.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        btnFpRestart.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        btnFpReadTime.Margin = New Padding(2)
        btnFpCopyTime.Margin = New Padding(2)
        btnFpSendTime.Margin = New Padding(2)
        btnFpRestart.Margin = New Padding(2)
        btnFpRestart.ForeColor = Color.FromArgb(210, 55, 65)
        dtpFpDeviceTime = New DateTimePicker()
        dtpFpDeviceTime.Dock = DockStyle.Fill
        dtpFpDeviceTime.Margin = New Padding(2)
        dtpFpDeviceTime.Font = New Font("Cairo", 8.5F, FontStyle.Regular)
        dtpFpDeviceTime.Format = DateTimePickerFormat.Custom
        ' The format is wrapped in Unicode LEFT-TO-RIGHT EMBEDDING and POP DIRECTIONAL FORMATTING
        ' marks, so the date and time render left to right inside the Arabic interface. The quoted
        ' backslashes are literal separators between year, month and day.
        dtpFpDeviceTime.CustomFormat = ChrW(&H202A) & "yyyy'\'MM'\'dd   hh':'mm':'ss tt" & ChrW(&H202C)
        ' ShowUpDown swaps the drop-down calendar for a spinner, so both date and time parts can
        ' be edited in place.
        dtpFpDeviceTime.ShowUpDown = True
        dtpFpDeviceTime.RightToLeft = RightToLeft.No
        dtpFpDeviceTime.RightToLeftLayout = False
        dtpFpDeviceTime.Value = Date.Now

        timeActionsGrid.Controls.Add(btnFpReadTime, 0, 0)
        timeActionsGrid.Controls.Add(btnFpCopyTime, 1, 0)
        timeActionsGrid.Controls.Add(dtpFpDeviceTime, 2, 0)
        timeActionsGrid.Controls.Add(btnFpSendTime, 0, 1)
        timeActionsGrid.Controls.Add(btnFpRestart, 1, 1)
        ' Fills the otherwise empty bottom-left cell so the grid shows a uniform white background
        ' there.
        Dim deviceTimeFiller As New Panel()
        deviceTimeFiller.Dock = DockStyle.Fill
        deviceTimeFiller.Margin = New Padding(2)
        deviceTimeFiller.BackColor = Color.White
        timeActionsGrid.Controls.Add(deviceTimeFiller, 2, 1)

        deviceTimeGrid.Controls.Add(deviceTimeTitle, 0, 0)
        deviceTimeGrid.Controls.Add(timeActionsGrid, 0, 1)

        manageGrid.Controls.Add(devicesBodyGrid, 0, 1)
        manageGrid.Controls.Add(deviceTimeGrid, 1, 1)
        manageCard.Controls.Add(manageGrid)

        layout.Controls.Add(addCard, 0, 0)
        layout.Controls.Add(manageCard, 0, 2)

        Dim backHost As New Panel()
        backHost.Name = "pnlFingerprintDevicesBackHost"
        backHost.Dock = DockStyle.Fill
        backHost.Margin = New Padding(0)
        backHost.Padding = New Padding(0)
        backHost.BackColor = Color.FromArgb(247, 249, 252)

        ' The back button is placed by coordinates, not docking: 16 px from the left and 8 px
        ' above the bottom, never higher than 8 px from the top. In the 56-px row, a 30-px-tall
        ' button gets Top = max(8, 56 - 30 - 8) = 18.
        Dim btnBack = CreateStandardScreenBackButton("btnBackFingerprintDevices")
        btnBack.Left = 16
        btnBack.Top = Math.Max(8, backHost.ClientSize.Height - btnBack.Height - 8)
        btnBack.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        ' Going back rebuilds the tiles screen through ShowFingerprintTiles.
        AddHandler btnBack.Click, Sub() ShowFingerprintTiles()
        backHost.Controls.Add(btnBack)
        ' The host has no final size yet at this point, so the same formula is reapplied whenever
        ' layout resizes it. The bottom anchor alone would keep the first, pre-layout offset.
        AddHandler backHost.Resize, Sub(sender As Object, e As EventArgs)
                                        btnBack.Left = 16
                                        btnBack.Top = Math.Max(8, backHost.ClientSize.Height - btnBack.Height - 8)
                                    End Sub

        layout.Controls.Add(backHost, 0, 3)
        btnBack.BringToFront()

        root.Controls.Add(layout, 0, 1)
        page.Controls.Add(root)
        ' Brings root to the front of the page's z-order, above anything else the page container
        ' still holds.
        root.BringToFront()

        ' Handlers are attached only after the defaults are set (IP checked, type index 2). Those
        ' initial assignments therefore do not fire the radio-button handlers.
        AddHandler rbFpIp.CheckedChanged, AddressOf rbFpIp_CheckedChanged
        AddHandler rbFpDns.CheckedChanged, AddressOf rbFpDns_CheckedChanged
        AddHandler lstFingerprintDevices.SelectedIndexChanged, AddressOf LoadSelectedFingerprintDeviceIntoArtForm
        ' Add goes through a lambda that calls the save routine with isEdit False. Edit is routed
        ' through Fingerprint_btnSave_Click instead.
        AddHandler btnFpAdd.Click, Sub() SaveFingerprintDeviceFromArtForm(False)
        AddHandler btnFpEdit.Click, AddressOf Fingerprint_btnSave_Click
        AddHandler btnFpDelete.Click, AddressOf Fingerprint_btnDelete_Click
        AddHandler btnFpPing.Click, AddressOf Fingerprint_btnTestPing_Click
        AddHandler btnFpConnect.Click, AddressOf Fingerprint_btnConnect_Click
        AddHandler btnFpReadTime.Click, AddressOf Fingerprint_btnReadTime_Click
        AddHandler btnFpCopyTime.Click, AddressOf Fingerprint_btnSetTimeComputer_Click
        AddHandler btnFpSendTime.Click, AddressOf Fingerprint_btnSetDeviceTime_Click
        AddHandler btnFpRestart.Click, AddressOf Fingerprint_btnRestartDevice_Click

        ' The per-control settings that follow run after this alignment pass. Whatever the pass
        ' sets, these fields keep their LTR, centered text, and the combo keeps right-to-left.
        ApplyFingerprintArabicAlignment(addCard)
        ApplyFingerprintArabicAlignment(manageCard)
        txtFpDeviceName.RightToLeft = RightToLeft.No
        txtFpDeviceName.TextAlign = HorizontalAlignment.Center
        txtFpAddress.RightToLeft = RightToLeft.No
        txtFpAddress.TextAlign = HorizontalAlignment.Center
        nudFpPort.RightToLeft = RightToLeft.No
        nudFpPort.TextAlign = HorizontalAlignment.Center
        nudFpPort.UpDownAlign = LeftRightAlignment.Right
        cmbFpType.RightToLeft = RightToLeft.Yes

        ' ResumeLayout(True) applies the deferred layout. PerformLayout then forces one more pass
        ' over the now-complete control tree.
        page.ResumeLayout(True)
        page.PerformLayout()

        ' The list is filled before the form is cleared, so the page opens with the saved devices
        ' shown and the inputs at their empty state.
        LoadFingerprintDevicesArtList()
        ClearFingerprintArtForm()
    End Sub

    ''' <summary>
    ''' Returns True only when the device was stored. Each validation failure warns, usually moves
    ''' focus to the bad field, and returns False without touching the database.
    ''' </summary>
    Private Function SaveFingerprintDeviceFromArtForm(isEdit As Boolean) As Boolean
        ' Each field is read together with its prompt string, so the returned value reflects what
        ' the user entered rather than the raw box text.
        Dim name = GetFingerprintArtText(txtFpDeviceName, "أدخل اسم الجهاز")
        Dim address = GetFingerprintArtText(txtFpAddress, "أدخل عنوان IP أو اسم النطاق")

        If name = "" Then
            AppMsg.Warning("اكتب اسم الجهاز")
            txtFpDeviceName.Focus()
            Return False
        End If

        If address = "" Then
            AppMsg.Warning("اكتب عنوان الجهاز")
            txtFpAddress.Focus()
            Return False
        End If

        ' Only IP mode checks the address format. In DNS mode, any non-empty text is accepted as a
        ' host name.
        If rbFpIp.Checked AndAlso Not IsValidIPv4Address(address) Then
            AppMsg.Warning("عنوان IP غير صحيح")
            txtFpAddress.Focus()
            Return False
        End If

        ' Field checks run first, so an invalid name or address is reported even when no device is
        ' selected for editing.
        If isEdit AndAlso currentFingerprintDeviceId <= 0 Then
            AppMsg.Warning("اختر جهازًا من القائمة للتعديل")
            Return False
        End If

        ' Adding passes 0 and editing passes the selected device's id.
        Dim deviceId = If(isEdit, currentFingerprintDeviceId, 0)

        Try
            ' The device type code comes from the combo's caption, and the port is converted from
            ' the decimal spinner value. The second and eighth arguments are always empty strings,
            ' and the seventh is always 1.
            SaveFingerprintDevice(deviceId, name, "", GetFingerprintDeviceTypeCode(cmbFpType.Text), address, Convert.ToInt32(nudFpPort.Value), 1, "", chkFpActive.Checked)
            ' The list reload and form reset happen only after a successful save. On an exception
            ' they are skipped, so the user's input stays in the form for correction.
            LoadFingerprintDevicesArtList()
            ClearFingerprintArtForm()
            AppMsg.Success(If(isEdit, "تم تعديل الجهاز بنجاح", "تمت إضافة الجهاز بنجاح"))
            Return True
        Catch ex As SqlException
            ' SQL Server errors 2601 and 2627 are duplicate-key violations of a unique index or
            ' constraint. They are reported as another device already using the same address and
            ' port.
            If ex.Number = 2601 OrElse ex.Number = 2627 Then
                AppMsg.Warning("يوجد جهاز آخر بنفس العنوان والمنفذ")
            Else
                AppMsg.Error("فشل حفظ الجهاز: " & ex.Message)
            End If
            Return False
        Catch ex As Exception
            AppMsg.Error("فشل حفظ الجهاز: " & ex.Message)
            Return False
        End Try

    End Function

End Class
