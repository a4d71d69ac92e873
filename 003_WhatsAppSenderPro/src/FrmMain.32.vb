' Builds the main dashboard and two sub-screens of FrmMain entirely in code, each time emptying
' pnlMainContent through ClearMainContent and filling it with new panels, labels and buttons.
' ShowDashboard and ShowImportOperations place fixed-size tiles through AddDashboardCardFixed, and
' each enabled tile's click handler calls another Show… method, so navigation runs tile click →
' handler → next screen. ShowSchoolInfo builds an edit form, fills it through
' LoadSchoolInfoToFields, and hands the text boxes and fingerprint check box to a SchoolInfoSaver
' whose OnSaveClick is wired to the save button. The screens share pnlMainContent and the
' form-level picSchoolLogo field, and positions are computed once when a screen is built, from
' whatever size its container has at that moment.
Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Lays the dashboard out as three rows on a fixed grid: row one holds the settings tile plus
    ''' the school card spanning two columns, rows two and three hold three tiles each. The exams
    ''' tile is passed Nothing with isEnabled False, so it is drawn grey and never reacts to clicks.
    ''' </summary>
    Private Sub ShowDashboard()
        ' Layout is held off while the old content is removed and the new title and card panel are
        ' docked, so the container settles once in ResumeLayout instead of after every change.
        pnlMainContent.SuspendLayout()
        ClearMainContent()

        ' Padding and AutoScroll are reset here because other screens change them; ShowSchoolInfo,
        ' for one, leaves a padding of 25/20.
        pnlMainContent.Padding = New Padding(0)
        pnlMainContent.AutoScroll = False
        pnlMainContent.BackColor = Color.FromArgb(245, 247, 250)


        ' ================= عنوان الصفحة =================
        Dim lblTitle As New Label()
        lblTitle.Text = "لوحة التحكم الرئيسية"
        lblTitle.Dock = DockStyle.Top
        lblTitle.Height = 65
        lblTitle.Padding = New Padding(0, 5, 0, 0)
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        lblTitle.Font = New Font("Cairo", 22, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
        lblTitle.BackColor = Color.FromArgb(245, 247, 250)

        ' ================= مساحة الكروت =================
        Dim pnlCards As New Panel()
        pnlCards.Name = "pnlDashboardCards"
        pnlCards.Dock = DockStyle.Fill
        pnlCards.BackColor = Color.FromArgb(245, 247, 250)
        pnlCards.Padding = New Padding(0)
        pnlCards.Margin = New Padding(0)

        ' The Fill panel must be added before the Top label. Docking is applied in reverse order
        ' of addition, so the label claims its 65 pixels first and the cards panel takes only the
        ' rest; the other order would let the cards run under the title.
        pnlMainContent.Controls.Add(pnlCards)
        pnlMainContent.Controls.Add(lblTitle)

        ' Forcing layout now gives pnlCards its docked size before ClientSize.Width is read below.
        ' Without it the width would still be the default width of a new Panel, and the centring
        ' would collapse to the 20-pixel minimum.
        pnlMainContent.ResumeLayout(True)
        pnlMainContent.PerformLayout()

        ' ================= قياسات ثابتة =================
        Dim cardWidth As Integer = 280
        Dim cardHeight As Integer = 145

        Dim gapX As Integer = 25
        Dim gapY As Integer = 25

        Dim topY As Integer = 5

        ' ================= تثبيت الصف الثلاثي على اليمين =================
        Dim totalWidth As Integer = cardWidth * 3 + gapX * 2

        ' تمركز الصف الثاني
        Dim secondRowRightMargin As Integer = Math.Max(20, (pnlCards.ClientSize.Width - totalWidth) \ 2)
        ' The three columns are x offsets measured from the left edge, with column 1 leftmost.
        ' With a card-panel width of 1290: margin = (1290 − 890) \ 2 = 200, column 1 = 200, column
        ' 2 = 200 + 305 = 505, column 3 = 200 + 610 = 810. Below a width of 930 the margin is held
        ' at 20.
        Dim indentedColumn3 As Integer = secondRowRightMargin + (cardWidth * 2 + gapX * 2)
        Dim indentedColumn2 As Integer = secondRowRightMargin + cardWidth + gapX
        Dim indentedColumn1 As Integer = secondRowRightMargin

        ' الصف الأول: نفس أبعاد الصف الثاني وتمركزه
        Dim firstRowSchoolTop As Integer = topY
        ' Rows advance by the card height plus the gap: row one at 5, row two at 5 + 145 + 25 =
        ' 175, row three at 175 + 170 = 345.
        Dim rowTwoY As Integer = firstRowSchoolTop + cardHeight + gapY
        Dim rowThreeY As Integer = rowTwoY + cardHeight + gapY
        ' Two cards plus one gap (585) makes the school card start at column 2 and end exactly
        ' where column 3's card ends (810 + 280 = 1090 in the example above), so it fills the
        ' space of two tiles.
        Dim firstRowSchoolWidth As Integer = cardWidth * 2 + gapX

        ' ================= الصف الأول =================
        ' 2- بطاقة بيانات المدرسة
        If GetSystemSetting("ShowSchoolCard", "1") = "1" Then
            Dim schoolCard As Panel = CreateDashboardSchoolInfoCard(indentedColumn2, firstRowSchoolTop, firstRowSchoolWidth, cardHeight)
            pnlCards.Controls.Add(schoolCard)
        End If

        ' 1- الإعداد الرئيسي
        AddDashboardCardFixed(
            pnlCards,
            "إعداد المنصة",
            "إعدادات الربط والنظام والنسخ الاحتياطي والمستخدمين",
            indentedColumn1, firstRowSchoolTop,
            cardWidth, cardHeight,
            Color.FromArgb(35, 45, 65),
            AddressOf btnSettingsDashboard_Click,
            True
        )

        ' ================= الصف الثاني =================
        ' 3- استيراد البيانات
        AddDashboardCardFixed(
            pnlCards,
            "استيراد البيانات",
            "استيراد الطلاب والمعلمين ومزامنة البيانات",
            indentedColumn3, rowTwoY,
            cardWidth, cardHeight,
            Color.FromArgb(0, 130, 170),
            AddressOf btnImportDashboard_Click,
            True
        )

        ' 4- نظام البصمة
        AddDashboardCardFixed(
            pnlCards,
            "نظام البصمة",
            "الأجهزة وسحب بيانات الحضور",
            indentedColumn2, rowTwoY,
            cardWidth, cardHeight,
            Color.FromArgb(90, 90, 150),
            AddressOf btnFingerprintDashboard_Click,
            True
        )

        ' 5- الحضور والانصراف
        AddDashboardCardFixed(
            pnlCards,
            "الحضور والانصراف",
            "التحضير اليومي والغياب والتأخر",
            indentedColumn1, rowTwoY,
            cardWidth, cardHeight,
            Color.FromArgb(0, 150, 90),
            AddressOf btnAttendanceDashboard_Click,
            True
        )

        ' ================= الصف الثالث =================
        ' 6- الرسائل والتواصل
        AddDashboardCardFixed(
            pnlCards,
            "الرسائل والتواصل",
            "الإرسال الموحد والقوالب وسجل الرسائل",
            indentedColumn3, rowThreeY,
            cardWidth, cardHeight,
            Color.FromArgb(20, 120, 80),
            AddressOf btnWhatsAppDashboard_Click,
            True
        )

        ' 7- الاختبارات
        AddDashboardCardFixed(
            pnlCards,
            "الاختبارات",
            "قريبًا - اللجان وأرقام الجلوس والقاعات",
            indentedColumn2, rowThreeY,
            cardWidth, cardHeight,
            Color.FromArgb(180, 120, 40),
            Nothing,
            False
        )

        ' 8- التقارير
        AddDashboardCardFixed(
            pnlCards,
            "التقارير",
            "تقارير الطلاب والحضور والرسائل",
            indentedColumn1, rowThreeY,
            cardWidth, cardHeight,
            Color.FromArgb(120, 80, 150),
            AddressOf btnReportsDashboard_Click,
            True
        )

        ' The handler only repaints the cards panel. Card positions were fixed above from the size
        ' at build time and are not recomputed when the panel is resized. Each ShowDashboard call
        ' creates a new pnlCards, so handlers do not pile up on one panel.
        AddHandler pnlCards.SizeChanged, Sub(sender, e)
                                             Dim pnl = CType(sender, Panel)
                                             If pnl IsNot Nothing Then pnl.Invalidate()
                                         End Sub

    End Sub

    ' دالة مخصصة لإنشاء بطاقة بيانات المدرسة بتنسيق أفقي احترافي
    Private Function CreateDashboardSchoolInfoCard(cardLeft As Integer, cardTop As Integer, cardWidth As Integer, cardHeight As Integer) As Panel
        ' Builds a white card of the given bounds: an 8-pixel colour strip docked on the right, a
        ' 150-pixel zoomed logo box at x 100, and four right-aligned labels starting at x 305 for
        ' the heading, school name, ministry number and principal.
        Dim schoolCardPanel As New Panel()
        schoolCardPanel.Name = "pnlDashboardSchoolInfo"
        schoolCardPanel.Left = cardLeft
        schoolCardPanel.Top = cardTop
        schoolCardPanel.Width = cardWidth
        schoolCardPanel.Height = cardHeight
        schoolCardPanel.BackColor = Color.White
        schoolCardPanel.Cursor = Cursors.Hand

        ' === شريط التمييز الأفقي على اليمين (RTL) ===
        Dim pnlSideIndicator As New Panel()
        pnlSideIndicator.Dock = DockStyle.Right
        pnlSideIndicator.Width = 8
        pnlSideIndicator.BackColor = Color.FromArgb(52, 152, 219) ' لون بيانات المدرسة الأساسي
        schoolCardPanel.Controls.Add(pnlSideIndicator)


        ' === LOGO CONTAINER (يسار) - صندوق شعار المدرسة المستقل ===
        Dim picDashboardLogo As New PictureBox()
        picDashboardLogo.Name = "picDashboardSchoolLogo"
        picDashboardLogo.Left = 100
        picDashboardLogo.Top = 7
        picDashboardLogo.Width = 150
        picDashboardLogo.Height = 150
        picDashboardLogo.SizeMode = PictureBoxSizeMode.Zoom
        picDashboardLogo.BackColor = Color.White
        picDashboardLogo.BorderStyle = BorderStyle.None

        ' تحميل شعار المدرسة
        LoadDashboardSchoolLogo(picDashboardLogo)
        ' The logo is loaded into the picture box before it is added to the card, so it appears
        ' already filled when the card is shown.
        schoolCardPanel.Controls.Add(picDashboardLogo)

        ' === NAME & CODE LABEL (يمين) ===
        Dim schoolName As String = ""
        ' The three values start empty. If they are still empty after GetDashboardSchoolInfo, each
        ' label shows only its caption.
        Dim schoolCode As String = ""
        ' جلب بيانات المدرسة
        Dim principalName As String = ""
        GetDashboardSchoolInfo(schoolName, schoolCode, principalName)
        Dim customPadding As Integer = 15
        ' Text room is the card width minus 15 pixels on each side. For the 585-pixel dashboard
        ' card that is 555, and the labels span x 305 to 555, to the right of the logo box, which
        ' ends at x 250.
        Dim labelTextWidth As Integer = cardWidth - (customPadding * 2) ' العرض المتاح للنص
        Dim logoWidth As Integer = 305 ' مساحة مكان الصورة الثابتة
        Dim labelX As Integer = logoWidth
        ' The label width is positive only when cardWidth is greater than 335, because the fixed
        ' 305-pixel logo area and the 30 pixels of padding are taken out of it. In the dashboard
        ' case it is 555 − 305 = 250.
        Dim labelWidth As Integer = labelTextWidth - logoWidth

        ' === عنوان البطاقة ===
        Dim lblSchoolName As New Label()
        lblSchoolName.Text = "بيانات المدرسة"
        lblSchoolName.AutoSize = False
        lblSchoolName.Left = labelX
        lblSchoolName.Top = 42
        lblSchoolName.Width = labelWidth
        lblSchoolName.Height = customPadding * 2
        lblSchoolName.Font = New Font("Cairo", 12, FontStyle.Bold)
        lblSchoolName.ForeColor = Color.FromArgb(35, 45, 65)
        lblSchoolName.TextAlign = ContentAlignment.MiddleRight
        lblSchoolName.RightToLeft = RightToLeft.Yes
        lblSchoolName.BackColor = Color.Transparent
        ' The label tops step 42, 68, 90 and 108, each below the last, and the lowest label ends
        ' at 132, inside the 145-pixel card.
        schoolCardPanel.Controls.Add(lblSchoolName)

        ' === تسمية اسم المدرسة ===
        Dim lblSchoolNameValue As New Label()
        lblSchoolNameValue.Text = "اسم المدرسة: " & schoolName
        lblSchoolNameValue.AutoSize = False
        lblSchoolNameValue.Left = labelX
        lblSchoolNameValue.Top = 68
        lblSchoolNameValue.Width = labelWidth
        lblSchoolNameValue.Height = 28
        lblSchoolNameValue.Font = New Font("Cairo", 10, FontStyle.Bold)
        lblSchoolNameValue.ForeColor = Color.FromArgb(35, 45, 65)
        lblSchoolNameValue.TextAlign = ContentAlignment.MiddleRight
        lblSchoolNameValue.RightToLeft = RightToLeft.Yes
        lblSchoolNameValue.BackColor = Color.Transparent
        schoolCardPanel.Controls.Add(lblSchoolNameValue)

        ' === تسمية كود المدرسة ===
        Dim lblCodeValue As New Label()
        lblCodeValue.Text = "الرقم الوزاري: " & schoolCode
        lblCodeValue.AutoSize = False
        lblCodeValue.Left = labelX
        lblCodeValue.Top = 90
        lblCodeValue.Width = labelWidth
        lblCodeValue.Height = 24
        lblCodeValue.Font = New Font("Cairo", 9, FontStyle.Regular)
        lblCodeValue.ForeColor = Color.FromArgb(100, 110, 125)
        lblCodeValue.TextAlign = ContentAlignment.MiddleRight
        lblCodeValue.RightToLeft = RightToLeft.Yes
        lblCodeValue.BackColor = Color.Transparent
        schoolCardPanel.Controls.Add(lblCodeValue)

        ' === تسمية اسم المدير ===
        Dim lblPrincipal As New Label()
        lblPrincipal.Text = "مدير المدرسة: " & principalName
        lblPrincipal.AutoSize = False
        lblPrincipal.Left = labelX
        lblPrincipal.Top = 108
        lblPrincipal.Width = labelWidth
        lblPrincipal.Height = 24
        lblPrincipal.Font = New Font("Cairo", 9, FontStyle.Regular)
        lblPrincipal.ForeColor = Color.FromArgb(100, 110, 125)
        lblPrincipal.TextAlign = ContentAlignment.MiddleRight
        lblPrincipal.RightToLeft = RightToLeft.Yes
        lblPrincipal.BackColor = Color.Transparent
        schoolCardPanel.Controls.Add(lblPrincipal)

        ' إحضار اللوغو للأمام
        picDashboardLogo.BringToFront()
        ' The logo box was added before the labels and is then brought to the front, so it is
        ' drawn above anything added after it.
        Return schoolCardPanel
    End Function

    ''' <summary>
    ''' Creates one tile as a panel holding a title label docked at the top (75 pixels, text at the
    ''' bottom) and a subtitle label filling the rest, then adds the panel to parentPanel at the
    ''' given bounds. isEnabled chooses between the given colour with a hand cursor and a fixed grey
    ''' with the default cursor.
    ''' </summary>
    Private Sub AddDashboardCardFixed(
    parentPanel As Panel,
    title As String,
    subtitle As String,
    x As Integer,
    y As Integer,
    w As Integer,
    h As Integer,
    backColorValue As Color,
    clickHandler As EventHandler,
    Optional isEnabled As Boolean = True)

        Dim cardPanel As New Panel()
        cardPanel.Width = w
        cardPanel.Height = h
        cardPanel.Left = x
        cardPanel.Top = y

        ' لون الخلفية
        If isEnabled Then
            ' backColorValue is used only for enabled tiles; disabled tiles ignore it and are
            ' always grey.
            cardPanel.BackColor = backColorValue
            cardPanel.Cursor = Cursors.Hand
        Else
            ' Disabled tiles show a plain cursor on the panel and on both labels, so nothing
            ' suggests that they can be clicked.
            cardPanel.BackColor = Color.FromArgb(175, 175, 175)
            cardPanel.Cursor = Cursors.Default
        End If

        ' العنوان
        Dim lblTitle As New Label()
        lblTitle.Text = title
        lblTitle.Dock = DockStyle.Top
        lblTitle.Height = 75
        lblTitle.TextAlign = ContentAlignment.BottomCenter
        lblTitle.Font = New Font("Cairo", 15, FontStyle.Bold)
        If isEnabled Then
            lblTitle.ForeColor = Color.White
            lblTitle.Cursor = Cursors.Hand
        Else
            lblTitle.ForeColor = Color.FromArgb(240, 240, 240)
            lblTitle.Cursor = Cursors.Default
        End If

        ' الشرح
        Dim lblSub As New Label()
        lblSub.Text = subtitle
        lblSub.Dock = DockStyle.Fill
        lblSub.TextAlign = ContentAlignment.TopCenter
        lblSub.Font = New Font("Cairo", 9, FontStyle.Regular)
        If isEnabled Then
            lblSub.ForeColor = Color.FromArgb(230, 230, 230)
            lblSub.Cursor = Cursors.Hand
        Else
            lblSub.ForeColor = Color.FromArgb(225, 225, 225)
            lblSub.Cursor = Cursors.Default
        End If

        ' الفعالية
        If isEnabled AndAlso clickHandler IsNot Nothing Then
            ' The two labels cover the whole panel, so a click on them would not reach the panel's
            ' own Click event. The handler is therefore attached to all three. A null handler or a
            ' disabled tile leaves the tile inert.
            AddHandler cardPanel.Click, clickHandler
            AddHandler lblTitle.Click, clickHandler
            AddHandler lblSub.Click, clickHandler
        End If

        ' The Fill subtitle is added before the Top title for the same docking reason as on the
        ' dashboard, so the title keeps its 75 pixels.
        cardPanel.Controls.Add(lblSub)
        cardPanel.Controls.Add(lblTitle)
        parentPanel.Controls.Add(cardPanel)
    End Sub

    ''' <summary>
    ''' Each dashboard handler only switches screens. The one for the fingerprint tile is the only
    ''' one that checks a condition first.
    ''' </summary>
    Private Sub btnSettingsDashboard_Click(sender As Object, e As EventArgs)
        ShowSettingsTiles()
    End Sub

    Private Sub btnImportDashboard_Click(sender As Object, e As EventArgs)
        ShowImportTiles()
    End Sub

    Private Sub btnFingerprintDashboard_Click(sender As Object, e As EventArgs)
        ' When fingerprint support is off, a message is shown and the fingerprint screen is not
        ' opened at all.
        If Not IsFingerprintEnabled() Then
            ShowFingerprintDisabledMessage()
            Exit Sub
        End If
        ShowFingerprintTiles()
    End Sub

    Private Sub btnAttendanceDashboard_Click(sender As Object, e As EventArgs)
        ShowAttendanceTiles()
    End Sub

    Private Sub btnWhatsAppDashboard_Click(sender As Object, e As EventArgs)
        ShowMessagesTiles()
    End Sub

    Private Sub btnNoorUploadDashboard_Click(sender As Object, e As EventArgs)
        ShowNoorUpload()
    End Sub

    Private Sub btnReportsDashboard_Click(sender As Object, e As EventArgs)
        ShowReportsTiles()
    End Sub

    ''' <summary>
    ''' The designer-wired messages button leads to the same screen as the dashboard's messages
    ''' tile.
    ''' </summary>
    Private Sub btnMessages_Click(sender As Object, e As EventArgs) Handles btnMessages.Click
        ' استدعاء Tiles الرسائل والإرسال
        ShowMessagesTiles()
    End Sub

    ''' <summary>
    ''' Builds the import screen with two columns: teacher import and teacher list stacked in one
    ''' column, and student import at the top of the column to its left. Unlike ShowDashboard, it
    ''' does not suspend layout or reset padding and AutoScroll.
    ''' </summary>
    Private Sub ShowImportOperations()
        ClearMainContent()
        pnlMainContent.BackColor = Color.FromArgb(245, 247, 250)

        ' ================= عنوان الصفحة =================
        Dim lblTitle As New Label()
        lblTitle.Text = "عمليات الاستيراد"
        lblTitle.Dock = DockStyle.Top
        lblTitle.Height = 80
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        lblTitle.Font = New Font("Cairo", 22, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
        lblTitle.BackColor = Color.FromArgb(245, 247, 250)

        ' ================= مساحة الكروت =================
        Dim pnlCards As New Panel()
        pnlCards.Dock = DockStyle.Fill
        pnlCards.BackColor = Color.FromArgb(245, 247, 250)

        ' The Fill card panel goes in before the Top title so the title keeps its 80 pixels.
        pnlMainContent.Controls.Add(pnlCards)
        pnlMainContent.Controls.Add(lblTitle)

        ' ================= قياس الكروت =================
        Dim cardWidth As Integer = 300
        ' The second teacher tile sits at startY + cardHeight + 25 = 60 + 150 + 25 = 235, leaving
        ' a 25-pixel gap below the first.
        Dim cardHeight As Integer = 150
        Dim gapX As Integer = 25
        Dim startY As Integer = 60
        ' Start measuring from the right side
        Dim rightMargin As Integer = 320
        ' Columns are measured leftwards from the right edge of pnlMainContent. For example, a
        ' width of 1400 gives col1X = 1400 − 320 − 300 − 25 − 300 = 455 and col2X = 455 − 25 − 300
        ' = 130. Below a width of 1270 col1X is held at cardWidth + gapX, so col2X stays at 0
        ' and the student tile is not placed off the left edge.
        Dim col1X As Integer = Math.Max(cardWidth + gapX, pnlMainContent.Width - rightMargin - cardWidth - gapX - cardWidth)
        Dim col2X As Integer = col1X - gapX - cardWidth


        ' ================= استيراد المعلمين =================
        AddDashboardCardFixed(
            pnlCards,
            "استيراد المعلمين",
            "أسماء المعلمين وبياناتهم",
            col1X, startY,
            cardWidth, cardHeight,
            Color.FromArgb(0, 130, 170),
            AddressOf btnImportTeachersDashboard_Click,
            True
        )

        ' ================= عرض المعلمين (الكرت الجديد) =================
        AddDashboardCardFixed(
            pnlCards,
            "عرض المعلمين",
            "عرض بيانات المعلمين بعد الاستيراد",
            col1X, startY + cardHeight + 25,
            cardWidth, cardHeight,
            Color.FromArgb(52, 152, 219),
            AddressOf btnShowTeachersDashboard_Click,
            True
        )

        ' ================= استيراد الطلاب =================
        AddDashboardCardFixed(
            pnlCards,
            "استيراد الطلاب",
            "الطلاب وأولياء الأمور من Excel",
            col2X, startY,
            cardWidth, cardHeight,
            Color.FromArgb(0, 150, 90),
            AddressOf btnImportStudentsDashboard_Click,
            True
        )
    End Sub

    ''' <summary>
    ''' Opens the teacher list after an import.
    ''' </summary>
    Private Sub btnShowTeachersDashboard_Click(sender As Object, e As EventArgs)
        ShowTeachers()
    End Sub

    ''' <summary>
    ''' Leads to the same import screen as the dashboard's import tile.
    ''' </summary>
    Private Sub btnImportSchoolDashboard_Click(sender As Object, e As EventArgs)
        ShowImportTiles()
    End Sub

    ''' <summary>
    ''' Builds the school-details screen: a logo card on the left, a six-field form card on the
    ''' right, a full-width map-link card under them, then the fingerprint check box, save button
    ''' and back button. It loads the stored values into the fields before the save button is wired.
    ''' </summary>
    Private Sub ShowSchoolInfo()
        ' إعداد قسم بيانات المدرسة بتنسيق بطاقات المنصة مع لوجو بجانب البيانات لتقليل الفراغات
        ClearMainContent()
        pnlMainContent.BackColor = Color.FromArgb(245, 247, 250)
        ' This padding stays on pnlMainContent after the screen is left, which is why
        ' ShowDashboard resets it.
        pnlMainContent.Padding = New Padding(25, 20, 25, 20)
        pnlMainContent.AutoScroll = False

        ' pnlSchool is added before anything is sized from it. Layout is not suspended here, so
        ' the Fill dock already gives it its real width when the bounds below read it.
        Dim pnlSchool As New Panel()
        pnlSchool.BackColor = Color.White
        pnlSchool.Dock = DockStyle.Fill
        pnlSchool.RightToLeft = RightToLeft.Yes
        pnlMainContent.Controls.Add(pnlSchool)

        Dim lblTitle As New Label()
        lblTitle.Text = "بيانات المدرسة"
        ' Math.Max keeps the title at least 100 pixels wide if the panel is still narrow. The
        ' anchors then stretch it with the panel.
        lblTitle.SetBounds(40, 32, Math.Max(100, pnlSchool.Width - 80), 34)
        lblTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblTitle.RightToLeft = RightToLeft.No
        lblTitle.TextAlign = ContentAlignment.MiddleRight
        lblTitle.Font = New Font("Cairo", 15, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)

        Dim lblSubTitle As New Label()
        lblSubTitle.Text = "تعبئة بيانات المدرسة الأساسية لاستخدامها في الرسائل والتقارير وتطبيق ولي الأمر"
        lblSubTitle.SetBounds(40, 66, Math.Max(100, pnlSchool.Width - 80), 24)
        lblSubTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblSubTitle.RightToLeft = RightToLeft.No
        lblSubTitle.TextAlign = ContentAlignment.MiddleRight
        lblSubTitle.Font = New Font("Cairo", 8.5, FontStyle.Regular)
        lblSubTitle.ForeColor = Color.FromArgb(140, 150, 165)

        pnlSchool.Controls.Add(lblTitle)
        pnlSchool.Controls.Add(lblSubTitle)

        Dim cardTop As Integer = 105
        Dim cardOuterMargin As Integer = 40
        Dim cardGap As Integer = 24
        ' The cards are sized for at least 760 pixels even when the panel is narrower, in which
        ' case they extend past its visible area.
        Dim availableCardWidth As Integer = Math.Max(760, pnlSchool.ClientSize.Width - (cardOuterMargin * 2))
        ' The logo card takes 27 percent of the available width, clamped to 220–250. With 1000
        ' available: 270 becomes 250, and the form card gets 1000 − 250 − 24 = 726.
        Dim logoCardWidth As Integer = Math.Max(220, Math.Min(250, CInt(availableCardWidth * 0.27)))
        Dim formCardWidth As Integer = availableCardWidth - logoCardWidth - cardGap
        ' The form card never drops below 540 pixels. With 760 available: the logo card is 220,
        ' which leaves 516 for the form, so the form becomes 540 and the logo card becomes
        ' Max(200, 760 − 564) = 200.
        If formCardWidth < 540 Then
            formCardWidth = 540
            logoCardWidth = Math.Max(200, availableCardWidth - formCardWidth - cardGap)
        End If
        Dim cardHeight As Integer = 275
        ' The logo card's left edge sits 40 pixels in from the left. The form card is aligned so
        ' that its right edge sits 40 pixels in from the right.
        Dim logoRight As Integer = cardOuterMargin
        Dim formLeft As Integer = pnlSchool.ClientSize.Width - cardOuterMargin - formCardWidth

        Dim pnlLogoCard As New Panel()
        pnlLogoCard.SetBounds(logoRight, cardTop, logoCardWidth, cardHeight)
        pnlLogoCard.BackColor = Color.White
        pnlLogoCard.Anchor = AnchorStyles.Top Or AnchorStyles.Left

        Dim lblLogoTitle As New Label()
        lblLogoTitle.Text = "شعار المدرسة"
        lblLogoTitle.SetBounds(8, 0, pnlLogoCard.Width - 24, 28)
        lblLogoTitle.RightToLeft = RightToLeft.Yes
        lblLogoTitle.TextAlign = ContentAlignment.MiddleCenter
        lblLogoTitle.Font = New Font("Cairo", 11.5, FontStyle.Bold)
        lblLogoTitle.ForeColor = Color.FromArgb(35, 45, 65)

        Dim pnlLogoTopLine As New Panel()
        pnlLogoTopLine.Width = 5
        pnlLogoTopLine.Height = 215
        ' Each card's accent strip is 5 pixels wide, placed 8 pixels in from the card's right edge
        ' and anchored right so it stays there.
        pnlLogoTopLine.Left = pnlLogoCard.Width - 8
        pnlLogoTopLine.Top = 34
        pnlLogoTopLine.BackColor = Color.FromArgb(0, 150, 90)
        pnlLogoTopLine.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        ' The picture box is stored in the form-level field rather than a local, so other members
        ' of the form can reach the one currently on screen. Each visit replaces it.
        picSchoolLogo = New PictureBox()
        picSchoolLogo.Name = "picSchoolLogo"
        picSchoolLogo.Left = 14
        picSchoolLogo.Top = 42
        ' The picture is 42 pixels narrower than its card, with a minimum of 170. A 250-pixel card
        ' gives 208.
        picSchoolLogo.Width = Math.Max(170, pnlLogoCard.Width - 42)
        picSchoolLogo.Height = 160
        picSchoolLogo.SizeMode = PictureBoxSizeMode.Zoom
        picSchoolLogo.BackColor = Color.White
        picSchoolLogo.BorderStyle = BorderStyle.FixedSingle

        Dim logoButtonGap As Integer = 7
        Dim removeLogoButtonWidth As Integer = 72
        ' The two buttons together span the picture's width. For a 208-pixel picture: choose = 208
        ' − 72 − 7 = 129, and delete starts at 14 + 129 + 7 = 150 and ends at 222, the picture's
        ' right edge.
        Dim chooseLogoButtonWidth As Integer = Math.Max(110, picSchoolLogo.Width - removeLogoButtonWidth - logoButtonGap)

        Dim btnChooseLogo As New Button()
        btnChooseLogo.Name = "btnChooseLogo"
        btnChooseLogo.Text = "اختيار الشعار"
        btnChooseLogo.SetBounds(picSchoolLogo.Left, 218, chooseLogoButtonWidth, 36)
        StyleActionButton(btnChooseLogo, Color.FromArgb(52, 152, 219))
        AddHandler btnChooseLogo.Click, AddressOf btnChooseSchoolLogo_Click

        Dim btnClearLogo As New Button()
        btnClearLogo.Name = "btnClearLogo"
        btnClearLogo.Text = "حذف"
        btnClearLogo.SetBounds(btnChooseLogo.Right + logoButtonGap, 218, removeLogoButtonWidth, 36)
        StyleActionButton(btnClearLogo, Color.FromArgb(192, 57, 43))
        AddHandler btnClearLogo.Click, AddressOf btnClearSchoolLogo_Click

        pnlLogoCard.Controls.Add(lblLogoTitle)
        pnlLogoCard.Controls.Add(pnlLogoTopLine)
        pnlLogoCard.Controls.Add(picSchoolLogo)
        pnlLogoCard.Controls.Add(btnChooseLogo)
        pnlLogoCard.Controls.Add(btnClearLogo)
        pnlSchool.Controls.Add(pnlLogoCard)

        Dim pnlSchoolForm As New Panel()
        pnlSchoolForm.SetBounds(formLeft, cardTop, formCardWidth, cardHeight)
        pnlSchoolForm.BackColor = Color.White
        ' The form card is anchored to the right, matching its right-aligned placement, while the
        ' logo card is anchored to the left.
        pnlSchoolForm.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlSchoolForm.RightToLeft = RightToLeft.Yes

        Dim lblFormTitle As New Label()
        lblFormTitle.Text = "البيانات الأساسية"
        lblFormTitle.SetBounds(15, 0, pnlSchoolForm.Width - 38, 28)
        lblFormTitle.RightToLeft = RightToLeft.Yes
        lblFormTitle.TextAlign = ContentAlignment.MiddleCenter
        lblFormTitle.Font = New Font("Cairo", 11.5, FontStyle.Bold)
        lblFormTitle.ForeColor = Color.FromArgb(35, 45, 65)

        Dim pnlFormTopLine As New Panel()
        pnlFormTopLine.Width = 5
        pnlFormTopLine.Height = 215
        pnlFormTopLine.Left = pnlSchoolForm.Width - 8
        pnlFormTopLine.Top = 34
        pnlFormTopLine.BackColor = Color.FromArgb(35, 45, 65)
        pnlFormTopLine.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        pnlSchoolForm.Controls.Add(lblFormTitle)
        pnlSchoolForm.Controls.Add(pnlFormTopLine)

        ' inputTopMargin serves as the inputs' left offset (18) and inputRightMargin as the space
        ' kept right of the labels (26).
        Dim inputTopMargin As Integer = 18
        Dim inputRightMargin As Integer = 26
        Dim labelGap As Integer = 12
        ' Labels take 30 percent of the form width, clamped to 150–185. A 726-pixel form gives 185
        ' for the labels and 726 − 18 − 26 − 185 − 12 = 485 for the inputs.
        Dim labelWidth As Integer = Math.Max(150, Math.Min(185, CInt(pnlSchoolForm.Width * 0.3)))
        Dim defaultInputWidth As Integer = pnlSchoolForm.Width - inputTopMargin - inputRightMargin - labelWidth - labelGap
        If defaultInputWidth < 260 Then defaultInputWidth = 260

        Dim rowHeight As Integer = 31
        Dim rowGap As Integer = 38
        Dim firstInputTop As Integer = 38
        Dim inputLeft As Integer = inputTopMargin
        ' Labels go just right of the inputs, but never past the right margin. For the 726 case
        ' both terms are 515. Because the form is at least 540, the 260 floor on input width is
        ' never reached.
        Dim labelLeft As Integer = Math.Min(pnlSchoolForm.Width - inputRightMargin - labelWidth, inputLeft + defaultInputWidth + labelGap)

        ' The six rows sit at 38, 76, 114, 152, 190 and 228. The last ends at 259, inside the
        ' 275-pixel card.
        Dim txtSchoolName = CreateSchoolTextBox("txtSchoolName", inputLeft, firstInputTop, defaultInputWidth, rowHeight)
        Dim txtSchoolCode = CreateSchoolTextBox("txtSchoolCode", inputLeft, firstInputTop + rowGap, defaultInputWidth, rowHeight)
        Dim txtEducationDept = CreateSchoolTextBox("txtEducationDept", inputLeft, firstInputTop + rowGap * 2, defaultInputWidth, rowHeight)
        Dim txtPrincipalName = CreateSchoolTextBox("txtPrincipalName", inputLeft, firstInputTop + rowGap * 3, defaultInputWidth, rowHeight)
        Dim txtSchoolMobile = CreateSchoolTextBox("txtSchoolMobile", inputLeft, firstInputTop + rowGap * 4, defaultInputWidth, rowHeight)
        Dim txtSchoolPhone = CreateSchoolTextBox("txtSchoolPhone", inputLeft, firstInputTop + rowGap * 5, defaultInputWidth, rowHeight)
        ' The phone fields are switched to left-to-right and centred so that digit strings show in
        ' their natural order inside the right-to-left form.
        txtSchoolMobile.RightToLeft = RightToLeft.No
        txtSchoolPhone.RightToLeft = RightToLeft.No
        txtSchoolMobile.TextAlign = HorizontalAlignment.Center
        txtSchoolPhone.TextAlign = HorizontalAlignment.Center

        AddSchoolLabel(pnlSchoolForm, "اسم المدرسة", labelLeft, firstInputTop, labelWidth, rowHeight)
        AddSchoolLabel(pnlSchoolForm, "رقم المدرسة الوزاري", labelLeft, firstInputTop + rowGap, labelWidth, rowHeight)
        AddSchoolLabel(pnlSchoolForm, "الإدارة التعليمية", labelLeft, firstInputTop + rowGap * 2, labelWidth, rowHeight)
        AddSchoolLabel(pnlSchoolForm, "اسم المدير", labelLeft, firstInputTop + rowGap * 3, labelWidth, rowHeight)
        AddSchoolLabel(pnlSchoolForm, "جوال المدرسة / المدير", labelLeft, firstInputTop + rowGap * 4, labelWidth, rowHeight)
        AddSchoolLabel(pnlSchoolForm, "هاتف المدرسة", labelLeft, firstInputTop + rowGap * 5, labelWidth, rowHeight)

        pnlSchoolForm.Controls.Add(txtSchoolName)
        pnlSchoolForm.Controls.Add(txtSchoolCode)
        pnlSchoolForm.Controls.Add(txtEducationDept)
        pnlSchoolForm.Controls.Add(txtPrincipalName)
        pnlSchoolForm.Controls.Add(txtSchoolMobile)
        pnlSchoolForm.Controls.Add(txtSchoolPhone)
        pnlSchool.Controls.Add(pnlSchoolForm)

        ' The map card starts 18 pixels below the cards, at 105 + 275 + 18 = 398, and ends at 498.
        Dim mapTop As Integer = cardTop + cardHeight + 18

        Dim pnlMapCard As New Panel()
        pnlMapCard.Left = cardOuterMargin
        pnlMapCard.Top = mapTop
        ' The map card spans the full inner width, with a minimum of 300. It is anchored left and
        ' right so it keeps its margins as the panel resizes.
        pnlMapCard.Width = Math.Max(300, pnlSchool.ClientSize.Width - (cardOuterMargin * 2))
        pnlMapCard.Height = 100
        pnlMapCard.BackColor = Color.White
        pnlMapCard.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        Dim lblMapTitle As New Label()
        lblMapTitle.Text = "موقع المدرسة"
        lblMapTitle.SetBounds(15, 0, pnlMapCard.Width - 38, 28)
        lblMapTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblMapTitle.RightToLeft = RightToLeft.Yes
        lblMapTitle.TextAlign = ContentAlignment.MiddleCenter
        lblMapTitle.Font = New Font("Cairo", 11.5, FontStyle.Bold)
        lblMapTitle.ForeColor = Color.FromArgb(35, 45, 65)

        Dim pnlMapLine As New Panel()
        pnlMapLine.Width = 5
        pnlMapLine.Height = 70
        pnlMapLine.Left = pnlMapCard.Width - 8
        pnlMapLine.Top = 28
        pnlMapLine.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlMapLine.BackColor = Color.FromArgb(52, 152, 219)

        ' The URL box is 58 pixels narrower than its card, with a minimum of 200. It is
        ' left-to-right and left-aligned because it holds a link.
        Dim txtSchoolMapUrl = CreateSchoolTextBox("txtSchoolMapUrl", 15, 37, Math.Max(200, pnlMapCard.Width - 58), 31)
        txtSchoolMapUrl.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtSchoolMapUrl.RightToLeft = RightToLeft.No
        txtSchoolMapUrl.TextAlign = HorizontalAlignment.Left
        txtSchoolMapUrl.Font = New Font("Cairo", 8.5, FontStyle.Regular)

        Dim lblMapHint As New Label()
        lblMapHint.Text = "انسخ رابط موقع المدرسة من Google Maps والصقه هنا"
        lblMapHint.Left = 15
        lblMapHint.Top = 70
        lblMapHint.Width = pnlMapCard.Width - 55
        lblMapHint.Height = 22
        lblMapHint.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblMapHint.RightToLeft = RightToLeft.No
        lblMapHint.TextAlign = ContentAlignment.MiddleRight
        lblMapHint.Font = New Font("Cairo", 8.5, FontStyle.Regular)
        lblMapHint.ForeColor = Color.FromArgb(140, 150, 165)

        pnlMapCard.Controls.Add(lblMapTitle)
        pnlMapCard.Controls.Add(pnlMapLine)
        pnlMapCard.Controls.Add(txtSchoolMapUrl)
        pnlMapCard.Controls.Add(lblMapHint)
        pnlSchool.Controls.Add(pnlMapCard)

        Dim chkSchoolHasFingerprint As New CheckBox()
        chkSchoolHasFingerprint.Name = "chkSchoolHasFingerprint"
        chkSchoolHasFingerprint.Text = "لدى المدرسة أجهزة بصمة"
        chkSchoolHasFingerprint.AutoSize = True
        chkSchoolHasFingerprint.Font = New Font("Cairo", 9.5, FontStyle.Bold)
        chkSchoolHasFingerprint.ForeColor = Color.FromArgb(35, 45, 65)
        chkSchoolHasFingerprint.RightToLeft = RightToLeft.Yes
        chkSchoolHasFingerprint.CheckAlign = ContentAlignment.MiddleRight
        chkSchoolHasFingerprint.TextAlign = ContentAlignment.MiddleRight
        ' The box is ticked only when EnableFingerprintDevices reads "1", with "0" passed as the
        ' fallback argument.
        chkSchoolHasFingerprint.Checked = (GetSystemSetting("EnableFingerprintDevices", "0") = "1")
        ' With AutoSize already on, the width is known here, so the check box's right edge lines
        ' up with the map card's right edge, 8 pixels below it.
        chkSchoolHasFingerprint.Left = pnlMapCard.Right - chkSchoolHasFingerprint.Width
        chkSchoolHasFingerprint.Top = pnlMapCard.Bottom + 8
        chkSchoolHasFingerprint.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlSchool.Controls.Add(chkSchoolHasFingerprint)

        ' Stored values are loaded into the seven text boxes after all of them exist and before
        ' the saver is given references to them.
        LoadSchoolInfoToFields(txtSchoolName, txtSchoolCode, txtEducationDept, txtPrincipalName, txtSchoolMobile, txtSchoolPhone, txtSchoolMapUrl)

        Dim btnSaveSchool As New Button()
        btnSaveSchool.Text = "حفظ البيانات"
        btnSaveSchool.Width = 145
        btnSaveSchool.Height = 40
        ' The save button is centred under the cards, but never placed left of x 180. With only a
        ' Top anchor, it keeps its current position when the panel is resized.
        btnSaveSchool.Left = Math.Max(180, (pnlSchool.ClientSize.Width - btnSaveSchool.Width) \ 2)
        btnSaveSchool.Top = pnlMapCard.Bottom + 4
        btnSaveSchool.Anchor = AnchorStyles.Top
        StyleActionButton(btnSaveSchool, Color.FromArgb(0, 150, 90))
        ' The saver holds the same control instances shown on screen, so OnSaveClick reads
        ' whatever the user has typed and ticked at the moment of the click. Me is passed as
        ' MainForm.
        Dim schoolInfoSaver As New SchoolInfoSaver With {.txtSchoolInfo1 = txtSchoolName, .txtSchoolInfo2 = txtSchoolCode, .txtSchoolInfo3 = txtEducationDept, .txtSchoolInfo4 = txtPrincipalName, .txtSchoolInfo5 = txtSchoolMobile, .txtSchoolInfo6 = txtSchoolPhone, .txtSchoolInfo7 = txtSchoolMapUrl, .chkEnableFingerprintDevices = chkSchoolHasFingerprint, .MainForm = Me}
        ' The handler delegate keeps the saver object alive for as long as the button exists.
        AddHandler btnSaveSchool.Click, AddressOf schoolInfoSaver.OnSaveClick
        pnlSchool.Controls.Add(btnSaveSchool)

        Dim btnBack = CreateStandardScreenBackButton("btnBackSchoolInfo")
        btnBack.Left = 35
        ' The back button is placed 60 pixels above the panel's bottom at build time and anchored
        ' bottom-left, so it keeps that distance as the panel resizes.
        btnBack.Top = pnlSchool.ClientSize.Height - 60
        btnBack.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnBack.Click, AddressOf btnBackToDashboard_Click
        pnlSchool.Controls.Add(btnBack)
        btnBack.BringToFront()
        ' The save button, placed at 502, overlaps the row of the check box at 506, so it is
        ' brought to the front last and is drawn above the controls around it.
        btnSaveSchool.BringToFront()
    End Sub

End Class
