' Builds the fingerprint-device synchronization page of the main form and wires every control on
' it to handlers defined elsewhere in the class. The page first makes sure three database tables
' exist and drops any open device sessions. It then builds a devices panel, a students panel with
' grid and an actions panel, and moves each into one of three tab pages. The TabControl's own tab
' headers are shrunk almost to nothing, and a row of three colored buttons takes their place. The
' grids, search box and summary label are kept in form-level fields so that LoadFpSyncDevices,
' LoadFpSyncStudents, ApplyFpSyncStudentSearchFilter and UpdateFpSyncSummary can fill and filter
' them. Data is loaded only after layout and all grid events are in place.
Imports ClosedXML.Excel
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Media
Imports zxing
Imports System.Net.Sockets

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Order matters here: the three Ensure calls run before LoadFpSyncDevices and
    ''' LoadFpSyncStudents at the end, which read from those tables. DisconnectAllFpSyncDevices runs
    ''' before any control is built, so the page always opens with no device session left over from
    ''' an earlier visit.
    ''' </summary>
    Private Sub ShowFingerprintDeviceSync()
        EnsureFingerprintDevicesTable()
        EnsureStudentFingerprintsTable()
        EnsureFingerprintDeviceSyncTable()

        DisconnectAllFpSyncDevices(False)

        ' SuspendLayout is paired with ResumeLayout(True) near the end, so the many size and
        ' position changes below do not each trigger a layout pass on the page root.
        Dim pageRoot As Panel = CreatePageContainer("مزامنة أجهزة البصمة", "إرسال وسحب الطلاب والبصمات من الأجهزة ومراجعة التطابق الفعلي")
        pageRoot.SuspendLayout()
        pageRoot.BackColor = Color.FromArgb(247, 249, 252)
        pageRoot.AutoScroll = False
        pageRoot.RightToLeft = System.Windows.Forms.RightToLeft.Yes

        Dim leftMargin As Integer = 24
        ' The width has a floor of 700 pixels. For example, a client width of 1200 gives 1200 - 48
        ' = 1152, while a client width of 600 still gives 700.
        Dim contentWidth As Integer = Math.Max(700, pageRoot.ClientSize.Width - (leftMargin * 2))

        ' These first coordinates place the panels on the page root. Each panel is later moved
        ' into a tab page and placed again, so these values only matter until that happens.
        Dim tabsTop As Integer = 125

        Dim pnlDevices As New Panel
        pnlDevices.Left = leftMargin
        pnlDevices.Top = tabsTop
        pnlDevices.Width = contentWidth
        pnlDevices.Height = 168
        pnlDevices.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlDevices.BackColor = Color.White
        pnlDevices.BorderStyle = BorderStyle.FixedSingle

        Dim lblDevices As New Label
        lblDevices.Text = "الأجهزة المطلوب الاتصال بها"
        lblDevices.Width = 200
        lblDevices.Height = 30
        ' The label is pinned to the panel's right edge with a 12 pixel gap, which suits the
        ' right-to-left layout. The Right anchor keeps it there when the panel grows.
        lblDevices.Left = pnlDevices.Width - lblDevices.Width - 12
        lblDevices.Top = 8
        lblDevices.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblDevices.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        lblDevices.TextAlign = ContentAlignment.MiddleRight
        lblDevices.Font = New Font("Cairo", 9.5!, FontStyle.Bold)
        lblDevices.ForeColor = Color.FromArgb(35, 45, 65)
        lblDevices.BackColor = Color.White

        Dim btnFpSyncSelectAll As Button = CreateFpSyncButton("تحديد كل الأجهزة", Color.FromArgb(35, 105, 190), 112)
        Dim btnFpSyncClear As Button = CreateFpSyncButton("إلغاء التحديد", Color.FromArgb(105, 115, 130), 96)
        Dim btnFpConnectSelected As Button = CreateFpSyncButton("اتصال بالأجهزة المحددة", Color.FromArgb(46, 125, 50), 148)
        Dim btnDisconnectDevice As Button = CreateFpSyncButton("قطع الاتصال", Color.FromArgb(210, 55, 65), 92)

        ' The four buttons run left to right from x = 10, each 6 pixels after the previous
        ' button's Right. With the given widths: disconnect spans 10-102, connect 108-256, clear
        ' 262-358 and select-all 364-476.
        btnDisconnectDevice.Left = 10
        btnDisconnectDevice.Top = 7
        btnFpConnectSelected.Left = btnDisconnectDevice.Right + 6
        btnFpConnectSelected.Top = 7
        btnFpSyncClear.Left = btnFpConnectSelected.Right + 6
        btnFpSyncClear.Top = 7
        btnFpSyncSelectAll.Left = btnFpSyncClear.Right + 6
        btnFpSyncSelectAll.Top = 7

        ' The devices grid is a form-level field that the device handlers read. It fills the panel
        ' under the header row: top 43 and height 168 - 51 = 117, which leaves an 8 pixel bottom
        ' margin that the four-sided anchor keeps as the panel resizes.
        dgvFpSyncDevices = New DataGridView
        dgvFpSyncDevices.Left = 8
        dgvFpSyncDevices.Top = 43
        dgvFpSyncDevices.Width = pnlDevices.Width - 16
        dgvFpSyncDevices.Height = pnlDevices.Height - 51
        dgvFpSyncDevices.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvFpSyncDevices.BackgroundColor = Color.White
        dgvFpSyncDevices.BorderStyle = BorderStyle.FixedSingle
        dgvFpSyncDevices.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        dgvFpSyncDevices.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Devices are picked through the SelectDevice checkbox column, not through row selection.
        ' Only one row can be highlighted at a time.
        dgvFpSyncDevices.MultiSelect = False

        pnlDevices.Controls.Add(lblDevices)
        pnlDevices.Controls.Add(btnFpSyncSelectAll)
        pnlDevices.Controls.Add(btnFpSyncClear)
        pnlDevices.Controls.Add(btnFpConnectSelected)
        pnlDevices.Controls.Add(btnDisconnectDevice)
        pnlDevices.Controls.Add(dgvFpSyncDevices)

        Dim pnlStudents As New Panel
        pnlStudents.Left = leftMargin
        pnlStudents.Top = pnlDevices.Bottom + 2
        pnlStudents.Width = contentWidth
        pnlStudents.Height = 46
        pnlStudents.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlStudents.BackColor = Color.White
        pnlStudents.BorderStyle = BorderStyle.FixedSingle

        Dim lblStudents As New Label
        lblStudents.Text = "الطلاب والبصمات المحفوظة"
        lblStudents.Left = pnlStudents.Width - 290
        lblStudents.Top = 7
        lblStudents.Width = 270
        lblStudents.Height = 30
        lblStudents.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblStudents.TextAlign = ContentAlignment.MiddleRight
        lblStudents.Font = New Font("Cairo", 9.5!, FontStyle.Bold)
        lblStudents.ForeColor = Color.FromArgb(35, 45, 65)

        ' The search box starts with gray placeholder text. The GotFocus, LostFocus and
        ' TextChanged handlers below swap that text in and out and make sure it is never used as a
        ' search term.
        txtFpSyncSearch = New TextBox
        txtFpSyncSearch.Left = 10
        txtFpSyncSearch.Top = 8
        txtFpSyncSearch.Width = 245
        txtFpSyncSearch.Height = 30
        txtFpSyncSearch.Font = New Font("Cairo", 8.5!)
        txtFpSyncSearch.TextAlign = HorizontalAlignment.Center
        txtFpSyncSearch.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        txtFpSyncSearch.ForeColor = Color.Gray
        txtFpSyncSearch.Text = "بحث بالاسم أو رقم الهوية"

        Dim btnFpSyncSelectAllStudents As Button = CreateFpSyncButton("تحديد كل الطلاب", Color.FromArgb(24, 119, 242), 112)
        btnFpSyncSelectAllStudents.Left = txtFpSyncSearch.Right + 6
        btnFpSyncSelectAllStudents.Top = 5

        Dim btnFpSyncClearStudents As Button = CreateFpSyncButton("إلغاء التحديد", Color.FromArgb(105, 115, 130), 96)
        btnFpSyncClearStudents.Left = btnFpSyncSelectAllStudents.Right + 6
        btnFpSyncClearStudents.Top = 5

        pnlStudents.Controls.Add(lblStudents)
        pnlStudents.Controls.Add(txtFpSyncSearch)
        pnlStudents.Controls.Add(btnFpSyncSelectAllStudents)
        pnlStudents.Controls.Add(btnFpSyncClearStudents)

        ' The students grid is placed directly on the page root here, not inside pnlStudents. It
        ' is later moved into the students tab and placed just below the search panel.
        dgvFpSyncStudents = New DataGridView
        dgvFpSyncStudents.Left = leftMargin
        dgvFpSyncStudents.Top = pnlStudents.Bottom + 2
        dgvFpSyncStudents.Width = contentWidth
        dgvFpSyncStudents.Height = 215
        dgvFpSyncStudents.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        dgvFpSyncStudents.BackgroundColor = Color.White
        dgvFpSyncStudents.BorderStyle = BorderStyle.FixedSingle
        dgvFpSyncStudents.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        dgvFpSyncStudents.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvFpSyncStudents.MultiSelect = False

        ' Top = 0 is temporary. The actions panel is later moved into the operations tab at top
        ' 54, under the instruction label.
        Dim pnlActions As New Panel
        pnlActions.Left = leftMargin
        pnlActions.Top = 0
        pnlActions.Width = contentWidth
        pnlActions.Height = 70
        pnlActions.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlActions.BackColor = Color.White
        pnlActions.BorderStyle = BorderStyle.FixedSingle

        ' The back button comes from the shared helper under a fixed control name. It starts in
        ' the actions panel but is moved below onto the page root, so it stays visible whichever
        ' tab is selected.
        Dim btnFpSyncBack As Button = CreateStandardScreenBackButton("btnBackFingerprintDeviceSync")
        btnFpSyncBack.Left = 10
        btnFpSyncBack.Top = 4
        AddHandler btnFpSyncBack.Click, Sub()
                                            btnFpSyncBack_Click()
                                        End Sub

        Dim btnFpSyncStudents As Button = CreateFpSyncButton("إرسال الطلاب والبصمات إلى الأجهزة المحددة", Color.FromArgb(0, 150, 136), 265)
        btnFpSyncStudents.Left = btnFpSyncBack.Right + 7
        btnFpSyncStudents.Top = 8

        Dim btnCompareDevices As Button = CreateFpSyncButton("مراجعة ومقارنة الأجهزة", Color.FromArgb(123, 31, 162), 182)
        btnCompareDevices.Left = btnFpSyncStudents.Right + 7
        btnCompareDevices.Top = 8

        Dim btnFpPullTemplates As Button = CreateFpSyncButton("سحب البصمات من الأجهزة", Color.FromArgb(0, 121, 107), 175)
        btnFpPullTemplates.Left = btnCompareDevices.Right + 7
        btnFpPullTemplates.Top = 8

        Dim btnDeviceTools As Button = CreateFpSyncButton("أدوات الجهاز", Color.FromArgb(245, 124, 0), 110)
        btnDeviceTools.Left = btnFpPullTemplates.Right + 7
        btnDeviceTools.Top = 8

        ' lblFpSyncSummary is a form-level field that UpdateFpSyncSummary writes to. It is placed
        ' again below once the actions panel has its final size.
        lblFpSyncSummary = New Label
        lblFpSyncSummary.Left = 10
        lblFpSyncSummary.Top = 47
        lblFpSyncSummary.Width = pnlActions.Width - 20
        lblFpSyncSummary.Height = 28
        lblFpSyncSummary.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lblFpSyncSummary.TextAlign = ContentAlignment.MiddleRight
        lblFpSyncSummary.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        lblFpSyncSummary.Font = New Font("Cairo", 8.5!, FontStyle.Bold)
        lblFpSyncSummary.ForeColor = Color.FromArgb(70, 80, 95)

        pnlActions.Controls.Add(btnFpSyncBack)

        pnlActions.Controls.Add(btnFpSyncStudents)
        pnlActions.Controls.Add(btnCompareDevices)
        pnlActions.Controls.Add(btnFpPullTemplates)
        pnlActions.Controls.Add(btnDeviceTools)
        pnlActions.Controls.Add(lblFpSyncSummary)

        btnFpSyncBack.BringToFront()

        ' ItemSize (0, 1) with fixed sizing and flat buttons shrinks the real tab headers to
        ' almost nothing. The button strip created below sits at the same top, 122, and acts as
        ' the visible tab bar.
        Dim tabsFingerprintSync As New TabControl
        tabsFingerprintSync.Name = "tabsFingerprintSync"
        tabsFingerprintSync.Left = leftMargin
        tabsFingerprintSync.Top = 122
        tabsFingerprintSync.Width = contentWidth
        ' The height has a floor of 302. The layoutFingerprintSync action later replaces this with
        ' its own formula on every resize.
        tabsFingerprintSync.Height = Math.Max(302, pageRoot.ClientSize.Height - 147)
        tabsFingerprintSync.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tabsFingerprintSync.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        tabsFingerprintSync.RightToLeftLayout = True
        tabsFingerprintSync.Appearance = TabAppearance.FlatButtons
        tabsFingerprintSync.SizeMode = TabSizeMode.Fixed
        tabsFingerprintSync.ItemSize = New Size(0, 1)
        tabsFingerprintSync.Multiline = True

        Dim tabDevices As New TabPage("1  الأجهزة والاتصال")
        Dim tabStudents As New TabPage("2  الطلاب والبصمات")
        Dim tabOperations As New TabPage("3  عمليات المزامنة")

        tabDevices.BackColor = Color.FromArgb(247, 249, 252)
        tabStudents.BackColor = Color.FromArgb(247, 249, 252)
        tabOperations.BackColor = Color.FromArgb(247, 249, 252)

        tabsFingerprintSync.TabPages.Add(tabDevices)
        tabsFingerprintSync.TabPages.Add(tabStudents)
        tabsFingerprintSync.TabPages.Add(tabOperations)

        ' The strip's three percentage columns add up to exactly 100, with the last one taking the
        ' rounding remainder. Each button is docked to fill its cell.
        Dim tableFingerprintSyncTabs As New TableLayoutPanel
        tableFingerprintSyncTabs.Name = "pnlFingerprintSyncTabs"
        tableFingerprintSyncTabs.Left = leftMargin
        tableFingerprintSyncTabs.Top = 122
        tableFingerprintSyncTabs.Width = contentWidth
        tableFingerprintSyncTabs.Height = 34
        tableFingerprintSyncTabs.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        tableFingerprintSyncTabs.ColumnCount = 3
        tableFingerprintSyncTabs.RowCount = 1
        tableFingerprintSyncTabs.Margin = New Padding(0)
        tableFingerprintSyncTabs.Padding = New Padding(0)
        tableFingerprintSyncTabs.BackColor = Color.FromArgb(225, 229, 235)
        tableFingerprintSyncTabs.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3333!))
        tableFingerprintSyncTabs.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3333!))
        tableFingerprintSyncTabs.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3334!))
        tableFingerprintSyncTabs.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))

        Dim btnTabDevices As New Button
        Dim btnTabStudents As New Button
        Dim btnTabOperations As New Button

        btnTabDevices.Text = "1  الأجهزة والاتصال"
        btnTabStudents.Text = "2  الطلاب والبصمات"
        btnTabOperations.Text = "3  عمليات المزامنة"

        ' All three strip buttons share one flat style. Their BackColor is left for
        ' setFingerprintSyncTabColors to set.
        For Each t In New Button() {btnTabDevices, btnTabStudents, btnTabOperations}
            t.Dock = DockStyle.Fill
            t.Margin = New Padding(0)
            t.FlatStyle = FlatStyle.Flat
            t.FlatAppearance.BorderSize = 0
            t.Font = New Font("Cairo", 7.6!, FontStyle.Bold)
            t.ForeColor = Color.White
            t.Cursor = Cursors.Hand
            t.TabStop = False
            t.UseVisualStyleBackColor = False
        Next

        tableFingerprintSyncTabs.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        tableFingerprintSyncTabs.Controls.Add(btnTabDevices, 0, 0)
        tableFingerprintSyncTabs.Controls.Add(btnTabStudents, 1, 0)
        tableFingerprintSyncTabs.Controls.Add(btnTabOperations, 2, 0)

        ' Gives the button of the selected page the dark active color and the other two the light
        ' inactive color. It reads SelectedTab directly, so it stays correct no matter what caused
        ' the change.
        Dim setFingerprintSyncTabColors As Action =
            Sub()
                Dim activeColor As Color = Color.FromArgb(16, 45, 80)
                Dim inactiveColor As Color = Color.FromArgb(218, 225, 235)

                btnTabDevices.BackColor = If(tabsFingerprintSync.SelectedTab Is tabDevices, activeColor, inactiveColor)
                btnTabStudents.BackColor = If(tabsFingerprintSync.SelectedTab Is tabStudents, activeColor, inactiveColor)
                btnTabOperations.BackColor = If(tabsFingerprintSync.SelectedTab Is tabOperations, activeColor, inactiveColor)
            End Sub

        ' Each strip button selects its page and recolors at once. When the page actually changes,
        ' SelectedIndexChanged recolors a second time, which is harmless because the result is the
        ' same.
        AddHandler btnTabDevices.Click, Sub()
                                            tabsFingerprintSync.SelectedTab = tabDevices
                                            setFingerprintSyncTabColors()
                                        End Sub

        AddHandler btnTabStudents.Click, Sub()
                                             tabsFingerprintSync.SelectedTab = tabStudents
                                             setFingerprintSyncTabColors()
                                         End Sub

        AddHandler btnTabOperations.Click, Sub()
                                               tabsFingerprintSync.SelectedTab = tabOperations
                                               setFingerprintSyncTabColors()
                                           End Sub

        ' Recoloring on SelectedIndexChanged keeps the strip in step when the page changes by some
        ' other route than a strip button.
        AddHandler tabsFingerprintSync.SelectedIndexChanged, Sub()
                                                                 setFingerprintSyncTabColors()
                                                             End Sub

        ' The first call colors the strip for the page that is selected when the TabControl is
        ' created.
        setFingerprintSyncTabColors()

        ' The strip is added to the page root before the TabControl and brought to the front, so
        ' it draws over the TabControl's header area where the two share top 122.
        pageRoot.Controls.Add(tableFingerprintSyncTabs)

        tableFingerprintSyncTabs.BringToFront()
        tableFingerprintSyncTabs.BringToFront()

        ' Setting Parent moves the devices panel into its tab page. It fills the page with 12
        ' pixel side margins and a minimum of 500 by 168, and it is now anchored on all four sides
        ' so it grows with the page.
        pnlDevices.Parent = tabDevices
        pnlDevices.Left = 12
        pnlDevices.Top = 14
        pnlDevices.Width = Math.Max(500, tabDevices.ClientSize.Width - 24)
        pnlDevices.Height = Math.Max(168, tabDevices.ClientSize.Height - 28)
        pnlDevices.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        ' Only the width of the search panel is set here. Its height stays at 46, so its Bottom
        ' ends up at 14 + 46 = 60.
        pnlStudents.Parent = tabStudents
        pnlStudents.Left = 12
        pnlStudents.Top = 14
        pnlStudents.Width = Math.Max(500, tabStudents.ClientSize.Width - 24)
        pnlStudents.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        ' The grid starts 8 pixels below the search panel, at 68, and takes the remaining height
        ' minus a 14 pixel bottom margin, with a minimum of 120. For example, a page 400 high
        ' gives 400 - 68 - 14 = 318.
        dgvFpSyncStudents.Parent = tabStudents
        dgvFpSyncStudents.Left = 12
        dgvFpSyncStudents.Top = pnlStudents.Bottom + 8
        dgvFpSyncStudents.Width = Math.Max(500, tabStudents.ClientSize.Width - 24)
        dgvFpSyncStudents.Height = Math.Max(120, tabStudents.ClientSize.Height - dgvFpSyncStudents.Top - 14)
        dgvFpSyncStudents.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        ' The actions panel sits under the instruction label, which spans 12 to 46. Its height
        ' grows from 70 to 92 to fit the button row and the summary line.
        pnlActions.Parent = tabOperations
        pnlActions.Left = 12
        pnlActions.Top = 54
        pnlActions.Width = Math.Max(500, tabOperations.ClientSize.Width - 24)
        pnlActions.Height = 92
        pnlActions.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' The back button is detached from the actions panel and placed on the page root. After
        ' the TabControl is added, layoutFingerprintSync places it again relative to the
        ' TabControl.
        pnlActions.Controls.Remove(btnFpSyncBack)
        btnFpSyncBack.Parent = pageRoot
        btnFpSyncBack.Left = leftMargin
        btnFpSyncBack.Top = 88
        btnFpSyncBack.BringToFront()

        Dim lblFpSyncTapInstructions As New Label
        lblFpSyncTapInstructions.Parent = tabOperations
        lblFpSyncTapInstructions.Left = 12
        lblFpSyncTapInstructions.Top = 12
        lblFpSyncTapInstructions.Width = Math.Max(500, tabOperations.ClientSize.Width - 24)
        lblFpSyncTapInstructions.Height = 34
        lblFpSyncTapInstructions.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblFpSyncTapInstructions.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        lblFpSyncTapInstructions.TextAlign = ContentAlignment.MiddleCenter
        lblFpSyncTapInstructions.Font = New Font("Cairo", 8.0!, FontStyle.Bold)
        lblFpSyncTapInstructions.ForeColor = Color.FromArgb(55, 65, 80)
        lblFpSyncTapInstructions.Text = "حدد الأجهزة من تبويب (الأجهزة والاتصال)، وحدد الطلاب من تبويب (الطلاب والبصمات)، ثم اختر العملية المطلوبة هنا."

        ' The operation buttons get their final captions and widths here, after the move. The
        ' click handlers wired below do not depend on these captions.
        btnFpPullTemplates.Text = "سحب البصمات إلى DRAVOVO"
        btnFpSyncStudents.Text = "إرسال الطلاب والبصمات للأجهزة"
        btnCompareDevices.Text = "مراجعة ومقارنة الأجهزة"
        btnDeviceTools.Text = "أدوات الجهاز"

        btnFpPullTemplates.Width = 190
        btnFpSyncStudents.Width = 230
        btnCompareDevices.Width = 185
        btnDeviceTools.Width = 115

        ' The buttons are laid out right to left from the panel's right edge with 8 pixel gaps.
        ' For example, with a client width of 900: pull = 900 - 190 - 12 = 698, send = 698 - 230 -
        ' 8 = 460, compare = 460 - 185 - 8 = 267, tools = 267 - 115 - 8 = 144. The tools button is
        ' clamped to x = 10 so it cannot run past the left edge.
        btnFpPullTemplates.Left = pnlActions.ClientSize.Width - btnFpPullTemplates.Width - 12
        btnFpSyncStudents.Left = btnFpPullTemplates.Left - btnFpSyncStudents.Width - 8
        btnCompareDevices.Left = btnFpSyncStudents.Left - btnCompareDevices.Width - 8
        btnDeviceTools.Left = Math.Max(10, btnCompareDevices.Left - btnDeviceTools.Width - 8)
        btnFpPullTemplates.Top = 10
        btnFpSyncStudents.Top = 10
        btnCompareDevices.Top = 10
        btnDeviceTools.Top = 10

        ' The summary line runs the full width under the button row, from 50 to 80 inside the 92
        ' pixel panel.
        lblFpSyncSummary.Left = 12
        lblFpSyncSummary.Top = 50
        lblFpSyncSummary.Width = Math.Max(100, pnlActions.ClientSize.Width - 24)
        lblFpSyncSummary.Height = 30
        lblFpSyncSummary.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right


        ' Adding the TabControl after the strip, then bringing the back button to the front, keeps
        ' the strip and the back button drawn over the TabControl.
        pageRoot.Controls.Add(tabsFingerprintSync)
        pageRoot.Controls.Add(btnFpSyncBack)
        btnFpSyncBack.BringToFront()
        ' Recomputes the outer layout from the page root's current size. The margin is the width
        ' divided by 34, kept between 14 and 30. For example, a width of 1020 gives 30, 680 gives
        ' 20 and 340 gives 14. The usable width has a floor of 720, and the tab height is the
        ' client height minus 150, with a floor of 320.
        Dim layoutFingerprintSync As Action =
            Sub()
                Dim top As Integer = 122
                Dim margin As Integer = Math.Max(14, Math.Min(30, pageRoot.ClientSize.Width \ 34))
                Dim usableWidth As Integer = Math.Max(720, pageRoot.ClientSize.Width - (margin * 2))

                tabsFingerprintSync.Left = margin
                tabsFingerprintSync.Top = top
                tabsFingerprintSync.Width = usableWidth
                tabsFingerprintSync.Height = Math.Max(320, pageRoot.ClientSize.Height - (top + 28))
                tabsFingerprintSync.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

                tableFingerprintSyncTabs.Left = margin
                tableFingerprintSyncTabs.Top = top
                tableFingerprintSyncTabs.Width = usableWidth
                ' The strip becomes 40 pixels high here, up from the 34 it was created with, and
                ' stays at that height on every later resize.
                tableFingerprintSyncTabs.Height = 40
                tableFingerprintSyncTabs.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

                btnFpSyncBack.Left = margin
                ' The back button is kept 54 pixels above the TabControl's bottom edge, at the
                ' left margin, so it follows the page as it resizes.
                btnFpSyncBack.Top = tabsFingerprintSync.Bottom - 54
            End Sub

        ' Every resize of the page root runs the same layout. The explicit call after ResumeLayout
        ' covers the first layout.
        AddHandler pageRoot.Resize, Sub()
                                        layoutFingerprintSync()
                                    End Sub

        ' All the operation handlers are defined elsewhere in the class. They work on the
        ' selection held in the two grid fields, not on values passed in here.
        AddHandler btnFpSyncSelectAll.Click, Sub() btnFpSyncSelectAllDevices_Click()
        AddHandler btnFpSyncClear.Click, Sub() btnFpSyncClearDevices_Click()
        AddHandler btnFpSyncSelectAllStudents.Click, Sub() btnFpSyncSelectAllStudents_Click()
        AddHandler btnFpSyncClearStudents.Click, Sub() btnFpSyncClearStudents_Click()
        AddHandler btnFpConnectSelected.Click, Sub() btnFpSyncConnect_Click()
        AddHandler btnDisconnectDevice.Click, Sub() btnFpSyncDisconnect_Click()
        AddHandler btnDeviceTools.Click, Sub() btnFpSyncDeviceTools_Click()
        AddHandler btnFpSyncStudents.Click, Sub() btnFpSyncSend_Click()
        AddHandler btnCompareDevices.Click, Sub() btnFpSyncCompare_Click()
        AddHandler btnFpPullTemplates.Click, Sub() btnFpSyncPull_Click()

        ' Clicking the header of the checkbox column toggles every row's check through
        ' ToggleFpSyncChecks. The ColumnIndex >= 0 guard skips the row-header corner cell, which
        ' reports -1.
        AddHandler dgvFpSyncDevices.ColumnHeaderMouseClick, Sub(sender As Object, e As DataGridViewCellMouseEventArgs)
                                                                If e.ColumnIndex >= 0 AndAlso dgvFpSyncDevices.Columns(e.ColumnIndex).Name = "SelectDevice" Then
                                                                    ToggleFpSyncChecks(dgvFpSyncDevices, "SelectDevice")
                                                                End If
                                                            End Sub

        AddHandler dgvFpSyncStudents.ColumnHeaderMouseClick, Sub(sender As Object, e As DataGridViewCellMouseEventArgs)
                                                                 If e.ColumnIndex >= 0 AndAlso dgvFpSyncStudents.Columns(e.ColumnIndex).Name = "SelectStudent" Then
                                                                     ToggleFpSyncChecks(dgvFpSyncStudents, "SelectStudent")
                                                                 End If
                                                             End Sub

        ' Committing as soon as the cell becomes dirty makes a checkbox tick count at once.
        ' Without this, the grid keeps the tick as an uncommitted edit until the cell loses focus,
        ' so a button pressed right after ticking could read the old value.
        AddHandler dgvFpSyncDevices.CurrentCellDirtyStateChanged, Sub()
                                                                      If dgvFpSyncDevices.IsCurrentCellDirty Then
                                                                          dgvFpSyncDevices.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                                      End If
                                                                  End Sub

        ' Editing is cancelled in every column except SelectDevice, so the only thing a user can
        ' change in the grid is the device check.
        AddHandler dgvFpSyncDevices.CellBeginEdit, Sub(sender As Object, e As DataGridViewCellCancelEventArgs)
                                                       If e.ColumnIndex >= 0 AndAlso dgvFpSyncDevices.Columns(e.ColumnIndex).Name <> "SelectDevice" Then
                                                           e.Cancel = True
                                                       End If
                                                   End Sub

        ' The students grid uses the same immediate commit as the devices grid, so SelectStudent
        ' ticks are visible to the send, compare and pull handlers right away.
        AddHandler dgvFpSyncStudents.CurrentCellDirtyStateChanged, Sub()
                                                                       If dgvFpSyncStudents.IsCurrentCellDirty Then
                                                                           dgvFpSyncStudents.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                                       End If
                                                                   End Sub

        ' Only the SelectStudent column can be edited. The name, ID and status columns are
        ' effectively read-only.
        AddHandler dgvFpSyncStudents.CellBeginEdit, Sub(sender As Object, e As DataGridViewCellCancelEventArgs)
                                                        If e.ColumnIndex >= 0 AndAlso dgvFpSyncStudents.Columns(e.ColumnIndex).Name <> "SelectStudent" Then
                                                            e.Cancel = True
                                                        End If
                                                    End Sub

        ' Setting ThrowException to False and Cancel to True stops the grid from showing its
        ' default error dialog when a bound value cannot be shown or parsed.
        AddHandler dgvFpSyncDevices.DataError, Sub(sender As Object, e As DataGridViewDataErrorEventArgs)
                                                   e.ThrowException = False
                                                   e.Cancel = True
                                               End Sub

        AddHandler dgvFpSyncStudents.DataError, Sub(sender As Object, e As DataGridViewDataErrorEventArgs)
                                                    e.ThrowException = False
                                                    e.Cancel = True
                                                End Sub

        ' Header styling is applied again after every bind, because rebinding can regenerate the
        ' columns and lose the earlier styling. The two grids pass different numeric arguments to
        ' ApplyFpSyncGridHeaderStyle.
        AddHandler dgvFpSyncDevices.DataBindingComplete, Sub(sender As Object, e As DataGridViewBindingCompleteEventArgs)
                                                             ApplyFpSyncGridHeaderStyle(dgvFpSyncDevices, 27, 21)
                                                         End Sub

        AddHandler dgvFpSyncStudents.DataBindingComplete, Sub(sender As Object, e As DataGridViewBindingCompleteEventArgs)
                                                              ApplyFpSyncGridHeaderStyle(dgvFpSyncStudents, 30, 20)
                                                          End Sub

        ' Colors the ReviewStatus cell by its trimmed text. The exact strings listed first get
        ' green, orange, red or purple. Any other text that starts with the same prefix as two of
        ' those cases falls back to orange. Because Select Case checks the exact matches first,
        ' those two specific strings keep their own red and purple colors instead of the fallback.
        ' The not-reviewed text turns gray, and any other value keeps the default dark color.
        AddHandler dgvFpSyncStudents.CellFormatting, Sub(sender As Object, e As DataGridViewCellFormattingEventArgs)
                                                         If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso dgvFpSyncStudents.Columns(e.ColumnIndex).Name = "ReviewStatus" Then
                                                             Dim statusText As String = Convert.ToString(e.Value).Trim()
                                                             Dim statusColor As Color = Color.FromArgb(35, 45, 65)

                                                             Select Case statusText
                                                                 Case "متطابق في جميع الأجهزة", "تم سحب البصمات"
                                                                     statusColor = Color.FromArgb(46, 125, 50)
                                                                 Case "الطالب موجود بالجهاز بدون بصمة"
                                                                     statusColor = Color.FromArgb(245, 124, 0)
                                                                 Case "موجود في البرنامج فقط"
                                                                     statusColor = Color.FromArgb(210, 55, 65)
                                                                 Case "موجود في الجميع وبياناته مختلفة"
                                                                     statusColor = Color.FromArgb(123, 31, 162)
                                                                 Case Else
                                                                     If statusText.StartsWith("موجود في ") Then
                                                                         statusColor = Color.FromArgb(245, 124, 0)
                                                                     ElseIf statusText = "لم تتم المراجعة" Then
                                                                         statusColor = Color.FromArgb(90, 100, 115)
                                                                     End If
                                                             End Select

                                                             ' The selection color is set to match the text
                                                             ' color, so a highlighted row keeps the status color
                                                             ' instead of the grid's selection color.
                                                             e.CellStyle.ForeColor = statusColor
                                                             e.CellStyle.SelectionForeColor = statusColor
                                                             e.CellStyle.Font = New Font("Cairo", 7.0!, FontStyle.Bold)
                                                         End If
                                                     End Sub

        ' When the box gains focus, the placeholder is cleared and the text turns black. Real user
        ' text is left unchanged.
        AddHandler txtFpSyncSearch.GotFocus, Sub()
                                                 If txtFpSyncSearch.Text = "بحث بالاسم أو رقم الهوية" Then
                                                     txtFpSyncSearch.Text = ""
                                                     txtFpSyncSearch.ForeColor = Color.Black
                                                 End If
                                             End Sub

        ' The placeholder is restored only if the box is empty or whitespace when it loses focus.
        AddHandler txtFpSyncSearch.LostFocus, Sub()
                                                  If String.IsNullOrWhiteSpace(txtFpSyncSearch.Text) Then
                                                      txtFpSyncSearch.Text = "بحث بالاسم أو رقم الهوية"
                                                      txtFpSyncSearch.ForeColor = Color.Gray
                                                  End If
                                              End Sub

        ' Filtering happens on every keystroke. When the text is the placeholder, for example
        ' after LostFocus restores it, the filter gets an empty string so all students are shown
        ' again.
        AddHandler txtFpSyncSearch.TextChanged, Sub()
                                                    If txtFpSyncSearch.Text <> "بحث بالاسم أو رقم الهوية" Then
                                                        ApplyFpSyncStudentSearchFilter(txtFpSyncSearch.Text)
                                                    Else
                                                        ApplyFpSyncStudentSearchFilter("")
                                                    End If
                                                End Sub

        ' Layout is resumed and forced before the explicit layoutFingerprintSync call, so the
        ' action sizes the TabControl and back button from the page root's settled client size.
        pageRoot.ResumeLayout(True)
        pageRoot.PerformLayout()
        layoutFingerprintSync()

        ' Data loads only after the grid events are wired, so the first bind already triggers
        ' header styling and status coloring. The summary is updated after both loads.
        LoadFpSyncDevices()
        LoadFpSyncStudents()
        UpdateFpSyncSummary()
    End Sub

    ''' <summary>
    ''' Gives every sync button the same style: 30 pixels high, bold white text on the given color,
    ''' flat with no border, right-to-left. The caller sets the position and can change the width or
    ''' caption later.
    ''' </summary>
    Private Function CreateFpSyncButton(buttonText As String, backColorValue As Color, widthValue As Integer) As Button
        Dim btn As New Button
        btn.Text = buttonText
        btn.Width = widthValue
        btn.Height = 30
        btn.Font = New Font("Cairo", 7.6!, FontStyle.Bold)
        btn.BackColor = backColorValue
        btn.ForeColor = Color.White
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 0
        btn.Cursor = Cursors.Hand
        btn.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        btn.TextAlign = ContentAlignment.MiddleCenter
        Return btn
    End Function

End Class
