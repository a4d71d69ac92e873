' Supports the main form's message-statistics page and its attendance report page. Read receipts
' in a server response are parsed with a regular expression and written to WhatsAppMessageLogs.
' The chart fillers and the label reset redraw the statistics page from counts the caller passes
' in, and the date-range buttons pass a range to LoadMessageStatisticsData. ShowAttendanceReport
' builds the attendance page's summary cards, filter bar, grid and footer, stores the filter
' controls in form fields, wires their events and then loads grades and data. The result-count,
' export-column and title helpers read those same fields later, so they fall back to defaults
' until the page has been built.
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Marks log rows as viewed from a server reply. A row is updated only when its object carries
    ''' a positive notificationId and isRead true. Objects with isRead false are skipped rather than
    ''' written, so a status already recorded as viewed is never reset here. The empty Catch means a
    ''' parse, connection or SQL error ends the method without any message to the user.
    ''' </summary>
    Private Sub UpdateStatisticsReadStatuses(responseText As String)
        Try

            ' An empty or blank reply has nothing to match, so no connection is opened.
            If String.IsNullOrWhiteSpace(responseText) Then Return

            ' الرد من الموقع بيحتوي على:
            ' {"notificationId":3, ... "isRead":true, "readAt":"2026-05-08 14:40:35"}
            Dim pattern As String =
            "\{[^{}]*""notificationId""\s*:\s*(\d+)[^{}]*""isRead""\s*:\s*(true|false)[^{}]*""readAt""\s*:\s*""([^""]*)""[^{}]*\}"

            ' Each match is one flat JSON object, since [^{}] stops at any brace. It must hold
            ' notificationId, isRead and a quoted readAt in that order. Group 1 is the id digits,
            ' group 2 is true or false, and group 3 is the readAt text. An object with
            ' readAt:null, with unquoted readAt, or with the keys in another order does not match
            ' and is ignored.
            Dim matches = System.Text.RegularExpressions.Regex.Matches(
            responseText,
            pattern,
            System.Text.RegularExpressions.RegexOptions.IgnoreCase
        )

            ' No connection is opened when nothing matched.
            If matches.Count = 0 Then Return

            ' One connection serves every update in the loop. No transaction wraps the updates, so
            ' rows updated before a failure stay updated.
            Using Con As New SqlConnection(ConnectionString)
                Con.Open()

                For Each m As System.Text.RegularExpressions.Match In matches

                    Dim notificationId As Integer = 0
                    ' The regex only accepts digits, but a value too large for Integer makes
                    ' TryParse fail and leave 0. The guard below then skips that object.
                    Integer.TryParse(m.Groups(1).Value, notificationId)

                    Dim isRead As Boolean =
                    m.Groups(2).Value.Equals("true", StringComparison.OrdinalIgnoreCase)

                    If notificationId <= 0 Then Continue For
                    If Not isRead Then Continue For

                    ' Now is the fallback read time when readAt is empty or unparseable.
                    Dim readAt As DateTime = DateTime.Now
                    Dim rawReadAt As String = m.Groups(3).Value.Trim()

                    If Not String.IsNullOrWhiteSpace(rawReadAt) Then
                        ' The server's "yyyy-MM-dd HH:mm:ss" form is tried first with the
                        ' invariant culture. For example, "2026-05-08 14:40:35" parses here.
                        If Not DateTime.TryParseExact(
                        rawReadAt,
                        "yyyy-MM-dd HH:mm:ss",
                        Globalization.CultureInfo.InvariantCulture,
                        Globalization.DateTimeStyles.None,
                        readAt
                    ) Then
                            ' A failed TryParseExact leaves readAt at DateTime.MinValue. The
                            ' culture-dependent TryParse gets a second chance at other layouts.
                            If Not DateTime.TryParse(rawReadAt, readAt) Then
                                ' Both parses failed and readAt now holds MinValue, so it is reset
                                ' to the current time before it is stored.
                                readAt = DateTime.Now
                            End If
                        End If
                    End If

                    ' The viewed status text and the read time are written only to rows whose
                    ' ServerNotificationId equals the parsed id. An id with no matching row
                    ' updates zero rows and raises no error.
                    Dim sql As String =
                    "UPDATE WhatsAppMessageLogs " &
                    "SET AppReadStatus = N'تم الاطلاع', AppReadAt = @AppReadAt " &
                    "WHERE ServerNotificationId = @NotificationId"

                    ' Parameters are typed as DateTime and Int so the values reach SQL Server
                    ' without string formatting.
                    Using Cmd As New SqlCommand(sql, Con)
                        Cmd.Parameters.Add("@AppReadAt", SqlDbType.DateTime).Value = readAt
                        Cmd.Parameters.Add("@NotificationId", SqlDbType.Int).Value = notificationId
                        Cmd.ExecuteNonQuery()
                    End Using

                Next
            End Using

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads an integer column from a statistics query row. A missing column makes GetOrdinal
    ''' throw, a value that cannot convert to Int32 also throws, and both end in the Catch, so
    ''' either case yields 0, as DBNull does.
    ''' </summary>
    Private Function GetStatisticsInteger(reader As SqlDataReader, columnName As String) As Integer
        Try
            Dim ordinal As Integer = reader.GetOrdinal(columnName)
            If reader.IsDBNull(ordinal) Then Return 0
            Return Convert.ToInt32(reader(ordinal))
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Draws the daily line chart with exactly five points, Sunday through Thursday, in that order.
    ''' Points are cleared first so repeated calls replace the line instead of appending to it. A
    ''' missing chart or a chart without a series is skipped silently.
    ''' </summary>
    Private Sub FillDailyMessageStatisticsChart(sundayValue As Integer, mondayValue As Integer, tuesdayValue As Integer, wednesdayValue As Integer, thursdayValue As Integer)
        If chartMessageStatsDaily Is Nothing OrElse chartMessageStatsDaily.Series.Count = 0 Then Return

        Dim dailySeries As System.Windows.Forms.DataVisualization.Charting.Series = chartMessageStatsDaily.Series(0)

        dailySeries.Points.Clear()
        dailySeries.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Line
        dailySeries.BorderWidth = 3
        dailySeries.MarkerStyle = System.Windows.Forms.DataVisualization.Charting.MarkerStyle.Circle
        dailySeries.MarkerSize = 7
        dailySeries.IsValueShownAsLabel = False
        dailySeries.Font = New System.Drawing.Font("Cairo", 8.0!, System.Drawing.FontStyle.Bold)

        dailySeries.Points.AddXY("الأحد", sundayValue)
        dailySeries.Points.AddXY("الاثنين", mondayValue)
        dailySeries.Points.AddXY("الثلاثاء", tuesdayValue)
        dailySeries.Points.AddXY("الأربعاء", wednesdayValue)
        dailySeries.Points.AddXY("الخميس", thursdayValue)

        ' IsReversed puts the first point, Sunday, on the right edge so the week reads right to
        ' left. Interval 1 keeps all five day labels, and staggering alternates their height so
        ' adjacent labels do not collide.
        If chartMessageStatsDaily.ChartAreas.Count > 0 Then
            With chartMessageStatsDaily.ChartAreas(0)
                .AxisX.IsReversed = True
                .AxisX.Interval = 1
                .AxisX.MajorGrid.Enabled = False
                .AxisX.LabelStyle.Angle = 0
                .AxisX.LabelStyle.IsStaggered = True
                .AxisX.LabelStyle.Font = New System.Drawing.Font("Cairo", 8.0!, System.Drawing.FontStyle.Regular)

                ' A minimum of 0 keeps the scale anchored at zero even when every count is high.
                ' Format "0" shows whole numbers only.
                .AxisY.Minimum = 0
                .AxisY.LabelStyle.Format = "0"
                .AxisY.MajorGrid.LineColor = System.Drawing.Color.FromArgb(235, 238, 242)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Draws the send-channel doughnut from three counts, adding a slice only for each channel with
    ''' a positive count, each in its own color. Negative counts are treated like zero.
    ''' </summary>
    Private Sub FillSendChannelsStatisticsChart(appMessages As Integer, whatsAppMessages As Integer, smsMessages As Integer)
        If chartMessageStatsSendTypes Is Nothing OrElse chartMessageStatsSendTypes.Series.Count = 0 Then Return

        Dim channelsSeries As System.Windows.Forms.DataVisualization.Charting.Series = chartMessageStatsSendTypes.Series(0)
        channelsSeries.Points.Clear()
        channelsSeries.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Doughnut

        ' These are custom chart properties set through the series indexer as strings: ring
        ' thickness as a percent of the radius, and labels drawn outside the slices.
        channelsSeries("DoughnutRadius") = "55"
        channelsSeries("PieLabelStyle") = "Outside"
        channelsSeries.IsValueShownAsLabel = True
        channelsSeries.Font = New System.Drawing.Font("Cairo", 8.0!, System.Drawing.FontStyle.Bold)

        ' When no channel has messages, a single grey placeholder slice of value 1 is drawn so the
        ' doughnut still renders a full ring. Its label is forced to "0" so the fake value is not
        ' shown. For example, counts 0, 0, 0 give one grey ring labelled 0.
        If appMessages + whatsAppMessages + smsMessages <= 0 Then
            Dim emptyPoint As Integer = channelsSeries.Points.AddXY("لا توجد بيانات", 1)
            channelsSeries.Points(emptyPoint).Label = "0"
            channelsSeries.Points(emptyPoint).Color = System.Drawing.Color.FromArgb(225, 230, 236)
            Return
        End If

        If appMessages > 0 Then
            Dim appPoint As Integer = channelsSeries.Points.AddXY("إشعارات التطبيق", appMessages)
            channelsSeries.Points(appPoint).Color = System.Drawing.Color.FromArgb(40, 125, 205)
        End If

        If whatsAppMessages > 0 Then
            Dim whatsPoint As Integer = channelsSeries.Points.AddXY("واتساب", whatsAppMessages)
            channelsSeries.Points(whatsPoint).Color = System.Drawing.Color.FromArgb(30, 165, 100)
        End If

        If smsMessages > 0 Then
            Dim smsPoint As Integer = channelsSeries.Points.AddXY("SMS", smsMessages)
            channelsSeries.Points(smsPoint).Color = System.Drawing.Color.FromArgb(190, 80, 135)
        End If
    End Sub

    ''' <summary>
    ''' Draws the viewed/not-viewed doughnut with the same rules as the channel chart: it clears old
    ''' points, draws a grey placeholder ring labelled 0 when both counts sum to zero or less, and
    ''' otherwise adds one colored slice per positive count.
    ''' </summary>
    Private Sub FillViewedStatisticsChart(viewedMessages As Integer, notViewedMessages As Integer)
        If chartMessageStatsViewed Is Nothing OrElse chartMessageStatsViewed.Series.Count = 0 Then Return

        Dim viewedSeries As System.Windows.Forms.DataVisualization.Charting.Series = chartMessageStatsViewed.Series(0)
        viewedSeries.Points.Clear()
        viewedSeries.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Doughnut

        viewedSeries("DoughnutRadius") = "55"
        viewedSeries("PieLabelStyle") = "Outside"
        viewedSeries.IsValueShownAsLabel = True
        viewedSeries.Font = New System.Drawing.Font("Cairo", 8.0!, System.Drawing.FontStyle.Bold)

        If viewedMessages + notViewedMessages <= 0 Then
            Dim emptyPoint As Integer = viewedSeries.Points.AddXY("لا توجد بيانات", 1)
            viewedSeries.Points(emptyPoint).Label = "0"
            viewedSeries.Points(emptyPoint).Color = System.Drawing.Color.FromArgb(225, 230, 236)
            Return
        End If

        If viewedMessages > 0 Then
            Dim viewedPoint As Integer = viewedSeries.Points.AddXY("تم الاطلاع", viewedMessages)
            viewedSeries.Points(viewedPoint).Color = System.Drawing.Color.FromArgb(0, 150, 90)
        End If

        If notViewedMessages > 0 Then
            Dim notViewedPoint As Integer = viewedSeries.Points.AddXY("لم يتم الاطلاع", notViewedMessages)
            viewedSeries.Points(notViewedPoint).Color = System.Drawing.Color.FromArgb(225, 145, 35)
        End If
    End Sub

    ''' <summary>
    ''' Resets the statistics summary labels to zero. Each label is null-checked because any of them
    ''' may be unassigned when this runs. The charts are not touched here; the Fill methods redraw
    ''' them.
    ''' </summary>
    Private Sub ClearMessageStatisticsData()
        If lblStatTotalMessages IsNot Nothing Then lblStatTotalMessages.Text = "0"
        If lblStatTodayMessages IsNot Nothing Then lblStatTodayMessages.Text = "0"
        If lblStatViewedMessages IsNot Nothing Then lblStatViewedMessages.Text = "0"
        If lblStatNotViewedMessages IsNot Nothing Then lblStatNotViewedMessages.Text = "0"
        If lblStatViewedPercent IsNot Nothing Then lblStatViewedPercent.Text = "0%"

        If lblStatAppMessages IsNot Nothing Then lblStatAppMessages.Text = "0"
        If lblStatWhatsAppMessages IsNot Nothing Then lblStatWhatsAppMessages.Text = "0"
        If lblStatSmsMessages IsNot Nothing Then lblStatSmsMessages.Text = "0"

    End Sub

    ''' <summary>
    ''' Builds a flat, borderless white-on-color button 30 pixels high with the given width, used
    ''' for the statistics date actions.
    ''' </summary>
    Private Function CreateStatsDateButton(buttonText As String, buttonColor As Color, buttonWidth As Integer) As Button
        Dim statsButton As New Button() With {
        .Text = buttonText,
        .Width = buttonWidth,
        .Height = 30,
        .Margin = New Padding(4),
        .Font = New Font("Cairo", 8, FontStyle.Bold),
        .ForeColor = Color.White,
        .BackColor = buttonColor,
        .FlatStyle = FlatStyle.Flat,
        .Cursor = Cursors.Hand
    }
        statsButton.FlatAppearance.BorderSize = 0
        Return statsButton
    End Function

    Private Sub btnStatsApply_Click(sender As Object, e As EventArgs)
        ' Only the date parts are compared, so a From equal to To is accepted as a one-day range.
        ' A later From shows a warning and loads nothing.
        If dtpStatsFrom.Value.Date > dtpStatsTo.Value.Date Then
            AppMsg.Warning("تاريخ البداية يجب أن يكون قبل تاريخ النهاية.")
            Exit Sub
        End If

        LoadMessageStatisticsData(dtpStatsFrom.Value.Date, dtpStatsTo.Value.Date)
    End Sub

    Private Sub btnStatsThisWeek_Click(sender As Object, e As EventArgs)
        Dim today As Date = Date.Today
        ' DayOfWeek counts Sunday as 0, so subtracting it lands on the most recent Sunday. For
        ' example, on a Wednesday (3) the range starts three days back; on a Sunday it starts
        ' today.
        Dim startOfWeek As Date = today.AddDays(-CInt(today.DayOfWeek))
        dtpStatsFrom.Value = startOfWeek
        dtpStatsTo.Value = today
        LoadMessageStatisticsData(dtpStatsFrom.Value.Date, dtpStatsTo.Value.Date)
    End Sub

    Private Sub btnStatsThisMonth_Click(sender As Object, e As EventArgs)
        ' The range runs from the first day of the current month up to today.
        Dim startOfMonth As Date = New Date(Date.Today.Year, Date.Today.Month, 1)
        dtpStatsFrom.Value = startOfMonth
        dtpStatsTo.Value = Date.Today
        LoadMessageStatisticsData(dtpStatsFrom.Value.Date, dtpStatsTo.Value.Date)
    End Sub

    ''' <summary>
    ''' Builds the attendance report page from scratch on every call and ends by loading grades and
    ''' then the report rows. The filter controls and grid are stored in form fields, which the
    ''' search, export and title helpers read later.
    ''' </summary>
    Private Sub ShowAttendanceReport()
        ' Each visit starts outside the student-detail state, whatever state an earlier visit
        ' left.
        attendanceReportShowingStudentDetails = False

        Dim Panel1 As Panel = CreatePageContainer("تقرير الحضور", "البحث عن حضور وغياب وتأخر طالب أو جميع طلاب المدرسة خلال فترة محددة")
        Panel1.SuspendLayout()
        Panel1.BackColor = Color.FromArgb(247, 249, 252)
        Panel1.AutoScroll = False

        ' The four bands are stacked vertically with 8-pixel gaps: filterTop is 128 + 76 + 8 = 212
        ' and gridTop is 212 + 76 + 8 = 296.
        Dim summaryTop As Integer = 128
        Dim summaryHeight As Integer = 76
        Dim filterTop As Integer = summaryTop + summaryHeight + 8

        Dim filterHeight As Integer = 76
        Dim gridTop As Integer = filterTop + filterHeight + 8
        Dim footerHeight As Integer = 58
        Dim sidePadding As Integer = 18

        Dim pnlAttendanceSummary As New TableLayoutPanel()
        pnlAttendanceSummary.Location = New Point(sidePadding, summaryTop)
        ' The width is read from Panel1's client size as it is now, before the panel is laid out
        ' again. The left and right anchors then keep the band stretched as the panel resizes.
        pnlAttendanceSummary.Size = New Size(Panel1.ClientSize.Width - (sidePadding * 2), summaryHeight)
        pnlAttendanceSummary.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlAttendanceSummary.ColumnCount = 7
        pnlAttendanceSummary.RowCount = 1
        pnlAttendanceSummary.Margin = New Padding(0)
        pnlAttendanceSummary.Padding = New Padding(0)
        pnlAttendanceSummary.BackColor = Color.Transparent
        ' Left-to-right column order is kept on purpose. Cards are placed from column 0, late
        ' minutes, to column 6, total records, so the total card sits at the far right where a
        ' right-to-left reader starts.
        pnlAttendanceSummary.RightToLeft = RightToLeft.No

        For columnIndex As Integer = 0 To 6
            ' 14.2857 percent is 100 divided by 7, giving the seven cards equal widths.
            pnlAttendanceSummary.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 14.2857F))
        Next

        pnlAttendanceSummary.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        pnlAttendanceSummary.Controls.Add(CreateAttendanceReportCard("دقائق التأخر", Color.FromArgb(198, 40, 40), lblAttendanceReportLateMinutes, "0 دقيقة"), 0, 0)
        pnlAttendanceSummary.Controls.Add(CreateAttendanceReportCard("غياب بعذر", Color.FromArgb(84, 110, 122), lblAttendanceReportExcusedAbsence, "0"), 1, 0)
        pnlAttendanceSummary.Controls.Add(CreateAttendanceReportCard("المستأذنون", Color.FromArgb(123, 31, 162), lblAttendanceReportExcused, "0"), 2, 0)
        pnlAttendanceSummary.Controls.Add(CreateAttendanceReportCard("الغائبون", Color.FromArgb(210, 65, 65), lblAttendanceReportAbsent, "0"), 3, 0)
        pnlAttendanceSummary.Controls.Add(CreateAttendanceReportCard("المتأخرون", Color.FromArgb(245, 124, 0), lblAttendanceReportLate, "0"), 4, 0)
        pnlAttendanceSummary.Controls.Add(CreateAttendanceReportCard("الحاضرون", Color.FromArgb(0, 150, 90), lblAttendanceReportPresent, "0"), 5, 0)
        pnlAttendanceSummary.Controls.Add(CreateAttendanceReportCard("إجمالي السجلات", Color.FromArgb(8, 31, 78), lblAttendanceReportTotal, "0"), 6, 0)

        Dim pnlAttendanceFilters As New AttendanceSurfacePanel()
        pnlAttendanceFilters.Location = New Point(sidePadding, filterTop)
        pnlAttendanceFilters.Size = New Size(Panel1.ClientSize.Width - (sidePadding * 2), filterHeight)
        pnlAttendanceFilters.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlAttendanceFilters.BackColor = Color.White
        pnlAttendanceFilters.BorderColor = Color.FromArgb(8, 31, 78)
        pnlAttendanceFilters.BorderWidth = 0.8F
        pnlAttendanceFilters.CornerRadius = 13
        pnlAttendanceFilters.Padding = New Padding(10, 6, 10, 6)

        Dim filtersLayout As New TableLayoutPanel()
        filtersLayout.Dock = DockStyle.Fill
        filtersLayout.ColumnCount = 8
        filtersLayout.RowCount = 1
        filtersLayout.Margin = New Padding(0)
        filtersLayout.Padding = New Padding(0)
        filtersLayout.RightToLeft = RightToLeft.No
        filtersLayout.BackColor = Color.Transparent
        ' Column 0 has a fixed 105 pixels for the search button. The seven percent columns add up
        ' to 100 and share the remaining width.
        filtersLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 105))
        filtersLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 18))
        filtersLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 13))
        filtersLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12))
        filtersLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12))
        filtersLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 15))
        filtersLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 15))
        filtersLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 15))
        filtersLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim btnAttendanceReportSearchButton As Button = CreateManualAttendanceActionButton("بحث", Color.FromArgb(24, 119, 242), 96)
        btnAttendanceReportSearchButton.Dock = DockStyle.None
        btnAttendanceReportSearchButton.Width = 96
        btnAttendanceReportSearchButton.Height = 36
        btnAttendanceReportSearchButton.Anchor = AnchorStyles.None
        ' The top margin of 18 lowers the button within its cell, and Anchor None centers it in
        ' what remains.
        btnAttendanceReportSearchButton.Margin = New Padding(4, 18, 4, 5)

        txtAttendanceReportSearch = New TextBox()
        ' The placeholder is stored as real text in gray. The Enter and Leave handlers wired below
        ' work with it, and GetAttendanceReportTitle treats this exact text as an empty search.
        txtAttendanceReportSearch.Text = AttendanceReportSearchPlaceholder
        txtAttendanceReportSearch.ForeColor = Color.Gray
        txtAttendanceReportSearch.Font = New Font("Cairo", 8.5F, FontStyle.Regular)
        txtAttendanceReportSearch.TextAlign = HorizontalAlignment.Right
        txtAttendanceReportSearch.RightToLeft = RightToLeft.Yes
        txtAttendanceReportSearch.BorderStyle = BorderStyle.FixedSingle

        cmbAttendanceReportStatus = CreateAttendanceReportCombo()
        cmbAttendanceReportStatus.Items.AddRange(New Object() {"الكل", "حاضر", "متأخر", "غائب", "مستأذن", "غياب بعذر"})
        ' Index 0 is the "all statuses" option, so the first load applies no status filter.
        cmbAttendanceReportStatus.SelectedIndex = 0

        cmbAttendanceReportClass = CreateAttendanceReportCombo()
        cmbAttendanceReportGrade = CreateAttendanceReportCombo()
        cmbAttendanceReportView = CreateAttendanceReportCombo()
        ' There are two view modes, a per-student summary and a day-by-day log. The title helper
        ' checks for the daily-log text by its exact value.
        cmbAttendanceReportView.Items.AddRange(New Object() {"ملخص الطلاب", "السجل اليومي"})
        cmbAttendanceReportView.SelectedIndex = 0

        dtpAttendanceReportFrom = CreateAttendanceReportDatePicker()
        dtpAttendanceReportTo = CreateAttendanceReportDatePicker()
        ' The default range runs from the first day of the current month to today.
        dtpAttendanceReportFrom.Value = New Date(Date.Today.Year, Date.Today.Month, 1)
        dtpAttendanceReportTo.Value = Date.Today

        ' Fields are added right to left in reverse: "from date" goes in column 7 and so appears
        ' rightmost, and the search button sits at the far left.
        filtersLayout.Controls.Add(btnAttendanceReportSearchButton, 0, 0)
        filtersLayout.Controls.Add(CreateAttendanceReportFilterField("الطالب / الهوية", txtAttendanceReportSearch), 1, 0)
        filtersLayout.Controls.Add(CreateAttendanceReportFilterField("الحالة", cmbAttendanceReportStatus), 2, 0)
        filtersLayout.Controls.Add(CreateAttendanceReportFilterField("الفصل", cmbAttendanceReportClass), 3, 0)
        filtersLayout.Controls.Add(CreateAttendanceReportFilterField("الصف", cmbAttendanceReportGrade), 4, 0)
        filtersLayout.Controls.Add(CreateAttendanceReportFilterField("طريقة العرض", cmbAttendanceReportView), 5, 0)
        filtersLayout.Controls.Add(CreateAttendanceReportFilterField("إلى تاريخ", dtpAttendanceReportTo), 6, 0)
        filtersLayout.Controls.Add(CreateAttendanceReportFilterField("من تاريخ", dtpAttendanceReportFrom), 7, 0)

        pnlAttendanceFilters.Controls.Add(filtersLayout)

        Dim pnlAttendanceGridContainer As New AttendanceSurfacePanel()
        pnlAttendanceGridContainer.Location = New Point(sidePadding, gridTop)
        ' The grid fills the height left between gridTop and the footer. For example, a client
        ' height of 700 gives 700 - 296 - 58 - 18 = 328, ending at 624. The footer's top is then
        ' 700 - 58 - 10 = 632, which leaves an 8-pixel gap.
        pnlAttendanceGridContainer.Size = New Size(Panel1.ClientSize.Width - (sidePadding * 2),
                                               Panel1.ClientSize.Height - gridTop - footerHeight - 18)
        pnlAttendanceGridContainer.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pnlAttendanceGridContainer.BackColor = Color.White
        pnlAttendanceGridContainer.BorderColor = Color.FromArgb(8, 31, 78)
        pnlAttendanceGridContainer.BorderWidth = 0.9F
        pnlAttendanceGridContainer.CornerRadius = 13
        pnlAttendanceGridContainer.Padding = New Padding(2)

        dgvAttendanceReport = New DataGridView()
        ConfigureAttendanceReportGrid(dgvAttendanceReport)
        pnlAttendanceGridContainer.Controls.Add(dgvAttendanceReport)

        Dim pnlAttendanceFooter As New AttendanceSurfacePanel()
        pnlAttendanceFooter.Location = New Point(sidePadding, Panel1.ClientSize.Height - footerHeight - 10)
        pnlAttendanceFooter.Size = New Size(Panel1.ClientSize.Width - (sidePadding * 2), footerHeight)
        pnlAttendanceFooter.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pnlAttendanceFooter.BackColor = Color.White
        pnlAttendanceFooter.BorderColor = Color.FromArgb(8, 31, 78)
        pnlAttendanceFooter.BorderWidth = 0.8F
        pnlAttendanceFooter.CornerRadius = 13
        pnlAttendanceFooter.Padding = New Padding(8)

        Dim btnBackAttendanceReport As Button = CreateStandardScreenBackButton("btnBackAttendanceReport")
        btnBackAttendanceReport.Location = New Point(12, 9)
        btnBackAttendanceReport.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        pnlAttendanceFooter.Controls.Add(btnBackAttendanceReport)

        Dim btnAttendanceReportExcel As Button = CreateAttendanceReportFooterButton("btnAttendanceReportExcel", "Excel", Color.FromArgb(0, 150, 90), 105)
        Dim btnAttendanceReportPdf As Button = CreateAttendanceReportFooterButton("btnAttendanceReportPdf", "PDF", Color.FromArgb(198, 40, 40), 95)
        Dim btnAttendanceReportPrint As Button = CreateAttendanceReportFooterButton("btnAttendanceReportPrint", "طباعة", Color.FromArgb(8, 31, 78), 105)

        ' The export buttons are chained leftward from the footer's right edge with 8-pixel gaps.
        ' For example, a footer width of 900 puts Print at 900 - 105 - 14 = 781, PDF at 781 - 95 -
        ' 8 = 678 and Excel at 678 - 105 - 8 = 565.
        btnAttendanceReportPrint.Location = New Point(pnlAttendanceFooter.ClientSize.Width - btnAttendanceReportPrint.Width - 14, 10)
        btnAttendanceReportPdf.Location = New Point(btnAttendanceReportPrint.Left - btnAttendanceReportPdf.Width - 8, 10)
        btnAttendanceReportExcel.Location = New Point(btnAttendanceReportPdf.Left - btnAttendanceReportExcel.Width - 8, 10)

        btnAttendanceReportPrint.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnAttendanceReportPdf.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnAttendanceReportExcel.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        pnlAttendanceFooter.Controls.Add(btnAttendanceReportExcel)
        pnlAttendanceFooter.Controls.Add(btnAttendanceReportPdf)
        pnlAttendanceFooter.Controls.Add(btnAttendanceReportPrint)

        lblAttendanceReportResultCount = New Label()
        lblAttendanceReportResultCount.Text = "عدد النتائج: 0"
        lblAttendanceReportResultCount.AutoSize = False
        lblAttendanceReportResultCount.Size = New Size(280, 36)
        ' The label is centered once with integer math. Anchoring only to Top keeps it
        ' horizontally centered as the footer resizes.
        lblAttendanceReportResultCount.Location = New Point(CInt((pnlAttendanceFooter.ClientSize.Width - lblAttendanceReportResultCount.Width) / 2), 11)
        lblAttendanceReportResultCount.Anchor = AnchorStyles.Top
        lblAttendanceReportResultCount.Font = New Font("Cairo", 8.0!, FontStyle.Bold)
        lblAttendanceReportResultCount.ForeColor = Color.FromArgb(70, 80, 95)
        lblAttendanceReportResultCount.TextAlign = ContentAlignment.MiddleCenter
        lblAttendanceReportResultCount.RightToLeft = RightToLeft.Yes

        pnlAttendanceFooter.Controls.Add(lblAttendanceReportResultCount)
        ' Raising the buttons keeps them drawn above the wide count label wherever they overlap on
        ' a narrow footer.
        btnBackAttendanceReport.BringToFront()
        btnAttendanceReportExcel.BringToFront()
        btnAttendanceReportPdf.BringToFront()
        btnAttendanceReportPrint.BringToFront()

        Panel1.Controls.Add(pnlAttendanceSummary)
        Panel1.Controls.Add(pnlAttendanceFilters)
        Panel1.Controls.Add(pnlAttendanceGridContainer)
        Panel1.Controls.Add(pnlAttendanceFooter)

        ' Handlers are attached only after every control exists. This also happens before the
        ' loads below, so any selection change made while loading already reaches these handlers.
        AddHandler btnBackAttendanceReport.Click, AddressOf btnBackFromReports_Click
        AddHandler btnAttendanceReportSearchButton.Click, AddressOf AttendanceReport_SearchButtonClick
        AddHandler btnAttendanceReportExcel.Click, AddressOf btnExportAttendanceExcel_Click
        AddHandler btnAttendanceReportPdf.Click, AddressOf btnExportAttendancePdf_Click
        AddHandler btnAttendanceReportPrint.Click, AddressOf btnPrintAttendance_Click
        AddHandler cmbAttendanceReportGrade.SelectedIndexChanged, AddressOf AttendanceReport_GradeChanged
        AddHandler cmbAttendanceReportView.SelectedIndexChanged, AddressOf cmbAttendanceReportView_SelectedIndexChanged
        AddHandler cmbAttendanceReportStatus.SelectedIndexChanged, AddressOf cmbAttendanceReportStatus_SelectedIndexChanged
        AddHandler dtpAttendanceReportFrom.ValueChanged, AddressOf dtpAttendanceReportFrom_ValueChanged
        AddHandler dtpAttendanceReportTo.ValueChanged, AddressOf dtpAttendanceReportTo_ValueChanged
        AddHandler txtAttendanceReportSearch.Enter, AddressOf txtAttendanceReportSearch_Enter
        AddHandler txtAttendanceReportSearch.Leave, AddressOf txtAttendanceReportSearch_Leave
        AddHandler dgvAttendanceReport.CellDoubleClick, AddressOf AttendanceReportGrid_CellDoubleClick

        ' Layout resumes before data loads so the grid has its final size when rows arrive. Grades
        ' load before the report data.
        Panel1.ResumeLayout(True)
        LoadAttendanceReportGrades()
        LoadAttendanceReportData()
    End Sub

    ''' <summary>
    ''' Builds a flat, borderless footer button 38 pixels high. The Name is set so the button can be
    ''' identified later by name.
    ''' </summary>
    Private Function CreateAttendanceReportFooterButton(buttonName As String, buttonText As String, buttonColor As Color, buttonWidth As Integer) As Button
        Dim footerButton As New Button() With {
        .Name = buttonName,
        .Text = buttonText,
        .Size = New Size(buttonWidth, 38),
        .Font = New Font("Cairo", 8.0!, FontStyle.Bold),
        .BackColor = buttonColor,
        .ForeColor = Color.White,
        .FlatStyle = FlatStyle.Flat,
        .Cursor = Cursors.Hand,
        .UseVisualStyleBackColor = False,
        .TextAlign = ContentAlignment.MiddleCenter
    }
        footerButton.FlatAppearance.BorderSize = 0
        Return footerButton
    End Function

    ''' <summary>
    ''' Counts only visible, real rows, so rows hidden by filtering are excluded and the grid's
    ''' new-row placeholder never counts. A missing grid shows zero.
    ''' </summary>
    Private Sub UpdateAttendanceReportResultCount()
        If lblAttendanceReportResultCount Is Nothing Then Return

        Dim resultCount As Integer = 0

        If dgvAttendanceReport IsNot Nothing Then
            For Each row As DataGridViewRow In dgvAttendanceReport.Rows
                If row.IsNewRow Then Continue For
                If row.Visible Then resultCount += 1
            Next
        End If

        lblAttendanceReportResultCount.Text = "عدد النتائج: " & resultCount.ToString()
    End Sub

    ''' <summary>
    ''' Returns the grid's visible columns in column index order, which can differ from the
    ''' on-screen display order. With no grid it returns an empty list rather than Nothing.
    ''' </summary>
    Private Function GetAttendanceReportExportColumns() As List(Of DataGridViewColumn)
        Dim columnsList As New List(Of DataGridViewColumn)()
        If dgvAttendanceReport Is Nothing Then Return columnsList
        For Each col As DataGridViewColumn In dgvAttendanceReport.Columns
            If col.Visible Then columnsList.Add(col)
        Next
        Return columnsList
    End Function

    ''' <summary>
    ''' Titles the report for one student only when a real search term is entered and the daily-log
    ''' view is selected. In every other case it returns the general report title. A search box
    ''' still holding its placeholder counts as empty.
    ''' </summary>
    Private Function GetAttendanceReportTitle() As String
        Dim searchKeyword As String = ""

        If txtAttendanceReportSearch IsNot Nothing Then
            searchKeyword = txtAttendanceReportSearch.Text.Trim()
            If searchKeyword = AttendanceReportSearchPlaceholder Then searchKeyword = ""
        End If

        If searchKeyword <> "" AndAlso cmbAttendanceReportView IsNot Nothing AndAlso cmbAttendanceReportView.Text = "السجل اليومي" Then
            Return "تقرير حضور الطالب: " & searchKeyword
        End If
        Return "تقرير الحضور"
    End Function


End Class
