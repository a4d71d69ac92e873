' Builds the main form's attendance and fingerprint hub pages, the parent-sync page and a weather
' warning helper, and handles resize and a few tile clicks. Each Show... method asks
' CreatePageContainer for a fresh page panel and suspends its layout. It then adds its tiles or
' controls at computed pixel positions, adds a back button and resumes layout. The parent-sync
' page keeps all its state in local variables captured by lambdas, so each call starts with a
' fresh snapshot, search text and counters. That page reloads its data once at the end of setup
' and again on each refresh click.
Imports System.Drawing.Text
Imports System.Windows.Forms.DataVisualization.Charting
Imports WhatsAppSenderPro.ModernUI

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Each reading is parsed with the invariant culture, and a reading that fails to parse stays
    ''' 0, so it can never trigger its warning. The checks run in a fixed priority, and the first
    ''' match wins: rain ≥ 5, then dust ≥ 150, then temperature ≥ 42, then wind ≥ 35. For example,
    ''' rain 6 with temperature 45 returns only the rain warning. Any exception, such as a Nothing
    ''' info argument, is swallowed and falls through to the "stable weather" text.
    ''' </summary>
    Private Function GetWeatherWarningText(info As WeatherInfo) As String
        Try
            Dim temp As Decimal = 0
            Dim rain As Decimal = 0
            Dim wind As Decimal = 0
            Dim dust As Decimal = 0

            ' NumberStyles.Any accepts signs, thousands separators, currency symbols and
            ' exponents, so a value like "1,200.5" parses as 1200.5 under the invariant culture.
            Decimal.TryParse(info.Temperature, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, temp)
            Decimal.TryParse(info.Rain, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, rain)
            Decimal.TryParse(info.Wind, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, wind)
            Decimal.TryParse(info.Dust, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, dust)

            If rain >= 5 Then Return "تنبيه: توجد أمطار تستدعي المتابعة"
            If dust >= 150 Then Return "تنبيه: مستوى الغبار مرتفع"
            If temp >= 42 Then Return "تنبيه: حرارة مرتفعة جدًا"
            If wind >= 35 Then Return "تنبيه: رياح نشطة"
        Catch
        End Try

        Return "حالة الطقس مستقرة"
    End Function

    Private Sub FrmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' A minimized window reports a collapsed client area, so laying out against it would
        ' squeeze every panel; the next restore raises Resize again and lays out normally.
        If Me.WindowState = FormWindowState.Minimized Then Return
        ' The designer's ClientSize raises Resize before the form's font scaling is applied; Load lays out the sidebar.
        If Not Me.IsHandleCreated Then Return

        ' Re-runs the form-wide layout, then the sidebar button formatting, then the header
        ' centring, each time the form's size changes.
        ArrangeMainLayout()
        FormatSidebarButtons()
        CenterHeaderSchoolInfo()
    End Sub

    Private Sub btnAddFingerprint_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub btnFingerprintDevices_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub btnPullAttendanceLogs_Click(sender As Object, e As EventArgs)
        ' Pulling logs is refused while fingerprint support is off; the user gets the
        ' disabled-feature message and no page is shown.
        If Not IsFingerprintEnabled() Then
            ShowFingerprintDisabledMessage()
            Return
        End If

        ShowAttendancePullLogs()
    End Sub

    Private Sub btnAttendanceReport_Click(sender As Object, e As EventArgs)
        ShowAttendanceReport()
    End Sub

    Private Sub btnShiftSettings_Click(sender As Object, e As EventArgs)
        ShowShiftSettings()
    End Sub

    ''' <summary>
    ''' Lays out six hub tiles in a fixed three-column, two-row grid, filled right to left. Each
    ''' tile gets a key string as the last argument to CreateSectionTile. The back button returns to
    ''' the dashboard.
    ''' </summary>
    Private Sub ShowAttendanceTiles()
        Dim pnl = CreatePageContainer("الحضور والانصراف", "التحضير اليومي والاستئذان وسحب التسجيلات وإعدادات الدوام")
        pnl.SuspendLayout()

        ' The width comes from GetResponsiveSectionTileWidth, while the height, gaps and margins
        ' are fixed pixel values shared with ShowFingerprintTiles.
        Dim tileW = GetResponsiveSectionTileWidth(pnl)
        Dim tileH = 145
        Dim gapX = 22
        Dim gapY = 22
        Dim rightMargin = 35
        Dim topMargin = 155

        ' Columns are placed from the right edge inward. For example, with a 1200-pixel panel and
        ' a 300-pixel tile, rightX = 1200 − 35 − 300 = 865, middleX = 865 − 322 = 543 and leftX =
        ' 543 − 322 = 221. Row 2 starts at 155 + 145 + 22 = 322.
        Dim rightX = pnl.Width - rightMargin - tileW
        Dim middleX = rightX - tileW - gapX
        Dim leftX = middleX - tileW - gapX
        Dim row2Y = topMargin + tileH + gapY

        Dim btnPullLogs = CreateSectionTile("", "سحب التسجيلات", "سحب بيانات الحضور والانصراف من أجهزة البصمة", Color.FromArgb(46, 125, 50), "PULL_LOGS")
        Dim btnManual = CreateSectionTile("", "التحضير اليدوي", "تسجيل ومراجعة حضور وغياب وتأخر الطلاب", Color.FromArgb(24, 119, 242), "MANUAL_ATTENDANCE")
        Dim btnShift = CreateSectionTile("", "إعدادات الدوام", "إدارة أوقات الحضور والتأخر والانصراف", Color.FromArgb(245, 124, 0), "SHIFT_SETTINGS")
        Dim btnPermission = CreateSectionTile("", "استئذان الطلاب", "إصدار إذن خروج الطالب وتحديد الحصة تلقائيًا", Color.FromArgb(0, 150, 136), "STUDENT_PERMISSION")
        Dim btnExitGate = CreateSectionTile("", "بوابة الأمن", "التحقق من أذونات خروج الطلاب وتأكيد الخروج", Color.FromArgb(0, 105, 92), "EXIT_GATE_VERIFICATION")
        Dim btnTimeSlots = CreateSectionTile("", "أوقات الحصص", "إعداد أوقات الحصص والتوقيت الصيفي والشتوي", Color.FromArgb(63, 81, 181), "SCHOOL_PERIODS")

        btnPullLogs.Size = New Size(tileW, tileH)
        btnManual.Size = New Size(tileW, tileH)
        btnShift.Size = New Size(tileW, tileH)
        btnPermission.Size = New Size(tileW, tileH)
        btnExitGate.Size = New Size(tileW, tileH)
        btnTimeSlots.Size = New Size(tileW, tileH)

        btnPullLogs.Location = New Point(rightX, topMargin)
        btnManual.Location = New Point(middleX, topMargin)
        btnShift.Location = New Point(leftX, topMargin)
        btnPermission.Location = New Point(rightX, row2Y)
        btnExitGate.Location = New Point(middleX, row2Y)
        btnTimeSlots.Location = New Point(leftX, row2Y)

        ' With a Top|Right anchor, each tile keeps its distance from the panel's right edge when
        ' the panel is resized, so the grid stays right-aligned.
        btnPullLogs.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnManual.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnShift.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnPermission.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnExitGate.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnTimeSlots.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        pnl.Controls.Add(btnPullLogs)
        pnl.Controls.Add(btnManual)
        pnl.Controls.Add(btnShift)
        pnl.Controls.Add(btnPermission)
        pnl.Controls.Add(btnExitGate)
        pnl.Controls.Add(btnTimeSlots)

        ' The back button is pinned 60 pixels above the panel's bottom and anchored bottom-left,
        ' so it follows the bottom edge. BringToFront keeps it above any tile that overlaps it on
        ' a short panel.
        Dim btnBack = CreateStandardScreenBackButton("btnBackAttendanceTiles")
        btnBack.Left = 35
        btnBack.Top = pnl.Height - 60
        btnBack.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnBack.Click, AddressOf btnBackToDashboard_Click
        pnl.Controls.Add(btnBack)
        btnBack.BringToFront()
        ' Children were added while layout was suspended, so anchoring and positioning are applied
        ' in one pass here.
        pnl.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Builds the fingerprint hub. Five tiles are shown to everyone, and two more appear only for a
    ''' system administrator. The layout grows from two rows to three for the administrator so that
    ''' all seven fit.
    ''' </summary>
    Private Sub ShowFingerprintTiles()
        Dim pnl = CreatePageContainer("نظام البصمة", "إدارة أجهزة البصمة وبصمات الطلاب والمزامنة وسجل العمليات")
        pnl.SuspendLayout()

        Dim tileW = GetResponsiveSectionTileWidth(pnl)
        Dim tileH = 145
        Dim gapX = 22
        Dim gapY = 22
        Dim rightMargin = 35
        Dim topMargin = 155

        Dim rightX = pnl.Width - rightMargin - tileW
        Dim middleX = rightX - tileW - gapX
        Dim leftX = middleX - tileW - gapX
        Dim row2Y = topMargin + tileH + gapY
        ' The third row is used only in the administrator layout. For example, row3Y = 322 + 145 +
        ' 22 = 489.
        Dim row3Y = row2Y + tileH + gapY
        ' Admin status needs a signed-in user whose role code equals SYSTEM_ADMIN, ignoring case.
        ' With no current user it is False, and that user gets the reduced layout.
        Dim isSystemAdmin = SecurityManager.CurrentUser IsNot Nothing AndAlso String.Equals(SecurityManager.CurrentUser.RoleCode, "SYSTEM_ADMIN", StringComparison.OrdinalIgnoreCase)

        Dim btnDevices = CreateSectionTile("", "أجهزة البصمة", "إضافة الأجهزة وتعديلها واختبار الاتصال", Color.FromArgb(52, 152, 219), "FINGERPRINT_DEVICES")
        Dim btnStudentFingerprints = CreateSectionTile("", "بصمات الطلاب", "تسجيل وربط وإدارة بصمات الطلاب", Color.FromArgb(0, 150, 136), "STUDENT_FINGERPRINTS")
        Dim btnSync = CreateSectionTile("", "مزامنة الأجهزة", "رفع الطلاب ومزامنة بياناتهم مع الأجهزة", Color.FromArgb(24, 119, 242), "FINGERPRINT_SYNC")
        Dim btnParentZenletra7Sync = CreateSectionTile("", "مزامنة ولي الأمر مع DRAVOVO", "عرض أولياء الأمور المفعّلين على Android و iOS", Color.FromArgb(0, 121, 107), "PARENT_DRAVOVO_SYNC")
        Dim btnLogs = CreateSectionTile("", "سجل عمليات البصمة", "متابعة عمليات السحب والمزامنة والأخطاء", Color.FromArgb(123, 31, 162), "FINGERPRINT_LOGS")
        Dim btnZK9500 = CreateSectionTile("", "قارئ USB ZK9500", "اختبار الاتصال والتقاط صورة وقالب البصمة من القارئ", Color.FromArgb(230, 81, 0), "ZK9500_USB")
        Dim btnDuplicateScan = CreateSectionTile("", "فحص البصمات المكررة", "فحص القوالب واكتشاف البصمات المتطابقة بين الطلاب", Color.FromArgb(198, 40, 40), "FINGERPRINT_DUPLICATE_SCAN")

        btnDevices.Size = New Size(tileW, tileH)
        btnStudentFingerprints.Size = New Size(tileW, tileH)
        btnSync.Size = New Size(tileW, tileH)
        btnParentZenletra7Sync.Size = New Size(tileW, tileH)
        btnLogs.Size = New Size(tileW, tileH)
        btnZK9500.Size = New Size(tileW, tileH)
        btnDuplicateScan.Size = New Size(tileW, tileH)

        ' In the administrator layout the two admin-only tiles take the left column of rows 1 and
        ' 2. The parent-sync tile then sits alone in the middle of row 3.
        If isSystemAdmin Then
            btnDevices.Location = New Point(rightX, topMargin)
            btnStudentFingerprints.Location = New Point(middleX, topMargin)
            btnZK9500.Location = New Point(leftX, topMargin)
            btnSync.Location = New Point(rightX, row2Y)
            btnLogs.Location = New Point(middleX, row2Y)
            btnDuplicateScan.Location = New Point(leftX, row2Y)
            btnParentZenletra7Sync.Location = New Point(middleX, row3Y)
        Else
            btnDevices.Location = New Point(rightX, topMargin)
            btnStudentFingerprints.Location = New Point(middleX, topMargin)
            btnSync.Location = New Point(leftX, topMargin)
            btnParentZenletra7Sync.Location = New Point(rightX, row2Y)
            btnLogs.Location = New Point(middleX, row2Y)
        End If

        btnDevices.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnStudentFingerprints.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnSync.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnParentZenletra7Sync.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnLogs.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnZK9500.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnDuplicateScan.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        pnl.Controls.Add(btnDevices)
        pnl.Controls.Add(btnStudentFingerprints)
        pnl.Controls.Add(btnSync)
        pnl.Controls.Add(btnParentZenletra7Sync)
        pnl.Controls.Add(btnLogs)
        ' Tiles that are created but never added have no parent container to dispose them, so they
        ' are disposed here. Otherwise their resources would stay allocated for the life of the
        ' form.
        If isSystemAdmin Then
            pnl.Controls.Add(btnZK9500)
            pnl.Controls.Add(btnDuplicateScan)
        Else
            btnZK9500.Dispose()
            btnDuplicateScan.Dispose()
        End If

        Dim btnBack = CreateStandardScreenBackButton("btnBackFingerprintTiles")
        btnBack.Left = 35
        btnBack.Top = pnl.Height - 60
        btnBack.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnBack.Click, AddressOf btnBackToDashboard_Click
        pnl.Controls.Add(btnBack)
        btnBack.BringToFront()
        pnl.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Builds the parent-sync page. It has four stat cards, a toolbar with search, platform filter,
    ''' refresh and a summary line, and a read-only grid. Everything is wired through local lambdas
    ''' that share the captured snapshot, search text and total count. The data is read once,
    ''' synchronously, after the page is fully built.
    ''' </summary>
    Private Sub ShowParentZenletra7Sync()
        Dim pnl = CreatePageContainer("مزامنة ولي الأمر مع DRAVOVO", "عرض أولياء الأمور الذين فعّلوا تطبيق DRAVOVO على Android أو iOS")
        pnl.SuspendLayout()

        ' These locals are captured by the lambdas below. They outlive this call as long as the
        ' page's event handlers exist, and each page build gets its own copies.
        Dim pnlToolbar As Panel
        Dim txtParentZenletra7Search As TextBox
        Dim cmbPlatform As ComboBox
        Dim btnRefreshParentZenletra7Sync As Button
        Dim parentZenletra7ResultSummaryLabel As Label
        Dim dgvParentZenletra7Sync As DataGridView
        Dim parentZenletra7AllDataSnapshot As DataTable
        Dim parentZenletra7LastSearchText As String
        Dim parentZenletra7TotalCount As Integer

        Dim tlpStats = New TableLayoutPanel()
        tlpStats.Name = "tlpParentZenletra7Stats"
        tlpStats.Width = 600
        tlpStats.Height = 52
        ' The stats strip is right-aligned 35 pixels from the panel edge, but it never starts left
        ' of 35. For example, a 500-pixel panel gives Max(35, −135) = 35.
        tlpStats.Left = Math.Max(35, pnl.Width - tlpStats.Width - 35)
        tlpStats.Top = 124
        tlpStats.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        tlpStats.ColumnCount = 4
        tlpStats.RowCount = 1
        tlpStats.BackColor = Color.Transparent
        tlpStats.RightToLeft = RightToLeft.Yes
        tlpStats.Padding = New Padding(0)
        tlpStats.Margin = New Padding(0)
        tlpStats.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        tlpStats.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        tlpStats.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        tlpStats.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))

        ' Builds one stat card: a bold value label named "lblValue" that starts at "0", above a
        ' smaller grey title label. The "lblValue" name is how the caller finds the value label
        ' again, so renaming it breaks the lookups below.
        Dim parentZenletra7CreateStatBox As Func(Of String, Color, Panel) = Function(titleText As String, valueColor As Color) As Panel
                                                                           Dim box = New Panel() With {
                                                                               .Dock = DockStyle.Fill,
                                                                               .Margin = New Padding(4, 0, 4, 0),
                                                                               .BackColor = Color.White,
                                                                               .BorderStyle = BorderStyle.FixedSingle
                                                                           }
                                                                           Dim lblValueBox = New Label()
                                                                           lblValueBox.Name = "lblValue"
                                                                           lblValueBox.Text = "0"
                                                                           lblValueBox.Font = New Font("Cairo", 9.2!, FontStyle.Bold)
                                                                           lblValueBox.ForeColor = valueColor
                                                                           lblValueBox.TextAlign = ContentAlignment.MiddleCenter
                                                                           lblValueBox.AutoSize = False
                                                                           lblValueBox.Left = 2
                                                                           lblValueBox.Top = 2
                                                                           lblValueBox.Width = 136
                                                                           lblValueBox.Height = 23
                                                                           lblValueBox.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

                                                                           Dim lblTitleBox = New Label()
                                                                           lblTitleBox.Name = "lblTitle"
                                                                           lblTitleBox.Text = titleText
                                                                           lblTitleBox.Font = New Font("Cairo", 6.8!, FontStyle.Regular)
                                                                           lblTitleBox.ForeColor = Color.FromArgb(90, 100, 115)
                                                                           lblTitleBox.TextAlign = ContentAlignment.MiddleCenter
                                                                           lblTitleBox.AutoSize = False
                                                                           lblTitleBox.Left = 2
                                                                           lblTitleBox.Top = 25
                                                                           lblTitleBox.Width = 136
                                                                           lblTitleBox.Height = 20
                                                                           lblTitleBox.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

                                                                           box.Controls.Add(lblValueBox)
                                                                           box.Controls.Add(lblTitleBox)
                                                                           Return box
                                                                       End Function

        Dim pnlTotalCard = parentZenletra7CreateStatBox.Invoke("أولياء الأمور المفعّلون", Color.FromArgb(0, 121, 107))
        Dim pnlLinkedStudentsCard = parentZenletra7CreateStatBox.Invoke("الطلاب المرتبطون", Color.FromArgb(24, 119, 242))
        Dim pnlAndroidCard = parentZenletra7CreateStatBox.Invoke("Android", Color.FromArgb(46, 125, 50))
        Dim pnlIosCard = parentZenletra7CreateStatBox.Invoke("iOS", Color.FromArgb(63, 81, 181))

        ' Each lookup by name returns the value label made by the card factory. If the name did
        ' not match, the cast would yield Nothing and the later .Text assignments in the reload
        ' action would throw.
        Dim lblParentZenletra7TotalCount = CType(pnlTotalCard.Controls("lblValue"), Label)
        Dim lblParentZenletra7LinkedStudentsCount = CType(pnlLinkedStudentsCard.Controls("lblValue"), Label)
        Dim lblParentZenletra7AndroidCount = CType(pnlAndroidCard.Controls("lblValue"), Label)
        Dim lblParentZenletra7IosCount = CType(pnlIosCard.Controls("lblValue"), Label)

        tlpStats.Controls.Add(pnlTotalCard, 0, 0)
        tlpStats.Controls.Add(pnlLinkedStudentsCard, 1, 0)
        tlpStats.Controls.Add(pnlAndroidCard, 2, 0)
        tlpStats.Controls.Add(pnlIosCard, 3, 0)

        pnlToolbar = New Panel()
        pnlToolbar.Name = "pnlParentZenletra7Toolbar"
        pnlToolbar.Left = 35
        pnlToolbar.Top = 184
        pnlToolbar.Width = Math.Max(300, pnl.Width - 70)
        pnlToolbar.Height = 34
        pnlToolbar.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlToolbar.BackColor = Color.Transparent

        txtParentZenletra7Search = New TextBox()
        txtParentZenletra7Search.Name = "txtParentZenletra7Search"
        txtParentZenletra7Search.Width = 300
        txtParentZenletra7Search.Height = 30
        txtParentZenletra7Search.Font = New Font("Cairo", 8.0!, FontStyle.Regular)
        txtParentZenletra7Search.RightToLeft = RightToLeft.Yes
        txtParentZenletra7Search.BorderStyle = BorderStyle.FixedSingle
        ' The search box starts out showing the placeholder in grey. The flag is set and cleared
        ' around the assignment the same way the Enter and Leave handlers do it. No TextChanged
        ' handler is attached yet, so nothing runs a search here.
        Dim parentZenletra7SearchDefaultText As String = "بحث باسم الطالب أو جوال ولي الأمر..."
        Dim parentZenletra7IsSearchPlaceholder As Boolean = True
        txtParentZenletra7Search.Text = parentZenletra7SearchDefaultText
        txtParentZenletra7Search.ForeColor = Color.FromArgb(145, 150, 160)
        parentZenletra7IsSearchPlaceholder = False

        cmbPlatform = New ComboBox()
        cmbPlatform.Name = "cmbParentZenletra7Platform"
        cmbPlatform.Width = 150
        cmbPlatform.Height = 30
        cmbPlatform.DropDownStyle = ComboBoxStyle.DropDownList
        cmbPlatform.Font = New Font("Cairo", 8.0!, FontStyle.Regular)
        cmbPlatform.RightToLeft = RightToLeft.Yes
        cmbPlatform.Items.AddRange(New Object() {"كل الأنظمة", "Android", "iOS", "غير محدد"})
        cmbPlatform.SelectedIndex = 0

        btnRefreshParentZenletra7Sync = New Button()
        btnRefreshParentZenletra7Sync.Name = "btnRefreshParentZenletra7Sync"
        btnRefreshParentZenletra7Sync.Text = "تحديث"
        btnRefreshParentZenletra7Sync.Width = 92
        btnRefreshParentZenletra7Sync.Height = 26
        btnRefreshParentZenletra7Sync.Font = New Font("Cairo", 7.2!, FontStyle.Bold)
        btnRefreshParentZenletra7Sync.BackColor = Color.FromArgb(0, 121, 107)
        btnRefreshParentZenletra7Sync.ForeColor = Color.White
        btnRefreshParentZenletra7Sync.FlatStyle = FlatStyle.Flat
        btnRefreshParentZenletra7Sync.FlatAppearance.BorderSize = 0
        btnRefreshParentZenletra7Sync.Cursor = Cursors.Hand

        parentZenletra7ResultSummaryLabel = New Label()
        parentZenletra7ResultSummaryLabel.Name = "lblParentZenletra7ResultSummary"
        parentZenletra7ResultSummaryLabel.Text = "جاري قراءة بيانات التفعيل..."
        parentZenletra7ResultSummaryLabel.Font = New Font("Cairo", 7.7!, FontStyle.Regular)
        parentZenletra7ResultSummaryLabel.ForeColor = Color.FromArgb(95, 105, 120)
        parentZenletra7ResultSummaryLabel.TextAlign = ContentAlignment.MiddleLeft
        parentZenletra7ResultSummaryLabel.RightToLeft = RightToLeft.Yes
        parentZenletra7ResultSummaryLabel.AutoSize = False
        parentZenletra7ResultSummaryLabel.Height = 30

        ' Chooses the summary text from the shared state. With no snapshot it shows the loading
        ' text; with a blank search it shows shown-versus-total counts; otherwise it shows the
        ' match count for the quoted search text.
        Dim matchSummary = New Action(
            Sub()
                Dim shownCount As Integer = 0
                ' The shown count prefers the grid's row count, so filtering is reflected. Because
                ' AllowUserToAddRows is off, no blank new-row line inflates it. Before the grid
                ' exists, the count falls back to the snapshot's full row count.
                If dgvParentZenletra7Sync IsNot Nothing AndAlso dgvParentZenletra7Sync.Rows IsNot Nothing Then
                    shownCount = dgvParentZenletra7Sync.Rows.Count
                ElseIf parentZenletra7AllDataSnapshot IsNot Nothing Then
                    shownCount = parentZenletra7AllDataSnapshot.Rows.Count
                End If
                ' No loaded snapshot yet shows the loading message.
                If parentZenletra7AllDataSnapshot Is Nothing Then
                    parentZenletra7ResultSummaryLabel.Text = "جاري قراءة بيانات التفعيل..."
                ElseIf String.IsNullOrWhiteSpace(parentZenletra7LastSearchText) Then
                    parentZenletra7ResultSummaryLabel.Text = "عرض جميع الحسابات المفعلة: " & shownCount.ToString() & " من إجمالي " & parentZenletra7TotalCount.ToString()
                Else
                    parentZenletra7ResultSummaryLabel.Text = "نتائج مطابقة للبحث عن """ & parentZenletra7LastSearchText & """: " & shownCount.ToString() & " عنصر"
                End If
            End Sub)

        pnlToolbar.Controls.Add(txtParentZenletra7Search)
        pnlToolbar.Controls.Add(cmbPlatform)
        pnlToolbar.Controls.Add(btnRefreshParentZenletra7Sync)
        pnlToolbar.Controls.Add(parentZenletra7ResultSummaryLabel)
        ' Lays out the toolbar from the left edge: refresh button, platform list, then the search
        ' box, which takes the remaining width. All of them are centred vertically in the 34-pixel
        ' bar. It runs once now and again on every toolbar resize.
        Dim layoutParentZenletra7Toolbar As New Action(
            Sub()
                Dim controlsGap As Integer = 10
                Dim buttonWidth As Integer = 92
                Dim platformWidth As Integer = 150
                ' The search box gets whatever is left after the fixed widths and three gaps, with
                ' a minimum of 120. For example, a 1130-pixel toolbar gives 1130 − 150 − 92 − 30 =
                ' 858, so the box spans 262 to 1120.
                Dim searchWidth As Integer = Math.Max(120, pnlToolbar.Width - platformWidth - buttonWidth - (controlsGap * 3))
                btnRefreshParentZenletra7Sync.Left = 0
                cmbPlatform.Left = btnRefreshParentZenletra7Sync.Right + controlsGap
                txtParentZenletra7Search.Left = cmbPlatform.Right + controlsGap
                txtParentZenletra7Search.Width = searchWidth
                parentZenletra7ResultSummaryLabel.Width = Math.Max(200, txtParentZenletra7Search.Left - 12)
                btnRefreshParentZenletra7Sync.Top = (pnlToolbar.Height - btnRefreshParentZenletra7Sync.Height) \ 2
                cmbPlatform.Top = (pnlToolbar.Height - cmbPlatform.Height) \ 2
                txtParentZenletra7Search.Top = (pnlToolbar.Height - txtParentZenletra7Search.Height) \ 2
                parentZenletra7ResultSummaryLabel.Top = (pnlToolbar.Height - parentZenletra7ResultSummaryLabel.Height) \ 2
                ' Moves the caret to the end of the current text after each relayout.
                txtParentZenletra7Search.SelectionStart = txtParentZenletra7Search.Text.Length
            End Sub)
        AddHandler pnlToolbar.Resize, Sub() layoutParentZenletra7Toolbar.Invoke()
        layoutParentZenletra7Toolbar.Invoke()
        ' At this point neither the grid nor the snapshot exists, so the summary shows the loading
        ' message.
        matchSummary.Invoke()

        dgvParentZenletra7Sync = New DataGridView()
        dgvParentZenletra7Sync.Name = "dgvParentZenletra7Sync"
        dgvParentZenletra7Sync.Left = 35
        dgvParentZenletra7Sync.Top = 220
        dgvParentZenletra7Sync.Width = Math.Max(300, pnl.Width - 70)
        dgvParentZenletra7Sync.Height = Math.Max(220, pnl.Height - 305)
        dgvParentZenletra7Sync.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvParentZenletra7Sync.BackgroundColor = Color.White
        dgvParentZenletra7Sync.BorderStyle = BorderStyle.FixedSingle
        dgvParentZenletra7Sync.AllowUserToAddRows = False
        dgvParentZenletra7Sync.AllowUserToDeleteRows = False
        dgvParentZenletra7Sync.AllowUserToResizeRows = False
        dgvParentZenletra7Sync.AllowUserToOrderColumns = False
        dgvParentZenletra7Sync.ReadOnly = True
        dgvParentZenletra7Sync.MultiSelect = False
        dgvParentZenletra7Sync.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Columns are declared by hand and bound by DataPropertyName. The loaded table must
        ' therefore expose Mobile, StudentName, GradeClass, Platform and Status; the search and
        ' platform filters also rely on StudentName, Mobile and Platform.
        dgvParentZenletra7Sync.AutoGenerateColumns = False
        dgvParentZenletra7Sync.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvParentZenletra7Sync.RowHeadersVisible = False
        dgvParentZenletra7Sync.RightToLeft = RightToLeft.Yes
        dgvParentZenletra7Sync.Font = New Font("Cairo", 6.9!, FontStyle.Regular)
        dgvParentZenletra7Sync.EnableHeadersVisualStyles = False
        dgvParentZenletra7Sync.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgvParentZenletra7Sync.ColumnHeadersHeight = 26
        dgvParentZenletra7Sync.RowTemplate.Height = 21
        dgvParentZenletra7Sync.DefaultCellStyle.Padding = New Padding(1, 0, 1, 0)
        dgvParentZenletra7Sync.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvParentZenletra7Sync.DefaultCellStyle.SelectionBackColor = Color.FromArgb(225, 242, 240)
        dgvParentZenletra7Sync.DefaultCellStyle.SelectionForeColor = Color.FromArgb(25, 45, 55)
        dgvParentZenletra7Sync.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(249, 251, 252)
        dgvParentZenletra7Sync.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 7.1!, FontStyle.Bold)
        dgvParentZenletra7Sync.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvParentZenletra7Sync.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(238, 244, 247)
        dgvParentZenletra7Sync.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(35, 55, 70)
        dgvParentZenletra7Sync.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colMobile", .HeaderText = "جوال ولي الأمر", .DataPropertyName = "Mobile", .FillWeight = 105})
        dgvParentZenletra7Sync.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colStudentName", .HeaderText = "الطالب / الطالبة", .DataPropertyName = "StudentName", .FillWeight = 165})
        dgvParentZenletra7Sync.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colGradeClass", .HeaderText = "الصف / الفصل", .DataPropertyName = "GradeClass", .FillWeight = 130})
        dgvParentZenletra7Sync.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colPlatform", .HeaderText = "النظام", .DataPropertyName = "Platform", .FillWeight = 75})
        dgvParentZenletra7Sync.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colStatus", .HeaderText = "الحالة", .DataPropertyName = "Status", .FillWeight = 70})

        ' The font and colour for the styled columns are created lazily on first use, then reused
        ' on every later CellFormatting call instead of allocating a new font per cell.
        Dim parentZenletra7CssFont As Font = Nothing
        Dim parentZenletra7CssForeColor As Color? = Nothing

        ' Escapes user text for a DataView LIKE pattern. Quotes are doubled, and "[", "%" and "*"
        ' are wrapped in brackets so they match literally. "[" is replaced before the others so
        ' that the brackets added for "%" and "*" are not escaped a second time. A Nothing value
        ' becomes an empty string.
        Dim parentZenletra7EscapeRowFilter As Func(Of String, String) = Function(value As String) As String
                                                                        Return (value & "").Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
                                                                    End Function

        Dim applyParentZenletra7Search As Action = Nothing
        applyParentZenletra7Search = Sub()
                                     ' Text equal to the placeholder counts as an empty search;
                                     ' anything else is trimmed. The trimmed value is saved before
                                     ' the snapshot check so that the summary can quote it later.
                                     Dim searchText As String = If(txtParentZenletra7Search.Text = parentZenletra7SearchDefaultText, "", txtParentZenletra7Search.Text.Trim())
                                     parentZenletra7LastSearchText = searchText
                                     ' Before any data has loaded, only the summary is refreshed,
                                     ' and it keeps the loading text.
                                     If parentZenletra7AllDataSnapshot Is Nothing Then
                                         matchSummary.Invoke()
                                         Return
                                     End If

                                     ' The filter parts are joined with AND. The search matches
                                     ' either the student name or the mobile number as a
                                     ' substring. With no search text and "all platforms"
                                     ' selected, the list is empty, the filter becomes an empty
                                     ' string and every row is shown.
                                     Dim filters As New List(Of String)
                                     If searchText <> "" Then
                                         Dim pattern = parentZenletra7EscapeRowFilter.Invoke(searchText)
                                         filters.Add("(StudentName LIKE '%" & pattern & "%' OR Mobile LIKE '%" & pattern & "%')")
                                     End If
                                     ' Index 0 means all platforms. Any other choice filters on
                                     ' the item's exact text, so the "unspecified" entry only
                                     ' matches rows whose Platform holds that same text.
                                     If cmbPlatform.SelectedIndex > 0 Then
                                         filters.Add("Platform = '" & cmbPlatform.Text.Replace("'", "''") & "'")
                                     End If

                                     ' Each search binds a new DataView rather than filtering the
                                     ' table's DefaultView. The DefaultView stays unfiltered, and
                                     ' the reload action relies on that when it counts distinct
                                     ' parents.
                                     Dim view As New DataView(parentZenletra7AllDataSnapshot)
                                     view.RowFilter = String.Join(" AND ", filters)
                                     dgvParentZenletra7Sync.DataSource = view
                                     matchSummary.Invoke()
                                 End Sub

        ' On focus, the placeholder is cleared and the text colour switches to the typing colour.
        ' The flag stays raised during the change so that TextChanged does not run a search for
        ' this programmatic edit.
        AddHandler txtParentZenletra7Search.Enter,
            Sub()
                If txtParentZenletra7Search.Text = parentZenletra7SearchDefaultText Then
                    parentZenletra7IsSearchPlaceholder = True
                    txtParentZenletra7Search.Text = ""
                    txtParentZenletra7Search.ForeColor = Color.FromArgb(35, 55, 70)
                    parentZenletra7IsSearchPlaceholder = False
                End If
            End Sub

        ' On leaving a blank box, the grey placeholder is put back under the same flag, so
        ' restoring it does not trigger a search. Because the box is blank, the last search was
        ' already empty.
        AddHandler txtParentZenletra7Search.Leave,
            Sub()
                If String.IsNullOrWhiteSpace(txtParentZenletra7Search.Text) Then
                    parentZenletra7IsSearchPlaceholder = True
                    txtParentZenletra7Search.Text = parentZenletra7SearchDefaultText
                    txtParentZenletra7Search.ForeColor = Color.FromArgb(145, 150, 160)
                    parentZenletra7IsSearchPlaceholder = False
                End If
            End Sub

        ' Every keystroke refilters the grid unless the text is being swapped to or from the
        ' placeholder.
        AddHandler txtParentZenletra7Search.TextChanged,
            Sub()
                If parentZenletra7IsSearchPlaceholder Then Return
                applyParentZenletra7Search.Invoke()
            End Sub

        ' Changing the platform reapplies the filter with the current search text.
        AddHandler cmbPlatform.SelectedIndexChanged, Sub() applyParentZenletra7Search.Invoke()

        ' Only data rows in the grade/class and platform columns are passed to
        ' ApplyFingerprintLogsDataGridCSS; headers and all other columns keep the grid's default
        ' style.
        AddHandler dgvParentZenletra7Sync.CellFormatting,
            Sub(sender As Object, e As DataGridViewCellFormattingEventArgs)
                If e.RowIndex >= 0 AndAlso (e.ColumnIndex = 2 OrElse e.ColumnIndex = 3) Then
                    If parentZenletra7CssFont Is Nothing OrElse Not parentZenletra7CssForeColor.HasValue Then
                        parentZenletra7CssFont = New Font("Segoe UI", 11, FontStyle.Bold)
                        parentZenletra7CssForeColor = Color.MidnightBlue
                    End If
                    ApplyFingerprintLogsDataGridCSS(CType(sender, DataGridView), e, parentZenletra7CssFont, parentZenletra7CssForeColor.Value)
                End If
            End Sub

        ' Reads a fresh snapshot, recomputes the four cards, then reapplies the current search and
        ' platform filter. This way a refresh keeps what the user has typed and selected.
        Dim reloadParentZenletra7Sync As New Action(
            Sub()
                parentZenletra7AllDataSnapshot = LoadParentZenletra7SyncRecords()
                ' If no table is returned, every card shows 0 and the total is reset. The search
                ' step that follows leaves the summary on its loading text.
                If parentZenletra7AllDataSnapshot Is Nothing Then
                    parentZenletra7TotalCount = 0
                    lblParentZenletra7TotalCount.Text = "0"
                    lblParentZenletra7LinkedStudentsCount.Text = "0"
                    lblParentZenletra7AndroidCount.Text = "0"
                    lblParentZenletra7IosCount.Text = "0"
                Else
                    parentZenletra7TotalCount = parentZenletra7AllDataSnapshot.Rows.Count
                    ' The parents card counts distinct mobile numbers, while the linked-students
                    ' card counts rows. For example, three rows where two share a mobile number
                    ' give 2 parents and 3 students.
                    lblParentZenletra7TotalCount.Text = parentZenletra7AllDataSnapshot.DefaultView.ToTable(True, "Mobile").Rows.Count.ToString()
                    lblParentZenletra7LinkedStudentsCount.Text = parentZenletra7TotalCount.ToString()
                    ' Android and iOS counts are row counts, so a parent with two linked students
                    ' on Android adds 2 here.
                    lblParentZenletra7AndroidCount.Text = parentZenletra7AllDataSnapshot.Select("Platform = 'Android'").Length.ToString()
                    lblParentZenletra7IosCount.Text = parentZenletra7AllDataSnapshot.Select("Platform = 'iOS'").Length.ToString()
                End If
                ' Binds the grid to a filtered view of the new snapshot and updates the summary
                ' line.
                applyParentZenletra7Search.Invoke()
            End Sub)

        ' Each refresh click reloads synchronously on the UI thread.
        AddHandler btnRefreshParentZenletra7Sync.Click, Sub() reloadParentZenletra7Sync.Invoke()

        pnl.Controls.Add(tlpStats)
        pnl.Controls.Add(pnlToolbar)
        pnl.Controls.Add(dgvParentZenletra7Sync)

        Dim btnBack = CreateStandardScreenBackButton("btnBackParentZenletra7Sync")
        btnBack.Left = 35
        btnBack.Top = pnl.Height - 60
        btnBack.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        ' Unlike the hub pages, this back button returns to the fingerprint hub rather than the
        ' dashboard.
        AddHandler btnBack.Click, AddressOf ShowFingerprintTiles
        pnl.Controls.Add(btnBack)
        btnBack.BringToFront()
        pnl.ResumeLayout()
        ' Loading runs last, after layout has resumed and the grid is in the panel, so the first
        ' binding and summary apply to the finished page.
        reloadParentZenletra7Sync.Invoke()
    End Sub

End Class
