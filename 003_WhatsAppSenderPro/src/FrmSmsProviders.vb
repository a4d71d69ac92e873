' Maintains SMS provider records in the dbo.SmsProviders table on a borderless Windows Forms
' screen, and tests their connections and sends a trial message. LoadProviders fills the grid.
' Selecting a row sets selectedProviderId, and LoadProviderDetails copies that row into the edit
' fields. btnSave_Click writes the fields back as an insert when the id is 0 and as an update
' otherwise. Connection tests and trial sends dispatch on the provider code typed in the code box
' and call each provider's HTTP API with credentials taken straight from the fields. Sender names
' are pulled out of the JSON replies with regular expressions into the sender combo, and database
' and network failures are caught and reported through AppMsg rather than propagated.
Imports System.Data.SqlClient
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions

''' <summary>
''' Form state lives in the controls built by BuildUi plus selectedProviderId. The colours below
''' give the cards, grid headers and buttons one palette.
''' </summary>
Public Class FrmSmsProviders

    ''' <summary>
    ''' Id of the provider row loaded into the fields. A value of 0 means the fields describe a new
    ''' provider, so btnSave_Click inserts instead of updating, and delete and trial send refuse to
    ''' run.
    ''' </summary>
    Private selectedProviderId As Integer = 0

    ''' <summary>
    ''' Palette shared by the builders below. Navy colours titles, grid headers and captions, while
    ''' Blue, Green and RedColor fill the action buttons.
    ''' </summary>
    Private ReadOnly Navy As Color = Color.FromArgb(8, 31, 78)
    Private ReadOnly Blue As Color = Color.FromArgb(32, 118, 239)
    Private ReadOnly Green As Color = Color.FromArgb(0, 166, 100)
    Private ReadOnly RedColor As Color = Color.FromArgb(220, 53, 69)
    Private ReadOnly SoftBorder As Color = Color.FromArgb(218, 224, 233)
    Private ReadOnly PageBack As Color = Color.FromArgb(248, 250, 253)

    ''' <summary>
    ''' Builds the window and all its controls before the first show. Database loading waits for the
    ''' Load event, so the grid and fields already exist when LoadProviders fills them.
    ''' </summary>
    Public Sub New()
        InitializeForm()
        BuildUi()
        AddHandler Load, AddressOf FrmSmsProviders_Load
    End Sub

    ''' <summary>
    ''' Sets up a window with no system border, so the rounded Region applied on each resize and the
    ''' outline drawn in Paint are the only visible frame.
    ''' </summary>
    Private Sub InitializeForm()
        Me.Text = ""
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(1040, 690)
        Me.MinimumSize = New Size(960, 650)
        Me.BackColor = Color.FromArgb(185, 190, 198)
        Me.Padding = New Padding(2)
        Me.Font = New Font("Cairo", 7.8F, FontStyle.Regular)
        Me.RightToLeft = RightToLeft.No
        Me.RightToLeftLayout = False
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ControlBox = False
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False

        ' Re-clips the form to a rounded rectangle with corner radius 18 every time its size
        ' changes, then invalidates so the outline drawn in the Paint handler follows the new
        ' shape.
        AddHandler Me.Resize, Sub()
                                  ApplyRoundedRegion(Me, 18)
                                  Me.Invalidate()
                              End Sub
    End Sub

    Private Sub BuildUi()
        ' Clearing first means BuildUi starts from an empty form, so controls are never stacked
        ' twice.
        Me.Controls.Clear()

        ' =========================
        ' تخطيط منفصل لمنع التداخل:
        ' - الشبكة بالأعلى
        ' - لوحة التجربة كاملة في الأسفل
        ' =========================
        Dim outer As New TableLayoutPanel()
        outer.Dock = DockStyle.Fill
        outer.ColumnCount = 1
        outer.RowCount = 4
        outer.BackColor = PageBack
        outer.Padding = New Padding(10, 10, 10, 8)
        outer.Margin = New Padding(0)

        ' Rows 0, 1 and 3 have fixed heights and only the test card row stretches. At the 690 px
        ' starting height, with 2 px form padding on each side and 18 px vertical padding here,
        ' the test card gets about 690 - 4 - 18 - 533 = 135 px.
        outer.RowStyles.Add(New RowStyle(SizeType.Absolute, 220)) ' جدول المزودين
        outer.RowStyles.Add(New RowStyle(SizeType.Absolute, 265)) ' إعدادات الاتصال ثابتة الطول
        outer.RowStyles.Add(New RowStyle(SizeType.Percent, 100))  ' لوحة التجربة: تأخذ كل المساحة المتبقية
        outer.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))

        Me.Controls.Add(outer)
        ' Draws the form outline one pixel inside the client area. Width and height are reduced by
        ' 3 so the 1.4 px pen stays within the rounded Region instead of being clipped. Paint
        ' errors are swallowed so a failed draw does not interrupt the form.
        AddHandler Me.Paint, Sub(sender, e)
                                 Try
                                     e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                                     Dim r As New Rectangle(1, 1, ClientSize.Width - 3, ClientSize.Height - 3)
                                     Using path = RoundedPath(r, 18)
                                         Using pen As New Pen(Color.FromArgb(170, 176, 186), 1.4F)
                                             e.Graphics.DrawPath(pen, path)
                                         End Using
                                     End Using
                                 Catch
                                 End Try
                             End Sub

        ' جدول المزودين داخل كرت مستقل
        Dim gridCard As Panel = CreateRoundedCard()
        gridCard.Dock = DockStyle.Fill
        gridCard.Margin = New Padding(0, 0, 0, 5)

        ' Title, grid and total label are stacked vertically, and the grid row stretches between a
        ' 34 px title and a 24 px total line.
        Dim gridLayout As New TableLayoutPanel()
        gridLayout.Dock = DockStyle.Fill
        gridLayout.ColumnCount = 1
        gridLayout.RowCount = 3
        gridLayout.Padding = New Padding(8, 5, 8, 5)
        gridLayout.Margin = New Padding(0)
        gridLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        gridLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        gridLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        gridCard.Controls.Add(gridLayout)

        Dim lblGridTitle As New Label()
        lblGridTitle.Text = "مزودو خدمة الرسائل النصية"
        lblGridTitle.Dock = DockStyle.Fill
        lblGridTitle.Font = New Font("Cairo", 10, FontStyle.Bold)
        lblGridTitle.ForeColor = Navy
        lblGridTitle.TextAlign = ContentAlignment.MiddleRight
        lblGridTitle.RightToLeft = RightToLeft.No
        gridLayout.Controls.Add(lblGridTitle, 0, 0)

        ' A read-only grid with single full-row selection. Its SelectionChanged handler is the
        ' only caller of LoadProviderDetails, so selecting a row is how a stored provider reaches
        ' the edit fields.
        dgvProviders = New DataGridView()
        dgvProviders.Dock = DockStyle.Fill
        dgvProviders.RightToLeft = RightToLeft.Yes
        dgvProviders.AllowUserToAddRows = False
        dgvProviders.AllowUserToDeleteRows = False
        dgvProviders.AllowUserToResizeRows = False
        dgvProviders.ReadOnly = True
        dgvProviders.MultiSelect = False
        dgvProviders.RowHeadersVisible = False
        dgvProviders.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Fill mode spreads the visible columns over the grid width according to the FillWeight
        ' values that LoadProviders sets after each load.
        dgvProviders.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvProviders.BackgroundColor = Color.White
        dgvProviders.BorderStyle = BorderStyle.None
        dgvProviders.GridColor = Color.FromArgb(228, 232, 238)
        ' Header visual styles are turned off so the Navy header colours set below take effect.
        dgvProviders.EnableHeadersVisualStyles = False
        dgvProviders.ColumnHeadersHeight = 38
        dgvProviders.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgvProviders.ColumnHeadersDefaultCellStyle.BackColor = Navy
        dgvProviders.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgvProviders.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 9, FontStyle.Bold)
        dgvProviders.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvProviders.DefaultCellStyle.Font = New Font("Cairo", 8.8F, FontStyle.Regular)
        dgvProviders.DefaultCellStyle.Padding = New Padding(4, 0, 4, 0)
        dgvProviders.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 249, 254)
        dgvProviders.ScrollBars = ScrollBars.Vertical
        dgvProviders.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        dgvProviders.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvProviders.DefaultCellStyle.SelectionBackColor = Color.FromArgb(231, 241, 253)
        dgvProviders.DefaultCellStyle.SelectionForeColor = Navy
        ' Fixed 34 px rows with row auto-sizing off keep the number of rows visible in the 220 px
        ' card predictable before the vertical scroll bar appears.
        dgvProviders.RowTemplate.Height = 34
        dgvProviders.Margin = New Padding(0, 1, 0, 0)
        AddHandler dgvProviders.SelectionChanged, AddressOf dgvProviders_SelectionChanged
        gridLayout.Controls.Add(dgvProviders, 0, 1)

        ' Shows the row count from the last load. LoadProviders takes it from the unfiltered
        ' DataTable, so it does not change when ApplyGridFilter hides rows.
        lblTotal = New Label()
        lblTotal.Text = "إجمالي المزودين: 0"
        lblTotal.Dock = DockStyle.Fill
        lblTotal.Font = New Font("Cairo", 8, FontStyle.Regular)
        lblTotal.ForeColor = Color.FromArgb(105, 115, 130)
        lblTotal.TextAlign = ContentAlignment.MiddleLeft
        lblTotal.RightToLeft = RightToLeft.No
        gridLayout.Controls.Add(lblTotal, 0, 2)

        outer.Controls.Add(gridCard, 0, 0)

        ' التفاصيل داخل كرت مستقل به شبكة ثابتة
        Dim detailsCard As Panel = CreateRoundedCard()
        detailsCard.Dock = DockStyle.Fill
        detailsCard.Margin = New Padding(0, 0, 0, 5)

        Dim detailsLayout As New TableLayoutPanel()
        detailsLayout.Dock = DockStyle.Fill
        detailsLayout.ColumnCount = 1
        detailsLayout.RowCount = 2
        detailsLayout.Padding = New Padding(8, 5, 8, 6)
        detailsLayout.Margin = New Padding(0)
        detailsLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        detailsLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        detailsCard.Controls.Add(detailsLayout)

        Dim lblSettingsTitle As New Label()
        lblSettingsTitle.Text = "إعدادات الاتصال بالمزود"
        lblSettingsTitle.Dock = DockStyle.Fill
        lblSettingsTitle.Font = New Font("Cairo", 9.5F, FontStyle.Bold)
        lblSettingsTitle.ForeColor = Navy
        lblSettingsTitle.TextAlign = ContentAlignment.MiddleRight
        lblSettingsTitle.RightToLeft = RightToLeft.No
        detailsLayout.Controls.Add(lblSettingsTitle, 0, 0)

        ' Four columns alternate caption and field: an 88 px caption, half of the remaining width
        ' for the field, then the same again. RightToLeft puts column 0 on the right, so each
        ' caption sits to the right of its field.
        Dim settingsGrid As New TableLayoutPanel()
        settingsGrid.Dock = DockStyle.Fill
        settingsGrid.ColumnCount = 4
        settingsGrid.RowCount = 6
        settingsGrid.RightToLeft = RightToLeft.Yes
        settingsGrid.Margin = New Padding(0)
        settingsGrid.Padding = New Padding(0)

        settingsGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 88))
        settingsGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        settingsGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 88))
        settingsGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))

        ' Six equal rows, each about one sixth of the card height. Row 4 holds the send URL and
        ' row 5 holds the status check boxes.
        For i As Integer = 0 To 5
            settingsGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 16.6667F))
        Next

        detailsLayout.Controls.Add(settingsGrid, 0, 1)

        ' AddGridField places the caption at the given column and the box at the next one, so
        ' columns 0 and 2 always hold captions.
        txtProviderCode = AddGridField(settingsGrid, 0, 0, "الرمز")
        txtProviderName = AddGridField(settingsGrid, 2, 0, "اسم المزود")

        cmbAuthType = AddGridComboField(settingsGrid, 0, 1, "نوع المصادقة")
        ' DropDownList limits the text to the four entries below. These must match the literal
        ' strings in ApplyAuthTypeUi, AuthTypeToDbValue and SetAuthTypeFromDb exactly, or field
        ' enabling and the stored value fall back to no authentication.
        cmbAuthType.DropDownStyle = ComboBoxStyle.DropDownList
        cmbAuthType.Items.Clear()
        cmbAuthType.Items.Add("Bearer Token")
        cmbAuthType.Items.Add("API Key + Secret")
        cmbAuthType.Items.Add("Username + Password")
        cmbAuthType.Items.Add("بدون مصادقة")
        ' Changing the mode re-enables only the credential boxes that mode uses.
        AddHandler cmbAuthType.SelectedIndexChanged, Sub() ApplyAuthTypeUi()
        ' The sender name is an editable combo, so a name can be typed by hand or picked from the
        ' lists the provider API calls load.
        cmbSenderName = AddGridComboField(settingsGrid, 2, 1, "اسم المرسل")

        txtUsername = AddGridField(settingsGrid, 0, 2, "اسم المستخدم")
        ' Key and secret are forced left-to-right and left-aligned so tokens display in reading
        ' order. The secret box below also masks its characters.
        txtApiKey = AddGridField(settingsGrid, 2, 2, "API Key / Token")
        txtApiKey.RightToLeft = RightToLeft.No
        txtApiKey.TextAlign = HorizontalAlignment.Left
        txtApiSecret = AddGridField(settingsGrid, 0, 3, "API Secret / Password")
        txtApiSecret.RightToLeft = RightToLeft.No
        txtApiSecret.TextAlign = HorizontalAlignment.Left
        txtApiSecret.UseSystemPasswordChar = True
        txtApiBalanceUrl = AddGridField(settingsGrid, 2, 3, "رابط الرصيد")

        txtApiSendUrl = AddGridField(settingsGrid, 0, 4, "رابط الإرسال")
        ' The send URL spans three columns (its field plus the next caption and field cells) to
        ' give long URLs room. Row 4 has no second caption-field pair.
        settingsGrid.SetColumnSpan(txtApiSendUrl, 3)

        chkIsActive = New CheckBox()
        chkIsActive.Text = "نشط"
        chkIsActive.AutoSize = True
        chkIsActive.Font = New Font("Cairo", 7.2F, FontStyle.Regular)
        chkIsActive.ForeColor = Navy
        chkIsActive.RightToLeft = RightToLeft.Yes
        chkIsActive.Margin = New Padding(6, 4, 6, 2)

        chkIsDefault = New CheckBox()
        chkIsDefault.Text = "افتراضي"
        chkIsDefault.AutoSize = True
        chkIsDefault.Font = New Font("Cairo", 7.2F, FontStyle.Regular)
        chkIsDefault.ForeColor = Navy
        chkIsDefault.RightToLeft = RightToLeft.Yes
        chkIsDefault.Margin = New Padding(6, 4, 6, 2)

        ' A flow panel keeps both check boxes on one line, right-to-left, inside the last field
        ' cell. The status caption goes in column 2 of the same row.
        Dim chkWrap As New FlowLayoutPanel()
        chkWrap.Dock = DockStyle.Fill
        chkWrap.FlowDirection = FlowDirection.RightToLeft
        chkWrap.WrapContents = False
        chkWrap.Margin = New Padding(0)
        chkWrap.Padding = New Padding(0)
        chkWrap.BackColor = Color.Transparent
        chkWrap.Controls.Add(chkIsActive)
        chkWrap.Controls.Add(chkIsDefault)
        Dim lblStateTitle As New Label()
        lblStateTitle.Text = "الحالة"
        lblStateTitle.Dock = DockStyle.Fill
        lblStateTitle.Font = New Font("Cairo", 7.2F, FontStyle.Bold)
        lblStateTitle.ForeColor = Color.FromArgb(55, 70, 95)
        lblStateTitle.TextAlign = ContentAlignment.MiddleRight
        lblStateTitle.RightToLeft = RightToLeft.No
        settingsGrid.Controls.Add(lblStateTitle, 2, 5)
        settingsGrid.Controls.Add(chkWrap, 3, 5)

        outer.Controls.Add(detailsCard, 0, 1)

        Dim testCard As Panel = CreateRoundedCard()
        testCard.Dock = DockStyle.Fill
        testCard.Margin = New Padding(0, 0, 0, 5)

        ' لوحة التجربة: تم ضبطها لتظهر زر الإرسال بالكامل ضمن الإطار
        Dim testGrid As New TableLayoutPanel()
        testGrid.Dock = DockStyle.Fill
        testGrid.ColumnCount = 5
        testGrid.RowCount = 2
        testGrid.RightToLeft = RightToLeft.Yes
        testGrid.Padding = New Padding(8, 5, 8, 5)
        testGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 78))
        testGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170))
        testGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 78))
        testGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        testGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 108))
        testGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
        testGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        testCard.Controls.Add(testGrid)

        Dim lblTestTitle As New Label()
        lblTestTitle.Text = "تجربة إرسال فعلية"
        lblTestTitle.Dock = DockStyle.Fill
        lblTestTitle.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblTestTitle.ForeColor = Navy
        lblTestTitle.TextAlign = ContentAlignment.MiddleRight
        lblTestTitle.RightToLeft = RightToLeft.No
        testGrid.Controls.Add(lblTestTitle, 0, 0)
        testGrid.SetColumnSpan(lblTestTitle, 5)

        Dim lblTestMobile As New Label()
        lblTestMobile.Text = "رقم الجوال"
        lblTestMobile.Dock = DockStyle.Fill
        lblTestMobile.Font = New Font("Cairo", 7.2F, FontStyle.Bold)
        lblTestMobile.ForeColor = Navy
        lblTestMobile.TextAlign = ContentAlignment.MiddleRight
        lblTestMobile.RightToLeft = RightToLeft.No
        testGrid.Controls.Add(lblTestMobile, 0, 1)

        txtTestMobile = New TextBox()
        txtTestMobile.Dock = DockStyle.Fill
        txtTestMobile.Font = New Font("Cairo", 7.6F, FontStyle.Regular)
        txtTestMobile.TextAlign = HorizontalAlignment.Left
        txtTestMobile.Margin = New Padding(3, 4, 6, 4)
        testGrid.Controls.Add(txtTestMobile, 1, 1)

        Dim lblTestText As New Label()
        lblTestText.Text = "نص الرسالة"
        lblTestText.Dock = DockStyle.Fill
        lblTestText.Font = New Font("Cairo", 7.2F, FontStyle.Bold)
        lblTestText.ForeColor = Navy
        lblTestText.TextAlign = ContentAlignment.MiddleRight
        lblTestText.RightToLeft = RightToLeft.No
        testGrid.Controls.Add(lblTestText, 2, 1)

        ' Multiline so a longer trial text can be typed, and preset with a ready-made trial
        ' message.
        txtTestMessage = New TextBox()
        txtTestMessage.Dock = DockStyle.Fill
        txtTestMessage.Multiline = True
        txtTestMessage.Font = New Font("Cairo", 7.6F, FontStyle.Regular)
        txtTestMessage.RightToLeft = RightToLeft.Yes
        txtTestMessage.Text = "مرحبا، هذه رسالة تجريبية من نظام DRAVOVO"
        txtTestMessage.Margin = New Padding(3, 4, 6, 4)
        testGrid.Controls.Add(txtTestMessage, 3, 1)

        ' A trial send needs a selected stored provider, a valid mobile and message text;
        ' btnSendTest_Click checks these before dispatching.
        btnSendTest = CreateFilledButton("إرسال تجريبي", Blue, Color.White, 100)
        btnSendTest.Dock = DockStyle.Fill
        btnSendTest.Margin = New Padding(3, 4, 0, 4)
        AddHandler btnSendTest.Click, AddressOf btnSendTest_Click
        testGrid.Controls.Add(btnSendTest, 4, 1)

        outer.Controls.Add(testCard, 0, 2)

        ' لوحة الأزرار السفلية: مدمجة فعليًا لإزالة الفراغ العلوي وإعطاء الأزرار مساحتها كاملة
        Dim buttonBar As New Panel()
        buttonBar.Dock = DockStyle.Fill
        buttonBar.BackColor = PageBack
        buttonBar.Margin = New Padding(0)
        outer.Controls.Add(buttonBar, 0, 3)

        ' The back button only closes the form, so unsaved edits in the fields are dropped.
        btnBack = CreateUnifiedBackButton()
        btnBack.Left = 0
        btnBack.Top = 3
        AddHandler btnBack.Click, Sub() Me.Close()
        buttonBar.Controls.Add(btnBack)

        ' This first right-edge stacking uses the bar's width before layout has sized it.
        ' repositionButtonBar overwrites these positions on every bar resize and on the explicit
        ' call at the end of BuildUi.
        Dim rightBound As Integer = buttonBar.Width

        btnSave = CreateFilledButton("حفظ", Green, Color.White, 82)
        rightBound = rightBound - btnSave.Width
        btnSave.Left = rightBound
        btnSave.Top = 4
        btnSave.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnSave.Click, AddressOf btnSave_Click
        buttonBar.Controls.Add(btnSave)

        btnNew = CreateFilledButton("جديد", Color.FromArgb(80, 92, 110), Color.White, 72)
        rightBound = rightBound - (btnNew.Width + 6)
        btnNew.Left = rightBound
        btnNew.Top = 4
        btnNew.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnNew.Click, AddressOf btnNew_Click
        buttonBar.Controls.Add(btnNew)

        btnDelete = CreateFilledButton("حذف", RedColor, Color.White, 72)
        rightBound = rightBound - (btnDelete.Width + 6)
        btnDelete.Left = rightBound
        btnDelete.Top = 4
        btnDelete.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnDelete.Click, AddressOf btnDelete_Click
        buttonBar.Controls.Add(btnDelete)

        btnTest = CreateFilledButton("اختبار الاتصال", Blue, Color.White, 104)
        rightBound = rightBound - (btnTest.Width + 6)
        btnTest.Left = rightBound
        btnTest.Top = 4
        btnTest.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnTest.Click, AddressOf btnTest_Click
        buttonBar.Controls.Add(btnTest)

        ' =========================
        ' منع تداخل الأزرار بعد تغيير حجم النافذة:
        ' إعادة ترتيب الأزرار يدويًا من اليمين لليسار عند كل Resize.
        ' هذا أضمن من التخطيط التلقائي لأن العناصر الموجودة راسخة في الشاشة.
        ' =========================
        Dim repositionButtonBar As Action = Sub()
                                                 ' Walks the four action buttons inward from 4 px
                                                 ' inside the right edge: each takes its width, then
                                                 ' leaves an 8 px gap. With a 1000 px bar, Save (82)
                                                 ' lands at 914, New (72) at 834, Delete (72) at 754
                                                 ' and Test (104) at 642.
                                                 Dim xRight As Integer = buttonBar.ClientSize.Width - 4

                                                 For Each btn As Button In {btnSave, btnNew, btnDelete, btnTest}
                                                     xRight -= btn.Width
                                                     btn.Left = xRight
                                                     btn.Top = 6
                                                     xRight -= 8
                                                 Next

                                                 ' The back button is pinned near the left edge
                                                 ' whatever the bar width.
                                                 btnBack.Left = 2
                                                 btnBack.Top = 4
                                             End Sub

        ' Runs on every bar resize so the buttons do not overlap as the window changes size. It
        ' also runs once now, so the layout is right before the first resize event.
        AddHandler buttonBar.Resize, Sub(sender, e) repositionButtonBar()
        repositionButtonBar()
    End Sub

    ''' <summary>
    ''' Creates a right-aligned caption and a text box in adjacent cells of the same row. It returns
    ''' the box so the caller can keep it in a field.
    ''' </summary>
    Private Function AddGridField(layout As TableLayoutPanel, labelColumn As Integer, rowIndex As Integer, caption As String) As TextBox
        Dim label As New Label()
        label.Text = caption
        label.Dock = DockStyle.Fill
        label.Font = New Font("Cairo", 7.1F, FontStyle.Bold)
        label.ForeColor = Color.FromArgb(55, 70, 95)
        label.TextAlign = ContentAlignment.MiddleRight
        label.RightToLeft = RightToLeft.No
        label.Margin = New Padding(2, 2, 4, 2)

        Dim textBox As New TextBox()
        textBox.Dock = DockStyle.Fill
        textBox.Font = New Font("Cairo", 7.5F, FontStyle.Regular)
        textBox.RightToLeft = RightToLeft.No
        textBox.TextAlign = HorizontalAlignment.Right
        textBox.Margin = New Padding(3, 2, 5, 2)

        layout.Controls.Add(label, labelColumn, rowIndex)
        layout.Controls.Add(textBox, labelColumn + 1, rowIndex)

        Return textBox
    End Function

    ''' <summary>
    ''' Same caption-and-control pairing as AddGridField, but with an editable combo whose
    ''' auto-complete suggests from its own items. Typed text can then complete to a name already
    ''' loaded.
    ''' </summary>
    Private Function AddGridComboField(layout As TableLayoutPanel, labelColumn As Integer, rowIndex As Integer, caption As String) As ComboBox
        Dim label As New Label()
        label.Text = caption
        label.Dock = DockStyle.Fill
        label.Font = New Font("Cairo", 7.1F, FontStyle.Bold)
        label.ForeColor = Color.FromArgb(55, 70, 95)
        label.TextAlign = ContentAlignment.MiddleRight
        label.RightToLeft = RightToLeft.No
        label.Margin = New Padding(2, 2, 4, 2)

        Dim combo As New ComboBox()
        combo.Dock = DockStyle.Fill
        combo.Font = New Font("Cairo", 7.5F, FontStyle.Regular)
        combo.RightToLeft = RightToLeft.No
        combo.DropDownStyle = ComboBoxStyle.DropDown
        combo.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        combo.AutoCompleteSource = AutoCompleteSource.ListItems
        combo.Margin = New Padding(3, 2, 5, 2)

        layout.Controls.Add(label, labelColumn, rowIndex)
        layout.Controls.Add(combo, labelColumn + 1, rowIndex)

        Return combo
    End Function
    ''' <summary>
    ''' Disables all three credential boxes first, then enables only the ones the selected mode
    ''' needs. Username + Password reuses the secret box as the password. Any text outside the four
    ''' entries leaves every credential box disabled.
    ''' </summary>
    Private Sub ApplyAuthTypeUi()
        If cmbAuthType Is Nothing Then Exit Sub

        Dim selectedText As String = cmbAuthType.Text.Trim()

        txtUsername.Enabled = False
        txtApiKey.Enabled = False
        txtApiSecret.Enabled = False

        Select Case selectedText
            Case "Bearer Token"
                txtApiKey.Enabled = True
            Case "API Key + Secret"
                txtApiKey.Enabled = True
                txtApiSecret.Enabled = True
            Case "Username + Password"
                txtUsername.Enabled = True
                txtApiSecret.Enabled = True
            Case "بدون مصادقة"
                ' لا يحتاج حقول
        End Select
    End Sub

    ''' <summary>
    ''' Maps the combo's display text to the value stored in the AuthType column, which
    ''' ApplyAuthenticationToRequest also reads. Anything unrecognised, including no selection, maps
    ''' to None.
    ''' </summary>
    Private Function AuthTypeToDbValue() As String
        If cmbAuthType Is Nothing Then Return "None"

        Select Case cmbAuthType.Text.Trim()
            Case "Bearer Token"
                Return "BearerToken"
            Case "API Key + Secret"
                Return "ApiKeySecret"
            Case "Username + Password"
                Return "UsernamePassword"
            Case Else
                Return "None"
        End Select
    End Function

    ''' <summary>
    ''' Inverse of AuthTypeToDbValue. Null, empty or unknown stored values select the
    ''' no-authentication entry, so a loaded record always shows one of the four modes. Field
    ''' enabling is then refreshed explicitly.
    ''' </summary>
    Private Sub SetAuthTypeFromDb(value As String)
        If cmbAuthType Is Nothing Then Exit Sub

        Select Case If(value, "").Trim()
            Case "BearerToken"
                cmbAuthType.SelectedItem = "Bearer Token"
            Case "ApiKeySecret"
                cmbAuthType.SelectedItem = "API Key + Secret"
            Case "UsernamePassword"
                cmbAuthType.SelectedItem = "Username + Password"
            Case Else
                cmbAuthType.SelectedItem = "بدون مصادقة"
        End Select

        ApplyAuthTypeUi()
    End Sub
    ' زر الرجوع الموحد: شفاف بنفس طريقة شاشة الإرسال للجوال.
    Private Function CreateUnifiedBackButton() As Button
        ' Icon-only transparent button whose image comes from the BackButtonNavy resource. If that
        ' resource cannot be loaded, the button stays blank but still clickable.
        Dim btn As New Button()
        btn.Size = New Size(48, 38)
        btn.Text = ""
        btn.BackColor = Color.Transparent
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 0
        btn.FlatAppearance.MouseOverBackColor = Color.Transparent
        btn.FlatAppearance.MouseDownBackColor = Color.Transparent
        btn.Cursor = Cursors.Hand

        Try
            btn.BackgroundImage = My.Resources.BackButtonNavy
            btn.BackgroundImageLayout = ImageLayout.Zoom
        Catch
        End Try

        ' Hover grows the 48 x 38 button to 52 x 42 and shifts it 2 px up and left so it grows
        ' evenly around its centre; MouseLeave reverses both steps. The shifts are relative, so
        ' enter and leave must stay paired or the button drifts by 2 px.
        Dim originalW As Integer = 48
        Dim originalH As Integer = 38

        AddHandler btn.MouseEnter, Sub()
                                       btn.Left -= 2
                                       btn.Top -= 2
                                       btn.Width = originalW + 4
                                       btn.Height = originalH + 4
                                   End Sub

        AddHandler btn.MouseLeave, Sub()
                                       btn.Width = originalW
                                       btn.Height = originalH
                                       btn.Left += 2
                                       btn.Top += 2
                                   End Sub
        Return btn
    End Function

    ''' <summary>
    ''' Returns a flat, borderless, 32 px high button in a solid colour. The caller sets its
    ''' position and click handler.
    ''' </summary>
    Private Function CreateFilledButton(textValue As String, backColorValue As Color, foreColorValue As Color, widthValue As Integer) As Button
        Dim btn As New Button() With {
            .Text = textValue,
            .Size = New Size(widthValue, 32),
            .Font = New Font("Cairo", 7.5F, FontStyle.Bold),
            .BackColor = backColorValue,
            .ForeColor = foreColorValue,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .UseVisualStyleBackColor = False
        }
        btn.FlatAppearance.BorderSize = 0
        Return btn
    End Function

    ''' <summary>
    ''' Returns a flat white button, 30 px high, whose text and 1 px border share the given colour.
    ''' </summary>
    Private Function CreateOutlineButton(textValue As String, borderColorValue As Color, widthValue As Integer) As Button
        Dim btn As New Button() With {
            .Text = textValue,
            .Size = New Size(widthValue, 30),
            .Font = New Font("Cairo", 7.8F, FontStyle.Bold),
            .BackColor = Color.White,
            .ForeColor = borderColorValue,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .UseVisualStyleBackColor = False
        }
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.BorderColor = borderColorValue
        Return btn
    End Function

    ''' <summary>
    ''' Returns a white panel that re-clips itself to a 16 px corner radius on every resize and
    ''' paints a thin grey outline one pixel inside its edge. Cards therefore keep rounded corners
    ''' at any size.
    ''' </summary>
    Private Function CreateRoundedCard() As Panel
        Dim card As New Panel()
        card.BackColor = Color.White
        card.BorderStyle = BorderStyle.None
        AddHandler card.Resize, Sub()
                                    ApplyRoundedRegion(card, 16)
                                    card.Invalidate()
                                End Sub
        AddHandler card.Paint, Sub(sender, e)
                                   Try
                                       e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                                       Dim r As New Rectangle(1, 1, card.Width - 3, card.Height - 3)
                                       Using path = RoundedPath(r, 16)
                                           Using pen As New Pen(Color.FromArgb(205, 211, 220), 1.1F)
                                               e.Graphics.DrawPath(pen, path)
                                           End Using
                                       End Using
                                   Catch
                                   End Try
                               End Sub
        Return card
    End Function

    ''' <summary>
    ''' Skips null controls and sizes of 2 px or less, which can occur before layout has sized a
    ''' control. Otherwise it replaces the control's clip Region with the rounded path, and disposes
    ''' the path once the Region has been built from it.
    ''' </summary>
    Private Sub ApplyRoundedRegion(ctl As Control, radius As Integer)
        If ctl Is Nothing OrElse ctl.Width <= 2 OrElse ctl.Height <= 2 Then Exit Sub
        Dim rect As New Rectangle(0, 0, ctl.Width, ctl.Height)
        Using path = RoundedPath(rect, radius)
            ctl.Region = New Region(path)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a closed rounded rectangle from four quarter arcs, each in a square whose side is
    ''' twice the radius, so radius 16 gives 32 px corner squares. The arcs run clockwise from the
    ''' top-left at 180 degrees, and CloseFigure adds the straight edges between them. Callers
    ''' dispose the returned path.
    ''' </summary>
    Private Function RoundedPath(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim r As Integer = radius * 2
        path.AddArc(rect.Left, rect.Top, r, r, 180, 90)
        path.AddArc(rect.Right - r, rect.Top, r, r, 270, 90)
        path.AddArc(rect.Right - r, rect.Bottom - r, r, r, 0, 90)
        path.AddArc(rect.Left, rect.Bottom - r, r, r, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' Loads the grid, then makes sure the auth combo has a selection and the credential boxes
    ''' match it. This holds even when the table is empty and no row was loaded.
    ''' </summary>
    Private Sub FrmSmsProviders_Load(sender As Object, e As EventArgs)
        LoadProviders()

        If cmbAuthType IsNot Nothing AndAlso cmbAuthType.SelectedIndex < 0 Then
            cmbAuthType.SelectedItem = "بدون مصادقة"
        End If

        ApplyAuthTypeUi()
    End Sub

    ''' <summary>
    ''' Reads every provider into a DataTable whose column names are the Arabic display aliases from
    ''' the query, binds it to the grid, then tunes those columns by name. Default providers come
    ''' first, then rows are ordered by name. An empty result clears the edit fields, and failures
    ''' are reported through AppMsg.
    ''' </summary>
    Private Sub LoadProviders()
        Try
            Dim dt As New DataTable()

            Using cn As New SqlConnection(ModuleConnection.ConnectionString)
                cn.Open()

                ' The yes/no and status values are turned into text in SQL. The grid shows text,
                ' and ApplyGridFilter can compare the status column against the same literal
                ' strings.
                Dim sql As String =
"SELECT ProviderID, ProviderCode AS [الرمز], ProviderName AS [اسم المزود], ISNULL(SenderName,N'') AS [اسم المرسل], CASE WHEN IsDefault=1 THEN N'نعم' ELSE N'لا' END AS [افتراضي], CASE WHEN IsActive=1 THEN N'نعم' ELSE N'لا' END AS [نشط], CASE WHEN IsActive=1 THEN N'نشط' ELSE N'موقوف' END AS [الحالة] FROM dbo.SmsProviders ORDER BY IsDefault DESC, ProviderName"

                Using da As New SqlDataAdapter(sql, cn)
                    da.Fill(dt)
                End Using
            End Using

            dgvProviders.DataSource = dt

            ' ProviderID must stay in the result because dgvProviders_SelectionChanged reads it,
            ' but it is hidden from view.
            If dgvProviders.Columns.Contains("ProviderID") Then
                dgvProviders.Columns("ProviderID").Visible = False
            End If

            ' Fill weights set relative widths in Fill mode. For example, the name column (160)
            ' gets twice the width of the code column (80).
            If dgvProviders.Columns.Contains("الرمز") Then
                dgvProviders.Columns("الرمز").FillWeight = 80
            End If
            If dgvProviders.Columns.Contains("اسم المزود") Then
                dgvProviders.Columns("اسم المزود").FillWeight = 160
            End If
            If dgvProviders.Columns.Contains("افتراضي") Then
                dgvProviders.Columns("افتراضي").FillWeight = 70
            End If
            If dgvProviders.Columns.Contains("اسم المرسل") Then
                dgvProviders.Columns("اسم المرسل").FillWeight = 95
            End If
            If dgvProviders.Columns.Contains("الحالة") Then
                dgvProviders.Columns("الحالة").FillWeight = 75
            End If
            ' The active column repeats the information in the status column, so only the status
            ' text is shown.
            If dgvProviders.Columns.Contains("نشط") Then
                dgvProviders.Columns("نشط").Visible = False
            End If

            If lblTotal IsNot Nothing Then
                lblTotal.Text = "إجمالي المزودين: " & dt.Rows.Count.ToString()
            End If

            ' Re-applies any search or status filter to the freshly bound table.
            ApplyGridFilter()

            ' With no rows there is nothing to select, so the fields are reset to a blank new
            ' provider.
            If dgvProviders.Rows.Count = 0 Then
                ClearFields()
            End If
        Catch ex As Exception
            AppMsg.Error("تعذر تحميل مزودي الرسائل النصية:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a DataView RowFilter from the search text and the status filter and joins the parts
    ''' with AND. An empty list gives an empty filter, which shows every row.
    ''' </summary>
    Private Sub ApplyGridFilter()
        If dgvProviders Is Nothing Then Exit Sub

        Dim dt As DataTable = TryCast(dgvProviders.DataSource, DataTable)
        If dt Is Nothing Then Exit Sub

        Dim searchText As String = ""
        ' Doubles single quotes and wraps [, % and * in brackets so the typed text is matched
        ' literally inside the LIKE pattern, rather than ending the string or acting as a
        ' wildcard. For example, ab%c becomes ab[%]c.
        If txtSearch IsNot Nothing Then searchText = txtSearch.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")

        Dim filters As New List(Of String)

        If searchText <> "" Then
            filters.Add("([الرمز] LIKE '%" & searchText & "%' OR [اسم المزود] LIKE '%" & searchText & "%')")
        End If

        If cmbFilter IsNot Nothing Then
            ' Index 1 keeps active providers and index 2 stopped ones, matching the status text
            ' the load query produces. Other indexes add no condition.
            Select Case cmbFilter.SelectedIndex
                Case 1
                    filters.Add("[الحالة] = 'نشط'")
                Case 2
                    filters.Add("[الحالة] = 'موقوف'")
            End Select
        End If

        dt.DefaultView.RowFilter = String.Join(" AND ", filters.ToArray())
    End Sub

    ''' <summary>
    ''' Runs whenever the grid's current row changes. A null id cell leaves the previous id and
    ''' field values untouched.
    ''' </summary>
    Private Sub dgvProviders_SelectionChanged(sender As Object, e As EventArgs)
        If dgvProviders IsNot Nothing AndAlso dgvProviders.CurrentRow IsNot Nothing Then
            If dgvProviders.CurrentRow.Cells("ProviderID").Value IsNot Nothing Then
                ' The id is stored before loading so that later save, delete and trial send act on
                ' this row.
                selectedProviderId = Convert.ToInt32(dgvProviders.CurrentRow.Cells("ProviderID").Value)
                LoadProviderDetails(selectedProviderId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the single row for the id and copies it into the fields, turning NULLs into empty text
    ''' or False. If the row no longer exists, the fields keep their previous values.
    ''' </summary>
    Private Sub LoadProviderDetails(providerId As Integer)
        Try
            Using cn As New SqlConnection(ModuleConnection.ConnectionString)
                cn.Open()

                Dim sql As String = "SELECT TOP 1 * FROM dbo.SmsProviders WHERE ProviderID=@ProviderID"

                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@ProviderID", providerId)

                    Using rd As SqlDataReader = cmd.ExecuteReader()
                        If Not rd.Read() Then Exit Sub

                        txtProviderCode.Text = DbText(rd, "ProviderCode")
                        txtProviderName.Text = DbText(rd, "ProviderName")
                        txtApiSendUrl.Text = DbText(rd, "ApiSendUrl")
                        txtApiBalanceUrl.Text = DbText(rd, "ApiBalanceUrl")
                        txtUsername.Text = DbText(rd, "Username")
                        txtApiKey.Text = DbText(rd, "ApiKey")
                        txtApiSecret.Text = DbText(rd, "ApiSecret")
                        ' Tables without an AuthType column fall back to no authentication instead
                        ' of failing the whole load.
                        If HasColumn(rd, "AuthType") Then
                            SetAuthTypeFromDb(DbText(rd, "AuthType"))
                        Else
                            SetAuthTypeFromDb("None")
                        End If

                        ' A stored sender name not yet in the combo's list is added first, so it
                        ' shows as a list entry as well as text.
                        Dim senderName As String = DbText(rd, "SenderName")
                        If cmbSenderName IsNot Nothing Then
                            If senderName <> "" AndAlso Not cmbSenderName.Items.Contains(senderName) Then
                                cmbSenderName.Items.Add(senderName)
                            End If
                            cmbSenderName.Text = senderName

                            ' For provider code OURSMS with no stored sender, oursms is offered
                            ' and selected. SendTestViaOurSms uses the same name when the sender
                            ' is blank.
                            If txtProviderCode.Text.Trim().ToUpperInvariant() = "OURSMS" AndAlso cmbSenderName.Text.Trim() = "" Then
                                If Not cmbSenderName.Items.Contains("oursms") Then
                                    cmbSenderName.Items.Add("oursms")
                                End If
                                cmbSenderName.SelectedItem = "oursms"
                            End If
                        End If
                        chkIsActive.Checked = DbBool(rd, "IsActive")
                        chkIsDefault.Checked = DbBool(rd, "IsDefault")
                    End Using
                End Using
            End Using
        Catch ex As Exception
            AppMsg.Error("تعذر تحميل بيانات المزود:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns empty text for NULL so callers can assign straight to Text. Indexing the reader by a
    ''' missing column name throws, which is why AuthType is checked with HasColumn first.
    ''' </summary>
    Private Function DbText(rd As SqlDataReader, columnName As String) As String
        If rd(columnName) Is DBNull.Value Then Return ""
        Return rd(columnName).ToString()
    End Function

    ''' <summary>
    ''' NULL counts as False; other values go through Convert.ToBoolean, so bit columns map
    ''' directly.
    ''' </summary>
    Private Function DbBool(rd As SqlDataReader, columnName As String) As Boolean
        If rd(columnName) Is DBNull.Value Then Return False
        Return Convert.ToBoolean(rd(columnName))
    End Function
    ''' <summary>
    ''' Probes the reader's schema by name. GetOrdinal throws when the column is missing, and that
    ''' exception becomes False.
    ''' </summary>
    Private Function HasColumn(rd As SqlDataReader, columnName As String) As Boolean
        Try
            rd.GetOrdinal(columnName)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resets the fields to a new-provider state; selectedProviderId becomes 0, so the next save
    ''' inserts.
    ''' </summary>
    Private Sub btnNew_Click(sender As Object, e As EventArgs)
        ClearFields()
        txtProviderName.Focus()
    End Sub

    ''' <summary>
    ''' Each control is null-checked before use. The sender list is emptied too, so names loaded for
    ''' the previous provider are not offered for the new one. New providers start as active and not
    ''' default.
    ''' </summary>
    Private Sub ClearFields()
        selectedProviderId = 0
        If txtProviderCode IsNot Nothing Then txtProviderCode.Clear()
        If txtProviderName IsNot Nothing Then txtProviderName.Clear()
        If txtApiSendUrl IsNot Nothing Then txtApiSendUrl.Clear()
        If txtApiBalanceUrl IsNot Nothing Then txtApiBalanceUrl.Clear()
        If txtUsername IsNot Nothing Then txtUsername.Clear()
        If txtApiKey IsNot Nothing Then txtApiKey.Clear()
        If txtApiSecret IsNot Nothing Then txtApiSecret.Clear()

        If cmbAuthType IsNot Nothing Then
            cmbAuthType.SelectedItem = "بدون مصادقة"
            ApplyAuthTypeUi()
        End If

        If cmbSenderName IsNot Nothing Then
            cmbSenderName.Items.Clear()
            cmbSenderName.Text = ""
        End If

        If chkIsActive IsNot Nothing Then chkIsActive.Checked = True
        If chkIsDefault IsNot Nothing Then chkIsDefault.Checked = False
    End Sub

    ''' <summary>
    ''' Validates the name, then the code, then writes inside one transaction. When this provider is
    ''' marked default, IsDefault is first cleared on every row, so the save leaves it as the only
    ''' default. Insert or update follows depending on selectedProviderId, and the grid reloads on
    ''' success.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        If txtProviderName.Text.Trim() = "" Then
            AppMsg.Warning("اكتب اسم المزود")
            txtProviderName.Focus()
            Exit Sub
        End If

        If txtProviderCode.Text.Trim() = "" Then
            AppMsg.Warning("اكتب رمز المزود")
            txtProviderCode.Focus()
            Exit Sub
        End If

        Try
            Using cn As New SqlConnection(ModuleConnection.ConnectionString)
                cn.Open()

                Using tran As SqlTransaction = cn.BeginTransaction()
                    If chkIsDefault.Checked Then
                        ' Clearing every row, this one included, is harmless because the insert or
                        ' update that follows sets IsDefault from the check box.
                        Using cmdDefault As New SqlCommand("UPDATE dbo.SmsProviders SET IsDefault=0", cn, tran)
                            cmdDefault.ExecuteNonQuery()
                        End Using
                    End If

                    ' Zero or less means the fields were cleared for a new provider. CreatedAt and
                    ' UpdatedAt are stamped from the server clock through GETDATE().
                    If selectedProviderId <= 0 Then
                        Dim sqlInsert As String =
"INSERT INTO dbo.SmsProviders (ProviderCode,ProviderName,ApiSendUrl,ApiBalanceUrl,Username,ApiKey,ApiSecret,SenderName,AuthType,IsActive,IsDefault,CreatedAt) VALUES (@ProviderCode,@ProviderName,@ApiSendUrl,@ApiBalanceUrl,@Username,@ApiKey,@ApiSecret,@SenderName,@AuthType,@IsActive,@IsDefault,GETDATE())"

                        Using cmd As New SqlCommand(sqlInsert, cn, tran)
                            AddProviderParameters(cmd)
                            cmd.ExecuteNonQuery()
                        End Using
                    Else
                        Dim sqlUpdate As String =
"UPDATE dbo.SmsProviders SET ProviderCode=@ProviderCode,ProviderName=@ProviderName,ApiSendUrl=@ApiSendUrl,ApiBalanceUrl=@ApiBalanceUrl,Username=@Username,ApiKey=@ApiKey,ApiSecret=@ApiSecret,SenderName=@SenderName,AuthType=@AuthType,IsActive=@IsActive,IsDefault=@IsDefault,UpdatedAt=GETDATE() WHERE ProviderID=@ProviderID"

                        Using cmd As New SqlCommand(sqlUpdate, cn, tran)
                            AddProviderParameters(cmd)
                            cmd.Parameters.AddWithValue("@ProviderID", selectedProviderId)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' Reached only when both commands succeed. If either throws, the transaction
                    ' is disposed uncommitted and rolls back, so the default flags are not left
                    ' cleared.
                    tran.Commit()
                End Using
            End Using

            AppMsg.Success("تم حفظ بيانات مزود الرسائل النصية")
            LoadProviders()
        Catch ex As SqlException
            ' Error numbers 2601 and 2627 are SQL Server's duplicate-key errors, and here they are
            ' reported as a provider code already in use.
            If ex.Number = 2601 OrElse ex.Number = 2627 Then
                AppMsg.Warning("رمز المزود مستخدم مسبقًا")
            Else
                AppMsg.Error("تعذر حفظ المزود:" & vbCrLf & ex.Message)
            End If
        Catch ex As Exception
            AppMsg.Error("تعذر حفظ المزود:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Binds every field except the id. The code is trimmed and upper-cased, so 'madar ' is saved
    ''' as MADAR, and optional text fields go through ToDbValue so blanks are stored as NULL.
    ''' </summary>
    Private Sub AddProviderParameters(cmd As SqlCommand)
        cmd.Parameters.AddWithValue("@ProviderCode", txtProviderCode.Text.Trim().ToUpperInvariant())
        cmd.Parameters.AddWithValue("@ProviderName", txtProviderName.Text.Trim())
        cmd.Parameters.AddWithValue("@ApiSendUrl", ToDbValue(txtApiSendUrl.Text))
        cmd.Parameters.AddWithValue("@ApiBalanceUrl", ToDbValue(txtApiBalanceUrl.Text))
        cmd.Parameters.AddWithValue("@Username", ToDbValue(txtUsername.Text))
        cmd.Parameters.AddWithValue("@ApiKey", ToDbValue(txtApiKey.Text))
        cmd.Parameters.AddWithValue("@ApiSecret", ToDbValue(txtApiSecret.Text))
        cmd.Parameters.AddWithValue("@SenderName", ToDbValue(cmbSenderName.Text))
        cmd.Parameters.AddWithValue("@AuthType", AuthTypeToDbValue())
        cmd.Parameters.AddWithValue("@IsActive", chkIsActive.Checked)
        cmd.Parameters.AddWithValue("@IsDefault", chkIsDefault.Checked)
    End Sub

    ''' <summary>
    ''' Blank or whitespace-only text becomes DBNull, so empty optional columns hold NULL rather
    ''' than empty strings. Other text is trimmed.
    ''' </summary>
    Private Function ToDbValue(value As String) As Object
        If value Is Nothing OrElse value.Trim() = "" Then Return DBNull.Value
        Return value.Trim()
    End Function

    ''' <summary>
    ''' Needs a loaded provider and a confirmation; only an explicit No answer cancels.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As EventArgs)
        If selectedProviderId <= 0 Then
            AppMsg.Warning("اختر مزودًا أولاً")
            Exit Sub
        End If

        Dim answer = AppMsg.Confirm("هل تريد حذف مزود الرسائل المحدد؟")
        If answer = DialogResult.No Then Exit Sub

        Try
            Using cn As New SqlConnection(ModuleConnection.ConnectionString)
                cn.Open()

                ' A provider still referenced by dbo.SmsProviderPackages is deactivated and loses
                ' its default flag instead of being deleted, so those rows keep a valid
                ' ProviderID. Otherwise the row is removed. Check and action run as one batch on
                ' the server, and one success message covers both outcomes.
                Dim sql As String =
"IF EXISTS(SELECT 1 FROM dbo.SmsProviderPackages WHERE ProviderID=@ProviderID) BEGIN UPDATE dbo.SmsProviders SET IsActive=0,IsDefault=0,UpdatedAt=GETDATE() WHERE ProviderID=@ProviderID END ELSE BEGIN DELETE FROM dbo.SmsProviders WHERE ProviderID=@ProviderID END"

                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@ProviderID", selectedProviderId)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            AppMsg.Success("تم تنفيذ العملية")
            LoadProviders()
        Catch ex As Exception
            AppMsg.Error("تعذر حذف المزود:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the test by the code currently typed, upper-cased, rather than the saved one.
    ''' 4JAWALY fetches its sender list, MADAR checks balance and senders, and any other code gets
    ''' the generic URL test.
    ''' </summary>
    Private Sub btnTest_Click(sender As Object, e As EventArgs)
        Dim providerCode As String = txtProviderCode.Text.Trim().ToUpperInvariant()

        Select Case providerCode
            Case "4JAWALY"
                Load4JawalySendersIntoCombo(True)
            Case "MADAR"
                TestMadarProviderConnection()
            Case Else
                TestGenericProviderConnection()
        End Select
    End Sub

    ''' <summary>
    ''' Calls the account senders endpoint with HTTP Basic authentication built from the key and
    ''' secret boxes, both of which must be filled. When showMessage is True, the raw reply is shown
    ''' in a dialog.
    ''' </summary>
    Private Sub Load4JawalySendersIntoCombo(showMessage As Boolean)
        Dim apiKey As String = txtApiKey.Text.Trim()
        Dim apiSecret As String = txtApiSecret.Text.Trim()

        If apiKey = "" OrElse apiSecret = "" Then
            AppMsg.Warning("أدخل API Key و API Secret أولاً.")
            Exit Sub
        End If

        Try
            ' Sets the process-wide security protocol on ServicePointManager before the request.
            ' It affects every later HttpWebRequest in the process, and each network method here
            ' sets it again.
            System.Net.ServicePointManager.SecurityProtocol = CType(3072, System.Net.SecurityProtocolType)

            ' Basic credentials are key:secret in UTF-8, Base64-encoded. A key k and secret s give
            ' k:s and the header value Basic azpz.
            Dim authPlain As String = apiKey & ":" & apiSecret
            Dim authBase64 As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(authPlain))

            Dim req As HttpWebRequest = CType(WebRequest.Create("https://api-sms.4jawaly.com/api/v1/account/area/senders"), HttpWebRequest)
            req.Method = "GET"
            req.Accept = "application/json"
            req.ContentType = "application/json"
            ' Timeout covers the wait for the response and ReadWriteTimeout covers reading the
            ' body, 20 seconds each.
            req.Timeout = 20000
            req.ReadWriteTimeout = 20000
            req.UserAgent = "DRAVOVO/1.0"
            req.Headers(HttpRequestHeader.Authorization) = "Basic " & authBase64

            ' GetResponse throws WebException for non-success HTTP statuses, so reaching this
            ' block means the call succeeded.
            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                Dim responseText As String = ""

                Using sr As New StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                    responseText = sr.ReadToEnd()
                End Using

                If showMessage Then
                    ShowRaw4JawalyResponse(responseText)
                End If
            End Using

        Catch webEx As WebException
            ' When the server sent an error body, that body replaces the exception message so the
            ' provider's own reply is shown.
            Dim errText As String = webEx.Message

            ' Reading the error body is best effort; any failure there keeps the exception
            ' message.
            Try
                If webEx.Response IsNot Nothing Then
                    Using webResp As WebResponse = webEx.Response
                        Using sr As New StreamReader(webResp.GetResponseStream(), System.Text.Encoding.UTF8)
                            Dim body As String = sr.ReadToEnd()
                            If body.Trim() <> "" Then errText = body
                        End Using
                    End Using
                End If
            Catch
            End Try

            AppMsg.Error("فشل تحميل أسماء المرسلين:" & vbCrLf &
                         ShortResponse(errText))

        Catch ex As Exception
            AppMsg.Error("فشل تحميل أسماء المرسلين:" & vbCrLf & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Finds each flat JSON object (one with no nested braces) that contains sender_name, and keeps
    ''' its sender_name only when the same object has a numeric status of 1. Names are unescaped,
    ''' filtered by LooksLikeSenderName and de-duplicated ignoring case, in the order they appear.
    ''' </summary>
    Private Function Extract4JawalySenderNames(json As String) As List(Of String)
        Dim result As New List(Of String)()

        If String.IsNullOrWhiteSpace(json) Then Return result

        ' نلتقط كل عنصر داخل المصفوفة على شكل كائن منفصل، ثم نقرأ منه فقط sender_name إذا كانت حالته 1.
        Dim objectMatches = System.Text.RegularExpressions.Regex.Matches(
            json,
            "\{[^{}]*""sender_name""[^{}]*\}",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)

        For Each m As System.Text.RegularExpressions.Match In objectMatches
            Dim objText As String = m.Value
            ' The capture accepts escaped characters such as \" inside the value, so a name
            ' containing a quote is not cut short.
            Dim nameMatch = System.Text.RegularExpressions.Regex.Match(
                objText,
                """sender_name""\s*:\s*""((?:\\.|[^""])*)""",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            If nameMatch.Success Then
                Dim statusMatch = System.Text.RegularExpressions.Regex.Match(
                    objText,
                    """status""\s*:\s*(\d+)",
                    System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                If statusMatch.Success Then
                    Dim statusValue As Integer = 0
                    ' For example, {"sender_name":"Shop","status":1} yields Shop. The same object
                    ' with status 0, or with a quoted "1", is skipped because the pattern needs
                    ' bare digits.
                    If Integer.TryParse(statusMatch.Groups(1).Value, statusValue) AndAlso statusValue = 1 Then
                        Dim senderName As String = DecodeJsonText(nameMatch.Groups(1).Value).Trim()

                        If LooksLikeSenderName(senderName) Then
                            AddUniqueSender(result, senderName)
                        End If
                    End If
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Rejects values that cannot be sender names: empty text, more than 40 characters, text
    ''' starting with http, anything containing a brace or square bracket, and a fixed list of
    ''' status words compared ignoring case.
    ''' </summary>
    Private Function LooksLikeSenderName(value As String) As Boolean
        If value Is Nothing Then Return False

        Dim v As String = value.Trim()
        If v = "" Then Return False

        ' نتجاهل النصوص الواضحة أنها ليست اسم مرسل.
        If v.Length > 40 Then Return False
        If v.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then Return False
        If v.IndexOf("{") >= 0 OrElse v.IndexOf("}") >= 0 OrElse v.IndexOf("[") >= 0 OrElse v.IndexOf("]") >= 0 Then Return False

        Dim badWords As String() = {"success", "active", "inactive", "approved", "pending", "rejected", "true", "false", "null"}
        For Each badWord As String In badWords
            If String.Equals(v, badWord, StringComparison.OrdinalIgnoreCase) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Adds the trimmed value unless it is blank or already present ignoring case, so the first
    ''' spelling seen is kept.
    ''' </summary>
    Private Sub AddUniqueSender(list As List(Of String), value As String)
        If list Is Nothing Then Exit Sub

        Dim v As String = (If(value, "")).Trim()
        If v = "" Then Exit Sub

        For Each item As String In list
            If String.Equals(item, v, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        Next

        list.Add(v)
    End Sub
    Private Function DecodeJsonText(value As String) As String
        If value Is Nothing Then Return ""

        Dim result As String = value

        Try
            result = System.Text.RegularExpressions.Regex.Unescape(result)
        Catch
        End Try

        result = result.Replace("\/", "/")

        Return result
    End Function

    ''' <summary>
    ''' Shows the raw response text in a modal, read-only dialog owned by this form, with a button
    ''' that copies the text to the clipboard. The dialog is built fresh on each call.
    ''' </summary>
    Private Sub ShowRaw4JawalyResponse(responseText As String)
        Dim frmReq As New Form()
        frmReq.Text = "استجابة API فورجوالي"
        frmReq.StartPosition = FormStartPosition.CenterParent
        frmReq.Size = New Size(760, 480)
        frmReq.MinimumSize = New Size(650, 400)
        frmReq.BackColor = Color.White
        frmReq.RightToLeft = RightToLeft.Yes
        frmReq.RightToLeftLayout = True
        frmReq.Font = New Font("Cairo", 8, FontStyle.Regular)

        Dim lblInfo As New Label()
        lblInfo.Text = "الاستجابة الخام من API — انسخ النص وأرسله لي كما هو"
        lblInfo.Dock = DockStyle.Top
        lblInfo.Height = 42
        lblInfo.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblInfo.ForeColor = Navy
        lblInfo.TextAlign = ContentAlignment.MiddleRight
        lblInfo.Padding = New Padding(10, 0, 10, 0)

        Dim txtBox As New TextBox()
        txtBox.Multiline = True
        txtBox.ScrollBars = ScrollBars.Both
        txtBox.WordWrap = False
        txtBox.ReadOnly = True
        txtBox.Dock = DockStyle.Fill
        txtBox.RightToLeft = RightToLeft.No
        txtBox.TextAlign = HorizontalAlignment.Left
        txtBox.Font = New Font("Consolas", 9, FontStyle.Regular)
        txtBox.Text = If(responseText, "")

        Dim pnlBtns As New Panel()
        pnlBtns.Dock = DockStyle.Bottom
        pnlBtns.Height = 52
        pnlBtns.BackColor = Color.White

        Dim btnCopy As New Button()
        btnCopy.Text = "نسخ النص"
        btnCopy.Size = New Size(110, 34)
        btnCopy.BackColor = Blue
        btnCopy.ForeColor = Color.White
        btnCopy.FlatStyle = FlatStyle.Flat
        btnCopy.FlatAppearance.BorderSize = 0
        btnCopy.Font = New Font("Cairo", 8, FontStyle.Bold)
        btnCopy.Anchor = AnchorStyles.Top Or AnchorStyles.Right


        Dim btnClose As New Button()
        btnClose.Text = "إغلاق"
        btnClose.Size = New Size(90, 34)
        btnClose.BackColor = Color.FromArgb(80, 92, 110)
        btnClose.ForeColor = Color.White
        btnClose.FlatStyle = FlatStyle.Flat
        btnClose.FlatAppearance.BorderSize = 0
        btnClose.Font = New Font("Cairo", 8, FontStyle.Bold)
        btnClose.Anchor = AnchorStyles.Top Or AnchorStyles.Right


        ' Pins Close 10 px from the right edge and Copy 8 px to its left whenever the button panel
        ' resizes.
        AddHandler pnlBtns.Resize, Sub()
                                       btnClose.Left = pnlBtns.ClientSize.Width - btnClose.Width - 10
                                       btnClose.Top = 9
                                       btnCopy.Left = btnClose.Left - btnCopy.Width - 8
                                       btnCopy.Top = 9
                                   End Sub

        AddHandler btnCopy.Click, Sub()
                                      Try
                                          ' Clipboard access can fail while another process holds
                                          ' the clipboard, so errors are reported instead of
                                          ' thrown.
                                          Clipboard.SetText(txtBox.Text)
                                          AppMsg.Success("تم نسخ استجابة API")
                                      Catch ex As Exception
                                          AppMsg.Error("تعذر نسخ النص:" & vbCrLf & ex.Message)
                                      End Try
                                  End Sub

        AddHandler btnClose.Click, Sub() frmReq.Close()

        pnlBtns.Controls.Add(btnCopy)
        pnlBtns.Controls.Add(btnClose)

        ' The fill text box is added before the docked label and button panel. WinForms docks the
        ' last-added controls first, so the label and panel take the top and bottom and the text
        ' box gets the space between.
        frmReq.Controls.Add(txtBox)
        frmReq.Controls.Add(lblInfo)
        frmReq.Controls.Add(pnlBtns)
        ' ShowDialog blocks until the dialog closes, so the test handler that called this waits
        ' for the user.
        frmReq.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Posts an empty-body request with a Bearer token to the balance URL, or to a built-in address
    ''' when that box is blank, and reports the HTTP status and any balance found. Sender names are
    ''' then loaded with the same token, but only when the balance call succeeded.
    ''' </summary>
    Private Sub TestMadarProviderConnection()
        Dim token As String = txtApiKey.Text.Trim()
        If token = "" Then
            AppMsg.Warning("أدخل API Token أولاً.")
            Exit Sub
        End If

        Dim balanceUrl As String = txtApiBalanceUrl.Text.Trim()
        If balanceUrl = "" Then
            balanceUrl = "https://app.mobile.net.sa/api/v1/get-balance"
        End If

        Try
            System.Net.ServicePointManager.SecurityProtocol = CType(3072, System.Net.SecurityProtocolType)

            Dim req As HttpWebRequest = CType(WebRequest.Create(balanceUrl), HttpWebRequest)
            req.Method = "POST"
            req.Accept = "application/json"
            req.ContentType = "application/json"
            req.Timeout = 15000
            req.ReadWriteTimeout = 15000
            ' ContentLength 0 lets the POST go out without writing a request stream.
            req.ContentLength = 0
            req.Headers(HttpRequestHeader.Authorization) = "Bearer " & token

            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                Dim responseBody As String
                Using sr As New StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                    responseBody = sr.ReadToEnd()
                End Using

                Dim balanceText As String = ExtractMadarBalance(responseBody)
                Dim msgSuccess As String = "تم الاتصال بالمدار التقني بنجاح." & vbCrLf &
                                           "HTTP: " & CInt(resp.StatusCode).ToString()

                If balanceText <> "" Then
                    msgSuccess &= vbCrLf & "الرصيد: " & balanceText
                End If

                AppMsg.Success(msgSuccess)
            End Using

            LoadMadarSenderNames()
        Catch webEx As WebException
            AppMsg.Error("فشل اختبار اتصال المدار التقني:" & vbCrLf & ReadWebExceptionDetails(webEx))
        Catch ex As Exception
            AppMsg.Error("فشل اختبار اتصال المدار التقني:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts the balance quoted or bare: "balance":"12.50" gives 12.50 and "balance": 12 gives
    ''' 12. The first match wins. No match gives empty text, and the success message then leaves out
    ''' the balance.
    ''' </summary>
    Private Function ExtractMadarBalance(json As String) As String
        If String.IsNullOrWhiteSpace(json) Then Return ""

        Dim m = Regex.Match(json, """balance""\s*:\s*""?([0-9]+(?:\.[0-9]+)?)""?", RegexOptions.IgnoreCase)
        If m.Success Then Return m.Groups(1).Value

        Return ""
    End Function

    ''' <summary>
    ''' Fetches the first page of up to 100 sender names and replaces the combo's list with them.
    ''' The previous text is reselected when it is still in the new list; otherwise the first name
    ''' is picked. Failures are only warnings, because this runs after a successful connection test.
    ''' </summary>
    Private Sub LoadMadarSenderNames()
        Dim token As String = txtApiKey.Text.Trim()
        If token = "" Then Exit Sub

        Try
            System.Net.ServicePointManager.SecurityProtocol = CType(3072, System.Net.SecurityProtocolType)

            Dim req As HttpWebRequest = CType(WebRequest.Create("https://app.mobile.net.sa/api/v1/sendernames?per_page=100&page=1"), HttpWebRequest)
            req.Method = "GET"
            req.Accept = "application/json"
            req.Timeout = 15000
            req.ReadWriteTimeout = 15000
            req.Headers(HttpRequestHeader.Authorization) = "Bearer " & token

            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                Dim responseBody As String
                Using sr As New StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                    responseBody = sr.ReadToEnd()
                End Using

                Dim senders As List(Of String) = ExtractMadarSenderNames(responseBody)
                Dim currentText As String = cmbSenderName.Text.Trim()
                cmbSenderName.Items.Clear()

                For Each s As String In senders
                    If Not cmbSenderName.Items.Contains(s) Then cmbSenderName.Items.Add(s)
                Next

                If currentText <> "" AndAlso cmbSenderName.Items.Contains(currentText) Then
                    cmbSenderName.SelectedItem = currentText
                ElseIf cmbSenderName.Items.Count > 0 Then
                    cmbSenderName.SelectedIndex = 0
                End If
            End Using
        Catch webEx As WebException
            AppMsg.Warning("تم الاتصال بالمدار، لكن تعذر تحميل أسماء المرسلين:" & vbCrLf & ReadWebExceptionDetails(webEx))
        Catch ex As Exception
            AppMsg.Warning("تم الاتصال بالمدار، لكن تعذر تحميل أسماء المرسلين:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Tries the keys senderName, sender_name and name in that order over the whole reply, and
    ''' stops at the first key that yields any accepted name. The generic name key is used only when
    ''' the specific keys give nothing, so a reply with both senderName and name fields returns only
    ''' the senderName values.
    ''' </summary>
    Private Function ExtractMadarSenderNames(json As String) As List(Of String)
        Dim result As New List(Of String)()

        If String.IsNullOrWhiteSpace(json) Then Return result

        Dim directPatterns As String() = {"senderName", "sender_name", "name"}
        For Each key As String In directPatterns
            Dim pattern As String = """" & key & """\s*:\s*""((?:\\.|[^""])*)"""
            Dim matches = Regex.Matches(json, pattern, RegexOptions.IgnoreCase)
            For Each m As Match In matches
                Dim name As String = DecodeJsonText(m.Groups(1).Value).Trim()
                If LooksLikeSenderName(name) Then AddUniqueSender(result, name)
            Next
            If result.Count > 0 Then Exit For
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns the server's error body when there is one, otherwise the exception message, capped
    ''' by ShortResponse. Reading the body is best effort.
    ''' </summary>
    Private Function ReadWebExceptionDetails(webEx As WebException) As String
        Dim details As String = webEx.Message
        Try
            If webEx.Response IsNot Nothing Then
                Using webResp As WebResponse = webEx.Response
                    Using sr As New StreamReader(webResp.GetResponseStream(), System.Text.Encoding.UTF8)
                        Dim body As String = sr.ReadToEnd()
                        If body.Trim() <> "" Then details = body
                    End Using
                End Using
            End If
        Catch
        End Try
        Return ShortResponse(details)
    End Function

    ''' <summary>
    ''' Generic test for codes without dedicated handling. It GETs the balance URL, or the send URL
    ''' when no balance URL is set, using the selected authentication mode, and shows the status and
    ''' any credits value. It then tries to load sender names for OURSMS or MADAR codes.
    ''' </summary>
    Private Sub TestGenericProviderConnection()
        Dim url As String = txtApiBalanceUrl.Text.Trim()
        If url = "" Then url = txtApiSendUrl.Text.Trim()

        If url = "" Then
            AppMsg.Warning("أدخل رابط الرصيد أو رابط API أولاً.")
            Exit Sub
        End If

        Dim authType As String = AuthTypeToDbValue()

        Try
            System.Net.ServicePointManager.SecurityProtocol = CType(3072, System.Net.SecurityProtocolType)

            Dim req As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            req.Method = "GET"
            req.Accept = "application/json"
            req.ContentType = "application/json"
            req.Timeout = 15000
            req.ReadWriteTimeout = 15000
            req.UserAgent = "DRAVOVO/1.0"

            ' Throws a plain Exception when the chosen mode's credentials are blank, and the
            ' general catch below shows its text as the failure message.
            ApplyAuthenticationToRequest(req, authType)

            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                Dim responseBody As String = ""

                Using sr As New StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                    responseBody = sr.ReadToEnd()
                End Using

                Dim balanceText As String = ExtractCreditsValue(responseBody)

                If balanceText <> "" Then
                    AppMsg.Success("تم الاتصال بالمزود بنجاح." & vbCrLf &
                                   "HTTP: " & CInt(resp.StatusCode).ToString() & vbCrLf &
                                   "الرصيد: " & balanceText)
                Else
                    AppMsg.Success("تم الاتصال بالمزود بنجاح." & vbCrLf &
                                   "HTTP: " & CInt(resp.StatusCode).ToString())
                End If
            End Using

            ' Reached only after a successful response, since any exception above jumps straight
            ' to the catches.
            TryLoadSenderNamesForCurrentProvider()

        Catch webEx As WebException
            Dim errText As String = webEx.Message
            Try
                If webEx.Response IsNot Nothing Then
                    Using webResp As WebResponse = webEx.Response
                        Using sr As New StreamReader(webResp.GetResponseStream(), System.Text.Encoding.UTF8)
                            Dim body As String = sr.ReadToEnd()
                            If body.Trim() <> "" Then errText = body
                        End Using
                    End Using
                End If
            Catch
            End Try
            AppMsg.Error("فشل اختبار الاتصال:" & vbCrLf & ShortResponse(errText))

        Catch ex As Exception
            AppMsg.Error("فشل اختبار الاتصال:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds an Authorization header for the given stored mode. Bearer uses the key box as the
    ''' token, the two Basic modes encode key:secret or username:password as UTF-8 Base64, and None
    ''' adds nothing. Missing credentials throw instead of sending an unauthenticated request.
    ''' </summary>
    Private Sub ApplyAuthenticationToRequest(request As HttpWebRequest, authType As String)
        If request Is Nothing Then Exit Sub

        Select Case authType
            Case "BearerToken"
                Dim token As String = txtApiKey.Text.Trim()
                If token = "" Then Throw New Exception("أدخل API Token أولاً.")
                request.Headers(HttpRequestHeader.Authorization) = "Bearer " & token

            Case "ApiKeySecret"
                Dim apiKey As String = txtApiKey.Text.Trim()
                Dim apiSecret As String = txtApiSecret.Text.Trim()
                If apiKey = "" OrElse apiSecret = "" Then Throw New Exception("أدخل API Key و API Secret أولاً.")

                Dim authPlain As String = apiKey & ":" & apiSecret
                Dim authBase64 As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(authPlain))
                request.Headers(HttpRequestHeader.Authorization) = "Basic " & authBase64

            Case "UsernamePassword"
                Dim username As String = txtUsername.Text.Trim()
                Dim password As String = txtApiSecret.Text.Trim()
                If username = "" OrElse password = "" Then Throw New Exception("أدخل اسم المستخدم وكلمة المرور أولاً.")

                Dim authPlain As String = username & ":" & password
                Dim authBase64 As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(authPlain))
                request.Headers(HttpRequestHeader.Authorization) = "Basic " & authBase64

            Case Else
                ' بدون مصادقة
        End Select
    End Sub

    ''' <summary>
    ''' Only OURSMS and MADAR have a sender-name call here; other codes skip this step without a
    ''' message.
    ''' </summary>
    Private Sub TryLoadSenderNamesForCurrentProvider()
        Dim providerCode As String = txtProviderCode.Text.Trim().ToUpperInvariant()
        Select Case providerCode
            Case "OURSMS"
                LoadOurSmsSenderNames()
            Case "MADAR"
                LoadMadarSenderNames()
        End Select
    End Sub

    ''' <summary>
    ''' Gets the account's sender addresses with a Bearer token, rebuilds the combo list and adds
    ''' oursms to it. Selection prefers the current text, then the sender the reply marks as
    ''' default, then oursms. On any failure, oursms is added and selected so a trial send still has
    ''' a sender.
    ''' </summary>
    Private Sub LoadOurSmsSenderNames()
        Dim token As String = txtApiKey.Text.Trim()
        If token = "" Then Exit Sub

        Try
            System.Net.ServicePointManager.SecurityProtocol = CType(3072, System.Net.SecurityProtocolType)

            Dim req As HttpWebRequest = CType(WebRequest.Create("https://api.oursms.com/addresses/srcs"), HttpWebRequest)
            req.Method = "GET"
            req.Accept = "application/json"
            req.ContentType = "application/json"
            req.Timeout = 15000
            req.ReadWriteTimeout = 15000
            req.UserAgent = "DRAVOVO/1.0"
            req.Headers(HttpRequestHeader.Authorization) = "Bearer " & token

            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                Dim responseBody As String = ""
                Using sr As New StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                    responseBody = sr.ReadToEnd()
                End Using

                Dim defaultSender As String = ""
                Dim senders As List(Of String) = ExtractOurSmsSenderNames(responseBody, defaultSender)
                Dim currentText As String = cmbSenderName.Text.Trim()

                ' BeginUpdate and EndUpdate suspend repainting while the list is rebuilt.
                ' EndUpdate sits in Finally, so the combo is not left frozen if filling throws.
                cmbSenderName.BeginUpdate()
                Try
                    cmbSenderName.Items.Clear()

                    For Each s As String In senders
                        If Not cmbSenderName.Items.Contains(s) Then
                            cmbSenderName.Items.Add(s)
                        End If
                    Next

                    ' oursms is added whatever the API returns, so it remains a selectable
                    ' fallback sender.
                    If Not cmbSenderName.Items.Contains("oursms") Then
                        cmbSenderName.Items.Add("oursms")
                    End If

                    If currentText <> "" AndAlso cmbSenderName.Items.Contains(currentText) Then
                        cmbSenderName.SelectedItem = currentText
                    ElseIf defaultSender <> "" AndAlso cmbSenderName.Items.Contains(defaultSender) Then
                        cmbSenderName.SelectedItem = defaultSender
                    ElseIf cmbSenderName.Items.Contains("oursms") Then
                        cmbSenderName.SelectedItem = "oursms"
                    ElseIf cmbSenderName.Items.Count > 0 Then
                        cmbSenderName.SelectedIndex = 0
                    End If
                Finally
                    cmbSenderName.EndUpdate()
                End Try

                AppMsg.Success("تم تحميل أسماء المرسلين." & vbCrLf &
                               "اسم المرسل الحالي: " & cmbSenderName.Text)
            End Using

        Catch webEx As WebException
            Dim errText As String = webEx.Message
            Try
                If webEx.Response IsNot Nothing Then
                    Using webResp As WebResponse = webEx.Response
                        Using sr As New StreamReader(webResp.GetResponseStream(), System.Text.Encoding.UTF8)
                            Dim body As String = sr.ReadToEnd()
                            If body.Trim() <> "" Then errText = body
                        End Using
                    End Using
                End If
            Catch
            End Try

            ' On failure the list keeps what it had, and oursms is added and selected for the
            ' trial send.
            If Not cmbSenderName.Items.Contains("oursms") Then
                cmbSenderName.Items.Add("oursms")
            End If
            cmbSenderName.SelectedItem = "oursms"

            AppMsg.Warning("تعذر تحميل أسماء المرسلين من API، وتم اختيار oursms للتجربة." & vbCrLf &
                           ShortResponse(errText))
        Catch ex As Exception
            If Not cmbSenderName.Items.Contains("oursms") Then
                cmbSenderName.Items.Add("oursms")
            End If
            cmbSenderName.SelectedItem = "oursms"

            AppMsg.Warning("تعذر تحميل أسماء المرسلين من API، وتم اختيار oursms للتجربة." & vbCrLf &
                           ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns sender names from flat objects containing address, and sets defaultSender to the
    ''' address of an object whose isDefault is true or 1. When several objects are marked default,
    ''' the last one wins. When no whole object yields a name, a fallback scans for bare address
    ''' fields anywhere, without default detection.
    ''' </summary>
    Private Function ExtractOurSmsSenderNames(json As String, ByRef defaultSender As String) As List(Of String)
        Dim result As New List(Of String)()
        defaultSender = ""

        If String.IsNullOrWhiteSpace(json) Then Return result

        ' The object pattern stops at any brace, so only objects with no nested objects are seen.
        ' An address inside a nested structure can only be picked up by the fallback, which runs
        ' only when this pass finds nothing.
        Dim addressMatches = System.Text.RegularExpressions.Regex.Matches(
            json,
            "\{[^{}]*""address""[^{}]*\}",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase Or
            System.Text.RegularExpressions.RegexOptions.Singleline)

        For Each objMatch As System.Text.RegularExpressions.Match In addressMatches
            Dim objectText As String = objMatch.Value

            Dim addressMatch = System.Text.RegularExpressions.Regex.Match(
                objectText,
                """address""\s*:\s*""((?:\\.|[^""])*)""",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            If addressMatch.Success Then
                Dim senderName As String = DecodeJsonText(addressMatch.Groups(1).Value).Trim()

                If IsReasonableSenderName(senderName) Then
                    AddUniqueSender(result, senderName)

                    ' isDefault is read as a JSON boolean first, and as 0/1 only when no boolean
                    ' is present. So "isDefault":1 marks a default while "isDefault":"1" does not.
                    Dim isDefault As Boolean = False
                    Dim defaultTrue = System.Text.RegularExpressions.Regex.Match(
                        objectText,
                        """isDefault""\s*:\s*(true|false)",
                        System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                    If defaultTrue.Success Then
                        isDefault = String.Equals(defaultTrue.Groups(1).Value, "true", StringComparison.OrdinalIgnoreCase)
                    Else
                        Dim defaultNumeric = System.Text.RegularExpressions.Regex.Match(
                            objectText,
                            """isDefault""\s*:\s*(0|1)",
                            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                        If defaultNumeric.Success Then
                            isDefault = (defaultNumeric.Groups(1).Value = "1")
                        End If
                    End If

                    If isDefault Then
                        defaultSender = senderName
                    End If
                End If
            End If
        Next

        ' احتياط: إن لم تكتمل عناصر JSON كاملة فنلتقط حقل address فقط.
        If result.Count = 0 Then
            ' The fallback never sets defaultSender, so the caller's selection then uses the
            ' current text or oursms.
            Dim fallbackMatches = System.Text.RegularExpressions.Regex.Matches(
                json,
                """address""\s*:\s*""((?:\\.|[^""])*)""",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            For Each m As System.Text.RegularExpressions.Match In fallbackMatches
                Dim senderName As String = DecodeJsonText(m.Groups(1).Value).Trim()
                If IsReasonableSenderName(senderName) Then AddUniqueSender(result, senderName)
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same checks as LooksLikeSenderName, but with a word list aimed at JSON keys and status
    ''' words, and without rejecting brackets or braces.
    ''' </summary>
    Private Function IsReasonableSenderName(value As String) As Boolean
        If value Is Nothing Then Return False

        Dim v As String = value.Trim()
        If v = "" Then Return False

        ' في اللوحات السعودية المتوقع قصير: Madar, Ejadah, STC...
        If v.Length > 40 Then Return False
        If v.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then Return False

        Dim badWords As String() = {"success", "status", "message", "data", "items", "srcs", "sources", "true", "false", "null"}
        For Each badWord As String In badWords
            If String.Equals(v, badWord, StringComparison.OrdinalIgnoreCase) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Finds the first bare numeric credits field: "credits": 150.75 gives 150.75. A quoted value
    ''' is not matched and yields empty text.
    ''' </summary>
    Private Function ExtractCreditsValue(json As String) As String
        If String.IsNullOrWhiteSpace(json) Then Return ""

        Try
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(
                json,
                """credits""\s*:\s*([0-9]+(?:\.[0-9]+)?)",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            If m.Success AndAlso m.Groups.Count > 1 Then
                Return m.Groups(1).Value
            End If
        Catch
        End Try

        Return ""
    End Function


    ''' <summary>
    ''' Needs a selected stored provider, a mobile that NormalizeSaudiMobile accepts and non-empty
    ''' text. The sending method is chosen by the code in the box, and each one uses the credentials
    ''' currently in the fields rather than the saved ones.
    ''' </summary>
    Private Sub btnSendTest_Click(sender As Object, e As EventArgs)
        If selectedProviderId <= 0 Then
            AppMsg.Warning("اختر مزودًا أولاً")
            Exit Sub
        End If

        Dim mobile As String = NormalizeSaudiMobile(txtTestMobile.Text)
        Dim messageText As String = txtTestMessage.Text.Trim()

        If mobile = "" Then
            AppMsg.Warning("أدخل رقم جوال سعودي صحيح")
            txtTestMobile.Focus()
            Exit Sub
        End If

        If messageText = "" Then
            AppMsg.Warning("اكتب نص الرسالة التجريبية")
            txtTestMessage.Focus()
            Exit Sub
        End If

        ' MSEGAT and unknown codes only show a warning; no request is sent.
        Select Case txtProviderCode.Text.Trim().ToUpperInvariant()
            Case "OURSMS"
                SendTestViaOurSms(mobile, messageText)
            Case "4JAWALY"
                SendTestVia4Jawaly(mobile, messageText)
            Case "MADAR"
                SendTestViaMadar(mobile, messageText)
            Case "MSEGAT"
                AppMsg.Warning("مزوّد MSEGAT جاهز في الشاشة، لكن سنضيف طلب الإرسال الفعلي له بعد اعتماد صيغة API الرسمية من حساب المزود.")
            Case Else
                AppMsg.Warning("لم تتم إضافة طريقة الإرسال الفعلية لهذا المزود بعد.")
        End Select
    End Sub

    ''' <summary>
    ''' Posts a src, dests and body JSON object with a Bearer token to the send URL, or to a
    ''' built-in default when the box is blank. A blank sender becomes oursms and is selected in the
    ''' combo, so the screen shows what was sent. Success means an HTTP success status, and the
    ''' reply is shown shortened.
    ''' </summary>
    Private Sub SendTestViaOurSms(mobile As String, messageText As String)
        Dim apiUrl As String = txtApiSendUrl.Text.Trim()
        If apiUrl = "" Then apiUrl = "https://api.oursms.com/msgs/sms"

        Dim token As String = txtApiKey.Text.Trim()
        Dim senderName As String = cmbSenderName.Text.Trim()

        If token = "" Then
            AppMsg.Warning("أدخل API Token أولاً.")
            Exit Sub
        End If

        If senderName = "" Then
            senderName = "oursms"
            If Not cmbSenderName.Items.Contains(senderName) Then cmbSenderName.Items.Add(senderName)
            cmbSenderName.SelectedItem = senderName
        End If

        Try
            System.Net.ServicePointManager.SecurityProtocol = CType(3072, System.Net.SecurityProtocolType)

            ' The JSON is assembled by string concatenation, so every value passes through
            ' EscapeJson. The mobile is already digits-only after normalisation.
            Dim body As String =
                "{" &
                """src"":""" & EscapeJson(senderName) & """," &
                """dests"":[""" & EscapeJson(mobile) & """]," &
                """body"":""" & EscapeJson(messageText) & """" &
                "}"

            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(body)

            Dim req As HttpWebRequest = CType(WebRequest.Create(apiUrl), HttpWebRequest)
            req.Method = "POST"
            req.ContentType = "application/json"
            req.Accept = "application/json"
            req.Timeout = 20000
            req.ReadWriteTimeout = 20000
            req.UserAgent = "DRAVOVO/1.0"
            req.Headers(HttpRequestHeader.Authorization) = "Bearer " & token
            ' ContentLength comes from the encoded byte count, not the string length, because
            ' Arabic letters take two bytes each in UTF-8: a five-letter Arabic word is ten bytes.
            req.ContentLength = bytes.Length

            Using rs As Stream = req.GetRequestStream()
                rs.Write(bytes, 0, bytes.Length)
            End Using

            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                Dim responseBody As String = ""
                Using sr As New StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                    responseBody = sr.ReadToEnd()
                End Using

                AppMsg.Success("تم قبول طلب الإرسال من رسائلنا بنجاح." & vbCrLf &
                               "HTTP: " & CInt(resp.StatusCode).ToString() & vbCrLf &
                               ShortResponse(responseBody))
            End Using

        Catch webEx As WebException
            Dim errText As String = webEx.Message
            Try
                If webEx.Response IsNot Nothing Then
                    Using webResp As WebResponse = webEx.Response
                        Using sr As New StreamReader(webResp.GetResponseStream(), System.Text.Encoding.UTF8)
                            Dim body As String = sr.ReadToEnd()
                            If body.Trim() <> "" Then errText = body
                        End Using
                    End Using
                End If
            Catch
            End Try

            AppMsg.Error("فشل إرسال الرسالة التجريبية عبر رسائلنا:" & vbCrLf &
                         ShortResponse(errText))

        Catch ex As Exception
            AppMsg.Error("فشل إرسال الرسالة التجريبية عبر رسائلنا:" & vbCrLf & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Posts one message for immediate sending with allow_duplicate set, using the send URL box or
    ''' a built-in default. Unlike the OURSMS path, a blank sender stops the send. The reply body is
    ''' read and discarded, so success is judged by the HTTP status alone.
    ''' </summary>
    Private Sub SendTestViaMadar(mobile As String, messageText As String)
        Dim token As String = txtApiKey.Text.Trim()
        Dim senderName As String = cmbSenderName.Text.Trim()
        Dim apiUrl As String = txtApiSendUrl.Text.Trim()
        If apiUrl = "" Then apiUrl = "https://app.mobile.net.sa/api/v1/send"

        If token = "" Then
            AppMsg.Warning("أدخل API Token أولاً.")
            Exit Sub
        End If

        If senderName = "" Then
            AppMsg.Warning("اختر اسم المرسل أولاً.")
            Exit Sub
        End If

        Try
            System.Net.ServicePointManager.SecurityProtocol = CType(3072, System.Net.SecurityProtocolType)

            Dim body As String =
                "{" &
                """number"":""" & EscapeJson(mobile) & """," &
                """senderName"":""" & EscapeJson(senderName) & """," &
                """sendAtOption"":""Now""," &
                """messageBody"":""" & EscapeJson(messageText) & """," &
                """allow_duplicate"":true" &
                "}"

            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(body)

            Dim req As HttpWebRequest = CType(WebRequest.Create(apiUrl), HttpWebRequest)
            req.Method = "POST"
            req.Accept = "application/json"
            req.ContentType = "application/json"
            req.Timeout = 20000
            req.ReadWriteTimeout = 20000
            req.Headers(HttpRequestHeader.Authorization) = "Bearer " & token
            req.ContentLength = bytes.Length

            Using rs As Stream = req.GetRequestStream()
                rs.Write(bytes, 0, bytes.Length)
            End Using

            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                Using sr As New StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                    sr.ReadToEnd()
                End Using

                AppMsg.Success("تم إرسال الرسالة التجريبية بنجاح عبر المدار التقني.")
            End Using
        Catch webEx As WebException
            AppMsg.Error("فشل إرسال الرسالة التجريبية عبر المدار التقني:" & vbCrLf &
                         ReadWebExceptionDetails(webEx))
        Catch ex As Exception
            AppMsg.Error("فشل إرسال الرسالة التجريبية عبر المدار التقني:" & vbCrLf & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Puts one message object, holding the text, a single-number array and the sender, inside a
    ''' messages array. It authenticates with Basic key:secret as Load4JawalySendersIntoCombo does,
    ''' and requires both credentials and a sender.
    ''' </summary>
    Private Sub SendTestVia4Jawaly(mobile As String, messageText As String)
        Dim apiUrl As String = txtApiSendUrl.Text.Trim()
        If apiUrl = "" Then apiUrl = "https://api-sms.4jawaly.com/api/v1/account/area/sms/send"

        Dim apiKey As String = txtApiKey.Text.Trim()
        Dim apiSecret As String = txtApiSecret.Text.Trim()
        Dim senderName As String = cmbSenderName.Text.Trim()

        If apiKey = "" OrElse apiSecret = "" Then
            AppMsg.Warning("أدخل API Key و API Secret الخاصين بفورجوالي أولاً.")
            Exit Sub
        End If

        If senderName = "" Then
            AppMsg.Warning("اختر اسم المرسل المعتمد لدى فورجوالي أو اكتبه يدويًا.")
            Exit Sub
        End If

        Try
            System.Net.ServicePointManager.SecurityProtocol = CType(3072, System.Net.SecurityProtocolType)

            Dim authPlain As String = apiKey & ":" & apiSecret
            Dim authBase64 As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(authPlain))

            Dim body As String =
                "{" &
                """messages"":[" &
                "{" &
                """text"":""" & EscapeJson(messageText) & """," &
                """numbers"":[""" & EscapeJson(mobile) & """]," &
                """sender"":""" & EscapeJson(senderName) & """" &
                "}" &
                "]}"

            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(body)

            Dim req As HttpWebRequest = CType(WebRequest.Create(apiUrl), HttpWebRequest)
            req.Method = "POST"
            req.ContentType = "application/json"
            req.Accept = "application/json"
            req.Timeout = 20000
            req.ReadWriteTimeout = 20000
            req.UserAgent = "DRAVOVO/1.0"
            req.Headers(HttpRequestHeader.Authorization) = "Basic " & authBase64
            req.ContentLength = bytes.Length

            Using rs As Stream = req.GetRequestStream()
                rs.Write(bytes, 0, bytes.Length)
            End Using

            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                Dim responseBody As String = ""
                Using sr As New StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                    responseBody = sr.ReadToEnd()
                End Using

                AppMsg.Success("تم قبول طلب الإرسال من فورجوالي بنجاح." & vbCrLf &
                               "HTTP: " & CInt(resp.StatusCode).ToString() & vbCrLf &
                               ShortResponse(responseBody))
            End Using

        Catch webEx As WebException
            Dim errText As String = webEx.Message

            Try
                If webEx.Response IsNot Nothing Then
                    Using webResp As WebResponse = webEx.Response
                        Using sr As New StreamReader(webResp.GetResponseStream(), System.Text.Encoding.UTF8)
                            Dim body As String = sr.ReadToEnd()
                            If body.Trim() <> "" Then errText = body
                        End Using
                    End Using
                End If
            Catch
            End Try

            AppMsg.Error("فشل إرسال الرسالة التجريبية:" & vbCrLf &
                         ShortResponse(errText))

        Catch ex As Exception
            AppMsg.Error("فشل إرسال الرسالة التجريبية:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Strips spaces, dashes and parentheses, rewrites the accepted prefixes to the 966 form, and
    ''' accepts only 12 digits starting with 9665. For example, +966 51-234-5678, 00966512345678,
    ''' 0512345678 and 512345678 all become 966512345678. Anything else returns empty text, which
    ''' callers treat as invalid.
    ''' </summary>
    Private Function NormalizeSaudiMobile(value As String) As String
        If value Is Nothing Then Return ""

        Dim mobile As String = value.Trim()
        mobile = mobile.Replace(" ", "")
        mobile = mobile.Replace("-", "")
        mobile = mobile.Replace("(", "")
        mobile = mobile.Replace(")", "")

        ' An input that already starts with 966 matches none of these branches and goes unchanged
        ' to the checks below.
        If mobile.StartsWith("+966") Then
            mobile = mobile.Substring(1)
        ElseIf mobile.StartsWith("00966") Then
            mobile = mobile.Substring(2)
        ElseIf mobile.StartsWith("05") AndAlso mobile.Length = 10 Then
            mobile = "966" & mobile.Substring(1)
        ElseIf mobile.StartsWith("5") AndAlso mobile.Length = 9 Then
            mobile = "966" & mobile
        End If

        If mobile.Length <> 12 Then Return ""
        If Not mobile.StartsWith("9665") Then Return ""

        ' The digit check runs last, so an input with the right length and the 9665 prefix but
        ' containing letters is still rejected.
        For Each c As Char In mobile
            If Not Char.IsDigit(c) Then Return ""
        Next

        Return mobile
    End Function

    ''' <summary>
    ''' Backslashes are escaped first so the backslashes added for quotes and control characters are
    ''' not doubled. For example, the text a"b becomes a\"b.
    ''' </summary>
    Private Function EscapeJson(value As String) As String
        If value Is Nothing Then Return ""

        Return value.Replace("\", "\\").
                   Replace("""", "\""").
                   Replace(vbCr, "\r").
                   Replace(vbLf, "\n").
                   Replace(vbTab, "\t")
    End Function

    ''' <summary>
    ''' Trims and caps text at 4000 characters plus an ellipsis, so a 5000-character reply shows as
    ''' 4003 characters. Null becomes empty text.
    ''' </summary>
    Private Function ShortResponse(value As String) As String
        If value Is Nothing Then Return ""

        Dim v As String = value.Trim()
        If v.Length > 4000 Then
            v = v.Substring(0, 4000) & "..."
        End If
        Return v
    End Function

End Class
