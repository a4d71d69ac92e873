' Builds a borderless right-to-left page of four clickable action cards, drawing the cards with
' custom GDI+ painting. On load the form styles itself, and BuildPage replaces its controls with a
' header panel and a card area. Each card comes from CreateActionCard, and AddClickHandlerToCard
' wires it so a click shows a message box with the card's title. Inside the header, the card area
' and each card, lambdas compute positions from the current client size and rerun on every Resize,
' measuring from the right edge because RightToLeftLayout is off. CreateRoundedPath supplies the
' rounded outlines for card surfaces, shadows and badges.
Imports System.Drawing.Drawing2D

Public Class FrmStudentActions
    Private mainHost As Panel

    Public Sub SetMainHost(host As Panel)
        mainHost = host
    End Sub

    ''' <summary>
    ''' The form styling runs before BuildPage, so the controls it creates inherit the form's
    ''' RightToLeft setting and back colour.
    ''' </summary>
    Private Sub FrmStudentActions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        BackColor = Color.FromArgb(247, 249, 252)
        ' RightToLeft reverses text and alignment but not child coordinates while
        ' RightToLeftLayout stays False. That is why the layout lambdas below compute Left values
        ' from the right edge by hand.
        RightToLeft = RightToLeft.Yes
        RightToLeftLayout = False
        DoubleBuffered = True

        BuildPage()
    End Sub

    Private Sub BuildPage()
        ' Clearing first means a second call replaces the page instead of stacking a duplicate set
        ' of panels.
        Controls.Clear()

        Dim pageRoot As New Panel()
        pageRoot.Dock = DockStyle.Fill
        pageRoot.BackColor = Color.FromArgb(247, 249, 252)
        pageRoot.Padding = New Padding(34, 26, 34, 24)
        Controls.Add(pageRoot)

        Dim hero As New Panel()
        hero.Dock = DockStyle.Top
        hero.Height = 112
        hero.BackColor = Color.Transparent
        pageRoot.Controls.Add(hero)

        ' The accent bar is drawn from the panel's current ClientSize, 7 pixels in from the right
        ' edge, so it has to be repainted whenever the width changes.
        AddHandler hero.Paint, Sub(s, e)
                                   e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                                   Using accentPen As New Pen(Color.FromArgb(0, 166, 118), 4)
                                       accentPen.StartCap = LineCap.Round
                                       accentPen.EndCap = LineCap.Round
                                       e.Graphics.DrawLine(accentPen, hero.ClientSize.Width - 7, 18, hero.ClientSize.Width - 7, 91)
                                   End Using
                               End Sub

        Dim heroTitle As New Label()
        heroTitle.Text = "إجراءات الطالب"
        heroTitle.Font = New Font("Cairo", 19, FontStyle.Bold)
        heroTitle.ForeColor = Color.FromArgb(28, 42, 65)
        heroTitle.AutoSize = True
        heroTitle.RightToLeft = RightToLeft.Yes
        hero.Controls.Add(heroTitle)

        Dim heroDescription As New Label()
        heroDescription.Text = "إدارة التعريف والتحويل والإنذارات واستدعاءات أولياء الأمور"
        heroDescription.Font = New Font("Cairo", 9.5F, FontStyle.Regular)
        heroDescription.ForeColor = Color.FromArgb(135, 145, 160)
        heroDescription.AutoSize = True
        heroDescription.RightToLeft = RightToLeft.Yes
        hero.Controls.Add(heroDescription)

        ' Both labels are AutoSize, so their Width already reflects the text and font set above.
        ' That lets them be right-aligned 30 pixels from the panel's right edge.
        Dim positionHero As Action =
            Sub()
                heroTitle.Left = hero.ClientSize.Width - heroTitle.Width - 30
                heroTitle.Top = 18

                heroDescription.Left = hero.ClientSize.Width - heroDescription.Width - 30
                heroDescription.Top = 61

                ' A Panel does not repaint its whole surface on resize by default, so without this
                ' the accent bar would stay at its old x position.
                hero.Invalidate()
            End Sub

        AddHandler hero.Resize, Sub(s, e) positionHero()
        positionHero()

        Dim cardsHost As New Panel()
        cardsHost.Dock = DockStyle.Fill
        cardsHost.BackColor = Color.Transparent
        pageRoot.Controls.Add(cardsHost)
        ' Docking is resolved from the back of the z-order to the front. Bringing the Fill panel
        ' to the front makes it dock last, so it takes only the space left below the 112-pixel
        ' header.
        cardsHost.BringToFront()

        ' The last argument is the short text shown in the card's tinted badge. The colour drives
        ' the accent bar, the badge tint and the arrow.
        Dim referralCard = CreateActionCard(
            "تعريف طالب",
            "إنشاء خطاب تعريف رسمي ببيانات الطالب",
            Color.FromArgb(47, 139, 232),
            "تعريف")

        Dim transferCard = CreateActionCard(
            "تحويل إلى المرشد",
            "تحويل الطالب للمرشد الطلابي مع السبب والملاحظات",
            Color.FromArgb(0, 161, 126),
            "تحويل")

        Dim warningCard = CreateActionCard(
            "إنذار طالب",
            "إصدار إنذار بسبب الغياب أو التأخر",
            Color.FromArgb(224, 67, 73),
            "إنذار")

        Dim callParentCard = CreateActionCard(
            "استدعاء ولي الأمر",
            "إنشاء استدعاء رسمي للطباعة أو الإرسال",
            Color.FromArgb(239, 132, 30),
            "استدعاء")

        cardsHost.Controls.Add(referralCard)
        cardsHost.Controls.Add(transferCard)
        cardsHost.Controls.Add(warningCard)
        cardsHost.Controls.Add(callParentCard)

        Dim positionCards As Action =
            Sub()
                Dim clientWidth As Integer = cardsHost.ClientSize.Width
                Dim gap As Integer = 22
                Dim textGap As Integer = 20
                Dim horizontalPadding As Integer = 26
                ' Two columns share the width left after 26 pixels of padding on each side and one
                ' 22-pixel gap. For example, a width of 900 gives (900-52-22)/2 = 413, which the
                ' Min below lowers to 410.
                Dim cardWidth As Integer = CInt((clientWidth - (horizontalPadding * 2) - gap) / 2)
                cardWidth = Math.Min(cardWidth, 410)
                ' The Max runs after the Min, so below a client width of about 674 every card
                ' stays 300 wide. In that case the pair no longer fits between the paddings.
                cardWidth = Math.Max(cardWidth, 300)
                Dim cardHeight As Integer = 150

                Dim totalCardsWidth As Integer = (cardWidth * 2) + gap
                ' This centres the pair but never starts it left of the padding. At width 900 with
                ' 410-wide cards the total is 842, so groupLeft = 29 and the right column starts
                ' at 461. At width 500 the centring value is -61, so it starts at 26 and the right
                ' column reaches past the client edge.
                Dim groupLeft As Integer = Math.Max(horizontalPadding, CInt((clientWidth - totalCardsWidth) / 2))
                Dim rightColumnX As Integer = groupLeft + cardWidth + gap
                Dim leftColumnX As Integer = groupLeft

                Dim firstRowY As Integer = 34
                ' The rows are 34 and 34+150+20 = 204 pixels from the top, so both rows span 354
                ' pixels in height.
                Dim secondRowY As Integer = firstRowY + cardHeight + textGap

                ' The first card in reading order goes in the right column to match right-to-left
                ' reading. The second card goes in the left column, and the second row repeats the
                ' pattern.
                referralCard.SetBounds(rightColumnX, firstRowY, cardWidth, cardHeight)
                transferCard.SetBounds(leftColumnX, firstRowY, cardWidth, cardHeight)
                warningCard.SetBounds(rightColumnX, secondRowY, cardWidth, cardHeight)
                callParentCard.SetBounds(leftColumnX, secondRowY, cardWidth, cardHeight)
            End Sub

        AddHandler cardsHost.Resize, Sub(s, e) positionCards()
        positionCards()

        ' Each message box shows the same title string the card displays.
        AddClickHandlerToCard(referralCard, Sub()
                                                MessageBox.Show("تعريف طالب", "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            End Sub)
        AddClickHandlerToCard(transferCard, Sub()
                                                MessageBox.Show("تحويل إلى المرشد", "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            End Sub)
        AddClickHandlerToCard(warningCard, Sub()
                                               MessageBox.Show("إنذار طالب", "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                           End Sub)
        AddClickHandlerToCard(callParentCard, Sub()
                                                  MessageBox.Show("استدعاء ولي الأمر", "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                              End Sub)
    End Sub

    ''' <summary>
    ''' Returns an unsized panel whose children reposition themselves on every Resize. The caller
    ''' sets the real bounds later through SetBounds, and that Resize event relaying the card.
    ''' </summary>
    Private Function CreateActionCard(titleText As String, descriptionText As String, accentColor As Color, badgeText As String) As Panel
        Dim card As New Panel()
        card.BackColor = Color.Transparent
        card.Cursor = Cursors.Hand
        ' The card turns mirroring off so that the explicit Left values set in positionInsideCard
        ' hold. The labels keep right alignment through TextAlign instead.
        card.RightToLeft = RightToLeft.No

        AddHandler card.Paint, Sub(s, e)
                                   Dim panel = DirectCast(s, Panel)
                                   e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

                                   ' The shadow and the card surface share the same size and
                                   ' differ only in origin, (5,7) against (3,3). The translucent
                                   ' shadow therefore shows 2 pixels to the right and 4 pixels
                                   ' below the white surface.
                                   Dim shadowRect As New Rectangle(5, 7, panel.ClientSize.Width - 11, panel.ClientSize.Height - 12)
                                   Using shadowPath = CreateRoundedPath(shadowRect, 14)
                                       Using shadowBrush As New SolidBrush(Color.FromArgb(16, 35, 55, 80))
                                           e.Graphics.FillPath(shadowBrush, shadowPath)
                                       End Using
                                   End Using

                                   ' Subtracting 11 and 12 leaves room for that shadow offset
                                   ' inside the client area. A 410×150 card gets a surface
                                   ' rectangle of 399×138.
                                   Dim cardRect As New Rectangle(3, 3, panel.ClientSize.Width - 11, panel.ClientSize.Height - 12)
                                   Using cardPath = CreateRoundedPath(cardRect, 14)
                                       Using surfaceBrush As New SolidBrush(Color.White)
                                           e.Graphics.FillPath(surfaceBrush, cardPath)
                                       End Using

                                       Using borderPen As New Pen(Color.FromArgb(226, 231, 237), 1)
                                           e.Graphics.DrawPath(borderPen, cardPath)
                                       End Using
                                   End Using

                                   ' The coloured bar runs 12 pixels in from the right edge and
                                   ' sits inside the surface, which ends at width-8. Its length is
                                   ' inset 22 pixels from the top and 25 from the bottom.
                                   Using accentPen As New Pen(accentColor, 4)
                                       accentPen.StartCap = LineCap.Round
                                       accentPen.EndCap = LineCap.Round
                                       e.Graphics.DrawLine(accentPen, panel.ClientSize.Width - 12, 22, panel.ClientSize.Width - 12, panel.ClientSize.Height - 25)
                                   End Using
                               End Sub

        Dim iconBadge As New Panel()
        iconBadge.Size = New Size(68, 56)
        iconBadge.BackColor = Color.Transparent
        AddHandler iconBadge.Paint, Sub(s, e)
                                        Dim panel = DirectCast(s, Panel)
                                        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

                                        Dim badgeRect As New Rectangle(1, 1, panel.Width - 3, panel.Height - 3)
                                        Using badgePath = CreateRoundedPath(badgeRect, 12)
                                            ' An alpha of 20 turns the card's accent colour into a
                                            ' pale tint behind the badge text. The arrow chip uses
                                            ' the same idea with an alpha of 18.
                                            Using badgeBrush As New SolidBrush(Color.FromArgb(20, accentColor))
                                                e.Graphics.FillPath(badgeBrush, badgePath)
                                            End Using
                                        End Using
                                    End Sub

        Dim badgeLabel As New Label()
        badgeLabel.Dock = DockStyle.Fill
        badgeLabel.Text = badgeText
        badgeLabel.Font = New Font("Cairo", 8, FontStyle.Bold)
        badgeLabel.ForeColor = accentColor
        badgeLabel.TextAlign = ContentAlignment.MiddleCenter
        badgeLabel.BackColor = Color.Transparent
        iconBadge.Controls.Add(badgeLabel)

        Dim titleLabel As New Label()
        titleLabel.Text = titleText
        titleLabel.Font = New Font("Cairo", 12.5F, FontStyle.Bold)
        titleLabel.ForeColor = Color.FromArgb(29, 43, 66)
        titleLabel.AutoSize = False
        titleLabel.TextAlign = ContentAlignment.MiddleRight
        titleLabel.RightToLeft = RightToLeft.No

        Dim descriptionLabel As New Label()
        descriptionLabel.Text = descriptionText
        descriptionLabel.Font = New Font("Cairo", 8.3F, FontStyle.Regular)
        descriptionLabel.ForeColor = Color.FromArgb(125, 137, 153)
        descriptionLabel.AutoSize = False
        descriptionLabel.TextAlign = ContentAlignment.TopRight
        descriptionLabel.RightToLeft = RightToLeft.No

        Dim arrowCircle As New Panel()
        arrowCircle.Size = New Size(38, 34)
        arrowCircle.BackColor = Color.Transparent
        AddHandler arrowCircle.Paint, Sub(s, e)
                                          Dim panel = DirectCast(s, Panel)
                                          e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

                                          Dim chipRect As New Rectangle(1, 1, panel.Width - 3, panel.Height - 3)
                                          Using chipPath = CreateRoundedPath(chipRect, 8)
                                              Using chipBrush As New SolidBrush(Color.FromArgb(18, accentColor))
                                                  e.Graphics.FillPath(chipBrush, chipPath)
                                              End Using
                                          End Using
                                      End Sub

        Dim arrowLabel As New Label()
        arrowLabel.Dock = DockStyle.Fill
        arrowLabel.Text = "←"
        arrowLabel.Font = New Font("Arial", 13, FontStyle.Bold)
        arrowLabel.ForeColor = accentColor
        arrowLabel.TextAlign = ContentAlignment.MiddleCenter
        arrowLabel.BackColor = Color.Transparent
        arrowLabel.Padding = New Padding(0, 0, 0, 2)
        arrowCircle.Controls.Add(arrowLabel)

        card.Controls.Add(iconBadge)
        card.Controls.Add(titleLabel)
        card.Controls.Add(descriptionLabel)
        card.Controls.Add(arrowCircle)

        ' The badge is pinned 30 pixels from the right. Title, description and arrow start 28
        ' pixels from the left, and the text fills the space between them.
        Dim positionInsideCard As Action =
            Sub()
                Dim rightMargin As Integer = 30
                Dim arrowMargin As Integer = 28
                Dim textGap As Integer = 18

                iconBadge.Left = card.ClientSize.Width - rightMargin - iconBadge.Width
                iconBadge.Top = 25

                ' For a 410-wide card, the badge Left is 410-30-68 = 312 and the text width is
                ' 312-18-28 = 266. Cards narrower than 284 pixels hit the 140 floor, and the text
                ' then runs under the badge.
                Dim textWidth As Integer = iconBadge.Left - textGap - arrowMargin
                If textWidth < 140 Then
                    textWidth = 140
                End If

                titleLabel.Left = arrowMargin
                titleLabel.Top = 23
                titleLabel.Width = textWidth
                titleLabel.Height = 34

                descriptionLabel.Left = arrowMargin
                descriptionLabel.Top = 61
                descriptionLabel.Width = textWidth
                descriptionLabel.Height = 48

                arrowCircle.Left = arrowMargin
                arrowCircle.Top = card.ClientSize.Height - arrowCircle.Height - 17

                ' These calls fix a definite stacking order among the card's children, leaving the
                ' arrow chip topmost.
                iconBadge.BringToFront()
                titleLabel.BringToFront()
                descriptionLabel.BringToFront()
                arrowCircle.BringToFront()

                ' Passing True also invalidates the child panels, so the badge and arrow chip
                ' repaint their tinted shapes after the move.
                card.Invalidate(True)
            End Sub

        AddHandler card.Resize, Sub(s, e) positionInsideCard()
        positionInsideCard()

        Return card
    End Function

    ''' <summary>
    ''' Panels and labels each raise Click only for themselves, so the action is attached to the
    ''' card and, through recursion, to its nested children. That way a click anywhere on the card,
    ''' including on a label, runs the action.
    ''' </summary>
    Private Sub AddClickHandlerToCard(card As Control, action As Action)
        AddHandler card.Click, Sub()
                                   action()
                               End Sub

        For Each child As Control In card.Controls
            AddHandler child.Click, Sub()
                                        action()
                                    End Sub

            ' The badge and arrow chip each hold a docked label, so one level of children is not
            ' enough to reach every clickable surface.
            If child.HasChildren Then
                AddClickHandlerToCard(child, action)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a rounded rectangle from four corner arcs. The caller owns the returned path, which
    ''' is why every call site wraps it in Using.
    ''' </summary>
    Private Function CreateRoundedPath(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()

        ' Layout can make a rectangle zero or negative, for example on a tiny card. An empty path
        ' fills nothing instead of adding arcs with invalid sizes.
        If rect.Width <= 0 OrElse rect.Height <= 0 Then
            Return path
        End If

        ' The corner diameter is clamped to the shorter side so the arcs never overlap. With
        ' radius 14 on a 399×138 rectangle it is 28, while on a 10-pixel-high rectangle it would
        ' be 10.
        Dim diameter As Integer = Math.Min(radius * 2, Math.Min(rect.Width, rect.Height))
        ' The arcs go clockwise from the top-left corner, at start angles 180, 270, 0 and 90.
        ' CloseFigure then joins the last arc back to the first, so the straight edges come out as
        ' connecting lines.
        path.AddArc(rect.X, rect.Y, diameter, diameter, 180, 90)
        path.AddArc(rect.Right - diameter, rect.Y, diameter, diameter, 270, 90)
        path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90)
        path.AddArc(rect.X, rect.Bottom - diameter, diameter, diameter, 90, 90)
        path.CloseFigure()
        Return path
    End Function
End Class
