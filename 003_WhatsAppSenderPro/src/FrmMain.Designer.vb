Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents tmrClock As System.Windows.Forms.Timer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(FrmMain))
        pnlHeader = New Panel()
        lblTitle = New Label()
        pnlSidebar = New Panel()
        btnReports = New Button()
        Button2 = New Button()
        btnCloseApp = New Button()
        btnMessageLogs = New Button()
        btnSettings = New Button()
        btnAttendance = New Button()
        btnMessages = New Button()
        btnTeachers = New Button()
        btnStudents = New Button()
        pnlMainContent = New Panel()
        pnlStatusBar = New Panel()
        lblStatusTime = New Label()
        lblStatusDate = New Label()
        lblStatusUser = New Label()
        tmrClock = New Timer(components)
        pnlBody = New Panel()
        btnImport = New Button()
        btnSchoolInfo = New Button()
        btnDashboard = New Button()
        pnlHeader.SuspendLayout()
        pnlSidebar.SuspendLayout()
        pnlMainContent.SuspendLayout()
        pnlStatusBar.SuspendLayout()
        pnlBody.SuspendLayout()
        SuspendLayout()
        ' 
        ' pnlHeader
        ' 
        pnlHeader.BackColor = Color.FromArgb(CByte(35), CByte(45), CByte(65))
        pnlHeader.Controls.Add(lblTitle)
        pnlHeader.Dock = DockStyle.Top
        pnlHeader.Location = New Point(0, 0)
        pnlHeader.Name = "pnlHeader"
        pnlHeader.Size = New Size(1344, 70)
        pnlHeader.TabIndex = 0
        ' 
        ' lblTitle
        ' 
        lblTitle.BackColor = Color.White
        lblTitle.Dock = DockStyle.Fill
        lblTitle.Font = New Font("Cairo SemiBold", 18F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        lblTitle.Location = New Point(0, 0)
        lblTitle.Name = "lblTitle"
        lblTitle.Size = New Size(1344, 70)
        lblTitle.TabIndex = 0
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' pnlSidebar
        ' 
        pnlSidebar.BackColor = Color.FromArgb(CByte(25), CByte(32), CByte(45))
        pnlSidebar.Controls.Add(btnDashboard)
        pnlSidebar.Controls.Add(btnReports)
        pnlSidebar.Controls.Add(Button2)
        pnlSidebar.Controls.Add(btnCloseApp)
        pnlSidebar.Controls.Add(btnMessageLogs)
        pnlSidebar.Controls.Add(btnSettings)
        pnlSidebar.Controls.Add(btnAttendance)
        pnlSidebar.Controls.Add(btnMessages)
        pnlSidebar.Controls.Add(btnTeachers)
        pnlSidebar.Controls.Add(btnStudents)
        pnlSidebar.Controls.Add(btnImport)
        pnlSidebar.Controls.Add(btnSchoolInfo)
        pnlSidebar.Location = New Point(1104, 73)
        pnlSidebar.Name = "pnlSidebar"
        pnlSidebar.Size = New Size(240, 502)
        pnlSidebar.TabIndex = 1
        ' 
        ' btnReports
        ' 
        btnReports.BackColor = Color.FromArgb(CByte(20), CByte(28), CByte(40))
        btnReports.Cursor = Cursors.Hand
        btnReports.FlatAppearance.BorderColor = Color.FromArgb(CByte(210), CByte(215), CByte(220))
        btnReports.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(130), CByte(170))
        btnReports.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(35), CByte(45), CByte(65))
        btnReports.FlatStyle = FlatStyle.Flat
        btnReports.Font = New Font("Cairo SemiBold", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        btnReports.ForeColor = Color.White
        btnReports.Location = New Point(18, 383)
        btnReports.Name = "btnReports"
        btnReports.Size = New Size(200, 37)
        btnReports.TabIndex = 1
        btnReports.Text = "التقارير"
        btnReports.UseVisualStyleBackColor = False
        ' 
        ' Button2
        ' 
        Button2.BackColor = Color.FromArgb(CByte(20), CByte(28), CByte(40))
        Button2.Cursor = Cursors.Hand
        Button2.FlatAppearance.BorderColor = Color.FromArgb(CByte(210), CByte(215), CByte(220))
        Button2.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(130), CByte(170))
        Button2.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(35), CByte(45), CByte(65))
        Button2.FlatStyle = FlatStyle.Flat
        Button2.Font = New Font("Cairo SemiBold", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        Button2.ForeColor = Color.White
        Button2.Location = New Point(18, 344)
        Button2.Name = "Button2"
        Button2.Size = New Size(200, 37)
        Button2.TabIndex = 1
        Button2.Text = "الرفع الى نور"
        Button2.UseVisualStyleBackColor = False
        ' 
        ' btnCloseApp
        ' 
        btnCloseApp.BackColor = Color.FromArgb(CByte(20), CByte(28), CByte(40))
        btnCloseApp.Cursor = Cursors.Hand
        btnCloseApp.FlatAppearance.BorderColor = Color.FromArgb(CByte(210), CByte(215), CByte(220))
        btnCloseApp.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(130), CByte(170))
        btnCloseApp.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(35), CByte(45), CByte(65))
        btnCloseApp.FlatStyle = FlatStyle.Flat
        btnCloseApp.Font = New Font("Cairo SemiBold", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        btnCloseApp.ForeColor = Color.White
        btnCloseApp.Location = New Point(18, 460)
        btnCloseApp.Name = "btnCloseApp"
        btnCloseApp.Size = New Size(200, 37)
        btnCloseApp.TabIndex = 0
        btnCloseApp.Text = "خروج"
        btnCloseApp.UseVisualStyleBackColor = False
        ' 
        ' btnMessageLogs
        ' 
        btnMessageLogs.BackColor = Color.FromArgb(CByte(20), CByte(28), CByte(40))
        btnMessageLogs.Cursor = Cursors.Hand
        btnMessageLogs.FlatAppearance.BorderColor = Color.FromArgb(CByte(210), CByte(215), CByte(220))
        btnMessageLogs.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(130), CByte(170))
        btnMessageLogs.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(35), CByte(45), CByte(65))
        btnMessageLogs.FlatStyle = FlatStyle.Flat
        btnMessageLogs.Font = New Font("Cairo SemiBold", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        btnMessageLogs.ForeColor = Color.White
        btnMessageLogs.Location = New Point(18, 266)
        btnMessageLogs.Name = "btnMessageLogs"
        btnMessageLogs.Size = New Size(200, 37)
        btnMessageLogs.TabIndex = 0
        btnMessageLogs.Text = "سجل الرسائل"
        btnMessageLogs.UseVisualStyleBackColor = False
        ' 
        ' btnSettings
        ' 
        btnSettings.BackColor = Color.FromArgb(CByte(20), CByte(28), CByte(40))
        btnSettings.Cursor = Cursors.Hand
        btnSettings.FlatAppearance.BorderColor = Color.FromArgb(CByte(210), CByte(215), CByte(220))
        btnSettings.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(130), CByte(170))
        btnSettings.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(35), CByte(45), CByte(65))
        btnSettings.FlatStyle = FlatStyle.Flat
        btnSettings.Font = New Font("Cairo SemiBold", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        btnSettings.ForeColor = Color.White
        btnSettings.Location = New Point(18, 422)
        btnSettings.Name = "btnSettings"
        btnSettings.Size = New Size(200, 37)
        btnSettings.TabIndex = 0
        btnSettings.Text = "الرئيسية"
        btnSettings.UseVisualStyleBackColor = False
        ' 
        ' btnAttendance
        ' 
        btnAttendance.BackColor = Color.FromArgb(CByte(20), CByte(28), CByte(40))
        btnAttendance.Cursor = Cursors.Hand
        btnAttendance.FlatAppearance.BorderColor = Color.FromArgb(CByte(210), CByte(215), CByte(220))
        btnAttendance.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(130), CByte(170))
        btnAttendance.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(35), CByte(45), CByte(65))
        btnAttendance.FlatStyle = FlatStyle.Flat
        btnAttendance.Font = New Font("Cairo SemiBold", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        btnAttendance.ForeColor = Color.White
        btnAttendance.Location = New Point(18, 304)
        btnAttendance.Name = "btnAttendance"
        btnAttendance.Size = New Size(200, 37)
        btnAttendance.TabIndex = 0
        btnAttendance.Text = "الحضور والانصراف"
        btnAttendance.UseVisualStyleBackColor = False
        ' 
        ' btnMessages
        ' 
        btnMessages.BackColor = Color.FromArgb(CByte(20), CByte(28), CByte(40))
        btnMessages.Cursor = Cursors.Hand
        btnMessages.FlatAppearance.BorderColor = Color.FromArgb(CByte(210), CByte(215), CByte(220))
        btnMessages.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(130), CByte(170))
        btnMessages.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(35), CByte(45), CByte(65))
        btnMessages.FlatStyle = FlatStyle.Flat
        btnMessages.Font = New Font("Cairo SemiBold", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        btnMessages.ForeColor = Color.White
        btnMessages.Location = New Point(18, 227)
        btnMessages.Name = "btnMessages"
        btnMessages.Size = New Size(200, 37)
        btnMessages.TabIndex = 0
        btnMessages.Text = "الرسائل والتواصل"
        btnMessages.UseVisualStyleBackColor = False
        ' 
        ' btnTeachers
        ' 
        btnTeachers.BackColor = Color.FromArgb(CByte(20), CByte(28), CByte(40))
        btnTeachers.Cursor = Cursors.Hand
        btnTeachers.FlatAppearance.BorderColor = Color.FromArgb(CByte(210), CByte(215), CByte(220))
        btnTeachers.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(130), CByte(170))
        btnTeachers.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(35), CByte(45), CByte(65))
        btnTeachers.FlatStyle = FlatStyle.Flat
        btnTeachers.Font = New Font("Cairo SemiBold", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        btnTeachers.ForeColor = Color.White
        btnTeachers.Location = New Point(18, 188)
        btnTeachers.Name = "btnTeachers"
        btnTeachers.Size = New Size(200, 37)
        btnTeachers.TabIndex = 0
        btnTeachers.Text = "المعلمون"
        btnTeachers.UseVisualStyleBackColor = False
        ' 
        ' btnStudents
        ' 
        btnStudents.BackColor = Color.FromArgb(CByte(20), CByte(28), CByte(40))
        btnStudents.Cursor = Cursors.Hand
        btnStudents.FlatAppearance.BorderColor = Color.FromArgb(CByte(210), CByte(215), CByte(220))
        btnStudents.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(130), CByte(170))
        btnStudents.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(35), CByte(45), CByte(65))
        btnStudents.FlatStyle = FlatStyle.Flat
        btnStudents.Font = New Font("Cairo SemiBold", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        btnStudents.ForeColor = Color.White
        btnStudents.Location = New Point(18, 149)
        btnStudents.Name = "btnStudents"
        btnStudents.Size = New Size(200, 37)
        btnStudents.TabIndex = 0
        btnStudents.Text = "الطلاب"
        btnStudents.UseVisualStyleBackColor = False
        ' 
        ' pnlMainContent
        ' 
        pnlMainContent.BackColor = Color.FromArgb(CByte(245), CByte(247), CByte(250))
        pnlMainContent.Controls.Add(pnlStatusBar)
        pnlMainContent.Location = New Point(0, 0)
        pnlMainContent.Name = "pnlMainContent"
        pnlMainContent.Size = New Size(1344, 575)
        pnlMainContent.TabIndex = 2
        ' 
        ' pnlStatusBar
        ' 
        pnlStatusBar.BackColor = Color.FromArgb(CByte(20), CByte(28), CByte(40))
        pnlStatusBar.Controls.Add(lblStatusTime)
        pnlStatusBar.Controls.Add(lblStatusDate)
        pnlStatusBar.Controls.Add(lblStatusUser)
        pnlStatusBar.Dock = DockStyle.Bottom
        pnlStatusBar.Location = New Point(0, 539)
        pnlStatusBar.Name = "pnlStatusBar"
        pnlStatusBar.Size = New Size(1344, 36)
        pnlStatusBar.TabIndex = 0
        ' 
        ' lblStatusTime
        ' 
        lblStatusTime.AutoSize = True
        lblStatusTime.BackColor = Color.Transparent
        lblStatusTime.Font = New Font("Cairo SemiBold", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        lblStatusTime.ForeColor = Color.White
        lblStatusTime.Location = New Point(58, 3)
        lblStatusTime.Name = "lblStatusTime"
        lblStatusTime.Size = New Size(66, 33)
        lblStatusTime.TabIndex = 0
        lblStatusTime.Text = "Label1"
        lblStatusTime.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' lblStatusDate
        ' 
        lblStatusDate.AutoSize = True
        lblStatusDate.BackColor = Color.Transparent
        lblStatusDate.Font = New Font("Cairo SemiBold", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        lblStatusDate.ForeColor = Color.White
        lblStatusDate.Location = New Point(213, 3)
        lblStatusDate.Name = "lblStatusDate"
        lblStatusDate.Size = New Size(66, 33)
        lblStatusDate.TabIndex = 0
        lblStatusDate.Text = "Label1"
        lblStatusDate.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' lblStatusUser
        ' 
        lblStatusUser.AutoSize = True
        lblStatusUser.BackColor = Color.Transparent
        lblStatusUser.Font = New Font("Cairo SemiBold", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        lblStatusUser.ForeColor = Color.White
        lblStatusUser.Location = New Point(607, 3)
        lblStatusUser.Name = "lblStatusUser"
        lblStatusUser.Size = New Size(66, 33)
        lblStatusUser.TabIndex = 0
        lblStatusUser.Text = "Label1"
        lblStatusUser.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' tmrClock
        ' 
        tmrClock.Enabled = True
        tmrClock.Interval = 1000
        ' 
        ' pnlBody
        ' 
        pnlBody.Controls.Add(pnlSidebar)
        pnlBody.Controls.Add(pnlMainContent)
        pnlBody.Dock = DockStyle.Fill
        pnlBody.Location = New Point(0, 0)
        pnlBody.Margin = New Padding(0)
        pnlBody.Name = "pnlBody"
        pnlBody.RightToLeft = RightToLeft.No
        pnlBody.Size = New Size(1344, 575)
        pnlBody.TabIndex = 1
        ' 
        ' btnImport
        ' 
        btnImport.BackColor = Color.FromArgb(CByte(20), CByte(28), CByte(40))
        btnImport.Cursor = Cursors.Hand
        btnImport.FlatAppearance.BorderColor = Color.FromArgb(CByte(210), CByte(215), CByte(220))
        btnImport.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(130), CByte(170))
        btnImport.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(35), CByte(45), CByte(65))
        btnImport.FlatStyle = FlatStyle.Flat
        btnImport.Font = New Font("Cairo SemiBold", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        btnImport.ForeColor = Color.White
        btnImport.Location = New Point(18, 110)
        btnImport.Name = "btnImport"
        btnImport.Size = New Size(200, 37)
        btnImport.TabIndex = 0
        btnImport.Text = "عمليات الاستيراد"
        btnImport.UseVisualStyleBackColor = False
        ' 
        ' btnSchoolInfo
        ' 
        btnSchoolInfo.BackColor = Color.FromArgb(CByte(20), CByte(28), CByte(40))
        btnSchoolInfo.Cursor = Cursors.Hand
        btnSchoolInfo.FlatAppearance.BorderColor = Color.FromArgb(CByte(210), CByte(215), CByte(220))
        btnSchoolInfo.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(130), CByte(170))
        btnSchoolInfo.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(35), CByte(45), CByte(65))
        btnSchoolInfo.FlatStyle = FlatStyle.Flat
        btnSchoolInfo.Font = New Font("Cairo SemiBold", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        btnSchoolInfo.ForeColor = Color.White
        btnSchoolInfo.Location = New Point(18, 133)
        btnSchoolInfo.Name = "btnSchoolInfo"
        btnSchoolInfo.Size = New Size(200, 37)
        btnSchoolInfo.TabIndex = 0
        btnSchoolInfo.Text = "بيانات المدرسة"
        btnSchoolInfo.UseVisualStyleBackColor = False
        ' 
        ' btnDashboard
        ' 
        btnDashboard.BackColor = Color.FromArgb(CByte(20), CByte(28), CByte(40))
        btnDashboard.Cursor = Cursors.Hand
        btnDashboard.FlatAppearance.BorderColor = Color.FromArgb(CByte(210), CByte(215), CByte(220))
        btnDashboard.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(130), CByte(170))
        btnDashboard.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(35), CByte(45), CByte(65))
        btnDashboard.FlatStyle = FlatStyle.Flat
        btnDashboard.Font = New Font("Cairo SemiBold", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(178))
        btnDashboard.ForeColor = Color.White
        btnDashboard.Location = New Point(18, 94)
        btnDashboard.Name = "btnDashboard"
        btnDashboard.Size = New Size(200, 37)
        btnDashboard.TabIndex = 0
        btnDashboard.Text = "لوحة التحكم"
        btnDashboard.UseVisualStyleBackColor = False
        ' 
        ' FrmMain
        ' 
        AutoScaleDimensions = New SizeF(11F, 37F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        ClientSize = New Size(1344, 575)
        Controls.Add(pnlHeader)
        Controls.Add(pnlBody)
        Font = New Font("Cairo", 10F, FontStyle.Regular, GraphicsUnit.Point, CByte(178))
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Margin = New Padding(4, 6, 4, 6)
        Name = "FrmMain"
        RightToLeft = RightToLeft.Yes
        RightToLeftLayout = True
        StartPosition = FormStartPosition.CenterScreen
        WindowState = FormWindowState.Maximized
        pnlHeader.ResumeLayout(False)
        pnlSidebar.ResumeLayout(False)
        pnlMainContent.ResumeLayout(False)
        pnlStatusBar.ResumeLayout(False)
        pnlStatusBar.PerformLayout()
        pnlBody.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents pnlHeader As Panel
    Friend WithEvents lblTitle As Label
    Friend WithEvents pnlSidebar As Panel
    Friend WithEvents btnAttendance As Button
    Friend WithEvents btnMessages As Button
    Friend WithEvents btnStudents As Button
    Friend WithEvents btnSettings As Button
    Friend WithEvents pnlMainContent As Panel
    Friend WithEvents btnMessageLogs As Button
    Friend WithEvents btnCloseApp As Button
    Friend WithEvents pnlStatusBar As Panel
    Friend WithEvents lblStatusTime As Label
    Friend WithEvents lblStatusDate As Label
    Friend WithEvents lblStatusUser As Label
    Friend WithEvents btnTeachers As Button
    Friend WithEvents btnReports As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents pnlBody As Panel
    Friend WithEvents btnDashboard As Button
    Friend WithEvents btnImport As Button
    Friend WithEvents btnSchoolInfo As Button
End Class
