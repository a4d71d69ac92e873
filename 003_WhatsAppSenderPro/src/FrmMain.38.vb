' Builds the statistics screens: weekly and same-day charts for a statistics overlay, and the
' message-statistics page with its date filter, summary cards and chart cards. The weekly chart
' methods query a caller-supplied open connection with a half-open date range, collect per-day
' counts into dictionaries, and then draw a fixed five-day run starting at the range's first day.
' Each filler method exits early when its chart field is Nothing. HideSystemStatisticsOverlay sets
' those fields to Nothing, so calls that arrive after the overlay is torn down do nothing. The
' FormClosed handler stops and releases the timers and the application-wide message filter.
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills the stacked attendance chart from StudentAttendance. Rows are counted per calendar day
    ''' and status, and then bucketed into three dictionaries keyed by the day with its time part
    ''' removed. Status text other than the three matched values is dropped, so such rows add to no
    ''' column and to no total.
    ''' </summary>
    Private Sub FillSystemAttendanceWeekChart(ByVal con As SqlConnection, ByVal dateFrom As Date, ByVal dateToExclusive As Date)
        If chartSystemStatsAttendanceWeek Is Nothing Then
            Exit Sub
        End If
        Dim presentData As New Dictionary(Of Date, Integer)()
        Dim lateData As New Dictionary(Of Date, Integer)()
        Dim absentData As New Dictionary(Of Date, Integer)()
        ' ISNULL turns a missing status into an empty string, which matches no Case below. The
        ' half-open range (>= from, < to) counts every row of the last day before dateToExclusive
        ' and none of that day itself.
        Dim sql As String =
        "SELECT " &
        "CAST(AttendanceDate AS DATE) AS AttendanceDay, " &
        "ISNULL(AttendanceStatus,N'') AS AttendanceStatus, " &
        "COUNT(*) AS StatusCount " &
        "FROM StudentAttendance " &
        "WHERE AttendanceDate>=@DateFrom AND AttendanceDate<@DateTo " &
        "GROUP BY CAST(AttendanceDate AS DATE), ISNULL(AttendanceStatus,N'') " &
        "ORDER BY CAST(AttendanceDate AS DATE)"
        Using cmd As New SqlCommand(sql, con)
            ' Both bounds are truncated with .Date, so a start value carrying a time of day still
            ' counts rows from midnight of that day.
            cmd.Parameters.Add("@DateFrom", SqlDbType.DateTime).Value = dateFrom.Date
            cmd.Parameters.Add("@DateTo", SqlDbType.DateTime).Value = dateToExclusive.Date
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' The dictionary key must be a midnight Date so it compares equal to the
                    ' dateFrom.Date.AddDays keys built in the drawing loop below.
                    Dim dayValue As Date = Convert.ToDateTime(dr("AttendanceDay")).Date
                    Dim status As String = dr("AttendanceStatus").ToString().Trim()
                    Dim count As Integer = ConvertLiveStatsInteger(dr("StatusCount"))
                    ' The comparison is exact and case-sensitive after Trim, so the stored status
                    ' must match one of these strings character for character.
                    Select Case status
                        Case "حاضر"
                            presentData(dayValue) = count
                        Case "متأخر"
                            lateData(dayValue) = count
                        Case "غائب"
                            absentData(dayValue) = count
                    End Select
                End While
            End Using
        End Using
        ' Series are cleared on every call, so repeated refreshes replace the chart instead of
        ' stacking duplicate series.
        chartSystemStatsAttendanceWeek.Series.Clear()
        ' Right-to-left layout together with the reversed X axis puts the first day at the right
        ' edge.
        chartSystemStatsAttendanceWeek.RightToLeft = RightToLeft.Yes
        ' This lookup expects the chart to already contain an area named MainArea.
        With chartSystemStatsAttendanceWeek.ChartAreas("MainArea")
            .AxisX.IsReversed = True
            .AxisX.IsLabelAutoFit = False
            .AxisX.LabelStyle.Font = New Font("Cairo", 7.6F, FontStyle.Bold)
            .AxisX.LabelStyle.ForeColor = Color.FromArgb(35, 45, 65)
            .AxisX.LabelStyle.Angle = 0
            .AxisX.Interval = 1
            ' The primary Y axis is hidden and the secondary one (the right-hand axis) is shown.
            ' Each series below therefore sets YAxisType to Secondary, or it would be plotted
            ' against the hidden axis.
            .AxisY.Enabled = DataVisualization.Charting.AxisEnabled.False
            .AxisY2.Enabled = DataVisualization.Charting.AxisEnabled.True
            .AxisY2.MajorGrid.Enabled = True
            .AxisY2.MajorGrid.LineColor = Color.FromArgb(228, 233, 240)
            .AxisY2.LabelStyle.Font = New Font("Cairo", 7.5F, FontStyle.Regular)
            .AxisY2.LabelStyle.ForeColor = Color.FromArgb(35, 45, 65)
            .AxisY2.LineColor = Color.FromArgb(110, 120, 135)
        End With
        ' The check only ensures that some legend exists; the legend is then fetched by the name
        ' MainLegend.
        If chartSystemStatsAttendanceWeek.Legends.Count > 0 Then
            chartSystemStatsAttendanceWeek.Legends("MainLegend").Alignment = StringAlignment.Far
        End If
        Dim presentSeries As New DataVisualization.Charting.Series("حضور")
        presentSeries.ChartType = DataVisualization.Charting.SeriesChartType.StackedColumn
        presentSeries.Color = Color.FromArgb(0, 150, 90)
        presentSeries.YAxisType = DataVisualization.Charting.AxisType.Secondary
        Dim lateSeries As New DataVisualization.Charting.Series("تأخر")
        lateSeries.ChartType = DataVisualization.Charting.SeriesChartType.StackedColumn
        lateSeries.Color = Color.FromArgb(225, 145, 35)
        lateSeries.YAxisType = DataVisualization.Charting.AxisType.Secondary
        Dim absentSeries As New DataVisualization.Charting.Series("غياب")
        absentSeries.ChartType = DataVisualization.Charting.SeriesChartType.StackedColumn
        absentSeries.Color = Color.FromArgb(220, 80, 70)
        absentSeries.YAxisType = DataVisualization.Charting.AxisType.Secondary
        ' Always plots exactly five points, dateFrom through dateFrom+4, whatever dateToExclusive
        ' is. A day with no rows gets zeros. For example, with dateFrom on a Sunday the columns
        ' are Sunday to Thursday.
        For offset = 0 To 4
            Dim dayValue As Date = dateFrom.Date.AddDays(offset)
            Dim dayName As String = GetSystemStatsArabicDayName(dayValue.DayOfWeek)
            Dim presentCount As Integer = 0
            Dim lateCount As Integer = 0
            Dim absentCount As Integer = 0
            If presentData.ContainsKey(dayValue) Then
                presentCount = presentData(dayValue)
            End If
            If lateData.ContainsKey(dayValue) Then
                lateCount = lateData(dayValue)
            End If
            If absentData.ContainsKey(dayValue) Then
                absentCount = absentData(dayValue)
            End If
            ' The total is built from only the three matched statuses. With 20 present, 3 late and
            ' 2 absent, the label reads the day name, a line break, and then 25.
            Dim totalCount As Integer = presentCount + lateCount + absentCount
            Dim pointLabel As String = dayName & vbCrLf & totalCount.ToString()
            ' String X values make the axis categorical. All three series get the same label per
            ' day, so their values stack in the same column.
            presentSeries.Points.AddXY(pointLabel, presentCount)
            lateSeries.Points.AddXY(pointLabel, lateCount)
            absentSeries.Points.AddXY(pointLabel, absentCount)
        Next
        chartSystemStatsAttendanceWeek.Series.Add(presentSeries)
        chartSystemStatsAttendanceWeek.Series.Add(lateSeries)
        chartSystemStatsAttendanceWeek.Series.Add(absentSeries)
    End Sub

    ''' <summary>
    ''' Draws a five-day line of sent-message counts from WhatsAppMessageLogs, using the same
    ''' half-open date range and midnight-keyed dictionary as the attendance chart.
    ''' </summary>
    Private Sub FillSystemMessagesWeekChart(ByVal con As SqlConnection, ByVal dateFrom As Date, ByVal dateToExclusive As Date)
        If chartSystemStatsMessagesWeek Is Nothing Then
            Exit Sub
        End If
        Dim messagesData As New Dictionary(Of Date, Integer)()
        Dim sql As String =
        "SELECT " &
        "CAST(SentAt AS DATE) AS SendDay, " &
        "COUNT(*) AS MessagesCount " &
        "FROM WhatsAppMessageLogs " &
        "WHERE SentAt>=@DateFrom AND SentAt<@DateTo " &
        "GROUP BY CAST(SentAt AS DATE) " &
        "ORDER BY CAST(SentAt AS DATE)"
        Using cmd As New SqlCommand(sql, con)
            cmd.Parameters.Add("@DateFrom", SqlDbType.DateTime).Value = dateFrom.Date
            cmd.Parameters.Add("@DateTo", SqlDbType.DateTime).Value = dateToExclusive.Date
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' Truncating to .Date lets the key match the dateFrom.Date.AddDays values used
                    ' when plotting.
                    Dim dayValue As Date = Convert.ToDateTime(dr("SendDay")).Date
                    Dim count As Integer = ConvertLiveStatsInteger(dr("MessagesCount"))
                    ' The server groups by day, so each day arrives once and a plain assignment is
                    ' enough.
                    messagesData(dayValue) = count
                End While
            End Using
        End Using
        chartSystemStatsMessagesWeek.Series.Clear()
        Dim messagesSeries As New DataVisualization.Charting.Series("الرسائل")
        messagesSeries.ChartType = DataVisualization.Charting.SeriesChartType.Line
        messagesSeries.BorderWidth = 3
        messagesSeries.Color = Color.FromArgb(52, 152, 219)
        messagesSeries.MarkerStyle = DataVisualization.Charting.MarkerStyle.Circle
        messagesSeries.MarkerSize = 7
        messagesSeries.IsValueShownAsLabel = True
        messagesSeries.LabelForeColor = Color.FromArgb(35, 45, 65)
        messagesSeries.Font = New Font("Cairo", 7.0F, FontStyle.Bold)
        ' As in the attendance chart, exactly five points are plotted from dateFrom, with zero for
        ' any day missing from the query result. Here the X label is the day name alone, without a
        ' total.
        For offset = 0 To 4
            Dim dayValue As Date = dateFrom.Date.AddDays(offset)
            Dim dayName As String = GetSystemStatsArabicDayName(dayValue.DayOfWeek)
            Dim count As Integer = 0
            If messagesData.ContainsKey(dayValue) Then
                count = messagesData(dayValue)
            End If
            messagesSeries.Points.AddXY(dayName, count)
        Next
        chartSystemStatsMessagesWeek.Series.Add(messagesSeries)
    End Sub

    ''' <summary>
    ''' Draws today's attendance as a doughnut from counts the caller has already computed. No
    ''' database access is needed here.
    ''' </summary>
    Private Sub FillSystemAttendanceTodayChart(ByVal presentCount As Integer, ByVal lateCount As Integer, ByVal absentCount As Integer)
        If chartSystemStatsAttendanceToday Is Nothing Then
            Exit Sub
        End If
        chartSystemStatsAttendanceToday.Series.Clear()
        Dim series As New DataVisualization.Charting.Series("الحالة")
        series.ChartType = DataVisualization.Charting.SeriesChartType.Doughnut
        series.IsValueShownAsLabel = True
        series.Font = New Font("Cairo", 7.6F, FontStyle.Bold)
        ' #VALY is a chart label keyword that shows each point's Y value as its label.
        series.Label = "#VALY"
        ' These are chart custom properties. DoughnutRadius is a percentage string, and
        ' PieLabelStyle Outside places the labels outside the ring.
        series("DoughnutRadius") = "55"
        series("PieLabelStyle") = "Outside"
        ' With all counts at zero, a doughnut would have nothing to draw. A single grey point of
        ' value 1 fills the whole ring, and its label is overridden to show 0 instead of that 1.
        If presentCount + lateCount + absentCount = 0 Then
            Dim emptyIndex As Integer = series.Points.AddXY("لا توجد بيانات", 1)
            series.Points(emptyIndex).Color = Color.FromArgb(210, 215, 222)
            series.Points(emptyIndex).Label = "0"
        Else
            Dim presentIndex As Integer = series.Points.AddXY("حضور", presentCount)
            series.Points(presentIndex).Color = Color.FromArgb(0, 150, 90)
            Dim lateIndex As Integer = series.Points.AddXY("تأخر", lateCount)
            series.Points(lateIndex).Color = Color.FromArgb(225, 145, 35)
            Dim absentIndex As Integer = series.Points.AddXY("غياب", absentCount)
            series.Points(absentIndex).Color = Color.FromArgb(220, 80, 70)
        End If
        chartSystemStatsAttendanceToday.Series.Add(series)
        ' Both axes are switched off because a doughnut has no axes to show. This again relies on
        ' a chart area named MainArea.
        chartSystemStatsAttendanceToday.ChartAreas("MainArea").AxisX.Enabled = DataVisualization.Charting.AxisEnabled.False
        chartSystemStatsAttendanceToday.ChartAreas("MainArea").AxisY.Enabled = DataVisualization.Charting.AxisEnabled.False
    End Sub

    ''' <summary>
    ''' Maps a DayOfWeek to its Arabic day name for the chart labels. An integer cast to DayOfWeek
    ''' outside 0–6 falls to Case Else and yields an empty label.
    ''' </summary>
    Private Function GetSystemStatsArabicDayName(ByVal dayValue As DayOfWeek) As String
        Select Case dayValue
            Case DayOfWeek.Sunday
                Return "الأحد"
            Case DayOfWeek.Monday
                Return "الاثنين"
            Case DayOfWeek.Tuesday
                Return "الثلاثاء"
            Case DayOfWeek.Wednesday
                Return "الأربعاء"
            Case DayOfWeek.Thursday
                Return "الخميس"
            Case DayOfWeek.Friday
                Return "الجمعة"
            Case DayOfWeek.Saturday
                Return "السبت"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Refreshes the overlay clock. It does nothing once the label has been released or the overlay
    ''' is flagged hidden, so a late timer tick after HideSystemStatisticsOverlay cannot touch a
    ''' disposed label.
    ''' </summary>
    Private Sub UpdateSystemStatisticsClock()
        If lblSystemStatsClock Is Nothing OrElse Not systemStatisticsOverlayVisible Then
            Exit Sub
        End If
        ' The ar-SA culture supplies the Arabic day name and AM/PM designators. Its default
        ' calendar is Umm al-Qura rather than Gregorian, so yyyy/MM/dd is formatted in that
        ' calendar. hh is the 12-hour clock, paired with tt.
        lblSystemStatsClock.Text = DateTime.Now.ToString("dddd، yyyy/MM/dd   hh:mm:ss tt", New Globalization.CultureInfo("ar-SA"))
    End Sub

    ''' <summary>
    ''' Tears down the statistics overlay in an order that keeps refresh code from running against
    ''' disposed controls.
    ''' </summary>
    Private Sub HideSystemStatisticsOverlay()
        ' The refresh timer is stopped before anything is disposed, so no tick can fire in the
        ' middle of the teardown.
        If systemStatsRefreshTimer IsNot Nothing Then
            systemStatsRefreshTimer.Stop()
        End If
        systemStatisticsOverlayVisible = False
        systemStatisticsShownByIdle = False

        If systemStatisticsOverlay IsNot Nothing Then
            ' Any exception from removing the overlay from the form is swallowed, so disposal and
            ' the reset of the references below still happen.
            Try
                Me.Controls.Remove(systemStatisticsOverlay)
            Catch
            End Try
            systemStatisticsOverlay.Dispose()
            systemStatisticsOverlay = Nothing
        End If

        ' Every overlay control reference is cleared. The Nothing guards in the fill and clock
        ' methods then make later calls exit instead of touching disposed controls.
        lblSystemStatsClock = Nothing
        lblSystemStatsLastUpdate = Nothing
        lblSystemStatsStudents = Nothing
        lblSystemStatsTeachers = Nothing
        lblSystemStatsPresent = Nothing
        lblSystemStatsAbsent = Nothing
        lblSystemStatsLate = Nothing
        lblSystemStatsMessagesToday = Nothing
        lblSystemStatsViewedToday = Nothing
        lblSystemStatsNotViewedToday = Nothing
        chartSystemStatsAttendanceWeek = Nothing
        chartSystemStatsMessagesWeek = Nothing
        chartSystemStatsAttendanceToday = Nothing

        ' Records this moment as the last activity, so any idle measurement based on this field
        ' starts again from now.
        systemLastActivityAt = DateTime.Now
    End Sub

    ''' <summary>
    ''' Runs when the form closes. It stops, disposes and clears each timer, and unregisters the
    ''' idle message filter.
    ''' </summary>
    Private Sub FrmMain_SystemStatisticsCleanup(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        If platformPresenceTimer IsNot Nothing Then
            platformPresenceTimer.Stop()
            platformPresenceTimer.Dispose()
            platformPresenceTimer = Nothing
        End If
        If systemIdleTimer IsNot Nothing Then
            systemIdleTimer.Stop()
            systemIdleTimer.Dispose()
            systemIdleTimer = Nothing
        End If
        If systemStatsRefreshTimer IsNot Nothing Then
            systemStatsRefreshTimer.Stop()
            systemStatsRefreshTimer.Dispose()
            systemStatsRefreshTimer = Nothing
        End If
        ' Application.RemoveMessageFilter is needed because the filter is registered with the
        ' application rather than with this form. Without this call it would keep receiving
        ' messages after the form is gone.
        If systemIdleMessageFilter IsNot Nothing Then
            Application.RemoveMessageFilter(systemIdleMessageFilter)
            systemIdleMessageFilter = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the main content area as the message-statistics page: a header with a date filter,
    ''' a grid of eight count cards, and three chart cards. It then triggers the first data load.
    ''' </summary>
    Private Sub ShowMessageStatistics()
        ' Layout is suspended while dozens of controls are added, then resumed once with
        ' ResumeLayout(True), so the panel does not re-lay out after each Add.
        pnlMainContent.SuspendLayout()
        ClearMainContent()
        ' The outer panel does not scroll. The docked inner content panel scrolls instead when the
        ' window is shorter than the page.
        pnlMainContent.AutoScroll = False
        pnlMainContent.Padding = New Padding(0)
        pnlMainContent.BackColor = Color.FromArgb(242, 245, 249)
        pnlMainContent.RightToLeft = RightToLeft.Yes

        Dim content As New Panel()
        content.Dock = DockStyle.Fill
        content.AutoScroll = True
        content.BackColor = Color.FromArgb(242, 245, 249)
        content.Padding = New Padding(25, 15, 25, 15)
        content.RightToLeft = RightToLeft.Yes

        ' The table docks to the top and auto-sizes around three fixed rows of 150, 165 and 245
        ' pixels. Together with the 15-pixel top and bottom padding of the content panel, the page
        ' is about 590 pixels tall.
        Dim mainTable As New TableLayoutPanel()
        mainTable.Dock = DockStyle.Top
        mainTable.AutoSize = True
        mainTable.AutoSizeMode = AutoSizeMode.GrowAndShrink
        mainTable.ColumnCount = 1
        mainTable.RowCount = 3
        mainTable.BackColor = Color.Transparent
        mainTable.RightToLeft = RightToLeft.Yes
        mainTable.Margin = New Padding(0)
        mainTable.Padding = New Padding(0)
        mainTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        mainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 150.0F))
        mainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 165.0F))
        mainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 245.0F))

        Dim headerCard As New Panel()
        headerCard.Dock = DockStyle.Fill
        headerCard.BackColor = Color.White
        headerCard.Padding = New Padding(25, 15, 25, 12)
        headerCard.RightToLeft = RightToLeft.Yes
        headerCard.Margin = New Padding(0, 0, 0, 15)

        Dim headerAccent As New Panel()
        headerAccent.Dock = DockStyle.Right
        headerAccent.Width = 7
        headerAccent.BackColor = Color.FromArgb(0, 150, 90)

        Dim lblTitle As New Label()
        lblTitle.Dock = DockStyle.Top
        lblTitle.Height = 43
        lblTitle.Text = "إحصائيات الرسائل"
        lblTitle.Font = New Font("Cairo", 17, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
        lblTitle.TextAlign = ContentAlignment.MiddleRight
        lblTitle.RightToLeft = RightToLeft.No
        lblTitle.Padding = New Padding(0, 0, 12, 0)

        Dim lblSubTitle As New Label()
        lblSubTitle.Dock = DockStyle.Top
        lblSubTitle.Height = 27
        lblSubTitle.Text = "ملخص سريع لحالة الرسائل وقنوات الإرسال"
        lblSubTitle.Font = New Font("Cairo", 9, FontStyle.Regular)
        lblSubTitle.ForeColor = Color.FromArgb(120, 130, 145)
        lblSubTitle.TextAlign = ContentAlignment.MiddleRight
        lblSubTitle.RightToLeft = RightToLeft.No
        lblSubTitle.Padding = New Padding(0, 0, 12, 0)

        ' The filter bar itself is not mirrored. The flow panel inside sets the order explicitly
        ' by laying out controls from right to left.
        Dim filterPanel As New Panel()
        filterPanel.Dock = DockStyle.Bottom
        filterPanel.Height = 42
        filterPanel.BackColor = Color.White
        filterPanel.RightToLeft = RightToLeft.No

        Dim filterFlow As New FlowLayoutPanel()
        filterFlow.Dock = DockStyle.Fill
        filterFlow.FlowDirection = FlowDirection.RightToLeft
        filterFlow.WrapContents = False
        filterFlow.BackColor = Color.White
        filterFlow.Padding = New Padding(0, 4, 12, 0)

        Dim lblFrom As New Label()
        lblFrom.Text = "من تاريخ"
        lblFrom.Width = 62
        lblFrom.Height = 30
        lblFrom.Font = New Font("Cairo", 8, FontStyle.Bold)
        lblFrom.ForeColor = Color.FromArgb(80, 90, 105)
        lblFrom.TextAlign = ContentAlignment.MiddleCenter
        lblFrom.Margin = New Padding(4)

        ' Each picker field is replaced every time the page is built, and starts on a 30-day
        ' window ending today.
        dtpStatsFrom = New DateTimePicker()
        dtpStatsFrom.Width = 125
        dtpStatsFrom.Height = 30
        dtpStatsFrom.Format = DateTimePickerFormat.Short
        dtpStatsFrom.Font = New Font("Cairo", 8, FontStyle.Regular)
        dtpStatsFrom.Value = Date.Today.AddDays(-30)
        dtpStatsFrom.Margin = New Padding(4)

        Dim lblTo As New Label()
        lblTo.Text = "إلى تاريخ"
        lblTo.Width = 62
        lblTo.Height = 30
        lblTo.Font = New Font("Cairo", 8, FontStyle.Bold)
        lblTo.ForeColor = Color.FromArgb(80, 90, 105)
        lblTo.TextAlign = ContentAlignment.MiddleCenter
        lblTo.Margin = New Padding(4)

        dtpStatsTo = New DateTimePicker()
        dtpStatsTo.Width = 125
        dtpStatsTo.Height = 30
        dtpStatsTo.Format = DateTimePickerFormat.Short
        dtpStatsTo.Font = New Font("Cairo", 8, FontStyle.Regular)
        dtpStatsTo.Value = Date.Today
        dtpStatsTo.Margin = New Padding(4)

        ' The three buttons are stored in fields and wired up here. Each rebuild creates fresh
        ' buttons, so handlers are not attached twice to the same instance.
        btnStatsApply = CreateStatsDateButton("تطبيق", Color.FromArgb(0, 150, 90), 82)
        btnStatsThisWeek = CreateStatsDateButton("هذا الأسبوع", Color.FromArgb(45, 95, 160), 105)
        btnStatsThisMonth = CreateStatsDateButton("هذا الشهر", Color.FromArgb(105, 80, 170), 100)
        AddHandler btnStatsApply.Click, AddressOf btnStatsApply_Click
        AddHandler btnStatsThisWeek.Click, AddressOf btnStatsThisWeek_Click
        AddHandler btnStatsThisMonth.Click, AddressOf btnStatsThisMonth_Click

        ' With a right-to-left flow, the first control added sits at the right edge. Reading from
        ' the right, the order is the from label and picker, the to label and picker, then this
        ' week, this month and apply.
        filterFlow.Controls.Add(lblFrom)
        filterFlow.Controls.Add(dtpStatsFrom)
        filterFlow.Controls.Add(lblTo)
        filterFlow.Controls.Add(dtpStatsTo)
        filterFlow.Controls.Add(btnStatsThisWeek)
        filterFlow.Controls.Add(btnStatsThisMonth)
        filterFlow.Controls.Add(btnStatsApply)

        filterPanel.Controls.Add(filterFlow)
        ' Docked controls are laid out in reverse order of addition. The accent strip therefore
        ' claims the full right edge first, the title docks above the subtitle, and the filter bar
        ' takes the bottom.
        headerCard.Controls.Add(filterPanel)
        headerCard.Controls.Add(lblSubTitle)
        headerCard.Controls.Add(lblTitle)
        headerCard.Controls.Add(headerAccent)

        Dim cardsTable As New TableLayoutPanel()
        cardsTable.Dock = DockStyle.Fill
        cardsTable.ColumnCount = 4
        cardsTable.RowCount = 2
        cardsTable.BackColor = Color.Transparent
        cardsTable.RightToLeft = RightToLeft.Yes
        cardsTable.Margin = New Padding(0)
        cardsTable.Padding = New Padding(0, 5, 0, 5)
        For columnIndex = 1 To 4
            cardsTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        Next
        cardsTable.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        cardsTable.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

        ' Each value label is found by the child name lblValue. If a card lacks a child with that
        ' name, the lookup yields Nothing and the matching field is left empty.
        Dim cardTotal As Panel = CreateCompactMessageStatCard("إجمالي الرسائل", Color.FromArgb(45, 95, 160))
        lblStatTotalMessages = CType(cardTotal.Controls("lblValue"), Label)
        Dim cardToday As Panel = CreateCompactMessageStatCard("رسائل اليوم", Color.FromArgb(105, 80, 170))
        lblStatTodayMessages = CType(cardToday.Controls("lblValue"), Label)
        Dim cardViewed As Panel = CreateCompactMessageStatCard("تم الاطلاع", Color.FromArgb(0, 150, 90))
        lblStatViewedMessages = CType(cardViewed.Controls("lblValue"), Label)
        Dim cardNotViewed As Panel = CreateCompactMessageStatCard("لم يتم الاطلاع", Color.FromArgb(225, 145, 35))
        lblStatNotViewedMessages = CType(cardNotViewed.Controls("lblValue"), Label)
        Dim cardPercent As Panel = CreateCompactMessageStatCard("نسبة الاطلاع", Color.FromArgb(25, 145, 180))
        lblStatViewedPercent = CType(cardPercent.Controls("lblValue"), Label)
        ' Starts the percentage card at 0% until data arrives.
        lblStatViewedPercent.Text = "0%"
        Dim cardApp As Panel = CreateCompactMessageStatCard("إشعارات التطبيق", Color.FromArgb(40, 125, 205))
        lblStatAppMessages = CType(cardApp.Controls("lblValue"), Label)
        Dim cardWhatsApp As Panel = CreateCompactMessageStatCard("واتساب", Color.FromArgb(30, 165, 100))
        lblStatWhatsAppMessages = CType(cardWhatsApp.Controls("lblValue"), Label)
        Dim cardSms As Panel = CreateCompactMessageStatCard("SMS", Color.FromArgb(190, 80, 135))
        lblStatSmsMessages = CType(cardSms.Controls("lblValue"), Label)

        ' Cells are given as explicit column and row indexes, so placement does not depend on the
        ' order in which the cards are added.
        AddStatsCardToCell(cardsTable, cardTotal, 3, 0)
        AddStatsCardToCell(cardsTable, cardToday, 2, 0)
        AddStatsCardToCell(cardsTable, cardViewed, 1, 0)
        AddStatsCardToCell(cardsTable, cardNotViewed, 0, 0)
        AddStatsCardToCell(cardsTable, cardPercent, 3, 1)
        AddStatsCardToCell(cardsTable, cardApp, 2, 1)
        AddStatsCardToCell(cardsTable, cardWhatsApp, 1, 1)
        AddStatsCardToCell(cardsTable, cardSms, 0, 1)

        Dim chartsTable As New TableLayoutPanel()
        chartsTable.Dock = DockStyle.Fill
        chartsTable.ColumnCount = 3
        chartsTable.RowCount = 1
        chartsTable.BackColor = Color.Transparent
        chartsTable.RightToLeft = RightToLeft.Yes
        chartsTable.Margin = New Padding(0, 5, 0, 0)
        chartsTable.Padding = New Padding(0)
        ' The odd middle width makes the three percentages add up to exactly 100.
        chartsTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        chartsTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.34F))
        chartsTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        chartsTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim dailyCard As Panel = CreateMessageStatisticsChartCard("الإرسال اليومي", chartMessageStatsDaily, DataVisualization.Charting.SeriesChartType.Line)
        Dim typeCard As Panel = CreateMessageStatisticsChartCard("توزيع قنوات الإرسال", chartMessageStatsSendTypes, DataVisualization.Charting.SeriesChartType.Doughnut)
        Dim viewedCard As Panel = CreateMessageStatisticsChartCard("نسبة الاطلاع", chartMessageStatsViewed, DataVisualization.Charting.SeriesChartType.Doughnut)

        ' Each chart card is placed in an explicit column, and the daily line chart goes in column
        ' 2.
        chartsTable.Controls.Add(dailyCard, 2, 0)
        chartsTable.Controls.Add(typeCard, 1, 0)
        chartsTable.Controls.Add(viewedCard, 0, 0)

        mainTable.Controls.Add(headerCard, 0, 0)
        mainTable.Controls.Add(cardsTable, 0, 1)
        mainTable.Controls.Add(chartsTable, 0, 2)

        content.Controls.Add(mainTable)
        pnlMainContent.Controls.Add(content)
        ' Resetting the scroll position after the content is added starts the new page scrolled to
        ' the top.
        content.AutoScrollPosition = New Point(0, 0)
        pnlMainContent.ResumeLayout(True)
        pnlMainContent.PerformLayout()

        ' Loads data once the layout is finished, passing Date.MinValue for both bounds instead of
        ' reading the pickers' values.
        LoadMessageStatisticsData(Date.MinValue, Date.MinValue)
    End Sub

    ''' <summary>
    ''' Places a stat card so that it fills its table cell with small gaps around it. The 62-pixel
    ''' minimum height fits the cards row: 165 minus 10 of padding leaves 155, half of that is 77.5
    ''' per row, and the 8 pixels of margin leave 69.5 pixels for each card.
    ''' </summary>
    Private Sub AddStatsCardToCell(ByVal table As TableLayoutPanel, ByVal card As Panel, ByVal columnIndex As Integer, ByVal rowIndex As Integer)
        card.Dock = DockStyle.Fill
        card.Margin = New Padding(6, 4, 6, 4)
        card.MinimumSize = New Size(0, 62)
        table.Controls.Add(card, columnIndex, rowIndex)
    End Sub

End Class
