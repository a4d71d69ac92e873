''' <summary>
''' Shows a borderless, right-to-left result dialog after a send, colored and given an icon
''' according to one of three outcome kinds. The constructor stores the title, message, details and
''' kind in fields, then BuildUI creates every control, asking GetMainColor and GetIconText for the
''' color and glyph that match the kind. A read-only details box starts hidden below the buttons,
''' and btnDetails_Click shows or hides it by resizing the form. The shared ShowResult builds, shows
''' and disposes the dialog in one call.
''' </summary>
Public Class FrmSendResult

    ''' <summary>
    ''' The outcome kind picks the header, button and icon color and the icon glyph. Error is
    ''' bracketed because it is a Visual Basic keyword.
    ''' </summary>
    Public Enum SendResultType
        Success
        Warning
        [Error]
    End Enum

    Private lblIcon As Label
    Private lblTitle As Label
    Private lblMessage As Label
    Private btnOk As Button
    Private btnDetails As Button
    Private btnClose As Button
    Private txtDetails As TextBox

    Private _title As String = ""
    Private _message As String = ""
    Private _details As String = ""
    ''' <summary>
    ''' Defaults to Success so the color and glyph helpers always have a defined kind to read.
    ''' </summary>
    Private _resultType As SendResultType = SendResultType.Success

    ''' <summary>
    ''' The fields must be assigned before BuildUI runs, because BuildUI reads them for label text
    ''' and, through the helpers, for colors and the icon.
    ''' </summary>
    Public Sub New(ByVal resultTitle As String, ByVal resultMessage As String, ByVal resultDetails As String, ByVal resultType As SendResultType)
        InitializeComponent()

        _title = resultTitle
        _message = resultMessage
        _details = resultDetails
        _resultType = resultType

        BuildUI()
    End Sub

    Private Sub BuildUI()
        Me.Text = ""
        Me.Width = 470
        Me.Height = 285
        Me.StartPosition = FormStartPosition.CenterParent
        ' With no border there is no title bar, so the empty Text is never shown. The header's ×
        ' button and the OK button are the only on-screen ways to close the dialog.
        Me.FormBorderStyle = FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.White
        Me.RightToLeft = RightToLeft.Yes
        Me.RightToLeftLayout = True
        Me.Font = New Font("Cairo", 10, FontStyle.Regular)
        ' One pixel of padding leaves a thin margin between the form edge and the docked, bordered
        ' main panel.
        Me.Padding = New Padding(1)

        Dim mainPanel As New Panel()
        mainPanel.Dock = DockStyle.Fill
        mainPanel.BackColor = Color.White
        mainPanel.BorderStyle = BorderStyle.FixedSingle
        Me.Controls.Add(mainPanel)

        Dim header As New Panel()
        header.Dock = DockStyle.Top
        header.Height = 58
        header.BackColor = GetMainColor()
        mainPanel.Controls.Add(header)

        Dim lblHeaderTitle As New Label()
        lblHeaderTitle.Text = "نتيجة الإرسال"
        lblHeaderTitle.Dock = DockStyle.Fill
        lblHeaderTitle.TextAlign = ContentAlignment.MiddleCenter
        lblHeaderTitle.ForeColor = Color.White
        lblHeaderTitle.Font = New Font("Cairo", 14, FontStyle.Bold)
        header.Controls.Add(lblHeaderTitle)

        btnClose = New Button()
        btnClose.Text = "×"
        btnClose.Width = 42
        btnClose.Height = 34
        btnClose.Left = 8
        btnClose.Top = 12
        btnClose.FlatStyle = FlatStyle.Flat
        btnClose.FlatAppearance.BorderSize = 0
        btnClose.BackColor = GetMainColor()
        btnClose.ForeColor = Color.White
        btnClose.Font = New Font("Arial", 16, FontStyle.Bold)
        btnClose.Cursor = Cursors.Hand
        ' The close button reuses the OK handler, so both buttons simply close the form.
        AddHandler btnClose.Click, AddressOf btnOk_Click
        header.Controls.Add(btnClose)
        btnClose.BringToFront()

        lblIcon = New Label()
        lblIcon.Width = 62
        lblIcon.Height = 62
        ' Places the icon 92 px in from the panel's right edge and anchors it to the right so it
        ' stays there if the width changes.
        lblIcon.Left = mainPanel.Width - 92
        lblIcon.Top = 92
        lblIcon.TextAlign = ContentAlignment.MiddleCenter
        lblIcon.Font = New Font("Arial", 30, FontStyle.Bold)
        lblIcon.ForeColor = Color.White
        lblIcon.BackColor = GetMainColor()
        lblIcon.Text = GetIconText()
        lblIcon.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        mainPanel.Controls.Add(lblIcon)

        lblTitle = New Label()
        lblTitle.Text = _title
        lblTitle.Left = 35
        lblTitle.Top = 88
        ' The title and message start at 35 and stop 110 px short of the right edge, which leaves
        ' room for the 62 px icon.
        lblTitle.Width = mainPanel.Width - 145
        lblTitle.Height = 32
        lblTitle.TextAlign = ContentAlignment.MiddleRight
        lblTitle.Font = New Font("Cairo", 12, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
        lblTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        mainPanel.Controls.Add(lblTitle)

        lblMessage = New Label()
        lblMessage.Text = _message
        lblMessage.Left = 35
        lblMessage.Top = 124
        lblMessage.Width = mainPanel.Width - 145
        lblMessage.Height = 82
        lblMessage.TextAlign = ContentAlignment.TopRight
        lblMessage.Font = New Font("Cairo", 9, FontStyle.Regular)
        lblMessage.ForeColor = Color.FromArgb(80, 90, 105)
        lblMessage.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        mainPanel.Controls.Add(lblMessage)

        btnOk = New Button()
        btnOk.Text = "موافق"
        btnOk.Width = 115
        btnOk.Height = 36
        btnOk.Left = 35
        btnOk.Top = 222
        btnOk.FlatStyle = FlatStyle.Flat
        btnOk.FlatAppearance.BorderSize = 0
        btnOk.BackColor = GetMainColor()
        btnOk.ForeColor = Color.White
        btnOk.Font = New Font("Cairo", 10, FontStyle.Bold)
        btnOk.Cursor = Cursors.Hand
        AddHandler btnOk.Click, AddressOf btnOk_Click
        mainPanel.Controls.Add(btnOk)

        btnDetails = New Button()
        btnDetails.Text = "عرض التفاصيل"
        btnDetails.Width = 140
        btnDetails.Height = 36
        ' Places this button 12 px past OK: 35 + 115 + 12 = 162.
        btnDetails.Left = btnOk.Left + btnOk.Width + 12
        btnDetails.Top = 222
        btnDetails.FlatStyle = FlatStyle.Flat
        btnDetails.FlatAppearance.BorderSize = 1
        btnDetails.FlatAppearance.BorderColor = Color.FromArgb(200, 205, 215)
        btnDetails.BackColor = Color.White
        btnDetails.ForeColor = Color.FromArgb(35, 45, 65)
        btnDetails.Font = New Font("Cairo", 9, FontStyle.Bold)
        btnDetails.Cursor = Cursors.Hand
        AddHandler btnDetails.Click, AddressOf btnDetails_Click
        mainPanel.Controls.Add(btnDetails)

        txtDetails = New TextBox()
        txtDetails.Left = 35
        ' Placed under the buttons. With a height of 115 it ends at 387, which fits inside the 420
        ' px expanded form but not the 285 px collapsed one.
        txtDetails.Top = 272
        txtDetails.Width = mainPanel.Width - 70
        txtDetails.Height = 115
        txtDetails.Multiline = True
        txtDetails.ScrollBars = ScrollBars.Vertical
        txtDetails.ReadOnly = True
        txtDetails.Text = _details
        txtDetails.Font = New Font("Tahoma", 8, FontStyle.Regular)
        ' Stays hidden until the details button is clicked.
        txtDetails.Visible = False
        txtDetails.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        mainPanel.Controls.Add(txtDetails)
    End Sub

    Private Function GetMainColor() As Color
        ' Case Else is reached only for values cast from integers outside the three members. It
        ' falls back to a dark slate color, and GetIconText falls back to "i".
        Select Case _resultType
            Case SendResultType.Success
                Return Color.FromArgb(0, 150, 90)
            Case SendResultType.Warning
                Return Color.FromArgb(243, 156, 18)
            Case SendResultType.Error
                Return Color.FromArgb(192, 57, 43)
            Case Else
                Return Color.FromArgb(35, 45, 65)
        End Select
    End Function

    Private Function GetIconText() As String
        Select Case _resultType
            Case SendResultType.Success
                Return "✓"
            Case SendResultType.Warning
                Return "!"
            Case SendResultType.Error
                Return "×"
            Case Else
                Return "i"
        End Select
    End Function

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

    Private Sub btnDetails_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Showing the details grows the form from 285 to 420 and relabels the button, and hiding
        ' them reverts both. These heights must stay in step with the 285 set in BuildUI and the
        ' text box position.
        If Not txtDetails.Visible Then
            txtDetails.Visible = True
            btnDetails.Text = "إخفاء التفاصيل"
            Me.Height = 420
        Else
            txtDetails.Visible = False
            btnDetails.Text = "عرض التفاصيل"
            Me.Height = 285
        End If
    End Sub

    ''' <summary>
    ''' Blocks until the dialog closes. The Using block is needed because a form shown with
    ''' ShowDialog is only hidden, not disposed, when it closes.
    ''' </summary>
    Public Shared Sub ShowResult(ByVal owner As Form, _
                                 ByVal resultTitle As String, _
                                 ByVal resultMessage As String, _
                                 ByVal resultDetails As String, _
                                 ByVal resultType As SendResultType)
        Using frm As New FrmSendResult(resultTitle, resultMessage, resultDetails, resultType)
            frm.ShowDialog(owner)
        End Using
    End Sub
End Class
