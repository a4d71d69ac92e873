' Backs the main form's archive of deactivated students and its welcome dashboard. Archive rows
' are contacts whose IsActive is exactly 0. They are read into a grid that
' FormatDeletedStudentsArchiveGrid labels, and ticked rows are restored by setting IsActive back
' to 1, after one subscription check covering the whole batch. The dashboard clears the main
' content panel and builds a fixed-position layout. A weather card sits on one side, and the
' school card, stat tiles and alerts card sit beside it, each switched on or off by a system
' setting. The weather cards get their colours, icons and text from the same weather info object
' and its helper functions.
Imports System.Data.SqlClient
Partial Public Class FrmMain
    Inherits Form

    ' ============================================================
    '  DELETED STUDENTS ARCHIVE
    ' ============================================================

    Private Sub FormatDeletedStudentsArchiveGrid(dgvArchive As DataGridView)
        ' Every column is handled only if the grid has it, so binding a table without some of
        ' these columns, or formatting before the checkbox column exists, is harmless.
        If dgvArchive Is Nothing Then Exit Sub

        ' SelectStudent is not produced by the archive query, so the caller must add it as a
        ' checkbox column; it is pinned first and kept narrow.
        If dgvArchive.Columns.Contains("SelectStudent") Then
            dgvArchive.Columns("SelectStudent").HeaderText = "تحديد"
            dgvArchive.Columns("SelectStudent").DisplayIndex = 0
            dgvArchive.Columns("SelectStudent").Width = 70
            dgvArchive.Columns("SelectStudent").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        ' ContactID stays in the grid but hidden, because the restore pass reads it from each
        ' ticked row.
        If dgvArchive.Columns.Contains("ContactID") Then
            dgvArchive.Columns("ContactID").Visible = False
        End If

        If dgvArchive.Columns.Contains("NationalID") Then
            dgvArchive.Columns("NationalID").HeaderText = "رقم الهوية"
            dgvArchive.Columns("NationalID").DisplayIndex = 1
            dgvArchive.Columns("NationalID").Width = 140
            dgvArchive.Columns("NationalID").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        ' FullName is the only Fill column, so it takes whatever width the fixed-width columns
        ' leave.
        If dgvArchive.Columns.Contains("FullName") Then
            dgvArchive.Columns("FullName").HeaderText = "اسم الطالب"
            dgvArchive.Columns("FullName").DisplayIndex = 2
            dgvArchive.Columns("FullName").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End If

        If dgvArchive.Columns.Contains("GradeName") Then
            dgvArchive.Columns("GradeName").HeaderText = "الصف"
            dgvArchive.Columns("GradeName").DisplayIndex = 3
            dgvArchive.Columns("GradeName").Width = 140
            dgvArchive.Columns("GradeName").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        If dgvArchive.Columns.Contains("ClassName") Then
            dgvArchive.Columns("ClassName").HeaderText = "الفصل"
            dgvArchive.Columns("ClassName").DisplayIndex = 4
            dgvArchive.Columns("ClassName").Width = 140
            dgvArchive.Columns("ClassName").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        If dgvArchive.Columns.Contains("PhoneNumber") Then
            dgvArchive.Columns("PhoneNumber").HeaderText = "جوال ولي الأمر"
            dgvArchive.Columns("PhoneNumber").DisplayIndex = 5
            dgvArchive.Columns("PhoneNumber").Width = 150
            dgvArchive.Columns("PhoneNumber").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        ' Right-to-left is set after the DisplayIndex values, so index 0 (the checkbox) appears at
        ' the right-hand edge.
        dgvArchive.RightToLeft = RightToLeft.Yes
        dgvArchive.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvArchive.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
    End Sub

    ''' <summary>
    ''' Returns the archive rows for the grid; on any error the message is shown and the table is
    ''' still returned, so callers always get a non-null DataTable, empty if nothing was loaded.
    ''' </summary>
    Private Function GetDeletedStudentsTable() As DataTable
        Dim dt As New DataTable()

        Try
            Using cn As New SqlConnection(ConnectionString)
                cn.Open()

                ' ISNULL(IsActive, 1) = 0 treats a NULL flag as active, so only rows explicitly
                ' set to 0 are archived; the other ISNULL wrappers turn NULL text into empty
                ' strings so the grid never shows DBNull.
                Dim sql As String =
                "SELECT ContactID, ISNULL(NationalID, '') AS NationalID, ISNULL(FullName, '') AS FullName, ISNULL(GradeName, '') AS GradeName, ISNULL(ClassName, '') AS ClassName, ISNULL(PhoneNumber, '') AS PhoneNumber FROM WhatsAppContacts WHERE ISNULL(IsActive, 1) = 0 ORDER BY FullName"

                Using cm As New SqlCommand(sql, cn)
                    Using da As New SqlDataAdapter(cm)
                        da.Fill(dt)
                    End Using
                End Using
            End Using

        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء تحميل أرشيف الطلاب:" & vbCrLf & ex.Message)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Uses the same IsActive filter as GetDeletedStudentsTable so the count matches the grid.
    ''' </summary>
    Private Function GetDeletedStudentsCount() As Integer
        Try
            Using cn As New SqlConnection(ConnectionString)
                cn.Open()

                Dim sql As String =
                "SELECT COUNT(*) FROM WhatsAppContacts WHERE ISNULL(IsActive, 1) = 0"

                Using cm As New SqlCommand(sql, cn)
                    Return Convert.ToInt32(cm.ExecuteScalar())
                End Using
            End Using

        Catch
            ' Any failure, including a connection error, is reported as 0 with no message, so
            ' callers cannot tell an error from an empty archive.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Works in two passes over the same rows: the first only counts ticked rows so the
    ''' subscription guard is asked once for the whole batch, and the second restores them with that
    ''' check marked as done.
    ''' </summary>
    Private Sub RestoreSelectedDeletedStudents(dgv As DataGridView)
        Try
            If dgv Is Nothing Then Exit Sub

            If Not dgv.Columns.Contains("SelectStudent") Then
                AppMsg.Warning("عمود التحديد غير موجود")
                Exit Sub
            End If

            Dim selectedCount As Integer = 0

            For Each row As DataGridViewRow In dgv.Rows
                ' The grid's blank new-row placeholder has no data and would break the ContactID
                ' conversion, so it is skipped in both passes.
                If row.IsNewRow Then Continue For

                Dim isSelected As Boolean = False

                If row.Cells("SelectStudent").Value IsNot Nothing AndAlso
               row.Cells("SelectStudent").Value IsNot DBNull.Value Then
                    ' The cell value is compared through its text: a checkbox True gives "True"
                    ' and parses, while any text that is not a boolean leaves isSelected False, so
                    ' that row is treated as unticked.
                    Boolean.TryParse(row.Cells("SelectStudent").Value.ToString(), isSelected)
                End If

                If isSelected Then
                    selectedCount += 1
                End If
            Next

            If selectedCount = 0 Then
                AppMsg.Warning("فضلاً اختر طالبًا واحدًا على الأقل للاسترجاع")
                Exit Sub
            End If

            ' Restoring reactivates students, so the batch must fit the subscription limit; for
            ' example, with 3 ticked rows the guard is asked about 3 additions at once rather than
            ' 1 three times.
            If Not SubscriptionGuard.CanAddStudents(selectedCount) Then
                Exit Sub
            End If

            Dim restoredCount As Integer = 0

            For Each row As DataGridViewRow In dgv.Rows
                If row.IsNewRow Then Continue For

                Dim isSelected As Boolean = False

                ' This must use the same selection test as the counting pass, otherwise the number
                ' checked by the guard could differ from the number restored.
                If row.Cells("SelectStudent").Value IsNot Nothing AndAlso
               row.Cells("SelectStudent").Value IsNot DBNull.Value Then
                    Boolean.TryParse(row.Cells("SelectStudent").Value.ToString(), isSelected)
                End If

                If isSelected Then
                    ' A ContactID that is empty or DBNull makes Convert.ToInt32 throw, which jumps
                    ' to the outer Catch; rows restored before it stay restored, but no success
                    ' message or sidebar refresh follows.
                    Dim contactID As Integer =
                    Convert.ToInt32(row.Cells("ContactID").Value)

                    ' Passing True skips the per-student guard call, since the batch total was
                    ' already approved above.
                    If RestoreStudent(contactID, True) Then
                        restoredCount += 1
                    End If
                End If
            Next

            ' The sidebar is refreshed only when something changed, because restored students
            ' alter the subscription usage it displays.
            If restoredCount > 0 Then
                AppMsg.Success("تم استرجاع عدد " & restoredCount.ToString() & " طالب")
                LoadSidebarSubscriptionInfo()
            End If

        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء استرجاع الطلاب:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the UPDATE touched a row, so an unknown ContactID gives False without
    ''' an error; when called alone it checks the subscription for one student first.
    ''' </summary>
    Private Function RestoreStudent(contactID As Integer, Optional subscriptionAlreadyChecked As Boolean = False) As Boolean
        Try
            If Not subscriptionAlreadyChecked Then
                If Not SubscriptionGuard.CanAddStudents(1) Then
                    Return False
                End If
            End If

            Using cn As New SqlConnection(ConnectionString)
                cn.Open()

                Dim sql As String =
                "UPDATE WhatsAppContacts SET IsActive = 1 WHERE ContactID = @ContactID"

                Using cm As New SqlCommand(sql, cn)
                    cm.Parameters.AddWithValue("@ContactID", contactID)
                    ' ExecuteNonQuery returns the number of affected rows: 1 for an existing
                    ' contact and 0 when none matches.
                    Return cm.ExecuteNonQuery() > 0
                End Using
            End Using

        Catch ex As Exception
            ' Failures are shown to the user and turned into False, so a batch caller keeps going
            ' with the next student.
            AppMsg.Error("حدث خطأ أثناء استرجاع الطالب:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function
    ' ============================================================
    '  WELCOME / DASHBOARD
    ' ============================================================
    Public Sub RefreshSubscriptionSidebar()
        ' Public entry point so code outside this form can refresh the subscription sidebar.
        LoadSidebarSubscriptionInfo()
    End Sub
    Private Sub ShowWelcomeScreen()
        ' Existing content is removed first so repeated calls do not stack dashboards.
        ClearMainContent()
        pnlMainContent.BackColor = Color.FromArgb(245, 247, 250)

        ' Each section is shown when its setting is "1", which is also the default, so any other
        ' stored value hides that card.
        Dim showWeather As Boolean =
        GetSystemSetting("ShowWeatherInDashboard", "1") = "1"

        Dim showStats As Boolean =
        GetSystemSetting("ShowStatsTiles", "1") = "1"

        Dim showSchool As Boolean =
        GetSystemSetting("ShowSchoolCard", "1") = "1"

        Dim pnlWelcomeDashboard As New Panel()
        pnlWelcomeDashboard.Name = "pnlWelcomeDashboard"
        pnlWelcomeDashboard.Dock = DockStyle.Fill
        pnlWelcomeDashboard.BackColor = Color.FromArgb(245, 247, 250)
        pnlWelcomeDashboard.AutoScroll = False

        pnlMainContent.Controls.Add(pnlWelcomeDashboard)
        ' Forcing layout here applies the Fill docking before ClientSize is read, so the widths
        ' below come from the real panel size.
        pnlMainContent.PerformLayout()
        pnlWelcomeDashboard.PerformLayout()

        Dim pad As Integer = 28
        Dim topY As Integer = 40
        Dim gap As Integer = 16

        ' usableWidth is floored at 600 but only picks the weather card width; contentWidth below
        ' uses the raw client width.
        Dim usableWidth As Integer = pnlWelcomeDashboard.ClientSize.Width - (pad * 2)
        If usableWidth < 600 Then usableWidth = 600

        Dim weatherWidth As Integer
        ' Example: a client width of 1256 gives usableWidth 1200, so weatherWidth is 285, contentX
        ' is 28 + 285 + 16 = 329 and contentWidth is 1256 - 329 - 28 = 899.
        If usableWidth >= 1100 Then
            weatherWidth = 285
        ElseIf usableWidth >= 900 Then
            weatherWidth = 245
        Else
            weatherWidth = 220
        End If

        Dim weatherHeight As Integer = 495
        Dim contentX As Integer = pad + weatherWidth + gap
        Dim contentWidth As Integer = pnlWelcomeDashboard.ClientSize.Width - contentX - pad

        Dim schoolHeight As Integer = 115
        Dim statCardHeight As Integer = 110

        Dim statsWidth As Integer
        Dim alertsWidth As Integer

        ' Stats take about 55% of the space left after one gap; with contentWidth 899 that is
        ' CInt(883 * 0.55) = 486, leaving 899 - 486 - 16 = 397 for alerts.
        statsWidth = Math.Max(260, CInt((contentWidth - gap) * 0.55))
        alertsWidth = contentWidth - statsWidth - gap

        ' When alerts would be narrower than 230, the split falls back to about half; for example,
        ' width 700 gives contentWidth 408 and alerts only 132, so stats becomes 240 and alerts
        ' 152.
        If alertsWidth < 230 Then
            statsWidth = Math.Max(240, contentWidth \ 2)
            alertsWidth = contentWidth - statsWidth - gap
        End If

        If showWeather Then
            AddVerticalWeatherCard(
            pnlWelcomeDashboard,
            x:=pad,
            y:=topY,
            w:=weatherWidth,
            h:=weatherHeight
        )
        End If

        If showSchool Then
            AddWelcomeSchoolInfoCard(
            pnlWelcomeDashboard,
            contentX,
            topY,
            contentWidth,
            schoolHeight
        )
        End If

        If showStats Then
            ' The stat tiles start below the school card's slot whether or not that card is shown:
            ' 40 + 115 + 16 = 171.
            Dim statsTop As Integer = topY + schoolHeight + gap

            AddDashboardStatCard(
            pnlWelcomeDashboard,
            contentX,
            statsTop,
            statsWidth,
            statCardHeight,
            "عدد الطلاب",
            GetActiveStudentsCount().ToString(),
            Color.FromArgb(52, 152, 219)
        )

            AddDashboardStatCard(
            pnlWelcomeDashboard,
            contentX,
            statsTop + statCardHeight + gap,
            statsWidth,
            statCardHeight,
            "عدد المعلمين",
            GetActiveTeachersCount().ToString(),
            Color.FromArgb(243, 156, 18)
        )

            AddDashboardStatCard(
            pnlWelcomeDashboard,
            contentX,
            statsTop + ((statCardHeight + gap) * 2),
            statsWidth,
            statCardHeight,
            "عدد المجموعات",
            GetGroupsCount().ToString(),
            Color.FromArgb(0, 150, 90)
        )

            Dim alertsX As Integer = contentX + statsWidth + gap
            Dim alertsY As Integer = statsTop
            ' The alerts card spans the three stacked tiles plus the two gaps between them: 110 *
            ' 3 + 16 * 2 = 362, ending at 533 next to the weather card's 535.
            Dim alertsHeight As Integer = (statCardHeight * 3) + (gap * 2)

            AddGeneralAlertsCard(
            pnlWelcomeDashboard,
            alertsX,
            alertsY,
            alertsWidth,
            alertsHeight
        )
        End If

        ' The handler is attached after the cards are built, so the layout passes above do not
        ' trigger ArrangeWelcomeDashboard.
        AddHandler pnlWelcomeDashboard.Resize,
        Sub()
            ArrangeWelcomeDashboard()
        End Sub
    End Sub



    ''' <summary>
    ''' Builds the tall weather card from absolute offsets: header labels near the top, a large
    ''' temperature with an icon, four detail rows, and an alert block placed relative to the card
    ''' height h.
    ''' </summary>
    Private Sub AddVerticalWeatherCard(parent As Panel, x As Integer, y As Integer, w As Integer, h As Integer)
        Dim info = GetSchoolWeatherInfo()

        Dim card As New Panel()
        card.Name = "pnlVerticalWeatherCard"
        card.Left = x
        card.Top = y
        card.Width = w
        card.Height = h
        ' The background colour comes from the weather values, so the whole card changes colour
        ' with conditions.
        card.BackColor = GetWeatherThemeColor(info)
        card.BorderStyle = BorderStyle.None
        parent.Controls.Add(card)

        Dim leftAccent As New Panel()
        leftAccent.Dock = DockStyle.Right
        leftAccent.Width = 7
        leftAccent.BackColor = Color.FromArgb(255, 255, 255)
        card.Controls.Add(leftAccent)

        ' --------------------------
        ' المدينة + المكان
        ' --------------------------
        Dim cityText As String = info.City
        ' An empty city or the placeholder value falls back to the DefaultCity setting, which
        ' itself defaults to that same placeholder.
        If String.IsNullOrWhiteSpace(cityText) OrElse cityText = "غير محدد" Then
            cityText = GetSystemSetting("DefaultCity", "غير محدد")
        End If

        Dim lblCity As New Label()
        lblCity.Text = cityText
        lblCity.Left = 18
        lblCity.Top = 16
        lblCity.Width = w - 36
        lblCity.Height = 28
        lblCity.Font = New Font("Cairo", 13, FontStyle.Bold)
        lblCity.ForeColor = Color.White
        lblCity.BackColor = Color.Transparent
        lblCity.TextAlign = ContentAlignment.MiddleLeft
        lblCity.RightToLeft = RightToLeft.Yes
        card.Controls.Add(lblCity)

        ' --------------------------
        ' اسم اليوم
        ' --------------------------
        Dim lblDay As New Label()
        ' The day name uses the ar-SA culture explicitly, so it is in Arabic whatever the
        ' machine's culture is.
        lblDay.Text = DateTime.Now.ToString("dddd", New Globalization.CultureInfo("ar-SA"))
        lblDay.Left = 18
        lblDay.Top = 42
        lblDay.Width = w - 36
        lblDay.Height = 23
        lblDay.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblDay.ForeColor = Color.White
        lblDay.BackColor = Color.Transparent
        lblDay.TextAlign = ContentAlignment.MiddleLeft
        lblDay.RightToLeft = RightToLeft.Yes
        card.Controls.Add(lblDay)

        ' --------------------------
        ' التاريخ
        ' --------------------------
        Dim lblDate As New Label()
        ' In a custom format "/" is the current culture's date separator, so the shown separator
        ' can differ from a slash.
        lblDate.Text = DateTime.Now.ToString("yyyy/MM/dd")
        lblDate.Left = 18
        lblDate.Top = 64
        lblDate.Width = w - 36
        lblDate.Height = 20
        lblDate.Font = New Font("Cairo", 8, FontStyle.Bold)
        lblDate.ForeColor = Color.White
        lblDate.BackColor = Color.Transparent
        lblDate.TextAlign = ContentAlignment.MiddleLeft
        card.Controls.Add(lblDate)

        ' --------------------------
        ' درجة الحرارة
        ' --------------------------
        Dim temp As String = info.Temperature
        ' A blank temperature shows "-" so the label never reads as a bare degree sign.
        If String.IsNullOrWhiteSpace(temp) Then
            temp = "-"
        End If

        Dim lblTemp As New Label()
        lblTemp.Text = temp & "°"
        lblTemp.Left = 20
        lblTemp.Top = 100
        lblTemp.Width = 150
        lblTemp.Height = 68
        lblTemp.Font = New Font("Arial", 34, FontStyle.Bold)
        lblTemp.ForeColor = Color.White
        lblTemp.BackColor = Color.Transparent
        lblTemp.TextAlign = ContentAlignment.MiddleLeft
        card.Controls.Add(lblTemp)

        ' --------------------------
        ' أيقونة مبسطة
        ' --------------------------
        Dim lblIcon As New Label()
        lblIcon.Text = GetWeatherIconText(info)
        lblIcon.Left = 175
        lblIcon.Top = 112
        lblIcon.Width = 50
        lblIcon.Height = 45
        lblIcon.Font = New Font("Segoe UI Symbol", 22, FontStyle.Regular)
        lblIcon.ForeColor = Color.FromArgb(255, 221, 80)
        lblIcon.BackColor = Color.Transparent
        lblIcon.TextAlign = ContentAlignment.MiddleCenter
        card.Controls.Add(lblIcon)

        ' --------------------------
        ' الحالة العامة للجو
        ' --------------------------
        Dim lblSimpleStatus As New Label()
        lblSimpleStatus.Text = GetWeatherSimpleStatus(info)
        lblSimpleStatus.Left = 18
        lblSimpleStatus.Top = 170
        lblSimpleStatus.Width = w - 36
        lblSimpleStatus.Height = 26
        lblSimpleStatus.Font = New Font("Cairo", 10, FontStyle.Bold)
        lblSimpleStatus.ForeColor = Color.White
        lblSimpleStatus.BackColor = Color.Transparent
        lblSimpleStatus.TextAlign = ContentAlignment.MiddleCenter
        lblSimpleStatus.RightToLeft = RightToLeft.Yes
        card.Controls.Add(lblSimpleStatus)

        ' --------------------------
        ' صف التفاصيل بشكل عمودي
        ' --------------------------
        Dim rowStartY As Integer = 220
        Dim rowGap As Integer = 30

        ' Rows are 30 apart starting at 220, so they sit at 220, 250, 280 and 310; a Nothing value
        ' concatenated with & becomes an empty string, leaving only the unit, for example " %".
        AddWeatherInfoRow(card, 18, rowStartY + (rowGap * 0), w - 36, "الرطوبة", info.Humidity & " %")
        AddWeatherInfoRow(card, 18, rowStartY + (rowGap * 1), w - 36, "الأمطار", info.Rain & " ملم")
        AddWeatherInfoRow(card, 18, rowStartY + (rowGap * 2), w - 36, "الغبار", info.Dust)
        AddWeatherInfoRow(card, 18, rowStartY + (rowGap * 3), w - 36, "الرياح", info.Wind & " كم/س")

        ' --------------------------
        ' التنبيه في الأسفل
        ' --------------------------
        Dim lblAlertTitle As New Label()
        lblAlertTitle.Text = "التنبيه"
        lblAlertTitle.Left = 18
        ' The alert block is measured from the bottom, so with h = 495 the title sits at 433 and
        ' the value at 455, whatever the rows above hold.
        lblAlertTitle.Top = h - 62
        lblAlertTitle.Width = w - 36
        lblAlertTitle.Height = 20
        lblAlertTitle.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblAlertTitle.ForeColor = Color.FromArgb(255, 240, 140)
        lblAlertTitle.BackColor = Color.Transparent
        lblAlertTitle.TextAlign = ContentAlignment.MiddleCenter
        lblAlertTitle.RightToLeft = RightToLeft.Yes
        card.Controls.Add(lblAlertTitle)

        Dim lblAlertValue As New Label()
        lblAlertValue.Text = info.StatusText
        lblAlertValue.Left = 18
        lblAlertValue.Top = h - 40
        lblAlertValue.Width = w - 36
        lblAlertValue.Height = 22
        lblAlertValue.Font = New Font("Cairo", 8, FontStyle.Bold)
        lblAlertValue.ForeColor = Color.White
        lblAlertValue.BackColor = Color.Transparent
        lblAlertValue.TextAlign = ContentAlignment.MiddleCenter
        lblAlertValue.RightToLeft = RightToLeft.Yes
        card.Controls.Add(lblAlertValue)
    End Sub

    ''' <summary>
    ''' Draws one detail line as "title: value" in a single right-aligned label on the given panel.
    ''' </summary>
    Private Sub AddWeatherInfoRow(parent As Panel, x As Integer, y As Integer, w As Integer, title As String, valueText As String)
        Dim lbl As New Label()
        lbl.Text = title & ": " & valueText
        lbl.Left = x
        lbl.Top = y
        lbl.Width = w
        lbl.Height = 22
        lbl.Font = New Font("Cairo", 8, FontStyle.Bold)
        lbl.ForeColor = Color.White
        lbl.BackColor = Color.Transparent
        lbl.TextAlign = ContentAlignment.MiddleRight
        lbl.RightToLeft = RightToLeft.Yes
        parent.Controls.Add(lbl)
    End Sub

    ''' <summary>
    ''' Picks the card colour from the first matching condition, in priority order: rain, then dust,
    ''' then wind, then temperature bands.
    ''' </summary>
    Private Function GetWeatherThemeColor(info As WeatherInfo) As Color
        Try
            Dim rain As Decimal = 0
            Dim dust As Decimal = 0
            Dim temp As Decimal = 0
            Dim wind As Decimal = 0

            ' Each TryParse leaves its variable at 0 when the text does not parse, so missing data
            ' falls through to the coolest colour.
            Decimal.TryParse(info.Rain, Globalization.NumberStyles.Any,
                             Globalization.CultureInfo.InvariantCulture, rain)

            Decimal.TryParse(info.Dust, Globalization.NumberStyles.Any,
                             Globalization.CultureInfo.InvariantCulture, dust)

            Decimal.TryParse(info.Temperature, Globalization.NumberStyles.Any,
                             Globalization.CultureInfo.InvariantCulture, temp)

            Decimal.TryParse(info.Wind, Globalization.NumberStyles.Any,
                             Globalization.CultureInfo.InvariantCulture, wind)

            ' Order matters: with rain 0.5 and temperature 45, any rain wins and the heat colour
            ' is never reached.
            If rain > 0 Then
                Return Color.FromArgb(44, 62, 80)
            ElseIf dust >= 150 Then
                Return Color.FromArgb(121, 85, 72)
            ElseIf wind >= 35 Then
                Return Color.FromArgb(69, 90, 100)
            ElseIf temp >= 42 Then
                Return Color.FromArgb(183, 28, 28)
            ElseIf temp >= 35 Then
                Return Color.FromArgb(230, 126, 34)
            ElseIf temp >= 25 Then
                Return Color.FromArgb(52, 73, 94)
            Else
                Return Color.FromArgb(39, 60, 117)
            End If

        Catch
            ' Reached only if reading the fields throws, for example when info is Nothing; it
            ' gives a fixed neutral colour.
            Return Color.FromArgb(35, 45, 65)
        End Try
    End Function

    ''' <summary>
    ''' Builds a wide, horizontal version of the weather card: temperature, icon and status on the
    ''' left, city, day and date on the right, and a row of metrics with the alert text below.
    ''' </summary>
    Private Sub AddWelcomeWeatherHero(parent As Panel, x As Integer, y As Integer, w As Integer, h As Integer)
        Dim info = GetSchoolWeatherInfo()


        Dim hero As New Panel()
        hero.Name = "pnlWelcomeWeatherHero"
        hero.Left = x
        hero.Top = y
        hero.Width = w
        hero.Height = h
        ' Labels on the right are anchored to both sides, so they stretch when the hero is resized
        ' while the left-side items keep fixed positions.
        hero.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        hero.BackColor = Color.FromArgb(35, 45, 65)
        hero.BorderStyle = BorderStyle.None
        parent.Controls.Add(hero)

        Dim accent As New Panel()
        accent.Dock = DockStyle.Left
        accent.Width = 7
        accent.BackColor = Color.FromArgb(0, 150, 90)
        hero.Controls.Add(accent)

        Dim temp As String = info.Temperature
        If String.IsNullOrWhiteSpace(temp) Then temp = "-"

        Dim lblTemp As New Label()
        lblTemp.Text = temp & "°"
        lblTemp.Left = 28
        lblTemp.Top = 12
        lblTemp.Width = 125
        lblTemp.Height = 52
        lblTemp.Font = New Font("Arial", 31, FontStyle.Bold)
        lblTemp.ForeColor = Color.White
        lblTemp.BackColor = Color.Transparent
        lblTemp.TextAlign = ContentAlignment.MiddleLeft
        hero.Controls.Add(lblTemp)

        Dim lblIcon As New Label()
        lblIcon.Text = GetWeatherIconText(info)
        lblIcon.Left = 150
        lblIcon.Top = 16
        lblIcon.Width = 45
        lblIcon.Height = 40
        lblIcon.Font = New Font("Segoe UI Symbol", 20, FontStyle.Regular)
        lblIcon.ForeColor = Color.FromArgb(255, 221, 80)
        lblIcon.BackColor = Color.Transparent
        lblIcon.TextAlign = ContentAlignment.MiddleCenter
        hero.Controls.Add(lblIcon)

        Dim lblSimpleStatus As New Label()
        lblSimpleStatus.Text = GetWeatherSimpleStatus(info)
        lblSimpleStatus.Left = 30
        lblSimpleStatus.Top = 61
        lblSimpleStatus.Width = 170
        lblSimpleStatus.Height = 24
        lblSimpleStatus.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblSimpleStatus.ForeColor = Color.White
        lblSimpleStatus.BackColor = Color.Transparent
        lblSimpleStatus.TextAlign = ContentAlignment.MiddleCenter
        lblSimpleStatus.RightToLeft = RightToLeft.Yes
        hero.Controls.Add(lblSimpleStatus)

        Dim cityText As String = info.City
        If String.IsNullOrWhiteSpace(cityText) OrElse cityText = "غير محدد" Then
            cityText = GetSystemSetting("DefaultCity", "غير محدد")
        End If

        Dim lblCity As New Label()
        lblCity.Text = cityText
        lblCity.Left = 250
        lblCity.Top = 12
        ' The right-hand labels start at 250 and leave 25 at the edge, hence the width hero.Width
        ' - 275.
        lblCity.Width = hero.Width - 275
        lblCity.Height = 28
        lblCity.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblCity.Font = New Font("Cairo", 13, FontStyle.Bold)
        lblCity.ForeColor = Color.White
        lblCity.BackColor = Color.Transparent
        lblCity.TextAlign = ContentAlignment.MiddleRight
        lblCity.RightToLeft = RightToLeft.Yes
        hero.Controls.Add(lblCity)

        Dim lblDay As New Label()
        lblDay.Text = DateTime.Now.ToString("dddd", New Globalization.CultureInfo("ar-SA"))
        lblDay.Left = 250
        lblDay.Top = 40
        lblDay.Width = hero.Width - 275
        lblDay.Height = 22
        lblDay.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblDay.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblDay.ForeColor = Color.White
        lblDay.BackColor = Color.Transparent
        lblDay.TextAlign = ContentAlignment.MiddleRight
        lblDay.RightToLeft = RightToLeft.Yes
        hero.Controls.Add(lblDay)

        Dim lblDate As New Label()
        lblDate.Text = DateTime.Now.ToString("yyyy/MM/dd")
        lblDate.Left = 250
        lblDate.Top = 62
        lblDate.Width = hero.Width - 275
        lblDate.Height = 20
        lblDate.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblDate.Font = New Font("Cairo", 8, FontStyle.Bold)
        lblDate.ForeColor = Color.White
        lblDate.BackColor = Color.Transparent
        lblDate.TextAlign = ContentAlignment.MiddleRight
        hero.Controls.Add(lblDate)

        ' The four metrics sit at x = 18, 118, 218 and 318, each 92 wide, so the last ends at 410,
        ' just before the alert text at 430.
        Dim metricY As Integer = 95
        Dim metricW As Integer = 92
        Dim metricGap As Integer = 8
        Dim metricX As Integer = 18

        AddWeatherMetric(hero, metricX, metricY, metricW, "الرياح", info.Wind & " كم/س")
        AddWeatherMetric(hero, metricX + (metricW + metricGap), metricY, metricW, "الرطوبة", info.Humidity & " %")
        AddWeatherMetric(hero, metricX + ((metricW + metricGap) * 2), metricY, metricW, "الأمطار", info.Rain & " ملم")
        AddWeatherMetric(hero, metricX + ((metricW + metricGap) * 3), metricY, metricW, "الغبار", info.Dust)

        Dim lblAlert As New Label()
        lblAlert.Text = info.StatusText
        lblAlert.Left = 430
        lblAlert.Top = 108
        lblAlert.Width = hero.Width - 450
        lblAlert.Height = 22
        lblAlert.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblAlert.Font = New Font("Cairo", 8, FontStyle.Bold)
        lblAlert.BackColor = Color.Transparent
        lblAlert.TextAlign = ContentAlignment.MiddleRight
        lblAlert.RightToLeft = RightToLeft.Yes

        ' Status text containing the alert word is drawn in yellow; anything else stays white.
        If info.StatusText.Contains("تنبيه") Then
            lblAlert.ForeColor = Color.FromArgb(255, 220, 90)
        Else
            lblAlert.ForeColor = Color.White
        End If

        hero.Controls.Add(lblAlert)
    End Sub

End Class
