' Builds several right-to-left pieces of the main form: a modal six-box verification-code dialog,
' a collapsible sidebar accordion, plan and subscription tabs, and a device subscription summary.
' The accordion keeps parallel header and body lists in form fields. Each toggle runs a timer that
' animates one body; on its last tick the timer restyles every header and collapses every other
' body. The plan grid keeps its selection in local variables captured by button handlers, and one
' shared routine recomputes price and colors after each click. The device tab lays out its panels
' from a resize handler and a posted callback, and fills its labels from stored settings through
' UpdateWhatsAppWebSubscriptionSummary.
Imports System.Globalization
Imports System.IO
Imports WhatsAppSenderPro.Tools
Imports DrawingFontStyle = System.Drawing.FontStyle
Imports DrawingGraphicsPath = System.Drawing.Drawing2D.GraphicsPath
Imports DrawingPen = System.Drawing.Pen
Imports DrawingPointF = System.Drawing.PointF
Imports DrawingSolidBrush = System.Drawing.SolidBrush

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Holds the background colors passed into the verification dialog; the dialog paints each
    ''' digit box with ActiveBg when it creates it.
    ''' </summary>
    Private Class VerificationCodeDialogColoring
        Public ActiveBg As Color
        Public InactiveBg As Color
    End Class

    ''' <summary>
    ''' Shows a modal dialog with six single-digit boxes and returns the six-digit code the user
    ''' confirms. It returns Nothing when the dialog closes any other way, through the close button
    ''' or the window's own close box. The code travels out through the form's Tag, which the OK
    ''' handler sets and which is read after ShowDialog returns. All sizes go through DashboardScale
    ''' so the whole layout scales together.
    ''' </summary>
    Private Function ShowVerificationCodeDialog(ByVal title As String, ByVal message As String, ByVal coloring As VerificationCodeDialogColoring) As String
        Dim frm As New Form()
        ' With RightToLeft set, RightToLeftLayout mirrors child coordinates, so the Left values
        ' below are measured from the right edge of the form.
        frm.RightToLeft = RightToLeft.Yes
        frm.RightToLeftLayout = True
        frm.StartPosition = FormStartPosition.CenterParent
        frm.FormBorderStyle = FormBorderStyle.FixedDialog
        frm.MaximizeBox = False
        frm.MinimizeBox = False
        frm.ShowInTaskbar = False
        frm.Width = DashboardScale(560)
        frm.Height = DashboardScale(260)
        frm.BackColor = Color.White
        frm.TransparencyKey = Color.Magenta

        Dim lblTitle As New Label()
        lblTitle.Text = title
        lblTitle.Left = DashboardScale(16)
        lblTitle.Top = DashboardScale(14)
        ' Both labels span the client width minus a 16-unit margin on each side.
        lblTitle.Width = frm.ClientSize.Width - DashboardScale(32)
        lblTitle.Height = DashboardScale(22)
        lblTitle.ForeColor = Color.FromArgb(20, 96, 164)
        lblTitle.Font = New Font("Segoe UI", 10.5F, FontStyle.Bold)
        lblTitle.TextAlign = ContentAlignment.MiddleRight
        frm.Controls.Add(lblTitle)

        Dim lblMsg As New Label()
        lblMsg.Text = message
        lblMsg.Left = DashboardScale(16)
        lblMsg.Top = DashboardScale(42)
        lblMsg.Width = frm.ClientSize.Width - DashboardScale(32)
        lblMsg.Height = DashboardScale(22)
        lblMsg.ForeColor = Color.FromArgb(98, 108, 122)
        lblMsg.Font = New Font("Segoe UI", 9.2F, FontStyle.Regular)
        lblMsg.TextAlign = ContentAlignment.MiddleRight
        frm.Controls.Add(lblMsg)

        ' The loop below fills these slots. The handlers close over this array and reach
        ' neighbouring boxes by index, so every slot is set before any key or text event can run.
        Dim boxes(5) As TextBox
        ' Reentrancy guard shared by all six TextChanged handlers. Writing Text from inside a
        ' handler raises TextChanged again, on this box or another, and the guard makes those
        ' nested events return at once.
        Dim busy As Boolean = False

        Dim boxW As Integer = DashboardScale(46)
        Dim boxH As Integer = DashboardScale(58)
        Dim gap As Integer = DashboardScale(8)
        Dim startX As Integer = DashboardScale(23)
        Dim startY As Integer = DashboardScale(82)

        For i As Integer = 0 To 5
            ' Per-iteration copy of the loop variable for the lambdas, so each handler keeps its
            ' own box position.
            Dim index As Integer = i
            Dim tb As New TextBox()
            tb.Name = "txtOtpBox_" & i.ToString()
            ' Box i starts at startX + i*(boxW+gap). At a scale of 1, box 0 spans 23 to 69 and box
            ' 5 spans 293 to 339.
            tb.SetBounds(startX + i * (boxW + gap), startY, boxW, boxH)
            tb.TextAlign = HorizontalAlignment.Center
            tb.Font = New Font("Bahij TheSansArabic", 20.0F, FontStyle.Bold)
            ' MaxLength 0 removes the one-character cap, so a pasted multi-digit string arrives
            ' whole and TextChanged can spread it across the boxes.
            tb.MaxLength = 0
            tb.BorderStyle = BorderStyle.FixedSingle
            tb.ForeColor = Color.FromArgb(18, 42, 64)
            tb.BackColor = coloring.ActiveBg
            tb.Tag = i
            frm.Controls.Add(tb)
            boxes(i) = tb

            ' Backspace in an empty box with the caret at the start moves focus to the previous
            ' box and puts its caret after its digit. Left and Right move one box and suppress the
            ' key so the caret in the current box does not also move. Box 0 ignores the key that
            ' would leave the row to the left, and box 5 the one to the right.
            AddHandler tb.KeyDown, Sub(s, e)
                                       If e.KeyCode = Keys.Back Then
                                           If tb.SelectionLength = 0 AndAlso tb.SelectionStart = 0 AndAlso tb.TextLength = 0 Then
                                               If index > 0 Then
                                                   boxes(index - 1).Focus()
                                                   boxes(index - 1).SelectionStart = boxes(index - 1).TextLength
                                               End If
                                           End If
                                       ElseIf e.KeyCode = Keys.Left Then
                                           If index > 0 Then
                                               boxes(index - 1).Focus()
                                               e.SuppressKeyPress = True
                                           End If
                                       ElseIf e.KeyCode = Keys.Right Then
                                           If index < 5 Then
                                               boxes(index + 1).Focus()
                                               e.SuppressKeyPress = True
                                           End If
                                       End If
                                   End Sub

            AddHandler tb.KeyPress, Sub(s, e)
                                        ' A digit typed into a filled box replaces its digit, so only
                                        ' a paste brings several digits at once.
                                        If Char.IsDigit(e.KeyChar) AndAlso tb.SelectionLength = 0 Then tb.SelectAll()
                                    End Sub

            ' Normalizes the box's text and moves focus. Text with no digits clears the box. A
            ' single digit stays and focus jumps to the next box. Two or more digits, as from a
            ' paste, are spread over all boxes starting at box 0, whichever box received them.
            AddHandler tb.TextChanged, Sub(s, e)
                                           If busy Then Return
                                           busy = True
                                           Try
                                               ' KeepDigitsOnly decides which characters survive;
                                               ' every branch below works only on its result.
                                               Dim clean As String = KeepDigitsOnly(tb.Text)
                                               If clean.Length = 0 Then
                                                   tb.Text = ""
                                                   tb.SelectionStart = 0
                                                   Return
                                               End If

                                               ' A single digit, for example after typing 7 in box
                                               ' 2, is kept, the caret goes to its end and focus
                                               ' moves to box 3. Box 5 keeps focus because there is
                                               ' no next box.
                                               If clean.Length = 1 Then
                                                   If tb.Text <> clean Then tb.Text = clean
                                                   tb.SelectionStart = tb.TextLength
                                                   If index < 5 Then boxes(index + 1).Focus()
                                                   Return
                                               End If

                                               ' Clearing all six boxes first drops digits from an
                                               ' earlier entry that a shorter paste would not
                                               ' overwrite.
                                               For k As Integer = 0 To 5
                                                   boxes(k).Text = ""
                                               Next
                                               ' At most six digits are used. Pasting 1234 fills
                                               ' boxes 0 to 3 and focuses box 4. Pasting eight
                                               ' digits fills all six with the first six and
                                               ' focuses box 5 with its caret at the end.
                                               Dim count As Integer = Math.Min(6, clean.Length)
                                               For k As Integer = 0 To count - 1
                                                   boxes(k).Text = clean.Substring(k, 1)
                                               Next
                                               If count < 6 Then
                                                   boxes(count).Focus()
                                               Else
                                                   boxes(5).Focus()
                                                   boxes(5).SelectionStart = boxes(5).TextLength
                                               End If
                                           Finally
                                               ' The Finally block runs even after the early
                                               ' Returns above, so the guard is released on every
                                               ' path.
                                               busy = False
                                           End Try
                                       End Sub
        Next

        Dim btnOk As New Button()

        btnOk.Text = "تفعيل"
        ' The button spans exactly the row of boxes: six box widths plus five gaps, 316 units at a
        ' scale of 1, starting at the first box.
        btnOk.SetBounds(startX, startY + boxH + DashboardScale(18), (boxW * 6) + (gap * 5), DashboardScale(44))
        btnOk.FlatStyle = FlatStyle.Flat
        btnOk.FlatAppearance.BorderSize = 0
        btnOk.BackColor = Color.FromArgb(14, 165, 233)
        btnOk.ForeColor = Color.White
        btnOk.Font = New Font("Segoe UI", 10.5F, FontStyle.Bold)
        frm.Controls.Add(btnOk)
        AddHandler btnOk.Click, Sub(s, e)
                                    ' Joins the trimmed text of the six boxes. The code is
                                    ' accepted only when the result is exactly six characters and
                                    ' IsDigitsOnly accepts it, so any empty box shortens it and
                                    ' brings up the warning with focus back on box 0.
                                    Dim code As String = ""
                                    For j As Integer = 0 To 5
                                        code &= boxes(j).Text.Trim()
                                    Next
                                    If code.Length <> 6 OrElse Not IsDigitsOnly(code) Then
                                        MessageBox.Show("أدخل رمز التحقق كاملاً (6 أرقام).", "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                        boxes(0).Focus()
                                        boxes(0).SelectAll()
                                        Return
                                    End If
                                    ' Tag carries the code out of the closed form; the OK result
                                    ' is what tells the caller to read it.
                                    frm.Tag = code
                                    frm.DialogResult = DialogResult.OK
                                    frm.Close()
                                End Sub

        Dim btnClose As New Button()

        btnClose.Text = "إغلاق"
        btnClose.Name = "btnClose"
        btnClose.SetBounds(startX, btnOk.Bottom + DashboardScale(8), (boxW * 6) + (gap * 5), DashboardScale(38))
        btnClose.FlatStyle = FlatStyle.Flat
        btnClose.FlatAppearance.BorderSize = 0
        btnClose.BackColor = Color.FromArgb(15, 118, 110)
        btnClose.ForeColor = Color.White
        btnClose.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        frm.Controls.Add(btnClose)
        AddHandler btnClose.Click, Sub(s, e)
                                       ' A Cancel result makes the function return Nothing, the
                                       ' same as closing the window.
                                       frm.DialogResult = DialogResult.Cancel
                                       frm.Close()
                                   End Sub

        AddHandler frm.Shown, Sub(s, e)
                                  ' Focusing box 0 on Shown, once the form is visible, puts the
                                  ' caret in the first box when the dialog opens.
                                  boxes(0).Focus()
                              End Sub

        Dim resultCode As String = Nothing

        ' ShowDialog blocks until a handler or the window's close box closes the form; only the OK
        ' path sets both Tag and the OK result.
        If frm.ShowDialog(Me) = DialogResult.OK Then
            resultCode = Convert.ToString(frm.Tag)
        End If
        ' Each control added to the dialog was given its own new Font above, so these fonts are
        ' collected before Dispose and released afterwards. A control added without its own Font
        ' would report its parent's font here, and this loop would then dispose that font as well.
        Dim dialogFonts As New List(Of Drawing.Font)()
        For Each c As Control In frm.Controls
            dialogFonts.Add(c.Font)
        Next
        frm.Dispose()
        For Each f As Drawing.Font In dialogFonts
            f.Dispose()
        Next
        Return resultCode
    End Function

    ''' <summary>
    ''' Header panel for one accordion section that paints its own rounded-top background. When
    ''' expanded it is filled with the accent color and uses white text and icon colors; when
    ''' collapsed it is white with an accent icon. Double buffering keeps repaints during the
    ''' accordion animation from flickering.
    ''' </summary>
    Private Class SidebarAccordionHeaderVisual
        Inherits Panel

        Private ReadOnly _accent As Color
        Private _expanded As Boolean

        Friend Sub New(accent As Color)
            _accent = accent
            Me.DoubleBuffered = True
            Me.Cursor = Cursors.Hand
        End Sub

        ''' <summary>
        ''' Repaints only when the value actually changes, so setting the same state repeatedly
        ''' costs no repaint.
        ''' </summary>
        Friend Property Expanded() As Boolean
            Get
                Return _expanded
            End Get
            Set(ByVal value As Boolean)
                If _expanded <> value Then
                    _expanded = value
                    Invalidate()
                End If
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g = e.Graphics
            ' Anti-aliasing smooths the rounded corners and the icon glyph.
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' The rectangle is inset by one pixel and shrunk by three so the one-pixel outline
            ' stays inside the client area. A control smaller than 3 by 3 pixels paints nothing
            ' beyond the base paint.
            Dim rect = New Rectangle(1, 1, Me.Width - 3, Me.Height - 3)
            If rect.Width <= 0 OrElse rect.Height <= 0 Then Return
            Dim fill As Color, Border As Color, textColor As Color, iconColor As Color
            If _expanded Then
                fill = _accent
                Border = _accent
                textColor = Color.White
                iconColor = Color.White
            Else
                fill = Color.White
                Border = DashLine
                textColor = CardText
                iconColor = _accent
            End If
            ' RoundRectPathTop builds the outline with radius 16, and the same path is filled and
            ' then stroked so fill and border line up.
            Using path As DrawingGraphicsPath = RoundRectPathTop(rect, 16)
                Using bg As DrawingSolidBrush = New DrawingSolidBrush(fill)
                    g.FillPath(bg, path)
                End Using
                Using pen As DrawingPen = New DrawingPen(Border)
                    g.DrawPath(pen, path)
                End Using
            End Using
            ' A bottom line in the border color closes the shape, because the path only rounds the
            ' top. It is skipped when the panel is two pixels high or less.
            Dim lineY = Me.Height - 1
            If lineY > 1 Then
                Using linePen As DrawingPen = New DrawingPen(Border)
                    g.DrawLine(linePen, 1, lineY, Me.Width - 1, lineY)
                End Using
            End If
            Dim iconSymbol = "v"
            Using iconFont As New Drawing.Font("Bahij TheSansArabic", 10.5F, DrawingFontStyle.Bold)
                Dim iconSz = g.MeasureString(iconSymbol, iconFont)
                Dim iconX = 8.0F
                ' Centers the icon vertically from its measured height. For example, a 58-pixel
                ' header and a 20-pixel glyph give a top of 19.
                Dim iconY = (Me.Height - iconSz.Height) / 2.0F
                Using iconBrush As DrawingSolidBrush = New DrawingSolidBrush(iconColor)
                    g.DrawString(iconSymbol, iconFont, iconBrush, New DrawingPointF(iconX, iconY))
                End Using
            End Using
        End Sub

    End Class

    ''' <summary>
    ''' Body panel of the section shown as open, or Nothing when none is. It is set at build time
    ''' for a section opened on start and updated at the end of each animation.
    ''' </summary>
    Private _sidebarLastExpandedSection As Panel = Nothing
    ''' <summary>
    ''' Parallel lists in which header k belongs to body k. BuildSidebarAccordionSection creates
    ''' both on first use, and the animation pairs them by index.
    ''' </summary>
    Private _sidebarAccordionHeaders As List(Of Panel)
    Private _sidebarAccordionSections As List(Of Panel)
    Private _sidebarAccordionBodyHeight As Integer = 0
    ''' <summary>
    ''' Timer of the running accordion animation, or Nothing. A new toggle stops and disposes any
    ''' previous timer, so only one animation runs at a time.
    ''' </summary>
    Private _sidebarAccordionTimer As Timer
    ''' <summary>
    ''' Ticks remaining in the current animation; the tick that brings it to zero snaps the height
    ''' to its target.
    ''' </summary>
    Private _sidebarAccordionStepsLeft As Integer = 0
    Private _pendingSms2FaEmail As String = ""
    Private _pendingSms2FaStage As String = ""

    ''' <summary>
    ''' Plain record of five string fields describing one school entry, with no behaviour of its
    ''' own.
    ''' </summary>
    Private Class ComplexSchoolEntry
        Public DatabaseName As String
        Public Region As String
        Public Office As String
        Public StageName As String
        Public MinistryNumber As String
    End Class

    ''' <summary>
    ''' Starts as an empty list, so code reading it never meets Nothing before anything is added.
    ''' </summary>
    Private _complexSchools As List(Of ComplexSchoolEntry) = New List(Of ComplexSchoolEntry)

    ''' <summary>
    ''' Adds a rounded account box to the sidebar card. It shows the account text, and the shared
    ''' account id when that id is positive. A stripe in the panel's accent color is painted near
    ''' its edge on each repaint.
    ''' </summary>
    Private Sub BuildSidebarSaasAccount(menuCard As RoundedPanel, sidebarWidth As Integer)
        If menuCard Is Nothing Then Return

        Dim accountText As String = STR_A_188B
        ' Ids of zero or below are left out. The invariant culture keeps the number's format the
        ' same in every locale.
        If SharedAccountId > 0 Then
            accountText &= " - ID: " & SharedAccountId.ToString(CultureInfo.InvariantCulture)
        End If

        ' The box is 64 pixels high with its side padding. The label fills the padded area, and
        ' AutoEllipsis cuts long account text with an ellipsis instead of wrapping it.
        Dim accountBox As RoundedPanel = New RoundedPanel()
        accountBox.Height = 64
        accountBox.Radius = 18
        accountBox.StrokeColor = DashLine
        accountBox.BackColor = Color.White
        accountBox.Padding = New Padding(12, 10, 14, 10)

        Dim accountLabel As Label = New Label()
        accountLabel.Text = accountText
        accountLabel.ForeColor = DashNavy
        accountLabel.Font = New Drawing.Font("Bahij TheSansArabic", 10.5F, DrawingFontStyle.Bold)
        accountLabel.BackColor = Color.Transparent
        accountLabel.TextAlign = ContentAlignment.MiddleRight
        accountLabel.AutoEllipsis = True
        accountLabel.Dock = DockStyle.Fill

        ' Paints a 4-pixel stripe at x = 6 with 12 pixels free above and below. With the box
        ' height of 64 the stripe is 40 pixels tall, and it never falls below 1 pixel for a short
        ' box.
        AddHandler accountBox.Paint, Sub(sender, e)
                                         Dim box = TryCast(sender, RoundedPanel)
                                         If box Is Nothing Then Return
                                         Dim accent = PanelAccentColor(box)
                                         Dim stripeRect = New Rectangle(6, 12, 4, Math.Max(1, box.Height - 24))
                                         Using stripeBrush As Brush = New SolidBrush(accent)
                                             e.Graphics.FillRectangle(stripeBrush, stripeRect)
                                         End Using
                                     End Sub

        accountBox.Controls.Add(accountLabel)
        menuCard.Controls.Add(accountBox)
    End Sub

    ''' <summary>
    ''' Builds one sidebar accordion section: a header with a title label and an arrow label, and a
    ''' body holding one sidebar button per item. The body's full height is stored in its Tag and
    ''' its current height is 0 while collapsed. ToggleSidebarAccordionSection compares these two
    ''' values to decide whether to open or close the body.
    ''' </summary>
    Private Sub BuildSidebarAccordionSection(menuCard As RoundedPanel, title As String, iconKey As String, accent As Color, items As String(), openOnStart As Boolean)
        If menuCard Is Nothing Then Return

        Dim accordionBody As Panel = New Panel()
        accordionBody.BackColor = Color.Transparent
        accordionBody.Margin = New Padding(0)
        accordionBody.AutoSize = False
        accordionBody.Padding = New Padding(28, 0, 0, 0)

        ' The open height is the sum of each button's height plus its bottom margin, which is 6
        ' between buttons and 4 after the last. Three 40-pixel buttons give 46 + 46 + 44 = 136.
        Dim bodyHeight As Integer = 0
        For j As Integer = 0 To items.Length - 1
            Dim btn = SidebarButton(items(j), iconKey)
            Dim margin As Integer = If(j = items.Length - 1, 4, 6)
            btn.Margin = New Padding(0, 0, 0, margin)
            accordionBody.Controls.Add(btn)
            bodyHeight += btn.Height + margin
        Next

        ' Tag holds the open height for the toggle. The body starts at that height or at 0, and
        ' its width of 10 stays fixed because only the height is ever changed.
        accordionBody.Tag = bodyHeight
        accordionBody.Size = New Size(10, If(openOnStart, bodyHeight, 0))

        ' The body sits in a top-down, auto-sizing flow panel that grows and shrinks with it, so
        ' changing the body height changes the space the whole section takes.
        Dim flowContainer As FlowLayoutPanel = New FlowLayoutPanel()
        flowContainer.FlowDirection = FlowDirection.TopDown
        flowContainer.WrapContents = False
        flowContainer.AutoSize = True
        flowContainer.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flowContainer.BackColor = Color.Transparent
        flowContainer.Padding = New Padding(0)
        flowContainer.Margin = New Padding(0)
        flowContainer.Controls.Add(accordionBody)

        Dim accordionHeader As SidebarAccordionHeaderVisual = New SidebarAccordionHeaderVisual(accent)
        accordionHeader.Size = New Size(10, 58)
        accordionHeader.Margin = New Padding(0, 2, 0, 6)
        accordionHeader.Expanded = openOnStart
        accordionHeader.Cursor = Cursors.Hand

        ' The title is added first and the arrow second. The animation reads them back as
        ' Controls(0) and Controls(1), so this order must be kept.
        Dim lblTitle As Label = New Label()
        lblTitle.Text = title
        lblTitle.ForeColor = If(openOnStart, Color.White, CardText)
        lblTitle.Font = New Drawing.Font("Bahij TheSansArabic", 12F, DrawingFontStyle.Bold)
        lblTitle.BackColor = Color.Transparent
        lblTitle.AutoSize = False
        lblTitle.TextAlign = ContentAlignment.MiddleLeft
        lblTitle.Padding = New Padding(0)
        lblTitle.Location = New Point(52, 16)
        lblTitle.Size = New Size(138, 26)
        lblTitle.Anchor = AnchorStyles.Right Or AnchorStyles.Top
        lblTitle.Cursor = Cursors.Hand
        accordionHeader.Controls.Add(lblTitle)

        Dim lblArrow As Label = New Label()
        lblArrow.Text = "v"
        lblArrow.ForeColor = If(openOnStart, Color.White, accent)
        lblArrow.Font = New Drawing.Font("Bahij TheSansArabic", 11F, DrawingFontStyle.Bold)
        lblArrow.BackColor = Color.Transparent
        lblArrow.AutoSize = False
        lblArrow.Size = New Size(20, 26)
        lblArrow.Location = New Point(16, 16)
        lblArrow.TextAlign = ContentAlignment.MiddleCenter
        lblArrow.Cursor = Cursors.Hand
        ' The arrow's Tag holds the accent color so its collapsed color can be restored when
        ' another section opens.
        lblArrow.Tag = accent
        accordionHeader.Controls.Add(lblArrow)

        ' The lists are created lazily, and the header and body are appended together so the two
        ' lists stay aligned by index.
        If _sidebarAccordionHeaders Is Nothing Then _sidebarAccordionHeaders = New List(Of Panel)()
        If _sidebarAccordionSections Is Nothing Then _sidebarAccordionSections = New List(Of Panel)()
        _sidebarAccordionHeaders.Add(accordionHeader)
        _sidebarAccordionSections.Add(accordionBody)

        ' Clicks on a child label do not reach the header panel, so each label gets its own
        ' handler. All three handlers start the same toggle for this body.
        AddHandler accordionHeader.Click, Sub(s, a) AnimateSidebarAccordionSection(accordionBody)
        AddHandler lblTitle.Click, Sub(s, a) ToggleSidebarAccordionSection(accordionBody)
        AddHandler lblArrow.Click, Sub(s, a) ToggleSidebarAccordionSection(accordionBody)

        If openOnStart Then accordionBody.Tag = bodyHeight

        menuCard.Controls.Add(flowContainer)
        menuCard.Controls.Add(accordionHeader)
        ' Only a section opened on start becomes the remembered open section here. If several
        ' sections open on start, the last one built wins.
        If openOnStart Then _sidebarLastExpandedSection = accordionBody
    End Sub

    ''' <summary>
    ''' Opens or closes one accordion body with an eight-step animation on a 20 ms timer, about 160
    ''' ms in all. The target is the stored open height when the body is shorter than it, otherwise
    ''' 0, so clicking a half-open body during an animation opens it fully. On the last tick the
    ''' body snaps to its target, every header is restyled and every other body collapses to 0.
    ''' </summary>
    Private Sub ToggleSidebarAccordionSection(selectedBody As Panel)
        If selectedBody Is Nothing OrElse _sidebarAccordionSections Is Nothing Then Return

        ' Tag must hold the Integer set by BuildSidebarAccordionSection. With an open height of
        ' 136, a current height of 0 gives a target of 136 and a current height of 136 gives 0.
        Dim openHeight As Integer = CInt(selectedBody.Tag)
        Dim newHeight As Integer = If(selectedBody.Height < openHeight, openHeight, 0)

        ' Stopping the previous animation leaves its body at a partial height. The closing tick
        ' below collapses every other body, so that body ends at 0.
        If _sidebarAccordionTimer IsNot Nothing Then
            _sidebarAccordionTimer.Stop()
            _sidebarAccordionTimer.Dispose()
            _sidebarAccordionTimer = Nothing
        End If

        ' Local references for the lambda; they point to the same list objects as the fields.
        Dim headers = _sidebarAccordionHeaders
        Dim sections = _sidebarAccordionSections

        _sidebarAccordionTimer = New Timer()
        _sidebarAccordionTimer.Interval = 20
        _sidebarAccordionStepsLeft = 8
        AddHandler _sidebarAccordionTimer.Tick, Sub(s, a)
                                                    ' The counter is decremented first, so with 8 steps
                                                    ' the first seven ticks move the height and the
                                                    ' eighth sets the exact target.
                                                    _sidebarAccordionStepsLeft -= 1
                                                    If _sidebarAccordionStepsLeft <= 0 Then
                                                        selectedBody.Size = New Size(10, newHeight)

                                                        Dim active = False
                                                        If headers IsNot Nothing AndAlso sections IsNot Nothing Then
                                                            ' Walks the header and body pairs up to the length
                                                            ' of the shorter list. Only the selected body counts
                                                            ' as active, and only when it was opened.
                                                            For k As Integer = 0 To Math.Min(headers.Count, sections.Count) - 1
                                                                Dim hdr As Panel = headers(k)
                                                                Dim body As Panel = sections(k)
                                                                If hdr Is Nothing OrElse body Is Nothing Then Continue For
                                                                Dim act = (body Is selectedBody AndAlso newHeight > 0)
                                                                Dim arrow As Label = Nothing
                                                                ' Controls(0) is the title label and Controls(1) the
                                                                ' arrow, in the order BuildSidebarAccordionSection
                                                                ' added them. TryCast leaves either one Nothing if a
                                                                ' header holds something else.
                                                                If hdr.Controls.Count > 1 Then arrow = TryCast(hdr.Controls(1), Label)
                                                                Dim titleLbl As Label = If(hdr.Controls.Count > 0, TryCast(hdr.Controls(0), Label), Nothing)
                                                                If titleLbl IsNot Nothing Then titleLbl.ForeColor = If(act, Color.White, CardText)
                                                                ' An active header shows white text. Otherwise the
                                                                ' title returns to the card text color and the arrow
                                                                ' to the accent kept in its Tag.
                                                                If arrow IsNot Nothing AndAlso TypeOf arrow.Tag Is Color Then arrow.ForeColor = If(act, Color.White, CType(arrow.Tag, Color))
                                                                If act Then
                                                                    active = True
                                                                    _sidebarLastExpandedSection = body
                                                                    If arrow IsNot Nothing Then arrow.Text = "v"
                                                                Else
                                                                    If arrow IsNot Nothing Then arrow.Text = "v"
                                                                End If
                                                                ' The custom header repaints through its Expanded
                                                                ' setter; any other Panel is only invalidated.
                                                                If TypeOf hdr Is SidebarAccordionHeaderVisual Then
                                                                    CType(hdr, SidebarAccordionHeaderVisual).Expanded = act
                                                                Else
                                                                    hdr.Invalidate()
                                                                End If
                                                            Next
                                                        End If
                                                        ' Collapses every other body at once, without
                                                        ' animation, so at most one section is open when the
                                                        ' animation ends.
                                                        If sections IsNot Nothing Then
                                                            For Each sec In sections
                                                                If sec Is selectedBody Then Continue For
                                                                sec.Size = New Size(10, 0)
                                                            Next
                                                        End If

                                                        ' Keeps the remembered open section consistent: it
                                                        ' is the active body after an opening and Nothing
                                                        ' after a closing.
                                                        If _sidebarLastExpandedSection Is Nothing AndAlso newHeight > 0 Then
                                                            _sidebarLastExpandedSection = selectedBody
                                                        ElseIf Not active Then
                                                            _sidebarLastExpandedSection = Nothing
                                                        End If

                                                        ' The timer stops and disposes itself on the last
                                                        ' tick and clears the field, so the next toggle
                                                        ' starts with no timer running.
                                                        _sidebarAccordionTimer.Stop()
                                                        _sidebarAccordionTimer.Dispose()
                                                        _sidebarAccordionTimer = Nothing
                                                        Return
                                                    End If

                                                    ' Moves by the remaining distance divided over the
                                                    ' remaining ticks, rounded up. Opening from 0 to
                                                    ' 120: the first tick (stepsLeft 7) moves
                                                    ' ceil(120/8) = 15, each later tick also moves 15 up
                                                    ' to 105, and the final tick sets 120. When closing,
                                                    ' Math.Ceiling rounds negative steps toward zero, so
                                                    ' -12.5 becomes -12.
                                                    Dim step_ = CInt(Math.Ceiling((newHeight - selectedBody.Height) / (_sidebarAccordionStepsLeft + 1)))
                                                    ' The height is clamped at newHeight in the direction
                                                    ' of travel, so a rounded step never overshoots the
                                                    ' target height.
                                                    selectedBody.Height = If(step_ >= 0, Math.Min(newHeight, selectedBody.Height + step_), Math.Max(newHeight, selectedBody.Height + step_))
                                                End Sub
        _sidebarAccordionTimer.Start()
    End Sub

    ''' <summary>
    ''' Called when the header panel itself is clicked; it performs the same toggle as the two
    ''' labels.
    ''' </summary>
    Private Sub AnimateSidebarAccordionSection(selectedBody As Panel)

        ToggleSidebarAccordionSection(selectedBody)

    End Sub

    ''' <summary>
    ''' Builds a scrollable plan chooser with three plan cards, three period buttons and a summary
    ''' box with a subscribe button. The choice lives in two local indices captured by the handlers.
    ''' Each click updates one index and calls syncComplexGridSelection, which recomputes the price
    ''' and recolors every card and button.
    ''' </summary>
    Private Sub BuildComplexSubscriptionGrid(container As Panel)
        If container Is Nothing Then Return

        ' Layout is suspended while the many child controls are added, and resumed with a layout
        ' pass at the end.
        container.SuspendLayout()

        Dim host = New Panel()
        host.Dock = DockStyle.Fill
        host.BackColor = DashSurface
        host.Padding = New Padding(0)
        host.AutoScroll = True
        container.Controls.Add(host)

        Dim pnlTop = New RoundedPanel()
        pnlTop.Radius = 18
        pnlTop.StrokeColor = DashLine
        pnlTop.Padding = New Padding(14, 10, 14, 10)
        pnlTop.BackColor = Color.White
        pnlTop.Location = New Point(0, 0)
        ' Each block below is placed at a fixed top, with the host's width minus 16 (never below
        ' 1), and anchored left and right to stretch with the host. The tops are 0, 60, 104, 236,
        ' 280 and 352.
        pnlTop.Size = New Size(Math.Max(1, host.ClientSize.Width - 16), 50)
        pnlTop.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        host.Controls.Add(pnlTop)

        Dim lblTopTitle = HeaderTitle("اشترك في الباقة المناسبة")
        lblTopTitle.Dock = DockStyle.Top
        lblTopTitle.Height = 22
        lblTopTitle.TextAlign = ContentAlignment.MiddleRight
        lblTopTitle.Font = New Drawing.Font("Bahij TheSansArabic", 11F, DrawingFontStyle.Bold)
        pnlTop.Controls.Add(lblTopTitle)

        Dim lblTopSub = HeaderSub("اختر السرعة والمدة والأجهزة عبر المتغيرات. الحساب يتم تلقائيًا.")
        lblTopSub.Dock = DockStyle.Top
        lblTopSub.Height = 18
        lblTopSub.TextAlign = ContentAlignment.MiddleRight
        lblTopSub.Font = New Drawing.Font("Bahij TheSansArabic", 10.5F, DrawingFontStyle.Regular)
        pnlTop.Controls.Add(lblTopSub)

        ' Price tables indexed by plan; the selected period decides which table is read. Plan 1
        ' with a one-year period reads localPrices1Year(1) = 720.
        Dim localPrices3Months As Decimal() = New Decimal() {85D, 240D, 430D}
        Dim localPrices6Months As Decimal() = New Decimal() {150D, 430D, 750D}
        Dim localPrices1Year As Decimal() = New Decimal() {250D, 720D, 1250D}

        ' names, hints and accents are parallel to the price arrays: index i gives plan i's title,
        ' its hint and its color.
        Dim names As String() = New String() {"تشغيل السيرفر", "تجميع الملفات", "مصدر الشهادات"}
        Dim hints As String() = New String() {"1 معمل / 1 جهاز", "2 معامل / 1 جهاز", "5 معامل / 2 جهازين"}
        Dim accents As Color() = New Color() {Color.FromArgb(12, 132, 194), Color.FromArgb(0, 184, 212), Color.FromArgb(127, 89, 201)}
        Dim periodNames As String() = New String() {"شهور 3", "شهور 6", "سنة"}
        Dim periodTextColor As Color = CardText

        ' The current choice. The handlers below share these variables by reference, because VB
        ' lambdas capture the variables themselves rather than their values.
        Dim selectedPlanIndex As Integer = 0
        Dim selectedPeriodIndex As Integer = 0

        Dim planCards As List(Of Panel) = New List(Of Panel)()
        Dim planSelectButtons As List(Of Button) = New List(Of Button)()
        Dim periodSelectButtons As List(Of Button) = New List(Of Button)()
        Dim lblSelectedPlanPrice As Label = Nothing
        Dim lblTotalValue As Label = Nothing
        Dim btnSubscribe As Button = Nothing

        Dim pnlPlanCount As RoundedPanel = New RoundedPanel()
        pnlPlanCount.Radius = 18
        pnlPlanCount.StrokeColor = DashLine
        pnlPlanCount.Padding = New Padding(14, 10, 14, 10)
        pnlPlanCount.BackColor = Color.White
        pnlPlanCount.Location = New Point(0, 60)
        pnlPlanCount.Size = New Size(Math.Max(1, host.ClientSize.Width - 16), 36)
        pnlPlanCount.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        host.Controls.Add(pnlPlanCount)

        Dim lblPlanCount As Label = HeaderTitle("اختر الباقة — 3 خيارات")
        lblPlanCount.Dock = DockStyle.Fill
        lblPlanCount.TextAlign = ContentAlignment.MiddleRight
        lblPlanCount.Font = New Drawing.Font("Bahij TheSansArabic", 11F, DrawingFontStyle.Bold)
        pnlPlanCount.Controls.Add(lblPlanCount)

        Dim planRow As TableLayoutPanel = New TableLayoutPanel()
        planRow.ColumnCount = 3
        planRow.RowCount = 1
        planRow.BackColor = Color.Transparent
        planRow.Location = New Point(0, 104)
        planRow.Size = New Size(Math.Max(1, host.ClientSize.Width - 16), 124)
        planRow.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        For col As Integer = 0 To 2
            planRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        Next
        planRow.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        host.Controls.Add(planRow)

        Dim lblSelectPeriodTitle As RoundedPanel = New RoundedPanel()
        lblSelectPeriodTitle.Radius = 18
        lblSelectPeriodTitle.StrokeColor = DashLine
        lblSelectPeriodTitle.Padding = New Padding(14, 10, 14, 10)
        lblSelectPeriodTitle.BackColor = Color.White
        lblSelectPeriodTitle.Location = New Point(0, 236)
        lblSelectPeriodTitle.Size = New Size(Math.Max(1, host.ClientSize.Width - 16), 36)
        lblSelectPeriodTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        host.Controls.Add(lblSelectPeriodTitle)

        Dim lblPeriodCount As Label = HeaderTitle("مدة الإشتراك")
        lblPeriodCount.Dock = DockStyle.Fill
        lblPeriodCount.TextAlign = ContentAlignment.MiddleRight
        lblPeriodCount.Font = New Drawing.Font("Bahij TheSansArabic", 11F, DrawingFontStyle.Bold)
        lblSelectPeriodTitle.Controls.Add(lblPeriodCount)

        Dim periodRow As TableLayoutPanel = New TableLayoutPanel()
        periodRow.ColumnCount = 3
        periodRow.RowCount = 1
        periodRow.BackColor = Color.Transparent
        periodRow.Location = New Point(0, 280)
        periodRow.Size = New Size(Math.Max(1, host.ClientSize.Width - 16), 62)
        periodRow.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        For col As Integer = 0 To 2
            periodRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        Next
        periodRow.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        host.Controls.Add(periodRow)

        Dim pnlSummary As RoundedPanel = New RoundedPanel()
        pnlSummary.Radius = 18
        pnlSummary.StrokeColor = DashLine
        pnlSummary.Padding = New Padding(14, 10, 14, 10)
        pnlSummary.BackColor = Color.White
        pnlSummary.Location = New Point(0, 352)
        pnlSummary.Size = New Size(Math.Max(1, host.ClientSize.Width - 16), 118)
        pnlSummary.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        host.Controls.Add(pnlSummary)

        btnSubscribe = New Button()
        btnSubscribe.Text = "اشترك الآن"
        btnSubscribe.Dock = DockStyle.Bottom
        btnSubscribe.Height = 36
        btnSubscribe.FlatStyle = FlatStyle.Flat
        btnSubscribe.FlatAppearance.BorderSize = 0
        btnSubscribe.ForeColor = Color.White
        btnSubscribe.Font = New Drawing.Font("Bahij TheSansArabic", 10.5F, DrawingFontStyle.Bold)
        btnSubscribe.Cursor = Cursors.Hand
        pnlSummary.Controls.Add(btnSubscribe)

        lblTotalValue = HeaderTitle("")
        lblTotalValue.Dock = DockStyle.Top
        lblTotalValue.Height = 26
        lblTotalValue.TextAlign = ContentAlignment.MiddleRight
        lblTotalValue.Font = New Drawing.Font("Bahij TheSansArabic", 11F, DrawingFontStyle.Bold)
        pnlSummary.Controls.Add(lblTotalValue)

        lblSelectedPlanPrice = HeaderSub("")
        lblSelectedPlanPrice.Dock = DockStyle.Top
        lblSelectedPlanPrice.Height = 22
        lblSelectedPlanPrice.TextAlign = ContentAlignment.MiddleRight
        lblSelectedPlanPrice.Font = New Drawing.Font("Bahij TheSansArabic", 10.5F, DrawingFontStyle.Regular)
        pnlSummary.Controls.Add(lblSelectedPlanPrice)

        ' Recomputes everything the selection affects. It indexes planCards, planSelectButtons and
        ' periodSelectButtons from 0 to 2, so it may run only after the loops below have filled
        ' them. Its first call comes at the end of this method with plan 0 and period 0, which
        ' gives 85.
        Dim syncComplexGridSelection As Action = Sub()
                                                     Dim selectedPrice As Decimal = localPrices3Months(selectedPlanIndex)
                                                     If selectedPeriodIndex = 1 Then
                                                         selectedPrice = localPrices6Months(selectedPlanIndex)
                                                     End If
                                                     If selectedPeriodIndex = 2 Then
                                                         selectedPrice = localPrices1Year(selectedPlanIndex)
                                                     End If

                                                     lblSelectedPlanPrice.Text = "الباقة المختارة: " & names(selectedPlanIndex) & "  |  " & hints(selectedPlanIndex)
                                                     lblSelectedPlanPrice.ForeColor = accents(selectedPlanIndex)

                                                     ' N0 prints the price with no decimals and with the
                                                     ' current culture's group separator, so 1250 may
                                                     ' show as 1,250.
                                                     lblTotalValue.Text = "الإجمالي: " & selectedPrice.ToString("N0") & " ر.س"
                                                     lblTotalValue.ForeColor = accents(selectedPlanIndex)

                                                     btnSubscribe.BackColor = accents(selectedPlanIndex)

                                                     For j As Integer = 0 To 2
                                                         Dim selected = (j = selectedPlanIndex)

                                                         planCards(j).BackColor = If(selected, Color.FromArgb(247, 250, 255), Color.White)
                                                         planSelectButtons(j).BackColor = If(selected, accents(j), Color.FromArgb(236, 242, 250))
                                                         planSelectButtons(j).ForeColor = If(selected, Color.White, accents(j))

                                                         Dim periodSelected = (j = selectedPeriodIndex)
                                                         ' The selected period button takes the selected
                                                         ' plan's accent, so changing the plan also recolors
                                                         ' the period row.
                                                         periodSelectButtons(j).BackColor = If(periodSelected, accents(selectedPlanIndex), Color.White)
                                                         periodSelectButtons(j).ForeColor = If(periodSelected, Color.White, periodTextColor)
                                                         periodSelectButtons(j).FlatAppearance.BorderColor = If(periodSelected, accents(selectedPlanIndex), Color.FromArgb(212, 224, 237))
                                                     Next
                                                 End Sub

        ' Builds the three plan cards. A control docked Top that is added later sits above one
        ' added earlier, so each card shows its name, then its hint, with the select button docked
        ' at the bottom.
        For i As Integer = 0 To 2
            Dim index As Integer = i

            Dim planCard As RoundedPanel = New RoundedPanel()
            planCard.Radius = 18
            planCard.StrokeColor = DashLine
            planCard.Padding = New Padding(12, 8, 12, 8)
            planCard.BackColor = Color.White
            planCard.Dock = DockStyle.Fill
            planCard.Margin = New Padding(4)

            Dim btnSelect As Button = New Button()
            btnSelect.Text = "اختيار"
            btnSelect.Dock = DockStyle.Bottom
            btnSelect.Height = 32
            btnSelect.FlatStyle = FlatStyle.Flat
            btnSelect.FlatAppearance.BorderSize = 0
            btnSelect.Font = New Drawing.Font("Bahij TheSansArabic", 10.5F, DrawingFontStyle.Bold)
            btnSelect.Cursor = Cursors.Hand
            planCard.Controls.Add(btnSelect)

            Dim lblHint As Label = HeaderSub(hints(i))
            lblHint.Dock = DockStyle.Top
            lblHint.Height = 22
            lblHint.TextAlign = ContentAlignment.MiddleRight
            lblHint.Font = New Drawing.Font("Bahij TheSansArabic", 10.5F, DrawingFontStyle.Regular)
            planCard.Controls.Add(lblHint)

            Dim lblName As Label = HeaderTitle(names(i))
            lblName.Dock = DockStyle.Top
            lblName.Height = 26
            lblName.TextAlign = ContentAlignment.MiddleRight
            lblName.ForeColor = accents(i)
            lblName.Font = New Drawing.Font("Bahij TheSansArabic", 11F, DrawingFontStyle.Bold)
            planCard.Controls.Add(lblName)

            ' Stores this card's index and refreshes the view. index is a per-iteration copy, so
            ' each button keeps its own plan.
            AddHandler btnSelect.Click, Sub()
                                            selectedPlanIndex = index
                                            syncComplexGridSelection()
                                        End Sub

            planCards.Add(planCard)
            planSelectButtons.Add(btnSelect)
            planRow.Controls.Add(planCard, i, 0)
        Next

        ' Period buttons map one to one to the price tables: 0 reads the three-month table, 1 the
        ' six-month table and 2 the one-year table.
        For k As Integer = 0 To 2
            Dim periodIndex As Integer = k

            Dim btn As Button = New Button()
            btn.Text = periodNames(k)
            btn.Dock = DockStyle.Fill
            btn.Margin = New Padding(4)
            btn.FlatStyle = FlatStyle.Flat
            btn.FlatAppearance.BorderSize = 1
            btn.Font = New Drawing.Font("Bahij TheSansArabic", 10.5F, DrawingFontStyle.Bold)
            btn.Cursor = Cursors.Hand

            AddHandler btn.Click, Sub()
                                      selectedPeriodIndex = periodIndex
                                      syncComplexGridSelection()
                                  End Sub

            periodSelectButtons.Add(btn)
            periodRow.Controls.Add(btn, k, 0)
        Next

        ' Recomputes the price from the same tables and shows the plan, period and total through
        ' AppMsg.Info; this handler does nothing else.
        AddHandler btnSubscribe.Click, Sub()
                                           Dim selectedPrice As Decimal = localPrices3Months(selectedPlanIndex)
                                           If selectedPeriodIndex = 1 Then
                                               selectedPrice = localPrices6Months(selectedPlanIndex)
                                           End If
                                           If selectedPeriodIndex = 2 Then
                                               selectedPrice = localPrices1Year(selectedPlanIndex)
                                           End If
                                           AppMsg.Info("الباقة: " & names(selectedPlanIndex) & vbCrLf & "المدة: " & periodNames(selectedPeriodIndex) & vbCrLf & "الإجمالي: " & selectedPrice.ToString("N0") & " ر.س" & vbCrLf & vbCrLf & "الدفع غير متاح حتى يتم ربط بوابة Checkout المعتمدة.")
                                       End Sub

        syncComplexGridSelection()

        container.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Builds the platform subscription tab as a stack of top-docked panels under one root panel
    ''' that fills the tab: a hero header, a device-count card, a period host and a price card. No
    ''' event handlers are attached here, so the price labels keep the text they were created with.
    ''' </summary>
    Private Sub BuildPlatformSubscriptionTab(tabContent As Panel)

        If tabContent Is Nothing Then Return

        Dim root As Panel = New Panel()
        root.Dock = DockStyle.Fill
        root.BackColor = DashSurface
        root.Padding = New Padding(0)
        tabContent.Controls.Add(root)

        Dim heroTitle As Label = HeaderTitle("المنصة (الإشتراك السنوي)")
        Dim heroSub As Label = HeaderSub("اختر عدد الأجهزة ثم مدة الإشتراك. النظام يحسب الإجمالي وتظهر صلاحيات Admin فوراً.")

        Dim pnlHero As RoundedPanel = New RoundedPanel()
        pnlHero.Radius = 18
        pnlHero.StrokeColor = DashLine
        pnlHero.Padding = New Padding(14, 10, 14, 10)
        pnlHero.BackColor = Color.White
        pnlHero.Dock = DockStyle.Top
        pnlHero.Height = 50
        root.Controls.Add(pnlHero)

        heroTitle.Dock = DockStyle.Top
        heroTitle.Height = 22
        heroTitle.TextAlign = ContentAlignment.MiddleRight
        heroTitle.Font = New Drawing.Font("Bahij TheSansArabic", 11F, DrawingFontStyle.Bold)
        pnlHero.Controls.Add(heroTitle)

        heroSub.Dock = DockStyle.Top
        heroSub.Height = 18
        heroSub.TextAlign = ContentAlignment.MiddleRight
        heroSub.Font = New Drawing.Font("Bahij TheSansArabic", 10.5F, DrawingFontStyle.Regular)
        pnlHero.Controls.Add(heroSub)

        Dim lblDeviceTitle As Label = HeaderTitle("أختر عدد الأجهزة")
        Dim pnlDeviceHost As Panel = New Panel()
        pnlDeviceHost.Dock = DockStyle.Top
        pnlDeviceHost.Height = 92
        pnlDeviceHost.BackColor = DashSurface
        root.Controls.Add(pnlDeviceHost)
        Dim pnlDeviceCard As RoundedPanel = New RoundedPanel()
        pnlDeviceCard.Radius = 18
        pnlDeviceCard.StrokeColor = DashLine
        pnlDeviceCard.Padding = New Padding(14, 10, 14, 10)
        pnlDeviceCard.BackColor = Color.White
        pnlDeviceCard.Dock = DockStyle.Top
        pnlDeviceCard.Height = 36
        pnlDeviceCard.Margin = New Padding(0, 0, 0, 8)
        pnlDeviceHost.Controls.Add(pnlDeviceCard)

        lblDeviceTitle.Dock = DockStyle.Fill
        lblDeviceTitle.TextAlign = ContentAlignment.MiddleRight
        lblDeviceTitle.Font = New Drawing.Font("Bahij TheSansArabic", 11F, DrawingFontStyle.Bold)
        pnlDeviceCard.Controls.Add(lblDeviceTitle)

        Dim lblPlanSubtitle As Label = HeaderSub("عدد الأجهزة يتحكم في الحسابات التشغيلية (قريباً)")
        lblPlanSubtitle.Dock = DockStyle.Top
        lblPlanSubtitle.Height = 18
        lblPlanSubtitle.TextAlign = ContentAlignment.MiddleRight
        lblPlanSubtitle.Font = New Drawing.Font("Bahij TheSansArabic", 10.5F, DrawingFontStyle.Regular)
        pnlDeviceHost.Controls.Add(lblPlanSubtitle)

        Dim periodHost As Panel = New Panel()
        periodHost.Dock = DockStyle.Top
        periodHost.Height = 192
        periodHost.BackColor = DashSurface
        periodHost.Margin = New Padding(0, 0, 0, 0)
        root.Controls.Add(periodHost)

        Dim lblPlanPeriod As RoundedPanel = New RoundedPanel()
        lblPlanPeriod.Radius = 18
        lblPlanPeriod.StrokeColor = DashLine
        lblPlanPeriod.Padding = New Padding(14, 10, 14, 10)
        lblPlanPeriod.BackColor = Color.White
        lblPlanPeriod.Dock = DockStyle.Top
        lblPlanPeriod.Height = 36
        periodHost.Controls.Add(lblPlanPeriod)

        Dim lblPlanPeriodTitle As Label = HeaderTitle("مدة الإشتراك")
        lblPlanPeriodTitle.Dock = DockStyle.Fill
        lblPlanPeriodTitle.TextAlign = ContentAlignment.MiddleRight
        lblPlanPeriodTitle.Font = New Drawing.Font("Bahij TheSansArabic", 11F, DrawingFontStyle.Bold)
        lblPlanPeriod.Controls.Add(lblPlanPeriodTitle)

        Dim pnlPriceHost As Panel = New Panel()
        pnlPriceHost.Dock = DockStyle.Top
        pnlPriceHost.Height = 38
        pnlPriceHost.BackColor = DashSurface
        root.Controls.Add(pnlPriceHost)

        Dim lblPricesTitle As Label = HeaderTitle("الأسعار والإجمالي")
        lblPricesTitle.Dock = DockStyle.Top
        lblPricesTitle.Height = 22
        lblPricesTitle.TextAlign = ContentAlignment.MiddleRight
        lblPricesTitle.Font = New Drawing.Font("Bahij TheSansArabic", 11F, DrawingFontStyle.Bold)
        pnlPriceHost.Controls.Add(lblPricesTitle)

        Dim pnlPriceCard As RoundedPanel = New RoundedPanel()
        pnlPriceCard.Radius = 18
        pnlPriceCard.StrokeColor = DashLine
        pnlPriceCard.Padding = New Padding(14, 10, 14, 10)
        pnlPriceCard.BackColor = Color.White
        pnlPriceCard.Dock = DockStyle.Top
        pnlPriceCard.Height = 76
        pnlPriceCard.Margin = New Padding(0, 0, 0, 8)
        pnlPriceHost.Controls.Add(pnlPriceCard)

        ' The three price-card labels show fixed starting text; two are docked at the top of the
        ' card and the total at its bottom.
        Dim lblPeriodInfo As Label = HeaderSub("3 شهور")
        lblPeriodInfo.Dock = DockStyle.Top
        lblPeriodInfo.Height = 18
        lblPeriodInfo.TextAlign = ContentAlignment.MiddleRight
        lblPeriodInfo.Font = New Drawing.Font("Bahij TheSansArabic", 10.5F, DrawingFontStyle.Regular)
        pnlPriceCard.Controls.Add(lblPeriodInfo)

        Dim lblPlanPrice As Label = HeaderSub("الباقة المختارة: 1 جهاز / 3 شهور")
        lblPlanPrice.Dock = DockStyle.Top
        lblPlanPrice.Height = 18
        lblPlanPrice.TextAlign = ContentAlignment.MiddleRight
        lblPlanPrice.Font = New Drawing.Font("Bahij TheSansArabic", 10.5F, DrawingFontStyle.Regular)
        pnlPriceCard.Controls.Add(lblPlanPrice)

        Dim lblTotalValue As Label = HeaderSub("الإجمالي: 85 ر.س")
        lblTotalValue.Dock = DockStyle.Bottom
        lblTotalValue.Height = 24
        lblTotalValue.TextAlign = ContentAlignment.MiddleRight
        lblTotalValue.Font = New Drawing.Font("Bahij TheSansArabic", 10.5F, DrawingFontStyle.Bold)
        pnlPriceCard.Controls.Add(lblTotalValue)

    End Sub

    ''' <summary>
    ''' Derives an export name from a file path. The file name loses its last extension, and then
    ''' every occurrence of two marker substrings is removed. For example, Schooljoin.dat.bak
    ''' becomes Schooljoin.dat and then School, and Socket_InfoAlpha.txt becomes Alpha. A null or
    ''' empty path throws from the FileInfo constructor.
    ''' </summary>
    Private Function NormalizeSchoolExportName(ByVal sourceFilePath As String) As String
        Dim fileInfo As New FileInfo(sourceFilePath)
        Return Path.GetFileNameWithoutExtension(fileInfo.Name).
            Replace("join.dat", "").
            Replace("Socket_Info", "")
    End Function

    ''' <summary>
    ''' Adds the SMS subscription tab: a scrolling host that fills the container and one title card
    ''' holding a title and a subtitle.
    ''' </summary>
    Private Sub BuildSmsSubscriptionTab(container As Panel)
        Dim subHost As New Panel()
        subHost.Dock = DockStyle.Fill
        subHost.BackColor = DashSurface
        subHost.Padding = New Padding(0)
        subHost.AutoScroll = True
        container.Controls.Add(subHost)

        Dim pnlMainTitle As RoundedPanel = New RoundedPanel()
        pnlMainTitle.Radius = 18
        pnlMainTitle.StrokeColor = DashLine
        pnlMainTitle.Padding = New Padding(14, 10, 14, 10)
        pnlMainTitle.BackColor = Color.White
        pnlMainTitle.Location = New Point(0, 0)

        ' The width comes from the host's client width at this moment minus 16, and the anchors
        ' then keep the card stretched as the host resizes.
        pnlMainTitle.Size = New Size(Math.Max(1, subHost.ClientSize.Width - 16), 36)
        pnlMainTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        subHost.Controls.Add(pnlMainTitle)

        Dim lblMainTitle As Label = HeaderTitle("الرسائل النصية (اشتراك شهري)")
        lblMainTitle.Dock = DockStyle.Top
        lblMainTitle.Height = 22
        lblMainTitle.TextAlign = ContentAlignment.MiddleRight
        lblMainTitle.Font = New Drawing.Font("Bahij TheSansArabic", 10.8F, DrawingFontStyle.Bold)
        pnlMainTitle.Controls.Add(lblMainTitle)

        Dim lblSubTitle As Label = HeaderSub("أرسل رسائل SMS مباشرة من البرنامج. شحن الحساب واختيار الباقة عبر المتغيرات.")
        lblSubTitle.Dock = DockStyle.Top
        lblSubTitle.Height = 18
        lblSubTitle.TextAlign = ContentAlignment.MiddleRight
        lblSubTitle.Font = New Drawing.Font("Bahij TheSansArabic", 10.5F, DrawingFontStyle.Regular)
        pnlMainTitle.Controls.Add(lblSubTitle)

    End Sub

    ''' <summary>
    ''' Builds the device subscription tab: a header, an info panel with a days-left line, four info
    ''' tiles and two buttons, and an activation card. Positions come from layoutWhatsApp, which
    ''' runs on every host resize and once from a posted callback. Both buttons and that callback
    ''' refill the labels through UpdateWhatsAppWebSubscriptionSummary.
    ''' </summary>
    Private Sub BuildWhatsAppSubscriptionTab(container As Panel)
        Dim whatsHost As New Panel()
        whatsHost.Dock = DockStyle.Fill
        whatsHost.BackColor = DashSurface
        whatsHost.Padding = New Padding(0)
        whatsHost.AutoScroll = True
        container.Controls.Add(whatsHost)

        Dim pnlHeader As RoundedPanel = New RoundedPanel()
        pnlHeader.Radius = 18
        pnlHeader.StrokeColor = DashLine
        pnlHeader.Padding = New Padding(14, 10, 14, 10)
        pnlHeader.BackColor = Color.White
        whatsHost.Controls.Add(pnlHeader)

        Dim lblHeaderTitle As Label = HeaderTitle("واتساب ويب (اشتراك الأجهزة)")
        lblHeaderTitle.Dock = DockStyle.Fill
        lblHeaderTitle.TextAlign = ContentAlignment.MiddleRight
        lblHeaderTitle.Font = New Drawing.Font("Bahij TheSansArabic", 10.8F, DrawingFontStyle.Bold)
        pnlHeader.Controls.Add(lblHeaderTitle)

        Dim pnlInfo As RoundedPanel = New RoundedPanel()
        pnlInfo.Radius = 18
        pnlInfo.StrokeColor = DashLine
        pnlInfo.BackColor = Color.White
        whatsHost.Controls.Add(pnlInfo)

        Dim lblInfoTitle As Label = HeaderTitle("حالة الاشتراك")
        lblInfoTitle.AutoSize = False
        lblInfoTitle.Location = New Point(14, 6)
        lblInfoTitle.Height = 22
        lblInfoTitle.TextAlign = ContentAlignment.MiddleRight
        lblInfoTitle.Font = New Drawing.Font("Bahij TheSansArabic", 10.8F, DrawingFontStyle.Bold)
        pnlInfo.Controls.Add(lblInfoTitle)

        Dim lblDaysLeftInfo As Label = HeaderSub("")
        lblDaysLeftInfo.AutoSize = False
        lblDaysLeftInfo.Location = New Point(14, 28)
        lblDaysLeftInfo.Height = 18
        lblDaysLeftInfo.TextAlign = ContentAlignment.MiddleRight
        lblDaysLeftInfo.Font = New Drawing.Font("Bahij TheSansArabic", 10.5F, DrawingFontStyle.Regular)
        pnlInfo.Controls.Add(lblDaysLeftInfo)

        Dim lblPeriodInfo As Label = HeaderSub("")
        Dim lblDeviceInfo As Label = HeaderSub("")
        Dim lblPeriodEndInfo As Label = HeaderSub("")
        Dim lblDevicesEndInfo As Label = HeaderSub("")
        ' The four tile labels are passed to the summary routine in this order: period, device,
        ' period end, devices end.
        Dim infoLabels As Label() = New Label() {lblPeriodInfo, lblDeviceInfo, lblPeriodEndInfo, lblDevicesEndInfo}
        Dim infoTiles As Panel() = New Panel(3) {}
        For t As Integer = 0 To 3
            Dim tile As RoundedPanel = New RoundedPanel()
            tile.Radius = 14
            tile.StrokeColor = DashLine
            tile.BackColor = DashSurface
            tile.Padding = New Padding(8, 4, 8, 4)
            infoLabels(t).Dock = DockStyle.Fill
            infoLabels(t).TextAlign = ContentAlignment.MiddleRight
            infoLabels(t).AutoEllipsis = True
            infoLabels(t).Font = New Drawing.Font("Bahij TheSansArabic", 10F, DrawingFontStyle.Regular)
            tile.Controls.Add(infoLabels(t))
            pnlInfo.Controls.Add(tile)
            infoTiles(t) = tile
        Next

        Dim btnDevices As Button = New Button()
        btnDevices.Text = "إدارة الأجهزة"
        btnDevices.Size = New Size(130, 30)
        btnDevices.Top = 116
        btnDevices.FlatStyle = FlatStyle.Flat
        btnDevices.FlatAppearance.BorderSize = 0
        btnDevices.BackColor = CardEmerald
        btnDevices.ForeColor = Color.White
        btnDevices.Font = New Drawing.Font("Bahij TheSansArabic", 10F, DrawingFontStyle.Bold)
        btnDevices.Cursor = Cursors.Hand
        pnlInfo.Controls.Add(btnDevices)

        Dim btnRefresh As Button = New Button()
        btnRefresh.Text = "تحديث"
        btnRefresh.Size = New Size(90, 30)
        btnRefresh.Top = 116
        btnRefresh.FlatStyle = FlatStyle.Flat
        btnRefresh.FlatAppearance.BorderSize = 1
        btnRefresh.FlatAppearance.BorderColor = Color.FromArgb(212, 224, 237)
        btnRefresh.BackColor = Color.White
        btnRefresh.ForeColor = DashNavy
        btnRefresh.Font = New Drawing.Font("Bahij TheSansArabic", 10F, DrawingFontStyle.Bold)
        btnRefresh.Cursor = Cursors.Hand
        pnlInfo.Controls.Add(btnRefresh)

        Dim lblDeviceTitle As Label = HeaderTitle("تفعيل الاشتراك")
        Dim pnlDeviceCard As RoundedPanel = New RoundedPanel()
        pnlDeviceCard.Radius = 18
        pnlDeviceCard.StrokeColor = DashLine
        pnlDeviceCard.Padding = New Padding(14, 10, 14, 10)
        pnlDeviceCard.BackColor = Color.White
        ' These bounds are replaced by layoutWhatsApp, which places the card at top 228 with the
        ' host's full width.
        pnlDeviceCard.Top = 0
        pnlDeviceCard.Left = 0
        pnlDeviceCard.Width = Math.Max(1, whatsHost.ClientSize.Width - 16)
        pnlDeviceCard.Height = 36
        pnlDeviceCard.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        whatsHost.Controls.Add(pnlDeviceCard)

        lblDeviceTitle.Dock = DockStyle.Fill
        lblDeviceTitle.TextAlign = ContentAlignment.MiddleRight
        lblDeviceTitle.Font = New Drawing.Font("Bahij TheSansArabic", 10.8F, DrawingFontStyle.Bold)
        pnlDeviceCard.Controls.Add(lblDeviceTitle)

        ' Lays out every child from the host's current width. The tiles share the info panel's
        ' width minus 12 of padding on each side and three 6-pixel gaps, and the last tile takes
        ' the remainder. With a client width of 600 the usable width is 558, so the first three
        ' tiles are 139 wide at x 12, 157 and 302, and the last is 141 wide at 447, ending at 588.
        Dim layoutWhatsApp As Action = Sub()
                                           Dim w As Integer = Math.Max(1, whatsHost.ClientSize.Width)
                                           pnlHeader.SetBounds(0, 0, w, 50)
                                           pnlInfo.SetBounds(0, 60, w, 158)
                                           pnlDeviceCard.SetBounds(0, 228, w, 36)
                                           lblInfoTitle.Width = Math.Max(80, pnlInfo.ClientSize.Width - 28)
                                           lblDaysLeftInfo.Width = Math.Max(80, pnlInfo.ClientSize.Width - 28)
                                           Dim pad As Integer = 12
                                           Dim gap As Integer = 6
                                           ' Never below 4, so each tile is at least 1 pixel wide
                                           ' even when the panel is very narrow.
                                           Dim usable As Integer = Math.Max(4, pnlInfo.ClientSize.Width - pad * 2 - gap * 3)
                                           Dim tileW As Integer = usable \ 4
                                           Dim lastW As Integer = usable - tileW * 3
                                           infoTiles(0).SetBounds(pad, 51, tileW, 56)
                                           infoTiles(1).SetBounds(pad + tileW + gap, 51, tileW, 56)
                                           infoTiles(2).SetBounds(pad + (tileW + gap) * 2, 51, tileW, 56)
                                           infoTiles(3).SetBounds(pad + (tileW + gap) * 3, 51, lastW, 56)
                                           ' The buttons align to the right edge, with refresh to
                                           ' the left of devices. At width 600 the devices button
                                           ' sits at 456 and refresh at 358; neither goes left of
                                           ' 14.
                                           btnDevices.Left = Math.Max(14, pnlInfo.ClientSize.Width - btnDevices.Width - 14)
                                           btnRefresh.Left = Math.Max(14, btnDevices.Left - btnRefresh.Width - 8)
                                       End Sub

        AddHandler whatsHost.Resize, Sub() layoutWhatsApp()

        ' Opens the device form modally and disposes it when it closes, then reads the summary
        ' again.
        AddHandler btnDevices.Click, Sub()
                                         Using frm As New FrmWhatsAppDevice()
                                             frm.ShowDialog(Me)
                                         End Using
                                         UpdateWhatsAppWebSubscriptionSummary(lblPeriodInfo, lblDeviceInfo, lblPeriodEndInfo, lblDevicesEndInfo, lblDaysLeftInfo)
                                     End Sub

        AddHandler btnRefresh.Click, Sub() UpdateWhatsAppWebSubscriptionSummary(lblPeriodInfo, lblDeviceInfo, lblPeriodEndInfo, lblDevicesEndInfo, lblDaysLeftInfo)

        ' BeginInvoke posts the first layout and summary to the message queue, so they run after
        ' this method returns and the container has its size. It needs the form's window handle to
        ' exist. The IsDisposed check skips the work if the tab was torn down in the meantime.
        BeginInvoke(New MethodInvoker(Sub()
                                          If Not whatsHost.IsDisposed Then
                                              layoutWhatsApp()
                                              whatsHost.PerformLayout()
                                              whatsHost.Refresh()
                                              UpdateWhatsAppWebSubscriptionSummary(lblPeriodInfo, lblDeviceInfo, lblPeriodEndInfo, lblDevicesEndInfo, lblDaysLeftInfo)
                                          End If
                                      End Sub))

    End Sub


    ''' <summary>
    ''' Fills five labels from stored settings. The start line shows today's date, the end line
    ''' shows a renewal date built from the month count or from a license expiry, and the tiles show
    ''' the period and the device count. It returns without changing anything if any label is
    ''' Nothing.
    ''' </summary>
    Private Sub UpdateWhatsAppWebSubscriptionSummary(
    lblPeriodInfo As Label,
    lblDeviceInfo As Label,
    lblPeriodEndInfo As Label,
    lblDevicesEndInfo As Label,
    lblDaysLeftInfo As Label
)
        If lblPeriodInfo Is Nothing OrElse lblDeviceInfo Is Nothing OrElse
       lblPeriodEndInfo Is Nothing OrElse lblDevicesEndInfo Is Nothing Then Return

        If lblDaysLeftInfo Is Nothing Then Return

        ' Default days-left text; only the branch below replaces it.
        lblDaysLeftInfo.Text = STR_A_243b

        ' A fixed suffix is appended before splitting, so parts always has at least three entries
        ' and parts(2) exists. A setting of 3 gives 3::2::1, which yields months 3, devices 2 and
        ' store 1. A setting of 6::1::-1 yields months 6, devices 1 and store -1.
        Dim raw As String =
        GetSetting("ActiveWhatsAppWebSub", "2").ToString() &
        "::2::1"

        Dim parts() As String = raw.Split(New String() {"::"}, StringSplitOptions.None)

        Dim subMonths As String = If(parts.Length > 0, parts(0).Trim(), "")
        Dim subDevices As String = If(parts.Length > 1, parts(1).Trim(), "")
        Dim store = parts(2).Trim()
        Const daysLeftSuffix As String = "- 1"
        ' Runs only when the third field is -1. The days remaining are 30 minus the days since the
        ' stored date, floored at 0: a date 12 days ago gives 18, and one 40 days ago gives 0. A
        ' missing or unparsable date keeps the default text.
        If store = "-1" Then
            Dim storeDateStr As String = GetSetting("LastSupportLogoutDate", "")

            If Not String.IsNullOrWhiteSpace(storeDateStr) Then
                Dim storeDate As DateTime

                If DateTime.TryParse(storeDateStr, Nothing, Globalization.DateTimeStyles.AssumeLocal, storeDate) Then

                    Dim DaysLeft = CInt(DateDiff(DateInterval.Day, storeDate, DateTime.Today))
                    DaysLeft = Math.Max(0, 30 - DaysLeft)
                    lblDaysLeftInfo.Text = DaysLeft & daysLeftSuffix
                End If
            End If
        End If

        Dim monthsCount As Integer
        ' A month count that does not parse is treated as 0.
        If Not Integer.TryParse(subMonths, monthsCount) Then
            monthsCount = 0
        End If

        ' The renewal date is today plus one month fewer than the count, so 3 months gives today
        ' plus 2 months. A count of 0 lands a month before today, and the date then falls back to
        ' initialStartDate.
        Dim renewDate As DateTime = DateTime.Now.Date.AddMonths(monthsCount - 1)
        If renewDate < DateTime.Now.Date Then
            renewDate = initialStartDate
        End If

        ' ActiveLicExpires is read as seconds since the Unix epoch. When it exceeds the LicToday
        ' value by more than 2,000,000 seconds (about 23 days) and has not yet passed, its UTC
        ' date replaces the renewal date.
        Dim unixEpoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Dim nowut = DateTime.UtcNow
        Dim explutc As UInt64 = ActiveLicExpires
        If (explutc - Utf8DecToU64(GetSetting("LicToday", "0"))) > 2000000.0 AndAlso nowut < unixEpoch.AddSeconds(explutc).ToUniversalTime() Then
            renewDate = unixEpoch.AddSeconds(explutc).ToUniversalTime().Date
        End If

        ' The ar-SA culture formats dates with its own default calendar rather than the Gregorian
        ' one, and writes out the weekday and month names in full.
        Dim stagename = DateTime.Now.Date.ToString("dddd d MMMM yyyy", New Globalization.CultureInfo("ar-SA"))

        lblPeriodInfo.Text = "تاريخ بداية الإشتراك : " & stagename
        lblDeviceInfo.Text = "تاريخ نهاية الإشتراك : " &
        renewDate.ToString("dddd d MMMM yyyy", New Globalization.CultureInfo("ar-SA"))

        ' A device count that does not parse is treated as 1.
        Dim devicesCount As Integer
        If Not Integer.TryParse(subDevices, devicesCount) Then
            devicesCount = 1
        End If

        ' Chooses the period wording by month count: exactly 90 gets its own wording, counts above
        ' 90 another, 12 to 89 the one-year wording, and anything below 12, including 0, shows the
        ' count with the months word.
        Dim endPeriodLabel As String = ""
        Select Case monthsCount
            Case 90
                endPeriodLabel = "البرنامج مجاني"
            Case Else
                If monthsCount >= 90 Then
                    endPeriodLabel = "(مجاني)"

                ElseIf monthsCount >= 12 Then
                    endPeriodLabel = "لمده سنة واحدة"
                Else
                    endPeriodLabel = "لمده " & monthsCount & " شهور"
                End If
        End Select

        lblPeriodEndInfo.Text = "ينتهي الإشتراك : " & endPeriodLabel

        ' One and two devices get their own wording; every other count, including 0, shows the
        ' number followed by the plural word.
        Dim devicesText As String = devicesCount & " أجهزة"
        Select Case devicesCount
            Case 1
                devicesText = "1 جهاز"
            Case 2
                devicesText = "2 جهازين"
        End Select

        lblDevicesEndInfo.Text = "عدد الأجهزة: " & devicesText
    End Sub

End Class
