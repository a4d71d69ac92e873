' Builds the system-settings page inside the main form out of four white cards and a back button:
' regional options, start-screen options, school location, and a fingerprint-device toggle. Each
' card repositions its own rows in a Resize lambda that captures the layout locals declared when
' the card was built. Stored values are read into the controls only after every control and
' handler exists. Settings are written in two places: the save button passes the live controls to
' HandleSaveSystemSettings, and the fix-location button saves the map URL and coordinates directly
' and then reloads settings. A shared helper follows a possibly redirected map link over HTTP and
' returns the final address, or an empty string when anything fails.
Imports System.Net

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates and fills the page in one pass, in this order: layout is suspended, cards and rows
    ''' are created and placed from the right edge, handlers are attached, cards are added to the
    ''' page, stored values are loaded, and layout resumes. Every width below is derived from
    ''' page.Width as it stands now, so the container must already have its final width when this
    ''' runs.
    ''' </summary>
    Private Sub ShowSystemSettings()
        Dim page As Panel = CreatePageContainer(
            "إعدادات النظام",
            "الإعدادات الإقليمية وخيارات الشاشة الرئيسية وموقع المدرسة وأجهزة البصمة")

        ' Defers layout passes on the page while dozens of controls are added; the matching
        ' ResumeLayout comes only after all stored values have been loaded.
        page.SuspendLayout()

        ' Scrolling is turned off at all three levels, so the cards are laid out with fixed
        ' offsets, and the bottom-anchored back button sits against the visible bottom edge.
        Me.pnlMainContent.AutoScroll = False
        page.AutoScroll = False
        Me.pnlBody.AutoScroll = False

        ' Pixel constants: a 35 margin on each side, top cards 198 tall with a 20 gap between
        ' them, and the first row of cards starting 110 down.
        Dim sidePadding As Integer = 35
        Dim topPanelHeight As Integer = 198
        Dim topGap As Integer = 20
        Dim topY As Integer = 110

        ' Example: with page.Width = 1000, fullWidth = 930 and twoColPanelWidth = (930 - 20) \ 2 =
        ' 455. The integer division drops any odd pixel.
        Dim fullWidth As Integer = page.Width - (sidePadding * 2)
        Dim twoColPanelWidth As Integer = (fullWidth - topGap) \ 2

        ' Columns are placed from the right for the right-to-left layout. With the same numbers,
        ' regionalLeft = 1000 - 35 - 455 = 510 and dashboardLeft = 510 - 20 - 455 = 35, so the
        ' dashboard card lands exactly on the left margin.
        Dim regionalLeft As Integer = page.Width - sidePadding - twoColPanelWidth
        Dim dashboardLeft As Integer = regionalLeft - topGap - twoColPanelWidth

        ' Strip colour for the regional card; it is the same RGB as the title and label text.
        Dim accentColor As Color = Color.FromArgb(35, 45, 65)

        ' Anchored only Top and Right, so resizing the page moves this card but keeps its width.
        Dim pnlRegionalSettings As New Panel With {
        .Name = "pnlRegionalSettings",
        .Left = regionalLeft,
        .Top = topY,
        .Width = twoColPanelWidth,
        .Height = topPanelHeight,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.Yes
    }

        ' Six-pixel vertical strip placed 15 in from the card's right edge and top; Height - 30
        ' leaves 15 at the bottom, and the bottom anchor keeps that margin if the card grows
        ' taller.
        Dim accentRegional As New Panel With {
        .Width = 6,
        .Height = pnlRegionalSettings.Height - 30,
        .Left = pnlRegionalSettings.Width - 6 - 15,
        .Top = 15,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right,
        .BackColor = accentColor
    }
        pnlRegionalSettings.Controls.Add(accentRegional)

        ' Runs from x = 25 to 40 pixels short of the right edge (Width - 65), which keeps the
        ' title clear of the strip at Width - 21. With RightToLeft.No, the MiddleRight alignment
        ' is not mirrored, so the text sits against the right side.
        Dim lblRegionalTitle As New Label With {
        .Text = "الإعدادات الإقليمية",
        .Left = 25,
        .Top = 10,
        .Width = pnlRegionalSettings.Width - 65,
        .Height = 32,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
        .Font = New Font("Cairo", 12, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.No
    }

        ' Rows are 32 tall with tops at 50, 85, 120 and 155; the last row ends at 187, inside the
        ' 198-pixel card.
        Dim rowH As Integer = 32
        Dim rowY1 As Integer = 50
        Dim rowY2 As Integer = rowY1 + 35
        Dim rowY3 As Integer = rowY2 + 35
        Dim rowY4 As Integer = rowY3 + 35

        ' Row geometry: each label is a fixed 190 wide and ends 35 from the right edge, a 24-pixel
        ' checkbox sits 10 to its left, and the city text box starts at x = 28.
        Dim regionalRightPad As Integer = 35
        Dim regionalTextBoxLeft As Integer = 28
        Dim regionalControlW As Integer = 190
        Dim regionalCheckBoxW As Integer = 24
        Dim regionalCheckGap As Integer = 10

        ' Example with a client width of 455: regionalControlLeft = 455 - 35 - 190 = 230 and
        ' regionalCheckBoxLeft = 230 - 10 - 24 = 196. The free text-box width is 196 - 10 - 28 =
        ' 158, which lies inside the 115..160 clamp and is used as is; a narrow card still gets
        ' 115 and a wide one is capped at 160.
        Dim regionalControlLeft As Integer = pnlRegionalSettings.ClientSize.Width - regionalRightPad - regionalControlW
        Dim regionalCheckBoxLeft As Integer = regionalControlLeft - regionalCheckGap - regionalCheckBoxW
        Dim regionalTextBoxW As Integer = Math.Min(160, Math.Max(115, regionalCheckBoxLeft - regionalCheckGap - regionalTextBoxLeft))

        ' Labels fill the right-hand column with RightToLeft.Yes and right alignment, so Arabic
        ' captions start at the column's right edge.
        Dim lblDefaultCity As New Label With {
        .Text = "المدينة الافتراضية",
        .Left = regionalControlLeft,
        .Top = rowY1,
        .Width = regionalControlW,
        .Height = rowH,
        .Font = New Font("Cairo", 9, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.Yes,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        ' The first row has no checkbox, so the text box only has to stay left of the label
        ' column. The captured local, not the control name, is what the handlers below use.
        Dim txtDefaultCityLocal As New TextBox With {
        .Name = "txtDefaultCity",
        .Left = regionalTextBoxLeft,
        .Top = rowY1,
        .Width = regionalTextBoxW,
        .Height = rowH,
        .Font = New Font("Cairo", 9, FontStyle.Regular),
        .TextAlign = HorizontalAlignment.Right,
        .RightToLeft = RightToLeft.Yes,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
    }

        Dim lblShowHijriDate As New Label With {
        .Text = "عرض التاريخ الهجري",
        .Left = regionalControlLeft,
        .Top = rowY2,
        .Width = regionalControlW,
        .Height = rowH,
        .Font = New Font("Cairo", 9, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.Yes,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        ' Empty text and AutoSize off make each checkbox a bare 24x32 box with its glyph centred.
        ' The caption is a separate label, so clicking the caption does not toggle the box.
        Dim chkShowHijriDateLocal As New CheckBox With {
        .Name = "chkShowHijriDate",
        .Text = "",
        .AutoSize = False,
        .Left = regionalCheckBoxLeft,
        .Top = rowY2,
        .Width = regionalCheckBoxW,
        .Height = rowH,
        .CheckAlign = ContentAlignment.MiddleCenter,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        Dim lblShowGregorianDate As New Label With {
        .Text = "عرض التاريخ الميلادي",
        .Left = regionalControlLeft,
        .Top = rowY3,
        .Width = regionalControlW,
        .Height = rowH,
        .Font = New Font("Cairo", 9, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.Yes,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        Dim chkShowGregorianDateLocal As New CheckBox With {
        .Name = "chkShowGregorianDate",
        .Text = "",
        .AutoSize = False,
        .Left = regionalCheckBoxLeft,
        .Top = rowY3,
        .Width = regionalCheckBoxW,
        .Height = rowH,
        .CheckAlign = ContentAlignment.MiddleCenter,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        Dim lblUseEnglishNumbers As New Label With {
        .Text = "عرض الأرقام بالإنجليزي",
        .Left = regionalControlLeft,
        .Top = rowY4,
        .Width = regionalControlW,
        .Height = rowH,
        .Font = New Font("Cairo", 9, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.Yes,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        Dim chkUseEnglishNumbersLocal As New CheckBox With {
        .Name = "chkEnglishNumbers",
        .Text = "",
        .AutoSize = False,
        .Left = regionalCheckBoxLeft,
        .Top = rowY4,
        .Width = regionalCheckBoxW,
        .Height = rowH,
        .CheckAlign = ContentAlignment.MiddleCenter,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        pnlRegionalSettings.Controls.Add(lblRegionalTitle)
        pnlRegionalSettings.Controls.Add(lblDefaultCity)
        pnlRegionalSettings.Controls.Add(txtDefaultCityLocal)
        pnlRegionalSettings.Controls.Add(lblShowHijriDate)
        pnlRegionalSettings.Controls.Add(chkShowHijriDateLocal)
        pnlRegionalSettings.Controls.Add(lblShowGregorianDate)
        pnlRegionalSettings.Controls.Add(chkShowGregorianDateLocal)
        pnlRegionalSettings.Controls.Add(lblUseEnglishNumbers)
        pnlRegionalSettings.Controls.Add(chkUseEnglishNumbersLocal)

        ' Recomputes the three derived positions from the card's new client width and writes them
        ' back into the captured locals, so those variables always hold the latest size. The row
        ' tops repeat 50 and +35 as literals; they must match rowY1..rowY4 above, or the rows jump
        ' on the first resize.
        AddHandler pnlRegionalSettings.Resize,
        Sub(sender, e)
            regionalControlLeft = pnlRegionalSettings.ClientSize.Width - regionalRightPad - regionalControlW
            regionalCheckBoxLeft = regionalControlLeft - regionalCheckGap - regionalCheckBoxW
            regionalTextBoxW = Math.Min(160, Math.Max(115, regionalCheckBoxLeft - regionalCheckGap - regionalTextBoxLeft))

            Dim newRowH As Integer = 32

            Dim y1 As Integer = 50
            Dim y2 As Integer = y1 + 35
            Dim y3 As Integer = y2 + 35
            Dim y4 As Integer = y3 + 35

            lblDefaultCity.SetBounds(regionalControlLeft, y1, regionalControlW, newRowH)
            txtDefaultCityLocal.SetBounds(regionalTextBoxLeft, y1, regionalTextBoxW, newRowH)

            lblShowHijriDate.SetBounds(regionalControlLeft, y2, regionalControlW, newRowH)
            chkShowHijriDateLocal.SetBounds(regionalCheckBoxLeft, y2, regionalCheckBoxW, newRowH)

            lblShowGregorianDate.SetBounds(regionalControlLeft, y3, regionalControlW, newRowH)
            chkShowGregorianDateLocal.SetBounds(regionalCheckBoxLeft, y3, regionalCheckBoxW, newRowH)

            lblUseEnglishNumbers.SetBounds(regionalControlLeft, y4, regionalControlW, newRowH)
            chkUseEnglishNumbersLocal.SetBounds(regionalCheckBoxLeft, y4, regionalCheckBoxW, newRowH)
        End Sub

        ' Same size and top as the regional card but placed in the left column. The card itself is
        ' RightToLeft.No, while each of its labels sets RightToLeft.Yes individually.
        Dim pnlDashboardSettings As New Panel With {
        .Name = "pnlDashboardSettings",
        .Left = dashboardLeft,
        .Top = topY,
        .Width = twoColPanelWidth,
        .Height = topPanelHeight,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.No
    }

        ' Same strip geometry as the regional card, in green.
        Dim accentDashboard As New Panel With {
        .Width = 6,
        .Height = pnlDashboardSettings.Height - 30,
        .Left = pnlDashboardSettings.Width - 6 - 15,
        .Top = 15,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right,
        .BackColor = Color.FromArgb(0, 150, 90)
    }
        pnlDashboardSettings.Controls.Add(accentDashboard)

        Dim lblDashboardSettingsTitle As New Label With {
        .Text = "إعدادات شاشة البداية",
        .Left = 25,
        .Top = 10,
        .Width = pnlDashboardSettings.Width - 65,
        .Height = 32,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
        .Font = New Font("Cairo", 12, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.No
    }

        ' Dashboard rows use a wider 250-pixel label column. Their tops are 50 + n * 35, matching
        ' the regional rows so both cards line up. With a client width of 455, labels start at 455
        ' - 35 - 250 = 170 and checkboxes at 170 - 10 - 24 = 136.
        Dim rowY1SecDash As Integer = 50
        Dim dashboardRightPad As Integer = 35
        Dim dashboardCheckBoxW As Integer = 24
        Dim dashboardCheckBoxGap As Integer = 10

        Dim sectionRowGap As Integer = 35

        Dim dashboardControlW As Integer = 250
        Dim dashboardControlLeft As Integer = pnlDashboardSettings.ClientSize.Width - dashboardRightPad - dashboardControlW
        Dim dashboardCheckLeft As Integer = dashboardControlLeft - dashboardCheckBoxGap - dashboardCheckBoxW

        Dim lblShowWeather As New Label With {
        .Text = "عرض حالة الطقس في شاشة البداية",
        .Left = dashboardControlLeft,
        .Top = rowY1SecDash,
        .Width = dashboardControlW,
        .Height = rowH,
        .Font = New Font("Cairo", 9, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.Yes,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        Dim chkShowWeatherLocal As New CheckBox With {
        .Name = "chkShowWeather",
        .Text = "",
        .AutoSize = False,
        .Left = dashboardCheckLeft,
        .Top = rowY1SecDash,
        .Width = dashboardCheckBoxW,
        .Height = rowH,
        .CheckAlign = ContentAlignment.MiddleCenter,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        Dim lblShowStatsTiles As New Label With {
        .Text = "عرض بلاطات الإحصائيات",
        .Left = dashboardControlLeft,
        .Top = rowY1SecDash + sectionRowGap,
        .Width = dashboardControlW,
        .Height = rowH,
        .Font = New Font("Cairo", 9, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.Yes,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        Dim chkShowStatsTilesLocal As New CheckBox With {
        .Name = "chkShowStatsTiles",
        .Text = "",
        .AutoSize = False,
        .Left = dashboardCheckLeft,
        .Top = rowY1SecDash + sectionRowGap,
        .Width = dashboardCheckBoxW,
        .Height = rowH,
        .CheckAlign = ContentAlignment.MiddleCenter,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        Dim lblShowSchoolCard As New Label With {
        .Text = "عرض معلومات المدرسة في شاشة البداية",
        .Left = dashboardControlLeft,
        .Top = rowY1SecDash + (sectionRowGap * 2),
        .Width = dashboardControlW,
        .Height = rowH,
        .Font = New Font("Cairo", 9, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.Yes,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        Dim chkShowSchoolCardLocal As New CheckBox With {
        .Name = "chkShowSchoolCard",
        .Text = "",
        .AutoSize = False,
        .Left = dashboardCheckLeft,
        .Top = rowY1SecDash + (sectionRowGap * 2),
        .Width = dashboardCheckBoxW,
        .Height = rowH,
        .CheckAlign = ContentAlignment.MiddleCenter,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        Dim lblAutoRefreshStats As New Label With {
        .Text = "تحديث الإحصائيات تلقائيًا",
        .Left = dashboardControlLeft,
        .Top = rowY1SecDash + (sectionRowGap * 3),
        .Width = dashboardControlW,
        .Height = rowH,
        .Font = New Font("Cairo", 9, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.Yes,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        Dim chkAutoRefreshStatsLocal As New CheckBox With {
        .Name = "chkAutoRefreshStats",
        .Text = "",
        .AutoSize = False,
        .Left = dashboardCheckLeft,
        .Top = rowY1SecDash + (sectionRowGap * 3),
        .Width = dashboardCheckBoxW,
        .Height = rowH,
        .CheckAlign = ContentAlignment.MiddleCenter,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        pnlDashboardSettings.Controls.Add(lblDashboardSettingsTitle)
        pnlDashboardSettings.Controls.Add(lblShowWeather)
        pnlDashboardSettings.Controls.Add(chkShowWeatherLocal)
        pnlDashboardSettings.Controls.Add(lblShowStatsTiles)
        pnlDashboardSettings.Controls.Add(chkShowStatsTilesLocal)
        pnlDashboardSettings.Controls.Add(lblShowSchoolCard)
        pnlDashboardSettings.Controls.Add(chkShowSchoolCardLocal)
        pnlDashboardSettings.Controls.Add(lblAutoRefreshStats)
        pnlDashboardSettings.Controls.Add(chkAutoRefreshStatsLocal)

        ' Same re-layout pattern as the regional card. y1 and newRowGap repeat 50 and 35 and must
        ' stay in step with rowY1SecDash and sectionRowGap.
        AddHandler pnlDashboardSettings.Resize,
    Sub(sender, e)
        dashboardControlLeft = pnlDashboardSettings.ClientSize.Width - dashboardRightPad - dashboardControlW
        dashboardCheckLeft = dashboardControlLeft - dashboardCheckBoxGap - dashboardCheckBoxW

        Dim newRowH As Integer = 32
        Dim y1 As Integer = 50
        Dim newRowGap As Integer = 35

        lblShowWeather.SetBounds(dashboardControlLeft, y1, dashboardControlW, newRowH)
        chkShowWeatherLocal.SetBounds(dashboardCheckLeft, y1, dashboardCheckBoxW, newRowH)

        lblShowStatsTiles.SetBounds(dashboardControlLeft, y1 + newRowGap, dashboardControlW, newRowH)
        chkShowStatsTilesLocal.SetBounds(dashboardCheckLeft, y1 + newRowGap, dashboardCheckBoxW, newRowH)

        lblShowSchoolCard.SetBounds(dashboardControlLeft, y1 + (newRowGap * 2), dashboardControlW, newRowH)
        chkShowSchoolCardLocal.SetBounds(dashboardCheckLeft, y1 + (newRowGap * 2), dashboardCheckBoxW, newRowH)

        lblAutoRefreshStats.SetBounds(dashboardControlLeft, y1 + (newRowGap * 3), dashboardControlW, newRowH)
        chkAutoRefreshStatsLocal.SetBounds(dashboardCheckLeft, y1 + (newRowGap * 3), dashboardCheckBoxW, newRowH)
    End Sub

        ' Spans the full width 12 pixels below the top cards (top = 110 + 198 + 12 = 320) and is
        ' 136 tall. Being anchored Left and Right, its width follows the page, so its Resize
        ' handler runs whenever the page width changes.
        Dim pnlSchoolLocationSettings As New Panel With {
        .Name = "pnlSchoolLocationSettings",
        .Left = sidePadding,
        .Top = topY + topPanelHeight + 12,
        .Width = fullWidth,
        .Height = 136,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.No
    }

        ' Blue strip with a 12-pixel margin at top and bottom.
        Dim accentSchoolLocation As New Panel With {
        .Width = 6,
        .Height = pnlSchoolLocationSettings.Height - 24,
        .Left = pnlSchoolLocationSettings.Width - 6 - 15,
        .Top = 12,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right,
        .BackColor = Color.FromArgb(52, 152, 219)
    }
        pnlSchoolLocationSettings.Controls.Add(accentSchoolLocation)

        Dim lblSchoolLocationSectionHeader As New Label With {
        .Text = "موقع المدرسة والطقس",
        .Left = 35,
        .Top = 12,
        .Width = pnlSchoolLocationSettings.Width - 90,
        .Height = 30,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
        .Font = New Font("Cairo", 12, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.No
    }

        ' Although it sits in the location card, this button saves the fields of every card on the
        ' page. It is placed 45 from the right edge to stay clear of the strip.
        Dim btnSaveSystemSettings As New Button With {
            .Name = "btnSaveSystemSettings",
            .Text = "حفظ الإعدادات",
            .Width = 155,
            .Height = 36,
            .Top = 44,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }

        StyleActionButton(btnSaveSystemSettings, Color.FromArgb(0, 150, 90))

        Dim btnOpenMapsBottom As New Button With {
            .Name = "btnOpenMaps",
            .Text = "فتح Google Maps",
            .Width = 150,
            .Height = 36
        }

        ' The buttons chain leftward with 10-pixel gaps. With a client width of 930: save at 930 -
        ' 155 - 45 = 730, maps at 730 - 150 - 10 = 570, fix at 570 - 130 - 10 = 430.
        btnSaveSystemSettings.Left = pnlSchoolLocationSettings.ClientSize.Width - btnSaveSystemSettings.Width - 45
        btnOpenMapsBottom.Left = btnSaveSystemSettings.Left - btnOpenMapsBottom.Width - 10
        btnOpenMapsBottom.Top = 44
        btnOpenMapsBottom.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        StyleActionButton(btnOpenMapsBottom, Color.FromArgb(52, 152, 219))

        ' Delegates to OpenGoogleMaps; the page takes no input from it directly.
        AddHandler btnOpenMapsBottom.Click,
            Sub(sender, e)
                OpenGoogleMaps()
            End Sub

        Dim btnFixLocationBottom As New Button With {
        .Name = "btnFixLocation",
        .Text = "تثبيت الموقع",
        .Width = 130,
        .Height = 36
    }

        btnFixLocationBottom.Left = btnOpenMapsBottom.Left - btnFixLocationBottom.Width - 10
        btnFixLocationBottom.Top = 44
        btnFixLocationBottom.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        StyleActionButton(btnFixLocationBottom, Color.FromArgb(0, 150, 90))

        ' Fills from x = 35 up to 10 pixels before the fix button: with the numbers above, 430 -
        ' 35 - 10 = 385. The 220 floor wins on a narrow card, letting the box extend under the
        ' buttons.
        Dim txtMapUrlLocal As New TextBox With {
        .Name = "txtMapUrl",
        .Left = 35,
        .Top = 46,
        .Width = Math.Max(220, btnFixLocationBottom.Left - 35 - 10),
        .Height = 34,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
        .Font = New Font("Cairo", 9, FontStyle.Regular),
        .TextAlign = HorizontalAlignment.Right,
        .RightToLeft = RightToLeft.No
    }

        Dim lblMapUrlHint As New Label With {
        .Text = "افتح Google Maps، حدد موقع المدرسة، ثم انسخ الرابط الطويل من شريط المتصفح والصقه هنا.",
        .Left = 35,
        .Top = 84,
        .Width = pnlSchoolLocationSettings.Width - 90,
        .Height = 26,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
        .Font = New Font("Cairo", 9, FontStyle.Regular),
        .ForeColor = Color.FromArgb(100, 110, 125),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.No
    }

        ' Starts with the not-fixed text; the stored latitude and longitude replace it near the
        ' end of the method.
        Dim lblCoordinatesLocal As New Label With {
    .Name = "lblCoordinates",
    .Text = "الإحداثيات: غير مثبتة",
    .Left = 35,
    .Top = 108,
    .Width = pnlSchoolLocationSettings.Width - 90,
    .Height = 24,
    .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
    .Font = New Font("Cairo", 8, FontStyle.Bold),
    .ForeColor = Color.FromArgb(52, 152, 219),
    .TextAlign = ContentAlignment.MiddleRight,
    .RightToLeft = RightToLeft.No
}

        ' Takes its coordinates from GetFixedCoordinatesFromConfig, not from the pasted URL. A
        ' blank result shows a right-aligned warning with an example line and exits before
        ' anything is saved.
        AddHandler btnFixLocationBottom.Click,
    Sub(sender, e)
        Dim extractedCoordinates As String = GetFixedCoordinatesFromConfig()

        If String.IsNullOrWhiteSpace(extractedCoordinates) Then
            MessageBox.Show(
            "لم يتم العثور على إحداثيات ثابتة في ملف الإعدادات." & Environment.NewLine &
            "ضع الإحداثيات في ملف CITIES_TIMES_WEATHER_CITIES_TIMES_WEATHER." & Environment.NewLine &
            "مثال:" & Environment.NewLine &
            "FIXED_COORDINATES=24.00000,45.00000",
            "تنبيه",
            MessageBoxButtons.OK,
            MessageBoxIcon.Warning,
            MessageBoxDefaultButton.Button1,
            MessageBoxOptions.RightAlign)
            Exit Sub
        End If

        ' A URL is built only when the box is blank and the coordinates split into exactly two
        ' comma parts. For "24.5, 46.7", the trimmed parts go after "@" and again after "!3d" and
        ' "!4d". Any other shape, or a non-empty box, keeps the text as typed.
        Dim expandedMapUrl As String = txtMapUrlLocal.Text.Trim()
        Dim parts As String() = extractedCoordinates.Split(","c)

        If parts.Length = 2 AndAlso
       String.IsNullOrWhiteSpace(expandedMapUrl) Then

            expandedMapUrl =
            "https://www.google.com/maps/place/School/@" &
            parts(0).Trim() & "," &
            parts(1).Trim() & ",17z/data=!3m1!1e3!4m5!3m4!1s0x0:0x0!8m2!3d" &
            parts(0).Trim() & "!4d" &
            parts(1).Trim() &
            "?entry=ttu&g_ep=EgoyMDI2MDQyOC4wIKXMDSoASAFQAw%3D%3D"

            txtMapUrlLocal.Text = expandedMapUrl
        End If

        ' Saves the URL (possibly still blank), the coordinate string exactly as returned, and the
        ' enabled flag as "1". The label then shows that same raw string.
        SaveSystemSetting("SchoolMapUrl", expandedMapUrl)
        SaveSystemSetting("SchoolCoordinates", extractedCoordinates)
        SaveSystemSetting("FixedCoordinatesEnabled", "1")

        lblCoordinatesLocal.Text = "الإحداثيات المثبتة: " & extractedCoordinates

        ' Must follow the three saves: the manager reloads its settings and they are reapplied to
        ' loaded data, so the rest of the form picks up the new location without reopening this
        ' page.
        SystemSettingsManager.LoadSystemSettings()
        ApplySystemSettingsToLoadedData()

        MessageBox.Show(
        "تم تثبيت الموقع من ملف CITIES_TIMES_WEATHER_CITIES_TIMES_WEATHER بنجاح.",
        "تم الحفظ",
        MessageBoxButtons.OK,
        MessageBoxIcon.Information,
        MessageBoxDefaultButton.Button1,
        MessageBoxOptions.RightAlign)
    End Sub

        pnlSchoolLocationSettings.Controls.Add(lblSchoolLocationSectionHeader)
        pnlSchoolLocationSettings.Controls.Add(btnSaveSystemSettings)
        pnlSchoolLocationSettings.Controls.Add(btnOpenMapsBottom)
        pnlSchoolLocationSettings.Controls.Add(btnFixLocationBottom)
        pnlSchoolLocationSettings.Controls.Add(txtMapUrlLocal)
        pnlSchoolLocationSettings.Controls.Add(lblMapUrlHint)
        pnlSchoolLocationSettings.Controls.Add(lblCoordinatesLocal)

        ' Recomputes the button chain with the same formulas used at creation. The coordinates
        ' label is set to Width - 90 of the outer width, not ClientSize; the hint label relies on
        ' its Left/Right anchor.
        AddHandler pnlSchoolLocationSettings.Resize,
            Sub(sender, e)
                btnSaveSystemSettings.Left = pnlSchoolLocationSettings.ClientSize.Width - btnSaveSystemSettings.Width - 45
                btnOpenMapsBottom.Left = btnSaveSystemSettings.Left - btnOpenMapsBottom.Width - 10
                btnOpenMapsBottom.Top = 44
                btnFixLocationBottom.Left = btnOpenMapsBottom.Left - btnFixLocationBottom.Width - 10
                btnFixLocationBottom.Top = 44

                txtMapUrlLocal.Left = 35
                txtMapUrlLocal.Width = Math.Max(220, btnFixLocationBottom.Left - 35 - 10)

                lblCoordinatesLocal.Width = pnlSchoolLocationSettings.Width - 90
            End Sub

        ' A 46-pixel strip card placed 4 below the location card, at 320 + 136 + 4 = 460 with the
        ' numbers above.
        Dim pnlFingerprintSettingsPage As New Panel With {
            .Name = "pnlFingerprintSettings",
            .Left = sidePadding,
            .Top = pnlSchoolLocationSettings.Bottom + 4,
            .Width = fullWidth,
            .Height = 46,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BackColor = Color.White,
            .RightToLeft = RightToLeft.No
        }

        Dim fingerprintStrip As New Panel With {
            .Width = 6,
            .Height = pnlFingerprintSettingsPage.Height - 12,
            .Left = pnlFingerprintSettingsPage.Width - 6 - 15,
            .Top = 6,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right,
            .BackColor = Color.FromArgb(192, 57, 43)
        }

        pnlFingerprintSettingsPage.Controls.Add(fingerprintStrip)

        Dim chkEnableFingerprintDevicesBottom As New CheckBox With {
            .Name = "chkEnableFingerprintDevices",
            .Text = "لدي أجهزة بصمة وأريد تفعيل إدارتها داخل النظام",
            .AutoSize = True,
            .Top = 4,
            .Font = New Font("Cairo", 10, FontStyle.Bold),
            .ForeColor = Color.FromArgb(192, 57, 43),
            .RightToLeft = RightToLeft.Yes,
            .CheckAlign = ContentAlignment.MiddleRight,
            .TextAlign = ContentAlignment.MiddleRight,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }

        ' Set after the initializer so the AutoSize width is known. This puts the checkbox's right
        ' edge 35 pixels in from the card's client edge.
        chkEnableFingerprintDevicesBottom.Left = pnlFingerprintSettingsPage.ClientSize.Width - chkEnableFingerprintDevicesBottom.Width - 35

        pnlFingerprintSettingsPage.Controls.Add(chkEnableFingerprintDevicesBottom)

        ' Passes the live controls rather than their values, so HandleSaveSystemSettings reads
        ' whatever is on screen at click time. The eleventh argument is passed as Nothing.
        AddHandler btnSaveSystemSettings.Click,
            Sub(sender, e)
                HandleSaveSystemSettings(txtDefaultCityLocal, chkShowHijriDateLocal, chkShowGregorianDateLocal, chkUseEnglishNumbersLocal, chkShowWeatherLocal, chkShowStatsTilesLocal, chkShowSchoolCardLocal, chkAutoRefreshStatsLocal, txtMapUrlLocal, lblCoordinatesLocal, Nothing, chkEnableFingerprintDevicesBottom)
            End Sub

        ' The card is anchored Left and Right, so each page resize re-pins the auto-sized checkbox
        ' to 35 from the right edge.
        AddHandler pnlFingerprintSettingsPage.Resize,
            Sub(sender, e)
                chkEnableFingerprintDevicesBottom.Left = pnlFingerprintSettingsPage.ClientSize.Width - chkEnableFingerprintDevicesBottom.Width - 35
            End Sub

        ' Cards are added only after their children and handlers are attached.
        page.Controls.Add(pnlRegionalSettings)
        page.Controls.Add(pnlDashboardSettings)
        page.Controls.Add(pnlSchoolLocationSettings)
        page.Controls.Add(pnlFingerprintSettingsPage)

        Dim backButtonHeight As Integer = 40
        ' Example: with a client height of 700, the button top is 700 - 40 - 10 = 650. The
        ' Bottom/Left anchor keeps that 10-pixel gap when the page height changes.
        Dim backBottomMargin As Integer = page.ClientSize.Height - backButtonHeight - 10

        Dim btnBackSystemSettings As New Button With {
            .Name = "btnBackSystemSettings",
            .Text = "↩",
            .Width = 52,
            .Height = backButtonHeight,
            .Left = 35,
            .Top = backBottomMargin,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        ApplyStandardBackButtonStyle(btnBackSystemSettings)

        AddHandler btnBackSystemSettings.Click,
            Sub(sender, e)
                ' Returns to the settings menu through the same routine its button uses.
                btnSettingsMenu_Click()
            End Sub

        page.Controls.Add(btnBackSystemSettings)
        ' Keeps the back button above any card that reaches down into the bottom area.
        btnBackSystemSettings.BringToFront()

        ' Runs after all controls exist, and none of them has a change handler, so loading values
        ' here triggers no saves. Flags are strings: only exactly "1" checks a box, and a missing
        ' display option defaults to "1", meaning shown.
        txtDefaultCityLocal.Text = GetSystemSetting("DefaultCity", "")
        chkShowHijriDateLocal.Checked = GetSystemSetting("ShowHijriDate", "1") = "1"
        chkShowGregorianDateLocal.Checked = GetSystemSetting("ShowGregorianDate", "1") = "1"
        chkUseEnglishNumbersLocal.Checked = GetSystemSetting("UseEnglishNumbers", "1") = "1"
        chkShowWeatherLocal.Checked = GetSystemSetting("ShowWeatherInDashboard", "1") = "1"
        chkShowStatsTilesLocal.Checked = GetSystemSetting("ShowStatsTiles", "1") = "1"
        chkShowSchoolCardLocal.Checked = GetSystemSetting("ShowSchoolCard", "1") = "1"
        chkAutoRefreshStatsLocal.Checked = GetSystemSetting("AutoRefreshStats", "1") = "1"
        txtMapUrlLocal.Text = GetSystemSetting("SchoolMapUrl", "")

        ' The label reads separate latitude and longitude keys. Both must be non-blank after
        ' trimming, otherwise the not-fixed text is shown.
        Dim savedLatitude As String = GetSystemSetting("SchoolLatitude", "")
        Dim savedLongitude As String = GetSystemSetting("SchoolLongitude", "")

        If savedLatitude.Trim() <> "" AndAlso savedLongitude.Trim() <> "" Then
            lblCoordinatesLocal.Text = "الإحداثيات: " & savedLatitude & " , " & savedLongitude
        Else
            lblCoordinatesLocal.Text = "الإحداثيات: غير مثبتة"
        End If

        ' Unlike the display options, this flag defaults to "0", so the box stays unchecked unless
        ' "1" has been stored.
        chkEnableFingerprintDevicesBottom.Checked = GetSystemSetting("EnableFingerprintDevices", "0") = "1"

        page.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Sends a GET that follows redirects and returns ResponseUri, the address the request finally
    ''' landed on, so a short link resolves to its target. Any failure returns an empty string: a
    ''' malformed URL, the 10-second timeout, an error status that makes GetResponse throw, or a
    ''' null ResponseUri. Being Shared, it needs no form instance.
    ''' </summary>
    Friend Shared Function ExpandShortMapUrl(shortUrl As String) As String
        Try
            Try
                ' The protocol is set process-wide, so it affects every later HttpWebRequest. The
                ' inner Catch keeps a rejected setting from aborting the request.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Catch
            End Try

            ' The only header added is a minimal browser-style User-Agent.
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(shortUrl), HttpWebRequest)
            request.AllowAutoRedirect = True
            request.Method = "GET"
            request.Timeout = 10000
            request.UserAgent = "Mozilla/5.0"

            ' The body is never read; Using disposes the response once the final URI has been
            ' taken.
            Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                If response.ResponseUri IsNot Nothing Then
                    Return response.ResponseUri.ToString()
                End If
            End Using
        Catch
        End Try

        Return ""
    End Function

End Class
