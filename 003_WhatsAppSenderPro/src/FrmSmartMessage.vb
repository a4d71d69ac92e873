''' <summary>
''' Shows a borderless, draggable message dialog whose accent colour, default title and button set
''' depend on a MessageKind. The constructor builds every control first and then restyles them for
''' the kind, so BuildForm must run before ApplyMessageStyle. AdjustMessageSize measures the message
''' text to set the label height, the form height and the button row, and centres the form on the
''' primary screen. Each button sets DialogResult and closes the form: OK for non-Confirm kinds, Yes
''' or No for Confirm. Mouse handlers on the root panel and both labels share one drag state so the
''' whole surface moves the window.
''' </summary>
Public Class FrmSmartMessage

    Public Enum MessageKind
        Success
        Warning
        [Error]
        Info
        Confirm
    End Enum

    Private pnlRoot As Panel
    Private pnlSide As Panel
    Private lblTitle As Label
    Private lblMessage As Label
    Private btnOk As Button
    Private btnYes As Button
    Private btnNo As Button

    ''' <summary>
    ''' Drag state shared by the three Header_ handlers; mouseOffset is the press point in the
    ''' sending control's own coordinates.
    ''' </summary>
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point

    Private _kind As MessageKind
    Private _messageText As String
    Private _titleText As String
    ''' <summary>
    ''' Starts as the Confirm colour because BuildForm paints the side strip before
    ''' ApplyMessageStyle replaces this value for the actual kind.
    ''' </summary>
    Private _mainColor As Color = Color.FromArgb(35, 45, 65)

    Public Sub New(messageText As String, titleText As String, kind As MessageKind)
        InitializeComponent()
        _messageText = messageText
        _titleText = titleText
        _kind = kind
        BuildForm()
        ApplyMessageStyle()
    End Sub

    Private Sub BuildForm()
        FormBorderStyle = FormBorderStyle.None
        ' Manual placement is required because AdjustMessageSize sets Left and Top itself.
        StartPosition = FormStartPosition.Manual
        Width = 410
        Height = 175
        BackColor = Color.White
        RightToLeft = RightToLeft.No
        RightToLeftLayout = False
        Me.Font = New Font("Cairo", 9, FontStyle.Regular)
        ShowInTaskbar = False
        DialogResult = DialogResult.None

        pnlRoot = New Panel()
        pnlRoot.Dock = DockStyle.Fill
        pnlRoot.BackColor = Color.White
        ' The 1-pixel padding keeps docked children off the edge where pnlRoot_Paint draws the
        ' border.
        pnlRoot.Padding = New Padding(1)
        Controls.Add(pnlRoot)

        AddHandler pnlRoot.Paint, AddressOf pnlRoot_Paint
        AddHandler pnlRoot.MouseDown, AddressOf Header_MouseDown
        AddHandler pnlRoot.MouseMove, AddressOf Header_MouseMove
        AddHandler pnlRoot.MouseUp, AddressOf Header_MouseUp

        pnlSide = New Panel()
        pnlSide.Width = 8
        pnlSide.Dock = DockStyle.Right
        pnlSide.BackColor = _mainColor
        pnlRoot.Controls.Add(pnlSide)

        lblTitle = New Label()
        lblTitle.Text = _titleText
        lblTitle.Font = New Font("Cairo", 14, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
        lblTitle.BackColor = Color.White
        lblTitle.TextAlign = ContentAlignment.MiddleLeft
        lblTitle.RightToLeft = RightToLeft.Yes
        lblTitle.Location = New Point(25, 18)
        lblTitle.Size = New Size(Width - 60, 34)
        pnlRoot.Controls.Add(lblTitle)
        AddHandler lblTitle.MouseDown, AddressOf Header_MouseDown
        AddHandler lblTitle.MouseMove, AddressOf Header_MouseMove
        AddHandler lblTitle.MouseUp, AddressOf Header_MouseUp

        lblMessage = New Label()
        lblMessage.Text = _messageText
        lblMessage.Font = New Font("Cairo", 9, FontStyle.Regular)
        lblMessage.ForeColor = Color.FromArgb(85, 90, 100)
        lblMessage.BackColor = Color.White
        lblMessage.TextAlign = ContentAlignment.MiddleLeft
        lblMessage.RightToLeft = RightToLeft.Yes
        lblMessage.Location = New Point(25, 56)
        lblMessage.Size = New Size(Width - 60, 42)
        lblMessage.AutoSize = False
        pnlRoot.Controls.Add(lblMessage)
        AddHandler lblMessage.MouseDown, AddressOf Header_MouseDown
        AddHandler lblMessage.MouseMove, AddressOf Header_MouseMove
        AddHandler lblMessage.MouseUp, AddressOf Header_MouseUp

        btnOk = CreateButton("موافق")
        btnOk.Size = New Size(115, 36)
        AddHandler btnOk.Click, AddressOf btnOk_Click
        pnlRoot.Controls.Add(btnOk)

        btnYes = CreateButton("نعم")
        btnYes.Size = New Size(105, 36)
        AddHandler btnYes.Click, AddressOf btnYes_Click
        pnlRoot.Controls.Add(btnYes)

        btnNo = CreateButton("لا")
        btnNo.Size = New Size(105, 36)
        btnNo.BackColor = Color.FromArgb(120, 120, 120)
        AddHandler btnNo.Click, AddressOf btnNo_Click
        pnlRoot.Controls.Add(btnNo)

        ' Runs after all three buttons exist, because it positions them and resizes the form
        ' around the measured message.
        AdjustMessageSize()
    End Sub

    Private Function FixMixedDirection(textValue As String) As String
        Return If(textValue, "")
    End Function

    Private Sub pnlRoot_Paint(sender As Object, e As PaintEventArgs)
        ' Alpha 130 gives a semi-transparent outline in the current kind colour; the rectangle is
        ' inset by one pixel so its right and bottom edges stay inside the panel.
        Using pen As New Pen(Color.FromArgb(130, _mainColor), 1)
            e.Graphics.DrawRectangle(pen, 0, 0, pnlRoot.Width - 1, pnlRoot.Height - 1)
        End Using
    End Sub

    ''' <summary>
    ''' Measures the text wrapped to the label width with zero height, so only the width limits the
    ''' wrapping and the height grows to fit.
    ''' </summary>
    Private Sub AdjustMessageSize()
        Dim labelWidth As Integer = Width - 60
        Dim measuredSize = TextRenderer.MeasureText(
        If(_messageText, ""),
        lblMessage.Font,
        New Size(labelWidth, 0),
        TextFormatFlags.WordBreak Or TextFormatFlags.RightToLeft)

        ' Adds 8 pixels of slack, then clamps to 32..90. Example: a measured height of 20 gives
        ' 28, raised to 32; a height of 100 gives 108, capped at 90.
        Dim messageHeight As Integer = measuredSize.Height + 8
        If messageHeight < 32 Then messageHeight = 32
        If messageHeight > 90 Then messageHeight = 90

        lblTitle.Location = New Point(25, 18)
        lblTitle.Size = New Size(Width - 60, 34)
        lblTitle.TextAlign = ContentAlignment.MiddleLeft
        lblTitle.RightToLeft = RightToLeft.Yes

        lblMessage.Location = New Point(25, 56)
        lblMessage.Size = New Size(Width - 60, messageHeight)
        lblMessage.TextAlign = ContentAlignment.MiddleLeft
        lblMessage.RightToLeft = RightToLeft.Yes

        ' Buttons sit 16 pixels below the label, and the form is 52 pixels taller than that line.
        ' Example: with a 32-pixel label, the buttons are at 56+32+16=104, the total is 156, and
        ' the clamp below lifts it to 165.
        Dim buttonBottom As Integer = lblMessage.Top + lblMessage.Height + 16
        Dim totalHeight As Integer = buttonBottom + 52

        If totalHeight < 165 Then totalHeight = 165
        If totalHeight > 245 Then totalHeight = 245

        Height = totalHeight
        ' Only OK, or only Yes and No, are visible at a time. Yes spans 210..315 and No spans
        ' 95..200, so they sit side by side, while OK alone spans 145..260.
        btnOk.Location = New Point(145, buttonBottom)
        btnYes.Location = New Point(210, buttonBottom)
        btnNo.Location = New Point(95, buttonBottom)

        ' Centres on the primary screen's working area, then lifts the form 40 pixels above
        ' centre.
        Left = CInt((Screen.PrimaryScreen.WorkingArea.Width - Width) / 2)
        Top = CInt((Screen.PrimaryScreen.WorkingArea.Height - Height) / 2) - 40
    End Sub

    Private Function CreateButton(textValue As String) As Button
        Dim btn As New Button()
        btn.Text = textValue
        btn.Width = 110
        btn.Height = 36
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 0
        btn.BackColor = Color.FromArgb(35, 45, 65)
        btn.ForeColor = Color.White
        btn.Font = New Font("Cairo", 10, FontStyle.Bold)
        btn.Cursor = Cursors.Hand
        Return btn
    End Function

    Private Sub ApplyMessageStyle()
        Select Case _kind
            Case MessageKind.Success
                _mainColor = Color.FromArgb(0, 150, 90)
                ' A caller's own title is kept; the label is replaced only when the title is blank
                ' or already equals this kind's default text.
                If _titleText.Trim() = "" OrElse _titleText = "تم بنجاح" Then lblTitle.Text = "تم بنجاح"
            Case MessageKind.Warning
                _mainColor = Color.FromArgb(245, 124, 0)
                If _titleText.Trim() = "" OrElse _titleText = "تنبيه" Then lblTitle.Text = "تنبيه"
            Case MessageKind.Error
                _mainColor = Color.FromArgb(220, 70, 70)
                If _titleText.Trim() = "" OrElse _titleText = "خطأ" Then lblTitle.Text = "خطأ"
            Case MessageKind.Info
                _mainColor = Color.FromArgb(52, 152, 219)
                If _titleText.Trim() = "" OrElse _titleText = "معلومة" Then lblTitle.Text = "معلومة"
            Case MessageKind.Confirm
                _mainColor = Color.FromArgb(35, 45, 65)
                If _titleText.Trim() = "" OrElse _titleText = "تأكيد" Then lblTitle.Text = "تأكيد"
        End Select

        ' Overrides the colours BuildForm applied earlier; No always keeps a neutral grey.
        pnlSide.BackColor = _mainColor
        btnOk.BackColor = _mainColor
        btnYes.BackColor = _mainColor
        btnNo.BackColor = Color.FromArgb(120, 120, 120)

        If _kind = MessageKind.Confirm Then
            btnOk.Visible = False
            btnYes.Visible = True
            btnNo.Visible = True
        Else
            btnOk.Visible = True
            btnYes.Visible = False
            btnNo.Visible = False
        End If
        ' Forces a repaint so the border drawn in pnlRoot_Paint picks up the new _mainColor.
        pnlRoot.Invalidate()
    End Sub

    ''' <summary>
    ''' When the form is shown with ShowDialog, the caller receives the DialogResult set here.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As EventArgs)
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnYes_Click(sender As Object, e As EventArgs)
        DialogResult = DialogResult.Yes
        Close()
    End Sub

    Private Sub btnNo_Click(sender As Object, e As EventArgs)
        DialogResult = DialogResult.No
        Close()
    End Sub

    Private Sub Header_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            isMouseDown = True
            mouseOffset = New Point(e.X, e.Y)
        End If
    End Sub

    Private Sub Header_MouseMove(sender As Object, e As MouseEventArgs)
        If isMouseDown Then
            Dim p As Point = PointToScreen(e.Location)
            ' Because the form has no border, its client origin equals Location. The new Location
            ' is therefore the old one shifted by how far the pointer moved since the press,
            ' whichever control sent the events.
            Location = New Point(p.X - mouseOffset.X, p.Y - mouseOffset.Y)
        End If
    End Sub

    Private Sub Header_MouseUp(sender As Object, e As MouseEventArgs)
        isMouseDown = False
    End Sub

    Private Sub FrmSmartMessage_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Forces the dialog to the front when it first appears, without leaving it permanently
    ''' topmost.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)

        Try
            TopMost = True
            BringToFront()
            Activate()

            ' The reset is queued behind pending messages so the activation takes effect first.
            ' IsDisposed guards against the form closing before the queued call runs, and the
            ' empty catches let any failure here pass silently.
            BeginInvoke(New MethodInvoker(Sub()
                                              Try
                                                  If Not IsDisposed Then
                                                      TopMost = False
                                                  End If
                                              Catch
                                              End Try
                                          End Sub))
        Catch
        End Try
    End Sub

End Class
