' Builds the student fingerprint registration page of the main form and keeps its action buttons
' in step with the current selection. The page first makes sure the fingerprint tables exist; on a
' secondary device it only checks for them. It then clears the shared selection and connection
' fields, builds a right-to-left page of four parts (device bar, filter bar, student grid, action
' bar) and wires their events to handlers elsewhere in the partial class. The state fields set by
' those handlers are read by the button-state methods to decide what is enabled. Each bar lays out
' its controls once when built and again on every Resize, measuring from its right edge.
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Prepares the two student fingerprint tables before the page uses them. A secondary device
    ''' never changes the schema and only checks it. The main device creates whichever tables are
    ''' missing.
    ''' </summary>
    Private Sub EnsureStudentFingerprintsTable()
        ' A secondary device shares a database whose schema the main device owns. Here the tables
        ' are only checked, and the page refuses to open if they are not there yet.
        If ModuleConnection.IsSecondaryDevice Then
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()
                ' OBJECT_ID returns NULL for a missing user table, so the CASE gives 1 only when
                ' both tables exist. If either one is missing, it gives 0.
                Using cmd As New SqlCommand("SELECT CASE WHEN " & vbCrLf & "OBJECT_ID(N'dbo.StudentFingerprints',N'U') IS NOT NULL AND OBJECT_ID(N'dbo.StudentFingerprintDeviceUsers',N'U') IS NOT NULL" & vbCrLf & " THEN 1 ELSE 0 END", conn)
                    ' Any result other than 1 throws. ShowStudentFingerprints does not catch this,
                    ' so the page is not built at all on an unprepared secondary database.
                    If Convert.ToInt32(cmd.ExecuteScalar()) <> 1 Then
                        Throw New InvalidOperationException("Secondary school database schema is not ready. Run the main-device database update first.")
                    End If
                    ' Leaves before the creation block, so a secondary device never runs DDL.
                    Return
                End Using
            End Using
        End If
        Using conn As New SqlConnection(ModuleConnection.ConnectionString)
            conn.Open()
            ' Each CREATE is guarded by IF OBJECT_ID IS NULL, so the batch can run on every page
            ' visit without error; an existing table is left as it is, even if its columns differ.
            ' The unique constraints allow one fingerprint row per device, national ID and finger
            ' index, and one device-user row per device and national ID. RegisteredAt and SentAt
            ' default to the server's GETDATE, and IsActive defaults to 1.
            Dim sql As String = "IF OBJECT_ID(N'dbo.StudentFingerprints', N'U') IS NULL BEGIN CREATE TABLE dbo.StudentFingerprints (StudentFingerprintID INT IDENTITY(1,1) NOT NULL PRIMARY KEY, ContactID INT NOT NULL, NationalID NVARCHAR(20) NOT NULL, DeviceID INT NOT NULL, FingerIndex INT NOT NULL, TemplateData VARBINARY(MAX) NULL, RegisteredAt DATETIME NOT NULL CONSTRAINT DF_StudentFingerprints_RegisteredAt DEFAULT(GETDATE()), IsActive BIT NOT NULL CONSTRAINT DF_StudentFingerprints_IsActive DEFAULT(1), CONSTRAINT UQ_StudentFingerprints_DeviceStudentFinger UNIQUE(DeviceID, NationalID, FingerIndex)); END; IF OBJECT_ID(N'dbo.StudentFingerprintDeviceUsers', N'U') IS NULL BEGIN CREATE TABLE dbo.StudentFingerprintDeviceUsers (StudentDeviceUserID INT IDENTITY(1,1) NOT NULL PRIMARY KEY, ContactID INT NOT NULL, NationalID NVARCHAR(20) NOT NULL, DeviceID INT NOT NULL, SentAt DATETIME NOT NULL CONSTRAINT DF_StudentFingerprintDeviceUsers_SentAt DEFAULT(GETDATE()), IsActive BIT NOT NULL CONSTRAINT DF_StudentFingerprintDeviceUsers_Active DEFAULT(1), CONSTRAINT UQ_StudentFingerprintDeviceUsers_DeviceStudent UNIQUE(DeviceID, NationalID)); END"
            Using cmd As New SqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
                Return
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds the page in a fixed order: schema checks, state reset, controls, event wiring, then
    ''' data loading. Handlers are attached before the lists are filled, so the first device
    ''' selection already runs its handler.
    ''' </summary>
    Private Sub ShowStudentFingerprints()
        ' The device table is ensured before the student tables. Any exception from either call
        ' stops the build before a page container is created.
        EnsureFingerprintDevicesTable()
        EnsureStudentFingerprintsTable()
        ' The reset runs before the new controls exist. Its Nothing checks cover the first visit;
        ' on later visits it resets the previous page's button instances, which are then replaced
        ' below.
        ResetStudentFingerprintScreenState()
        Dim pagePanel As Panel = CreatePageContainer("تسجيل البصمات", "اختيار الجهاز والطالب ثم إرسال رقم الهوية وتسجيل بصمات الأصابع")
        ' Paired with ResumeLayout(True) at the end, so the many position and size assignments do
        ' not each trigger a layout pass.
        pagePanel.SuspendLayout()
        pagePanel.BackColor = Color.FromArgb(247, 249, 252)
        pagePanel.RightToLeft = System.Windows.Forms.RightToLeft.Yes

        Dim topPanel As New Panel()
        topPanel.Left = 24
        topPanel.Top = 132
        ' Width is the page width minus 24 px margins on each side, never below 650. For example,
        ' a 900 px client area gives 852, and a 600 px one still gives 650.
        topPanel.Width = Math.Max(650, pagePanel.ClientSize.Width - 48)
        topPanel.Height = 70
        topPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        topPanel.BackColor = Color.White
        topPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        ' The bar itself is left-to-right while its children are right-to-left, so the Left values
        ' computed below are literal pixel positions. The device group sits at the right edge and
        ' the search box at the left.
        topPanel.RightToLeft = System.Windows.Forms.RightToLeft.No

        Dim lblDevice As New Label()
        lblDevice.Text = "جهاز البصمة"
        lblDevice.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
        lblDevice.ForeColor = Color.FromArgb(35, 45, 65)
        lblDevice.TextAlign = ContentAlignment.MiddleRight
        lblDevice.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        lblDevice.AutoSize = False
        lblDevice.Width = 105
        lblDevice.Height = 26
        lblDevice.Top = 2
        lblDevice.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        cmbStudentFingerprintDevice = New ComboBox()
        cmbStudentFingerprintDevice.DropDownStyle = ComboBoxStyle.DropDownList
        cmbStudentFingerprintDevice.Font = New Font("Cairo", 8.5F, FontStyle.Regular)
        cmbStudentFingerprintDevice.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        cmbStudentFingerprintDevice.Width = 260
        cmbStudentFingerprintDevice.Height = 30
        cmbStudentFingerprintDevice.Top = 29
        cmbStudentFingerprintDevice.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        btnStudentFingerprintConnect = CreateFingerprintArtButton("اتصال", Color.White, 90)
        ' Starts in the disconnected look (enabled, white), since no device is connected when the
        ' page opens.
        SetStudentFingerprintConnectButtonState(False)
        btnStudentFingerprintConnect.Top = 28
        btnStudentFingerprintConnect.Height = 30
        btnStudentFingerprintConnect.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnStudentFingerprintConnect.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        lblStudentFingerprintConnection = New Label()
        lblStudentFingerprintConnection.Text = "● غير متصل"
        lblStudentFingerprintConnection.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
        lblStudentFingerprintConnection.ForeColor = Color.FromArgb(210, 55, 65)
        lblStudentFingerprintConnection.TextAlign = ContentAlignment.MiddleRight
        lblStudentFingerprintConnection.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        lblStudentFingerprintConnection.AutoSize = False
        lblStudentFingerprintConnection.Width = 185
        lblStudentFingerprintConnection.Height = 32
        lblStudentFingerprintConnection.Top = 28
        lblStudentFingerprintConnection.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        Dim lblSearch As New Label()
        lblSearch.Text = "بحث عن طالب"
        lblSearch.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
        lblSearch.ForeColor = Color.FromArgb(35, 45, 65)
        lblSearch.TextAlign = ContentAlignment.MiddleRight
        lblSearch.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        lblSearch.AutoSize = False
        lblSearch.Width = 110
        lblSearch.Height = 26
        lblSearch.Left = 18
        lblSearch.Top = 2
        lblSearch.Anchor = AnchorStyles.Top Or AnchorStyles.Left

        txtStudentFingerprintSearch = New TextBox()
        ' This placeholder text is compared literally in GetStudentFingerprintSearchText, so
        ' changing it here means changing it there too, or the placeholder will be treated as a
        ' real search term.
        txtStudentFingerprintSearch.Text = "اكتب الاسم أو رقم الهوية"
        txtStudentFingerprintSearch.Font = New Font("Cairo", 8.5F, FontStyle.Regular)
        txtStudentFingerprintSearch.ForeColor = Color.FromArgb(135, 142, 155)
        txtStudentFingerprintSearch.TextAlign = HorizontalAlignment.Center
        txtStudentFingerprintSearch.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        txtStudentFingerprintSearch.Width = 290
        txtStudentFingerprintSearch.Height = 30
        txtStudentFingerprintSearch.Left = 18
        txtStudentFingerprintSearch.Top = 29
        txtStudentFingerprintSearch.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        AddHandler txtStudentFingerprintSearch.GotFocus, AddressOf txtStudentFingerprintSearch_Enter
        AddHandler txtStudentFingerprintSearch.LostFocus, AddressOf txtStudentFingerprintSearch_Leave
        ' TextChanged fires on every edit and on any assignment to Text, including a placeholder
        ' swap, so the grid refresh handler runs on each of these.
        AddHandler txtStudentFingerprintSearch.TextChanged, AddressOf BtnRefreshPResent_Click

        topPanel.Controls.Add(lblDevice)
        topPanel.Controls.Add(cmbStudentFingerprintDevice)
        topPanel.Controls.Add(btnStudentFingerprintConnect)
        topPanel.Controls.Add(lblStudentFingerprintConnection)
        topPanel.Controls.Add(lblSearch)
        topPanel.Controls.Add(txtStudentFingerprintSearch)
        ' Repeats the layout below whenever the bar's size changes, because anchoring alone would
        ' not keep the status label's width between the search box and the connect button.
        AddHandler topPanel.Resize, Sub(sender, args)
                                        Dim resizeRight As Integer = topPanel.ClientSize.Width - 18
                                        lblDevice.Left = resizeRight - lblDevice.Width
                                        cmbStudentFingerprintDevice.Left = resizeRight - cmbStudentFingerprintDevice.Width
                                        btnStudentFingerprintConnect.Left = cmbStudentFingerprintDevice.Left - btnStudentFingerprintConnect.Width - 10
                                        Dim resizeStatusLeft As Integer = txtStudentFingerprintSearch.Right + 14
                                        Dim resizeStatusRight As Integer = btnStudentFingerprintConnect.Left - 10
                                        lblStudentFingerprintConnection.Left = resizeStatusLeft
                                        ' The 110 px floor keeps the status label readable when
                                        ' the bar is narrow, even if it then overlaps the connect
                                        ' button.
                                        lblStudentFingerprintConnection.Width = Math.Max(110, resizeStatusRight - resizeStatusLeft)
                                    End Sub
        ' The first layout pass. Resize does not fire until the size actually changes, so
        ' positions must be set once here. With an 852 px bar, the right edge is 834, the device
        ' label is at 729 and the device combo (260 wide) at 574. The status label starts at
        ' 18+290+14 = 322.
        Dim deviceRight As Integer = topPanel.ClientSize.Width - 18
        lblDevice.Left = deviceRight - lblDevice.Width
        cmbStudentFingerprintDevice.Left = deviceRight - cmbStudentFingerprintDevice.Width
        btnStudentFingerprintConnect.Left = cmbStudentFingerprintDevice.Left - btnStudentFingerprintConnect.Width - 10
        Dim statusLeft As Integer = txtStudentFingerprintSearch.Right + 14
        Dim statusRight As Integer = btnStudentFingerprintConnect.Left - 10
        lblStudentFingerprintConnection.Left = statusLeft
        lblStudentFingerprintConnection.Width = Math.Max(110, statusRight - statusLeft)

        Dim filterPanel As New Panel()
        filterPanel.Left = 24
        filterPanel.Top = 210
        filterPanel.Width = Math.Max(650, pagePanel.ClientSize.Width - 48)
        filterPanel.Height = 42
        filterPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        filterPanel.BackColor = Color.White
        filterPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        filterPanel.RightToLeft = System.Windows.Forms.RightToLeft.Yes

        Dim lblGrade As New Label()
        lblGrade.Text = "الصف"
        lblGrade.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        lblGrade.ForeColor = Color.FromArgb(35, 45, 65)
        lblGrade.TextAlign = ContentAlignment.MiddleRight
        lblGrade.AutoSize = False
        lblGrade.Size = New Size(45, 28)
        lblGrade.Top = 6
        lblGrade.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        cmbStudentFingerprintGradeFilter = CreateStudentFingerprintFilterCombo(165)
        cmbStudentFingerprintGradeFilter.Top = 6
        cmbStudentFingerprintGradeFilter.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        Dim lblClass As New Label()
        lblClass.Text = "الفصل"
        lblClass.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        lblClass.ForeColor = Color.FromArgb(35, 45, 65)
        lblClass.TextAlign = ContentAlignment.MiddleRight
        lblClass.AutoSize = False
        lblClass.Size = New Size(50, 28)
        lblClass.Top = 6
        lblClass.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        cmbStudentFingerprintClassFilter = CreateStudentFingerprintFilterCombo(165)
        cmbStudentFingerprintClassFilter.Top = 6
        cmbStudentFingerprintClassFilter.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        Dim lblStatus As New Label()
        lblStatus.Text = "الحالة"
        lblStatus.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        lblStatus.ForeColor = Color.FromArgb(35, 45, 65)
        lblStatus.TextAlign = ContentAlignment.MiddleRight
        lblStatus.AutoSize = False
        lblStatus.Size = New Size(55, 28)
        lblStatus.Top = 6
        lblStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        cmbStudentFingerprintStatusFilter = CreateStudentFingerprintFilterCombo(170)
        cmbStudentFingerprintStatusFilter.Top = 6
        cmbStudentFingerprintStatusFilter.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' Index 0 is the all-statuses choice and is selected before the SelectedIndexChanged
        ' handlers are attached, so filling the list fires no filter refresh.
        cmbStudentFingerprintStatusFilter.Items.Clear()
        cmbStudentFingerprintStatusFilter.Items.Add("كل الحالات")
        cmbStudentFingerprintStatusFilter.Items.Add("تم الإرسال")
        cmbStudentFingerprintStatusFilter.Items.Add("لم يرسل")
        cmbStudentFingerprintStatusFilter.Items.Add("لديه بصمة")
        cmbStudentFingerprintStatusFilter.Items.Add("بدون بصمة")
        cmbStudentFingerprintStatusFilter.SelectedIndex = 0

        filterPanel.Controls.Add(lblGrade)
        filterPanel.Controls.Add(cmbStudentFingerprintGradeFilter)
        filterPanel.Controls.Add(lblClass)
        filterPanel.Controls.Add(cmbStudentFingerprintClassFilter)
        filterPanel.Controls.Add(lblStatus)
        filterPanel.Controls.Add(cmbStudentFingerprintStatusFilter)
        ' Chains the filter controls leftward from the right edge: 5 px between each label and its
        ' combo, 14 px between groups.
        AddHandler filterPanel.Resize, Sub(sender, args)
                                           Dim resizeRight As Integer = filterPanel.ClientSize.Width - 12
                                           lblGrade.Left = resizeRight - lblGrade.Width
                                           cmbStudentFingerprintGradeFilter.Left = lblGrade.Left - cmbStudentFingerprintGradeFilter.Width - 5
                                           lblClass.Left = cmbStudentFingerprintGradeFilter.Left - lblClass.Width - 14
                                           cmbStudentFingerprintClassFilter.Left = lblClass.Left - cmbStudentFingerprintClassFilter.Width - 5
                                           lblStatus.Left = cmbStudentFingerprintClassFilter.Left - lblStatus.Width - 14
                                           cmbStudentFingerprintStatusFilter.Left = lblStatus.Left - cmbStudentFingerprintStatusFilter.Width - 5
                                       End Sub
        ' With an 852 px panel, the right edge is 840. The grade label is at 795 and its combo at
        ' 625, the class label at 561 and its combo at 391, the status label at 322 and its combo
        ' at 147.
        Dim filterRight As Integer = filterPanel.ClientSize.Width - 12
        lblGrade.Left = filterRight - lblGrade.Width
        cmbStudentFingerprintGradeFilter.Left = lblGrade.Left - cmbStudentFingerprintGradeFilter.Width - 5
        lblClass.Left = cmbStudentFingerprintGradeFilter.Left - lblClass.Width - 14
        cmbStudentFingerprintClassFilter.Left = lblClass.Left - cmbStudentFingerprintClassFilter.Width - 5
        lblStatus.Left = cmbStudentFingerprintClassFilter.Left - lblStatus.Width - 14
        cmbStudentFingerprintStatusFilter.Left = lblStatus.Left - cmbStudentFingerprintStatusFilter.Width - 5
        ' The grade filter has its own handler, while class and status share one. They are
        ' attached only after the combos are created and preselected.
        AddHandler cmbStudentFingerprintGradeFilter.SelectedIndexChanged, AddressOf cmbStudentFingerprintGradeFilter_SelectedIndexChanged
        AddHandler cmbStudentFingerprintClassFilter.SelectedIndexChanged, AddressOf StudentFingerprintFilter_SelectedIndexChanged
        AddHandler cmbStudentFingerprintStatusFilter.SelectedIndexChanged, AddressOf StudentFingerprintFilter_SelectedIndexChanged

        dgvStudentFingerprints = New DataGridView()
        dgvStudentFingerprints.Left = 24
        dgvStudentFingerprints.Top = 260
        dgvStudentFingerprints.Width = Math.Max(650, pagePanel.ClientSize.Width - 48)
        ' The grid runs from 260 to 76 px above the page bottom, never shorter than 180. The
        ' bottom bar starts 66 px above the bottom, which leaves a 10 px gap. For example, a 700
        ' px page gives a 364 px tall grid ending at 624, and the bar at 634.
        dgvStudentFingerprints.Height = Math.Max(180, pagePanel.ClientSize.Height - 336)
        dgvStudentFingerprints.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvStudentFingerprints.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        dgvStudentFingerprints.AllowUserToAddRows = False
        dgvStudentFingerprints.AllowUserToDeleteRows = False
        dgvStudentFingerprints.AllowUserToResizeRows = False
        dgvStudentFingerprints.AllowUserToResizeColumns = False
        dgvStudentFingerprints.ReadOnly = False
        dgvStudentFingerprints.MultiSelect = False
        dgvStudentFingerprints.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvStudentFingerprints.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvStudentFingerprints.BackgroundColor = Color.White
        dgvStudentFingerprints.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        StyleModernGrid(dgvStudentFingerprints)

        Dim bottomPanel As New Panel()
        bottomPanel.Left = 24
        bottomPanel.Width = Math.Max(650, pagePanel.ClientSize.Width - 48)
        bottomPanel.Height = 46
        ' Placed from the current page height and anchored to the bottom, so it stays 20 px above
        ' the bottom edge as the page grows.
        bottomPanel.Top = pagePanel.ClientSize.Height - 66
        bottomPanel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        bottomPanel.BackColor = Color.White
        bottomPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        bottomPanel.RightToLeft = System.Windows.Forms.RightToLeft.Yes

        Dim btnBack = CreateStandardScreenBackButton("btnBackStudentFingerprints")
        btnBack.Left = 12
        btnBack.Top = 3
        btnBack.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        AddHandler btnBack.Click, AddressOf btnBackFromStudentFingerprint_Click

        lblStudentFingerprintSelected = New Label()
        lblStudentFingerprintSelected.Text = "لم يتم اختيار طالب"
        lblStudentFingerprintSelected.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
        lblStudentFingerprintSelected.ForeColor = Color.FromArgb(70, 80, 95)
        lblStudentFingerprintSelected.TextAlign = ContentAlignment.MiddleRight
        lblStudentFingerprintSelected.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        lblStudentFingerprintSelected.AutoSize = False
        lblStudentFingerprintSelected.Height = 32
        lblStudentFingerprintSelected.Top = 6
        lblStudentFingerprintSelected.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        btnStudentFingerprintSend = CreateFingerprintArtButton("إرسال رقم الهوية", Color.FromArgb(35, 105, 190), 115)
        btnStudentFingerprintSend.Height = 30
        btnStudentFingerprintSend.Top = 7
        ' All three action buttons start disabled, and the state methods below decide whether any
        ' may be enabled.
        btnStudentFingerprintSend.Enabled = False
        btnStudentFingerprintSend.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        btnStudentFingerprintAdd = CreateFingerprintArtButton("التسجيل بواسطة جهاز الشبكة", Color.FromArgb(0, 137, 123), 190)
        btnStudentFingerprintAdd.Height = 30
        btnStudentFingerprintAdd.Top = 7
        btnStudentFingerprintAdd.Enabled = False
        btnStudentFingerprintAdd.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        btnStudentFingerprintUsb = CreateFingerprintArtButton("التسجيل بواسطة USB", Color.FromArgb(230, 81, 0), 155)
        btnStudentFingerprintUsb.Height = 30
        btnStudentFingerprintUsb.Top = 7
        btnStudentFingerprintUsb.Enabled = False
        btnStudentFingerprintUsb.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        ' At this point the selection fields were just cleared by the reset, so these calls leave
        ' the actions disabled and styled gray.
        UpdateStudentFingerprintActionButtonState()
        UpdateStudentFingerprintUsbButtonState()

        bottomPanel.Controls.Add(btnBack)
        bottomPanel.Controls.Add(lblStudentFingerprintSelected)
        bottomPanel.Controls.Add(btnStudentFingerprintSend)
        bottomPanel.Controls.Add(btnStudentFingerprintUsb)
        bottomPanel.Controls.Add(btnStudentFingerprintAdd)
        ' Keeps the back button above the selected-student label, whose computed bounds start 12
        ' px to its right but could overlap on a narrow bar.
        btnBack.BringToFront()
        ' Lays out the action buttons leftward from the right edge with 8 px gaps. The
        ' selected-student label fills the space between the back button and the send button,
        ' never below 120 px.
        AddHandler bottomPanel.Resize, Sub(sender, args)
                                           Dim resizeRight As Integer = bottomPanel.ClientSize.Width - 12
                                           btnStudentFingerprintAdd.Left = resizeRight - btnStudentFingerprintAdd.Width
                                           btnStudentFingerprintUsb.Left = btnStudentFingerprintAdd.Left - btnStudentFingerprintUsb.Width - 8
                                           btnStudentFingerprintSend.Left = btnStudentFingerprintUsb.Left - btnStudentFingerprintSend.Width - 8
                                           btnBack.Left = 12
                                           btnBack.Top = 3
                                           lblStudentFingerprintSelected.Left = btnBack.Right + 12
                                           lblStudentFingerprintSelected.Width = Math.Max(120, btnStudentFingerprintSend.Left - lblStudentFingerprintSelected.Left - 12)
                                       End Sub
        Dim bottomRight As Integer = bottomPanel.ClientSize.Width - 12
        btnStudentFingerprintAdd.Left = bottomRight - btnStudentFingerprintAdd.Width
        btnStudentFingerprintUsb.Left = btnStudentFingerprintAdd.Left - btnStudentFingerprintUsb.Width - 8
        btnStudentFingerprintSend.Left = btnStudentFingerprintUsb.Left - btnStudentFingerprintSend.Width - 8
        btnBack.Left = 12
        btnBack.Top = 3
        lblStudentFingerprintSelected.Left = btnBack.Right + 12
        lblStudentFingerprintSelected.Width = Math.Max(120, btnStudentFingerprintSend.Left - lblStudentFingerprintSelected.Left - 12)

        ' Panels are added and then brought to front in page order, so later parts draw above
        ' earlier ones where their bounds meet.
        pagePanel.Controls.Add(topPanel)
        pagePanel.Controls.Add(filterPanel)
        pagePanel.Controls.Add(dgvStudentFingerprints)
        pagePanel.Controls.Add(bottomPanel)
        topPanel.BringToFront()
        filterPanel.BringToFront()
        dgvStudentFingerprints.BringToFront()
        bottomPanel.BringToFront()

        ' Wired before LoadStudentFingerprintDevices, so setting SelectedIndex to 0 below runs the
        ' device-selection handler for the first device.
        AddHandler cmbStudentFingerprintDevice.SelectedIndexChanged, AddressOf cmbStudentFingerprintDevice_SelectedIndexChanged
        AddHandler btnStudentFingerprintConnect.Click, AddressOf btnStudentFingerprintConnect_Click
        AddHandler dgvStudentFingerprints.SelectionChanged, AddressOf dgvStudentFingerprints_SelectionChanged
        AddHandler dgvStudentFingerprints.ColumnHeaderMouseClick, AddressOf dgvStudentFingerprints_ColumnHeaderMouseClick
        AddHandler dgvStudentFingerprints.CurrentCellDirtyStateChanged, AddressOf dgvStudentFingerprints_CurrentCellDirtyStateChanged
        AddHandler btnStudentFingerprintSend.Click, AddressOf btnStudentFingerprintSend_Click
        AddHandler btnStudentFingerprintAdd.Click, AddressOf btnStudentFingerprintAdd_Click
        AddHandler btnStudentFingerprintUsb.Click, AddressOf btnStudentFingerprintUsb_Click

        LoadStudentFingerprintDevices()
        ' With no registered devices, the combo stays empty and the status label shows that no
        ' devices exist instead of the disconnected text.
        If cmbStudentFingerprintDevice.Items.Count > 0 Then
            cmbStudentFingerprintDevice.SelectedIndex = 0
        Else
            lblStudentFingerprintConnection.Text = "لا توجد أجهزة مسجلة"
        End If
        LoadStudentFingerprintFilterLists()
        ' The first load uses an empty search string, because the search box still holds its
        ' placeholder.
        LoadStudentFingerprintsGrid("")
        ' Restores the disconnected look after the device selection above. This ensures the page
        ' always opens with the connect button enabled.
        SetStudentFingerprintConnectButtonState(False)
        UpdateStudentFingerprintSendButtonState()
        UpdateStudentFingerprintActionButtonState()
        pagePanel.ResumeLayout(True)
        pagePanel.PerformLayout()
    End Sub

    ''' <summary>
    ''' Clears the selected student, the last national ID sent with its device, and the connected
    ''' device ID. After this, no device matches the connected ID unless a device has ID 0.
    ''' </summary>
    Private Sub ResetStudentFingerprintScreenState()
        selectedStudentFingerprintContactId = 0
        selectedStudentFingerprintNationalId = ""
        selectedStudentFingerprintName = ""
        selectedStudentFingerprintCount = 0
        selectedStudentFingerprintIdentitySent = False
        studentFingerprintSentNationalId = ""
        studentFingerprintSentDeviceId = 0
        studentFingerprintConnectedDeviceId = 0
        If btnStudentFingerprintSend IsNot Nothing Then
            btnStudentFingerprintSend.Enabled = False
            btnStudentFingerprintSend.Text = "إرسال رقم الهوية"
        End If
        If btnStudentFingerprintAdd IsNot Nothing Then
            btnStudentFingerprintAdd.Enabled = False
            btnStudentFingerprintAdd.Text = "التسجيل بواسطة جهاز الشبكة"
        End If
        If btnStudentFingerprintUsb IsNot Nothing Then
            btnStudentFingerprintUsb.Enabled = False
            btnStudentFingerprintUsb.Text = "التسجيل بواسطة USB"
        End If
        SetStudentFingerprintConnectButtonState(False)
    End Sub

    ''' <summary>
    ''' Connected means a green, disabled button with no hand cursor, so a second connect cannot be
    ''' started. Disconnected means a white, enabled button with green text.
    ''' </summary>
    Private Sub SetStudentFingerprintConnectButtonState(isConnected As Boolean)
        If btnStudentFingerprintConnect IsNot Nothing Then
            btnStudentFingerprintConnect.FlatStyle = FlatStyle.Flat
            btnStudentFingerprintConnect.FlatAppearance.BorderSize = 1
            If isConnected Then
                btnStudentFingerprintConnect.Text = "متصل"
                btnStudentFingerprintConnect.Enabled = False
                btnStudentFingerprintConnect.Cursor = Cursors.Default
                btnStudentFingerprintConnect.BackColor = Color.FromArgb(46, 125, 50)
                btnStudentFingerprintConnect.ForeColor = Color.White
                btnStudentFingerprintConnect.FlatAppearance.BorderColor = Color.FromArgb(46, 125, 50)
                Return
            End If
            btnStudentFingerprintConnect.Text = "اتصال"
            btnStudentFingerprintConnect.Enabled = True
            btnStudentFingerprintConnect.Cursor = Cursors.Hand
            btnStudentFingerprintConnect.BackColor = Color.White
            btnStudentFingerprintConnect.ForeColor = Color.FromArgb(46, 125, 50)
            btnStudentFingerprintConnect.FlatAppearance.BorderColor = Color.FromArgb(46, 125, 50)
        End If
    End Sub

    ''' <summary>
    ''' Enables the network-device registration button only when several conditions hold: the
    ''' connected device is the selected one, a student with a contact ID and national ID is
    ''' selected, and that student's identity is known to be on the device.
    ''' </summary>
    Private Sub UpdateStudentFingerprintActionButtonState()
        If btnStudentFingerprintAdd IsNot Nothing Then
            Dim device As StudentFingerprintDeviceItem = GetSelectedStudentFingerprintDevice()
            ' The SDK flag and object must both be set, and the connected device ID must equal the
            ' selected device's ID. Switching the combo to another device therefore disables the
            ' button until that device is connected.
            Dim isConnected As Boolean = fingerprintSdkConnected AndAlso fingerprintSdk IsNot Nothing AndAlso device IsNot Nothing AndAlso studentFingerprintConnectedDeviceId = device.DeviceID
            ' Identity counts as ready in three cases: it was marked sent, the student already has
            ' fingerprints, or this exact national ID was last sent to the selected device. For
            ' example, an ID sent to device 3 passes with device 3 selected but not with device 4,
            ' unless one of the other two conditions holds.
            Dim identityReady As Boolean = selectedStudentFingerprintIdentitySent OrElse selectedStudentFingerprintCount > 0 OrElse (studentFingerprintSentNationalId <> "" AndAlso studentFingerprintSentNationalId = selectedStudentFingerprintNationalId AndAlso studentFingerprintSentDeviceId = If(device Is Nothing, 0, device.DeviceID))
            ' Any missing precondition forces False; otherwise identity readiness decides.
            btnStudentFingerprintAdd.Enabled = If(Not isConnected OrElse selectedStudentFingerprintContactId <= 0 OrElse selectedStudentFingerprintNationalId = "", False, identityReady)
            btnStudentFingerprintAdd.FlatStyle = FlatStyle.Flat
            btnStudentFingerprintAdd.FlatAppearance.BorderSize = 0
            ' A student with 2 fingerprints sees a manage caption ending in "(2)". The caption
            ' changes whether or not the button is enabled.
            If selectedStudentFingerprintCount > 0 Then
                btnStudentFingerprintAdd.Text = "إدارة بصمات جهاز الشبكة (" & selectedStudentFingerprintCount.ToString() & ")"
            Else
                btnStudentFingerprintAdd.Text = "التسجيل بواسطة جهاز الشبكة"
            End If
            ' Enabled and disabled get distinct colors and cursors, since flat buttons give little
            ' visual cue of being disabled on their own.
            If btnStudentFingerprintAdd.Enabled Then
                btnStudentFingerprintAdd.BackColor = Color.FromArgb(0, 137, 123)
                btnStudentFingerprintAdd.ForeColor = Color.White
                btnStudentFingerprintAdd.Cursor = Cursors.Hand
                Return
            End If
            btnStudentFingerprintAdd.BackColor = Color.FromArgb(220, 224, 230)
            btnStudentFingerprintAdd.ForeColor = Color.FromArgb(125, 132, 145)
            btnStudentFingerprintAdd.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Returns the text to search by. It is empty when the search box has not been created or still
    ''' shows its placeholder. Trimming happens before the placeholder comparison, so surrounding
    ''' spaces do not stop the match.
    ''' </summary>
    Private Function GetStudentFingerprintSearchText() As String
        Dim result As String
        If txtStudentFingerprintSearch Is Nothing Then
            result = ""
        Else
            Dim searchText As String = txtStudentFingerprintSearch.Text.Trim()
            If searchText = "اكتب الاسم أو رقم الهوية" Then
                result = ""
            Else
                result = searchText
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Makes one filter combo of the given width. DropDownList lets the user pick only from the
    ''' list, so the filter handlers never see free-typed text.
    ''' </summary>
    Private Function CreateStudentFingerprintFilterCombo(comboWidth As Integer) As ComboBox
        Return New ComboBox() With {
            .Width = comboWidth,
            .Height = 28,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .FlatStyle = FlatStyle.Standard,
            .Font = New Font("Cairo", 8.0F, FontStyle.Regular),
            .RightToLeft = System.Windows.Forms.RightToLeft.Yes
        }
    End Function
End Class
