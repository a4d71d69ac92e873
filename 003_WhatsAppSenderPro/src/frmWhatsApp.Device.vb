' Manages the devices held by a local HTTP service. It lists them in a grid and shows the selected
' device's details. An embedded browser shows that device's QR page, a connected card or a
' disconnected card. Device selection, a 15-second timer and the action buttons all lead into two
' async refreshes: RefreshDevicesList rebuilds the grid and picks a device, then
' RefreshSelectedDevice fetches that device's status and chooses the view. The shared flags
' isRefreshing, isStatusPolling and isDeviceOperation, together with deviceOperationCount, keep
' requests from overlapping and let stale replies be dropped. Replies are read with small string
' scanners rather than a JSON parser, and two borderless inline dialogs handle naming and
' confirmation.
Partial Public Class FrmWhatsAppDevice
    Inherits Form

#Region "Fields"

    ''' <summary>
    ''' Base address of the local device service. Every request in this form, including the QR page
    ''' loaded into the browser, is built by appending a path to it.
    ''' </summary>
    Private Const ServiceUrl As String = "http://127.0.0.1:7078"

    ''' <summary>
    ''' Id of the device whose details and QR state are shown. It starts at 1, so the first list
    ''' load keeps device 1 selected if it is listed and otherwise falls back to the first row. A
    ''' value of 0 means no device, and every action handler checks for a value above 0.
    ''' </summary>
    Private selectedDeviceId As Integer = 1
    ''' <summary>
    ''' True while RefreshDevicesList is rebuilding the grid. The SelectionChanged handler and the
    ''' timer ignore their events while it is set, so clearing and refilling rows does not start a
    ''' status request for each row.
    ''' </summary>
    Private isRefreshing As Boolean = False
    ''' <summary>
    ''' Set by disconnect, delete and reconnect while their request is in flight. Both refresh
    ''' methods return immediately while it is true, and RefreshSelectedDevice also drops a reply
    ''' that arrives while it is set.
    ''' </summary>
    Private isDeviceOperation As Boolean = False
    ''' <summary>
    ''' Re-entry guard for RefreshSelectedDevice, so at most one status request runs at a time; the
    ''' timer skips its tick while it is set.
    ''' </summary>
    Private isStatusPolling As Boolean = False
    ''' <summary>
    ''' Counts started device operations, so a status reply that spans one can be recognised.
    ''' </summary>
    Private deviceOperationCount As Integer = 0
    ''' <summary>
    ''' Device id whose QR page is currently loaded in the browser, or -1 when the browser shows
    ''' anything else. ShowQr compares against it so a repeated qr-required poll does not reload the
    ''' page.
    ''' </summary>
    Private lastRenderedQrDevice As Integer = -1

    Private dgvDevices As DataGridView

    Private lblMainStatus As Label
    Private lblQrHint As Label

    Private txtDeviceId As TextBox
    Private txtDeviceName As TextBox
    Private txtDescription As TextBox
    Private txtDeviceStatus As TextBox
    Private txtChannelStatus As TextBox
    Private txtPhone As TextBox
    Private txtAccountName As TextBox
    Private webQr As WebBrowser

    Private pnlQrWait As Panel
    Private lblQrWaitTitle As Label
    Private lblQrWaitDots As Label
    ''' <summary>
    ''' Set when a poll reports qr-required or a reconnect request succeeds. RefreshSelectedDevice
    ''' uses it to choose between the waiting panel and the disconnected card.
    ''' </summary>
    Private qrWasRequired As Boolean = False
    ''' <summary>
    ''' Position of the animated dots, cycling 1, 2, 3. It advances once per ShowQrWaiting call,
    ''' which means once per poll in the waiting state.
    ''' </summary>
    Private waitDotsStep As Integer = 0

    Private btnAddDevice As Button
    Private btnDisconnect As Button
    Private btnDelete As Button
    Private btnReconnect As Button
    Private btnRefresh As Button

    Private btnSave As Button
    Private btnClose As Button

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on tmrStatus_Tick attaches to whichever Timer
    ''' instance is assigned to this field.
    ''' </summary>
    Private WithEvents tmrStatus As Timer

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Sets the fixed dialog size and right-to-left layout, builds every control, then creates the
    ''' status timer without starting it. The first load and the timer start are deferred to the
    ''' Shown event, so no request is made before the window is on screen.
    ''' </summary>
    Public Sub New()

        Text = "إدارة أجهزة واتساب"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(1010, 570)
        RightToLeft = RightToLeft.Yes
        RightToLeftLayout = True
        BackColor = Color.FromArgb(247, 249, 252)
        Font = New Font("Cairo", 9)

        BuildUi()

        tmrStatus = New Timer()
        tmrStatus.Interval = 15000 ' كل 15 ثانية للتقليل من تكرار الطلبات

        AddHandler Shown, AddressOf FrmWhatsAppDevice_Shown

    End Sub

#End Region

