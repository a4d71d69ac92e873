' Builds, at run time, a right-to-left form for picking synced students from the database and
' sending them one notification. It then posts that notification for each student to a configured
' HTTP endpoint and logs every attempt. Load reads the channel switches from SystemSettings first,
' because BuildScreen uses them to check and enable the channel boxes. It then fills the grade,
' class, student and template lists in that order, so each later query can read the text of the
' combo filled before it. The DataTable dtStudents is the shared state: the grid edits its
' SelectStudent column, the selected list is rebuilt from it, and sending walks its ticked rows.
Option Strict On
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports System.Net
Imports System.Text

Public Class FrmSendUnifiedMessage

    ''' <summary>
    ''' Holds the filtered students. It is rebuilt from scratch by every LoadStudents call, so ticks
    ''' are lost whenever the grade or class filter changes. The grid binds to it, and
    ''' UpdateSelectedStudentsList and GetSelectedRows read its SelectStudent column directly rather
    ''' than the grid's cells.
    ''' </summary>
    Private dtStudents As DataTable

    ''' <summary>
    ''' The three channel flags stay False unless LoadChannelsSettings finds the setting stored as
    ''' exactly "1". When False, the matching checkbox is built unchecked and disabled, so the user
    ''' cannot turn that channel on.
    ''' </summary>
    Private enableWhatsApp As Boolean = False
    Private enableSMS As Boolean = False
    Private enableAppNotification As Boolean = False
    ''' <summary>
    ''' Can hold either a full endpoint path or a server base address.
    ''' SendAppNotificationByStudentNationalId rewrites known paths and appends the endpoint path
    ''' when none is present.
    ''' </summary>
    Private appNotificationApiUrl As String = ""

    Private Sub FrmSendUnifiedMessage_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "إرسال موحد"
        Me.BackColor = Color.FromArgb(245, 247, 250)
        Me.RightToLeft = RightToLeft.Yes
        Me.RightToLeftLayout = True
        Me.FormBorderStyle = FormBorderStyle.Sizable

        ' The order matters: the settings must be loaded before BuildScreen reads the enable
        ' flags. LoadClasses filters on the grade combo's text, and LoadStudents filters on both
        ' combos, so the grade and class lists must already hold their "الكل" (all) entry
        ' selected.
        LoadChannelsSettings()
        BuildScreen()
        LoadGrades()
        LoadClasses()
        LoadStudents()
        LoadTemplates()
    End Sub

    Private Sub FrmSendUnifiedMessage_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' Resize can be raised before Load has built the panels, so layout runs only once pnlMain
        ' exists.
        If pnlMain IsNot Nothing Then ArrangeLayout()
    End Sub

    Private Sub BuildScreen()
        ' Clears any controls already on the form, so the whole screen is exactly the set of
        ' controls created below.
        Controls.Clear()

        pnlMain = New Panel()
        pnlMain.Dock = DockStyle.Fill
        pnlMain.BackColor = Color.White
        pnlMain.Padding = New Padding(0)
        pnlMain.AutoScroll = False
        Me.Controls.Add(pnlMain)

        ' ===== لوحة اختيار الطلاب =====
        pnlStudents = New Panel()
        pnlStudents.BackColor = Color.White
        pnlStudents.BorderStyle = BorderStyle.FixedSingle
        pnlMain.Controls.Add(pnlStudents)

        Dim lblStudentsHeader As New Label()
        lblStudentsHeader.Name = "lblStudentsHeader"
        lblStudentsHeader.Text = "اختيار الطلاب"
        lblStudentsHeader.Dock = DockStyle.Top
        lblStudentsHeader.Height = 38
        lblStudentsHeader.TextAlign = ContentAlignment.MiddleCenter
        lblStudentsHeader.Font = New Font("Cairo", 12, FontStyle.Bold)
        lblStudentsHeader.ForeColor = Color.White
        lblStudentsHeader.BackColor = Color.FromArgb(35, 45, 65)
        pnlStudents.Controls.Add(lblStudentsHeader)

        Dim lblGrade As Label = CreateLabel("الصف")
        lblGrade.Name = "lblGrade"
        pnlStudents.Controls.Add(lblGrade)

        cmbGrade = CreateCombo()
        cmbGrade.Name = "cmbGrade"
        ' Grade and class both route to FilterChanged, which tells them apart by sender.
        ' LoadGrades and LoadClasses detach this handler while they refill and re-attach it in
        ' Finally, so one subscription per combo survives.
        AddHandler cmbGrade.SelectedIndexChanged, AddressOf FilterChanged
        pnlStudents.Controls.Add(cmbGrade)

        Dim lblClass As Label = CreateLabel("الفصل")
        lblClass.Name = "lblClass"
        pnlStudents.Controls.Add(lblClass)

        cmbClass = CreateCombo()
        cmbClass.Name = "cmbClass"
        AddHandler cmbClass.SelectedIndexChanged, AddressOf FilterChanged
        pnlStudents.Controls.Add(cmbClass)

        chkSelectAllStudents = New CheckBox()
        chkSelectAllStudents.Name = "chkSelectAllStudents"
        chkSelectAllStudents.Text = "تحديد الكل"
        chkSelectAllStudents.Font = New Font("Cairo", 8, FontStyle.Regular)
        chkSelectAllStudents.ForeColor = Color.FromArgb(45, 55, 75)
        chkSelectAllStudents.RightToLeft = RightToLeft.Yes
        chkSelectAllStudents.AutoSize = False
        chkSelectAllStudents.Width = 85
        chkSelectAllStudents.Height = 28
        chkSelectAllStudents.TextAlign = ContentAlignment.MiddleLeft
        AddHandler chkSelectAllStudents.CheckedChanged, AddressOf chkSelectAllStudents_CheckedChanged
        pnlStudents.Controls.Add(chkSelectAllStudents)

        dgvStudents = New DataGridView()
        dgvStudents.Name = "dgvStudents"
        dgvStudents.AllowUserToAddRows = False
        dgvStudents.AllowUserToDeleteRows = False
        dgvStudents.RowHeadersVisible = False
        dgvStudents.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvStudents.MultiSelect = False
        dgvStudents.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvStudents.BackgroundColor = Color.White
        dgvStudents.BorderStyle = BorderStyle.None
        dgvStudents.RightToLeft = RightToLeft.Yes
        dgvStudents.EnableHeadersVisualStyles = False
        dgvStudents.ColumnHeadersHeight = 34
        dgvStudents.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(88, 139, 203)
        dgvStudents.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgvStudents.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 10, FontStyle.Bold)
        dgvStudents.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvStudents.DefaultCellStyle.Font = New Font("Cairo", 9, FontStyle.Regular)
        dgvStudents.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvStudents.DefaultCellStyle.SelectionBackColor = Color.FromArgb(210, 225, 245)
        dgvStudents.DefaultCellStyle.SelectionForeColor = Color.FromArgb(35, 45, 65)
        dgvStudents.RowTemplate.Height = 27
        dgvStudents.GridColor = Color.FromArgb(210, 225, 240)
        dgvStudents.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        ' The two grid handlers work as a pair. The dirty-state handler commits a checkbox click
        ' at once, which raises CellValueChanged, and that refreshes the selected list without
        ' waiting for the cell to lose focus.
        AddHandler dgvStudents.CurrentCellDirtyStateChanged, AddressOf dgvStudents_CurrentCellDirtyStateChanged
        AddHandler dgvStudents.CellValueChanged, AddressOf dgvStudents_CellValueChanged
        pnlStudents.Controls.Add(dgvStudents)

        ' ===== لوحة المختارين =====
        pnlSelected = New Panel()
        pnlSelected.BackColor = Color.White
        pnlSelected.BorderStyle = BorderStyle.FixedSingle
        pnlMain.Controls.Add(pnlSelected)

        Dim lblSelectedHeader As New Label()
        lblSelectedHeader.Name = "lblSelectedHeader"
        lblSelectedHeader.Text = "الطلاب المختارون"
        lblSelectedHeader.Dock = DockStyle.Top
        lblSelectedHeader.Height = 38
        lblSelectedHeader.TextAlign = ContentAlignment.MiddleCenter
        lblSelectedHeader.Font = New Font("Cairo", 12, FontStyle.Bold)
        lblSelectedHeader.ForeColor = Color.White
        lblSelectedHeader.BackColor = Color.FromArgb(35, 45, 65)
        pnlSelected.Controls.Add(lblSelectedHeader)

        lstSelectedStudents = New ListBox()
        lstSelectedStudents.Name = "lstSelectedStudents"
        lstSelectedStudents.Font = New Font("Cairo", 10, FontStyle.Regular)
        lstSelectedStudents.RightToLeft = RightToLeft.Yes
        pnlSelected.Controls.Add(lstSelectedStudents)

        ' Shows the selected-student count. UpdateSelectedStudentsList overwrites this text after
        ' every selection change and every reload.
        lblSelectedCount = New Label()
        lblSelectedCount.Name = "lblSelectedCount"
        lblSelectedCount.Font = New Font("Cairo", 11, FontStyle.Bold)
        lblSelectedCount.ForeColor = Color.FromArgb(35, 45, 65)
        lblSelectedCount.TextAlign = ContentAlignment.MiddleCenter
        lblSelectedCount.Text = "عدد المختارين: 0"
        pnlSelected.Controls.Add(lblSelectedCount)

        ' ===== لوحة بيانات الرسالة =====
        pnlMessage = New Panel()
        pnlMessage.BackColor = Color.White
        pnlMessage.BorderStyle = BorderStyle.FixedSingle
        pnlMain.Controls.Add(pnlMessage)

        Dim lblMessageHeader As New Label()
        lblMessageHeader.Name = "lblMessageHeader"
        lblMessageHeader.Text = "بيانات الرسالة"
        lblMessageHeader.Dock = DockStyle.Top
        lblMessageHeader.Height = 40
        lblMessageHeader.TextAlign = ContentAlignment.MiddleLeft
        lblMessageHeader.Font = New Font("Cairo", 10, FontStyle.Regular)
        lblMessageHeader.ForeColor = Color.White
        lblMessageHeader.BackColor = Color.FromArgb(35, 45, 65)
        pnlMessage.Controls.Add(lblMessageHeader)

        Dim lblTemplate As Label = CreateLabel("القالب")
        lblTemplate.Name = "lblTemplate"
        pnlMessage.Controls.Add(lblTemplate)

        ' The template combo is bound to a DataTable later, in LoadTemplates. Its change handler
        ' copies the chosen template's name and body into the title and body boxes, overwriting
        ' whatever the user typed.
        cmbTemplates = CreateCombo()
        cmbTemplates.Name = "cmbTemplates"
        AddHandler cmbTemplates.SelectedIndexChanged, AddressOf cmbTemplates_SelectedIndexChanged
        pnlMessage.Controls.Add(cmbTemplates)

        Dim lblMsgTitle As Label = CreateLabel("العنوان")
        lblMsgTitle.Name = "lblMsgTitle"
        pnlMessage.Controls.Add(lblMsgTitle)

        txtTitle = CreateTextBox()
        txtTitle.Name = "txtTitle"
        txtTitle.RightToLeft = RightToLeft.No
        txtTitle.TextAlign = HorizontalAlignment.Right
        txtTitle.Text = "تنبيه من المدرسة"
        pnlMessage.Controls.Add(txtTitle)

        Dim lblBody As Label = CreateLabel("نص الرسالة")
        lblBody.Name = "lblBody"
        pnlMessage.Controls.Add(lblBody)

        txtBody = New TextBox()
        txtBody.Name = "txtBody"
        txtBody.Multiline = True
        txtBody.ScrollBars = ScrollBars.Vertical
        txtBody.Font = New Font("Cairo", 10, FontStyle.Regular)
        txtBody.TextAlign = HorizontalAlignment.Left
        txtBody.Text = "نود إشعاركم بوجود تنبيه جديد يخص الطالب."
        pnlMessage.Controls.Add(txtBody)

        Dim lblImportance As Label = CreateLabel("الأهمية")
        lblImportance.Name = "lblImportance"
        pnlMessage.Controls.Add(lblImportance)

        cmbImportance = CreateCombo()
        cmbImportance.Name = "cmbImportance"
        cmbImportance.Items.Clear()
        cmbImportance.Items.Add("عادي")
        cmbImportance.Items.Add("مهم")
        cmbImportance.Items.Add("مهم جدًا وعاجل")
        ' The index-0 entries chosen here are the defaults that GetSelectedImportanceCode maps to
        ' "normal" and GetSelectedAttachmentCode maps to "none".
        cmbImportance.SelectedIndex = 0
        pnlMessage.Controls.Add(cmbImportance)

        Dim lblAttachmentType As Label = CreateLabel("المحتوى")
        lblAttachmentType.Name = "lblAttachmentType"
        pnlMessage.Controls.Add(lblAttachmentType)

        cmbAttachmentType = CreateCombo()
        cmbAttachmentType.Name = "cmbAttachmentType"
        cmbAttachmentType.Items.Clear()
        cmbAttachmentType.Items.Add("بدون مرفق")
        cmbAttachmentType.Items.Add("صورة")
        cmbAttachmentType.Items.Add("PDF")
        cmbAttachmentType.Items.Add("فيديو")
        cmbAttachmentType.Items.Add("رابط")
        cmbAttachmentType.SelectedIndex = 0
        pnlMessage.Controls.Add(cmbAttachmentType)

        Dim lblAttachment As Label = CreateLabel("رابط الملف")
        lblAttachment.Name = "lblAttachment"
        pnlMessage.Controls.Add(lblAttachment)

        ' Read-only, so a file path can only arrive through the browse dialog. The type-change
        ' handler clears it and swaps it for txtLinkUrl when the link type is chosen.
        txtAttachmentPath = CreateTextBox()
        txtAttachmentPath.Name = "txtAttachmentPath"
        txtAttachmentPath.ReadOnly = True
        txtAttachmentPath.Text = ""
        pnlMessage.Controls.Add(txtAttachmentPath)

        ' Shares its bounds with txtAttachmentPath, set in LayoutMessagePanel, so exactly one of
        ' the two is visible at a time. GetSelectedAttachmentValue reads this box only for the
        ' link type.
        txtLinkUrl = CreateTextBox()
        txtLinkUrl.Name = "txtLinkUrl"
        txtLinkUrl.ReadOnly = False
        txtLinkUrl.Text = ""
        txtLinkUrl.Visible = False
        pnlMessage.Controls.Add(txtLinkUrl)

        btnSelectAttachment = CreateButton("اختيار ملف", Color.FromArgb(88, 139, 203))
        btnSelectAttachment.Name = "btnSelectAttachment"
        btnSelectAttachment.Font = New Font("Cairo", 8, FontStyle.Bold)
        pnlMessage.Controls.Add(btnSelectAttachment)
        ' Both fields refer to the same button. The type-change handler enables and hides it
        ' through btnBrowseAttachment, while layout positions it through btnSelectAttachment.
        btnBrowseAttachment = btnSelectAttachment
        AddHandler btnSelectAttachment.Click, AddressOf btnBrowseAttachment_Click

        ' This handler is attached only after the button, the path box and the link box exist.
        ' That way, the later SelectedIndex changes see fully built controls.
        AddHandler cmbAttachmentType.SelectedIndexChanged, AddressOf cmbAttachmentType_SelectedIndexChanged

        chkRequireAcknowledgement = CreateCheckBox("يتطلب تأكيد الاطلاع", False)
        chkRequireAcknowledgement.Name = "chkRequireAcknowledgement"
        pnlMessage.Controls.Add(chkRequireAcknowledgement)

        Dim lblChannels As Label = CreateLabel("طرق الإرسال")
        lblChannels.Name = "lblChannels"
        pnlMessage.Controls.Add(lblChannels)

        ' The Checked and Enabled states both come from the settings flags, so a channel switched
        ' off in SystemSettings cannot be chosen here.
        chkAppNotification = CreateCheckBox("إشعار التطبيق", enableAppNotification)
        chkAppNotification.Name = "chkAppNotification"
        chkAppNotification.Enabled = enableAppNotification
        pnlMessage.Controls.Add(chkAppNotification)

        chkWhatsApp = CreateCheckBox("واتساب", enableWhatsApp)
        chkWhatsApp.Name = "chkWhatsApp"
        chkWhatsApp.Enabled = enableWhatsApp
        pnlMessage.Controls.Add(chkWhatsApp)

        chkSMS = CreateCheckBox("SMS", enableSMS)
        chkSMS.Name = "chkSMS"
        chkSMS.Enabled = enableSMS
        pnlMessage.Controls.Add(chkSMS)

        btnSend = CreateButton("إرسال", Color.FromArgb(0, 150, 90))
        btnSend.Name = "btnSend"
        AddHandler btnSend.Click, AddressOf btnSend_Click
        pnlMessage.Controls.Add(btnSend)

        lblResult = New Label()
        lblResult.Name = "lblResult"
        lblResult.Font = New Font("Cairo", 9, FontStyle.Regular)
        lblResult.ForeColor = Color.FromArgb(35, 45, 65)
        lblResult.TextAlign = ContentAlignment.MiddleCenter
        lblResult.Text = ""
        pnlMessage.Controls.Add(lblResult)

        ' Lays everything out once at the end. This happens before the lists are filled, because
        ' the Load methods only change data, not positions.
        ArrangeLayout()
    End Sub

    Private Sub ArrangeLayout()
        ' Returns early when BuildScreen has not run yet, since every panel below would still be
        ' Nothing.
        If pnlMain Is Nothing Then Exit Sub

        Dim leftPanelWidth As Integer = 210
        Dim mainWidth As Integer = pnlMain.ClientSize.Width
        Dim mainHeight As Integer = pnlMain.ClientSize.Height
        Dim messagePanelHeight As Integer = 250

        ' The panels split the form by fixed sizes. For example, with a 1200 by 700 client area,
        ' the selected panel takes 0 to 210 at full height, and the students panel sits at 210 and
        ' is 990 wide and 450 high. The message panel starts at top 450 and is 250 high. Below 650
        ' pixels of height, the message panel shrinks to 230, so a 600-high area gives the
        ' students panel 370.
        If mainHeight < 650 Then messagePanelHeight = 230

        pnlSelected.Left = 0
        pnlSelected.Top = 0
        pnlSelected.Width = leftPanelWidth
        pnlSelected.Height = mainHeight

        ' The students and message panels are placed relative to pnlSelected.Right and
        ' pnlStudents.Bottom, so they must be positioned after those panels.
        pnlStudents.Left = pnlSelected.Right
        pnlStudents.Top = 0
        pnlStudents.Width = mainWidth - leftPanelWidth
        pnlStudents.Height = mainHeight - messagePanelHeight

        pnlMessage.Left = pnlStudents.Left
        pnlMessage.Top = pnlStudents.Bottom
        pnlMessage.Width = pnlStudents.Width
        pnlMessage.Height = messagePanelHeight

        LayoutStudentsPanel()
        LayoutSelectedPanel()
        LayoutMessagePanel()
    End Sub

    Private Sub LayoutStudentsPanel()
        If pnlStudents Is Nothing OrElse cmbGrade Is Nothing Then Exit Sub

        ' يجب ترتيب العناصر من اليمين إلى اليسار داخل اللوحة.
        Dim panelWidth As Integer = pnlStudents.ClientSize.Width
        ' The row starts at 45, just below the 38-pixel docked header label.
        Dim topY As Integer = 45

        Dim rightMargin As Integer = 2
        Dim leftMargin As Integer = 2
        Dim totalWidth As Integer = panelWidth - rightMargin - leftMargin

        Dim controlHeight As Integer = 32
        Dim gap As Integer = 8
        Dim selectAllWidth As Integer = 120
        Dim labelWidth As Integer = 45

        ' مساحة الاختيارات: من يسار checkbox إلى يمين عنوان "الفصل"
        Dim optionsWidth As Integer = totalWidth - selectAllWidth - (gap * 4) - (labelWidth * 2)
        Dim comboWidth As Integer = CInt(optionsWidth / 2)

        ' تحديد الكل في أقصى اليسار داخل اللوحة
        chkSelectAllStudents.Left = panelWidth - rightMargin - selectAllWidth
        chkSelectAllStudents.Top = topY
        chkSelectAllStudents.Width = 90
        chkSelectAllStudents.Height = controlHeight
        chkSelectAllStudents.TextAlign = ContentAlignment.MiddleRight

        ' The labels are looked up by the Name set in BuildScreen. Renaming one there breaks this
        ' lookup with a null reference.
        pnlStudents.Controls("lblGrade").Left = chkSelectAllStudents.Left - gap - labelWidth
        pnlStudents.Controls("lblGrade").Top = topY
        pnlStudents.Controls("lblGrade").Width = labelWidth
        pnlStudents.Controls("lblGrade").Height = controlHeight

        cmbGrade.Left = pnlStudents.Controls("lblGrade").Left - gap - comboWidth
        cmbGrade.Top = topY
        cmbGrade.Width = comboWidth
        cmbGrade.Height = controlHeight

        pnlStudents.Controls("lblClass").Left = cmbGrade.Left - gap - labelWidth
        pnlStudents.Controls("lblClass").Top = topY
        pnlStudents.Controls("lblClass").Width = labelWidth
        pnlStudents.Controls("lblClass").Height = controlHeight

        cmbClass.Left = leftMargin
        cmbClass.Top = topY
        cmbClass.Width = pnlStudents.Controls("lblClass").Left - gap - leftMargin
        cmbClass.Height = controlHeight

        dgvStudents.Left = 2
        ' The grid starts just below the filter row (45 + 32 + 6 = 83) and fills the rest of the
        ' panel, leaving a 6-pixel bottom margin.
        dgvStudents.Top = topY + controlHeight + 6
        dgvStudents.Width = pnlStudents.ClientSize.Width - 4
        dgvStudents.Height = pnlStudents.ClientSize.Height - dgvStudents.Top - 6
    End Sub

    Private Sub LayoutSelectedPanel()
        If pnlSelected Is Nothing OrElse lstSelectedStudents Is Nothing Then Exit Sub

        ' The list runs from 60 to 50 pixels above the panel bottom, and the count label sits in
        ' that strip. For example, at a client height of 700, the list is 590 high and ends at
        ' 650, and the label starts at 658.
        lstSelectedStudents.Left = 12
        lstSelectedStudents.Top = 60
        lstSelectedStudents.Width = pnlSelected.ClientSize.Width - 24
        lstSelectedStudents.Height = pnlSelected.ClientSize.Height - 110

        lblSelectedCount.Left = 12
        lblSelectedCount.Top = pnlSelected.ClientSize.Height - 42
        lblSelectedCount.Width = pnlSelected.ClientSize.Width - 24
        lblSelectedCount.Height = 32
    End Sub

    Private Sub LayoutMessagePanel()
        If pnlMessage Is Nothing OrElse txtBody Is Nothing Then Exit Sub

        Dim pw As Integer = pnlMessage.ClientSize.Width
        ' The width is zero or less when the form is minimized, so the subtractions below would
        ' produce negative sizes.
        If pw <= 0 Then Exit Sub

        Dim rightMargin As Integer = 14
        Dim gap As Integer = 8
        Dim lblWidth As Integer = 75
        Dim h As Integer = 28
        Dim labelLeft As Integer = pw - rightMargin - lblWidth
        Dim row1Y As Integer = 44
        Dim row2Y As Integer = 78
        Dim row3Y As Integer = 143
        Dim row4Y As Integer = 178
        Dim row5Y As Integer = 215
        Dim comboW As Integer = 130
        Dim templateW As Integer = 180
        Dim titleW As Integer = 360

        ' Under 1000 pixels, the fixed widths shrink. For example, at pw 990: labelLeft = 990 - 14
        ' - 75 = 901, the template combo starts at 733, its title label at 665 and the title box
        ' at 357. The body box spans from 14 to 893.
        If pw < 1000 Then
            titleW = 300
            templateW = 160
            comboW = 120
        End If

        pnlMessage.Controls("lblTemplate").SetBounds(labelLeft, row1Y, lblWidth, h)
        cmbTemplates.SetBounds(labelLeft - templateW - gap, row1Y, templateW, h)
        pnlMessage.Controls("lblMsgTitle").SetBounds(cmbTemplates.Left - 60 - gap, row1Y, 60, h)
        txtTitle.SetBounds(pnlMessage.Controls("lblMsgTitle").Left - titleW - gap, row1Y, titleW, h)

        pnlMessage.Controls("lblBody").SetBounds(labelLeft, row2Y, lblWidth, h)
        txtBody.SetBounds(rightMargin, row2Y, labelLeft - rightMargin - gap, 55)

        pnlMessage.Controls("lblImportance").SetBounds(labelLeft, row3Y, lblWidth, h)
        ' Row three chains leftward from the importance label. At pw 990 with comboW 120,
        ' importance starts at 773, the content label at 695, the content combo at 567 and the
        ' acknowledgement box at 384.
        cmbImportance.SetBounds(labelLeft - comboW - gap, row3Y, comboW, h)

        pnlMessage.Controls("lblAttachmentType").SetBounds(cmbImportance.Left - 70 - gap, row3Y, 70, h)
        cmbAttachmentType.SetBounds(pnlMessage.Controls("lblAttachmentType").Left - comboW - gap, row3Y, comboW, h)

        chkRequireAcknowledgement.SetBounds(cmbAttachmentType.Left - 175 - gap, row3Y, 175, h)
        chkRequireAcknowledgement.Font = New Font("Cairo", 8, FontStyle.Bold)
        chkRequireAcknowledgement.TextAlign = ContentAlignment.MiddleLeft
        chkRequireAcknowledgement.CheckAlign = ContentAlignment.MiddleRight

        pnlMessage.Controls("lblAttachment").SetBounds(labelLeft, row4Y, lblWidth, h)
        ' Row four anchors the button at the left margin, and the path box fills the space up to
        ' the label. At pw 990, the button spans 14 to 119, and the path box starts at 127 and is
        ' 901 - 119 - 16 = 766 wide.
        btnSelectAttachment.SetBounds(rightMargin, row4Y, 105, 30)
        btnSelectAttachment.Font = New Font("Cairo", 8, FontStyle.Bold)
        txtAttachmentPath.SetBounds(btnSelectAttachment.Right + gap, row4Y, labelLeft - btnSelectAttachment.Right - gap * 2, h)
        ' The link box gets identical bounds, so the type-change handler can swap visibility
        ' without causing any layout jump.
        If txtLinkUrl IsNot Nothing Then txtLinkUrl.SetBounds(txtAttachmentPath.Left, txtAttachmentPath.Top, txtAttachmentPath.Width, txtAttachmentPath.Height)

        pnlMessage.Controls("lblChannels").SetBounds(labelLeft, row5Y, lblWidth, h)
        ' The channel boxes chain leftward from the label: at pw 990, the app box starts at 753,
        ' WhatsApp at 655 and SMS at 577. The result label fills from 127, just right of the send
        ' button, to 8 pixels before SMS, giving a width of 442.
        chkAppNotification.SetBounds(labelLeft - 140 - gap, row5Y, 140, h)
        chkWhatsApp.SetBounds(chkAppNotification.Left - 90 - gap, row5Y, 90, h)
        chkSMS.SetBounds(chkWhatsApp.Left - 70 - gap, row5Y, 70, h)
        chkAppNotification.Font = New Font("Cairo", 8, FontStyle.Bold)
        chkWhatsApp.Font = New Font("Cairo", 8, FontStyle.Bold)
        chkSMS.Font = New Font("Cairo", 8, FontStyle.Bold)

        btnSend.SetBounds(rightMargin, row5Y - 2, 105, 30)
        btnSend.Font = New Font("Cairo", 8, FontStyle.Bold)
        lblResult.SetBounds(btnSend.Right + gap, row5Y, chkSMS.Left - btnSend.Right - gap * 2, h)
    End Sub

    Private Function CreateLabel(textValue As String) As Label
        Return New Label() With {
            .Text = textValue,
            .Height = 24,
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Cairo", 8, FontStyle.Regular),
            .ForeColor = Color.FromArgb(45, 55, 75)
        }
    End Function

    Private Function CreateCombo() As ComboBox
        Return New ComboBox() With {
            .Height = 28,
            .Font = New Font("Cairo", 8, FontStyle.Regular),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .BackColor = Color.White,
            .ForeColor = Color.FromArgb(45, 55, 75),
            .FlatStyle = FlatStyle.Standard
        }
    End Function

    Private Function CreateTextBox() As TextBox
        Return New TextBox() With {
            .Height = 30,
            .Font = New Font("Cairo", 10, FontStyle.Regular),
            .TextAlign = HorizontalAlignment.Right
        }
    End Function

    Private Function CreateButton(textValue As String, backColorValue As Color) As Button
        Dim btn As New Button() With {
            .Text = textValue,
            .Height = 38,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = backColorValue,
            .ForeColor = Color.White,
            .Font = New Font("Cairo", 10, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }
        btn.FlatAppearance.BorderSize = 0
        Return btn
    End Function

    Private Function CreateCheckBox(textValue As String, checkedValue As Boolean) As CheckBox
        Return New CheckBox() With {
            .Text = textValue,
            .Height = 30,
            .Checked = checkedValue,
            .Font = New Font("Cairo", 9, FontStyle.Bold),
            .ForeColor = Color.FromArgb(35, 45, 65),
            .RightToLeft = RightToLeft.Yes,
            .CheckAlign = ContentAlignment.MiddleRight,
            .TextAlign = ContentAlignment.MiddleLeft
        }
    End Function

    ''' <summary>
    ''' Switching the content type always clears both the chosen file and the typed link, so a path
    ''' picked for one type is never sent under another. For the link type, the path box and browse
    ''' button are hidden and the link box is shown. For "بدون مرفق", the path box stays visible but
    ''' the button is disabled.
    ''' </summary>
    Private Sub cmbAttachmentType_SelectedIndexChanged(sender As Object, e As EventArgs)
        If cmbAttachmentType Is Nothing Then Exit Sub

        Dim selectedType As String = cmbAttachmentType.Text.Trim()

        If txtAttachmentPath IsNot Nothing Then
            txtAttachmentPath.Text = ""
            txtAttachmentPath.Visible = (selectedType <> "رابط")
        End If

        If txtLinkUrl IsNot Nothing Then
            txtLinkUrl.Text = ""
            txtLinkUrl.Visible = (selectedType = "رابط")
        End If

        If btnBrowseAttachment IsNot Nothing Then
            btnBrowseAttachment.Enabled = (selectedType <> "بدون مرفق" AndAlso selectedType <> "رابط")
            btnBrowseAttachment.Visible = (selectedType <> "رابط")
        End If

        ' The layout is re-run after the visibility changes. The bounds do not depend on which box
        ' is visible, so this only repositions controls at their existing sizes.
        ArrangeLayout()
    End Sub

    Private Sub btnBrowseAttachment_Click(sender As Object, e As EventArgs)
        If cmbAttachmentType Is Nothing OrElse txtAttachmentPath Is Nothing Then Exit Sub

        Dim selectedType As String = cmbAttachmentType.Text.Trim()

        ' The dialog opens only for the file-backed types: image, PDF and video. Any other value
        ' falls to the all-files filter below.
        If selectedType = "" OrElse selectedType = "بدون مرفق" OrElse selectedType = "رابط" Then Exit Sub

        Using ofd As New OpenFileDialog()
            ofd.Title = "اختيار مرفق الإشعار"

            Select Case selectedType
                Case "صورة"
                    ofd.Filter = "ملفات الصور|*.jpg;*.jpeg;*.png;*.bmp"
                Case "PDF"
                    ofd.Filter = "ملفات PDF|*.pdf"
                Case "فيديو"
                    ofd.Filter = "ملفات الفيديو|*.mp4;*.mov;*.avi;*.mkv"
                Case Else
                    ofd.Filter = "كل الملفات|*.*"
            End Select

            ofd.Multiselect = False

            If ofd.ShowDialog() = DialogResult.OK Then
                ' Only a confirmed dialog changes the path; cancelling keeps the previous value.
                txtAttachmentPath.Text = ofd.FileName
            End If
        End Using
    End Sub

    Private Sub LoadChannelsSettings()
        ' A setting enables a channel only when its stored text is exactly "1". For example,
        ' "true", " 1" or a missing row all leave the channel off.
        enableWhatsApp = GetSystemSetting("EnableWhatsApp", "0") = "1"
        enableSMS = GetSystemSetting("EnableSMS", "0") = "1"
        enableAppNotification = GetSystemSetting("EnableAppNotification", "0") = "1"
        appNotificationApiUrl = GetSystemSetting("AppNotificationApiUrl", "")
    End Sub

    Private Function GetSystemSetting(settingName As String, defaultValue As String) As String
        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()

                ' Reads a single value by name with a parameterized query. TOP 1 means duplicate
                ' setting names yield whichever row the server returns first.
                Dim sql As String = "SELECT TOP 1 SettingValue FROM SystemSettings WHERE SettingName = @SettingName"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@SettingName", settingName)

                    Dim value As Object = cmd.ExecuteScalar()

                    ' A missing row gives Nothing, and a NULL column gives DBNull. Both fall back
                    ' to the default.
                    If value Is Nothing OrElse value Is DBNull.Value Then
                        Return defaultValue
                    End If

                    Return value.ToString()
                End Using
            End Using
        Catch
            ' Any connection or query failure also returns the default. If the database is
            ' unreachable, every channel stays disabled and the API address is empty.
            Return defaultValue
        End Try
    End Function

    Private Sub LoadGrades()
        Try
            ' The handler is detached so that Items.Clear and the SelectedIndex = 0 below do not
            ' raise FilterChanged, which would reload classes and students while the list is half
            ' filled.
            RemoveHandler cmbGrade.SelectedIndexChanged, AddressOf FilterChanged

            ' تنظيف المصدر قبل إضافة عناصر يدويًا.
            ' إذا بقي ComboBox مربوط بـ DataSource من تجربة سابقة فإن Items.Add ستحدث خطأ Runtime.
            cmbGrade.DataSource = Nothing
            cmbGrade.Items.Clear()
            cmbGrade.Items.Add("الكل")

            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()

                ' Only names of active, synced contacts that have a positive ServerStudentId are
                ' listed. These are the same conditions LoadStudents uses, so every grade offered
                ' can match at least one loadable student.
                Dim sql As String = "SELECT DISTINCT LTRIM(RTRIM(ISNULL(GradeName, ''))) AS GradeName " &
                                    "FROM WhatsAppContacts " &
                                    "WHERE ISNULL(IsActive, 1) = 1 " &
                                    "AND ISNULL(IsSynced, 0) = 1 " &
                                    "AND ISNULL(ServerStudentId, 0) > 0 " &
                                    "AND LTRIM(RTRIM(ISNULL(GradeName, ''))) <> '' " &
                                    "ORDER BY GradeName"

                Using cmd As New SqlCommand(sql, con)
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            Dim gradeName As String = dr("GradeName").ToString().Trim()

                            ' DISTINCT already removes duplicate trimmed names. This check also
                            ' guards against names that differ on the server but become equal
                            ' after the .NET Trim.
                            If gradeName <> "" AndAlso Not cmbGrade.Items.Contains(gradeName) Then
                                cmbGrade.Items.Add(gradeName)
                            End If
                        End While
                    End Using
                End Using
            End Using

            ' Index 0 is the "الكل" (all) entry added above, so the grade filter starts
            ' unrestricted.
            cmbGrade.SelectedIndex = 0
        Catch ex As Exception
            AppMsg.Error("خطأ في تحميل الصفوف:" & Environment.NewLine & ex.Message)
        Finally
            AddHandler cmbGrade.SelectedIndexChanged, AddressOf FilterChanged
        End Try
    End Sub

    Private Sub LoadClasses()
        Try
            RemoveHandler cmbClass.SelectedIndexChanged, AddressOf FilterChanged

            ' تنظيف المصدر قبل إضافة عناصر يدويًا لتجنب خطأ:
            ' "Cannot modify the items collection when the DataSource property is set."
            cmbClass.DataSource = Nothing
            cmbClass.Items.Clear()
            cmbClass.Items.Add("الكل")

            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()

                Dim sql As String = "SELECT DISTINCT LTRIM(RTRIM(ISNULL(ClassName, ''))) AS ClassName " &
                                    "FROM WhatsAppContacts " &
                                    "WHERE ISNULL(IsActive, 1) = 1 " &
                                    "AND ISNULL(IsSynced, 0) = 1 " &
                                    "AND ISNULL(ServerStudentId, 0) > 0 " &
                                    "AND LTRIM(RTRIM(ISNULL(ClassName, ''))) <> '' "

                ' The grade condition and its parameter are added under the same test. Changing
                ' one test without the other leaves either an undeclared parameter or an unused
                ' one.
                If cmbGrade IsNot Nothing AndAlso cmbGrade.Text.Trim() <> "" AndAlso cmbGrade.Text.Trim() <> "الكل" Then
                    sql &= "AND LTRIM(RTRIM(ISNULL(GradeName, ''))) = @GradeName "
                End If

                sql &= "ORDER BY ClassName"

                Using cmd As New SqlCommand(sql, con)
                    If cmbGrade IsNot Nothing AndAlso cmbGrade.Text.Trim() <> "" AndAlso cmbGrade.Text.Trim() <> "الكل" Then
                        cmd.Parameters.AddWithValue("@GradeName", cmbGrade.Text.Trim())
                    End If

                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            Dim className As String = dr("ClassName").ToString().Trim()

                            If className <> "" AndAlso Not cmbClass.Items.Contains(className) Then
                                cmbClass.Items.Add(className)
                            End If
                        End While
                    End Using
                End Using
            End Using

            ' The class always resets to "الكل" (all) after a reload, so a class from the previous
            ' grade is never kept as a filter.
            cmbClass.SelectedIndex = 0
        Catch ex As Exception
            AppMsg.Error("خطأ في تحميل الفصول:" & Environment.NewLine & ex.Message)
        Finally
            AddHandler cmbClass.SelectedIndexChanged, AddressOf FilterChanged
        End Try
    End Sub

    Private Sub FilterChanged(sender As Object, e As EventArgs)
        If cmbGrade Is Nothing OrElse cmbClass Is Nothing OrElse dgvStudents Is Nothing Then Exit Sub

        ' A grade change first refills the class list with that grade's classes. LoadClasses keeps
        ' its own handler detached meanwhile, so the students are loaded once here rather than
        ' twice.
        If sender Is cmbGrade Then
            LoadClasses()
        End If

        LoadStudents()
    End Sub

    Private Sub LoadStudents()
        Try
            ' The columns are declared before the rows are added so their types are fixed. In
            ' particular, SelectStudent is Boolean, which makes the grid show it as a checkbox
            ' column.
            dtStudents = New DataTable()
            dtStudents.Columns.Add("SelectStudent", GetType(Boolean))
            dtStudents.Columns.Add("ContactID", GetType(Integer))
            dtStudents.Columns.Add("ServerStudentId", GetType(Integer))
            dtStudents.Columns.Add("FullName", GetType(String))
            dtStudents.Columns.Add("PhoneNumber", GetType(String))
            dtStudents.Columns.Add("NationalID", GetType(String))
            dtStudents.Columns.Add("GradeName", GetType(String))
            dtStudents.Columns.Add("ClassName", GetType(String))

            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()

                Dim sql As String = "SELECT ContactID, ServerStudentId, FullName, PhoneNumber, NationalID, GradeName, ClassName " &
                                    "FROM WhatsAppContacts " &
                                    "WHERE ISNULL(IsActive, 1) = 1 " &
                                    "AND ISNULL(IsSynced, 0) = 1 " &
                                    "AND ISNULL(ServerStudentId, 0) > 0 "

                ' Grade and class filters compare trimmed database values with the trimmed combo
                ' text. Each is skipped when the combo shows "الكل" (all) or is empty.
                If cmbGrade IsNot Nothing AndAlso cmbGrade.Text.Trim() <> "" AndAlso cmbGrade.Text.Trim() <> "الكل" Then
                    sql &= "AND LTRIM(RTRIM(ISNULL(GradeName, ''))) = @GradeName "
                End If

                If cmbClass IsNot Nothing AndAlso cmbClass.Text.Trim() <> "" AndAlso cmbClass.Text.Trim() <> "الكل" Then
                    sql &= "AND LTRIM(RTRIM(ISNULL(ClassName, ''))) = @ClassName "
                End If

                sql &= "ORDER BY FullName"

                Using cmd As New SqlCommand(sql, con)
                    If cmbGrade IsNot Nothing AndAlso cmbGrade.Text.Trim() <> "" AndAlso cmbGrade.Text.Trim() <> "الكل" Then
                        cmd.Parameters.AddWithValue("@GradeName", cmbGrade.Text.Trim())
                    End If

                    If cmbClass IsNot Nothing AndAlso cmbClass.Text.Trim() <> "" AndAlso cmbClass.Text.Trim() <> "الكل" Then
                        cmd.Parameters.AddWithValue("@ClassName", cmbClass.Text.Trim())
                    End If

                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            Dim drNew As DataRow = dtStudents.NewRow()
                            drNew("SelectStudent") = False
                            drNew("ContactID") = Convert.ToInt32(dr("ContactID"))
                            ' NULL text columns become empty strings and a NULL ServerStudentId
                            ' becomes 0. ContactID is converted without a check, so a NULL there
                            ' throws and is reported by the catch below.
                            drNew("ServerStudentId") = If(IsDBNull(dr("ServerStudentId")), 0, Convert.ToInt32(dr("ServerStudentId")))
                            drNew("FullName") = If(IsDBNull(dr("FullName")), "", dr("FullName").ToString())
                            drNew("PhoneNumber") = If(IsDBNull(dr("PhoneNumber")), "", dr("PhoneNumber").ToString())
                            drNew("NationalID") = If(IsDBNull(dr("NationalID")), "", dr("NationalID").ToString())
                            drNew("GradeName") = If(IsDBNull(dr("GradeName")), "", dr("GradeName").ToString())
                            drNew("ClassName") = If(IsDBNull(dr("ClassName")), "", dr("ClassName").ToString())
                            dtStudents.Rows.Add(drNew)
                        End While
                    End Using
                End Using
            End Using

            ' Binding the new table replaces the grid's columns and rows. That is why
            ' FormatStudentsGrid must run again after every load.
            dgvStudents.DataSource = dtStudents

            If chkSelectAllStudents IsNot Nothing Then
                ' The handler is detached while the select-all box is reset, because otherwise
                ' unchecking it would loop over the fresh rows and rebuild the list for nothing.
                RemoveHandler chkSelectAllStudents.CheckedChanged, AddressOf chkSelectAllStudents_CheckedChanged
                chkSelectAllStudents.Checked = False
                AddHandler chkSelectAllStudents.CheckedChanged, AddressOf chkSelectAllStudents_CheckedChanged
            End If

            FormatStudentsGrid()
            ' Called after the grid is bound, so the selected list and the zero count reflect the
            ' freshly loaded table.
            UpdateSelectedStudentsList()
        Catch ex As Exception
            AppMsg.Error("خطأ في تحميل الطلاب المتزامنين:" & Environment.NewLine & ex.Message)
        End Try
    End Sub

    Private Sub dgvStudents_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs)
        ' Checkbox edits otherwise stay uncommitted until the cell loses focus. Committing on the
        ' dirty signal pushes the tick into dtStudents at once.
        If dgvStudents.IsCurrentCellDirty Then
            dgvStudents.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Private Sub dgvStudents_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        ' Only changes in the checkbox column rebuild the list, and header changes (row index -1)
        ' are ignored.
        If e.RowIndex >= 0 AndAlso dgvStudents.Columns(e.ColumnIndex).Name = "SelectStudent" Then
            UpdateSelectedStudentsList()
        End If
    End Sub

    Private Sub chkSelectAllStudents_CheckedChanged(sender As Object, e As EventArgs)
        If dtStudents IsNot Nothing Then
            ' Sets every row of dtStudents, including rows not currently visible. The grid is then
            ' refreshed so the boxes repaint, and the list is rebuilt once at the end.
            For Each dr As DataRow In dtStudents.Rows
                dr("SelectStudent") = chkSelectAllStudents.Checked
            Next

            If dgvStudents IsNot Nothing Then dgvStudents.Refresh()
            UpdateSelectedStudentsList()
        End If
    End Sub

    Private Sub UpdateSelectedStudentsList()
        If lstSelectedStudents Is Nothing Then Exit Sub

        ' The list is rebuilt fully on each call. Each line is "name - grade - class", in
        ' dtStudents row order, which follows the FullName sort from the query.
        lstSelectedStudents.Items.Clear()
        Dim selectedCount As Integer = 0

        If dtStudents IsNot Nothing Then
            For Each dr As DataRow In dtStudents.Rows
                ' A DBNull tick counts as not selected. This is the same test GetSelectedRows
                ' uses, so the count shown always matches the number of rows that would be sent.
                If dr("SelectStudent") IsNot DBNull.Value AndAlso Convert.ToBoolean(dr("SelectStudent")) Then
                    selectedCount += 1
                    lstSelectedStudents.Items.Add(dr("FullName").ToString() & " - " & dr("GradeName").ToString() & " - " & dr("ClassName").ToString())
                End If
            Next
        End If

        lblSelectedCount.Text = "عدد المختارين: " & selectedCount.ToString()
    End Sub

    Private Sub LoadTemplates()
        Try
            Dim dt As New DataTable()

            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()

                ' Only active templates are loaded, sorted by display name. DisplayName becomes
                ' the message title and MessageBody the text when one is chosen.
                Dim sql As String = "SELECT TemplateID, DisplayName, MessageBody FROM WhatsAppTemplates WHERE ISNULL(IsActive, 1) = 1 ORDER BY DisplayName"

                Using da As New SqlDataAdapter(sql, con)
                    da.Fill(dt)
                End Using
            End Using

            ' When the table has rows, binding selects the first one, which raises the change
            ' handler and replaces the default title and body with that template.
            cmbTemplates.DataSource = dt
            cmbTemplates.DisplayMember = "DisplayName"
            cmbTemplates.ValueMember = "TemplateID"
        Catch ex As Exception
            AppMsg.Error("خطأ في تحميل القوالب:" & Environment.NewLine & ex.Message)
        End Try
    End Sub

    Private Sub cmbTemplates_SelectedIndexChanged(sender As Object, e As EventArgs)
        Try
            If cmbTemplates.SelectedItem Is Nothing Then Exit Sub

            ' Items of a DataTable-bound combo are DataRowView objects. Any other item type leaves
            ' the text boxes untouched.
            Dim dv As DataRowView = TryCast(cmbTemplates.SelectedItem, DataRowView)
            If dv Is Nothing Then Exit Sub

            txtTitle.Text = dv("DisplayName").ToString()
            txtBody.Text = dv("MessageBody").ToString()
        Catch
        End Try
    End Sub

    Private Sub btnSend_Click(sender As Object, e As EventArgs)
        ' The checks run in order, and the first failure shows its warning and stops the send: at
        ' least one student, a non-blank title, a non-blank body, and at least one ticked channel.
        Dim selectedRows As List(Of DataRow) = GetSelectedRows()

        If selectedRows.Count = 0 Then
            AppMsg.Warning("فضلاً اختر طالبًا واحدًا على الأقل")
            Exit Sub
        End If

        If txtTitle.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل عنوان الرسالة")
            txtTitle.Focus()
            Exit Sub
        End If

        If txtBody.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل نص الرسالة")
            txtBody.Focus()
            Exit Sub
        End If

        If Not chkAppNotification.Checked AndAlso Not chkWhatsApp.Checked AndAlso Not chkSMS.Checked Then
            AppMsg.Warning("فضلاً اختر طريقة إرسال واحدة على الأقل")
            Exit Sub
        End If

        Dim attachmentTypeText As String = GetSelectedAttachmentTypeText()
        Dim attachmentValue As String = GetSelectedAttachmentValue()

        ' An attachment is needed for every type except "بدون مرفق". Non-link types also need the
        ' file to exist on disk, while a link is only checked for being non-blank.
        If attachmentTypeText <> "بدون مرفق" Then
            If attachmentValue.Trim() = "" Then
                AppMsg.Warning("فضلاً اختر المرفق أو اكتب الرابط")
                Exit Sub
            End If

            If attachmentTypeText <> "رابط" Then
                If Not File.Exists(attachmentValue) Then
                    AppMsg.Warning("ملف المرفق غير موجود")
                    Exit Sub
                End If
            End If
        End If

        ' The confirmation summarises the student count, importance, content type and
        ' acknowledgement flag. Any answer other than Yes cancels before anything is sent.
        If AppMsg.Confirm("سيتم إرسال الرسالة إلى عدد: " & selectedRows.Count.ToString() & " طالب." & Environment.NewLine & "درجة الأهمية: " & cmbImportance.Text & Environment.NewLine & "المحتوى: " & attachmentTypeText & Environment.NewLine & "تأكيد الاطلاع: " & If(chkRequireAcknowledgement IsNot Nothing AndAlso chkRequireAcknowledgement.Checked, "نعم", "لا") & Environment.NewLine & "هل تريد المتابعة؟") <> DialogResult.Yes Then Exit Sub

        btnSend.Enabled = False
        lblResult.Text = "جاري الإرسال..."
        ' Lets the "sending" label paint before the loop below blocks the UI thread.
        Application.DoEvents()

        Dim successCount As Integer = 0
        Dim failedCount As Integer = 0
        ' The importance code is read once. The attachment code, value and file name are read
        ' again from the controls on each row.
        Dim importanceCode As String = GetSelectedImportanceCode()

        Try
            For Each dr As DataRow In selectedRows
                ' Takes the first listed column that exists and holds non-blank text. dtStudents
                ' defines NationalID and PhoneNumber, so for rows from this form those two supply
                ' the ID and the parent's mobile.
                Dim nationalId As String = GetRowValue(dr, "NationalID", "NationalId", "StudentNationalID", "StudentNationalId", "رقم الهوية", "هوية الطالب", "السجل المدني")
                Dim parentMobile As String = GetRowValue(dr, "MobileNumber", "Mobile", "Phone", "ParentMobile", "ParentPhone", "GuardianMobile", "GuardianPhone", "GuardianMobileNumber", "PhoneNumber", "رقم الجوال", "الجوال", "جوال ولي الأمر", "رقم جوال ولي الأمر", "جوال ولي الامر", "رقم جوال ولي الامر", "جوال الأب", "جوال الام", "جوال الأم")
                Dim title As String = txtTitle.Text.Trim()
                Dim body As String = txtBody.Text.Trim()

                If chkAppNotification.Checked Then
                    ' A row without an ID or a mobile is counted as failed without any request and
                    ' without a log row.
                    If nationalId = "" OrElse parentMobile = "" Then
                        failedCount += 1
                    Else
                        ' Each row sends and logs on its own. A failure for one student is counted
                        ' and the loop moves on, because the send function catches its own errors
                        ' and returns False.
                        If SendAppNotificationByStudentNationalId(nationalId, parentMobile, title, body, importanceCode, GetSelectedAttachmentCode(), GetSelectedAttachmentValue(), GetSelectedAttachmentFileName(), If(chkRequireAcknowledgement IsNot Nothing AndAlso chkRequireAcknowledgement.Checked, 1, 0) <> 0) Then
                            successCount += 1
                        Else
                            failedCount += 1
                        End If
                    End If
                End If

                Application.DoEvents()
                ' A 100 ms pause follows every row, so 50 students add at least 5 seconds on top
                ' of the request times. DoEvents keeps the form repainting meanwhile.
                Threading.Thread.Sleep(100)
            Next

            lblResult.Text = "تم الإرسال لعدد " & successCount.ToString() & " طالب - فشل: " & failedCount.ToString()

            ' Three outcomes are possible: all succeeded, some succeeded, or none succeeded. A run
            ' with zero successes and zero failures also falls to the last branch.
            If successCount > 0 AndAlso failedCount = 0 Then
                AppMsg.Success("تم إرسال الإشعار بنجاح إلى عدد: " & successCount.ToString() & " طالب.")
            ElseIf successCount > 0 AndAlso failedCount > 0 Then
                AppMsg.Warning("تم إرسال الإشعار لبعض الطلاب فقط." & Environment.NewLine & "تم الإرسال: " & successCount.ToString() & Environment.NewLine & "فشل: " & failedCount.ToString())
            Else
                AppMsg.Error("لم يتم إرسال أي إشعار." & Environment.NewLine & "تم الإرسال: " & successCount.ToString() & Environment.NewLine & "فشل: " & failedCount.ToString())
            End If
        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء الإرسال:" & Environment.NewLine & ex.Message)
        Finally
            ' The send button is re-enabled in every case, including when an unexpected exception
            ' ends the loop early.
            btnSend.Enabled = True
        End Try
    End Sub

    Private Function GetSelectedRows() As List(Of DataRow)
        Dim rows As New List(Of DataRow)()

        If dtStudents Is Nothing Then
            Return rows
        End If

        For Each dr As DataRow In dtStudents.Rows
            ' Returns references to the live rows of dtStudents in table order, keeping only rows
            ' whose tick is a non-null True.
            If dr("SelectStudent") IsNot DBNull.Value AndAlso Convert.ToBoolean(dr("SelectStudent")) Then
                rows.Add(dr)
            End If
        Next

        Return rows
    End Function

    Private Function GetSelectedImportanceCode() As String
        If cmbImportance Is Nothing Then Return "normal"

        Dim selectedText As String = cmbImportance.Text.Trim()

        ' Maps the three combo entries to the codes sent to the API. Any other text, including an
        ' empty one, becomes "normal".
        Select Case selectedText
            Case "مهم جدًا وعاجل"
                Return "urgent"
            Case "مهم"
                Return "important"
            Case Else
                Return "normal"
        End Select
    End Function

    Private Function GetSelectedAttachmentTypeText() As String
        If cmbAttachmentType Is Nothing Then Return "بدون مرفق"

        Dim selectedText As String = cmbAttachmentType.Text.Trim()

        ' An empty combo text is treated like "بدون مرفق", so callers never see a blank type.
        If selectedText = "" Then Return "بدون مرفق"

        Return selectedText
    End Function

    Private Function GetSelectedAttachmentCode() As String
        Dim selectedText As String = GetSelectedAttachmentTypeText()

        ' Converts the displayed type into the code sent as attachmentType. Unknown text,
        ' including "بدون مرفق", becomes "none".
        Select Case selectedText
            Case "صورة"
                Return "image"
            Case "PDF"
                Return "pdf"
            Case "فيديو"
                Return "video"
            Case "رابط"
                Return "link"
            Case Else
                Return "none"
        End Select
    End Function

    Private Function GetSelectedAttachmentValue() As String
        ' For the link type, the value is the typed URL. For every other type it is the selected
        ' path, which stays empty for "بدون مرفق" because the browse button is disabled then.
        If GetSelectedAttachmentTypeText() = "رابط" Then
            If txtLinkUrl Is Nothing Then Return ""
            Return txtLinkUrl.Text.Trim()
        End If

        If txtAttachmentPath Is Nothing Then Return ""

        Return txtAttachmentPath.Text.Trim()
    End Function

    Private Function GetSelectedAttachmentFileName() As String
        Dim filePath As String = GetSelectedAttachmentValue()

        If filePath.Trim() = "" Then Return ""

        ' A link is sent as its own file name. For files, only the last path segment is sent, for
        ' example a selected folder path ending in report.pdf gives "report.pdf".
        If GetSelectedAttachmentTypeText() = "رابط" Then Return filePath

        Try
            Return Path.GetFileName(filePath)
        Catch
            ' If the path cannot be parsed, the whole value is sent as the name instead of failing
            ' the send.
            Return filePath
        End Try
    End Function

    Private Function GetRowValue(row As DataRow, ParamArray columnNames() As String) As String
        For Each columnName As String In columnNames
            ' Columns are tried in the given order. Missing columns, DBNull and whitespace-only
            ' values are skipped, and "" is returned when none qualify.
            If row.Table.Columns.Contains(columnName) AndAlso row(columnName) IsNot DBNull.Value Then
                Dim value As String = row(columnName).ToString().Trim()
                If value <> "" Then Return value
            End If
        Next

        Return ""
    End Function

    Private Function SendAppNotificationByStudentNationalId(nationalId As String, parentMobile As String, title As String, body As String, importanceLevel As String, attachmentType As String, attachmentValue As String, attachmentFileName As String, requireAcknowledgement As Boolean) As Boolean
        Dim responseText As String = ""
        Dim apiUrlToUse As String = ""

        Try
            ' A missing API address fails the student immediately and still writes a failed log
            ' row naming the reason.
            If appNotificationApiUrl.Trim() = "" Then
                SaveAppNotificationToMessageLog(parentMobile, title, body, importanceLevel, "failed", "", "رابط API لإشعارات التطبيق غير موجود")
                Return False
            End If

            apiUrlToUse = appNotificationApiUrl.Trim()
            ' Any of the three known endpoint paths is rewritten to the national-ID endpoint. For
            ' example, a value ending in /api/sync-students becomes one ending in
            ' /api/send-notification-to-student-national-id.
            apiUrlToUse = apiUrlToUse.Replace("/api/send-notification-to-student", "/api/send-notification-to-student-national-id")
            apiUrlToUse = apiUrlToUse.Replace("/api/send-notification-to-parent-mobile", "/api/send-notification-to-student-national-id")
            apiUrlToUse = apiUrlToUse.Replace("/api/sync-students", "/api/send-notification-to-student-national-id")

            ' A configured URL containing none of the known paths is taken as the server base
            ' address, and the endpoint path is appended to it.
            If Not apiUrlToUse.Contains("/api/send-notification-to-student-national-id") Then
                apiUrlToUse = apiUrlToUse.TrimEnd("/"c) & "/api/send-notification-to-student-national-id"
            End If

            ' The JSON is built by string concatenation, so every string value must go through
            ' JsonEscape. Importance is sent under both "importanceLevel" and "importance" with
            ' the same value.
            Dim json As String = "{" &
                                  """nationalID"":""" & JsonEscape(nationalId) & """," &
                                  """parentMobile"":""" & JsonEscape(parentMobile) & """," &
                                  """title"":""" & JsonEscape(title) & """," &
                                  """body"":""" & JsonEscape(body) & """," &
                                  """importanceLevel"":""" & JsonEscape(importanceLevel) & """," &
                                  """importance"":""" & JsonEscape(importanceLevel) & """," &
                                  """attachmentType"":""" & JsonEscape(attachmentType) & """," &
                                  """attachmentValue"":""" & JsonEscape(attachmentValue) & """," &
                                  """attachmentFileName"":""" & JsonEscape(attachmentFileName) & """," &
                                  """requireAcknowledgement"":" & If(requireAcknowledgement, "true", "false") &
                                  "}"

            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(apiUrlToUse), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json; charset=utf-8"
            request.Headers.Add("ngrok-skip-browser-warning", "true")
            ' Each request waits at most 10,000 ms (10 seconds) for a response before throwing,
            ' and the catch below turns that into a failed result.
            request.Timeout = 10000

            Dim bytes As Byte() = Encoding.UTF8.GetBytes(json)
            ' ContentLength is the UTF-8 byte count, not the character count. Arabic letters take
            ' two bytes each, so using the string length would cut the body short.
            request.ContentLength = bytes.Length

            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(bytes, 0, bytes.Length)
            End Using

            ' A non-success HTTP status makes GetResponse throw a WebException, so only successful
            ' replies reach the text check below.
            Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    responseText = reader.ReadToEnd()
                End Using
            End Using

            ' Acceptance is a plain text search for "success":true with no space, so a reply
            ' written as "success": true counts as failed. The full reply is logged either way.
            Dim accepted As Boolean = responseText.Contains("""success"":true")

            If accepted Then
                SaveAppNotificationToMessageLog(parentMobile, title, body, importanceLevel, "accepted", "", responseText)
            Else
                SaveAppNotificationToMessageLog(parentMobile, title, body, importanceLevel, "failed", "", responseText)
            End If

            Return accepted

        Catch ex As Exception
            Dim webEx As WebException = TryCast(ex, WebException)
            ' The error response attached to a WebException is closed so its connection is
            ' released before the failure is logged with the exception message.
            If webEx IsNot Nothing AndAlso webEx.Response IsNot Nothing Then webEx.Response.Close()
            SaveAppNotificationToMessageLog(parentMobile, title, body, importanceLevel, "failed", "", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one log row per attempt. The title is stored as TemplateName, and the channel is
    ''' always "AppNotification". The language is fixed to "ar", and SentAt uses local time.
    ''' </summary>
    Private Sub SaveAppNotificationToMessageLog(phoneNumber As String, templateName As String, messageBody As String, messageImportance As String, messageStatus As String, messageId As String, responseOrError As String)
        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                ' Must run before the INSERT, which names SendChannel, MessageBody and
                ' MessageImportance. A log table lacking any of these would otherwise reject every
                ' row.
                EnsureMessageLogColumns(con)

                Dim sql As String = "INSERT INTO WhatsAppMessageLogs (PhoneNumber, TemplateName, MessageBody, MessageImportance, MessageStatus, MessageID, SentAt, LanguageCode, MetaResponse, FailedReason, SendChannel) " &
                                    "VALUES (@PhoneNumber, @TemplateName, @MessageBody, @MessageImportance, @MessageStatus, @MessageID, @SentAt, @LanguageCode, @MetaResponse, @FailedReason, @SendChannel)"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)
                    cmd.Parameters.AddWithValue("@TemplateName", templateName)
                    cmd.Parameters.AddWithValue("@MessageBody", messageBody)
                    cmd.Parameters.AddWithValue("@MessageImportance", messageImportance)
                    cmd.Parameters.AddWithValue("@MessageStatus", messageStatus)
                    cmd.Parameters.AddWithValue("@MessageID", messageId)
                    cmd.Parameters.AddWithValue("@SentAt", DateTime.Now)
                    cmd.Parameters.AddWithValue("@LanguageCode", "ar")
                    cmd.Parameters.AddWithValue("@MetaResponse", responseOrError)

                    ' The API reply or error text always goes into MetaResponse. FailedReason
                    ' repeats it only for failed attempts and is NULL for accepted ones.
                    If messageStatus = "failed" Then
                        cmd.Parameters.AddWithValue("@FailedReason", responseOrError)
                    Else
                        cmd.Parameters.AddWithValue("@FailedReason", DBNull.Value)
                    End If

                    cmd.Parameters.AddWithValue("@SendChannel", "AppNotification")
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub

    Private Sub EnsureMessageLogColumns(con As SqlConnection)
        Try
            ' Each column is added only when COL_LENGTH reports it missing, so running this before
            ' every insert changes the table at most once per column.
            Dim alterSql As String = "IF COL_LENGTH('WhatsAppMessageLogs', 'SendChannel') IS NULL BEGIN ALTER TABLE WhatsAppMessageLogs ADD SendChannel NVARCHAR(30) NULL END; " &
                                     "IF COL_LENGTH('WhatsAppMessageLogs', 'MessageBody') IS NULL BEGIN ALTER TABLE WhatsAppMessageLogs ADD MessageBody NVARCHAR(MAX) NULL END; " &
                                     "IF COL_LENGTH('WhatsAppMessageLogs', 'MessageImportance') IS NULL BEGIN ALTER TABLE WhatsAppMessageLogs ADD MessageImportance NVARCHAR(30) NULL END;"

            Using cmd As New SqlCommand(alterSql, con)
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    Private Function JsonEscape(value As String) As String
        If value Is Nothing Then Return ""

        ' Backslashes are escaped first. Done later, this step would double the backslashes added
        ' by the quote and newline escapes.
        value = value.Replace("\", "\\")
        value = value.Replace(Chr(34), "\" & Chr(34))
        ' CRLF is turned into a single \n before lone CR and LF are handled. This way, a Windows
        ' line break produces one escaped newline, not two.
        value = value.Replace(Chr(13) & Chr(10), "\n")
        value = value.Replace(Chr(13), "\n")
        value = value.Replace(Chr(10), "\n")

        Dim sb As New StringBuilder()
        For Each c As Char In value
            If AscW(c) < 32 Then
                sb.Append("\u" & AscW(c).ToString("x4"))
            Else
                sb.Append(c)
            End If
        Next

        Return sb.ToString()
    End Function

    Private Sub FormatStudentsGrid()
        ' Returns when the grid has no columns yet, so it is safe to call before any binding.
        If dgvStudents Is Nothing OrElse dgvStudents.Columns.Count = 0 Then Exit Sub

        dgvStudents.AllowUserToResizeColumns = False
        dgvStudents.AllowUserToResizeRows = False
        dgvStudents.AllowUserToOrderColumns = False
        dgvStudents.AllowUserToAddRows = False
        dgvStudents.AllowUserToDeleteRows = False
        dgvStudents.RowHeadersVisible = False
        dgvStudents.ReadOnly = False
        dgvStudents.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvStudents.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgvStudents.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 9, FontStyle.Bold)
        dgvStudents.DefaultCellStyle.Font = New Font("Cairo", 8, FontStyle.Regular)
        dgvStudents.RowTemplate.Height = 26

        ' Every column is made read-only and unsortable first. Only SelectStudent is then reopened
        ' for editing, so users can tick rows but not change student data.
        For Each col As DataGridViewColumn In dgvStudents.Columns
            col.ReadOnly = True
            col.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        If dgvStudents.Columns.Contains("SelectStudent") Then
            With dgvStudents.Columns("SelectStudent")
                .HeaderText = "تحديد"
                .Width = 50
                .MinimumWidth = 50
                .AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                .ReadOnly = False
                ' The checkbox column is pinned at display index 0 with a fixed 50-pixel width,
                ' and the remaining visible columns share the rest.
                .DisplayIndex = 0
            End With
        End If

        ' The ID columns stay in dtStudents for the send and log code but are hidden from view.
        If dgvStudents.Columns.Contains("ContactID") Then dgvStudents.Columns("ContactID").Visible = False
        If dgvStudents.Columns.Contains("ServerStudentId") Then dgvStudents.Columns("ServerStudentId").Visible = False

        If dgvStudents.Columns.Contains("FullName") Then
            With dgvStudents.Columns("FullName")
                .HeaderText = "اسم الطالب"
                ' Fill weights split the remaining width in proportion. Of the 565 total across
                ' name, phone, ID, grade and class, the name gets 190/565, about 34%, unless a
                ' MinimumWidth forces more.
                .FillWeight = 190
                .MinimumWidth = 230
            End With
        End If

        If dgvStudents.Columns.Contains("PhoneNumber") Then
            With dgvStudents.Columns("PhoneNumber")
                .HeaderText = "جوال ولي الأمر"
                .FillWeight = 100
                .MinimumWidth = 105
            End With
        End If

        If dgvStudents.Columns.Contains("NationalID") Then
            With dgvStudents.Columns("NationalID")
                .HeaderText = "رقم الهوية"
                .FillWeight = 75
                .MinimumWidth = 75
            End With
        End If

        If dgvStudents.Columns.Contains("GradeName") Then
            With dgvStudents.Columns("GradeName")
                .HeaderText = "الصف"
                .FillWeight = 100
                .MinimumWidth = 105
            End With
        End If

        If dgvStudents.Columns.Contains("ClassName") Then
            With dgvStudents.Columns("ClassName")
                .HeaderText = "الفصل"
                .FillWeight = 100
                .MinimumWidth = 105
            End With
        End If
    End Sub

End Class
