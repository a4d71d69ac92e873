' Builds and fills a full-window live statistics dashboard on the main form. The dashboard has a
' header with a clock and a last-update label, eight clickable count cards and three charts.
' BuildSystemStatisticsOverlay creates the panel tree and stores the card value labels and the
' charts in form fields. LoadSystemLiveStatistics later reads those fields, runs one summary query
' plus the chart fills on a single connection, and writes the numbers back. The load does nothing
' unless systemStatisticsOverlayVisible is set, and it expects the build to have run first,
' although the label writes skip labels that are missing.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Rebuilds the whole overlay on every call, so an earlier instance is detached and disposed
    ''' first. systemStatisticsShownByIdle is read only here, so the subtitle changes only when the
    ''' overlay is rebuilt.
    ''' </summary>
    Private Sub BuildSystemStatisticsOverlay()
        If systemStatisticsOverlay IsNot Nothing Then
            ' The Remove is guarded so that a failure there still lets the old panel be disposed
            ' and the field cleared before the new panel is assigned.
            Try
                Controls.Remove(systemStatisticsOverlay)
            Catch
            End Try
            systemStatisticsOverlay.Dispose()
            systemStatisticsOverlay = Nothing
        End If

        systemStatisticsOverlay = New Panel()
        systemStatisticsOverlay.Name = "pnlSystemStatisticsOverlay"
        ' Docked to Fill and brought to the front at the end, so it covers the form's other
        ' content instead of sitting beside it.
        systemStatisticsOverlay.Dock = DockStyle.Fill
        systemStatisticsOverlay.BackColor = Color.FromArgb(241, 244, 248)
        systemStatisticsOverlay.RightToLeft = RightToLeft.Yes
        systemStatisticsOverlay.Padding = New Padding(14, 12, 14, 12)

        Dim mainTable As New TableLayoutPanel()
        mainTable.Dock = DockStyle.Fill
        mainTable.ColumnCount = 1
        mainTable.RowCount = 3
        mainTable.Padding = New Padding(0)
        mainTable.Margin = New Padding(0)
        mainTable.BackColor = Color.Transparent
        mainTable.RightToLeft = RightToLeft.Yes
        mainTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' Row heights are 112 px for the header and 190 px for the two rows of cards, and whatever
        ' height remains goes to the charts row.
        mainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 112.0F))
        mainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 190.0F))
        mainTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim headerPanel As New Panel()
        headerPanel.Dock = DockStyle.Fill
        headerPanel.BackColor = Color.White
        headerPanel.Margin = New Padding(0, 0, 0, 10)
        headerPanel.Padding = New Padding(5, 0, 5, 0)
        headerPanel.RightToLeft = RightToLeft.Yes

        Dim headerTable As New TableLayoutPanel()
        headerTable.Dock = DockStyle.Fill
        headerTable.ColumnCount = 2
        headerTable.RowCount = 1
        headerTable.Margin = New Padding(0)
        headerTable.Padding = New Padding(0)
        headerTable.BackColor = Color.White
        ' The header table runs left-to-right, so column 0, the fixed 430 px clock column, sits on
        ' the left and the title column fills the rest on the right. With RightToLeft.Yes these
        ' two columns would swap sides.
        headerTable.RightToLeft = RightToLeft.No
        headerTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 430.0F))
        headerTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        headerTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim clockPanel As New TableLayoutPanel()
        clockPanel.Dock = DockStyle.Fill
        clockPanel.ColumnCount = 1
        clockPanel.RowCount = 2
        clockPanel.Padding = New Padding(8, 16, 8, 10)
        clockPanel.Margin = New Padding(0)
        clockPanel.BackColor = Color.White
        clockPanel.RightToLeft = RightToLeft.Yes
        clockPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' The clock text gets a fixed 43 px row, and the last-update label takes the remaining
        ' height below it.
        clockPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 43.0F))
        clockPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' No text is set on the clock label here. It is kept in a form field so that code outside
        ' this method can write the time into it.
        lblSystemStatsClock = New Label()
        lblSystemStatsClock.Name = "lblSystemStatsClock"
        lblSystemStatsClock.Dock = DockStyle.Fill
        lblSystemStatsClock.AutoSize = False
        lblSystemStatsClock.Font = New Font("Cairo", 10.0F, FontStyle.Bold)
        lblSystemStatsClock.ForeColor = Color.FromArgb(45, 95, 160)
        lblSystemStatsClock.TextAlign = ContentAlignment.MiddleCenter
        lblSystemStatsClock.RightToLeft = RightToLeft.Yes

        lblSystemStatsLastUpdate = New Label()
        lblSystemStatsLastUpdate.Name = "lblSystemStatsLastUpdate"
        lblSystemStatsLastUpdate.Dock = DockStyle.Fill
        lblSystemStatsLastUpdate.AutoSize = False
        ' This placeholder stays until LoadSystemLiveStatistics replaces it, with the load time on
        ' success or with an error text on failure.
        lblSystemStatsLastUpdate.Text = "آخر تحديث: --"
        lblSystemStatsLastUpdate.Font = New Font("Cairo", 8.0F, FontStyle.Regular)
        lblSystemStatsLastUpdate.ForeColor = Color.FromArgb(120, 130, 145)
        lblSystemStatsLastUpdate.TextAlign = ContentAlignment.TopCenter
        lblSystemStatsLastUpdate.RightToLeft = RightToLeft.Yes

        clockPanel.Controls.Add(lblSystemStatsClock, 0, 0)
        clockPanel.Controls.Add(lblSystemStatsLastUpdate, 0, 1)

        Dim titlePanel As New Panel()
        titlePanel.Dock = DockStyle.Fill
        titlePanel.BackColor = Color.White
        titlePanel.Padding = New Padding(18, 13, 22, 10)
        titlePanel.RightToLeft = RightToLeft.Yes

        Dim titleAccent As New Panel()
        titleAccent.Dock = DockStyle.Right
        titleAccent.Width = 7
        titleAccent.BackColor = Color.FromArgb(0, 150, 90)

        Dim titleTextTable As New TableLayoutPanel()
        titleTextTable.Dock = DockStyle.Fill
        titleTextTable.ColumnCount = 1
        titleTextTable.RowCount = 2
        titleTextTable.Padding = New Padding(0, 4, 4, 0)
        titleTextTable.Margin = New Padding(0)
        titleTextTable.BackColor = Color.White
        titleTextTable.RightToLeft = RightToLeft.Yes
        titleTextTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        titleTextTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 47.0F))
        titleTextTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim titleLabel As New Label()
        titleLabel.Dock = DockStyle.Fill
        titleLabel.AutoSize = False
        titleLabel.Text = "لوحة المتابعة المباشرة"
        titleLabel.Font = New Font("Cairo", 17.0F, FontStyle.Bold)
        titleLabel.ForeColor = Color.FromArgb(35, 45, 65)
        titleLabel.TextAlign = ContentAlignment.MiddleRight
        titleLabel.RightToLeft = RightToLeft.No

        Dim subTitleLabel As New Label()
        subTitleLabel.Dock = DockStyle.Fill
        subTitleLabel.AutoSize = False
        ' The subtitle differs when the overlay was opened by the idle path: that version tells
        ' the user that Esc returns to the previous screen.
        If systemStatisticsShownByIdle Then
            subTitleLabel.Text = "ملخص حي لحالة المدرسة — اضغط Esc للعودة إلى الشاشة السابقة"
        Else
            subTitleLabel.Text = "ملخص حي وتفاعلي لحالة الطلاب والحضور والرسائل"
        End If

        subTitleLabel.Font = New Font("Cairo", 8.8F, FontStyle.Regular)
        subTitleLabel.ForeColor = Color.FromArgb(115, 125, 140)
        subTitleLabel.TextAlign = ContentAlignment.TopRight
        subTitleLabel.RightToLeft = RightToLeft.No

        titleTextTable.Controls.Add(titleLabel, 0, 0)
        titleTextTable.Controls.Add(subTitleLabel, 0, 1)

        titlePanel.Controls.Add(titleTextTable)
        titlePanel.Controls.Add(titleAccent)
        ' BringToFront puts the 7 px strip at the top of the z-order, so it is drawn above the
        ' text table at the panel's right edge.
        titleAccent.BringToFront()

        headerTable.Controls.Add(clockPanel, 0, 0)
        headerTable.Controls.Add(titlePanel, 1, 0)

        headerPanel.Controls.Add(headerTable)

        Dim statsTable As New TableLayoutPanel()
        statsTable.Dock = DockStyle.Fill
        statsTable.ColumnCount = 4
        statsTable.RowCount = 2
        statsTable.Margin = New Padding(0, 0, 0, 10)
        statsTable.Padding = New Padding(0)
        statsTable.BackColor = Color.Transparent
        statsTable.RightToLeft = RightToLeft.Yes

        ' Four equal 25% columns and two 50% rows form a 4x2 grid for the eight cards. Because the
        ' table is right-to-left, column 0 is the rightmost column.
        For columnIndex As Integer = 1 To 4
            statsTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        Next

        statsTable.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        statsTable.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

        Dim studentsCard = CreateSystemLiveCard("إجمالي الطلاب", Color.FromArgb(52, 152, 219))
        ' The value label is found again by the name "lblValue" set in CreateSystemLiveCard. The
        ' string indexer returns Nothing when no child has that name, so renaming it there leaves
        ' these fields Nothing, and SetSystemStatsLabelValue then silently skips them.
        lblSystemStatsStudents = DirectCast(studentsCard.Controls("lblValue"), Label)

        Dim teachersCard = CreateSystemLiveCard("إجمالي المعلمين", Color.FromArgb(123, 31, 162))
        lblSystemStatsTeachers = DirectCast(teachersCard.Controls("lblValue"), Label)

        Dim presentCard = CreateSystemLiveCard("حضور اليوم", Color.FromArgb(0, 150, 90))
        lblSystemStatsPresent = DirectCast(presentCard.Controls("lblValue"), Label)

        Dim absentCard = CreateSystemLiveCard("غياب اليوم", Color.FromArgb(225, 145, 35))
        lblSystemStatsAbsent = DirectCast(absentCard.Controls("lblValue"), Label)

        Dim lateCard = CreateSystemLiveCard("المتأخرون اليوم", Color.FromArgb(220, 80, 70))
        lblSystemStatsLate = DirectCast(lateCard.Controls("lblValue"), Label)

        Dim messagesCard = CreateSystemLiveCard("رسائل اليوم", Color.FromArgb(45, 95, 160))
        lblSystemStatsMessagesToday = DirectCast(messagesCard.Controls("lblValue"), Label)

        Dim viewedCard = CreateSystemLiveCard("تم الاطلاع اليوم", Color.FromArgb(25, 145, 180))
        lblSystemStatsViewedToday = DirectCast(viewedCard.Controls("lblValue"), Label)

        Dim notViewedCard = CreateSystemLiveCard("لم يتم الاطلاع", Color.FromArgb(190, 80, 135))
        lblSystemStatsNotViewedToday = DirectCast(notViewedCard.Controls("lblValue"), Label)

        ' Read from the right, the top row holds students, teachers, present and absent, and the
        ' bottom row holds late, messages today, viewed and not viewed.
        AddSystemStatsCardToCell(statsTable, studentsCard, 0, 0)
        AddSystemStatsCardToCell(statsTable, teachersCard, 1, 0)
        AddSystemStatsCardToCell(statsTable, presentCard, 2, 0)
        AddSystemStatsCardToCell(statsTable, absentCard, 3, 0)
        AddSystemStatsCardToCell(statsTable, lateCard, 0, 1)
        AddSystemStatsCardToCell(statsTable, messagesCard, 1, 1)
        AddSystemStatsCardToCell(statsTable, viewedCard, 2, 1)
        AddSystemStatsCardToCell(statsTable, notViewedCard, 3, 1)

        ' Every card handler closes the overlay before it opens the target page. The three
        ' attendance cards share the manual attendance page, and the three message cards share the
        ' message logs page.
        AddClickHandlerToAllControls(studentsCard, Sub(sender, e)
                                                       HideSystemStatisticsOverlay()
                                                       ShowContacts()
                                                   End Sub)

        AddClickHandlerToAllControls(teachersCard, Sub(sender, e)
                                                       HideSystemStatisticsOverlay()
                                                       ShowTeachers()
                                                   End Sub)

        AddClickHandlerToAllControls(presentCard, Sub(sender, e)
                                                      HideSystemStatisticsOverlay()
                                                      ShowManualAttendance()
                                                  End Sub)

        AddClickHandlerToAllControls(absentCard, Sub(sender, e)
                                                     HideSystemStatisticsOverlay()
                                                     ShowManualAttendance()
                                                 End Sub)

        AddClickHandlerToAllControls(lateCard, Sub(sender, e)
                                                   HideSystemStatisticsOverlay()
                                                   ShowManualAttendance()
                                               End Sub)

        AddClickHandlerToAllControls(messagesCard, Sub(sender, e)
                                                       HideSystemStatisticsOverlay()
                                                       ShowMessageLogsPage()
                                                   End Sub)

        AddClickHandlerToAllControls(viewedCard, Sub(sender, e)
                                                     HideSystemStatisticsOverlay()
                                                     ShowMessageLogsPage()
                                                 End Sub)

        AddClickHandlerToAllControls(notViewedCard, Sub(sender, e)
                                                        HideSystemStatisticsOverlay()
                                                        ShowMessageLogsPage()
                                                    End Sub)

        Dim chartsTable As New TableLayoutPanel()
        chartsTable.Dock = DockStyle.Fill
        chartsTable.ColumnCount = 3
        chartsTable.RowCount = 1
        chartsTable.Margin = New Padding(0)
        chartsTable.Padding = New Padding(0)
        chartsTable.BackColor = Color.Transparent
        chartsTable.RightToLeft = RightToLeft.Yes
        ' 33.34 + 33.33 + 33.33 adds up to 100, so the three chart columns fill the width with no
        ' leftover.
        chartsTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.34F))
        chartsTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        chartsTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))

        ' The charts are stored in fields so that the fill methods called from
        ' LoadSystemLiveStatistics can reach them after the build.
        chartSystemStatsAttendanceWeek = CreateSystemLiveChart("chartSystemStatsAttendanceWeek")
        chartSystemStatsMessagesWeek = CreateSystemLiveChart("chartSystemStatsMessagesWeek")
        chartSystemStatsAttendanceToday = CreateSystemLiveChart("chartSystemStatsAttendanceToday")

        Dim attendanceWeekPanel = CreateSystemLiveChartPanel("الحضور والغياب خلال الأسبوع", chartSystemStatsAttendanceWeek)
        Dim messagesWeekPanel = CreateSystemLiveChartPanel("حركة الرسائل خلال الأسبوع", chartSystemStatsMessagesWeek)
        Dim attendanceTodayPanel = CreateSystemLiveChartPanel("حالة التحضير اليوم", chartSystemStatsAttendanceToday)

        ' In this right-to-left table, column 0 is on the right. Today's attendance chart
        ' therefore shows at the right, the weekly messages chart in the middle and the weekly
        ' attendance chart on the left, which is the reverse of their creation order.
        chartsTable.Controls.Add(attendanceTodayPanel, 0, 0)
        chartsTable.Controls.Add(messagesWeekPanel, 1, 0)
        chartsTable.Controls.Add(attendanceWeekPanel, 2, 0)

        mainTable.Controls.Add(headerPanel, 0, 0)
        mainTable.Controls.Add(statsTable, 0, 1)
        mainTable.Controls.Add(chartsTable, 0, 2)

        systemStatisticsOverlay.Controls.Add(mainTable)
        ' Only this new panel is added, since any previous overlay was removed and disposed at the
        ' top of the method.
        Controls.Add(systemStatisticsOverlay)
        systemStatisticsOverlay.BringToFront()
    End Sub

    ''' <summary>
    ''' Returns an unparented card with a right-edge accent strip, a small title label and a large
    ''' value label that starts at "0". The caller is expected to dock the card into a table cell
    ''' and look up the value label by its name.
    ''' </summary>
    Private Function CreateSystemLiveCard(titleText As String, accentColor As Color) As Panel
        Dim card As New Panel()
        card.BackColor = Color.White
        card.Margin = New Padding(5)
        card.Padding = New Padding(0)
        card.Cursor = Cursors.Hand
        card.RightToLeft = RightToLeft.Yes

        Dim accent As New Panel()
        accent.Dock = DockStyle.Right
        accent.Width = 6
        accent.BackColor = accentColor
        accent.Cursor = Cursors.Hand

        Dim title As New Label()
        title.Name = "lblTitle"
        title.AutoSize = False
        title.Text = titleText
        title.Font = New Font("Cairo", 8.8F, FontStyle.Bold)
        title.ForeColor = Color.FromArgb(90, 100, 115)
        title.TextAlign = ContentAlignment.MiddleRight
        title.RightToLeft = RightToLeft.No
        title.Cursor = Cursors.Hand

        Dim value As New Label()
        value.Name = "lblValue"
        value.AutoSize = False
        value.Text = "0"
        value.Font = New Font("Cairo", 17.5F, FontStyle.Bold)
        ' The value label is not auto-sized and the Resize handler only sets its width and
        ' location, so its height is fixed here from the 17.5 pt font.
        value.Height = value.PreferredHeight
        value.ForeColor = accentColor
        value.TextAlign = ContentAlignment.MiddleRight
        value.RightToLeft = RightToLeft.No
        value.Cursor = Cursors.Hand

        card.Controls.Add(title)
        card.Controls.Add(value)
        card.Controls.Add(accent)

        ' The title and value labels are not docked, so their positions are recomputed on every
        ' card resize. The title keeps its default width and is right-aligned 24 px from the edge.
        ' For example, a 200 px wide card with a 100 px title places the title at x 76. The value
        ' label spans x 20 to 178, stopping 22 px short of the right edge so that it clears the 6
        ' px accent strip.
        AddHandler card.Resize, Sub(sender, e)
                                    title.Location = New Point(card.Width - title.Width - 24, 12)
                                    value.Location = New Point(20, 38)
                                    value.Width = card.Width - 42
                                End Sub

        AddHandler card.MouseEnter, Sub(sender, e)
                                        ' Hover only lightens the card's own background. The child
                                        ' labels keep their own colours.
                                        card.BackColor = Color.FromArgb(250, 252, 255)
                                    End Sub

        AddHandler card.MouseLeave, Sub(sender, e)
                                        card.BackColor = Color.White
                                    End Sub

        Return card
    End Function

    Private Sub AddSystemStatsCardToCell(table As TableLayoutPanel, card As Panel, columnIndex As Integer, rowIndex As Integer)
        ' Docking happens here rather than in CreateSystemLiveCard, so the card first gets its
        ' real size, and the Resize handler positions its labels, once it is placed in the cell.
        card.Dock = DockStyle.Fill
        table.Controls.Add(card, columnIndex, rowIndex)
    End Sub

    ''' <summary>
    ''' Builds an empty chart with one area named MainArea and one legend named MainLegend docked at
    ''' the bottom. No series are created here.
    ''' </summary>
    Private Function CreateSystemLiveChart(chartName As String) As Chart
        Dim chart As New Chart()
        chart.Name = chartName
        chart.Dock = DockStyle.Fill
        chart.BackColor = Color.White
        chart.Palette = ChartColorPalette.None
        chart.AntiAliasing = AntiAliasingStyles.All
        chart.TextAntiAliasingQuality = TextAntiAliasingQuality.High

        Dim area As New ChartArea("MainArea")
        area.BackColor = Color.White
        area.AxisX.MajorGrid.Enabled = False
        area.AxisY.MajorGrid.LineColor = Color.FromArgb(228, 233, 240)
        area.AxisX.LabelStyle.Font = New Font("Cairo", 7.0F, FontStyle.Regular)
        area.AxisY.LabelStyle.Font = New Font("Cairo", 7.0F, FontStyle.Regular)
        ' An interval of 1 labels every X-axis category instead of letting the chart skip labels
        ' when space is short.
        area.AxisX.Interval = 1
        chart.ChartAreas.Add(area)

        Dim legend As New Legend("MainLegend")
        legend.Docking = Docking.Bottom
        legend.Alignment = StringAlignment.Center
        legend.Font = New Font("Cairo", 7.0F, FontStyle.Regular)
        chart.Legends.Add(legend)

        Return chart
    End Function

    Private Function CreateSystemLiveChartPanel(titleText As String, chart As Chart) As Panel
        Dim chartPanel As New Panel()
        chartPanel.Dock = DockStyle.Fill
        chartPanel.BackColor = Color.White
        chartPanel.Margin = New Padding(6)

        ' A 40 px title row sits above the chart, and the chart takes the remaining height of the
        ' panel.
        Dim layout As New TableLayoutPanel()
        layout.Dock = DockStyle.Fill
        layout.ColumnCount = 1
        layout.RowCount = 2
        layout.Margin = New Padding(0)
        layout.Padding = New Padding(10, 7, 10, 9)
        layout.BackColor = Color.White
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim title As New Label()
        title.Dock = DockStyle.Fill
        title.Text = titleText
        title.Font = New Font("Cairo", 10.5F, FontStyle.Bold)
        title.ForeColor = Color.FromArgb(35, 45, 65)
        title.TextAlign = ContentAlignment.MiddleCenter

        layout.Controls.Add(title, 0, 0)
        layout.Controls.Add(chart, 0, 1)
        chartPanel.Controls.Add(layout)

        Return chartPanel
    End Function

    ''' <summary>
    ''' Returns at once while the overlay is hidden, so calls made then do no database work.
    ''' </summary>
    Private Sub LoadSystemLiveStatistics()
        If Not systemStatisticsOverlayVisible Then
            Return
        End If

        ' Any failure, whether in opening, querying or filling the charts, ends in the Catch.
        ' Counts already written stay on the cards, and the last-update label shows the error text
        ' instead of a time.
        Try
            Using connection As New SqlConnection(ConnectionString)
                connection.Open()

                Dim today As DateTime = DateTime.Today
                ' Today at midnight and tomorrow at midnight form a half-open range, so rows at
                ' any time of day today match and rows at exactly midnight tomorrow do not.
                Dim tomorrow As DateTime = today.AddDays(1)

                ' One SELECT of scalar subqueries returns a single row of eight counts in one
                ' round trip. A NULL IsActive counts as active. A NULL AttendanceStatus becomes
                ' empty text, so it never matches any of the three status values.
                Dim summarySql As String =
                "SELECT " &
                "(SELECT COUNT(*) FROM WhatsAppContacts " &
                " WHERE ISNULL(IsActive,1)=1) AS TotalStudents, " &
                "(SELECT COUNT(*) FROM Teachers " &
                " WHERE ISNULL(IsActive,1)=1) AS TotalTeachers, " &
                "(SELECT COUNT(*) FROM StudentAttendance " &
                " WHERE AttendanceDate>=@Today " &
                " AND AttendanceDate<@Tomorrow " &
                " AND ISNULL(AttendanceStatus,N'')=N'حاضر') AS PresentToday, " &
                "(SELECT COUNT(*) FROM StudentAttendance " &
                " WHERE AttendanceDate>=@Today " &
                " AND AttendanceDate<@Tomorrow " &
                " AND ISNULL(AttendanceStatus,N'')=N'غائب') AS AbsentToday, " &
                "(SELECT COUNT(*) FROM StudentAttendance " &
                " WHERE AttendanceDate>=@Today " &
                " AND AttendanceDate<@Tomorrow " &
                " AND ISNULL(AttendanceStatus,N'')=N'متأخر') AS LateToday, " &
                "(SELECT COUNT(*) FROM WhatsAppMessageLogs " &
                " WHERE SentAt>=@Today " &
                " AND SentAt<@Tomorrow) AS MessagesToday, " &
                "(SELECT COUNT(*) FROM WhatsAppMessageLogs " &
                " WHERE SentAt>=@Today " &
                " AND SentAt<@Tomorrow " &
                " AND ISNULL(SendChannel,'WhatsApp')='AppNotification' " &
                " AND ISNULL(AppReadStatus,N'لم يتم الاطلاع')=N'تم الاطلاع') AS ViewedToday, " &
                "(SELECT COUNT(*) FROM WhatsAppMessageLogs " &
                " WHERE SentAt>=@Today " &
                " AND SentAt<@Tomorrow " &
                " AND ISNULL(SendChannel,'WhatsApp')='AppNotification' " &
                " AND ISNULL(AppReadStatus,N'لم يتم الاطلاع')<>N'تم الاطلاع') AS NotViewedToday"

                ' These zeros remain if the reader yields no row.
                Dim totalStudents As Integer = 0
                Dim totalTeachers As Integer = 0
                Dim presentToday As Integer = 0
                Dim absentToday As Integer = 0
                Dim lateToday As Integer = 0
                Dim messagesToday As Integer = 0
                Dim viewedToday As Integer = 0
                Dim notViewedToday As Integer = 0

                ' A NULL SendChannel is treated as WhatsApp, so it is left out of both viewed
                ' counts. A NULL AppReadStatus counts as not viewed, so viewed plus not viewed
                ' equals all of today's AppNotification messages. MessagesToday counts every
                ' channel.
                Using summaryCommand As New SqlCommand(summarySql, connection)
                    summaryCommand.Parameters.Add("@Today", SqlDbType.DateTime).Value = today
                    summaryCommand.Parameters.Add("@Tomorrow", SqlDbType.DateTime).Value = tomorrow

                    Using reader As SqlDataReader = summaryCommand.ExecuteReader()
                        ' The query produces exactly one row, so a single Read is enough.
                        If reader.Read() Then
                            totalStudents = ConvertLiveStatsInteger(reader("TotalStudents"))
                            totalTeachers = ConvertLiveStatsInteger(reader("TotalTeachers"))
                            presentToday = ConvertLiveStatsInteger(reader("PresentToday"))
                            absentToday = ConvertLiveStatsInteger(reader("AbsentToday"))
                            lateToday = ConvertLiveStatsInteger(reader("LateToday"))
                            messagesToday = ConvertLiveStatsInteger(reader("MessagesToday"))
                            viewedToday = ConvertLiveStatsInteger(reader("ViewedToday"))
                            notViewedToday = ConvertLiveStatsInteger(reader("NotViewedToday"))
                        End If
                    End Using
                End Using

                ' The cards are written before the charts are filled, so the counts still show if
                ' a chart fill throws.
                SetSystemStatsLabelValue(lblSystemStatsStudents, totalStudents)
                SetSystemStatsLabelValue(lblSystemStatsTeachers, totalTeachers)
                SetSystemStatsLabelValue(lblSystemStatsPresent, presentToday)
                SetSystemStatsLabelValue(lblSystemStatsAbsent, absentToday)
                SetSystemStatsLabelValue(lblSystemStatsLate, lateToday)
                SetSystemStatsLabelValue(lblSystemStatsMessagesToday, messagesToday)
                SetSystemStatsLabelValue(lblSystemStatsViewedToday, viewedToday)
                SetSystemStatsLabelValue(lblSystemStatsNotViewedToday, notViewedToday)

                ' DayOfWeek runs from Sunday = 0 to Saturday = 6, so subtracting it gives the most
                ' recent Sunday, or today when today is Sunday. For example, on a Wednesday (3)
                ' weekStart is three days back, on Sunday, and weekEnd five days after that, on
                ' Friday.
                Dim weekStart As DateTime = today.AddDays(0 - CInt(today.DayOfWeek))
                Dim weekEnd As DateTime = weekStart.AddDays(5)

                ' Both weekly fills reuse the open connection. Today's attendance chart takes the
                ' counts already read, so it needs no extra query.
                FillSystemAttendanceWeekChart(connection, weekStart, weekEnd)
                FillSystemMessagesWeekChart(connection, weekStart, weekEnd)
                FillSystemAttendanceTodayChart(presentToday, lateToday, absentToday)

                If lblSystemStatsLastUpdate IsNot Nothing Then
                    ' Shows a 12-hour time with seconds and the AM/PM designator taken from the
                    ' ar-SA culture.
                    lblSystemStatsLastUpdate.Text = "آخر تحديث: " &
                                                    DateTime.Now.ToString("hh:mm:ss tt",
                                                                          New CultureInfo("ar-SA"))
                End If
            End Using

        Catch ex As Exception
            If lblSystemStatsLastUpdate IsNot Nothing Then
                lblSystemStatsLastUpdate.Text = "تعذر تحديث البيانات"
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Turns a reader value into an Integer by way of its text. Nothing and DBNull give 0. A value
    ''' whose text is not a whole number in Integer range, such as "3.5" or a number too large, also
    ''' gives 0, because a failed TryParse sets result to 0. For example, a count of 42 yields 42.
    ''' </summary>
    Private Function ConvertLiveStatsInteger(value As Object) As Integer
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return 0
        End If

        Dim result As Integer = 0
        Integer.TryParse(value.ToString(), result)
        Return result
    End Function

    Private Sub SetSystemStatsLabelValue(targetLabel As Label, value As Integer)
        ' Accepts a missing label, which happens if the build has not run or the lookup by name
        ' found nothing.
        If targetLabel Is Nothing Then
            Return
        End If

        ' "N0" adds the current culture's group separators and no decimals. For example, 1234
        ' shows as 1,234 under an English culture.
        targetLabel.Text = value.ToString("N0")
    End Sub

End Class