#Region "UI"

    ''' <summary>
    ''' تجهيز واجهة حالة واتساب ويب بنفس روح باقي الشاشات.
    ''' </summary>
    Private Sub BuildUi()

        ' Clearing first means a repeated call replaces the whole layout instead of stacking
        ' duplicate controls; every control field is reassigned by the steps below.
        Me.Controls.Clear()

        Dim pnlHeader As New Panel()
        pnlHeader.Dock = DockStyle.Top
        pnlHeader.Height = 95
        pnlHeader.BackColor = Color.White
        Me.Controls.Add(pnlHeader)

        Dim blueLine As New Panel()
        blueLine.SetBounds(970, 18, 6, 58)
        blueLine.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        blueLine.BackColor = Color.FromArgb(0, 150, 136)
        pnlHeader.Controls.Add(blueLine)

        Dim lblTitle As New Label()
        lblTitle.Text = "إدارة أجهزة WhatsApp Web"
        lblTitle.Font = New Font("Cairo", 15, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(11, 42, 92)
        lblTitle.TextAlign = ContentAlignment.MiddleRight
        lblTitle.SetBounds(570, 14, 385, 38)
        lblTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlHeader.Controls.Add(lblTitle)

        lblMainStatus = New Label()
        lblMainStatus.Text = "● جاري فحص الاتصال..."
        lblMainStatus.Font = New Font("Cairo", 9.5F, FontStyle.Bold)
        lblMainStatus.ForeColor = Color.Gray
        lblMainStatus.TextAlign = ContentAlignment.MiddleRight
        lblMainStatus.SetBounds(555, 51, 400, 28)
        lblMainStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlHeader.Controls.Add(lblMainStatus)

        '-------------------------------------------------
        ' الجهة اليمنى: الأجهزة
        '-------------------------------------------------

        Dim pnlDevicesList As New Panel()
        ' Three white panels, each 385 pixels high starting at y 112, sit at x 25, 330 and 685:
        ' the device list, the device details and the QR area.
        pnlDevicesList.SetBounds(25, 112, 285, 385)
        pnlDevicesList.BackColor = Color.White
        pnlDevicesList.BorderStyle = BorderStyle.FixedSingle
        Me.Controls.Add(pnlDevicesList)

        Dim lblDevicesTitle As New Label()
        lblDevicesTitle.Text = "الأجهزة"
        lblDevicesTitle.Font = New Font("Cairo", 12, FontStyle.Bold)
        lblDevicesTitle.ForeColor = Color.FromArgb(11, 42, 92)
        lblDevicesTitle.TextAlign = ContentAlignment.MiddleRight
        lblDevicesTitle.SetBounds(135, 15, 125, 30)
        pnlDevicesList.Controls.Add(lblDevicesTitle)

        ' The grid is read-only with single full-row selection, and only RefreshDevicesList adds
        ' rows to it. Each row's Tag carries the device id as an Integer, which the selection
        ' handler reads instead of the cell text.
        dgvDevices = New DataGridView()
        dgvDevices.Name = "dgvWhatsAppDevices"
        dgvDevices.SetBounds(20, 58, 243, 260)
        dgvDevices.AllowUserToAddRows = False
        dgvDevices.AllowUserToDeleteRows = False
        dgvDevices.AllowUserToResizeRows = False
        dgvDevices.AllowUserToResizeColumns = False
        dgvDevices.MultiSelect = False
        dgvDevices.ReadOnly = True
        dgvDevices.RowHeadersVisible = False
        dgvDevices.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvDevices.AutoGenerateColumns = False
        dgvDevices.BackgroundColor = Color.White
        dgvDevices.BorderStyle = BorderStyle.None
        dgvDevices.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgvDevices.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        dgvDevices.EnableHeadersVisualStyles = False
        dgvDevices.ScrollBars = ScrollBars.Vertical
        dgvDevices.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(242, 246, 250)
        dgvDevices.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(35, 45, 65)
        dgvDevices.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 8.8F, FontStyle.Bold)
        dgvDevices.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvDevices.DefaultCellStyle.Font = New Font("Cairo", 8.8F)
        dgvDevices.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvDevices.DefaultCellStyle.SelectionBackColor = Color.FromArgb(226, 242, 250)
        dgvDevices.DefaultCellStyle.SelectionForeColor = Color.FromArgb(11, 42, 92)
        dgvDevices.RowTemplate.Height = 32
        dgvDevices.ColumnHeadersHeight = 32

        ' The three column widths, 45 + 120 + 78 = 243, fill the grid's 243-pixel width exactly,
        ' with row headers hidden.
        Dim colPhone As New DataGridViewTextBoxColumn()
        colPhone.Name = "DeviceId"
        colPhone.HeaderText = "رقم"
        colPhone.Width = 45

        Dim colDeviceName As New DataGridViewTextBoxColumn()
        colDeviceName.Name = "DeviceName"
        colDeviceName.HeaderText = "اسم الجهاز"
        colDeviceName.Width = 120

        Dim colStatus As New DataGridViewTextBoxColumn()
        colStatus.Name = "Status"
        colStatus.HeaderText = "الحالة"
        colStatus.Width = 78

        dgvDevices.Columns.Add(colPhone)
        dgvDevices.Columns.Add(colDeviceName)
        dgvDevices.Columns.Add(colStatus)

        ' Selection changes raised while the grid is being refilled are ignored by the handler
        ' through isRefreshing.
        AddHandler dgvDevices.SelectionChanged, AddressOf DgvDevices_SelectionChanged
        pnlDevicesList.Controls.Add(dgvDevices)

        ' Delete, disconnect and add share one row at y 340. They start at x 20, 94 and 168 with
        ' widths 68, 68 and 95, leaving a 6-pixel gap between buttons.
        btnDelete = CreateSmallButton("حذف", Color.FromArgb(205, 55, 55))
        btnDelete.SetBounds(20, 340, 68, 26)
        AddHandler btnDelete.Click, AddressOf BtnDelete_Click
        pnlDevicesList.Controls.Add(btnDelete)

        btnDisconnect = CreateSmallButton("قطع", Color.FromArgb(103, 114, 130))
        btnDisconnect.SetBounds(94, 340, 68, 26)
        AddHandler btnDisconnect.Click, AddressOf BtnDisconnect_Click
        pnlDevicesList.Controls.Add(btnDisconnect)

        btnAddDevice = CreateSmallButton("+ إضافة جهاز", Color.FromArgb(11, 42, 92))
        btnAddDevice.SetBounds(168, 340, 95, 26)
        AddHandler btnAddDevice.Click, AddressOf BtnAddDevice_Click
        pnlDevicesList.Controls.Add(btnAddDevice)

        '-------------------------------------------------
        ' الوسط: بيانات الجهاز
        '-------------------------------------------------

        Dim pnlDeviceInfo As New Panel()
        pnlDeviceInfo.SetBounds(330, 112, 335, 385)
        pnlDeviceInfo.BackColor = Color.White
        pnlDeviceInfo.BorderStyle = BorderStyle.FixedSingle
        Me.Controls.Add(pnlDeviceInfo)

        Dim lblInfoTitle As New Label()
        lblInfoTitle.Text = "بيانات الجهاز"
        lblInfoTitle.Font = New Font("Cairo", 12, FontStyle.Bold)
        lblInfoTitle.ForeColor = Color.FromArgb(11, 42, 92)
        lblInfoTitle.TextAlign = ContentAlignment.MiddleRight
        lblInfoTitle.SetBounds(185, 15, 125, 30)
        pnlDeviceInfo.Controls.Add(lblInfoTitle)

        ' Layout for the seven detail rows: each label sits at x 235 and is 80 wide, to the right
        ' of a 205-wide field at x 20. Rows are 40 pixels apart starting at 58, so the last row
        ' lands at 58 + 6 × 40 = 298, above the buttons at 340.
        Dim fieldX As Integer = 20
        Dim labelX As Integer = 235
        Dim fieldW As Integer = 205
        Dim labelW As Integer = 80
        Dim fieldH As Integer = 28
        Dim topY As Integer = 58
        Dim stepY As Integer = 40

        ' Id, both statuses, phone and account name are read-only and filled only from the
        ' service. Name and description are editable because BtnSave posts them back.
        txtDeviceId = AddDeviceField(pnlDeviceInfo, "رقم الجهاز", fieldX, labelX, topY, fieldW, labelW, fieldH, True)
        topY += stepY
        txtDeviceName = AddDeviceField(pnlDeviceInfo, "اسم الجهاز", fieldX, labelX, topY, fieldW, labelW, fieldH, False)
        topY += stepY
        txtDescription = AddDeviceField(pnlDeviceInfo, "الوصف", fieldX, labelX, topY, fieldW, labelW, fieldH, False)
        topY += stepY
        txtDeviceStatus = AddDeviceField(pnlDeviceInfo, "حالة الجهاز", fieldX, labelX, topY, fieldW, labelW, fieldH, True)
        topY += stepY
        txtChannelStatus = AddDeviceField(pnlDeviceInfo, "قناة", fieldX, labelX, topY, fieldW, labelW, fieldH, True)
        topY += stepY
        txtPhone = AddDeviceField(pnlDeviceInfo, "رقم الجوال", fieldX, labelX, topY, fieldW, labelW, fieldH, True)
        topY += stepY
        txtAccountName = AddDeviceField(pnlDeviceInfo, "الاسم", fieldX, labelX, topY, fieldW, labelW, fieldH, True)

        ' Reconnect, refresh and save share the row at y 340 in the details panel, matching the
        ' list panel's button row.
        btnReconnect = CreateSmallButton("إعادة الربط", Color.FromArgb(225, 145, 0))
        btnReconnect.SetBounds(20, 340, 112, 26)
        AddHandler btnReconnect.Click, AddressOf BtnReconnect_Click
        pnlDeviceInfo.Controls.Add(btnReconnect)

        btnRefresh = CreateSmallButton("تحديث", Color.FromArgb(0, 130, 185))
        btnRefresh.SetBounds(140, 340, 82, 26)
        AddHandler btnRefresh.Click, AddressOf BtnRefresh_Click
        pnlDeviceInfo.Controls.Add(btnRefresh)

        btnSave = CreateSmallButton("حفظ", Color.FromArgb(0, 155, 95))
        btnSave.SetBounds(230, 340, 82, 26)
        AddHandler btnSave.Click, AddressOf BtnSave_Click
        pnlDeviceInfo.Controls.Add(btnSave)

        '-------------------------------------------------
        ' الجهة اليسرى: QR بدون جهة منسدلة
        '-------------------------------------------------

        Dim pnlQr As New Panel()
        pnlQr.SetBounds(685, 112, 300, 385)
        pnlQr.BackColor = Color.White
        pnlQr.BorderStyle = BorderStyle.FixedSingle
        Me.Controls.Add(pnlQr)

        Dim lblQrTitle As New Label()
        lblQrTitle.Text = "ربط الجهاز"
        lblQrTitle.Font = New Font("Cairo", 12, FontStyle.Bold)
        lblQrTitle.ForeColor = Color.FromArgb(11, 42, 92)
        lblQrTitle.TextAlign = ContentAlignment.MiddleCenter
        lblQrTitle.SetBounds(20, 15, 260, 30)
        pnlQr.Controls.Add(lblQrTitle)

        lblQrHint = New Label()
        lblQrHint.Text = "الجهاز مرتبط وجاهز للإرسال"
        lblQrHint.Font = New Font("Cairo", 8.8F)
        lblQrHint.ForeColor = Color.FromArgb(115, 125, 140)
        lblQrHint.TextAlign = ContentAlignment.MiddleCenter
        lblQrHint.SetBounds(15, 50, 270, 25)
        pnlQr.Controls.Add(lblQrHint)

        ' The browser shows either the service's QR page or HTML built by ShowConnected and
        ' ShowDisconnected. Its context menu, shortcuts, scroll bars and drop are all switched
        ' off.
        webQr = New WebBrowser()
        webQr.ScriptErrorsSuppressed = True
        webQr.IsWebBrowserContextMenuEnabled = False
        webQr.WebBrowserShortcutsEnabled = False
        webQr.ScrollBarsEnabled = False
        webQr.AllowWebBrowserDrop = False
        webQr.SetBounds(30, 80, 240, 240)
        pnlQr.Controls.Add(webQr)

        '-------------------------------------------------
        ' انتظار بعد ربط الجهاز
        '-------------------------------------------------

        pnlQrWait = New Panel()
        pnlQrWait.SetBounds(30, 80, 240, 240)
        pnlQrWait.BackColor = Color.White
        pnlQrWait.Visible = False
        pnlQr.Controls.Add(pnlQrWait)

        lblQrWaitTitle = New Label()
        lblQrWaitTitle.Text = "جاري إتمام ربط الجهاز"
        lblQrWaitTitle.Font = New Font("Cairo", 11, FontStyle.Bold)
        lblQrWaitTitle.ForeColor = Color.FromArgb(11, 42, 92)
        lblQrWaitTitle.TextAlign = ContentAlignment.MiddleCenter
        lblQrWaitTitle.SetBounds(15, 78, 210, 34)
        pnlQrWait.Controls.Add(lblQrWaitTitle)

        lblQrWaitDots = New Label()
        lblQrWaitDots.Text = "..."
        lblQrWaitDots.Font = New Font("Segoe UI", 20, FontStyle.Bold)
        lblQrWaitDots.ForeColor = Color.FromArgb(0, 150, 136)
        lblQrWaitDots.TextAlign = ContentAlignment.MiddleCenter
        lblQrWaitDots.SetBounds(15, 116, 210, 42)
        pnlQrWait.Controls.Add(lblQrWaitDots)

        Dim lblQrWaitHint As New Label()
        lblQrWaitHint.Text = "انتظر حتى تظهر حالة الجهاز متصل"
        lblQrWaitHint.Font = New Font("Cairo", 8.5F)
        lblQrWaitHint.ForeColor = Color.FromArgb(115, 125, 140)
        lblQrWaitHint.TextAlign = ContentAlignment.MiddleCenter
        lblQrWaitHint.SetBounds(15, 160, 210, 28)
        pnlQrWait.Controls.Add(lblQrWaitHint)

        ' This only sets the z-order; the panel stays hidden until ShowQrWaiting makes it visible.
        pnlQrWait.BringToFront()

        '-------------------------------------------------
        ' زر الرجوع أسفل اليسار
        '-------------------------------------------------

        btnClose = CreateStandardScreenBackButton("btnBackWhatsAppDevices")
        ' Places the back button 8 pixels in from the bottom-right of the client area. With a 1010
        ' by 570 client size and a 40-pixel button, Left is 962 and Top is 522; the bottom-right
        ' anchor keeps that offset.
        btnClose.Left = ClientSize.Width - btnClose.Width - 8
        btnClose.Top = ClientSize.Height - btnClose.Height - 8
        btnClose.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ' Stops the timer before closing so no tick fires against a closing form; FormClosing
        ' stops it again.
        AddHandler btnClose.Click, Sub()
                                       If tmrStatus IsNot Nothing Then tmrStatus.Stop()
                                       Me.Close()
                                   End Sub
        Me.Controls.Add(btnClose)
        btnClose.BringToFront()

    End Sub


    ''' <summary>
    ''' إنشاء زر رجوع موحد لشاشات النظام.
    ''' </summary>
    Private Function CreateStandardScreenBackButton(buttonName As String) As Button
        ' Creates a 40 by 40 button with the given Name and leaves all styling to
        ' ApplyStandardBackButtonStyle.
        Dim btnBack As New Button()
        btnBack.Name = buttonName
        btnBack.Width = 40
        btnBack.Height = 40

        ApplyStandardBackButtonStyle(btnBack)

        Return btnBack
    End Function

    ''' <summary>
    ''' تنسيق زر الرجوع بشكل احترافي خفيف مع Tooltip واضح.
    ''' </summary>
    Private Sub ApplyStandardBackButtonStyle(btnBack As Button)

        If btnBack Is Nothing Then
            Return
        End If

        ' Text is cleared because the resource image supplies the face. The transparent hover and
        ' pressed colours keep the flat style from painting a background over the image.
        btnBack.Text = ""
        btnBack.Width = 40
        btnBack.Height = 40
        btnBack.BackgroundImage = My.Resources.BackButtonNavy
        btnBack.BackgroundImageLayout = ImageLayout.Zoom
        btnBack.FlatStyle = FlatStyle.Flat
        btnBack.FlatAppearance.BorderSize = 0
        btnBack.FlatAppearance.MouseOverBackColor = Color.Transparent
        btnBack.FlatAppearance.MouseDownBackColor = Color.Transparent
        btnBack.BackColor = Color.Transparent
        btnBack.UseVisualStyleBackColor = False
        btnBack.Cursor = Cursors.Hand
        btnBack.TabStop = False

        EnsureBackButtonToolTip()
        backButtonToolTip.SetToolTip(btnBack, "الرجوع للشاشة السابقة")

        ' Removing the four handlers before adding them means that calling this method twice on
        ' one button leaves one set of handlers rather than two.
        RemoveHandler btnBack.MouseEnter, AddressOf StandardBackButton_MouseEnter
        RemoveHandler btnBack.MouseLeave, AddressOf StandardBackButton_MouseLeave
        RemoveHandler btnBack.MouseDown, AddressOf StandardBackButton_MouseDown
        RemoveHandler btnBack.MouseUp, AddressOf StandardBackButton_MouseUp

        AddHandler btnBack.MouseEnter, AddressOf StandardBackButton_MouseEnter
        AddHandler btnBack.MouseLeave, AddressOf StandardBackButton_MouseLeave
        AddHandler btnBack.MouseDown, AddressOf StandardBackButton_MouseDown
        AddHandler btnBack.MouseUp, AddressOf StandardBackButton_MouseUp

    End Sub

    ''' <summary>
    ''' نظام Tooltip واحد. يمتلكه هذا المكوّن ولا يُنشئ Tooltip جديد كل مرة.
    ''' </summary>
    Private backButtonToolTip As ToolTip = Nothing

    ''' <summary>
    ''' Creates the shared ToolTip on first use, with a 250 ms initial delay and a 4-second display
    ''' time. Later calls keep that instance, so every back button styled here uses the same
    ''' tooltip.
    ''' </summary>
    Private Sub EnsureBackButtonToolTip()

        If backButtonToolTip Is Nothing Then
            backButtonToolTip = New ToolTip()
            backButtonToolTip.InitialDelay = 250
            backButtonToolTip.ReshowDelay = 100
            backButtonToolTip.AutoPopDelay = 4000
            backButtonToolTip.ShowAlways = True
            backButtonToolTip.IsBalloon = False
            backButtonToolTip.ToolTipTitle = "رجوع"
            backButtonToolTip.ToolTipIcon = ToolTipIcon.Info
        End If

    End Sub

    ''' <summary>
    ''' Holds each back button's unenlarged bounds while the pointer is over it. An entry is added
    ''' or refreshed on MouseEnter and removed on MouseLeave.
    ''' </summary>
    Private ReadOnly backButtonNormalBounds As New Dictionary(Of Button, Rectangle)()

    ''' <summary>
    ''' On hover, records the current bounds and grows the button by 2 pixels on every side. For
    ''' example, a 40 by 40 button at 962, 522 becomes 44 by 44 at 960, 520. BringToFront keeps the
    ''' enlarged edge from being drawn under neighbouring controls.
    ''' </summary>
    Private Sub StandardBackButton_MouseEnter(sender As Object, e As EventArgs)

        Dim btn As Button = TryCast(sender, Button)

        If btn IsNot Nothing Then

            ' An existing entry is overwritten rather than added, because Dictionary.Add throws on
            ' a duplicate key.
            If backButtonNormalBounds.ContainsKey(btn) Then
                backButtonNormalBounds(btn) = btn.Bounds
            Else
                backButtonNormalBounds.Add(btn, btn.Bounds)
            End If

            Dim normalBounds As Rectangle = backButtonNormalBounds(btn)
            btn.Bounds = New Rectangle(normalBounds.Left - 2, normalBounds.Top - 2, normalBounds.Width + 4, normalBounds.Height + 4)
            btn.BringToFront()

        End If

    End Sub

    Private Sub StandardBackButton_MouseLeave(sender As Object, e As EventArgs)

        Dim btn As Button = TryCast(sender, Button)

        If btn IsNot Nothing Then
            RestoreStandardBackButtonBounds(btn)
        End If

    End Sub

    ''' <summary>
    ''' Pressing returns the button to its recorded size, giving a pressed look. MouseUp re-enlarges
    ''' it from the same record, so the stored bounds do not drift between presses.
    ''' </summary>
    Private Sub StandardBackButton_MouseDown(sender As Object, e As MouseEventArgs)

        Dim btn As Button = TryCast(sender, Button)

        If btn IsNot Nothing AndAlso backButtonNormalBounds.ContainsKey(btn) Then
            btn.Bounds = backButtonNormalBounds(btn)
        End If

    End Sub

    Private Sub StandardBackButton_MouseUp(sender As Object, e As MouseEventArgs)

        Dim btn As Button = TryCast(sender, Button)

        If btn IsNot Nothing AndAlso backButtonNormalBounds.ContainsKey(btn) Then
            Dim normalBounds As Rectangle = backButtonNormalBounds(btn)
            btn.Bounds = New Rectangle(normalBounds.Left - 2, normalBounds.Top - 2, normalBounds.Width + 4, normalBounds.Height + 4)
        End If

    End Sub

    ''' <summary>
    ''' Restores the recorded bounds and drops the entry, so the next MouseEnter records fresh
    ''' bounds; a button with no entry is left untouched.
    ''' </summary>
    Private Sub RestoreStandardBackButtonBounds(btnBack As Button)

        If btnBack IsNot Nothing AndAlso backButtonNormalBounds.ContainsKey(btnBack) Then
            btnBack.Bounds = backButtonNormalBounds(btnBack)
            backButtonNormalBounds.Remove(btnBack)
        End If

    End Sub

    ''' <summary>
    ''' Builds the flat, white-text action buttons used in the list and detail panels; callers set
    ''' bounds and click handlers.
    ''' </summary>
    Private Function CreateSmallButton(text As String, backColor As Color) As Button
        Dim btn As New Button() With {
            .Text = text,
            .Font = New Font("Cairo", 8.5F, FontStyle.Bold),
            .BackColor = backColor,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        btn.FlatAppearance.BorderSize = 0
        btn.Cursor = Cursors.Hand
        btn.TextAlign = ContentAlignment.MiddleCenter
        btn.UseVisualStyleBackColor = False
        Return btn
    End Function

    ''' <summary>
    ''' Adds a label and a text box on the same row of parent and returns only the text box; the
    ''' label is not kept because its text never changes. Read-only fields get a light grey
    ''' background so they can be told apart from the editable ones.
    ''' </summary>
    Private Function AddDeviceField(
        parent As Control,
        title As String,
        fieldX As Integer,
        labelX As Integer,
        top As Integer,
        fieldW As Integer,
        labelW As Integer,
        fieldH As Integer,
        readOnlyValue As Boolean
    ) As TextBox

        Dim lbl As New Label()
        lbl.Text = title
        lbl.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
        lbl.ForeColor = Color.FromArgb(50, 60, 75)
        lbl.TextAlign = ContentAlignment.MiddleRight
        lbl.RightToLeft = RightToLeft.Yes
        lbl.SetBounds(labelX, top, labelW, fieldH)
        parent.Controls.Add(lbl)

        Dim txt As New TextBox()
        txt.Font = New Font("Cairo", 8.7F)
        txt.RightToLeft = RightToLeft.Yes
        txt.TextAlign = HorizontalAlignment.Center
        txt.BorderStyle = BorderStyle.FixedSingle
        txt.ReadOnly = readOnlyValue
        txt.SetBounds(fieldX, top + 1, fieldW, fieldH)

        If readOnlyValue Then
            txt.BackColor = Color.FromArgb(246, 248, 251)
        Else
            txt.BackColor = Color.White
        End If

        parent.Controls.Add(txt)

        Return txt

    End Function

#End Region

#Region "Form Events"

    ''' <summary>
    ''' عرض الشاشة وتحميل البيانات.
    ''' </summary>
    Private Sub FrmWhatsAppDevice_Shown(sender As Object, e As EventArgs)

        ' Starts the first list load, then the timer. RefreshDevicesList is Async Sub, so the
        ' timer starts as soon as the request is under way rather than after the grid is filled.
        RefreshDevicesList(True)
        tmrStatus.Start()

    End Sub

    ''' <summary>
    ''' عند اختيار جهاز من القائمة اليمنى.
    ''' </summary>
    Private Sub DgvDevices_SelectionChanged(sender As Object, e As EventArgs)

        ' Grid refills change the current row repeatedly. Skipping while isRefreshing leaves
        ' RefreshDevicesList to make the single status request itself.
        If isRefreshing Then Return
        If dgvDevices.CurrentRow Is Nothing OrElse dgvDevices.CurrentRow.Tag Is Nothing Then Return

        selectedDeviceId = Convert.ToInt32(dgvDevices.CurrentRow.Tag)
        ' Clearing qrWasRequired stops the previous device's QR progress from turning this
        ' device's disconnected status into the waiting panel.
        qrWasRequired = False
        RefreshSelectedDevice()

    End Sub

    ''' <summary>
    ''' إضافة جهاز جديد عبر اسم يقترحه النظام ويقبل التعديل.
    ''' </summary>
    Private Sub BtnAddDevice_Click(sender As Object, e As EventArgs)

        Try
            ' Suggests a name numbered one past the current row count, so with 2 devices listed
            ' the default ends in 3. The number is only a suggestion and may repeat an existing
            ' name.
            Dim suggestedName As String = "جهاز واتساب " & (dgvDevices.Rows.Count + 1).ToString()
            Dim deviceName As String = ShowAddDeviceDialog(suggestedName)

            ' The dialog returns an empty string on cancel and on its X button, and its Add button
            ' refuses a blank name, so an empty result here means the user backed out.
            If deviceName = "" Then Return

            ' The description is fixed text; only the name comes from the user, passed through
            ' JsonEscape so quotes, backslashes and line breaks in it are escaped.
            Dim body As String = "{""name"":""" & JsonEscape(deviceName) & """,""description"":""جهاز واتساب المدرسة""}"
            Dim response As String = HttpPost(ServiceUrl & "/api/devices/new", body)

            ' Success is detected by searching the raw reply for the exact text "success":true, so
            ' a reply that puts spaces around the colon counts as a failure.
            If response.IndexOf("""success"":true", StringComparison.OrdinalIgnoreCase) < 0 Then
                AppMsg.Error("تعذر إضافة جهاز واتساب.")
                Return
            End If

            ' The new id is read with a digits-only pattern. If it parses, the new device becomes
            ' the selection, so the list reload below keeps it selected; otherwise the previous
            ' selection stays.
            Dim deviceIdText As String = ReadJsonNumber(response, "deviceId")
            Dim newDeviceId As Integer = 0

            If Integer.TryParse(deviceIdText, newDeviceId) Then
                selectedDeviceId = newDeviceId
                qrWasRequired = False
            End If

            ' RefreshDevicesList returns to this method at its first Await, so the list reload and
            ' the status request below run independently. DoEvents and the 500 ms sleep run on the
            ' UI thread before that status request. If a poll is already in flight,
            ' RefreshSelectedDevice returns at once through isStatusPolling.
            RefreshDevicesList(True)
            Application.DoEvents()

            System.Threading.Thread.Sleep(500)
            RefreshSelectedDevice()

        Catch ex As Exception
            AppMsg.Error("تعذر إضافة الجهاز: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' قطع اتصال الجهاز الظاهر في بيانات الجهاز، وليس من القائمة اليمنى.
    ''' </summary>
    Private Sub BtnDisconnect_Click(sender As Object, e As EventArgs)

        ' Acts on selectedDeviceId, the device shown in the details panel, not on whichever grid
        ' row might be highlighted.
        If selectedDeviceId <= 0 Then
            AppMsg.Warning("اختر جهاز واتساب أولاً.")
            Return
        End If

        Dim confirmed As Boolean = ShowZenletraConfirm(
            "تأكيد قطع الاتصال",
            "هل تريد قطع اتصال جهاز واتساب المحدد؟" & vbCrLf &
            "سيحتاج إلى مسح QR عند ربطه مرة أخرى."
        )

        If Not confirmed Then Return

        Try
            ' Setting the operation flag blocks both refreshes, incrementing the counter
            ' invalidates any status reply already in flight, and stopping the timer halts
            ' polling. All three happen before the request, so no poll overwrites the panel during
            ' the logout. Finally clears the flag and restarts the timer on every path.
            isDeviceOperation = True
            deviceOperationCount += 1

            If tmrStatus IsNot Nothing Then
                tmrStatus.Stop()
            End If

            ' The POST runs on the UI thread with a 5-second timeout, so the form does not respond
            ' until the service replies or the request times out.
            Dim response As String = HttpPost(ServiceUrl & "/api/devices/" & selectedDeviceId.ToString() & "/logout", "{}")

            If response.IndexOf("""success"":true", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' The flag is cleared before refreshing because both refresh methods return at
                ' once while it is set. The status request started here captures the
                ' already-incremented counter, so its reply is not discarded.
                isDeviceOperation = False
                qrWasRequired = False
                RefreshDevicesList(True)
                RefreshSelectedDevice()
                AppMsg.Success("تم قطع اتصال جهاز واتساب.")
            Else
                AppMsg.Error("تعذر قطع اتصال الجهاز.")
            End If
        Catch ex As Exception
            AppMsg.Error("تعذر قطع الاتصال: " & ex.Message)
        Finally
            isDeviceOperation = False

            ' If the form closed while the request was pending, the timer is left stopped.
            If tmrStatus IsNot Nothing AndAlso Not Me.IsDisposed AndAlso Not Me.Disposing Then
                tmrStatus.Start()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' حذف جهاز واتساب المحدد بشكل نهائي.
    ''' </summary>
    Private Sub BtnDelete_Click(sender As Object, e As EventArgs)

        If selectedDeviceId <= 0 Then
            AppMsg.Warning("اختر جهاز واتساب أولاً.")
            Return
        End If

        Dim confirmed As Boolean = ShowZenletraConfirm(
            "تأكيد الحذف",
            "هل تريد حذف جهاز واتساب المحدد نهائيًا؟" & vbCrLf &
            "سيتم حذف جلسة الربط الخاصة بهذا الجهاز."
        )

        If Not confirmed Then Return

        Try
            isDeviceOperation = True
            deviceOperationCount += 1

            If tmrStatus IsNot Nothing Then
                tmrStatus.Stop()
            End If

            Dim url As String = ServiceUrl & "/api/devices/" & selectedDeviceId.ToString()
            Dim response As String = HttpDelete(url)

            If response.IndexOf("""success"":true", StringComparison.OrdinalIgnoreCase) >= 0 Then

                ' Clearing the selection and reloading with keepSelection False makes the list
                ' select its first remaining row, or show the no-device state when none remain.
                selectedDeviceId = 0
                isDeviceOperation = False
                RefreshDevicesList(False)

                AppMsg.Success("تم حذف جهاز واتساب بنجاح.")

            Else

                AppMsg.Error("تعذر حذف جهاز واتساب.")

            End If

        Catch ex As Net.WebException

            ' HttpWebRequest throws WebException for error status codes, so the body the service
            ' sent is read to show its own message. Any failure while reading that body falls back
            ' to the exception text.
            Dim details As String = ex.Message

            Try
                If Not ex.Response Is Nothing Then
                    Using r As New IO.StreamReader(ex.Response.GetResponseStream(), System.Text.Encoding.UTF8)
                        details = r.ReadToEnd()
                    End Using
                End If
            Catch
            End Try

            AppMsg.Error("فشل حذف الجهاز:" & vbCrLf & details)

        Catch ex As Exception

            AppMsg.Error("فشل حذف الجهاز:" & vbCrLf & ex.Message)

        Finally

            isDeviceOperation = False

            If tmrStatus IsNot Nothing AndAlso Not Me.IsDisposed AndAlso Not Me.Disposing Then
                tmrStatus.Start()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' إعادة ربط جهاز واتساب المحدد عبر إنشاء QR جديد.
    ''' </summary>
    Private Sub BtnReconnect_Click(sender As Object, e As EventArgs)

        If selectedDeviceId <= 0 Then
            AppMsg.Warning("اختر جهاز واتساب أولاً.")
            Return
        End If

        Try
            isDeviceOperation = True
            deviceOperationCount += 1

            If tmrStatus IsNot Nothing Then
                tmrStatus.Stop()
            End If

            Dim response As String = HttpPost(ServiceUrl & "/api/devices/" & selectedDeviceId.ToString() & "/reconnect", "{}")

            ' On success the panel switches to a preparing state at once, without waiting for a
            ' poll. qrWasRequired is set so that a later status which is neither connected nor
            ' qr-required shows the waiting panel.
            If response.IndexOf("""success"":true", StringComparison.OrdinalIgnoreCase) >= 0 Then
                qrWasRequired = True
                txtDeviceStatus.Text = "جاري تجهيز QR"
                txtChannelStatus.Text = "بانتظار QR"
                lblMainStatus.Text = "● جاري تجهيز رمز QR لإعادة الربط..."
                lblMainStatus.ForeColor = Color.FromArgb(225, 145, 0)
                btnDisconnect.Enabled = False
                btnReconnect.Enabled = True
                lblQrHint.Text = "جاري تجهيز رمز QR..."
                HideQrWaiting()
                If webQr IsNot Nothing AndAlso Not webQr.IsDisposed Then
                    webQr.ScrollBarsEnabled = False
                    ' Resetting lastRenderedQrDevice and appending the current tick count as t
                    ' gives the browser a URL it has not loaded before, so a fresh QR page is
                    ' fetched even for a device whose QR page was shown earlier. Because the
                    ' marker stays -1, the next qr-required poll navigates once more to the plain
                    ' URL and then records the device.
                    lastRenderedQrDevice = -1
                    webQr.Navigate(ServiceUrl & "/qr?deviceId=" & selectedDeviceId.ToString() & "&t=" & DateTime.Now.Ticks.ToString())
                    webQr.Visible = True
                    webQr.BringToFront()
                End If
                ' The interval is set back to 15 seconds and the timer restarted in the success
                ' path. The Finally below starts it only while it is still stopped, which covers
                ' the failure paths.
                If tmrStatus IsNot Nothing Then
                    tmrStatus.Interval = 15000
                    tmrStatus.Start()
                End If
            Else
                AppMsg.Error("تعذر بدء إعادة ربط الجهاز.")
            End If

        Catch ex As Exception
            AppMsg.Error("تعذر إعادة ربط الجهاز: " & ex.Message)

        Finally
            isDeviceOperation = False

            If tmrStatus IsNot Nothing AndAlso Not Me.IsDisposed AndAlso Not Me.Disposing AndAlso Not tmrStatus.Enabled Then
                tmrStatus.Start()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' حفظ بيانات الجهاز.
    ''' </summary>
    Private Sub BtnSave_Click(sender As Object, e As EventArgs)

        ' Saving needs a selected device and a non-blank name; the description may be empty. Both
        ' values are trimmed before sending.
        If selectedDeviceId <= 0 Then Return

        Dim deviceName As String = txtDeviceName.Text.Trim()
        Dim deviceDescription As String = txtDescription.Text.Trim()

        If deviceName = "" Then
            AppMsg.Warning("أدخل اسم الجهاز.")
            Return
        End If

        Try
            Dim body As String = "{""name"":""" & JsonEscape(deviceName) & """,""description"":""" & JsonEscape(deviceDescription) & """}"
            Dim response As String = HttpPost(ServiceUrl & "/api/devices/" & selectedDeviceId.ToString() & "/info", body)

            If response.IndexOf("""success"":true", StringComparison.OrdinalIgnoreCase) >= 0 Then
                AppMsg.Success("تم حفظ بيانات الجهاز.")
                ' The list is reloaded with the selection kept so the grid shows the new name;
                ' that reload also requests the device's status again.
                RefreshDevicesList(True)
            Else
                AppMsg.Error("تعذر حفظ بيانات الجهاز.")
            End If

        Catch ex As Exception
            AppMsg.Error("تعذر حفظ بيانات الجهاز: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' تحديث يدوي للقائمة والبيانات.
    ''' </summary>
    Private Sub BtnRefresh_Click(sender As Object, e As EventArgs)
        ' Reloads the list and, through it, the selected device's status. It does nothing while
        ' another list load or a device operation is running.
        RefreshDevicesList(True)
    End Sub

    ''' <summary>
    ''' إغلاق الشاشة.
    ''' </summary>
    Private Sub BtnClose_Click(sender As Object, e As EventArgs)
        ' Stops polling before Close, matching what the back button's handler does.
        If tmrStatus IsNot Nothing Then tmrStatus.Stop()
        Me.Close()
    End Sub

    ''' <summary>
    ''' تنظيف المؤقت عند إغلاق الشاشة.
    ''' </summary>
    Private Sub FrmWhatsAppDevice_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Stops the timer as the form closes, so no tick starts a request for a closing form.
        If tmrStatus IsNot Nothing Then tmrStatus.Stop()
    End Sub

    ''' <summary>
    ''' تحديث الحالة كل 15 ثانية بدون لمس الأجهزة الأخرى.
    ''' </summary>
    Private Sub tmrStatus_Tick(sender As Object, e As EventArgs) Handles tmrStatus.Tick

        ' A tick that still arrives after disposal stops the timer and exits without touching any
        ' control.
        If Me.IsDisposed OrElse Me.Disposing Then
            If tmrStatus IsNot Nothing Then
                tmrStatus.Stop()
            End If
            Return
        End If

        ' Skips the tick while any refresh or device operation is running, or when no device is
        ' selected, rather than queueing a second request.
        If isRefreshing OrElse isStatusPolling OrElse isDeviceOperation OrElse selectedDeviceId <= 0 Then
            Return
        End If

        RefreshSelectedDevice()

    End Sub

#End Region

#Region "QR / Status Render"

    ''' <summary>
    ''' عرض شاشة انتظار بعد ربط الجهاز بدون إظهار QR.
    ''' </summary>
    Private Sub ShowQrWaiting()

        If pnlQrWait Is Nothing Then
            Return
        End If

        ' Cycles the dots on each call: a waitDotsStep of 3 becomes 4, wraps to 1 and shows one
        ' dot. The panel is then shown above the browser.
        waitDotsStep += 1

        If waitDotsStep > 3 Then
            waitDotsStep = 1
        End If

        Select Case waitDotsStep
            Case 1
                lblQrWaitDots.Text = "●"
            Case 2
                lblQrWaitDots.Text = "● ●"
            Case Else
                lblQrWaitDots.Text = "● ● ●"
        End Select

        pnlQrWait.Visible = True
        pnlQrWait.BringToFront()

    End Sub
    ''' <summary>
    ''' إخفاء شاشة انتظار QR.
    ''' </summary>
    Private Sub HideQrWaiting()

        ' Hides the waiting panel and lifts the browser back on top, since the two occupy the same
        ' bounds.
        If pnlQrWait IsNot Nothing Then
            pnlQrWait.Visible = False

            If webQr IsNot Nothing AndAlso Not webQr.IsDisposed Then
                webQr.BringToFront()
            End If
        End If

    End Sub

    ''' <summary>
    ''' تحميل صفحة QR داخل WebBrowser دون إعادة تحميلها بشكل متكرر.
    ''' </summary>
    Private Sub ShowQr()

        ' Always switches the hint to the linking instructions, then navigates to the selected
        ' device's QR page. Navigation is skipped when that device's page is already loaded, so
        ' polling does not reload it every 15 seconds. Errors from Navigate are ignored.
        If webQr IsNot Nothing AndAlso Not webQr.IsDisposed Then
            lblQrHint.Text = "واتساب ← الأجهزة المرتبطة ← ربط جهاز"
            HideQrWaiting()
            webQr.ScrollBarsEnabled = False
            webQr.BringToFront()

            Try
                If lastRenderedQrDevice = selectedDeviceId Then Return

                lastRenderedQrDevice = selectedDeviceId
                webQr.Navigate(ServiceUrl & "/qr?deviceId=" & selectedDeviceId.ToString())
            Catch
            End Try
        End If

    End Sub

    ''' <summary>
    ''' عرض حالة متصل.
    ''' </summary>
    Private Sub ShowConnected()

        ' Clearing lastRenderedQrDevice makes a later qr-required state reload the QR page instead
        ' of assuming it is still shown. The phone shown on the card comes from txtPhone, which
        ' RefreshSelectedDevice fills before calling this, and is HTML-encoded before being
        ' inserted.
        lastRenderedQrDevice = -1

        If webQr IsNot Nothing AndAlso Not webQr.IsDisposed Then
            lblQrHint.Text = "الجهاز مرتبط وجاهز للإرسال"
            HideQrWaiting()
            webQr.ScrollBarsEnabled = False
            webQr.BringToFront()

            Dim html As String = "<html><head><meta charset='utf-8'><style>" &
                                  "html,body{margin:0;padding:0;overflow:hidden;background:#ffffff;font-family:Segoe UI,Arial;text-align:center;}" &
                                  "</style></head><body><div style='padding-top:35px;'>" &
                                  "<div style='width:86px;height:86px;line-height:86px;margin:0 auto;border-radius:50%;background:#edf9f5;color:#009669;font-size:58px;'>✓</div>" &
                                  "<div style='font-size:20px;font-weight:bold;color:#092A5C;margin-top:18px;'>WhatsApp Connected</div>" &
                                  "<div style='font-size:15px;color:#009669;margin-top:12px;'>" & HtmlEncode(txtPhone.Text) & "</div>" &
                                  "<div style='font-size:13px;color:#7A8697;margin-top:10px;'>الجهاز جاهز للإرسال</div>" &
                                  "</div></body></html>"

            Try
                webQr.DocumentText = html
            Catch
            End Try
        End If

    End Sub

    ''' <summary>
    ''' عرض حالة غير متصل ونص مناسب.
    ''' </summary>
    Private Sub ShowDisconnected(status As String)

        ' The same marker reset as ShowConnected. The card shows the translated status,
        ' HTML-encoded; for an unknown status TranslateStatus returns the value unchanged.
        lastRenderedQrDevice = -1

        If webQr IsNot Nothing AndAlso Not webQr.IsDisposed Then
            lblQrHint.Text = "اضغط إعادة الربط لإظهار QR جديد"
            HideQrWaiting()
            webQr.ScrollBarsEnabled = False
            webQr.BringToFront()

            Dim arabicStatus As String = TranslateStatus(status)
            Dim html As String = "<html><head><meta charset='utf-8'><style>" &
                                  "html,body{margin:0;padding:0;overflow:hidden;background:#ffffff;font-family:Segoe UI,Arial;text-align:center;}" &
                                  "</style></head><body><div style='padding-top:42px;'>" &
                                  "<div style='font-size:52px;color:#D64545;'>×</div>" &
                                  "<div style='font-size:19px;font-weight:bold;color:#092A5C;margin-top:12px;'>WhatsApp Disconnected</div>" &
                                  "<div style='font-size:13px;color:#7A8697;margin-top:14px;'>" & HtmlEncode(arabicStatus) & "</div>" &
                                  "</div></body></html>"

            Try
                webQr.DocumentText = html
            Catch
            End Try
        End If

    End Sub

    ''' <summary>
    ''' عرض حالة لا توجد أجهزة.
    ''' </summary>
    Private Sub ShowNoDevice()

        ' Resets only the header label and the browser; the grid is already empty and the caller
        ' clears the detail fields.
        lblMainStatus.Text = "لا توجد أجهزة واتساب"
        lblMainStatus.ForeColor = Color.Gray

        If webQr IsNot Nothing AndAlso Not webQr.IsDisposed Then
            webQr.Navigate("about:blank")
        End If

    End Sub

    ''' <summary>
    ''' مسح حقول بيانات الجهاز.
    ''' </summary>
    Private Sub ClearDeviceFields()
        ' Empties all seven detail text boxes; RefreshDevicesList calls this when the service
        ' reports no devices.
        txtDeviceId.Text = ""
        txtDeviceName.Text = ""
        txtDescription.Text = ""
        txtDeviceStatus.Text = ""
        txtChannelStatus.Text = ""
        txtPhone.Text = ""
        txtAccountName.Text = ""
    End Sub

#End Region

#Region "HTTP Helpers"

    Private Function HttpGet(url As String) As String

        ' Synchronous GET with 3.5-second connect and read timeouts, returning the body decoded as
        ' UTF-8. A failed connection or an error status throws, and callers catch it. The refresh
        ' methods call it through Task.Run so the wait happens off the UI thread.
        Dim req As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)
        req.Method = "GET"
        req.Timeout = 3500
        req.ReadWriteTimeout = 3500

        Using resp As System.Net.HttpWebResponse = CType(req.GetResponse(), System.Net.HttpWebResponse)
            Using sr As New IO.StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                Return sr.ReadToEnd()
            End Using
        End Using

    End Function

    Private Function HttpPost(url As String, body As String) As String

        ' The body is encoded to UTF-8 first so ContentLength is a byte count, not a character
        ' count: an Arabic name of 4 letters is 8 bytes. Timeouts are 5 seconds, and an error
        ' status throws WebException.
        Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(body)

        Dim req As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)
        req.Method = "POST"
        req.ContentType = "application/json; charset=utf-8"
        req.ContentLength = data.Length
        req.Timeout = 5000
        req.ReadWriteTimeout = 5000

        Using stream As IO.Stream = req.GetRequestStream()
            stream.Write(data, 0, data.Length)
        End Using

        Using resp As System.Net.HttpWebResponse = CType(req.GetResponse(), System.Net.HttpWebResponse)
            Using sr As New IO.StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                Return sr.ReadToEnd()
            End Using
        End Using

    End Function

    ''' <summary>
    ''' تنفيذ طلب DELETE إلى خدمة واتساب.
    ''' </summary>
    Private Function HttpDelete(url As String) As String

        ' DELETE with no body and 5-second timeouts. An error status throws WebException, whose
        ' response body BtnDelete_Click reads for its message.
        Dim req As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)
        req.Method = "DELETE"
        req.Timeout = 5000
        req.ReadWriteTimeout = 5000

        Using resp As System.Net.HttpWebResponse = CType(req.GetResponse(), System.Net.HttpWebResponse)
            Using sr As New IO.StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                Return sr.ReadToEnd()
            End Using
        End Using

    End Function

#End Region

#Region "JSON Helpers"

    Private Function ExtractDeviceObjects(json As String) As List(Of String)

        ' Returns each top-level object of the devices array as its own JSON substring, scanning
        ' from just after the exact text "devices":[. Quotes and backslash escapes are tracked so
        ' braces inside strings are ignored, and depth keeps nested objects inside their parent.
        ' Example: {"devices":[{"id":1,"name":"a}"},{"id":2}]} yields {"id":1,"name":"a}"} and
        ' {"id":2}. A missing marker or empty input gives an empty list.
        Dim result As New List(Of String)
        If String.IsNullOrWhiteSpace(json) Then Return result

        Dim marker As String = """devices"":["
        Dim start As Integer = json.IndexOf(marker, StringComparison.OrdinalIgnoreCase)
        If start < 0 Then Return result

        start = start + marker.Length

        Dim depth As Integer = 0
        Dim inString As Boolean = False
        Dim escape As Boolean = False
        Dim objStart As Integer = -1

        For i As Integer = start To json.Length - 1
            Dim ch As Char = json(i)

            If inString Then
                If escape Then
                    escape = False
                ElseIf ch = "\"c Then
                    escape = True
                ElseIf ch = """"c Then
                    inString = False
                End If
            Else
                If ch = """"c Then
                    inString = True
                ElseIf ch = "{"c Then
                    ' objStart is recorded only when a brace opens at depth 0, so only the
                    ' outermost object boundaries are cut out.
                    If depth = 0 Then objStart = i
                    depth += 1
                ElseIf ch = "}"c Then
                    depth -= 1
                    If depth = 0 AndAlso objStart >= 0 Then
                        result.Add(json.Substring(objStart, i - objStart + 1))
                        objStart = -1
                    End If
                ElseIf ch = "]"c AndAlso depth = 0 Then
                    Exit For
                End If
            End If
        Next

        Return result

    End Function

    Private Function ExtractObject(json As String, key As String) As String

        ' Finds the first "key": anywhere in the text, case-insensitively, skips whitespace and
        ' returns the balanced {...} that follows. Example: {"device":{"id":3}} with key device
        ' gives {"id":3}. The result is empty if the key is absent, its value is not an object, or
        ' the braces never balance.
        Dim marker As String = """" & key & """:"
        Dim idx As Integer = json.IndexOf(marker, StringComparison.OrdinalIgnoreCase)
        If idx < 0 Then Return ""

        idx += marker.Length
        While idx < json.Length AndAlso Char.IsWhiteSpace(json(idx))
            idx += 1
        End While

        If idx >= json.Length OrElse json(idx) <> "{"c Then Return ""

        Dim start As Integer = idx
        Dim depth As Integer = 0
        Dim inString As Boolean = False
        Dim escape As Boolean = False

        For i As Integer = idx To json.Length - 1
            Dim ch As Char = json(i)

            If inString Then
                If escape Then
                    escape = False
                ElseIf ch = "\"c Then
                    escape = True
                ElseIf ch = """"c Then
                    inString = False
                End If
            Else
                If ch = """"c Then
                    inString = True
                ElseIf ch = "{"c Then
                    depth += 1
                ElseIf ch = "}"c Then
                    depth -= 1
                    If depth = 0 Then
                        ' The scan starts on the opening brace itself, so depth returns to 0
                        ' exactly at its matching closing brace.
                        Return json.Substring(start, i - start + 1)
                    End If
                End If
            End If
        Next

        Return ""

    End Function

    Private Function ReadJsonString(json As String, key As String) As String

        ' Returns the decoded string value of the first "key": found anywhere in json, even inside
        ' a nested object. For {"name":"A\"B"} with key name the result is A"B. An absent key, a
        ' non-string value or empty input gives an empty string, never Nothing.
        If String.IsNullOrEmpty(json) Then Return ""

        Dim marker As String = """" & key & """:"
        Dim idx As Integer = json.IndexOf(marker, StringComparison.OrdinalIgnoreCase)
        If idx < 0 Then Return ""

        idx = idx + marker.Length
        While idx < json.Length AndAlso Char.IsWhiteSpace(json(idx))
            idx += 1
        End While

        If idx >= json.Length Then Return ""
        If json(idx) <> """"c Then Return ""

        idx += 1
        Dim sb As New System.Text.StringBuilder()
        Dim escape As Boolean = False

        While idx < json.Length
            Dim ch As Char = json(idx)

            ' \" \\ \n \r \t and \uXXXX are decoded. Any other escaped character is added as itself, so
            ' \/ becomes /.
            If escape Then
                If ch = """"c Then
                    sb.Append(""""c)
                ElseIf ch = "\"c Then
                    sb.Append("\"c)
                ElseIf ch = "n"c Then
                    sb.Append(vbLf)
                ElseIf ch = "r"c Then
                    sb.Append(vbCr)
                ElseIf ch = "t"c Then
                    sb.Append(vbTab)
                ElseIf ch = "u"c AndAlso idx + 4 < json.Length Then
                    sb.Append(ChrW(Convert.ToInt32(json.Substring(idx + 1, 4), 16)))
                    idx += 4
                Else
                    sb.Append(ch)
                End If
                escape = False
            Else
                If ch = "\"c Then
                    escape = True
                ElseIf ch = """"c Then
                    ' An unescaped quote ends the value; if no closing quote is found, everything
                    ' to the end of the text is returned.
                    Exit While
                Else
                    sb.Append(ch)
                End If
            End If

            idx += 1
        End While

        Return sb.ToString()

    End Function

    Private Function ReadJsonNumber(json As String, key As String) As String

        If String.IsNullOrEmpty(json) Then Return ""

        ' Matches the quoted key, optional spaces, a colon and a run of digits, returning the
        ' digits as text, so "id" : 12 gives 12. The leading quote in the pattern stops key id
        ' from matching inside "deviceId". Only unsigned integers match: a negative, decimal or
        ' quoted value gives an empty string.
        Dim pattern As String = """" & System.Text.RegularExpressions.Regex.Escape(key) & """\s*:\s*(\d+)"
        Dim match = System.Text.RegularExpressions.Regex.Match(json, pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        If match.Success Then Return match.Groups(1).Value
        Return ""

    End Function

    Private Function JsonEscape(value As String) As String
        If value Is Nothing Then Return ""
        ' Backslashes are doubled first so the backslashes added for quotes are not doubled again.
        ' CRLF is replaced before lone CR and LF, so one line break becomes a single \n rather
        ' than two. Nothing gives an empty string.
        Return value.Replace("\", "\\").Replace("""", "\""").Replace(vbCrLf, "\n").Replace(vbCr, "\n").Replace(vbLf, "\n")
    End Function

#End Region

#Region "Inline Dialogs"

    ''' <summary>
    ''' نافذة احترافية لإضافة جهاز واتساب جديد.
    ''' تُرجع اسم الجهاز بعد موافقة المستخدم، أو سلسلة فارغة عند الإلغاء.
    ''' </summary>
    Private Function ShowAddDeviceDialog(suggestedName As String) As String

        ' resultName stays empty unless Add is clicked with a non-blank name. The click lambdas
        ' write to it and close the form, and it is read after ShowDialog returns and the Using
        ' block has disposed the form.
        Dim resultName As String = ""

        Using frm As New Form()
            frm.Text = ""
            frm.StartPosition = FormStartPosition.CenterParent
            frm.FormBorderStyle = FormBorderStyle.None
            frm.ClientSize = New Size(420, 210)
            frm.BackColor = Color.White
            frm.RightToLeft = RightToLeft.No
            frm.RightToLeftLayout = True
            frm.ShowInTaskbar = False
            frm.Font = New Font("Cairo", 9)

            Dim pnl As New Panel()
            pnl.Dock = DockStyle.Fill
            pnl.BackColor = Color.White
            pnl.BorderStyle = BorderStyle.FixedSingle
            frm.Controls.Add(pnl)

            Dim bar As New Panel()
            bar.SetBounds(398, 16, 5, 48)
            bar.BackColor = Color.FromArgb(0, 150, 136)
            pnl.Controls.Add(bar)

            Dim btnX As New Button()
            btnX.Text = "×"
            btnX.Font = New Font("Segoe UI", 12)
            btnX.FlatStyle = FlatStyle.Flat
            btnX.FlatAppearance.BorderSize = 0
            btnX.BackColor = Color.White
            btnX.ForeColor = Color.FromArgb(55, 65, 80)
            btnX.SetBounds(10, 8, 32, 28)
            AddHandler btnX.Click, Sub()
                                       resultName = ""
                                       frm.Close()
                                   End Sub
            pnl.Controls.Add(btnX)

            Dim lblTitle As New Label()
            lblTitle.Text = "إضافة جهاز واتساب"
            lblTitle.Font = New Font("Cairo", 12.5F, FontStyle.Bold)
            lblTitle.ForeColor = Color.FromArgb(11, 42, 92)
            lblTitle.TextAlign = ContentAlignment.MiddleRight
            lblTitle.SetBounds(145, 18, 235, 34)
            pnl.Controls.Add(lblTitle)

            Dim lblHint As New Label()
            lblHint.Text = "أدخل اسمًا واضحًا للجهاز"
            lblHint.Font = New Font("Cairo", 8.5F)
            lblHint.ForeColor = Color.FromArgb(115, 125, 140)
            lblHint.TextAlign = ContentAlignment.MiddleRight
            lblHint.SetBounds(145, 50, 235, 24)
            pnl.Controls.Add(lblHint)

            Dim txtName As New TextBox()
            txtName.Font = New Font("Cairo", 9.5F)
            txtName.RightToLeft = RightToLeft.No
            txtName.TextAlign = HorizontalAlignment.Center
            txtName.BorderStyle = BorderStyle.FixedSingle
            txtName.Text = suggestedName
            txtName.SetBounds(38, 88, 342, 33)
            pnl.Controls.Add(txtName)
            txtName.SelectAll()

            ' This local btnSave hides the form's btnSave field inside this function.
            Dim btnSave As New Button()
            btnSave.Text = "إضافة"
            btnSave.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
            btnSave.BackColor = Color.FromArgb(11, 42, 92)
            btnSave.ForeColor = Color.White
            btnSave.FlatStyle = FlatStyle.Flat
            btnSave.FlatAppearance.BorderSize = 0
            btnSave.SetBounds(250, 148, 110, 30)
            AddHandler btnSave.Click, Sub()
                                          Dim name As String = txtName.Text.Trim()
                                          If name = "" Then
                                              AppMsg.Warning("أدخل اسم الجهاز.")
                                              txtName.Focus()
                                              Return
                                          End If
                                          resultName = name
                                          frm.Close()
                                      End Sub
            pnl.Controls.Add(btnSave)

            Dim btnCancel As New Button()
            btnCancel.Text = "إلغاء"
            btnCancel.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
            btnCancel.BackColor = Color.FromArgb(120, 125, 135)
            btnCancel.ForeColor = Color.White
            btnCancel.FlatStyle = FlatStyle.Flat
            btnCancel.FlatAppearance.BorderSize = 0
            btnCancel.SetBounds(132, 148, 110, 30)
            AddHandler btnCancel.Click, Sub()
                                            resultName = ""
                                            frm.Close()
                                        End Sub
            pnl.Controls.Add(btnCancel)

            ' Enter runs the Add lambda and Escape runs the Cancel lambda through these two
            ' properties.
            frm.AcceptButton = btnSave
            frm.CancelButton = btnCancel

            ' Blocks until one of the handlers closes the form; CenterParent centres the dialog on
            ' this form.
            frm.ShowDialog(Me)
        End Using

        Return resultName

    End Function

    ''' <summary>
    ''' نافذة تأكيد احترافية بدون رسائل النظام.
    ''' ترجع True عند الموافقة.
    ''' </summary>
    Private Function ShowZenletraConfirm(title As String, message As String) As Boolean

        ' result defaults to False, so closing the dialog any way other than the Yes button counts
        ' as a refusal. No accept or cancel button is assigned, so Enter and Escape are not mapped
        ' to Yes or No.
        Dim result As Boolean = False

        Using frm As New Form()
            frm.Text = ""
            frm.StartPosition = FormStartPosition.CenterParent
            frm.FormBorderStyle = FormBorderStyle.None
            frm.ClientSize = New Size(430, 205)
            frm.BackColor = Color.White
            frm.RightToLeft = RightToLeft.No
            frm.RightToLeftLayout = True
            frm.ShowInTaskbar = False
            frm.Font = New Font("Cairo", 9)

            Dim pnl As New Panel()
            pnl.Dock = DockStyle.Fill
            pnl.BackColor = Color.White
            pnl.BorderStyle = BorderStyle.FixedSingle
            frm.Controls.Add(pnl)

            Dim bar As New Panel()
            bar.SetBounds(408, 16, 5, 48)
            bar.BackColor = Color.FromArgb(225, 145, 0)
            pnl.Controls.Add(bar)

            Dim btnX As New Button()
            btnX.Text = "×"
            btnX.Font = New Font("Segoe UI", 12)
            btnX.FlatStyle = FlatStyle.Flat
            btnX.FlatAppearance.BorderSize = 0
            btnX.BackColor = Color.White
            btnX.ForeColor = Color.FromArgb(55, 65, 80)
            btnX.SetBounds(10, 8, 32, 28)
            AddHandler btnX.Click, Sub()
                                       result = False
                                       frm.Close()
                                   End Sub
            pnl.Controls.Add(btnX)

            Dim lblTitle As New Label()
            lblTitle.Text = title
            lblTitle.Font = New Font("Cairo", 12.5F, FontStyle.Bold)
            lblTitle.ForeColor = Color.FromArgb(11, 42, 92)
            lblTitle.TextAlign = ContentAlignment.MiddleRight
            lblTitle.SetBounds(170, 18, 220, 34)
            pnl.Controls.Add(lblTitle)

            Dim lblMessage As New Label()
            lblMessage.Text = message
            lblMessage.Font = New Font("Cairo", 9)
            lblMessage.ForeColor = Color.FromArgb(75, 85, 100)
            lblMessage.TextAlign = ContentAlignment.MiddleRight
            lblMessage.AutoSize = False
            ' AutoSize is off, so the two-line messages from disconnect and delete wrap inside a
            ' fixed 350 by 62 box instead of resizing the label.
            lblMessage.SetBounds(38, 70, 350, 62)
            pnl.Controls.Add(lblMessage)

            Dim btnYes As New Button()
            btnYes.Text = "نعم"
            btnYes.Font = New Font("Cairo", 8.7F, FontStyle.Bold)
            btnYes.BackColor = Color.FromArgb(11, 42, 92)
            btnYes.ForeColor = Color.White
            btnYes.FlatStyle = FlatStyle.Flat
            btnYes.FlatAppearance.BorderSize = 0
            btnYes.SetBounds(252, 150, 112, 30)
            AddHandler btnYes.Click, Sub()
                                         result = True
                                         frm.Close()
                                     End Sub
            pnl.Controls.Add(btnYes)

            Dim btnNo As New Button()
            btnNo.Text = "لا"
            btnNo.Font = New Font("Cairo", 8.7F, FontStyle.Bold)
            btnNo.BackColor = Color.FromArgb(120, 125, 135)
            btnNo.ForeColor = Color.White
            btnNo.FlatStyle = FlatStyle.Flat
            btnNo.FlatAppearance.BorderSize = 0
            btnNo.SetBounds(132, 150, 112, 30)
            AddHandler btnNo.Click, Sub()
                                        result = False
                                        frm.Close()
                                    End Sub
            pnl.Controls.Add(btnNo)

            frm.ShowDialog(Me)
        End Using

        Return result

    End Function

    ''' <summary>
    ''' ترميز النص قبل وضعه داخل HTML.
    ''' </summary>
    Private Function HtmlEncode(value As String) As String
        ' & is replaced first so the entities produced by the later replacements are not encoded
        ' again: <a&b> becomes &lt;a&amp;b&gt;. Nothing gives an empty string.
        If value Is Nothing Then Return ""
        Return value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
    End Function

    ''' <summary>
    ''' ترجمة حالة الاتصال إلى نص واضح باللغة العربية.
    ''' </summary>
    Private Function TranslateStatus(status As String) As String

        ' Trims and lower-cases before matching, so " Connected " maps the same as connected.
        ' Unmatched values, including an empty string, are returned as given and untrimmed.
        ' Callers pass ReadJsonString results, which are never Nothing, so Trim has a value to
        ' work on.
        Select Case status.Trim().ToLowerInvariant()
            Case "connected"
                Return "متصل"
            Case "connecting"
                Return "جاري الاتصال"
            Case "qr_required"
                Return "بانتظار QR"
            Case "disconnected"
                Return "غير متصل"
            Case "logged_out"
                Return "تم قطع الاتصال"
            Case "stopped"
                Return "متوقف"
            Case "starting"
                Return "جاري التشغيل"
            Case Else
                Return status
        End Select

    End Function


#End Region

#Region "Data Refresh"

    ''' <summary>
    ''' يحدث كل أجهزة واتساب في القائمة اليمنى.
    ''' </summary>
    Private Async Sub RefreshDevicesList(keepSelection As Boolean)

        ' Only one list load runs at a time, and none during a device operation; a call made then
        ' is dropped rather than queued. The request runs on a worker thread, and the code after
        ' Await resumes on the UI thread, where the grid is rebuilt.
        If isRefreshing OrElse isDeviceOperation OrElse Me.IsDisposed OrElse Me.Disposing Then Return

        isRefreshing = True

        Try
            Dim raw As String = Await Task.Run(Function()
                                                   Return HttpGet(ServiceUrl & "/api/devices")
                                               End Function)

            ' The form may have closed, or an operation may have started, during the request; the
            ' reply is discarded in either case, and Finally still clears isRefreshing.
            If Me.IsDisposed OrElse Me.Disposing Then Return
            If isDeviceOperation Then Return

            ' Keeps the id as it was before the rebuild, because the selection logic below may
            ' change selectedDeviceId.
            Dim selectedBefore As Integer = selectedDeviceId

            dgvDevices.Rows.Clear()

            Dim objects As List(Of String) = ExtractDeviceObjects(raw)

            For Each obj As String In objects
                Dim id As String = ReadJsonNumber(obj, "id")
                Dim name As String = ReadJsonString(obj, "name")
                Dim status As String = ReadJsonString(obj, "status")

                Dim deviceId As Integer = 0
                ' A row whose id is missing or not a number gets id 0. Its Tag is still set, so
                ' selecting that row gives selectedDeviceId 0, which the action handlers treat as
                ' no device.
                Integer.TryParse(id, deviceId)

                Dim statusArabic As String = TranslateStatus(status)

                Dim rowIndex As Integer = dgvDevices.Rows.Add(deviceId.ToString(), name, statusArabic)
                dgvDevices.Rows(rowIndex).Tag = deviceId
            Next

            If dgvDevices.Rows.Count > 0 Then
                Dim selected As Boolean = False

                ' Keeps the previous device when it is still listed and otherwise selects the
                ' first row. Example: the selection was 5 and the service now lists 1 and 2, so
                ' device 1 is selected, and qrWasRequired is cleared because the id changed.
                If keepSelection Then
                    For Each row As DataGridViewRow In dgvDevices.Rows
                        If row.Tag IsNot Nothing AndAlso Convert.ToInt32(row.Tag) = selectedBefore Then
                            row.Selected = True
                            dgvDevices.CurrentCell = row.Cells(0)
                            selectedDeviceId = selectedBefore
                            selected = True
                            Exit For
                        End If
                    Next
                End If

                If Not selected Then
                    dgvDevices.Rows(0).Selected = True
                    dgvDevices.CurrentCell = dgvDevices.Rows(0).Cells(0)
                    selectedDeviceId = Convert.ToInt32(dgvDevices.Rows(0).Tag)
                End If

                If selectedDeviceId <> selectedBefore Then qrWasRequired = False

                ' Requests status for the chosen device directly, since SelectionChanged was
                ' ignored while isRefreshing was set.
                RefreshSelectedDevice()
            Else
                selectedDeviceId = 0
                ClearDeviceFields()
                ShowNoDevice()
            End If

        Catch ex As Exception
            ' When the request itself fails, the grid keeps its previous rows and only the header
            ' label changes.
            lblMainStatus.Text = "● خدمة واتساب غير مشغلة"
            lblMainStatus.ForeColor = Color.Firebrick
        Finally
            isRefreshing = False
        End Try

    End Sub

    ''' <summary>
    ''' يحدث بيانات الجهاز المختار في العمود الأوسط والخدمة.
    ''' </summary>
    Private Async Sub RefreshSelectedDevice()

        ' Fetches the selected device's status and renders one of three outcomes: the connected
        ' card, the QR page, or the waiting panel or disconnected card. It returns at once while
        ' another status request or a device operation is running. It does not check isRefreshing,
        ' so RefreshDevicesList can call it in the middle of a load.
        If Me.IsDisposed OrElse Me.Disposing OrElse webQr Is Nothing OrElse webQr.IsDisposed OrElse isStatusPolling OrElse isDeviceOperation Then Return

        isStatusPolling = True

        Try
            ' Both the device id and the operation counter are captured before the await, and the
            ' reply is discarded if either has changed. This way a slow reply for one device never
            ' fills another device's panel, and a reply that spans a disconnect, delete or
            ' reconnect never overwrites that operation's result.
            Dim requestedDeviceId As Integer = selectedDeviceId
            Dim requestedOperationCount As Integer = deviceOperationCount

            Dim raw As String = Await Task.Run(Function()
                                                   Return HttpGet(ServiceUrl & "/api/status?deviceId=" & requestedDeviceId.ToString())
                                               End Function)

            If Me.IsDisposed OrElse Me.Disposing OrElse requestedDeviceId <> selectedDeviceId OrElse isDeviceOperation OrElse requestedOperationCount <> deviceOperationCount Then Return

            ' Device details come from the nested device object; if it is missing, every lookup
            ' returns an empty string and the fields are blanked.
            txtDeviceId.Text = ReadJsonNumber(ExtractObject(raw, "device"), "id")

            ' Name and description are not overwritten while the user is typing in them, so a poll
            ' does not wipe an unsaved edit.
            If Not txtDeviceName.Focused Then
                txtDeviceName.Text = ReadJsonString(ExtractObject(raw, "device"), "name")
            End If

            If Not txtDescription.Focused Then
                txtDescription.Text = ReadJsonString(ExtractObject(raw, "device"), "description")
            End If

            txtPhone.Text = ReadJsonString(ExtractObject(raw, "device"), "phone")
            txtAccountName.Text = ReadJsonString(ExtractObject(raw, "device"), "accountName")

            ' The status is read from the first status key found anywhere in the reply. The
            ' connected and qrRequired checks are plain substring tests that allow no spaces
            ' around the colon.
            Dim statusText As String = ReadJsonString(raw, "status")
            Dim isConnected As Boolean = raw.IndexOf("""connected"":true", StringComparison.OrdinalIgnoreCase) >= 0
            Dim qrRequired As Boolean = raw.IndexOf("""qrRequired"":true", StringComparison.OrdinalIgnoreCase) >= 0

            txtDeviceStatus.Text = TranslateStatus(statusText)
            ' The action buttons are enabled whenever a device is selected, whatever its state.
            btnDelete.Visible = True
            btnDelete.Enabled = selectedDeviceId > 0
            btnReconnect.Enabled = selectedDeviceId > 0
            btnDisconnect.Enabled = selectedDeviceId > 0

            ' Connected is tested first, so a reply reporting both connected and qrRequired shows
            ' the connected card.
            If isConnected Then
                qrWasRequired = False
                HideQrWaiting()
                txtChannelStatus.Text = "متصل"
                lblMainStatus.Text = "● جهاز واتساب متصل - " & txtPhone.Text
                lblMainStatus.ForeColor = Color.FromArgb(0, 150, 105)

                ShowConnected()
            ElseIf qrRequired Then
                qrWasRequired = True
                HideQrWaiting()
                txtChannelStatus.Text = "بانتظار الربط"
                lblMainStatus.Text = "● امسح رمز QR لربط الجهاز رقم " & selectedDeviceId.ToString()
                lblMainStatus.ForeColor = Color.FromArgb(225, 145, 0)
                ShowQr()
            Else
                ' Once a QR has been shown, a status that is neither connected nor QR-required is
                ' treated as the link still completing. The waiting panel appears instead of the
                ' disconnected page. qrWasRequired is cleared when a poll reports connected, when
                ' another device is selected, or after a disconnect.
                If qrWasRequired Then
                    txtDeviceStatus.Text = "جاري الربط"
                    txtChannelStatus.Text = "جاري الربط"
                    lblMainStatus.Text = "● جاري إتمام ربط جهاز واتساب..."
                    lblMainStatus.ForeColor = Color.FromArgb(0, 130, 185)

                    ' Each poll in this state advances the dots. Return skips the disconnected
                    ' rendering, and Finally still clears isStatusPolling.
                    ShowQrWaiting()

                    Return
                End If

                txtChannelStatus.Text = "غير متصل"
                lblMainStatus.Text = "● الجهاز غير متصل"
                lblMainStatus.ForeColor = Color.Firebrick

                HideQrWaiting()
                ShowDisconnected(statusText)
            End If

        Catch objectDisposedEx As ObjectDisposedException
            ' تجاهل الأخطاء التي تحدث بعد إغلاق الشاشة
        Catch ex As Exception
            ' An error caused by the form closing during the request is ignored; any other error
            ' only updates the header label, and the fields keep their last values.
            If Me.IsDisposed OrElse Me.Disposing Then
                Return
            End If

            lblMainStatus.Text = "● تعذر قراءة حالة الجهاز"
            lblMainStatus.ForeColor = Color.Firebrick
        Finally
            ' Cleared on every path, including the early returns, so the next tick can poll again.
            isStatusPolling = False
        End Try

    End Sub

#End Region
End Class
