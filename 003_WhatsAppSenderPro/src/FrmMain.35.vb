' Builds the main form's dashboard and welcome screens in code from panels and labels. Most
' helpers take a parent panel plus a position and size, create their controls and attach them to
' that parent, so the caller decides the layout and must pass a parent that already exists. School
' details come either from GetDashboardSchoolInfo or from a direct SchoolInfo query, and group
' counts come from active contacts; database errors are swallowed and the screen falls back to
' placeholder text or zero. The weather helpers turn the text fields of a WeatherInfo into a
' single status word or symbol, and both use the same order of thresholds. The alerts card decides
' whether an update notice or a subscription notice comes first, then shifts its checklist rows
' below it.
Imports System.Data.SqlClient
Imports ClosedXML.Excel

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Draws one small weather reading as a 38-pixel-high transparent panel, with the title in the
    ''' top 17 pixels and the value from 17 to 35, both right-aligned for right-to-left text. Width
    ''' w is shared by the panel and both labels, so a longer value is clipped rather than wrapped.
    ''' </summary>
    Private Sub AddWeatherMetric(
    parent As Panel,
    x As Integer,
    y As Integer,
    w As Integer,
    title As String,
    valueText As String)

        Dim metricPanel As New Panel()
        metricPanel.Left = x
        metricPanel.Top = y
        metricPanel.Width = w
        metricPanel.Height = 38
        metricPanel.BackColor = Color.Transparent

        Dim lblTitle As New Label()
        lblTitle.Text = title
        lblTitle.Left = 0
        lblTitle.Top = 0
        lblTitle.Width = w
        lblTitle.Height = 17
        lblTitle.Font = New Font("Cairo", 7, FontStyle.Bold)
        lblTitle.ForeColor = Color.White
        lblTitle.BackColor = Color.Transparent
        lblTitle.TextAlign = ContentAlignment.MiddleRight
        lblTitle.RightToLeft = RightToLeft.Yes

        Dim lblValue As New Label()
        lblValue.Text = valueText
        lblValue.Left = 0
        lblValue.Top = 17
        lblValue.Width = w
        lblValue.Height = 18
        lblValue.Font = New Font("Cairo", 7, FontStyle.Regular)
        lblValue.ForeColor = Color.White
        lblValue.BackColor = Color.Transparent
        lblValue.TextAlign = ContentAlignment.MiddleRight
        lblValue.RightToLeft = RightToLeft.Yes

        metricPanel.Controls.Add(lblTitle)
        metricPanel.Controls.Add(lblValue)

        parent.Controls.Add(metricPanel)

    End Sub

    ''' <summary>
    ''' Builds a white strip that stretches with its parent (anchored left and right) and shows the
    ''' stats timestamp, the configured default city and the backup status, with a dark 7-pixel
    ''' accent docked on the right.
    ''' </summary>
    Private Sub AddWelcomeQuickInfoBar(
    parent As Panel,
    x As Integer,
    y As Integer,
    w As Integer,
    h As Integer)

        Dim bar As New Panel()
        bar.Left = x
        bar.Top = y
        bar.Width = w
        bar.Height = h
        bar.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        bar.BackColor = Color.White

        parent.Controls.Add(bar)

        Dim accent As New Panel()
        accent.Dock = DockStyle.Right
        accent.Width = 7
        accent.BackColor = Color.FromArgb(35, 45, 65)

        bar.Controls.Add(accent)

        ' The second argument to GetSystemSetting is the text shown when no DefaultCity setting is
        ' returned.
        Dim defaultCity As String = GetSystemSetting("DefaultCity", "غير محدد")
        Dim backupStatus As String = "مفعل"
        ' This is the moment the bar is built, not the time the data was last loaded, so the
        ' timestamp only moves when the bar is recreated.
        Dim lastUpdateText As String = DateTime.Now.ToString("yyyy/MM/dd - HH:mm")

        Dim lblUpdate As New Label()
        lblUpdate.Text = "آخر تحديث للإحصائيات: " & lastUpdateText
        lblUpdate.Left = 25
        lblUpdate.Top = 22
        lblUpdate.Width = 300
        lblUpdate.Height = 28
        lblUpdate.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblUpdate.ForeColor = Color.FromArgb(35, 45, 65)
        lblUpdate.TextAlign = ContentAlignment.MiddleRight
        lblUpdate.RightToLeft = RightToLeft.Yes

        Dim lblCity As New Label()
        lblCity.Text = "المدينة المعتمدة: " & defaultCity
        ' Centres the 300-pixel label in the bar's initial width: for w = 900 the left edge is
        ' 900/2 − 150 = 300. It has no anchor, so it keeps that left position when the bar is
        ' widened.
        lblCity.Left = CInt(w / 2 - 150)
        lblCity.Top = 22
        lblCity.Width = 300
        lblCity.Height = 28
        lblCity.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblCity.ForeColor = Color.FromArgb(35, 45, 65)
        lblCity.TextAlign = ContentAlignment.MiddleCenter
        lblCity.RightToLeft = RightToLeft.Yes

        Dim lblBackup As New Label()
        lblBackup.Text = "النسخ الاحتياطي: " & backupStatus
        ' Places the 270-wide label so its right edge sits 60 pixels from the bar's right edge (w
        ' − 330 + 270 = w − 60). The right anchor keeps that gap when the stretched bar resizes.
        lblBackup.Left = w - 330
        lblBackup.Top = 22
        lblBackup.Width = 270
        lblBackup.Height = 28
        lblBackup.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblBackup.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblBackup.ForeColor = Color.FromArgb(0, 150, 90)
        lblBackup.TextAlign = ContentAlignment.MiddleRight
        lblBackup.RightToLeft = RightToLeft.Yes

        bar.Controls.Add(lblUpdate)
        bar.Controls.Add(lblCity)
        bar.Controls.Add(lblBackup)

    End Sub

    ''' <summary>
    ''' Builds the school details card: it fills the name, ministry number and manager through
    ''' GetDashboardSchoolInfo's ByRef outputs, shows a logo box on the left and centred text lines
    ''' on the right. The card is named so it can be located later by its Name in the parent's
    ''' Controls collection.
    ''' </summary>
    Private Sub AddWelcomeSchoolInfoCard(
    parent As Panel,
    x As Integer,
    y As Integer,
    w As Integer,
    h As Integer)

        ' These start empty, so if GetDashboardSchoolInfo leaves them untouched the labels show
        ' only their captions.
        Dim schoolName As String = ""
        Dim ministryNumber As String = ""
        Dim managerName As String = ""

        GetDashboardSchoolInfo(schoolName, ministryNumber, managerName)

        Dim cardPanel As New Panel()
        cardPanel.Name = "pnlWelcomeSchoolInfo"
        cardPanel.Left = x
        cardPanel.Top = y
        cardPanel.Width = w
        cardPanel.Height = h
        cardPanel.BackColor = Color.White

        parent.Controls.Add(cardPanel)

        Dim accent As New Panel()
        accent.Dock = DockStyle.Right
        accent.Width = 7
        accent.BackColor = Color.FromArgb(52, 152, 219)

        cardPanel.Controls.Add(accent)

        ' The logo spans x 80–290 and starts 10 pixels above the card, so it overlaps the text
        ' column that begins at x 220 and is clipped at the top.
        Dim pic As New PictureBox()
        pic.Left = 80
        pic.Top = -10
        pic.Width = 210
        pic.Height = 150
        pic.SizeMode = PictureBoxSizeMode.Zoom
        pic.BackColor = Color.White

        LoadDashboardSchoolLogo(pic)

        cardPanel.Controls.Add(pic)
        pic.BringToFront()

        Dim textX As Integer = 220
        ' The text column runs from x 220 to 30 pixels short of the right edge, leaving room for
        ' the 7-pixel accent; for w = 600 it is 600 − 220 − 30 = 350 wide.
        Dim textWidth As Integer = cardPanel.Width - textX - 30

        Dim lblTitle As New Label()
        lblTitle.Text = "بيانات المدرسة"
        lblTitle.Left = textX
        lblTitle.Top = 10
        lblTitle.Width = textWidth
        lblTitle.Height = 24
        lblTitle.Font = New Font("Cairo", 11, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        lblTitle.RightToLeft = RightToLeft.Yes

        Dim lblSchoolName As New Label()
        lblSchoolName.Text = "اسم المدرسة: " & schoolName
        lblSchoolName.Left = textX
        lblSchoolName.Top = 36
        lblSchoolName.Width = textWidth
        lblSchoolName.Height = 22
        lblSchoolName.Font = New Font("Cairo", 8, FontStyle.Bold)
        lblSchoolName.ForeColor = Color.FromArgb(35, 45, 65)
        lblSchoolName.TextAlign = ContentAlignment.MiddleCenter
        lblSchoolName.RightToLeft = RightToLeft.Yes

        Dim lblMinistry As New Label()
        lblMinistry.Text = "الرقم الوزاري: " & ministryNumber
        lblMinistry.Left = textX
        lblMinistry.Top = 57
        lblMinistry.Width = textWidth
        lblMinistry.Height = 20
        lblMinistry.Font = New Font("Cairo", 8, FontStyle.Regular)
        lblMinistry.ForeColor = Color.FromArgb(100, 110, 125)
        lblMinistry.TextAlign = ContentAlignment.MiddleCenter
        lblMinistry.RightToLeft = RightToLeft.Yes

        Dim lblManager As New Label()
        lblManager.Text = "مدير المدرسة: " & managerName
        lblManager.Left = textX
        lblManager.Top = 77
        lblManager.Width = textWidth
        lblManager.Height = 20
        lblManager.Font = New Font("Cairo", 8, FontStyle.Regular)
        lblManager.ForeColor = Color.FromArgb(100, 110, 125)
        lblManager.TextAlign = ContentAlignment.MiddleCenter
        lblManager.RightToLeft = RightToLeft.Yes

        cardPanel.Controls.Add(lblTitle)
        cardPanel.Controls.Add(lblSchoolName)
        cardPanel.Controls.Add(lblMinistry)
        cardPanel.Controls.Add(lblManager)

        ' Called again after the four labels are added so the logo stays above them wherever they
        ' overlap.
        pic.BringToFront()

    End Sub

    ''' <summary>
    ''' Picks one weather word in a fixed priority order: any rain, then dust ≥ 150, then wind ≥ 35,
    ''' then temperature ≥ 42, otherwise the clear-weather word. For Rain "0.4" and Dust "200", rain
    ''' wins. A field that fails to parse (including Nothing) counts as 0, and any exception such as
    ''' a null info also yields the clear-weather result.
    ''' </summary>
    Private Function GetWeatherSimpleStatus(info As WeatherInfo) As String

        Try

            Dim rainValue As Decimal = 0
            Dim dustValue As Decimal = 0
            Dim windValue As Decimal = 0
            Dim temperatureValue As Decimal = 0

            ' NumberStyles.Any with the invariant culture accepts a dot decimal separator and
            ' thousands commas, so "1,200" parses as 1200; text that fails to parse leaves the
            ' value at 0.
            Decimal.TryParse(info.Rain, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, rainValue)
            Decimal.TryParse(info.Dust, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, dustValue)
            Decimal.TryParse(info.Wind, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, windValue)
            Decimal.TryParse(info.Temperature, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, temperatureValue)

            If rainValue > 0 Then Return "أمطار"
            If dustValue >= 150 Then Return "غبار"
            If windValue >= 35 Then Return "رياح نشطة"
            If temperatureValue >= 42 Then Return "حرارة مرتفعة"

        Catch
        End Try

        Return "صحو"

    End Function

    ''' <summary>
    ''' Uses the same rain, dust and wind thresholds and order as GetWeatherSimpleStatus so the
    ''' symbol agrees with the status word. Temperature is not checked here, so hot but otherwise
    ''' clear weather gets the sun symbol.
    ''' </summary>
    Private Function GetWeatherIconText(info As WeatherInfo) As String

        Try

            Dim rainValue As Decimal = 0
            Dim dustValue As Decimal = 0
            Dim windValue As Decimal = 0

            Decimal.TryParse(info.Rain, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, rainValue)
            Decimal.TryParse(info.Dust, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, dustValue)
            Decimal.TryParse(info.Wind, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, windValue)

            If rainValue > 0 Then Return "☔"
            If dustValue >= 150 Then Return "☁"
            If windValue >= 35 Then Return "≋"

        Catch
        End Try

        Return "☀"

    End Function

    ''' <summary>
    ''' Reads the first SchoolInfo row and lays out three centred title/value columns across a
    ''' bordered panel with a 5-pixel top accent. Database failures are swallowed, so the panel is
    ''' always built, showing the placeholder captions for any value it could not read.
    ''' </summary>
    Private Sub AddSchoolInfoPanel(
    parentPanel As Panel,
    x As Integer,
    y As Integer,
    w As Integer,
    h As Integer)

        ' These defaults are replaced only by non-blank trimmed values. A missing row, empty
        ' columns or a failed query all leave the caption text as the value.
        Dim schoolName As String = "اسم المدرسة"
        Dim managerName As String = "اسم المدير"
        Dim ministryNumber As String = "الرقم الوزاري"

        Try

            Using con As New SqlConnection(ConnectionString)
                con.Open()

                ' ISNULL turns NULL columns into empty strings, so ToString().Trim() never sees
                ' DBNull and the blank check treats NULL and '' the same.
                Dim sql As String =
            "SELECT TOP 1 " &
            "ISNULL(SchoolName, '') AS SchoolName, " &
            "ISNULL(ManagerName, '') AS ManagerName, " &
            "ISNULL(MinistryNumber, '') AS MinistryNumber " &
            "FROM SchoolInfo"

                Using cmd As New SqlCommand(sql, con)

                    Using reader As SqlDataReader = cmd.ExecuteReader()

                        If reader.Read() Then

                            If reader("SchoolName").ToString().Trim() <> "" Then
                                schoolName = reader("SchoolName").ToString().Trim()
                            End If

                            If reader("ManagerName").ToString().Trim() <> "" Then
                                managerName = reader("ManagerName").ToString().Trim()
                            End If

                            If reader("MinistryNumber").ToString().Trim() <> "" Then
                                ministryNumber = reader("MinistryNumber").ToString().Trim()
                            End If

                        End If

                    End Using

                End Using

            End Using

        Catch
        End Try

        Dim panel As New Panel()
        panel.Left = x
        panel.Top = y
        panel.Width = w
        panel.Height = h
        panel.BackColor = Color.White
        panel.BorderStyle = BorderStyle.FixedSingle

        parentPanel.Controls.Add(panel)

        Dim accent As New Panel()
        accent.Dock = DockStyle.Top
        accent.Height = 5
        accent.BackColor = Color.FromArgb(35, 45, 65)

        panel.Controls.Add(accent)

        ' Splits the width into three columns after 60 pixels of margins and gaps (20 + 10 + 10 +
        ' 20). For w = 660, itemW = 200 and the columns start at 20, 230 and 440. CInt rounds to
        ' the nearest integer, so w = 665 gives 202.
        Dim itemW As Integer = CInt((w - 60) / 3)
        Dim itemY As Integer = 22

        ' The school name goes in the rightmost column and the manager in the leftmost, matching
        ' right-to-left reading order.
        AddSchoolInfoItem(
        panel,
        20 + (itemW + 10) * 2,
        itemY,
        itemW,
        "اسم المدرسة",
        schoolName,
        Color.FromArgb(35, 45, 65)
    )

        AddSchoolInfoItem(
        panel,
        20 + itemW + 10,
        itemY,
        itemW,
        "الرقم الوزاري",
        ministryNumber,
        Color.FromArgb(0, 150, 90)
    )

        AddSchoolInfoItem(
        panel,
        20,
        itemY,
        itemW,
        "مدير المدرسة",
        managerName,
        Color.FromArgb(243, 156, 18)
    )

    End Sub

    ''' <summary>
    ''' Adds a title label and a value label straight onto the parent, with the value 28 pixels
    ''' below the title top. The value is in a larger font and the caller's colour; it is not
    ''' wrapped in its own panel.
    ''' </summary>
    Private Sub AddSchoolInfoItem(
    parentPanel As Panel,
    x As Integer,
    y As Integer,
    w As Integer,
    title As String,
    valueText As String,
    valueColor As Color)

        Dim lblTitle As New Label()
        lblTitle.Text = title
        lblTitle.Left = x
        lblTitle.Top = y
        lblTitle.Width = w
        lblTitle.Height = 24
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        lblTitle.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(100, 110, 125)
        lblTitle.BackColor = Color.White

        parentPanel.Controls.Add(lblTitle)

        Dim lblValue As New Label()
        lblValue.Text = valueText
        lblValue.Left = x
        lblValue.Top = y + 28
        lblValue.Width = w
        lblValue.Height = 32
        lblValue.TextAlign = ContentAlignment.MiddleCenter
        lblValue.Font = New Font("Cairo", 12, FontStyle.Bold)
        lblValue.ForeColor = valueColor
        lblValue.BackColor = Color.White

        parentPanel.Controls.Add(lblValue)

    End Sub

    ''' <summary>
    ''' Builds a bordered stat card with a coloured 7-pixel accent on the right and a centred title
    ''' and large value. Both labels span x 20 to w − 15, which keeps them clear of the accent. The
    ''' value uses the accent colour so the strip and number match.
    ''' </summary>
    Private Sub AddDashboardStatCard(
    parent As Panel,
    x As Integer,
    y As Integer,
    w As Integer,
    h As Integer,
    title As String,
    valueText As String,
    accentColor As Color)

        Dim card As New Panel()
        card.Left = x
        card.Top = y
        card.Width = w
        card.Height = h
        card.BackColor = Color.White
        card.BorderStyle = BorderStyle.FixedSingle

        parent.Controls.Add(card)

        Dim accent As New Panel()
        accent.Dock = DockStyle.Right
        accent.Width = 7
        accent.BackColor = accentColor

        card.Controls.Add(accent)

        Dim lblTitle As New Label()
        lblTitle.Text = title
        lblTitle.Left = 20
        lblTitle.Top = 10
        lblTitle.Width = w - 35
        lblTitle.Height = 24
        lblTitle.Font = New Font("Cairo", 11, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(70, 80, 95)
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        lblTitle.RightToLeft = RightToLeft.Yes

        Dim lblValue As New Label()
        lblValue.Text = valueText
        lblValue.Left = 20
        lblValue.Top = 34
        lblValue.Width = w - 35
        lblValue.Height = 38
        lblValue.Font = New Font("Cairo", 17, FontStyle.Bold)
        lblValue.ForeColor = accentColor
        lblValue.TextAlign = ContentAlignment.MiddleCenter

        card.Controls.Add(lblTitle)
        card.Controls.Add(lblValue)

    End Sub

    ''' <summary>
    ''' Shows the subscription box only when subscription data is available and no update notice is
    ''' pending. This matches the precedence used in AddGeneralAlertsCard, so the two notices never
    ''' appear together.
    ''' </summary>
    Private Sub AddDashboardSubscriptionAlert(
    parent As Panel,
    x As Integer,
    y As Integer,
    w As Integer)

        If Not dashboardSubscriptionAvailable Then Exit Sub
        If sidebarUpdateAvailable Then Exit Sub

        Dim alertPanel As New Panel()
        alertPanel.Name = "pnlDashboardSubscriptionAlert"
        alertPanel.Location = New Point(x, y)
        alertPanel.Size = New Size(w, 108)
        alertPanel.BackColor = Color.FromArgb(245, 250, 249)

        parent.Controls.Add(alertPanel)

        Dim accent As New Panel()
        accent.Dock = DockStyle.Right
        accent.Width = 6
        accent.BackColor = Color.FromArgb(20, 170, 150)

        alertPanel.Controls.Add(accent)

        Dim lblHeader As New Label()
        ' The header adds the running assembly's product version after the subscription caption.
        lblHeader.Text = "بيانات الاشتراك  |  الإصدار " & Application.ProductVersion
        lblHeader.Location = New Point(12, 6)
        lblHeader.Size = New Size(w - 32, 25)
        lblHeader.Font = New Font("Cairo", 9.5, FontStyle.Bold)
        lblHeader.ForeColor = Color.FromArgb(20, 145, 130)
        lblHeader.TextAlign = ContentAlignment.MiddleRight
        lblHeader.RightToLeft = RightToLeft.No
        alertPanel.Controls.Add(lblHeader)

        Dim lblPlan As New Label()
        lblPlan.Text = dashboardSubscriptionPlan
        lblPlan.Location = New Point(12, 31)
        lblPlan.Size = New Size(w - 32, 22)
        lblPlan.Font = New Font("Cairo", 8.5, FontStyle.Bold)
        lblPlan.ForeColor = Color.FromArgb(35, 45, 65)
        lblPlan.TextAlign = ContentAlignment.MiddleRight
        lblPlan.RightToLeft = RightToLeft.No
        alertPanel.Controls.Add(lblPlan)

        Dim lblStatus As New Label()
        lblStatus.Text = dashboardSubscriptionStatus
        lblStatus.Location = New Point(12, 53)
        lblStatus.Size = New Size(w - 32, 22)
        lblStatus.Font = New Font("Cairo", 8, FontStyle.Bold)
        ' The status colour comes from shared form state set alongside the status text, so both
        ' should be assigned together before this runs.
        lblStatus.ForeColor = dashboardSubscriptionStatusColor
        lblStatus.TextAlign = ContentAlignment.MiddleRight
        lblStatus.RightToLeft = RightToLeft.No
        alertPanel.Controls.Add(lblStatus)

        Dim lblLimits As New Label()
        lblLimits.Text = dashboardSubscriptionLimits
        lblLimits.Location = New Point(12, 76)
        lblLimits.Size = New Size(w - 32, 23)
        lblLimits.Font = New Font("Cairo", 7.5, FontStyle.Regular)
        lblLimits.ForeColor = Color.FromArgb(80, 90, 105)
        lblLimits.TextAlign = ContentAlignment.MiddleRight
        lblLimits.RightToLeft = RightToLeft.No
        ' The limits text can be longer than one line, so AutoEllipsis truncates it with "…"
        ' instead of clipping mid-character.
        lblLimits.AutoEllipsis = True
        alertPanel.Controls.Add(lblLimits)

        accent.BringToFront()

    End Sub

    ''' <summary>
    ''' Builds the named general alerts card: a title, a subtitle, an optional update or
    ''' subscription notice, then five fixed checklist rows stacked 34 pixels apart.
    ''' </summary>
    Private Sub AddGeneralAlertsCard(
    parent As Panel,
    x As Integer,
    y As Integer,
    w As Integer,
    h As Integer)

        Dim card As New Panel()
        card.Name = "pnlGeneralAlerts"
        card.Left = x
        card.Top = y
        card.Width = w
        card.Height = h
        card.BackColor = Color.White
        card.BorderStyle = BorderStyle.FixedSingle

        parent.Controls.Add(card)

        Dim accent As New Panel()
        accent.Dock = DockStyle.Right
        accent.Width = 7
        accent.BackColor = Color.FromArgb(35, 45, 65)

        card.Controls.Add(accent)

        Dim lblTitle As New Label()
        lblTitle.Text = "التنبيهات العامة"
        lblTitle.Left = 18
        lblTitle.Top = 12
        lblTitle.Width = w - 36
        lblTitle.Height = 26
        lblTitle.Font = New Font("Cairo", 11, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        lblTitle.RightToLeft = RightToLeft.No

        card.Controls.Add(lblTitle)

        Dim lblSubTitle As New Label()
        lblSubTitle.Text = "متابعة سريعة للحالة اليومية"
        lblSubTitle.Left = 18
        lblSubTitle.Top = 40
        lblSubTitle.Width = w - 36
        lblSubTitle.Height = 20
        lblSubTitle.Font = New Font("Cairo", 8, FontStyle.Regular)
        lblSubTitle.ForeColor = Color.FromArgb(120, 130, 145)
        lblSubTitle.TextAlign = ContentAlignment.MiddleCenter
        lblSubTitle.RightToLeft = RightToLeft.No

        card.Controls.Add(lblSubTitle)

        Dim firstRowY As Integer

        ' The update notice takes precedence over the subscription notice. When either is shown
        ' the rows start at 70 + 102 + 14 = 186, otherwise at 78. The last row then ends at 186 +
        ' 136 + 30 = 352 or 78 + 136 + 30 = 244, which h must accommodate for all rows to be
        ' visible.
        If sidebarUpdateAvailable Then
            AddDashboardUpdateAlert(card, 16, 70, w - 32)
            firstRowY = 70 + 102 + 14
        ElseIf dashboardSubscriptionAvailable Then
            AddDashboardSubscriptionAlert(card, 16, 70, w - 32)
            firstRowY = 70 + 102 + 14
        Else
            firstRowY = 78
        End If

        AddAlertRow(card, 16, firstRowY, w - 32, "• هل تم إدخال الغياب اليوم؟", Color.FromArgb(52, 152, 219))
        AddAlertRow(card, 16, firstRowY + 34, w - 32, "• هل تم سحب بيانات الحضور من الأجهزة؟", Color.FromArgb(243, 156, 18))
        AddAlertRow(card, 16, firstRowY + 68, w - 32, "• هل تم تحديث بيانات الطلاب والمعلمين؟", Color.FromArgb(0, 150, 90))
        AddAlertRow(card, 16, firstRowY + 102, w - 32, "• هل تم التحقق من الرسائل المجدولة؟", Color.FromArgb(155, 89, 182))
        AddAlertRow(card, 16, firstRowY + 136, w - 32, "• هل النسخ الاحتياطي مفعل اليوم؟", Color.FromArgb(231, 76, 60))

    End Sub

    ''' <summary>
    ''' Adds one 30-pixel checklist row with a coloured 5-pixel marker docked on the right. The
    ''' label spans x 10 to w − 18 and has 8 pixels of right padding so the text stays off the
    ''' marker.
    ''' </summary>
    Private Sub AddAlertRow(
    parent As Panel,
    x As Integer,
    y As Integer,
    w As Integer,
    textValue As String,
    lineColor As Color)

        Dim row As New Panel()
        row.Left = x
        row.Top = y
        row.Width = w
        row.Height = 30
        row.BackColor = Color.FromArgb(248, 250, 252)

        Dim line As New Panel()
        line.Dock = DockStyle.Right
        line.Width = 5
        line.BackColor = lineColor

        row.Controls.Add(line)

        Dim lblText As New Label()
        lblText.Text = textValue
        lblText.Left = 10
        lblText.Top = 4
        lblText.Width = w - 28
        lblText.Height = 22
        lblText.Font = New Font("Cairo", 8, FontStyle.Bold)
        lblText.ForeColor = Color.FromArgb(70, 80, 95)
        lblText.TextAlign = ContentAlignment.MiddleRight
        lblText.RightToLeft = RightToLeft.No
        lblText.Padding = New Padding(0, 0, 8, 0)

        row.Controls.Add(lblText)

        parent.Controls.Add(row)

    End Sub

    ''' <summary>
    ''' Counts distinct non-blank group names among active contacts. Any connection or query error
    ''' returns 0, so callers cannot tell a failure apart from having no groups.
    ''' </summary>
    Private Function GetGroupsCount() As Integer

        Try

            Using con As New SqlConnection(ConnectionString)
                con.Open()

                ' LTRIM(RTRIM()) excludes names made only of spaces, and COUNT(DISTINCT) counts
                ' each group once however many contacts belong to it.
                Dim sql As String =
                "SELECT COUNT(DISTINCT GroupName) FROM WhatsAppContacts WHERE IsActive = 1 AND GroupName IS NOT NULL AND LTRIM(RTRIM(GroupName)) <> ''"

                Using cmd As New SqlCommand(sql, con)
                    Dim result = cmd.ExecuteScalar()

                    If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                        Return Convert.ToInt32(result)
                    End If
                End Using
            End Using

        Catch
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Returns a full-fill white page with three centred lines of text, used when the welcome image
    ''' is absent (the hint line names the Images\WelcomeMain.png path).
    ''' </summary>
    Private Function CreateWelcomePlaceholder() As Control

        Dim panel As New Panel() With {
        .Dock = DockStyle.Fill,
        .BackColor = Color.White
    }

        Dim lblTitle As New Label()
        lblTitle.Text = "منصة DRAVOVO"
        lblTitle.AutoSize = False
        lblTitle.Width = 500
        lblTitle.Height = 45
        ' Centres against pnlMainContent's width at the moment of the call, not against the new
        ' panel, so that panel must already be sized. For a width of 1000 the 500-wide title
        ' starts at 250. AnchorStyles.None then keeps it in the same relative position when the
        ' parent resizes.
        lblTitle.Left = CInt((pnlMainContent.Width - lblTitle.Width) / 2)
        lblTitle.Top = 220
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        lblTitle.Font = New Font("Cairo", 24, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
        lblTitle.Anchor = AnchorStyles.None

        panel.Controls.Add(lblTitle)

        Dim lblSub As New Label()
        lblSub.Text = "منصة التواصل المدرسي عبر الواتساب"
        lblSub.AutoSize = False
        lblSub.Width = 520
        lblSub.Height = 35
        lblSub.Left = CInt((pnlMainContent.Width - lblSub.Width) / 2)
        lblSub.Top = 270
        lblSub.TextAlign = ContentAlignment.MiddleCenter
        lblSub.Font = New Font("Cairo", 13, FontStyle.Regular)
        lblSub.ForeColor = Color.FromArgb(120, 130, 145)
        lblSub.Anchor = AnchorStyles.None

        panel.Controls.Add(lblSub)

        Dim lblHint As New Label()
        lblHint.Text = "ضع صورة ترحيبية في المسار: Images\WelcomeMain.png"
        lblHint.AutoSize = False
        lblHint.Width = 520
        lblHint.Height = 30
        lblHint.Left = CInt((pnlMainContent.Width - lblHint.Width) / 2)
        lblHint.Top = 320
        lblHint.TextAlign = ContentAlignment.MiddleCenter
        lblHint.Font = New Font("Cairo", 10, FontStyle.Bold)
        lblHint.ForeColor = Color.FromArgb(0, 150, 90)
        lblHint.Anchor = AnchorStyles.None

        panel.Controls.Add(lblHint)

        Return panel

    End Function

    ''' <summary>
    ''' There is no Handles clause, so this runs only if it has been attached to a button with
    ''' AddHandler.
    ''' </summary>
    Private Sub btnStudentsArchive_Click(sender As Object, e As EventArgs)
        ShowDeletedStudentsArchive()
    End Sub

End Class
