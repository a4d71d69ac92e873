' Builds the SMS page of the subscription area and provides helpers that turn subscription status
' text into numbers or short strings. BuildSmsSubscriptionTab assembles a header, two action cards
' and a note through the CreateCompact* helpers, then positions them from mainRoot's width on
' every resize. BuildSmsSubscriptionTabLegacy builds a similar page with fixed bounds and a
' two-column TableLayoutPanel. CreateSubscriptionUsageBlock draws a caption, an "actual of max"
' value and a proportional bar. ParseSubscriptionLimits and ExtractRemainingDaysOnly pull counts
' and a remaining-days phrase out of Arabic status text with regular expressions, falling back to
' zeros or cleaned text when nothing matches.
Imports System.Text.RegularExpressions

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Returns a fill-docked block that shows a caption, an "actual of max" value and a bar whose
    ''' filled width is actualValue/maxValue of the track's width, capped at the full track.
    ''' </summary>
    Private Function CreateSubscriptionUsageBlock(captionText As String,
                                                  actualValue As Integer,
                                                  maxValue As Integer,
                                                  barColor As Color) As Panel

        ' Copied into locals so the Resize lambda below captures these values.
        Dim actualCount As Integer = actualValue
        Dim maxCount As Integer = maxValue

        ' The block has no parent yet, so its size here is the Panel default, not the size it will
        ' have once docked.
        Dim root As New Panel With {
        .Dock = DockStyle.Fill,
        .BackColor = Color.White
    }

        Dim lblCaption As New Label
        With lblCaption
            .Text = captionText
            .SetBounds(10, 0, 170, 22)
            ' Anchored Top|Right so the right-aligned text stays at the right edge when the block
            ' widens.
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
            .Font = New Font("Cairo", 8.5F, FontStyle.Regular)
            .ForeColor = Color.FromArgb(95, 105, 120)
            .TextAlign = ContentAlignment.MiddleRight
            .RightToLeft = RightToLeft.No
        End With

        Dim lblValue As New Label
        With lblValue
            ' Uses the same Arabic connector word that ParseSubscriptionLimits expects between the
            ' two numbers, e.g. 45 and 60 display as "45 من 60".
            .Text = actualCount.ToString() & " من " & maxCount.ToString()
            .SetBounds(10, 22, 170, 26)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
            .Font = New Font("Cairo", 10.5F, FontStyle.Bold)
            .ForeColor = Color.FromArgb(8, 31, 78)
            .TextAlign = ContentAlignment.MiddleRight
            .RightToLeft = RightToLeft.No
        End With

        ' Width starts at root's current width minus 10 pixels on each side, and the Left|Right
        ' anchor keeps those margins as root resizes, which in turn fires the track's Resize
        ' handler.
        Dim trackPanel As New Panel With {
        .Left = 10,
        .Top = 54,
        .Width = root.Width - 20,
        .Height = 6,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
        .BackColor = Color.FromArgb(232, 236, 242)
    }

        Dim progressBar As New Panel With {
        .Left = 0,
        .Top = 0,
        .Height = 6,
        .BackColor = barColor
    }

        trackPanel.Controls.Add(progressBar)
        ' The filled bar is sized only here, so its width follows the track each time the track is
        ' resized.
        AddHandler trackPanel.Resize,
        Sub()

            ' A zero or negative maximum leaves the bar empty instead of dividing by zero.
            Dim safePercent As Integer = 0
            If maxCount > 0 Then
                ' Math.Round rounds halves to even: 1 of 8 is 12.5 and becomes 12. For 45 of 60
                ' the result is 75.
                safePercent = CInt(Math.Round((actualCount / CDbl(maxCount)) * 100.0R))
            End If

            ' Clamps to 0..100, so 70 of 60 (117) fills the whole track, and a negative count
            ' gives an empty bar.
            If safePercent < 0 Then safePercent = 0
            If safePercent > 100 Then safePercent = 100

            ' For a 300-pixel track at 75 percent, the bar is 300*75/100 = 225 pixels wide.
            progressBar.Width = CInt((trackPanel.Width * safePercent) / 100)

        End Sub

        root.Controls.Add(lblCaption)
        root.Controls.Add(lblValue)
        root.Controls.Add(trackPanel)

        Return root

    End Function

    ''' <summary>
    ''' Reads student and user counts from a text such as "…: 120 من 300". The four outputs are
    ''' always assigned, and each pair stays 0 when its pattern is not found.
    ''' </summary>
    Private Sub ParseSubscriptionLimits(limitsText As String,
                                        ByRef actualStudents As Integer,
                                        ByRef maxStudents As Integer,
                                        ByRef actualUsers As Integer,
                                        ByRef maxUsers As Integer)

        ' Reset first so blank input, a missing pattern or an exception still leaves every output
        ' at a defined 0.
        actualStudents = 0
        maxStudents = 0
        actualUsers = 0
        maxUsers = 0

        If String.IsNullOrWhiteSpace(limitsText) Then Exit Sub

        Try
            ' \s* lets spaces around the colon and connector be absent or repeated. The first
            ' number captured is the actual count and the second is the maximum.
            Dim studentMatch = Regex.Match(limitsText, "الطلاب\s*:\s*(\d+)\s*من\s*(\d+)")
            If studentMatch.Success Then
                ' \d matches any Unicode digit, but Integer.TryParse accepts only ASCII digits.
                ' Arabic-Indic digits, or a number too large for Integer, make TryParse fail and
                ' store 0.
                Integer.TryParse(studentMatch.Groups(1).Value, actualStudents)
                Integer.TryParse(studentMatch.Groups(2).Value, maxStudents)
            End If

            ' Matched on its own, so a text that holds only the users part still fills actualUsers
            ' and maxUsers while the student values stay 0.
            Dim usersMatch = Regex.Match(limitsText, "المستخدمون\s*:\s*(\d+)\s*من\s*(\d+)")
            If usersMatch.Success Then
                Integer.TryParse(usersMatch.Groups(1).Value, actualUsers)
                Integer.TryParse(usersMatch.Groups(2).Value, maxUsers)
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Returns only the remaining-days phrase from a status text, "-" when the text is blank, or
    ''' the whole text without its bullet when the phrase is absent.
    ''' </summary>
    Private Function ExtractRemainingDaysOnly(statusText As String) As String

        If String.IsNullOrWhiteSpace(statusText) Then
            Return "-"
        End If

        Try
            ' \s+ requires at least one whitespace character on each side of the number, so a
            ' phrase written without spaces falls through to the cleanup below.
            Dim match = Regex.Match(statusText, "متبقي\s+(\d+)\s+يوم")
            If match.Success Then
                ' Rebuilds the phrase with single spaces, so "متبقي   12  يوم" comes back as
                ' "متبقي 12 يوم" with any surrounding text dropped.
                Return "متبقي " & match.Groups(1).Value & " يوم"
            End If
        Catch
        End Try

        ' Fallback: removes every bullet character and trims, so "● منتهي " becomes "منتهي".
        Return statusText.Replace("●", "").Trim()

    End Function

    ''' <summary>
    ''' Builds the SMS page inside host: a header, a providers card, a packages card and a note,
    ''' placed by layoutCards. A null host adds nothing.
    ''' </summary>
    Private Sub BuildSmsSubscriptionTab(host As Panel)

        If host Is Nothing Then Exit Sub

        Dim mainRoot As New Panel With {
        .Dock = DockStyle.Fill,
        .BackColor = Color.Transparent,
        .RightToLeft = RightToLeft.No
    }

        Dim header As Panel = CreateCompactSubscriptionHeader(
        "الرسائل النصية SMS",
        "إدارة مزودي الإرسال والباقات والرصيد",
        Color.FromArgb(24, 119, 242))

        ' Set by CreateCompactSubscriptionActionCard through its ByRef parameter, so it is
        ' non-null by the time the Click handler is attached below.
        Dim btnProviders As Button = Nothing
        Dim providersCard As Panel = CreateCompactSubscriptionActionCard(
        "مزودو خدمة الرسائل",
        "إضافة المزودين وتعديل بيانات API واختيار المزود الافتراضي.",
        "API  •  اسم المرسل  •  اختبار الاتصال",
        "إدارة المزودين",
        Color.FromArgb(24, 119, 242),
        145,
        btnProviders)

        Dim btnSmsPackages As Button = Nothing
        Dim smsPackagesCard As Panel = CreateCompactSubscriptionActionCard(
        "باقات الرسائل والرصيد",
        "عرض الباقات المتاحة ومتابعة الرصيد وعمليات الشراء.",
        "الباقات  •  الرصيد  •  سجل الشراء",
        "باقات الرسائل",
        Color.FromArgb(245, 124, 0),
        130,
        btnSmsPackages)

        Dim noteBox As Panel = CreateCompactSubscriptionNote(
        "ابدأ بإدارة المزودين لضبط بيانات الاتصال واسم المرسل للمدرسة.",
        Color.FromArgb(239, 246, 255),
        Color.FromArgb(55, 92, 135),
        Color.FromArgb(190, 215, 245))

        mainRoot.Controls.Add(header)
        mainRoot.Controls.Add(providersCard)
        mainRoot.Controls.Add(smsPackagesCard)
        mainRoot.Controls.Add(noteBox)

        ' Positions every child from mainRoot's current client width. Cards sit side by side at y
        ' 78, and the note sits at y 218, just under the 132-pixel cards.
        Dim layoutCards As Action = Sub()
                                        Dim margin As Integer = 0
                                        ' margin is 0, so totalWidth is the client width but never
                                        ' less than 320.
                                        Dim totalWidth As Integer = Math.Max(320, mainRoot.ClientSize.Width - margin)
                                        Dim gap As Integer = 10
                                        ' Each card gets half of what remains after the gap, but
                                        ' at least 240. At width 700 each card is CInt(690/2) =
                                        ' 345, and the second card starts at 355 and ends at 700.
                                        ' At width 300 totalWidth becomes 320 and cards are 240,
                                        ' so the second card extends past the visible area.
                                        Dim cardWidth As Integer = Math.Max(240, CInt((totalWidth - gap) / 2))

                                        ' The header spans the full width above the cards, ending
                                        ' one gap before the cards that start at y 78.
                                        header.SetBounds(margin, 0, totalWidth, 78 - gap)
                                        ' The providers card goes on the left and the packages
                                        ' card on the right, because mainRoot uses RightToLeft.No
                                        ' and these are absolute coordinates.
                                        providersCard.SetBounds(margin, 78, cardWidth, 132)
                                        smsPackagesCard.SetBounds(margin + cardWidth + gap, 78, cardWidth, 132)

                                        noteBox.SetBounds(margin, 218, totalWidth, 36)
                                    End Sub

        ' The children use absolute bounds without anchors, so this handler is what keeps them
        ' sized to the panel, including when docking first gives mainRoot its real size.
        AddHandler mainRoot.Resize,
        Sub()
            layoutCards()
        End Sub

        AddHandler btnProviders.Click,
        Sub()
            ' Opens the provider management screen.
            ManageSmsProviders()
        End Sub

        AddHandler btnSmsPackages.Click,
        Sub()
            ' Only shows an informational message; no packages screen is opened.
            AppMsg.Info("سنربط شاشة باقات مزودي الرسائل في الخطوة التالية.")
        End Sub

        ' mainRoot is added before the first layout so its Fill docking has already sized it when
        ' layoutCards reads ClientSize.
        host.Controls.Add(mainRoot)
        layoutCards()

    End Sub

    ''' <summary>
    ''' Returns an unsized white header with a 4-pixel accent strip on its right edge and two
    ''' right-aligned lines of text. The caller sets its bounds.
    ''' </summary>
    Private Function CreateCompactSubscriptionHeader(titleText As String,
                                                     subtitleText As String,
                                                     accentColor As Color) As Panel

        Dim panelHeader As New Panel With {
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.No
    }
        ApplySubscriptionRoundedPanel(panelHeader, 10, Color.FromArgb(212, 218, 226))

        Dim accentBar As New Panel With {
        .Dock = DockStyle.Right,
        .Width = 4,
        .BackColor = accentColor
    }

        Dim titleLabel As New Label
        With titleLabel
            .Text = titleText
            .SetBounds(18, 4, 400, 25)
            ' Left|Right anchoring plus the Resize handler below keep the labels stretched across
            ' the header.
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            .Font = New Font("Cairo", 10.0F, FontStyle.Bold)
            .ForeColor = Color.FromArgb(8, 31, 78)
            .TextAlign = ContentAlignment.MiddleRight
            .RightToLeft = RightToLeft.No
        End With

        Dim subtitleLabel As New Label
        With subtitleLabel
            .Text = subtitleText
            .SetBounds(18, 27, 400, 18)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            .Font = New Font("Cairo", 7.4F, FontStyle.Regular)
            .ForeColor = Color.FromArgb(105, 115, 130)
            .TextAlign = ContentAlignment.MiddleRight
            .RightToLeft = RightToLeft.No
        End With

        AddHandler panelHeader.Resize,
        Sub()
            ' Width is the client width minus 40 (18 on the left plus room for the strip), but
            ' never under 220, so at a 200-pixel client width the labels extend past the right
            ' edge.
            titleLabel.Width = Math.Max(220, panelHeader.ClientSize.Width - 40)
            subtitleLabel.Width = Math.Max(220, panelHeader.ClientSize.Width - 40)
        End Sub

        panelHeader.Controls.Add(titleLabel)
        panelHeader.Controls.Add(subtitleLabel)
        panelHeader.Controls.Add(accentBar)
        ' Brings the strip to the front so it is drawn over the labels where they reach the right
        ' edge.
        accentBar.BringToFront()

        Return panelHeader

    End Function

    ''' <summary>
    ''' Returns an unsized card with a right accent strip, a title, a description, a colored details
    ''' line and an action button. The button is handed back through actionButton so the caller can
    ''' attach its Click handler.
    ''' </summary>
    Private Function CreateCompactSubscriptionActionCard(titleText As String,
                                                         subtitleText As String,
                                                         detailsText As String,
                                                         buttonText As String,
                                                         accentColor As Color,
                                                         buttonWidth As Integer,
                                                         ByRef actionButton As Button) As Panel

        Dim card As New Panel With {
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.No
    }
        ApplySubscriptionRoundedPanel(card, 11, Color.FromArgb(195, 202, 212))

        Dim accentBar As New Panel With {
        .Dock = DockStyle.Right,
        .Width = 4,
        .BackColor = accentColor
    }

        Dim titleLabel As New Label
        With titleLabel
            .Text = titleText
            .SetBounds(16, 8, 300, 25)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            .Font = New Font("Cairo", 9.4F, FontStyle.Bold)
            .ForeColor = Color.FromArgb(8, 31, 78)
            .TextAlign = ContentAlignment.MiddleRight
            .RightToLeft = RightToLeft.No
        End With

        Dim subtitleLabel As New Label
        With subtitleLabel
            .Text = subtitleText
            .SetBounds(16, 34, 300, 32)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            .Font = New Font("Cairo", 7.4F, FontStyle.Regular)
            .ForeColor = Color.FromArgb(90, 102, 118)
            .TextAlign = ContentAlignment.TopRight
            .RightToLeft = RightToLeft.No
        End With

        Dim detailsLabel As New Label
        With detailsLabel
            .Text = detailsText
            .SetBounds(16, 67, 300, 21)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            .Font = New Font("Cairo", 7.1F, FontStyle.Bold)
            .ForeColor = accentColor
            .TextAlign = ContentAlignment.MiddleRight
            .RightToLeft = RightToLeft.No
        End With

        ' The helper creates the button at the requested width. Height, Top, font and anchor are
        ' then overridden so the button sits below the three text rows.
        actionButton = CreateSubscriptionActionButton(buttonText, accentColor, buttonWidth)
        actionButton.Height = 32
        actionButton.Top = 92
        actionButton.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        actionButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        ' VB lambdas cannot use a ByRef parameter, so the Resize handler works through this local
        ' copy.
        Dim cardButton As Button = actionButton

        AddHandler card.Resize,
        Sub()
            ' Text rows get the client width minus 32 pixels, but never less than 240.
            Dim usableWidth As Integer = Math.Max(240, card.ClientSize.Width - 32)

            titleLabel.SetBounds(16, 8, usableWidth, 25)
            subtitleLabel.SetBounds(16, 34, usableWidth, 32)
            detailsLabel.SetBounds(16, 67, usableWidth, 21)

            ' Keeps a 12-pixel gap between the button's right side and the card's right edge. On a
            ' 345-pixel card with a 145-pixel button, Left is 188.
            cardButton.Left = card.ClientSize.Width - cardButton.Width - 12
            cardButton.BringToFront()
        End Sub

        card.Controls.Add(titleLabel)
        card.Controls.Add(subtitleLabel)
        card.Controls.Add(detailsLabel)
        card.Controls.Add(actionButton)
        card.Controls.Add(accentBar)
        ' The strip is brought to the front last so it is drawn over the labels and the button
        ' wherever they reach the right edge.
        accentBar.BringToFront()

        Return card

    End Function

    ''' <summary>
    ''' Returns an unsized rounded note panel whose single label fills it and is padded 14 pixels on
    ''' each side.
    ''' </summary>
    Private Function CreateCompactSubscriptionNote(noteText As String,
                                                   backColorValue As Color,
                                                   foreColorValue As Color,
                                                   borderColorValue As Color) As Panel

        Dim panelNote As New Panel With {
        .RightToLeft = RightToLeft.No
    }
        ApplySubscriptionRoundedPanel(panelNote, 8, borderColorValue)
        ' Assigned after the helper call, so this color replaces any back color the helper sets.
        panelNote.BackColor = backColorValue

        Dim lblNote As New Label With {
        .Text = noteText,
        .Dock = DockStyle.Fill,
        .Padding = New Padding(14, 0, 14, 0),
        .Font = New Font("Cairo", 7.5F, FontStyle.Regular),
        .ForeColor = foreColorValue,
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.No
    }

        panelNote.Controls.Add(lblNote)
        Return panelNote

    End Function

    ''' <summary>
    ''' Builds a fixed-layout SMS page. Widths are taken from host.ClientSize when the method runs,
    ''' and Left|Right anchors stretch the header, section title, card row and note as the host
    ''' resizes. A null host adds nothing.
    ''' </summary>
    Private Sub BuildSmsSubscriptionTabLegacy(host As Panel)

        If host Is Nothing Then Exit Sub

        Dim mainRoot As New Panel With {
        .Dock = DockStyle.Fill,
        .BackColor = Color.Transparent,
        .RightToLeft = RightToLeft.Yes
    }

        Dim header As New Panel
        ' Uses host's width directly because mainRoot has not been docked yet and has no useful
        ' size.
        header.SetBounds(0, 0, host.ClientSize.Width, 78)
        header.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ApplySubscriptionRoundedPanel(header, 12, Color.FromArgb(210, 216, 225))

        Dim accentBar As New Panel With {
        .Dock = DockStyle.Right,
        .Width = 6,
        .BackColor = Color.FromArgb(24, 119, 242)
    }

        Dim lblTitle As New Label
        With lblTitle
            .Text = "خدمة الرسائل النصية SMS"
            ' The title's width is the header width minus 54: 24 pixels on the left plus 30 pixels
            ' to clear the 6-pixel strip on the right.
            .SetBounds(24, 10, header.Width - 54, 32)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            .Font = New Font("Cairo", 12.5F, FontStyle.Bold)
            .ForeColor = Color.FromArgb(8, 31, 78)
            .TextAlign = ContentAlignment.MiddleRight
            .RightToLeft = RightToLeft.No
        End With

        Dim lblSub As New Label
        With lblSub
            .Text = "إدارة مزودي الإرسال وإعدادات الربط وباقات الرسائل من مكان واحد"
            .SetBounds(24, 40, header.Width - 54, 24)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            .Font = New Font("Cairo", 8.3F, FontStyle.Regular)
            .ForeColor = Color.FromArgb(100, 110, 125)
            .TextAlign = ContentAlignment.MiddleRight
            .RightToLeft = RightToLeft.No
        End With

        header.Controls.Add(lblTitle)
        header.Controls.Add(lblSub)
        header.Controls.Add(accentBar)
        accentBar.BringToFront()

        mainRoot.Controls.Add(header)

        Dim lblSectionTitle As New Label
        With lblSectionTitle
            .Text = "إدارة خدمة SMS"
            ' Starts just below the 78-pixel header, inset 5 pixels on each side.
            .SetBounds(5, 86, host.ClientSize.Width - 10, 28)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            .Font = New Font("Cairo", 10.2F, FontStyle.Bold)
            .ForeColor = Color.FromArgb(35, 45, 65)
            .TextAlign = ContentAlignment.MiddleRight
            .RightToLeft = RightToLeft.No
        End With
        mainRoot.Controls.Add(lblSectionTitle)

        Dim cardsLayout As New TableLayoutPanel
        With cardsLayout
            ' The card row starts at y 118, under the section title (86 + 28 = 114), and is 190
            ' pixels tall.
            .SetBounds(0, 118, host.ClientSize.Width, 190)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            .BackColor = Color.Transparent
            .ColumnCount = 2
            .RowCount = 1
            .RightToLeft = RightToLeft.No
        End With

        cardsLayout.ColumnStyles.Clear()
        ' Two 50 percent columns give equal card widths, and each card's inner 6-pixel margin
        ' creates the gap between them.
        cardsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        cardsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        cardsLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim smsProvidersCard As New Panel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(6, 0, 0, 0)
    }
        ApplySubscriptionRoundedPanel(smsProvidersCard, 14, Color.FromArgb(174, 200, 235))

        Dim accentBar1 As New Panel With {
        .Dock = DockStyle.Right,
        .Width = 6,
        .BackColor = Color.FromArgb(24, 119, 242)
    }

        Dim lblProvidersTitle As New Label
        With lblProvidersTitle
            .Text = "مزودو خدمة الرسائل"
            .SetBounds(22, 13, 350, 31)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            .Font = New Font("Cairo", 10.8F, FontStyle.Bold)
            .ForeColor = Color.FromArgb(8, 31, 78)
            .TextAlign = ContentAlignment.MiddleRight
            .RightToLeft = RightToLeft.No
        End With

        Dim lblProvidersDesc As New Label
        With lblProvidersDesc
            .Text = "إضافة المزودين وتعديل بيانات API واختيار المزود الافتراضي للإرسال."
            .SetBounds(22, 47, 350, 44)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            .Font = New Font("Cairo", 8.3F, FontStyle.Regular)
            .ForeColor = Color.FromArgb(90, 102, 118)
            .TextAlign = ContentAlignment.TopRight
            .RightToLeft = RightToLeft.No
        End With

        Dim lblProvidersDetails As New Label
        With lblProvidersDetails
            .Text = "API   •   اسم المرسل   •   اختبار الاتصال"
            .SetBounds(22, 93, 350, 24)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            .Font = New Font("Cairo", 7.8F, FontStyle.Bold)
            .ForeColor = Color.FromArgb(24, 119, 242)
            .TextAlign = ContentAlignment.MiddleRight
            .RightToLeft = RightToLeft.No
        End With

        Dim btnSmsProviders As Button = CreateSubscriptionActionButton("إدارة مزودي الخدمة", Color.FromArgb(24, 119, 242), 175)
        ' With the card filling a 190-pixel cell, a button at Top 131 sits in its lower part.
        btnSmsProviders.Top = 131
        btnSmsProviders.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        AddHandler smsProvidersCard.Resize,
        Sub()
            ' Keeps the button 14 pixels from the card's right edge. It is placed only when the
            ' card resizes, which happens as the table lays out its cells.
            btnSmsProviders.Left = smsProvidersCard.Width - btnSmsProviders.Width - 14
            btnSmsProviders.BringToFront()
        End Sub

        AddHandler btnSmsProviders.Click,
        Sub()
            ' This page's provider button opens ManageSmsProvidersLegacy, not ManageSmsProviders.
            ManageSmsProvidersLegacy()
        End Sub

        smsProvidersCard.Controls.Add(lblProvidersTitle)
        smsProvidersCard.Controls.Add(lblProvidersDesc)
        smsProvidersCard.Controls.Add(lblProvidersDetails)
        smsProvidersCard.Controls.Add(btnSmsProviders)
        smsProvidersCard.Controls.Add(accentBar1)
        accentBar1.BringToFront()

        Dim smsPackagesCard As New Panel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0, 0, 6, 0)
    }
        ApplySubscriptionRoundedPanel(smsPackagesCard, 14, Color.FromArgb(238, 202, 164))

        Dim accentBar2 As New Panel With {
        .Dock = DockStyle.Right,
        .Width = 6,
        .BackColor = Color.FromArgb(245, 124, 0)
    }

        Dim lblSmsPackagesTitle As New Label
        With lblSmsPackagesTitle
            .Text = "باقات الرسائل والرصيد"
            .SetBounds(22, 13, 350, 31)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            .Font = New Font("Cairo", 10.8F, FontStyle.Bold)
            .ForeColor = Color.FromArgb(8, 31, 78)
            .TextAlign = ContentAlignment.MiddleRight
            .RightToLeft = RightToLeft.No
        End With

        Dim lblSmsPackagesDesc As New Label
        With lblSmsPackagesDesc
            .Text = "عرض الباقات المتاحة ومتابعة الرصيد وعمليات شراء الرسائل للمدرسة."
            .SetBounds(22, 47, 350, 44)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            .Font = New Font("Cairo", 8.3F, FontStyle.Regular)
            .ForeColor = Color.FromArgb(90, 102, 118)
            .TextAlign = ContentAlignment.TopRight
            .RightToLeft = RightToLeft.No
        End With

        Dim lblSmsPackagesDetails As New Label
        With lblSmsPackagesDetails
            .Text = "الباقات   •   الرصيد   •   سجل الشراء"
            .SetBounds(22, 93, 350, 24)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            .Font = New Font("Cairo", 7.8F, FontStyle.Bold)
            .ForeColor = Color.FromArgb(245, 124, 0)
            .TextAlign = ContentAlignment.MiddleRight
            .RightToLeft = RightToLeft.No
        End With

        Dim btnSmsPackages As Button = CreateSubscriptionActionButton("باقات الرسائل", Color.FromArgb(245, 124, 0), 155)
        btnSmsPackages.Top = 131
        btnSmsPackages.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        AddHandler smsPackagesCard.Resize,
        Sub()
            btnSmsPackages.Left = smsPackagesCard.Width - btnSmsPackages.Width - 14
            btnSmsPackages.BringToFront()
        End Sub

        AddHandler btnSmsPackages.Click,
        Sub()
            ' Only shows an informational message; no packages screen is opened.
            AppMsg.Info("سنربط شاشة باقات مزودي الرسائل في الخطوة التالية.")
        End Sub

        smsPackagesCard.Controls.Add(lblSmsPackagesTitle)
        smsPackagesCard.Controls.Add(lblSmsPackagesDesc)
        smsPackagesCard.Controls.Add(lblSmsPackagesDetails)
        smsPackagesCard.Controls.Add(btnSmsPackages)
        smsPackagesCard.Controls.Add(accentBar2)
        accentBar2.BringToFront()

        ' With RightToLeft.No on the table, column 1 is the right column, so the providers card
        ' appears on the right and the packages card on the left.
        cardsLayout.Controls.Add(smsProvidersCard, 1, 0)
        cardsLayout.Controls.Add(smsPackagesCard, 0, 0)
        mainRoot.Controls.Add(cardsLayout)

        Dim noteBox As New Panel
        With noteBox
            ' Placed 10 pixels under the card row (118 + 190 + 10 = 318).
            .SetBounds(0, 318, host.ClientSize.Width, 48)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        End With
        ApplySubscriptionRoundedPanel(noteBox, 10, Color.FromArgb(190, 215, 245))
        ' Assigned after the helper call, so this color replaces any back color the helper sets.
        noteBox.BackColor = Color.FromArgb(239, 246, 255)

        Dim lblNote As New Label With {
        .Text = "ابدأ من إدارة مزودي الخدمة لاختيار المزود الافتراضي وضبط بيانات الاتصال واسم المرسل.",
        .Dock = DockStyle.Fill,
        .Padding = New Padding(18, 0, 18, 0),
        .Font = New Font("Cairo", 8.2F, FontStyle.Regular),
        .ForeColor = Color.FromArgb(45, 80, 125),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.No
    }

        noteBox.Controls.Add(lblNote)
        mainRoot.Controls.Add(noteBox)

        ' mainRoot is attached last, after all children were sized from host's width, and its Fill
        ' docking then matches it to host.
        host.Controls.Add(mainRoot)

    End Sub

End Class
