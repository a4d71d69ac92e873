' Builds the message-statistics dashboard for the main form and loads its figures from the local
' message log table. The Create… factories return styled panels, labels, buttons and chart cards;
' the chart card factory hands its new chart back through a ByRef argument so the caller can keep
' it in a form field. LoadMessageStatisticsData drives a refresh. It first runs
' SyncReadStatusesBeforeStatistics, which gathers unread notification ids, posts them to a server
' in batches of up to 500 through RequestStatisticsReadStatuses, and passes each reply to
' UpdateStatisticsReadStatuses. It then runs one aggregate query for the chosen date range, writes
' the form's statistic labels, and fills the daily, channel and viewed charts. The daily chart
' reuses that same open connection.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms.DataVisualization.Charting
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Besides returning the card, this replaces whatever the caller's variable held with a freshly
    ''' built chart, so the caller's field ends up pointing at the chart inside this card.
    ''' </summary>
    Private Function CreateMessageStatisticsChartCard(titleText As String, ByRef targetChart As DataVisualization.Charting.Chart, chartType As DataVisualization.Charting.SeriesChartType) As Panel
        Dim card As New Panel() With {
        .Dock = DockStyle.Fill,
        .BackColor = Color.White,
        .Margin = New Padding(7, 2, 7, 2),
        .Padding = New Padding(12, 3, 12, 3)
    }

        Dim lblTitle As New Label() With {
        .Dock = DockStyle.Top,
        .Height = 32,
        .Text = titleText,
        .Font = New Font("Cairo", 11, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.Yes
    }

        Dim lineBottom As New Panel() With {
        .Dock = DockStyle.Top,
        .Height = 1,
        .BackColor = Color.FromArgb(225, 230, 236)
    }

        targetChart = New DataVisualization.Charting.Chart() With {
        .Dock = DockStyle.Fill,
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.Yes,
        .AntiAliasing = AntiAliasingStyles.All,
        .TextAntiAliasingQuality = TextAntiAliasingQuality.High
    }

        ' The area is named MainArea, the same name FillFlexibleDailyMessageStatisticsChart uses
        ' if it has to re-create a missing area.
        Dim area As New DataVisualization.Charting.ChartArea() With {
        .Name = "MainArea",
        .BackColor = Color.White
    }

        area.AxisX.MajorGrid.LineColor = Color.FromArgb(235, 238, 242)
        area.AxisY.MajorGrid.LineColor = Color.FromArgb(235, 238, 242)
        area.AxisX.LabelStyle.Font = New Font("Cairo", 8, FontStyle.Regular)
        area.AxisY.LabelStyle.Font = New Font("Cairo", 8, FontStyle.Regular)

        targetChart.ChartAreas.Add(area)

        ' Reversing the X axis draws the first point at the right edge, which matches the
        ' right-to-left title and chart setting. An interval of 1 gives every point its own label.
        If chartType = SeriesChartType.Line Then
            area.AxisX.IsReversed = True
            area.AxisX.Interval = 1
        End If

        Dim mainSeries As New DataVisualization.Charting.Series() With {
        .Name = "MainSeries",
        .ChartType = chartType,
        .IsValueShownAsLabel = True,
        .Font = New Font("Cairo", 8, FontStyle.Bold)
    }

        targetChart.Series.Add(mainSeries)

        ' Placeholder points make the card draw something before any data loads: five zero-valued
        ' day points for a line chart, or one point of value 1 for other types so a pie or
        ' doughnut shows a full ring.
        If chartType = SeriesChartType.Line Then
            mainSeries.Points.AddXY("الأحد", 0)
            mainSeries.Points.AddXY("الاثنين", 0)
            mainSeries.Points.AddXY("الثلاثاء", 0)
            mainSeries.Points.AddXY("الأربعاء", 0)
            mainSeries.Points.AddXY("الخميس", 0)
        Else
            mainSeries.Points.AddXY("بدون بيانات", 1)
        End If

        ' DoughnutRadius and PieStartAngle are custom series properties. They only take effect for
        ' the doughnut type, so they are set only in that case.
        If chartType = SeriesChartType.Doughnut Then
            mainSeries("DoughnutRadius") = "48"
            mainSeries("PieStartAngle") = "270"
        End If

        ' Docked controls are laid out in reverse order of addition. The title, added last, takes
        ' the top first, then the divider line below it, and the Fill chart, added first, gets
        ' only the space that remains. Reordering these Adds would let the chart cover the title.
        card.Controls.Add(targetChart)
        card.Controls.Add(lineBottom)
        card.Controls.Add(lblTitle)

        Return card
    End Function
    ''' <summary>
    ''' The card has no Dock setting, so the caller's container decides its placement. MinimumSize
    ''' keeps it at least 72 pixels tall whatever its width.
    ''' </summary>
    Private Function CreateCompactMessageStatCard(titleText As String, accentColor As Color) As Panel
        Dim statCard As New Panel() With {
        .BackColor = Color.White,
        .Padding = New Padding(12, 5, 12, 5),
        .MinimumSize = New Size(0, 72)
    }

        Dim rightColor As New Panel() With {
        .Dock = DockStyle.Right,
        .Width = 5,
        .BackColor = accentColor
    }

        Dim lblTitle As New Label() With {
        .Dock = DockStyle.Top,
        .Height = 22,
        .Text = titleText,
        .Font = New Font("Cairo", 8, FontStyle.Bold),
        .ForeColor = Color.FromArgb(95, 105, 120),
        .TextAlign = ContentAlignment.MiddleRight
    }

        ' This label is named lblValue, the same name used by the value label in each value panel
        ' here, so a lookup by that name inside any of these cards finds the number label. It
        ' starts at "0" until statistics load.
        Dim lblValue As New Label() With {
        .Name = "lblValue",
        .Dock = DockStyle.Fill,
        .Text = "0",
        .Font = New Font("Cairo", 13, FontStyle.Bold),
        .ForeColor = accentColor,
        .TextAlign = ContentAlignment.MiddleRight
    }

        ' The right-docked accent strip is added last so it claims the right edge first. The title
        ' then docks to the top of the remaining width, and the value fills what is left.
        statCard.Controls.Add(lblValue)
        statCard.Controls.Add(lblTitle)
        statCard.Controls.Add(rightColor)

        Return statCard
    End Function

    ''' <summary>
    ''' Only the 26-pixel title is added here. The space below it, within the fixed 66-pixel height,
    ''' is left for whatever input control the caller places in the returned panel.
    ''' </summary>
    Private Function CreateMessageStatsFilterPanel(titleText As String, panelWidth As Integer) As Panel
        Dim filterPanel As New Panel() With {
        .Width = panelWidth,
        .Height = 66,
        .Margin = New Padding(4)
    }

        Dim lblTitle As New Label() With {
        .Dock = DockStyle.Top,
        .Height = 26,
        .Text = titleText,
        .Font = New Font("Cairo", 9, FontStyle.Bold),
        .ForeColor = Color.FromArgb(80, 90, 105),
        .TextAlign = ContentAlignment.MiddleRight
    }

        filterPanel.Controls.Add(lblTitle)

        Return filterPanel
    End Function

    ''' <summary>
    ''' The 28-pixel top margin lowers the button by about the height of a filter panel's 26-pixel
    ''' title, so in a row beside those panels it lines up with their lower part.
    ''' </summary>
    Private Function CreateMessageStatsButton(buttonText As String, buttonColor As Color, buttonWidth As Integer) As Button
        Dim statsButton As New Button() With {
        .Width = buttonWidth,
        .Height = 38,
        .Margin = New Padding(5, 28, 5, 4),
        .Text = buttonText,
        .Font = New Font("Cairo", 9, FontStyle.Bold),
        .ForeColor = Color.White,
        .BackColor = buttonColor,
        .FlatStyle = FlatStyle.Flat
    }
        ' With a flat style, a zero border size removes the default outline so only the back color
        ' shows.
        statsButton.FlatAppearance.BorderSize = 0
        statsButton.Cursor = Cursors.Hand
        Return statsButton
    End Function

    Private Function CreateMessageStatsDashboardCard(titleText As String) As Panel
        Dim card As New Panel() With {
        .BackColor = Color.White,
        .Padding = New Padding(14)
    }

        Dim lblTitle As New Label() With {
        .Dock = DockStyle.Top,
        .Height = 40,
        .Text = titleText,
        .Font = New Font("Cairo", 11, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleCenter
    }

        Dim line As New Panel() With {
        .Dock = DockStyle.Top,
        .Height = 2,
        .BackColor = Color.FromArgb(230, 233, 238)
    }

        ' The line is added before the title, so the title docks topmost and the 2-pixel line sits
        ' under it. The card's remaining area is free for content the caller adds.
        card.Controls.Add(line)
        card.Controls.Add(lblTitle)
        Return card
    End Function

    Private Function CreateMessageStatsSmallValuePanel(captionText As String, valueColor As Color) As Panel
        Dim valuePanel As New Panel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(5),
        .BackColor = Color.FromArgb(247, 249, 252)
    }

        Dim lblCaption As New Label() With {
        .Dock = DockStyle.Bottom,
        .Height = 34,
        .Text = captionText,
        .Font = New Font("Cairo", 8, FontStyle.Bold),
        .ForeColor = Color.FromArgb(100, 110, 125),
        .TextAlign = ContentAlignment.MiddleCenter
    }

        ' The caption docks to the bottom and the value fills the space above it, so the large
        ' number sits over its caption.
        Dim lblValue As New Label() With {
        .Name = "lblValue",
        .Dock = DockStyle.Fill,
        .Text = "0",
        .Font = New Font("Cairo", 20, FontStyle.Bold),
        .ForeColor = valueColor,
        .TextAlign = ContentAlignment.MiddleCenter
    }

        valuePanel.Controls.Add(lblValue)
        valuePanel.Controls.Add(lblCaption)
        Return valuePanel
    End Function

    ''' <summary>
    ''' This is the larger version of the small value panel. It has a bigger font, a taller caption,
    ''' and a 5-pixel strip in the value color across the top. panelColor tints the background
    ''' separately from the value color.
    ''' </summary>
    Private Function CreateMessageStatsLargeValuePanel(captionText As String, valueColor As Color, panelColor As Color) As Panel
        Dim valuePanel As New Panel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(6),
        .BackColor = panelColor
    }

        Dim topLine As New Panel() With {
        .Dock = DockStyle.Top,
        .Height = 5,
        .BackColor = valueColor
    }

        Dim lblCaption As New Label() With {
        .Dock = DockStyle.Bottom,
        .Height = 48,
        .Text = captionText,
        .Font = New Font("Cairo", 9, FontStyle.Bold),
        .ForeColor = Color.FromArgb(90, 100, 115),
        .TextAlign = ContentAlignment.MiddleCenter
    }

        Dim lblValue As New Label() With {
        .Name = "lblValue",
        .Dock = DockStyle.Fill,
        .Text = "0",
        .Font = New Font("Cairo", 25, FontStyle.Bold),
        .ForeColor = valueColor,
        .TextAlign = ContentAlignment.MiddleCenter
    }

        ' Adding in this order docks the top strip first, then the bottom caption, and lets the
        ' value fill the middle.
        valuePanel.Controls.Add(lblValue)
        valuePanel.Controls.Add(lblCaption)
        valuePanel.Controls.Add(topLine)

        Return valuePanel
    End Function

    ''' <summary>
    ''' إحصائيات شاملة لكل الرسائل المرسلة في النظام بحسب التاريخ.
    ''' يحسب من جدول سجل إرسال الرسائل: الإجمالي، اليوم، المطلع عليها، والقادمة عبر الإشعار.
    ''' </summary>
    Private Sub LoadMessageStatisticsData(Optional fromDate As Date = Nothing, Optional toDate As Date = Nothing)

        Try
            ' Nothing for a Date parameter means Date.MinValue. Passing MinValue explicitly
            ' therefore also selects the defaults: the last 30 days through today.
            If fromDate = Nothing Then fromDate = Date.Today.AddDays(-30)
            If toDate = Nothing Then toDate = Date.Today

            ' Only the date parts are compared. A reversed range warns and returns before any
            ' query runs, and the labels and charts keep their previous values.
            If fromDate.Date > toDate.Date Then
                AppMsg.Warning("تاريخ البداية لا يمكن أن يكون أكبر من تاريخ النهاية")
                Exit Sub
            End If

            Dim dateFrom As Date = fromDate.Date
            ' The end bound is made exclusive as the next midnight, so messages sent at any time
            ' on the last chosen day are counted. For a range ending today, rows must be earlier
            ' than tomorrow's midnight.
            Dim dateToExclusive As Date = toDate.Date.AddDays(1)

            ' Read statuses are pulled from the server before counting, so the viewed and
            ' not-viewed totals below reflect the latest server state. Any failure inside the sync
            ' is absorbed there, and counting proceeds with the statuses already stored.
            SyncReadStatusesBeforeStatistics()

            Dim todayDate As Date = Date.Today

            Using con As New SqlClient.SqlConnection(ConnectionString)
                con.Open()

                Dim sqlText As New StringBuilder()
                sqlText.AppendLine("SELECT")
                sqlText.AppendLine("COUNT(*) AS TotalMessages,")
                ' The WHERE clause already limits rows to the chosen range. This means
                ' TodayMessages can only be non-zero when the range includes today; a range ending
                ' yesterday reports 0 for today.
                sqlText.AppendLine("SUM(CASE WHEN SentAt >= @Today AND SentAt < @Tomorrow THEN 1 ELSE 0 END) AS TodayMessages,")
                ' The viewed and not-viewed conditions are exact complements within the
                ' AppNotification channel, because ISNULL turns a missing status into the
                ' not-viewed text. Their sum therefore equals AppMessages.
                sqlText.AppendLine("SUM(CASE WHEN ISNULL(SendChannel, 'WhatsApp') = 'AppNotification' AND ISNULL(AppReadStatus, N'لم يتم الاطلاع') = N'تم الاطلاع' THEN 1 ELSE 0 END) AS ViewedMessages,")
                sqlText.AppendLine("SUM(CASE WHEN ISNULL(SendChannel, 'WhatsApp') = 'AppNotification' AND ISNULL(AppReadStatus, N'لم يتم الاطلاع') <> N'تم الاطلاع' THEN 1 ELSE 0 END) AS NotViewedMessages,")
                sqlText.AppendLine("SUM(CASE WHEN ISNULL(SendChannel, 'WhatsApp') = 'AppNotification' THEN 1 ELSE 0 END) AS AppMessages,")
                ' A NULL channel counts as WhatsApp. Only this test trims spaces, so a channel
                ' stored with padding is counted here but not in the App or SMS tests. Channels
                ' matching none of the three tests appear only in the total.
                sqlText.AppendLine("SUM(CASE WHEN LTRIM(RTRIM(ISNULL(SendChannel, 'WhatsApp'))) IN ('WhatsApp', 'WhatsApp Web', 'WhatsApp Cloud') THEN 1 ELSE 0 END) AS WhatsAppMessages,")
                sqlText.AppendLine("SUM(CASE WHEN ISNULL(SendChannel, 'WhatsApp') = 'SMS' THEN 1 ELSE 0 END) AS SmsMessages")
                sqlText.AppendLine("FROM WhatsAppMessageLogs")
                ' When no rows fall in the range, COUNT(*) gives 0 but every SUM gives NULL.
                ' GetStatisticsInteger receives those NULL values.
                sqlText.AppendLine("WHERE SentAt >= @DateFrom AND SentAt < @DateTo")

                Using cmd As New SqlClient.SqlCommand(sqlText.ToString(), con)
                    cmd.Parameters.Add("@Today", SqlDbType.DateTime).Value = todayDate
                    cmd.Parameters.Add("@Tomorrow", SqlDbType.DateTime).Value = todayDate.AddDays(1)
                    cmd.Parameters.Add("@DateFrom", SqlDbType.DateTime).Value = dateFrom
                    cmd.Parameters.Add("@DateTo", SqlDbType.DateTime).Value = dateToExclusive

                    Dim totalMessages As Integer = 0
                    Dim todayMessages As Integer = 0
                    Dim viewedMessages As Integer = 0
                    Dim notViewedMessages As Integer = 0
                    Dim appMessages As Integer = 0
                    Dim whatsAppMessages As Integer = 0
                    Dim smsMessages As Integer = 0

                    ' The aggregate query returns a single row. The reader is disposed before the
                    ' daily chart query runs on the same connection, because a connection without
                    ' multiple active result sets allows only one open reader.
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            totalMessages = GetStatisticsInteger(dr, "TotalMessages")
                            todayMessages = GetStatisticsInteger(dr, "TodayMessages")
                            viewedMessages = GetStatisticsInteger(dr, "ViewedMessages")
                            notViewedMessages = GetStatisticsInteger(dr, "NotViewedMessages")
                            appMessages = GetStatisticsInteger(dr, "AppMessages")
                            whatsAppMessages = GetStatisticsInteger(dr, "WhatsAppMessages")
                            smsMessages = GetStatisticsInteger(dr, "SmsMessages")
                        End If
                    End Using

                    ' The percentage uses viewed plus not-viewed as its base. Guarding against a
                    ' zero base avoids division by zero when no app notifications are in range.
                    Dim appTotalForReadCalculation As Integer = viewedMessages + notViewedMessages
                    Dim viewedPercent As Decimal = 0

                    If appTotalForReadCalculation > 0 Then
                        ' For example, 2 viewed and 1 not viewed gives 2 / 3 × 100 = 66.666…,
                        ' rounded to 66.7. Converting to Decimal first keeps the division from
                        ' being an integer one.
                        viewedPercent = Math.Round((CDec(viewedMessages) / appTotalForReadCalculation) * 100D, 1)
                    End If

                    ' Each label is checked for Nothing because these form fields may not have
                    ' been created when this runs. N0 adds group separators, so 12345 shows as
                    ' 12,345 in a culture that uses commas.
                    If lblStatTotalMessages IsNot Nothing Then lblStatTotalMessages.Text = totalMessages.ToString("N0")
                    If lblStatTodayMessages IsNot Nothing Then lblStatTodayMessages.Text = todayMessages.ToString("N0")
                    If lblStatViewedMessages IsNot Nothing Then lblStatViewedMessages.Text = viewedMessages.ToString("N0")
                    If lblStatNotViewedMessages IsNot Nothing Then lblStatNotViewedMessages.Text = notViewedMessages.ToString("N0")
                    ' The "0.#" format drops a trailing zero, so 75.0 shows as "75%" and 66.7
                    ' stays "66.7%".
                    If lblStatViewedPercent IsNot Nothing Then lblStatViewedPercent.Text = viewedPercent.ToString("0.#") & "%"
                    If lblStatAppMessages IsNot Nothing Then lblStatAppMessages.Text = appMessages.ToString("N0")
                    If lblStatWhatsAppMessages IsNot Nothing Then lblStatWhatsAppMessages.Text = whatsAppMessages.ToString("N0")
                    If lblStatSmsMessages IsNot Nothing Then lblStatSmsMessages.Text = smsMessages.ToString("N0")

                    ' The daily chart reads its own per-day counts through the still-open
                    ' connection. The other two charts are fed from the totals already read.
                    FillFlexibleDailyMessageStatisticsChart(con, dateFrom, dateToExclusive)
                    FillSendChannelsStatisticsChart(appMessages, whatsAppMessages, smsMessages)
                    FillViewedStatisticsChart(viewedMessages, notViewedMessages)
                End Using
            End Using

        Catch ex As Exception
            ' Any failure, including one rethrown from the daily chart, resets the dashboard
            ' before the error message, so stale figures from an earlier range are not left on
            ' screen.
            ClearMessageStatisticsData()
            AppMsg.Error("تعذر تحميل إحصائيات الرسائل:" & vbCrLf & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Plots message counts over the range. A range of up to 14 days gets one point per day
    ''' labelled with its day name; a longer range gets one point per 7-day block starting from
    ''' dateFrom.
    ''' </summary>
    Private Sub FillFlexibleDailyMessageStatisticsChart(con As SqlClient.SqlConnection, dateFrom As Date, dateToExclusive As Date)
        Try
            ' When the chart does not exist or the connection is missing or closed, it returns
            ' without changing the chart.
            If chartMessageStatsDaily Is Nothing Then Exit Sub
            If con Is Nothing Then Exit Sub
            If con.State <> ConnectionState.Open Then Exit Sub

            ' The map holds counts per calendar day that has messages. Days with none are absent
            ' and read as 0 below.
            Dim dailyCounts As New Dictionary(Of Date, Integer)

            Dim sqlText As String =
            "SELECT " &
            "CAST(SentAt AS DATE) AS SendDate, " &
            "COUNT(*) AS MessagesCount " &
            "FROM WhatsAppMessageLogs " &
            "WHERE SentAt >= @DateFrom AND SentAt < @DateTo " &
            "GROUP BY CAST(SentAt AS DATE) " &
            "ORDER BY CAST(SentAt AS DATE)"

            Using cmd As New SqlClient.SqlCommand(sqlText, con)
                cmd.Parameters.Add("@DateFrom", SqlDbType.DateTime).Value = dateFrom.Date
                cmd.Parameters.Add("@DateTo", SqlDbType.DateTime).Value = dateToExclusive.Date

                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        If Not dr.IsDBNull(dr.GetOrdinal("SendDate")) Then
                            Dim sendDate As Date = Convert.ToDateTime(dr("SendDate")).Date

                            Dim messagesCount As Integer = 0
                            If Not dr.IsDBNull(dr.GetOrdinal("MessagesCount")) Then
                                messagesCount = Convert.ToInt32(dr("MessagesCount"))
                            End If

                            ' GROUP BY makes each date unique, so the overwrite branch only guards
                            ' against a repeated key. It never sums.
                            If dailyCounts.ContainsKey(sendDate) Then
                                dailyCounts(sendDate) = messagesCount
                            Else
                                dailyCounts.Add(sendDate, messagesCount)
                            End If
                        End If
                    End While
                End Using
            End Using

            ' The series is rebuilt on every call, which removes the placeholder points added when
            ' the chart card was created.
            chartMessageStatsDaily.Series.Clear()

            ' This restores the main area if the chart has lost it, because the axis settings
            ' below need ChartAreas(0).
            If chartMessageStatsDaily.ChartAreas.Count = 0 Then
                chartMessageStatsDaily.ChartAreas.Add(New ChartArea("MainArea"))
            End If

            Dim dailyChartArea As DataVisualization.Charting.ChartArea = chartMessageStatsDaily.ChartAreas(0)

            dailyChartArea.AxisX.IsReversed = True
            dailyChartArea.AxisX.Interval = 1
            dailyChartArea.AxisX.MajorGrid.Enabled = False
            dailyChartArea.AxisX.LabelStyle.Angle = 0
            dailyChartArea.AxisX.LabelStyle.Font = New Font("Cairo", 8, FontStyle.Regular)
            dailyChartArea.AxisX.LabelAutoFitStyle = LabelAutoFitStyles.DecreaseFont Or LabelAutoFitStyles.StaggeredLabels

            ' Pinning the Y minimum to 0 keeps a range where all counts are small from being drawn
            ' with a raised baseline.
            dailyChartArea.AxisY.Minimum = 0
            dailyChartArea.AxisY.IsStartedFromZero = True
            dailyChartArea.AxisY.MajorGrid.Enabled = True
            dailyChartArea.AxisY.LabelStyle.Font = New Font("Cairo", 8, FontStyle.Regular)
            dailyChartArea.AxisY.MajorGrid.LineColor = Color.FromArgb(230, 235, 240)
            dailyChartArea.AxisY.LineColor = Color.FromArgb(100, 110, 125)
            dailyChartArea.AxisX.LineColor = Color.FromArgb(100, 110, 125)

            Dim lineSeries As New DataVisualization.Charting.Series("DailyMessages")
            lineSeries.ChartType = SeriesChartType.Line
            lineSeries.BorderWidth = 3
            lineSeries.IsValueShownAsLabel = False
            lineSeries.Font = New Font("Cairo", 8, FontStyle.Bold)
            lineSeries.MarkerStyle = MarkerStyle.Circle
            lineSeries.MarkerSize = 7

            lineSeries.SmartLabelStyle.Enabled = True
            lineSeries.SmartLabelStyle.AllowOutsidePlotArea = LabelOutsidePlotAreaStyle.Yes
            lineSeries.SmartLabelStyle.MovingDirection =
            LabelAlignmentStyles.Top Or
            LabelAlignmentStyles.Bottom Or
            LabelAlignmentStyles.Right Or
            LabelAlignmentStyles.Left

            chartMessageStatsDaily.Series.Add(lineSeries)

            ' The number of days in the range, counting both ends. For example, from 9 days ago
            ' through today gives an exclusive end of tomorrow, so 10 days.
            Dim totalDaysCount As Integer = CInt((dateToExclusive.Date - dateFrom.Date).TotalDays)
            If totalDaysCount <= 0 Then totalDaysCount = 1

            ' At exactly 14 days there are 14 daily points. Longer ranges would repeat each day
            ' name more than twice, so they switch to weekly points.
            If totalDaysCount <= 14 Then
                ' أسبوعين داخله محددة: أسماء الأيام
                Dim currentDate As Date = dateFrom.Date

                While currentDate < dateToExclusive.Date
                    Dim messagesCount As Integer = 0

                    If dailyCounts.ContainsKey(currentDate) Then
                        messagesCount = dailyCounts(currentDate)
                    End If

                    Dim arabicDayName As String = GetArabicDayName(currentDate.DayOfWeek)

                    ' X values are day-name strings. A range longer than 7 days therefore has
                    ' repeated names (for example, 10 days shows three names twice), and the
                    ' tooltip date tells those points apart.
                    Dim pointIndex As Integer = lineSeries.Points.AddXY(arabicDayName, messagesCount)
                    Dim chartPoint As DataVisualization.Charting.DataPoint = lineSeries.Points(pointIndex)

                    ' Zero-count points get no label, keeping the line readable, but they remain
                    ' plotted at 0.
                    If messagesCount > 0 Then
                        chartPoint.Label = messagesCount.ToString("N0")
                    Else
                        chartPoint.Label = ""
                    End If

                    chartPoint.ToolTip =
                    GetArabicDayName(currentDate.DayOfWeek) & vbCrLf &
                    currentDate.ToString("dd/MM/yyyy") & vbCrLf &
                    "عدد الرسائل: " & messagesCount.ToString("N0")

                    currentDate = currentDate.AddDays(1)
                End While

                dailyChartArea.AxisX.Interval = 1
                dailyChartArea.AxisX.LabelStyle.Angle = 0

            Else
                ' أكثر من أسبوعين: نجمع الرسائل أسبوعيًا
                dailyChartArea.AxisX.Interval = 1
                dailyChartArea.AxisX.LabelStyle.Angle = 0

                ' Weeks are counted from the range start, not from a calendar week boundary. The
                ' default 31-day range gives blocks of 7, 7, 7, 7 and 3 days, so 5 points.
                Dim weekStart As Date = dateFrom.Date
                Dim weekIndex As Integer = 1

                While weekStart < dateToExclusive.Date
                    Dim weekEnd As Date = weekStart.AddDays(7)

                    ' The last block is clipped to the range end, so it can be shorter than 7 days
                    ' and its total covers only those days.
                    If weekEnd > dateToExclusive.Date Then
                        weekEnd = dateToExclusive.Date
                    End If

                    Dim weekMessagesCount As Integer = 0
                    Dim currentDay As Date = weekStart

                    While currentDay < weekEnd
                        If dailyCounts.ContainsKey(currentDay) Then
                            weekMessagesCount += dailyCounts(currentDay)
                        End If

                        currentDay = currentDay.AddDays(1)
                    End While

                    ' weekEnd is exclusive, so the day before it is the last day the tooltip shows
                    ' as included.
                    Dim displayWeekEnd As Date = weekEnd.AddDays(-1)
                    ' Weeks 1 to 10 get ordinal words. Later weeks fall back to plain digits.
                    Dim arabicWeekLabel As String = "الأسبوع " & ConvertWeekNumberToArabic(weekIndex)

                    Dim pointIndex As Integer = lineSeries.Points.AddXY(arabicWeekLabel, weekMessagesCount)
                    Dim chartPoint As DataVisualization.Charting.DataPoint = lineSeries.Points(pointIndex)

                    If weekMessagesCount > 0 Then
                        chartPoint.Label = weekMessagesCount.ToString("N0")
                    Else
                        chartPoint.Label = ""
                    End If

                    chartPoint.ToolTip =
                    arabicWeekLabel & vbCrLf &
                    "من " & weekStart.ToString("dd/MM/yyyy") & vbCrLf &
                    "إلى " & displayWeekEnd.ToString("dd/MM/yyyy") & vbCrLf &
                    "عدد الرسائل: " & weekMessagesCount.ToString("N0")

                    weekStart = weekEnd
                    weekIndex += 1
                End While
            End If

            ' Invalidate marks the chart for redraw, and Update paints it immediately rather than
            ' waiting for the message loop.
            chartMessageStatsDaily.Invalidate()
            chartMessageStatsDaily.Update()

        Catch ex As Exception
            ' A partly built series is cleared and the exception rethrown, so the caller's handler
            ' resets all statistics and reports the error.
            If chartMessageStatsDaily IsNot Nothing Then
                chartMessageStatsDaily.Series.Clear()
            End If

            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Used both for the daily axis labels and for the first line of their tooltips.
    ''' </summary>
    Private Function GetArabicDayName(dayValue As DayOfWeek) As String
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
            ' Every defined DayOfWeek value has a case above, so the empty result is reached only
            ' for an out-of-range value.
            Case Else
                Return ""
        End Select
    End Function

    Private Function ConvertWeekNumberToArabic(weekNumber As Integer) As String
        Select Case weekNumber
            Case 1
                Return "الأول"
            Case 2
                Return "الثاني"
            Case 3
                Return "الثالث"
            Case 4
                Return "الرابع"
            Case 5
                Return "الخامس"
            Case 6
                Return "السادس"
            Case 7
                Return "السابع"
            Case 8
                Return "الثامن"
            Case 9
                Return "التاسع"
            Case 10
                Return "العاشر"
            ' Numbers outside 1 to 10 are shown as digits, for example "11" for the eleventh week.
            Case Else
                Return weekNumber.ToString()
        End Select
    End Function

    ''' <summary>
    ''' يرفع حالة الاطلاع من السيرفر قبل تحميل الإحصائيات.
    ''' يحصل على إشعارات AppNotification التي ما تزال "لم يتم الاطلاع" محليًا،
    ''' ثم يرسلها إلى السيرفر على دفعات. هذا يمنع الرقم الثابت في الإحصائيات.
    ''' </summary>
    Private Sub SyncReadStatusesBeforeStatistics()
        Try
            Dim notificationIds As New List(Of Integer)

            Using con As New SqlClient.SqlConnection(ConnectionString)
                con.Open()

                ' Only unread app notifications that carry a positive server id are sent. DISTINCT
                ' sends each id once even if several log rows share it, and the descending order
                ' puts the newest ids in the first batch.
                Dim sqlText As String =
                "SELECT DISTINCT ServerNotificationId " &
                "FROM WhatsAppMessageLogs " &
                "WHERE ISNULL(ServerNotificationId, 0) > 0 " &
                "AND ISNULL(SendChannel, '') = 'AppNotification' " &
                "AND ISNULL(AppReadStatus, N'لم يتم الاطلاع') <> N'تم الاطلاع' " &
                "ORDER BY ServerNotificationId DESC"

                Using cmd As New SqlClient.SqlCommand(sqlText, con)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            If Not dr.IsDBNull(0) Then
                                notificationIds.Add(Convert.ToInt32(dr(0)))
                            End If
                        End While
                    End Using
                End Using
            End Using

            ' With no pending ids, no request is made.
            If notificationIds.Count = 0 Then Exit Sub

            Dim startIndex As Integer = 0

            While startIndex < notificationIds.Count
                Dim batchIds As New List(Of Integer)
                ' Each batch covers at most 500 ids. For example, 1200 ids go in batches of 500,
                ' 500 and 200, covering indexes 0–499, 500–999 and 1000–1199.
                Dim endIndex As Integer = Math.Min(startIndex + 499, notificationIds.Count - 1)

                For i As Integer = startIndex To endIndex
                    batchIds.Add(notificationIds(i))
                Next

                ' An empty reply, including the empty string returned on any request failure,
                ' skips the update for that batch. The loop still moves on to the next batch.
                Dim readStatusesJson As String = RequestStatisticsReadStatuses(batchIds)

                If readStatusesJson.Trim() <> "" Then
                    UpdateStatisticsReadStatuses(readStatusesJson)
                End If

                ' The loop advances by the actual batch size, so the last, shorter batch ends it
                ' exactly at the list's end.
                startIndex += batchIds.Count
            End While

        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Returns the server's JSON reply as text, or an empty string when the list is empty or when
    ''' anything fails. A non-success HTTP status also lands in the catch, because GetResponse
    ''' throws a WebException for it.
    ''' </summary>
    Private Function RequestStatisticsReadStatuses(notificationIds As List(Of Integer)) As String
        Try
            If notificationIds Is Nothing OrElse notificationIds.Count = 0 Then
                Return ""
            End If

            Dim apiUrl As String = "http://192.168.100.116:5218/api/notifications-read-status"

            ' The body is built by joining the integer ids, giving text like
            ' {"notificationIds":[12,9,4]}. Integer text needs no JSON escaping.
            Dim idsText As String = String.Join(",", notificationIds.ToArray())
            Dim jsonText As String = "{""notificationIds"":[" & idsText & "]}"

            Dim request As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(apiUrl), System.Net.HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json; charset=utf-8"
            request.Accept = "application/json"
            ' The 15-second limits apply separately to getting a response and to reading or
            ' writing the streams, so one batch can take longer than 15 seconds in total.
            request.Timeout = 15000
            request.ReadWriteTimeout = 15000

            Dim bodyBytes As Byte() = Encoding.UTF8.GetBytes(jsonText)
            ' ContentLength must be set before GetRequestStream. It uses the UTF-8 byte count,
            ' which is what actually gets written.
            request.ContentLength = bodyBytes.Length

            Using requestStream As System.IO.Stream = request.GetRequestStream()
                requestStream.Write(bodyBytes, 0, bodyBytes.Length)
            End Using

            ' The reply is read as UTF-8 regardless of any charset the server declares.
            Using response As System.Net.HttpWebResponse = CType(request.GetResponse(), System.Net.HttpWebResponse)
                Using responseStream As StreamReader = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    Return responseStream.ReadToEnd()
                End Using
            End Using

        Catch
            Return ""
        End Try
    End Function
End Class
