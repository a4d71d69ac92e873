' Builds the subscription screens of the main form entirely from code-created WinForms controls.
' There is a modal plan picker, a set of helpers that each return a finished Panel for the caller
' to place, and a builder that lays out a subscription summary inside a host panel. The picker
' keeps the chosen plan and duration in two captured local integers. Its click handlers change
' those integers and then run one shared refresh delegate, which recolors the cards and buttons
' and reads the total from parallel price arrays. The summary builder reads the
' dashboardSubscription* fields once and composes compact blocks into a two-column table. Card and
' container panels are passed to ApplySubscriptionRoundedPanel with a corner radius and a border
' color.
Imports System.Globalization

Partial Public Class FrmMain
    Inherits Form

#Region "Dashboard"
#End Region

    ''' <summary>
    ''' Opens a border-less modal picker with three plans and three billing durations, and shows the
    ''' total for the chosen pair. All plan data sits in parallel arrays indexed 0 to 2: names,
    ''' student ranges, the three price arrays, colors, features and icons. Every loop and handler
    ''' below assumes exactly three entries in the same order, so adding a plan means extending
    ''' every array and every 0 To 2 loop together.
    ''' </summary>
    Private Sub ShowPlatformPlansDialog()
        Using dlg As New Form()
            Dim accentBrand As Color = Color.FromArgb(12, 31, 71)
            Dim textSecondary As Color = Color.FromArgb(111, 123, 143)
            Dim planNames() As String = {"الأساسية", "الاحترافية", "المؤسسية"}
            Dim planStudents() As String = {"100–300 طالب", "301–600 طالب", "601 طالب فأكثر"}
            ' refreshSelection chooses the price array by selectedDuration (0 monthly, 1
            ' quarterly, 2 yearly) and indexes it by selectedPlan. For example, plan 1 with
            ' duration 2 reads planYearly(1) = 2689.
            Dim planMonthly() As Decimal = {199D, 249D, 299D}
            Dim planQuarterly() As Decimal = {567D, 710D, 852D}
            Dim planYearly() As Decimal = {2149D, 2689D, 3229D}
            Dim planColors() As Color = {
                Color.FromArgb(23, 101, 232),
                Color.FromArgb(11, 157, 105),
                Color.FromArgb(115, 72, 215)}
            ' Jagged array holding one feature list per plan; the feature loop reads indices 0 to
            ' 3, so each inner array needs at least four entries.
            Dim planFeatures()() As String = {
                New String() {"الحضور والانصراف", "نظام البصمة", "الاستئذان", "التقارير والإحصائيات"},
                New String() {"مميزات الباقة الأساسية", "سعة أكبر للطلاب", "حتى 10 مستخدمين", "إدارة موسعة"},
                New String() {"مميزات الباقة الاحترافية", "سعة موسعة", "التقارير والإحصائيات", "الدعم الفني"}}
            Dim icons() As String = {"◆", "★", "♛"}
            Dim durNames() As String = {"شهري", "3 أشهر", "سنوي"}

            dlg.Text = "باقات واشتراكات DRAVOVO"
            dlg.FormBorderStyle = FormBorderStyle.None
            dlg.ControlBox = False
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.ShowInTaskbar = False
            dlg.ShowIcon = False
            ' AutoScaleMode None stops font or DPI scaling, so the hard-coded pixel bounds below
            ' are used exactly as written.
            dlg.AutoScaleMode = AutoScaleMode.None
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.ClientSize = New Size(810, 510)
            dlg.BackColor = Color.FromArgb(247, 249, 253)
            ' Mirrors the form for right-to-left text. The card and bottom panels set RightToLeft
            ' back to No, so text inside them is not reversed unless a label opts back in, as the
            ' feature labels do.
            dlg.RightToLeft = RightToLeft.Yes
            dlg.RightToLeftLayout = True
            dlg.AutoScroll = False
            dlg.Font = New Font("Cairo", 8.0!)

            Dim lblTitle As New Label()
            lblTitle.Text = "باقات واشتراكات DRAVOVO"
            lblTitle.SetBounds(20, 10, 770, 34)
            lblTitle.TextAlign = ContentAlignment.MiddleCenter
            lblTitle.ForeColor = accentBrand
            lblTitle.Font = New Font("Cairo", 12.6!, FontStyle.Bold)
            dlg.Controls.Add(lblTitle)

            Dim lblSubtitle As New Label()
            lblSubtitle.Text = "اختر الباقة والمدة ثم راجع إجمالي الاشتراك"
            lblSubtitle.SetBounds(20, 43, 770, 24)
            lblSubtitle.TextAlign = ContentAlignment.MiddleCenter
            lblSubtitle.ForeColor = textSecondary
            lblSubtitle.Font = New Font("Cairo", 7.9!)
            dlg.Controls.Add(lblSubtitle)

            ' Selection state shared through closure capture by every click handler and by
            ' refreshSelection. Both values start at 0, so the dialog opens on the first plan and
            ' the first duration.
            Dim selectedPlan As Integer = 0
            Dim selectedDuration As Integer = 0
            Dim planPanels As New List(Of Panel)
            Dim selectButtons As New List(Of Button)
            Dim durationButtons As New List(Of Button)
            ' Declared as Nothing before the handlers exist so the lambdas can capture the
            ' variable. It is assigned further down, and because a lambda captures the variable
            ' rather than its current value, later clicks see the assigned delegate.
            Dim refreshSelection As Action = Nothing

            ' Left edges for the 250-pixel cards: 16+250 = 266, then a 14-pixel gap to 280;
            ' 280+250 = 530, then a 14-pixel gap to 544; 544+250 = 794, leaving 16 pixels before
            ' the 810-pixel client width.
            Dim cardLefts() As Integer = {544, 280, 16}
            For i As Integer = 0 To 2
                ' Copies the loop variable so each Click lambda keeps its own plan index. A lambda
                ' capturing i itself would see the value left after the loop (3) and would index
                ' past the arrays.
                Dim idx As Integer = i
                Dim accent As Color = planColors(idx)

                Dim pnlCard As New Panel()
                pnlCard.SetBounds(cardLefts(idx), 77, 250, 252)
                pnlCard.BackColor = Color.White
                pnlCard.RightToLeft = RightToLeft.No
                dlg.Controls.Add(pnlCard)
                ' Applies the neutral starting border; refreshSelection re-applies the helper with
                ' the plan's accent color while that card is selected.
                ApplySubscriptionRoundedPanel(pnlCard, 14, Color.FromArgb(218, 226, 236))
                ' planPanels and selectButtons are filled in plan order, so a list position equals
                ' the plan index, which refreshSelection relies on.
                planPanels.Add(pnlCard)

                Dim pnlHeader As New Panel()
                pnlHeader.SetBounds(1, 1, 248, 102)
                pnlHeader.BackColor = Color.FromArgb(247, 250, 255)
                pnlCard.Controls.Add(pnlHeader)

                Dim pnlTopAccent As New Panel()
                pnlTopAccent.SetBounds(0, 0, 248, 4)
                pnlTopAccent.BackColor = accent
                pnlHeader.Controls.Add(pnlTopAccent)

                Dim lblIcon As New Label()
                lblIcon.SetBounds(106, 12, 38, 38)
                lblIcon.Text = icons(idx)
                lblIcon.TextAlign = ContentAlignment.MiddleCenter
                lblIcon.Font = New Font("Segoe UI Symbol", 19.0!, FontStyle.Bold)
                lblIcon.ForeColor = accent
                lblIcon.BackColor = Color.White
                pnlHeader.Controls.Add(lblIcon)

                Dim lblName As New Label()
                lblName.Text = planNames(idx)
                lblName.SetBounds(12, 53, 224, 28)
                lblName.TextAlign = ContentAlignment.MiddleCenter
                lblName.Font = New Font("Cairo", 10.5!, FontStyle.Bold)
                lblName.ForeColor = accent
                pnlHeader.Controls.Add(lblName)

                Dim lblStudents As New Label()
                lblStudents.Text = planStudents(idx)
                lblStudents.SetBounds(12, 81, 224, 18)
                lblStudents.TextAlign = ContentAlignment.MiddleCenter
                lblStudents.Font = New Font("Cairo", 7.3!)
                lblStudents.ForeColor = textSecondary
                pnlHeader.Controls.Add(lblStudents)

                Dim lblPrice As New Label()
                lblPrice.Text = planMonthly(idx).ToString("N0") & " ر.س / شهر"
                lblPrice.SetBounds(12, 107, 224, 33)
                lblPrice.TextAlign = ContentAlignment.MiddleCenter
                lblPrice.Font = New Font("Cairo", 11.2!, FontStyle.Bold)
                lblPrice.ForeColor = accent
                pnlCard.Controls.Add(lblPrice)

                Dim pnlDiv As New Panel()
                pnlDiv.SetBounds(20, 145, 210, 1)
                pnlDiv.BackColor = Color.FromArgb(232, 236, 243)
                pnlCard.Controls.Add(pnlDiv)

                For j As Integer = 0 To 3
                    Dim lblFeat As New Label()
                    lblFeat.Text = "✓  " & planFeatures(idx)(j)
                    ' Rows sit 17 pixels apart from Y 152, so the fourth feature (j = 3) spans Y
                    ' 203 to 220, just above the select button at Y 223.
                    lblFeat.SetBounds(17, 152 + (j * 17), 216, 17)
                    lblFeat.TextAlign = ContentAlignment.MiddleRight
                    lblFeat.RightToLeft = RightToLeft.Yes
                    lblFeat.Font = New Font("Cairo", 7.0!)
                    lblFeat.ForeColor = accentBrand
                    pnlCard.Controls.Add(lblFeat)
                Next

                Dim btnSelectPlan As New Button()
                btnSelectPlan.Text = "اختيار الباقة"
                btnSelectPlan.SetBounds(16, 223, 218, 25)
                btnSelectPlan.BackColor = accent
                btnSelectPlan.ForeColor = Color.White
                btnSelectPlan.Font = New Font("Cairo", 7.8!, FontStyle.Bold)
                btnSelectPlan.FlatStyle = FlatStyle.Flat
                btnSelectPlan.FlatAppearance.BorderSize = 0
                btnSelectPlan.Cursor = Cursors.Hand
                pnlCard.Controls.Add(btnSelectPlan)
                selectButtons.Add(btnSelectPlan)
                ' Changes only the plan; the duration choice is kept, so switching plans re-prices
                ' the same duration.
                AddHandler btnSelectPlan.Click, Sub()
                                                    selectedPlan = idx
                                                    If refreshSelection IsNot Nothing Then refreshSelection()
                                                End Sub
            Next

            Dim pnlCombined As New Panel()
            pnlCombined.SetBounds(16, 339, 778, 116)
            pnlCombined.BackColor = Color.White
            pnlCombined.RightToLeft = RightToLeft.No
            dlg.Controls.Add(pnlCombined)
            ApplySubscriptionRoundedPanel(pnlCombined, 13, Color.FromArgb(220, 228, 238))

            Dim lblSubPrice As New Label()
            lblSubPrice.SetBounds(20, 8, 736, 26)
            lblSubPrice.TextAlign = ContentAlignment.MiddleRight
            lblSubPrice.Font = New Font("Cairo", 9.4!, FontStyle.Bold)
            pnlCombined.Controls.Add(lblSubPrice)

            ' Three 134-pixel duration buttons with 6-pixel gaps: 224+134 = 358, then the next
            ' starts at 364; 364+134 = 498, then the last starts at 504.
            Dim durationLefts() As Integer = {504, 364, 224}
            For di As Integer = 0 To 2
                Dim dIdx As Integer = di
                Dim btnDur As New Button()
                btnDur.Text = durNames(dIdx)
                btnDur.SetBounds(durationLefts(dIdx), 42, 134, 32)
                btnDur.Font = New Font("Cairo", 8.1!, FontStyle.Bold)
                btnDur.FlatStyle = FlatStyle.Flat
                btnDur.FlatAppearance.BorderSize = 1
                btnDur.Cursor = Cursors.Hand
                pnlCombined.Controls.Add(btnDur)
                durationButtons.Add(btnDur)
                ' Changes only the duration; refreshSelection then recomputes the total for the
                ' current plan.
                AddHandler btnDur.Click, Sub()
                                             selectedDuration = dIdx
                                             If refreshSelection IsNot Nothing Then refreshSelection()
                                         End Sub
            Next

            Dim lblSelectedPlanName As New Label()
            lblSelectedPlanName.SetBounds(20, 79, 325, 28)
            lblSelectedPlanName.TextAlign = ContentAlignment.MiddleLeft
            lblSelectedPlanName.Font = New Font("Cairo", 10.5!, FontStyle.Bold)
            pnlCombined.Controls.Add(lblSelectedPlanName)

            Dim lblPayNote As New Label()
            lblPayNote.Text = "الدفع بالبطاقة فقط — مدى • Visa • Mastercard"
            lblPayNote.SetBounds(359, 79, 399, 27)
            lblPayNote.TextAlign = ContentAlignment.MiddleRight
            lblPayNote.ForeColor = textSecondary
            lblPayNote.Font = New Font("Cairo", 7.6!)
            pnlCombined.Controls.Add(lblPayNote)

            Dim btnConfirm As New Button()
            btnConfirm.Text = "المتابعة للدفع"
            ' This button belongs to the dialog, not the bottom panel, and its back color is set
            ' only inside refreshSelection.
            btnConfirm.SetBounds(16, 463, 216, 36)
            btnConfirm.ForeColor = Color.White
            btnConfirm.Font = New Font("Cairo", 8.8!, FontStyle.Bold)
            btnConfirm.FlatStyle = FlatStyle.Flat
            btnConfirm.FlatAppearance.BorderSize = 0
            btnConfirm.Cursor = Cursors.Hand
            dlg.Controls.Add(btnConfirm)

            ' The window has no title bar or control box, so this button and the Escape key
            ' (through CancelButton) are the exits shown here. Closing ends ShowDialog, and the
            ' Using block then disposes the form together with its child controls.
            Dim btnBack As Button = CreateStandardScreenBackButton("btnBackPlatformPlans")
            btnBack.SetBounds(736, 460, 58, 42)
            AddHandler btnBack.Click, Sub() dlg.Close()
            dlg.Controls.Add(btnBack)
            dlg.CancelButton = btnBack

            ' Redraws all selection visuals from selectedPlan and selectedDuration. Every handler
            ' routes through this delegate, so any new visual state tied to the selection belongs
            ' here rather than in an individual handler.
            refreshSelection = Sub()
                                   For pi As Integer = 0 To 2
                                       Dim pnl As Panel = planPanels(pi)
                                       Dim isPlanSelected As Boolean = (pi = selectedPlan)
                                       Dim cardBorder As Color = If(isPlanSelected, planColors(pi), Color.FromArgb(218, 226, 236))
                                       ApplySubscriptionRoundedPanel(pnl, 14, cardBorder)

                                       ' Guard against a list shorter than the loop range, so a
                                       ' missing button is skipped instead of throwing.
                                       If selectButtons.Count > pi Then
                                           Dim sb As Button = selectButtons(pi)
                                           If isPlanSelected Then
                                               sb.BackColor = planColors(pi)
                                               sb.ForeColor = Color.White
                                           Else
                                               sb.BackColor = Color.FromArgb(248, 250, 253)
                                               sb.ForeColor = planColors(pi)
                                           End If
                                       End If
                                   Next

                                   For di2 As Integer = 0 To 2
                                       Dim db As Button = durationButtons(di2)
                                       Dim isDurSelected As Boolean = (di2 = selectedDuration)
                                       ' Duration buttons take the selected plan's color, so
                                       ' changing the plan recolors them even though the duration
                                       ' stays the same.
                                       Dim pc As Color = planColors(selectedPlan)
                                       db.BackColor = If(isDurSelected, pc, Color.White)
                                       db.ForeColor = If(isDurSelected, Color.White, pc)
                                       db.FlatAppearance.BorderColor = If(isDurSelected, pc, Color.FromArgb(220, 228, 238))
                                   Next

                                   lblSelectedPlanName.Text = planNames(selectedPlan) & " — " & durNames(selectedDuration)
                                   lblSelectedPlanName.ForeColor = planColors(selectedPlan)

                                   Dim total As Decimal
                                   ' Any selectedDuration other than 0 or 1 falls into the yearly
                                   ' branch. Example: plan 0 with duration 1 gives 567, formatted
                                   ' with "N0" in the current culture, with no decimals and with
                                   ' group separators.
                                   If selectedDuration = 0 Then
                                       total = planMonthly(selectedPlan)
                                   ElseIf selectedDuration = 1 Then
                                       total = planQuarterly(selectedPlan)
                                   Else
                                       total = planYearly(selectedPlan)
                                   End If
                                   lblSubPrice.Text = total.ToString("N0") & " ر.س"
                                   btnConfirm.BackColor = planColors(selectedPlan)
                               End Sub

            ' Shows the plan name together with the already formatted text of lblSubPrice, so the
            ' message matches what the panel displays.
            AddHandler btnConfirm.Click, Sub() MessageBox.Show(planNames(selectedPlan) & " — " & lblSubPrice.Text, "تأكيد الاشتراك", MessageBoxButtons.OK, MessageBoxIcon.Information)

            ' Must run before ShowDialog. It sets the initial borders, button colors,
            ' selected-plan label, price text and confirm color, none of which are set while the
            ' controls are built.
            refreshSelection()
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Returns a small tile with a caption above a value. The value is drawn in valueColor and cut
    ''' with an ellipsis when it is too long; the caller sets the tile's size and position.
    ''' </summary>
    Private Function CreateCompactPlatformMetric(ByVal captionText As String, ByVal valueText As String, ByVal valueColor As Color) As Panel
        Dim host As New Panel()
        host.RightToLeft = RightToLeft.No
        ApplySubscriptionRoundedPanel(host, 8, Color.FromArgb(222, 227, 234))
        host.BackColor = Color.FromArgb(249, 250, 252)

        Dim lblCaption As New Label()
        lblCaption.Text = captionText
        lblCaption.Dock = DockStyle.Top
        lblCaption.Height = 22
        lblCaption.Font = New Font("Cairo", 7.0!, FontStyle.Regular)
        lblCaption.ForeColor = Color.FromArgb(120, 128, 140)
        lblCaption.TextAlign = ContentAlignment.BottomCenter
        lblCaption.RightToLeft = RightToLeft.No

        Dim lblValue As New Label()
        lblValue.Text = valueText
        lblValue.Dock = DockStyle.Fill
        lblValue.Font = New Font("Cairo", 8.2!, FontStyle.Bold)
        lblValue.ForeColor = valueColor
        lblValue.TextAlign = ContentAlignment.MiddleCenter
        lblValue.RightToLeft = RightToLeft.No
        lblValue.AutoEllipsis = True

        host.Controls.Add(lblValue)
        host.Controls.Add(lblCaption)
        ' Docking runs from the back of the z-order to the front. Keeping the Fill label frontmost
        ' makes it dock last, so it takes only the space left below the 22-pixel caption.
        ' BringToFront guarantees this whatever the order of the Add calls.
        lblValue.BringToFront()
        Return host
    End Function

    ''' <summary>
    ''' Returns a usage tile with a caption, an "actual / max" text and a 4-pixel bar whose filled
    ''' part is proportional to actual over max.
    ''' </summary>
    Private Function CreateCompactPlatformUsage(ByVal captionText As String, ByVal actualValue As Integer, ByVal maxValue As Integer, ByVal barColor As Color) As Panel
        Dim containerPanel As New Panel()
        containerPanel.RightToLeft = RightToLeft.No
        ApplySubscriptionRoundedPanel(containerPanel, 8, Color.FromArgb(225, 229, 235))
        containerPanel.BackColor = Color.White

        Dim headerLabel As New Label()
        headerLabel.Text = captionText
        headerLabel.SetBounds(8, 3, 100, 19)
        headerLabel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        headerLabel.Font = New Font("Cairo", 7.0!, FontStyle.Regular)
        headerLabel.ForeColor = Color.FromArgb(105, 115, 128)
        headerLabel.TextAlign = ContentAlignment.MiddleRight
        headerLabel.RightToLeft = RightToLeft.No

        Dim valueLabel As New Label()
        ' Formats with the invariant culture, so the digits and the absence of group separators do
        ' not depend on user settings; 1500 and 2000 appear as "1500 / 2000".
        valueLabel.Text = actualValue.ToString(CultureInfo.InvariantCulture) & " / " & maxValue.ToString(CultureInfo.InvariantCulture)
        valueLabel.SetBounds(8, 20, 100, 23)
        valueLabel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        valueLabel.Font = New Font("Cairo", 8.8!, FontStyle.Bold)
        valueLabel.ForeColor = Color.FromArgb(8, 31, 78)
        valueLabel.TextAlign = ContentAlignment.MiddleRight
        valueLabel.RightToLeft = RightToLeft.No

        Dim progressTrack As New Panel()
        ' The Right anchor stretches the track with the container, and the fill width is computed
        ' from the track's width.
        progressTrack.SetBounds(8, 47, 100, 4)
        progressTrack.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        progressTrack.BackColor = Color.FromArgb(232, 236, 242)

        Dim progressFill As New Panel()
        progressFill.Left = 0
        progressFill.Top = 0
        progressFill.Height = 4
        progressFill.BackColor = barColor
        progressTrack.Controls.Add(progressFill)

        ' Recomputes the fill on each container resize. For example, a 100-pixel track with actual
        ' 150 and max 300 gives CInt(100 * 0.5) = 50. The VB / operator yields a Double, so small
        ' ratios are not truncated to zero. A max of 0 leaves the fill at width 0 instead of
        ' dividing by zero. An actual above max gives a fill wider than the track, and the track
        ' clips it.
        AddHandler containerPanel.Resize, Sub()
                                              Dim trackWidth As Integer = progressTrack.Width
                                              Dim fillWidth As Integer = 0
                                              If maxValue > 0 Then
                                                  fillWidth = CInt(trackWidth * (actualValue / maxValue))
                                              End If
                                              progressFill.Width = fillWidth
                                          End Sub

        containerPanel.Controls.Add(headerLabel)
        containerPanel.Controls.Add(valueLabel)
        containerPanel.Controls.Add(progressTrack)
        Return containerPanel
    End Function

    ''' <summary>
    ''' Fills host with a two-column subscription view: plan, status, remaining duration and usage
    ''' in one column, and a payment box in the other. Does nothing when host is Nothing. The
    ''' dashboard fields are read once, so later changes to them do not update these controls.
    ''' </summary>
    Private Sub BuildPlatformSubscriptionTabLegacy(ByVal host As Panel)
        If host Is Nothing Then Return
        ' Uses fallback texts when dashboardSubscriptionAvailable is False; statusText also feeds
        ' the duration block below.
        Dim planName As String = If(dashboardSubscriptionAvailable, dashboardSubscriptionPlan, "غير متوفر")
        Dim statusText As String = If(dashboardSubscriptionAvailable, dashboardSubscriptionStatus, "تعذر قراءة حالة الاشتراك")
        ' Starts the counts at zero, then passes them with dashboardSubscriptionLimits to
        ' ParseSubscriptionLimits. Whatever values they hold afterwards feed the two usage blocks.
        Dim usedStudents As Integer = 0
        Dim maxStudents As Integer = 0
        Dim usedUsers As Integer = 0
        Dim maxUsers As Integer = 0
        ParseSubscriptionLimits(dashboardSubscriptionLimits, usedStudents, maxStudents, usedUsers, maxUsers)

        Dim contentLayout As New TableLayoutPanel()
        contentLayout.Dock = DockStyle.Fill
        contentLayout.ColumnCount = 2
        contentLayout.RowCount = 1
        ' With RightToLeft set, the table orders its columns from the right, so column 0 (61
        ' percent) sits on the right side.
        contentLayout.RightToLeft = RightToLeft.Yes
        contentLayout.BackColor = Color.Transparent
        contentLayout.Padding = New Padding(0, 6, 0, 6)
        contentLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 61.0F))
        contentLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 39.0F))

        Dim leftPanel As New Panel()
        leftPanel.Dock = DockStyle.Fill
        leftPanel.Margin = New Padding(6, 0, 8, 0)
        leftPanel.BackColor = Color.White
        leftPanel.BorderStyle = BorderStyle.None
        leftPanel.RightToLeft = RightToLeft.No
        ApplySubscriptionRoundedPanel(leftPanel, 14, Color.FromArgb(180, 185, 193))

        Dim subscriptionTitle As New Label()
        subscriptionTitle.Text = "اشتراك المنصة"
        subscriptionTitle.Font = New Font("Cairo", 13.0F, FontStyle.Bold)
        subscriptionTitle.ForeColor = Color.FromArgb(8, 31, 78)
        subscriptionTitle.TextAlign = ContentAlignment.MiddleRight
        subscriptionTitle.RightToLeft = RightToLeft.No
        ' The width comes from leftPanel's size at creation, before docking resizes it. Left 25
        ' plus width minus 55 leaves a 30-pixel right gap, which the Right anchor then preserves
        ' as the panel grows.
        subscriptionTitle.SetBounds(25, 14, leftPanel.Width - 55, 34)
        subscriptionTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        leftPanel.Controls.Add(subscriptionTitle)

        Dim subscriptionHint As New Label()
        subscriptionHint.Text = "ملخص الاشتراك الحالي"
        subscriptionHint.Font = New Font("Cairo", 8.0F, FontStyle.Regular)
        subscriptionHint.ForeColor = Color.FromArgb(125, 135, 150)
        subscriptionHint.TextAlign = ContentAlignment.MiddleRight
        subscriptionHint.RightToLeft = RightToLeft.No
        subscriptionHint.SetBounds(25, 47, leftPanel.Width - 55, 22)
        subscriptionHint.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        leftPanel.Controls.Add(subscriptionHint)

        Dim topDivider As New Panel()
        topDivider.Left = 25
        topDivider.Top = 78
        topDivider.Width = leftPanel.Width - 55
        topDivider.Height = 1
        topDivider.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        topDivider.BackColor = Color.FromArgb(232, 236, 242)
        leftPanel.Controls.Add(topDivider)

        Dim summaryGrid As New TableLayoutPanel()
        summaryGrid.Left = 20
        summaryGrid.Top = 88
        ' Left 20 with width minus 45 leaves a 25-pixel right gap, which the anchor keeps.
        summaryGrid.Width = leftPanel.Width - 45
        summaryGrid.Height = 78
        summaryGrid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        summaryGrid.ColumnCount = 3
        summaryGrid.RowCount = 1
        summaryGrid.RightToLeft = RightToLeft.Yes
        summaryGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30.0F))
        summaryGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45.0F))
        summaryGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        summaryGrid.Controls.Add(CreateSubscriptionCompactBlock("الباقة", planName, Color.FromArgb(0, 150, 90)), 0, 0)
        summaryGrid.Controls.Add(CreateSubscriptionCompactBlock("الحالة", statusText, dashboardSubscriptionStatusColor), 1, 0)
        ' Derives the duration value from statusText through ExtractRemainingDaysOnly, so it works
        ' on the fallback text when the subscription is unavailable.
        summaryGrid.Controls.Add(CreateSubscriptionCompactBlock("المدة", ExtractRemainingDaysOnly(statusText), Color.FromArgb(8, 31, 78)), 2, 0)
        leftPanel.Controls.Add(summaryGrid)

        Dim usageDivider As New Panel()
        usageDivider.Left = 25
        usageDivider.Top = 166
        usageDivider.Width = leftPanel.Width - 55
        usageDivider.Height = 1
        usageDivider.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        usageDivider.BackColor = Color.FromArgb(232, 236, 242)
        leftPanel.Controls.Add(usageDivider)

        Dim usageTitle As New Label()
        usageTitle.Text = "الاستخدام"
        usageTitle.Font = New Font("Cairo", 9.5F, FontStyle.Bold)
        usageTitle.ForeColor = Color.FromArgb(8, 31, 78)
        usageTitle.TextAlign = ContentAlignment.MiddleRight
        usageTitle.RightToLeft = RightToLeft.No
        usageTitle.SetBounds(25, 162, leftPanel.Width - 55, 28)
        usageTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        leftPanel.Controls.Add(usageTitle)

        Dim usageGrid As New TableLayoutPanel()
        usageGrid.Left = 20
        usageGrid.Top = 188
        usageGrid.Width = leftPanel.Width - 45
        usageGrid.Height = 72
        usageGrid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        usageGrid.ColumnCount = 2
        usageGrid.RowCount = 1
        usageGrid.RightToLeft = RightToLeft.Yes
        usageGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        usageGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        ' These tiles come from CreateSubscriptionUsageBlock. Their margins are mirror images (6/8
        ' and 8/6), so the outer edges of the two tiles match.
        Dim studentsUsage As Panel = CreateSubscriptionUsageBlock("الطلاب", usedStudents, maxStudents, Color.FromArgb(97, 57, 190))
        Dim usersUsage As Panel = CreateSubscriptionUsageBlock("المستخدمون", usedUsers, maxUsers, Color.FromArgb(245, 124, 0))
        studentsUsage.Margin = New Padding(6, 0, 8, 0)
        usersUsage.Margin = New Padding(8, 0, 6, 0)
        usageGrid.Controls.Add(studentsUsage, 0, 0)
        usageGrid.Controls.Add(usersUsage, 1, 0)
        leftPanel.Controls.Add(usageGrid)

        Dim paymentPanel As New Panel()
        paymentPanel.Dock = DockStyle.Fill
        paymentPanel.Margin = New Padding(8, 0, 6, 0)
        paymentPanel.BackColor = Color.White
        paymentPanel.BorderStyle = BorderStyle.None
        paymentPanel.RightToLeft = RightToLeft.No
        ' The payment column gets a blue border, while the summary column uses a grey one.
        ApplySubscriptionRoundedPanel(paymentPanel, 14, Color.FromArgb(35, 120, 235))

        Dim paymentTitle As New Label()
        paymentTitle.Text = "طرق الدفع"
        paymentTitle.Font = New Font("Cairo", 13.0F, FontStyle.Bold)
        paymentTitle.ForeColor = Color.FromArgb(8, 31, 78)
        paymentTitle.TextAlign = ContentAlignment.MiddleRight
        paymentTitle.RightToLeft = RightToLeft.No
        paymentTitle.SetBounds(22, 18, paymentPanel.Width - 44, 36)
        paymentTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        paymentPanel.Controls.Add(paymentTitle)

        Dim paymentOptions As New Panel()
        paymentOptions.Left = 22
        paymentOptions.Top = 78
        paymentOptions.Width = paymentPanel.Width - 44
        paymentOptions.Height = 150
        paymentOptions.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        paymentOptions.BackColor = Color.FromArgb(245, 249, 255)
        paymentOptions.BorderStyle = BorderStyle.None
        ApplySubscriptionRoundedPanel(paymentOptions, 12, Color.FromArgb(160, 200, 250))
        paymentPanel.Controls.Add(paymentOptions)

        Dim paymentMainLabel As New Label()
        paymentMainLabel.Text = "الدفع غير متوفر حالياً"
        paymentMainLabel.Dock = DockStyle.Top
        paymentMainLabel.Height = 58
        paymentMainLabel.Padding = New Padding(10, 15, 10, 0)
        paymentMainLabel.Font = New Font("Cairo", 10.5F, FontStyle.Bold)
        paymentMainLabel.ForeColor = Color.FromArgb(8, 31, 78)
        paymentMainLabel.TextAlign = ContentAlignment.MiddleCenter
        paymentMainLabel.RightToLeft = RightToLeft.No
        paymentOptions.Controls.Add(paymentMainLabel)

        Dim paymentNoteLabel As New Label()
        paymentNoteLabel.Text = "سيتم ربط الدفع لاحقاً بمتجر سلة أو زد حسب ما نعتمد."
        paymentNoteLabel.Dock = DockStyle.Fill
        paymentNoteLabel.Padding = New Padding(18, 5, 18, 15)
        paymentNoteLabel.Font = New Font("Cairo", 8.5F, FontStyle.Regular)
        paymentNoteLabel.ForeColor = Color.FromArgb(90, 105, 125)
        paymentNoteLabel.TextAlign = ContentAlignment.TopCenter
        paymentNoteLabel.RightToLeft = RightToLeft.No
        paymentOptions.Controls.Add(paymentNoteLabel)

        ' Each panel goes into row 0 of its column, and the table is attached to host only after
        ' all its content is built.
        contentLayout.Controls.Add(leftPanel, 0, 0)
        contentLayout.Controls.Add(paymentPanel, 1, 0)
        host.Controls.Add(contentLayout)
    End Sub

    ''' <summary>
    ''' Returns a cell-filling block with a caption docked at the top (24 pixels) and a value label
    ''' placed below it at Y 27. The value label's width is the block's width at creation minus 4,
    ''' giving 2-pixel side margins that the Left and Right anchors keep as the cell resizes.
    ''' </summary>
    Private Function CreateSubscriptionCompactBlock(ByVal captionText As String, ByVal valueText As String, ByVal valueColor As Color) As Panel
        Dim blockPanel As New Panel()
        blockPanel.Dock = DockStyle.Fill
        blockPanel.BackColor = Color.White

        Dim captionLabel As New Label()
        captionLabel.Text = captionText
        captionLabel.Dock = DockStyle.Top
        captionLabel.Height = 24
        captionLabel.Font = New Font("Cairo", 8.0F, FontStyle.Regular)
        captionLabel.ForeColor = Color.FromArgb(125, 135, 150)
        captionLabel.TextAlign = ContentAlignment.MiddleCenter
        captionLabel.RightToLeft = RightToLeft.No

        Dim valueLabel As New Label()
        valueLabel.Text = valueText
        valueLabel.Dock = DockStyle.None
        valueLabel.Left = 2
        valueLabel.Top = 27
        valueLabel.Width = blockPanel.Width - 4
        valueLabel.Height = 27
        valueLabel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Picks the font size by exact caption text: the block captioned as status gets 8.4pt and
        ' every other block gets 9.5pt, so renaming that caption changes its font.
        valueLabel.Font = New Font("Cairo", If(captionText = "الحالة", 8.4F, 9.5F), FontStyle.Bold)
        valueLabel.ForeColor = valueColor
        valueLabel.TextAlign = ContentAlignment.MiddleCenter
        valueLabel.RightToLeft = RightToLeft.No
        valueLabel.AutoEllipsis = True
        valueLabel.UseCompatibleTextRendering = False
        blockPanel.Controls.Add(valueLabel)
        blockPanel.Controls.Add(captionLabel)
        Return blockPanel
    End Function

End Class
