' Shows a filterable report of late-entry student permits read from SQL Server, with four summary
' cards, and exports the report to a styled Excel workbook or to PDF. The constructor builds the
' controls in code, and the Load handler fills the period list and then calls LoadReport.
' LoadReport queries the database, binds a DataTable to the grid, formats its columns and
' recomputes the cards through UpdateStats. The search box, debounce timer, Enter key and buttons
' all lead into LoadReport and share the student filter state held in two fields. Both exports
' read the rows already bound to the grid rather than querying again, and the PDF path prints a
' temporary workbook through Excel automation.
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports ClosedXML.Excel

''' <summary>
''' The grid, filter controls and stat labels are held as fields assigned while BuildScreen runs.
''' LoadReport reads cmbPeriod and writes to dgvReport and the labels, so it can only run after
''' BuildScreen has created them.
''' </summary>
Public Class FrmLateStudentsReport

    ''' <summary>
    ''' Palette reused by the header, filter captions, stat values and grid so the on-screen colours
    ''' stay consistent; Green is used only for the Excel button.
    ''' </summary>
    Private ReadOnly Navy As Color = Color.FromArgb(8, 31, 78)
    Private ReadOnly PageBack As Color = Color.FromArgb(247, 249, 252)
    Private ReadOnly SoftBorder As Color = Color.FromArgb(220, 225, 232)
    Private ReadOnly Green As Color = Color.FromArgb(40, 150, 95)

    ''' <summary>
    ''' Set to True around programmatic writes to txtStudentSearch (the placeholder swaps in Enter,
    ''' Leave and btnClear) so txtStudentSearch_TextChanged ignores them instead of treating them as
    ''' typing.
    ''' </summary>
    Private studentSearchInternalChange As Boolean = False
    Private selectedStudentContactID As Integer = 0

    Private Class PeriodFilterItem
        Public Property PeriodNumber As Integer
        Public Property PeriodName As String

        ''' <summary>
        ''' The combo box displays this text. A number of zero or below shows the all-periods
        ''' caption whatever the name, and a blank name falls back to a fixed caption followed by
        ''' the number, so period 3 with no stored name shows that caption and 3.
        ''' </summary>
        Public Overrides Function ToString() As String
            If PeriodNumber <= 0 Then Return "جميع الحصص"
            If String.IsNullOrWhiteSpace(PeriodName) Then Return "الحصة " & PeriodNumber.ToString()
            Return PeriodName
        End Function
    End Class

    ''' <summary>
    ''' InitializeForm has to run first because it wires the Load handler; BuildScreen then creates
    ''' the controls that handler fills, so no data is read until the form is shown.
    ''' </summary>
    Public Sub New()
        InitializeForm()
        BuildScreen()
    End Sub

    ''' <summary>
    ''' Sets window-level appearance. RightToLeft stays off at form level, and each panel and
    ''' control then sets its own text direction.
    ''' </summary>
    Private Sub InitializeForm()
        Text = "DRAVOVO - تقرير تأخر الطلاب"
        BackColor = PageBack
        Font = New Font("Cairo", 8.5!, FontStyle.Regular)
        RightToLeft = RightToLeft.No
        RightToLeftLayout = True
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1200, 720)
        MinimumSize = New Size(0, 0)
        ' Loading is deferred to the Load event, so the constructor never touches the database and
        ' a failure can be reported in a message instead of breaking construction.
        AddHandler Load, AddressOf FrmLateStudentsReport_Load
    End Sub

    ''' <summary>
    ''' Replaces any existing controls with one five-row table: header (78 px), filters (82 px),
    ''' stat cards (98 px), the grid taking all remaining height, and a 30 px status line.
    ''' </summary>
    Private Sub BuildScreen()
        Controls.Clear()
        Dim rootLayout As New TableLayoutPanel()
        rootLayout.Dock = DockStyle.Fill
        rootLayout.Margin = New Padding(0)
        rootLayout.Padding = New Padding(18)
        rootLayout.BackColor = PageBack
        rootLayout.ColumnCount = 1
        rootLayout.RowCount = 5
        rootLayout.RightToLeft = RightToLeft.No
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 78))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 82))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 98))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))

        rootLayout.Controls.Add(BuildHeader(), 0, 0)
        rootLayout.Controls.Add(BuildFilters(), 0, 1)
        rootLayout.Controls.Add(BuildStats(), 0, 2)

        ' ConfigureGrid assigns a new DataGridView to dgvReport, so it must run before the grid is
        ' placed in row 3.
        ConfigureGrid()
        rootLayout.Controls.Add(dgvReport, 0, 3)

        ' The status line starts at a ready caption; LoadReport later overwrites it with a
        ' no-results hint or with the date range and case count.
        lblStatus = New Label()
        lblStatus.Dock = DockStyle.Fill
        lblStatus.Font = New Font("Cairo", 7.5!, FontStyle.Regular)
        lblStatus.ForeColor = Color.FromArgb(95, 105, 120)
        lblStatus.TextAlign = ContentAlignment.MiddleRight
        lblStatus.Text = "جاهز"
        lblStatus.RightToLeft = RightToLeft.No
        rootLayout.Controls.Add(lblStatus, 0, 4)

        Controls.Add(rootLayout)
    End Sub

    ''' <summary>
    ''' Two docked labels on a white panel: the title docks to the top and the subtitle fills the
    ''' remaining height.
    ''' </summary>
    Private Function BuildHeader() As Panel
        Dim headerPanel As New Panel()
        headerPanel.Dock = DockStyle.Fill
        headerPanel.BackColor = Color.White
        headerPanel.Margin = New Padding(0, 0, 0, 8)
        headerPanel.Padding = New Padding(16, 8, 16, 6)
        headerPanel.RightToLeft = RightToLeft.Yes

        Dim title As New Label()
        title.Text = "تقرير تأخر الطلاب عن دخول الحصص"
        title.Dock = DockStyle.Top
        title.Height = 34
        title.Font = New Font("Cairo", 12.0!, FontStyle.Bold)
        title.ForeColor = Navy
        title.TextAlign = ContentAlignment.MiddleRight
        title.RightToLeft = RightToLeft.No
        title.Padding = New Padding(0, 0, 4, 0)

        Dim info As New Label()
        info.Text = "متابعة حالات حضور الطلاب المتأخرين حسب التاريخ والحصة والطالب"
        info.Dock = DockStyle.Fill
        info.Font = New Font("Cairo", 8.0!, FontStyle.Regular)
        info.ForeColor = Color.FromArgb(105, 115, 130)
        info.TextAlign = ContentAlignment.MiddleRight
        info.RightToLeft = RightToLeft.No
        info.Padding = New Padding(0, 0, 4, 0)

        ' The Fill label is added before the Top label on purpose. WinForms docks controls
        ' starting from the last one added, so the title claims its 34 px strip first and the
        ' subtitle fills the rest; reversing the order would let the subtitle cover the title.
        headerPanel.Controls.Add(info)
        headerPanel.Controls.Add(title)
        Return headerPanel
    End Function

    ''' <summary>
    ''' Builds the filter strip as a 9-column, 2-row table with captions above and inputs and
    ''' buttons below. The column percentages add up to 100 (11+11+14+20+9×4+8), and the widest
    ''' column holds the student search box.
    ''' </summary>
    Private Function BuildFilters() As Panel
        Dim filterPanel As New Panel()
        filterPanel.Dock = DockStyle.Fill
        filterPanel.BackColor = Color.White
        filterPanel.Margin = New Padding(0, 0, 0, 6)
        filterPanel.Padding = New Padding(14, 2, 14, 4)
        filterPanel.RightToLeft = RightToLeft.Yes

        Dim filterLayout As New TableLayoutPanel()
        filterLayout.Dock = DockStyle.Fill
        ' With RightToLeft on, the table mirrors its columns, so column 0 (the from-date) sits at
        ' the right edge and the close button at the left.
        filterLayout.RightToLeft = RightToLeft.Yes
        filterLayout.AutoSize = False
        filterLayout.ColumnCount = 9
        filterLayout.RowCount = 2
        filterLayout.Margin = New Padding(0)
        filterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 11))
        filterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 11))
        filterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 14))
        filterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20))
        filterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 9))
        filterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 9))
        filterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 9))
        filterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 9))
        filterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 8))
        filterLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 18))
        filterLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))

        dtpFrom = CreateDatePicker()
        dtpTo = CreateDatePicker()
        cmbPeriod = CreateCombo()
        txtStudentSearch = New TextBox()
        txtStudentSearch.Dock = DockStyle.Fill
        txtStudentSearch.Margin = New Padding(4, 1, 4, 3)
        txtStudentSearch.Font = New Font("Cairo", 8.0!, FontStyle.Regular)
        txtStudentSearch.RightToLeft = RightToLeft.Yes
        txtStudentSearch.TextAlign = HorizontalAlignment.Right
        txtStudentSearch.BorderStyle = BorderStyle.FixedSingle
        ' The box starts with the grey placeholder. This assignment runs before the TextChanged
        ' handler is attached below, so building the screen does not start a search.
        txtStudentSearch.Text = "اكتب اسم الطالب..."
        txtStudentSearch.ForeColor = Color.FromArgb(145, 150, 160)
        ' Debounce timer for typed searches. TextChanged restarts it on each change, and its Tick
        ' loads the report 250 ms after the last keystroke.
        studentSearchTimer = New Timer()
        studentSearchTimer.Interval = 250
        AddHandler studentSearchTimer.Tick, AddressOf StudentSearchTimer_Tick
        AddHandler txtStudentSearch.Enter, AddressOf txtStudentSearch_Enter
        AddHandler txtStudentSearch.Leave, AddressOf txtStudentSearch_Leave
        AddHandler txtStudentSearch.TextChanged, AddressOf txtStudentSearch_TextChanged
        ' Enter skips the debounce. The pending timer is stopped so the report is not loaded a
        ' second time, and SuppressKeyPress keeps the key from being passed on to the text box.
        AddHandler txtStudentSearch.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                                 If e.KeyCode = Keys.Enter Then
                                                     studentSearchTimer.Stop()
                                                     Try
                                                         LoadReport()
                                                     Catch ex As Exception
                                                         AppMsg.Error("تعذر تحميل تقرير التأخر:" & vbCrLf & ex.Message)
                                                     End Try
                                                     e.SuppressKeyPress = True
                                                 End If
                                             End Sub

        btnSearch = CreateButton("بحث", Navy)
        btnClear = CreateButton("مسح", Color.FromArgb(125, 135, 150))
        btnExcel = CreateButton("Excel", Green)
        btnPdf = CreateButton("PDF", Color.FromArgb(190, 55, 55))
        btnClose = CreateButton("إغلاق", Color.FromArgb(95, 105, 120))

        AddHandler btnSearch.Click, AddressOf btnSearch_Click
        AddHandler btnClear.Click, AddressOf btnClear_Click
        AddHandler btnExcel.Click, AddressOf btnExcel_Click
        AddHandler btnPdf.Click, AddressOf btnPdf_Click
        AddHandler btnClose.Click, AddressOf btnClose_Click

        ' Row 0 holds the captions. Columns 4 to 8 get empty labels so the button row lines up
        ' under a caption row of the same height.
        filterLayout.Controls.Add(CreateFieldLabel("من تاريخ"), 0, 0)
        filterLayout.Controls.Add(CreateFieldLabel("إلى تاريخ"), 1, 0)
        filterLayout.Controls.Add(CreateFieldLabel("الحصة"), 2, 0)
        filterLayout.Controls.Add(CreateFieldLabel("الطالب"), 3, 0)
        For col As Integer = 4 To 8
            filterLayout.Controls.Add(CreateFieldLabel(""), col, 0)
        Next

        filterLayout.Controls.Add(dtpFrom, 0, 1)
        filterLayout.Controls.Add(dtpTo, 1, 1)
        filterLayout.Controls.Add(cmbPeriod, 2, 1)
        filterLayout.Controls.Add(txtStudentSearch, 3, 1)
        filterLayout.Controls.Add(btnSearch, 4, 1)
        filterLayout.Controls.Add(btnClear, 5, 1)
        filterLayout.Controls.Add(btnExcel, 6, 1)
        filterLayout.Controls.Add(btnPdf, 7, 1)
        filterLayout.Controls.Add(btnClose, 8, 1)

        filterPanel.Controls.Add(filterLayout)
        Return filterPanel
    End Function

    ''' <summary>
    ''' Lays out four equal 25 percent cards. CreateStatCard returns each value label through ByRef,
    ''' and the labels are stored in fields so UpdateStats can write to them later.
    ''' </summary>
    Private Function BuildStats() As TableLayoutPanel
        Dim statsLayout As New TableLayoutPanel()
        statsLayout.Dock = DockStyle.Fill
        statsLayout.Margin = New Padding(0, 0, 0, 8)
        statsLayout.ColumnCount = 4
        statsLayout.RowCount = 1
        statsLayout.RightToLeft = RightToLeft.Yes

        For i As Integer = 0 To 3
            statsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        Next

        Dim totalCasesLabel As Label = Nothing
        Dim uniqueStudentsLabel As Label = Nothing
        Dim topPeriodLabel As Label = Nothing
        Dim topStudentLabel As Label = Nothing

        statsLayout.Controls.Add(CreateStatCard("إجمالي حالات التأخر", totalCasesLabel), 0, 0)
        statsLayout.Controls.Add(CreateStatCard("عدد الطلاب المتأخرين", uniqueStudentsLabel), 1, 0)
        statsLayout.Controls.Add(CreateStatCard("أكثر حصة تأخرًا", topPeriodLabel), 2, 0)
        statsLayout.Controls.Add(CreateStatCard("أكثر طالب تأخرًا", topStudentLabel), 3, 0)

        lblTotalCasesValue = totalCasesLabel
        lblUniqueStudentsValue = uniqueStudentsLabel
        lblTopPeriodValue = topPeriodLabel
        lblTopStudentValue = topStudentLabel

        Return statsLayout
    End Function

    ''' <summary>
    ''' Returns a white card with a caption strip on top and a large value label filling the rest.
    ''' valueLabel is an output parameter created here; it starts at "0" and shows an ellipsis when
    ''' a long student name does not fit.
    ''' </summary>
    Private Function CreateStatCard(caption As String, ByRef valueLabel As Label) As Panel
        Dim cardPanel As New Panel()
        cardPanel.Dock = DockStyle.Fill
        cardPanel.Margin = New Padding(5)
        cardPanel.BackColor = Color.White
        cardPanel.Padding = New Padding(10)

        Dim captionLabel As New Label()
        captionLabel.Text = caption
        captionLabel.Dock = DockStyle.Top
        captionLabel.Height = 27
        captionLabel.Font = New Font("Cairo", 8.0!, FontStyle.Bold)
        captionLabel.ForeColor = Color.FromArgb(95, 105, 120)
        captionLabel.TextAlign = ContentAlignment.MiddleCenter
        captionLabel.RightToLeft = RightToLeft.Yes

        valueLabel = New Label()
        valueLabel.Text = "0"
        valueLabel.Dock = DockStyle.Fill
        valueLabel.Font = New Font("Cairo", 10.0!, FontStyle.Bold)
        valueLabel.ForeColor = Navy
        valueLabel.TextAlign = ContentAlignment.MiddleCenter
        valueLabel.RightToLeft = RightToLeft.Yes
        valueLabel.AutoEllipsis = True

        ' The value label is added before the caption for the same docking-order reason as in
        ' BuildHeader.
        cardPanel.Controls.Add(valueLabel)
        cardPanel.Controls.Add(captionLabel)
        Return cardPanel
    End Function

    ''' <summary>
    ''' Creates and styles the report grid: read-only, a single full-row selection, no user resizing
    ''' or added rows, and Fill column sizing so the FillWeight values set through SetColumn decide
    ''' the relative widths.
    ''' </summary>
    Private Sub ConfigureGrid()
        dgvReport = New DataGridView()
        dgvReport.Dock = DockStyle.Fill
        dgvReport.Margin = New Padding(0)
        dgvReport.BackgroundColor = Color.White
        dgvReport.BorderStyle = BorderStyle.None
        dgvReport.GridColor = SoftBorder
        dgvReport.AllowUserToAddRows = False
        dgvReport.AllowUserToDeleteRows = False
        dgvReport.AllowUserToResizeRows = False
        dgvReport.AllowUserToResizeColumns = False
        dgvReport.RowTemplate.Resizable = DataGridViewTriState.False
        dgvReport.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgvReport.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
        dgvReport.ReadOnly = True
        dgvReport.RowHeadersVisible = False
        dgvReport.MultiSelect = False
        dgvReport.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvReport.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvReport.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        ' The header colours below only take effect because visual styles are turned off for the
        ' headers.
        dgvReport.EnableHeadersVisualStyles = False
        dgvReport.ColumnHeadersHeight = 38
        dgvReport.RowTemplate.Height = 30

        dgvReport.ColumnHeadersDefaultCellStyle.BackColor = Navy
        dgvReport.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgvReport.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 8.0!, FontStyle.Bold)
        dgvReport.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        dgvReport.DefaultCellStyle.Font = New Font("Cairo", 8.0!, FontStyle.Regular)
        dgvReport.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvReport.RowsDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvReport.AlternatingRowsDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvReport.DefaultCellStyle.SelectionBackColor = Color.FromArgb(225, 238, 255)
        dgvReport.DefaultCellStyle.SelectionForeColor = Navy
        dgvReport.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 253)
        ' Right-to-left makes DisplayIndex 0 the rightmost column, which FormatReportColumns
        ' relies on to place date, day and student name from the right.
        dgvReport.RightToLeft = RightToLeft.Yes
    End Sub

    ''' <summary>
    ''' Defaults the range to the last 30 days, today included. LoadPeriodsFilter must run before
    ''' LoadReport because LoadReport reads the combo's selected item. One Try covers both, so a
    ''' connection failure shows a single error and the form stays open but empty.
    ''' </summary>
    Private Sub FrmLateStudentsReport_Load(sender As Object, e As EventArgs)
        Try
            dtpFrom.Value = Date.Today.AddDays(-30)
            dtpTo.Value = Date.Today
            LoadPeriodsFilter()
            LoadReport()
        Catch ex As Exception
            AppMsg.Error("تعذر فتح تقرير تأخر الطلاب:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the period combo from the active school periods, with the all-periods item (number 0)
    ''' placed first and selected.
    ''' </summary>
    Private Sub LoadPeriodsFilter()
        cmbPeriod.Items.Clear()
        cmbPeriod.Items.Add(New PeriodFilterItem() With {.PeriodNumber = 0, .PeriodName = "جميع الحصص"})

        Using cn As New SqlConnection(ConnectionString)
            cn.Open()
            ' Returns one row per period number. MAX picks a single name when several rows share a
            ' number, rows with a NULL IsActive count as active, and ordering by number lists the
            ' periods from first to last.
            Dim sql As String = "SELECT PeriodNumber, MAX(PeriodName) AS PeriodName FROM SchoolPeriods WHERE ISNULL(IsActive,1)=1 GROUP BY PeriodNumber ORDER BY PeriodNumber"
            Using cmd As New SqlCommand(sql, cn)
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        cmbPeriod.Items.Add(New PeriodFilterItem() With {
                            .PeriodNumber = Convert.ToInt32(dr("PeriodNumber")),
                            .PeriodName = Convert.ToString(dr("PeriodName"))
                        })
                    End While
                End Using
            End Using
        End Using

        ' Selecting index 0 resets the filter to all periods whenever the list is reloaded.
        cmbPeriod.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' When the box gains focus and holds the placeholder, clears it and switches to the dark text
    ''' colour. The flag keeps TextChanged from treating this as an edit, and any other text is left
    ''' as it is.
    ''' </summary>
    Private Sub txtStudentSearch_Enter(sender As Object, e As EventArgs)
        If txtStudentSearch.Text = "اكتب اسم الطالب..." Then
            studentSearchInternalChange = True
            txtStudentSearch.Text = ""
            txtStudentSearch.ForeColor = Color.FromArgb(35, 45, 65)
            studentSearchInternalChange = False
        End If
    End Sub

    ''' <summary>
    ''' When the box is left blank or holds only whitespace, restores the grey placeholder and drops
    ''' the contact filter. The flag stops the placeholder from starting a reload, but a timer
    ''' already started by the user's last edit still fires.
    ''' </summary>
    Private Sub txtStudentSearch_Leave(sender As Object, e As EventArgs)
        If txtStudentSearch.Text.Trim() = "" Then
            studentSearchInternalChange = True
            txtStudentSearch.Text = "اكتب اسم الطالب..."
            txtStudentSearch.ForeColor = Color.FromArgb(145, 150, 160)
            selectedStudentContactID = 0
            studentSearchInternalChange = False
        End If
    End Sub

    ''' <summary>
    ''' Handles user edits only. Each change clears the contact filter and restarts the debounce
    ''' timer, so three characters typed 100 ms apart produce one LoadReport, 250 ms after the
    ''' third.
    ''' </summary>
    Private Sub txtStudentSearch_TextChanged(sender As Object, e As EventArgs)
        If studentSearchInternalChange Then Return

        selectedStudentContactID = 0
        studentSearchTimer.Stop()

        Dim keyword As String = txtStudentSearch.Text.Trim()
        ' The placeholder text is never searched, while empty text reloads the unfiltered list. It
        ' must match exactly the string set in Enter, Leave, btnClear and LoadReport, or it would be
        ' searched as a name.
        If keyword = "اكتب اسم الطالب..." Then Return

        studentSearchTimer.Start()
    End Sub

    ''' <summary>
    ''' Stopping the timer first makes it fire once; without this, LoadReport would run again every
    ''' 250 ms. Errors are shown in a message instead of escaping the timer event.
    ''' </summary>
    Private Sub StudentSearchTimer_Tick(sender As Object, e As EventArgs)
        studentSearchTimer.Stop()
        Try
            LoadReport()
        Catch ex As Exception
            AppMsg.Error("تعذر تحديث نتائج البحث:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Central refresh used by Load, the search and clear buttons, the Enter key and the debounce
    ''' timer. It checks the range, gathers the filters, runs one parameterised query, adds a
    ''' day-name column, binds and formats the grid, then updates the stat cards and status line.
    ''' </summary>
    Private Sub LoadReport()
        ' An end date before the start date shows a warning and returns before the query, leaving
        ' the previous grid contents and stats in place.
        If dtpTo.Value.Date < dtpFrom.Value.Date Then
            AppMsg.Warning("تاريخ النهاية يجب أن يكون مساويًا أو بعد تاريخ البداية.")
            Return
        End If

        Dim selectedPeriod As PeriodFilterItem = TryCast(cmbPeriod.SelectedItem, PeriodFilterItem)
        ' A missing selection counts as period 0, which the SQL treats as no period filter.
        Dim periodNumber As Integer = If(selectedPeriod Is Nothing, 0, selectedPeriod.PeriodNumber)
        Dim contactId As Integer = selectedStudentContactID
        Dim studentSearch As String = txtStudentSearch.Text.Trim()
        ' The placeholder is not a name, so it becomes the empty string, which turns off the name
        ' filter in the query.
        If studentSearch = "اكتب اسم الطالب..." Then studentSearch = ""

        Dim dt As New DataTable()
        Using cn As New SqlConnection(ConnectionString)
            cn.Open()
            ' The LEFT JOIN keeps permits whose contact is missing; they appear with a fallback
            ' student name and ContactID 0. Only entry-type permits (type compared after trimming)
            ' whose trimmed reason contains the fixed late keyword are included. Each optional
            ' filter is written as "sentinel OR match", so period 0, contact 0 or an empty search
            ' turns that filter off within one statement. Rows come newest first by date, then
            ' time, then ID.
            Dim sql As String =
                "SELECT P.PermitID,P.PermitDate,ISNULL(P.ContactID,0) ContactID," &
                "ISNULL(C.FullName,N'طالب غير معروف') StudentName,ISNULL(C.GradeName,N'') GradeName,ISNULL(C.ClassName,N'') ClassName," &
                "ISNULL(P.PeriodNumber,0) PeriodNumber,ISNULL(P.PeriodName,N'') PeriodName,P.PermitTime," &
                "ISNULL(P.Reason,N'') Reason,ISNULL(P.PermitNumber,N'') PermitNumber " &
                "FROM StudentPermits P LEFT JOIN dbo.WhatsAppContacts C ON C.ContactID=P.ContactID " &
                "WHERE LTRIM(RTRIM(ISNULL(P.PermitType,N'')))=N'دخول' AND LTRIM(RTRIM(ISNULL(P.Reason,N''))) LIKE N'%متأخر%' " &
                "AND P.PermitDate BETWEEN @FromDate AND @ToDate " &
                "AND (@PeriodNumber=0 OR P.PeriodNumber=@PeriodNumber) " &
                "AND (@ContactID=0 OR P.ContactID=@ContactID) " &
                "AND (@StudentSearch=N'' OR ISNULL(C.FullName,N'') LIKE @StudentSearchLike) " &
                "ORDER BY P.PermitDate DESC,P.PermitTime DESC,P.PermitID DESC"

            Using cmd As New SqlCommand(sql, cn)
                ' Date-typed parameters drop the pickers' time of day, so both bounds are whole
                ' dates, and BETWEEN includes the bounds themselves.
                cmd.Parameters.Add("@FromDate", SqlDbType.Date).Value = dtpFrom.Value.Date
                cmd.Parameters.Add("@ToDate", SqlDbType.Date).Value = dtpTo.Value.Date
                cmd.Parameters.Add("@PeriodNumber", SqlDbType.Int).Value = periodNumber
                cmd.Parameters.Add("@ContactID", SqlDbType.Int).Value = contactId
                cmd.Parameters.Add("@StudentSearch", SqlDbType.NVarChar, 200).Value = studentSearch
                ' The LIKE pattern wraps the text in % for a contains match, and its size is two
                ' more than @StudentSearch to leave room for the two wildcards.
                cmd.Parameters.Add("@StudentSearchLike", SqlDbType.NVarChar, 202).Value = "%" & studentSearch & "%"
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using

        ' DayName is computed in code rather than by SQL. The Contains check avoids a
        ' duplicate-column error if the table already has a DayName column.
        If Not dt.Columns.Contains("DayName") Then
            dt.Columns.Add("DayName", GetType(String))
        End If

        ' Maps each permit date's weekday to an Arabic name through a fixed Select Case, so the
        ' result does not depend on the machine culture. A NULL date leaves the day blank.
        For Each r As DataRow In dt.Rows
            Dim dayName As String = ""
            If Not r.IsNull("PermitDate") Then
                Dim d As Date = Convert.ToDateTime(r("PermitDate"))
                Select Case d.DayOfWeek
                    Case DayOfWeek.Saturday : dayName = "السبت"
                    Case DayOfWeek.Sunday : dayName = "الأحد"
                    Case DayOfWeek.Monday : dayName = "الاثنين"
                    Case DayOfWeek.Tuesday : dayName = "الثلاثاء"
                    Case DayOfWeek.Wednesday : dayName = "الأربعاء"
                    Case DayOfWeek.Thursday : dayName = "الخميس"
                    Case DayOfWeek.Friday : dayName = "الجمعة"
                End Select
            End If
            r("DayName") = dayName
        Next

        ' Drops a DayNumber column if the result has one, so it does not show up as a grid column.
        If dt.Columns.Contains("DayNumber") Then
            dt.Columns.Remove("DayNumber")
        End If

        ' Binding generates the grid columns from the DataTable, so FormatReportColumns must run
        ' after this assignment; before it there are no columns to configure.
        dgvReport.DataSource = dt
        FormatReportColumns()

        ' Re-applies the fixed 30 px height and locks resizing on each bound row.
        For Each row As DataGridViewRow In dgvReport.Rows
            row.Height = 30
            row.Resizable = DataGridViewTriState.False
        Next

        ' Stats are computed from the DataTable rather than the grid, so hidden columns such as
        ' ContactID and PeriodNumber are still available to it.
        UpdateStats(dt)

        ' With zero rows the status line shows a hint to widen the filters; otherwise it shows the
        ' chosen range in yyyy/MM/dd and the case count.
        If dt.Rows.Count = 0 Then
            lblStatus.Text = "لا توجد حالات حضور متأخر ضمن الفلاتر المحددة - غيّر الفترة أو اختر جميع الحصص/الطلاب."
        Else
            lblStatus.Text = "الفترة: " & dtpFrom.Value.ToString("yyyy/MM/dd") & " إلى " & dtpTo.Value.ToString("yyyy/MM/dd") &
                         "   |   عدد الحالات: " & dt.Rows.Count.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Renames, weights, hides and orders the generated columns, and exits when nothing is bound.
    ''' SetColumn and HideColumn skip missing columns, so a renamed query column keeps default
    ''' settings in the grid instead of throwing.
    ''' </summary>
    Private Sub FormatReportColumns()
        If dgvReport.Columns.Count = 0 Then Exit Sub

        ' Fill weights are relative. The nine visible weights add up to 1005, so the student name
        ' column gets 210/1005 of the grid width, about 21 percent.
        SetColumn("PermitDate", "التاريخ", 85)
        SetColumn("DayName", "اليوم", 70)
        SetColumn("StudentName", "اسم الطالب", 210)
        SetColumn("GradeName", "الصف", 105)
        SetColumn("ClassName", "الفصل", 105)
        ' PeriodNumber, PermitID and ContactID are hidden but stay in the table for UpdateStats,
        ' and the export column lists do not include them.
        HideColumn("PeriodNumber")
        SetColumn("PeriodName", "الحصة", 110)
        SetColumn("PermitTime", "وقت الدخول", 90)
        SetColumn("Reason", "سبب التأخر", 110)
        SetColumn("PermitNumber", "رقم الإذن", 120)
        HideColumn("PermitID")
        HideColumn("ContactID")

        ' Display order is set explicitly because generated columns follow the SELECT list, and
        ' DayName, added last, would otherwise appear at the end.
        If dgvReport.Columns.Contains("PermitDate") Then dgvReport.Columns("PermitDate").DisplayIndex = 0
        If dgvReport.Columns.Contains("DayName") Then dgvReport.Columns("DayName").DisplayIndex = 1
        If dgvReport.Columns.Contains("StudentName") Then dgvReport.Columns("StudentName").DisplayIndex = 2
        If dgvReport.Columns.Contains("GradeName") Then dgvReport.Columns("GradeName").DisplayIndex = 3
        If dgvReport.Columns.Contains("ClassName") Then dgvReport.Columns("ClassName").DisplayIndex = 4
        If dgvReport.Columns.Contains("PeriodName") Then dgvReport.Columns("PeriodName").DisplayIndex = 5
        If dgvReport.Columns.Contains("PermitTime") Then dgvReport.Columns("PermitTime").DisplayIndex = 6
        If dgvReport.Columns.Contains("Reason") Then dgvReport.Columns("Reason").DisplayIndex = 7
        If dgvReport.Columns.Contains("PermitNumber") Then dgvReport.Columns("PermitNumber").DisplayIndex = 8

        ' The date column shows yyyy/MM/dd, and the time column uses a 12-hour clock with an AM/PM
        ' designator.
        If dgvReport.Columns.Contains("PermitDate") Then
            dgvReport.Columns("PermitDate").DefaultCellStyle.Format = "yyyy/MM/dd"
        End If
        If dgvReport.Columns.Contains("PermitTime") Then
            dgvReport.Columns("PermitTime").DefaultCellStyle.Format = "hh:mm tt"
        End If

        For Each col As DataGridViewColumn In dgvReport.Columns
            col.Resizable = DataGridViewTriState.False
        Next

        ' Clearing the selection keeps the first row from showing as highlighted after each
        ' reload.
        dgvReport.ClearSelection()
    End Sub

    ''' <summary>
    ''' Fills the four cards from the bound rows. Students are counted by ContactID, and only when
    ''' it is above zero, so permits with a missing contact add to the total but not to the student
    ''' count or top student; periods are counted by number, 0 included.
    ''' </summary>
    Private Sub UpdateStats(table As DataTable)
        lblTotalCasesValue.Text = table.Rows.Count.ToString()

        Dim studentCount As New Dictionary(Of Integer, Integer)()
        Dim studentNames As New Dictionary(Of Integer, String)()
        Dim periodCount As New Dictionary(Of Integer, Integer)()
        Dim periodNames As New Dictionary(Of Integer, String)()

        For Each row As DataRow In table.Rows
            Dim contactId As Integer = Convert.ToInt32(row("ContactID"))
            Dim studentName As String = Convert.ToString(row("StudentName"))
            If contactId > 0 Then
                If studentCount.ContainsKey(contactId) Then
                    studentCount(contactId) += 1
                Else
                    studentCount.Add(contactId, 1)
                    ' A contact's name is taken from the first row seen for it; since rows arrive
                    ' newest first, that is the name on the latest permit.
                    studentNames.Add(contactId, studentName)
                End If
            End If

            Dim periodNumber As Integer = Convert.ToInt32(row("PeriodNumber"))
            Dim periodName As String = Convert.ToString(row("PeriodName"))
            If periodCount.ContainsKey(periodNumber) Then
                periodCount(periodNumber) += 1
            Else
                periodCount.Add(periodNumber, 1)
                periodNames.Add(periodNumber, periodName)
            End If
        Next

        lblUniqueStudentsValue.Text = studentCount.Count.ToString()
        ' The dashes remain when nothing is counted, so an empty table leaves the cards reading 0,
        ' 0, -, -.
        lblTopStudentValue.Text = "-"
        lblTopPeriodValue.Text = "-"

        Dim topStudentCount As Integer = 0
        ' A strictly greater test means a tie keeps the entry met first during enumeration. For
        ' counts A=3, B=5, C=5 met in that order, the card shows B's name followed by (5).
        For Each pair As KeyValuePair(Of Integer, Integer) In studentCount
            If pair.Value > topStudentCount Then
                topStudentCount = pair.Value
                lblTopStudentValue.Text = studentNames(pair.Key) & " (" & pair.Value.ToString() & ")"
            End If
        Next

        Dim topPeriodCount As Integer = 0
        For Each pair As KeyValuePair(Of Integer, Integer) In periodCount
            If pair.Value > topPeriodCount Then
                topPeriodCount = pair.Value
                Dim pName As String = periodNames(pair.Key)
                ' A blank period name falls back to the same numbered caption that
                ' PeriodFilterItem.ToString uses.
                If String.IsNullOrWhiteSpace(pName) Then pName = "الحصة " & pair.Key.ToString()
                lblTopPeriodValue.Text = pName & " (" & pair.Value.ToString() & ")"
            End If
        Next
    End Sub

    ''' <summary>
    ''' Manual search. Reloads with the current filters and shows failures in a message instead of
    ''' letting them escape the click.
    ''' </summary>
    Private Sub btnSearch_Click(sender As Object, e As EventArgs)
        Try
            LoadReport()
        Catch ex As Exception
            AppMsg.Error("تعذر تحميل تقرير التأخر:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the defaults used on Load (last 30 days, all periods, no student) and reloads. The
    ''' flag makes TextChanged skip this programmatic placeholder write.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As EventArgs)
        dtpFrom.Value = Date.Today.AddDays(-30)
        dtpTo.Value = Date.Today
        If cmbPeriod.Items.Count > 0 Then cmbPeriod.SelectedIndex = 0
        selectedStudentContactID = 0
        studentSearchInternalChange = True
        txtStudentSearch.Text = "اكتب اسم الطالب..."
        txtStudentSearch.ForeColor = Color.FromArgb(145, 150, 160)
        studentSearchInternalChange = False
        Try
            LoadReport()
        Catch ex As Exception
            AppMsg.Error("تعذر تحميل تقرير التأخر:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Exports the rows shown in the grid to an .xlsx file the user chooses, then offers to open
    ''' it. Nothing is exported when no data is bound or the grid has no rows.
    ''' </summary>
    Private Sub btnExcel_Click(sender As Object, e As EventArgs)
        If dgvReport.DataSource Is Nothing OrElse dgvReport.Rows.Count = 0 Then
            AppMsg.Warning("لا توجد بيانات لتصديرها.")
            Exit Sub
        End If

        Using dlg As New SaveFileDialog()
            dlg.Filter = "Excel Workbook (*.xlsx)|*.xlsx"
            ' The suggested file name carries a yyyyMMdd_HHmm stamp, so two exports in the same
            ' minute propose the same name.
            dlg.FileName = "تقرير_تأخر_الطلاب_" & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".xlsx"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Dim waitDialog As FrmPleaseWait = Nothing
            Dim tempLogoFile As String = ""
            Try
                waitDialog = FrmPleaseWait.ShowWait(Me, "جاري تصدير تقرير تأخر الطلاب إلى Excel...", "فضلاً انتظر")
                ' DoEvents lets the wait window paint before the long synchronous work starts on
                ' the UI thread.
                Application.DoEvents()

                Dim schoolName As String = ""
                Dim schoolCode As String = ""
                Dim educationDept As String = ""
                Dim principalName As String = ""
                ' Reads the school record that fills the letterhead; the name and education
                ' department are placed on rows 5 and 6.
                LoadSchoolInfoForReport(schoolName, schoolCode, educationDept, principalName)

                schoolName = schoolName.Trim()
                educationDept = educationDept.Trim()

                ' Period and report dates are written in the Um Al-Qura calendar, and the time
                ' uses the ar-SA culture's 12-hour format.
                Dim fromDateText As String = FormatUmmAlQuraDate(dtpFrom.Value.Date)
                Dim toDateText As String = FormatUmmAlQuraDate(dtpTo.Value.Date)
                Dim reportDateText As String = FormatUmmAlQuraDate(DateTime.Now)
                Dim reportTimeText As String = DateTime.Now.ToString("hh:mm:ss tt", CultureInfo.GetCultureInfo("ar-SA"))

                Dim darkBlue As XLColor = XLColor.FromHtml("#15445A")
                Dim gold As XLColor = XLColor.FromHtml("#C58A16")
                Dim softFill As XLColor = XLColor.FromHtml("#F7F9FB")
                Dim borderGray As XLColor = XLColor.FromHtml("#D9DEE5")

                Dim exportColumns As New List(Of DataGridViewColumn)()
                ' The export order differs from the grid: the day comes before the date. A column
                ' is taken only if it exists and is visible, and its HeaderText becomes the sheet
                ' header, so renaming a header in FormatReportColumns also renames it here.
                Dim orderedColumns() As String = {"DayName", "PermitDate", "StudentName", "GradeName", "ClassName", "PeriodName", "PermitTime", "Reason", "PermitNumber"}
                For Each columnName As String In orderedColumns
                    If dgvReport.Columns.Contains(columnName) AndAlso dgvReport.Columns(columnName).Visible Then
                        exportColumns.Add(dgvReport.Columns(columnName))
                    End If
                Next

                Using wb As New XLWorkbook()
                    Dim ws As IXLWorksheet = wb.Worksheets.Add("تقرير التأخر")
                    ' The sheet reads right to left, so column A is the rightmost printed column.
                    ' FitToPages(1, 0) scales the sheet to one page wide and as many pages tall as
                    ' the rows need.
                    ws.RightToLeft = True
                    ws.ShowGridLines = False
                    ws.PageSetup.PageOrientation = XLPageOrientation.Landscape
                    ws.PageSetup.PaperSize = XLPaperSize.A4Paper
                    ws.PageSetup.Margins.Top = 0.15
                    ws.PageSetup.Margins.Bottom = 0.15
                    ws.PageSetup.Margins.Left = 0.15
                    ws.PageSetup.Margins.Right = 0.15
                    ws.PageSetup.Margins.Header = 0
                    ws.PageSetup.Margins.Footer = 0
                    ws.PageSetup.FitToPages(1, 0)
                    ws.PageSetup.CenterHorizontally = True

                    ' Fixed widths for the nine sheet columns, matching the export columns by
                    ' position.
                    ws.Column(1).Width = 12
                    ws.Column(2).Width = 16
                    ws.Column(3).Width = 30
                    ws.Column(4).Width = 18
                    ws.Column(5).Width = 24
                    ws.Column(6).Width = 17
                    ws.Column(7).Width = 16
                    ws.Column(8).Width = 18
                    ws.Column(9).Width = 23

                    ' A4 Landscape 9 cols
                    ws.Range("A3:D3").Merge()
                    ws.Range("A4:D4").Merge()
                    ws.Range("A5:D5").Merge()
                    ws.Range("A6:D6").Merge()
                    ' Letterhead: rows 3 to 6 each merge A to D and hold two fixed heading lines,
                    ' then the education department and the school name.
                    ws.Cell("A3").Value = "المملكة العربية السعودية"
                    ws.Cell("A4").Value = "وزارة التعليم"
                    ws.Cell("A5").Value = educationDept
                    ws.Cell("A6").Value = schoolName

                    For r As Integer = 3 To 6
                        With ws.Cell(r, 1).Style
                            .Font.FontName = "Cairo"
                            .Font.Bold = True
                            ' Row 3 gets 12 pt, and rows 4 to 6 get 10.5 pt.
                            .Font.FontSize = If(r = 3, 12, 10.5)
                            .Font.FontColor = darkBlue
                            .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                            .Alignment.Vertical = XLAlignmentVerticalValues.Center
                            .Border.TopBorder = XLBorderStyleValues.None
                            .Border.BottomBorder = XLBorderStyleValues.None
                            .Border.LeftBorder = XLBorderStyleValues.None
                            .Border.RightBorder = XLBorderStyleValues.None
                        End With
                    Next

                    ws.Row(2).Height = 3
                    ws.Row(3).Height = 20
                    ws.Row(4).Height = 20
                    ws.Row(5).Height = 20
                    ws.Row(6).Height = 20
                    ' G3:I6 is left empty as the logo slot. AddLogoToExcelFile centres the picture
                    ' on this exact range, so the two must change together. Row 7 is merged,
                    ' filled dark blue and set to 3 pt to draw a rule under the letterhead.
                    ws.Range("G3:I6").Merge()
                    ws.Range("A7:I7").Merge()
                    ws.Row(7).Height = 3
                    ws.Range("A7:I7").Style.Fill.BackgroundColor = darkBlue
                    ws.Row(8).Height = 3

                    ' The report title spans C to G on row 9.
                    ws.Range("C9:G9").Merge()
                    ws.Cell("C9").Value = "تقرير تأخر الطلاب عن دخول الحصص"
                    With ws.Cell("C9").Style
                        .Font.FontName = "Cairo"
                        .Font.FontSize = 17
                        .Font.Bold = True
                        .Font.FontColor = darkBlue
                        .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                        .Alignment.Vertical = XLAlignmentVerticalValues.Center
                    End With
                    ws.Row(9).Height = 30

                    ' Row 10 splits into three merged blocks: report date (A:B), period range
                    ' (C:G, in gold) and report time (H:I). Each cell is set to text format ("@")
                    ' before its value, so the slash-separated dates are stored as text.
                    ws.Range("A10:B10").Merge()
                    ws.Range("C10:G10").Merge()
                    ws.Range("H10:I10").Merge()
                    ws.Cell("A10").Style.NumberFormat.Format = "@"
                    ws.Cell("A10").Value = "تاريخ التقرير: " & reportDateText
                    With ws.Cell("A10").Style
                        .Font.FontName = "Cairo"
                        .Font.FontSize = 9
                        .Font.Bold = True
                        .Font.FontColor = darkBlue
                        .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                        .Alignment.Vertical = XLAlignmentVerticalValues.Center
                    End With
                    ws.Cell("C10").Style.NumberFormat.Format = "@"
                    ws.Cell("C10").Value = "للفترة من " & fromDateText & " إلى " & toDateText
                    With ws.Cell("C10").Style
                        .Font.FontName = "Cairo"
                        .Font.FontSize = 9
                        .Font.Bold = True
                        .Font.FontColor = gold
                        .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                        .Alignment.Vertical = XLAlignmentVerticalValues.Center
                    End With
                    ws.Cell("H10").Style.NumberFormat.Format = "@"
                    ws.Cell("H10").Value = "وقت التقرير: " & reportTimeText
                    With ws.Cell("H10").Style
                        .Font.FontName = "Cairo"
                        .Font.FontSize = 9
                        .Font.Bold = True
                        .Font.FontColor = darkBlue
                        .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                        .Alignment.Vertical = XLAlignmentVerticalValues.Center
                    End With
                    ws.Row(10).Height = 22
                    ws.Row(11).Height = 3

                    ' Headers go on row 12 and data starts on row 13; each header cell takes the
                    ' grid column's HeaderText.
                    Dim headerRow As Integer = 12
                    For c As Integer = 0 To exportColumns.Count - 1
                        Dim cell As IXLCell = ws.Cell(headerRow, c + 1)
                        cell.Value = exportColumns(c).HeaderText
                        With cell.Style
                            .Font.FontName = "Cairo"
                            .Font.FontSize = 9.5
                            .Font.Bold = True
                            .Font.FontColor = XLColor.White
                            .Fill.BackgroundColor = darkBlue
                            .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                            .Alignment.Vertical = XLAlignmentVerticalValues.Center
                            .Border.TopBorder = XLBorderStyleValues.Thin
                            .Border.BottomBorder = XLBorderStyleValues.Thin
                            .Border.LeftBorder = XLBorderStyleValues.Thin
                            .Border.RightBorder = XLBorderStyleValues.Thin
                            .Border.TopBorderColor = XLColor.White
                            .Border.BottomBorderColor = XLColor.White
                            .Border.LeftBorderColor = XLColor.White
                            .Border.RightBorderColor = XLColor.White
                        End With
                    Next
                    ws.Row(headerRow).Height = 25

                    ' Reads raw cell values from the grid rows rather than their displayed text,
                    ' so the display formats are applied again here: dates become Um Al-Qura
                    ' strings and times use ar-SA hh:mm tt. NULLs become empty strings, and each
                    ' value is written as text.
                    For r As Integer = 0 To dgvReport.Rows.Count - 1
                        For c As Integer = 0 To exportColumns.Count - 1
                            Dim source As DataGridViewColumn = exportColumns(c)
                            Dim key As String = source.DataPropertyName
                            ' The data property name identifies the column, with Name as the
                            ' fallback for an unbound column.
                            If String.IsNullOrWhiteSpace(key) Then key = source.Name
                            Dim val As Object = dgvReport.Rows(r).Cells(source.Index).Value
                            Dim cell As IXLCell = ws.Cell(headerRow + 1 + r, c + 1)

                            cell.Style.NumberFormat.Format = "@"

                            If String.Equals(key, "PermitDate", StringComparison.OrdinalIgnoreCase) Then
                                If val IsNot Nothing AndAlso val IsNot DBNull.Value Then
                                    cell.Value = FormatUmmAlQuraDate(Convert.ToDateTime(val))
                                Else
                                    cell.Value = ""
                                End If
                            ElseIf String.Equals(key, "PermitTime", StringComparison.OrdinalIgnoreCase) Then
                                If val IsNot Nothing AndAlso val IsNot DBNull.Value Then
                                    cell.Value = Convert.ToDateTime(val).ToString("hh:mm tt", CultureInfo.GetCultureInfo("ar-SA"))
                                Else
                                    cell.Value = ""
                                End If
                            ElseIf val Is Nothing OrElse val Is DBNull.Value Then
                                cell.Value = ""
                            Else
                                cell.Value = Convert.ToString(val)
                            End If

                            With cell.Style
                                .Font.FontName = "Cairo"
                                .Font.FontSize = 9
                                .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                                .Alignment.Vertical = XLAlignmentVerticalValues.Center
                                .Border.TopBorder = XLBorderStyleValues.Thin
                                .Border.BottomBorder = XLBorderStyleValues.Thin
                                .Border.LeftBorder = XLBorderStyleValues.Thin
                                .Border.RightBorder = XLBorderStyleValues.Thin
                                .Border.TopBorderColor = borderGray
                                .Border.BottomBorderColor = borderGray
                                .Border.LeftBorderColor = borderGray
                                .Border.RightBorderColor = borderGray
                            End With

                            ' Odd indexes shade the second, fourth and later data rows, giving
                            ' banded rows.
                            If r Mod 2 = 1 Then
                                cell.Style.Fill.BackgroundColor = softFill
                            End If
                        Next
                        ws.Row(headerRow + 1 + r).Height = 21
                    Next

                    ' footerLine is the first row below the data. With 5 rows, the data fills rows
                    ' 13 to 17, a medium dark rule tops row 18, the footer text sits on row 19,
                    ' and the print area becomes A1:I19.
                    Dim footerLine As Integer = headerRow + dgvReport.Rows.Count + 1
                    ws.Range(footerLine, 1, footerLine, 9).Style.Border.TopBorder = XLBorderStyleValues.Medium
                    ws.Range(footerLine, 1, footerLine, 9).Style.Border.TopBorderColor = darkBlue

                    Dim footerRow As Integer = footerLine + 1
                    ' Three merged footer blocks of three columns each; the page caption is fixed
                    ' text, not a page-number field.
                    ws.Range(footerRow, 1, footerRow, 3).Merge()
                    ws.Range(footerRow, 4, footerRow, 6).Merge()
                    ws.Range(footerRow, 7, footerRow, 9).Merge()
                    ws.Cell(footerRow, 1).Value = "تم إصدار هذا التقرير آليًا من النظام"
                    ws.Cell(footerRow, 4).Value = "صفحة 1 من 1"
                    ws.Cell(footerRow, 7).Value = "نظام DRAVOVO لإدارة المدارس"
                    For Each fc As IXLCell In {ws.Cell(footerRow, 1), ws.Cell(footerRow, 4), ws.Cell(footerRow, 7)}
                        With fc.Style
                            .Font.FontName = "Cairo"
                            .Font.FontSize = 8
                            .Font.FontColor = darkBlue
                            .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                            .Alignment.Vertical = XLAlignmentVerticalValues.Center
                        End With
                    Next
                    ws.Row(footerRow).Height = 20

                    ' Replaces any print area with A1 through the footer row.
                    ws.PageSetup.PrintAreas.Clear()
                    ws.PageSetup.PrintAreas.Add("A1:I" & footerRow.ToString())
                    ' The file is saved before the logo step because AddLogoToExcelFile reopens
                    ' the saved file through Excel automation.
                    wb.SaveAs(dlg.FileName)
                End Using

                tempLogoFile = SaveMoeLogoToTempFile()
                ' The logo is optional: if the resource is missing or cannot be written, the
                ' workbook is kept without it.
                If tempLogoFile <> "" AndAlso File.Exists(tempLogoFile) Then AddLogoToExcelFile(dlg.FileName, tempLogoFile)

                ' The wait window is closed before the prompt so it does not sit over the
                ' confirmation.
                FrmPleaseWait.CloseWait(waitDialog)
                waitDialog = Nothing

                If AppMsg.Confirm("تم تصدير تقرير تأخر الطلاب بنجاح." & vbCrLf & vbCrLf & "هل تريد فتح ملف Excel الآن؟") = DialogResult.Yes Then
                    Process.Start(dlg.FileName)
                End If
            Catch ex As Exception
                ' On failure the wait window is closed first so the error message is not hidden
                ' behind it.
                FrmPleaseWait.CloseWait(waitDialog)
                waitDialog = Nothing
                AppMsg.Error("تعذر تصدير التقرير:" & vbCrLf & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Builds the same single-sheet report as btnExcel_Click and saves it to outputFile for the PDF
    ''' export. The two methods hold separate copies of the layout, so the Excel and PDF outputs
    ''' match only while both are edited together.
    ''' </summary>
    Private Sub CreateLateStudentsReportWorkbook(outputFile As String)
        Dim schoolName As String = ""
        Dim schoolCode As String = ""
        Dim educationDept As String = ""
        Dim principalName As String = ""
        LoadSchoolInfoForReport(schoolName, schoolCode, educationDept, principalName)

        schoolName = schoolName.Trim()
        educationDept = educationDept.Trim()

        ' Same inputs as the Excel export: Um Al-Qura dates for the period and report date, and
        ' ar-SA time for the report time.
        Dim fromDateText As String = FormatUmmAlQuraDate(dtpFrom.Value.Date)
        Dim toDateText As String = FormatUmmAlQuraDate(dtpTo.Value.Date)
        Dim reportDateText As String = FormatUmmAlQuraDate(DateTime.Now)
        Dim reportTimeText As String = DateTime.Now.ToString("hh:mm:ss tt", CultureInfo.GetCultureInfo("ar-SA"))

        Dim darkBlue As XLColor = XLColor.FromHtml("#15445A")
        Dim gold As XLColor = XLColor.FromHtml("#C58A16")
        Dim softFill As XLColor = XLColor.FromHtml("#F7F9FB")
        Dim borderGray As XLColor = XLColor.FromHtml("#D9DEE5")

        Dim exportColumns As New List(Of DataGridViewColumn)()
        ' Same column order as the Excel export, with the day before the date and visible columns
        ' only.
        Dim orderedColumns() As String = {"DayName", "PermitDate", "StudentName", "GradeName", "ClassName", "PeriodName", "PermitTime", "Reason", "PermitNumber"}
        For Each columnName As String In orderedColumns
            If dgvReport.Columns.Contains(columnName) AndAlso dgvReport.Columns(columnName).Visible Then
                exportColumns.Add(dgvReport.Columns(columnName))
            End If
        Next

        Using wb As New XLWorkbook()
            Dim ws As IXLWorksheet = wb.Worksheets.Add("تقرير التأخر")
            ws.RightToLeft = True
            ws.ShowGridLines = False
            ws.PageSetup.PageOrientation = XLPageOrientation.Landscape
            ws.PageSetup.PaperSize = XLPaperSize.A4Paper
            ws.PageSetup.Margins.Top = 0.15
            ws.PageSetup.Margins.Bottom = 0.15
            ws.PageSetup.Margins.Left = 0.15
            ws.PageSetup.Margins.Right = 0.15
            ws.PageSetup.Margins.Header = 0
            ws.PageSetup.Margins.Footer = 0
            ' One page wide with no height limit, so a long report continues onto further
            ' full-width pages.
            ws.PageSetup.FitToPages(1, 0)
            ws.PageSetup.CenterHorizontally = True

            ws.Column(1).Width = 12
            ws.Column(2).Width = 16
            ws.Column(3).Width = 30
            ws.Column(4).Width = 18
            ws.Column(5).Width = 24
            ws.Column(6).Width = 17
            ws.Column(7).Width = 16
            ws.Column(8).Width = 18
            ws.Column(9).Width = 23

            ' Letterhead rows 3 to 6, identical to the Excel export.
            ws.Range("A3:D3").Merge()
            ws.Range("A4:D4").Merge()
            ws.Range("A5:D5").Merge()
            ws.Range("A6:D6").Merge()
            ws.Cell("A3").Value = "المملكة العربية السعودية"
            ws.Cell("A4").Value = "وزارة التعليم"
            ws.Cell("A5").Value = educationDept
            ws.Cell("A6").Value = schoolName

            For r As Integer = 3 To 6
                With ws.Cell(r, 1).Style
                    .Font.FontName = "Cairo"
                    .Font.Bold = True
                    .Font.FontSize = If(r = 3, 12, 10.5)
                    .Font.FontColor = darkBlue
                    .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                    .Alignment.Vertical = XLAlignmentVerticalValues.Center
                    .Border.TopBorder = XLBorderStyleValues.None
                    .Border.BottomBorder = XLBorderStyleValues.None
                    .Border.LeftBorder = XLBorderStyleValues.None
                    .Border.RightBorder = XLBorderStyleValues.None
                End With
            Next

            ws.Row(2).Height = 3
            ws.Row(3).Height = 20
            ws.Row(4).Height = 20
            ws.Row(5).Height = 20
            ws.Row(6).Height = 20
            ' The PDF path also places the logo on G3:I6, so this merge must stay in step with
            ' AddLogoToExcelFile.
            ws.Range("G3:I6").Merge()
            ws.Range("A7:I7").Merge()
            ws.Row(7).Height = 3
            ws.Range("A7:I7").Style.Fill.BackgroundColor = darkBlue
            ws.Row(8).Height = 3

            ws.Range("C9:G9").Merge()
            ws.Cell("C9").Value = "تقرير تأخر الطلاب عن دخول الحصص"
            With ws.Cell("C9").Style
                .Font.FontName = "Cairo"
                .Font.FontSize = 17
                .Font.Bold = True
                .Font.FontColor = darkBlue
                .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                .Alignment.Vertical = XLAlignmentVerticalValues.Center
            End With
            ws.Row(9).Height = 30

            ws.Range("A10:B10").Merge()
            ws.Range("C10:G10").Merge()
            ws.Range("H10:I10").Merge()
            ws.Cell("A10").Style.NumberFormat.Format = "@"
            ws.Cell("A10").Value = "تاريخ التقرير: " & reportDateText
            With ws.Cell("A10").Style
                .Font.FontName = "Cairo"
                .Font.FontSize = 9
                .Font.Bold = True
                .Font.FontColor = darkBlue
                .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                .Alignment.Vertical = XLAlignmentVerticalValues.Center
            End With
            ws.Cell("C10").Style.NumberFormat.Format = "@"
            ws.Cell("C10").Value = "للفترة من " & fromDateText & " إلى " & toDateText
            With ws.Cell("C10").Style
                .Font.FontName = "Cairo"
                .Font.FontSize = 9
                .Font.Bold = True
                .Font.FontColor = gold
                .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                .Alignment.Vertical = XLAlignmentVerticalValues.Center
            End With
            ws.Cell("H10").Style.NumberFormat.Format = "@"
            ws.Cell("H10").Value = "وقت التقرير: " & reportTimeText
            With ws.Cell("H10").Style
                .Font.FontName = "Cairo"
                .Font.FontSize = 9
                .Font.Bold = True
                .Font.FontColor = darkBlue
                .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                .Alignment.Vertical = XLAlignmentVerticalValues.Center
            End With
            ws.Row(10).Height = 22
            ws.Row(11).Height = 3

            Dim headerRow As Integer = 12
            For c As Integer = 0 To exportColumns.Count - 1
                Dim cell As IXLCell = ws.Cell(headerRow, c + 1)
                cell.Value = exportColumns(c).HeaderText
                With cell.Style
                    .Font.FontName = "Cairo"
                    .Font.FontSize = 9.5
                    .Font.Bold = True
                    .Font.FontColor = XLColor.White
                    .Fill.BackgroundColor = darkBlue
                    .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                    .Alignment.Vertical = XLAlignmentVerticalValues.Center
                    .Border.TopBorder = XLBorderStyleValues.Thin
                    .Border.BottomBorder = XLBorderStyleValues.Thin
                    .Border.LeftBorder = XLBorderStyleValues.Thin
                    .Border.RightBorder = XLBorderStyleValues.Thin
                    .Border.TopBorderColor = XLColor.White
                    .Border.BottomBorderColor = XLColor.White
                    .Border.LeftBorderColor = XLColor.White
                    .Border.RightBorderColor = XLColor.White
                End With
            Next
            ws.Row(headerRow).Height = 25

            ' Data rows start at row 13 and hold text only, with dates and times converted as in
            ' the Excel export.
            For r As Integer = 0 To dgvReport.Rows.Count - 1
                For c As Integer = 0 To exportColumns.Count - 1
                    Dim source As DataGridViewColumn = exportColumns(c)
                    Dim key As String = source.DataPropertyName
                    If String.IsNullOrWhiteSpace(key) Then key = source.Name
                    Dim val As Object = dgvReport.Rows(r).Cells(source.Index).Value
                    Dim cell As IXLCell = ws.Cell(headerRow + 1 + r, c + 1)
                    cell.Style.NumberFormat.Format = "@"

                    If String.Equals(key, "PermitDate", StringComparison.OrdinalIgnoreCase) Then
                        If val IsNot Nothing AndAlso val IsNot DBNull.Value Then
                            cell.Value = FormatUmmAlQuraDate(Convert.ToDateTime(val))
                        Else
                            cell.Value = ""
                        End If
                    ElseIf String.Equals(key, "PermitTime", StringComparison.OrdinalIgnoreCase) Then
                        If val IsNot Nothing AndAlso val IsNot DBNull.Value Then
                            cell.Value = Convert.ToDateTime(val).ToString("hh:mm tt", CultureInfo.GetCultureInfo("ar-SA"))
                        Else
                            cell.Value = ""
                        End If
                    ElseIf val Is Nothing OrElse val Is DBNull.Value Then
                        cell.Value = ""
                    Else
                        cell.Value = Convert.ToString(val)
                    End If

                    With cell.Style
                        .Font.FontName = "Cairo"
                        .Font.FontSize = 9
                        .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                        .Alignment.Vertical = XLAlignmentVerticalValues.Center
                        .Border.TopBorder = XLBorderStyleValues.Thin
                        .Border.BottomBorder = XLBorderStyleValues.Thin
                        .Border.LeftBorder = XLBorderStyleValues.Thin
                        .Border.RightBorder = XLBorderStyleValues.Thin
                        .Border.TopBorderColor = borderGray
                        .Border.BottomBorderColor = borderGray
                        .Border.LeftBorderColor = borderGray
                        .Border.RightBorderColor = borderGray
                    End With

                    If r Mod 2 = 1 Then
                        cell.Style.Fill.BackgroundColor = softFill
                    End If
                Next
                ws.Row(headerRow + 1 + r).Height = 21
            Next

            ' With 5 data rows the rule tops row 18 and the footer sits on row 19, as in the Excel
            ' export.
            Dim footerLine As Integer = headerRow + dgvReport.Rows.Count + 1
            ws.Range(footerLine, 1, footerLine, 9).Style.Border.TopBorder = XLBorderStyleValues.Medium
            ws.Range(footerLine, 1, footerLine, 9).Style.Border.TopBorderColor = darkBlue

            Dim footerRow As Integer = footerLine + 1
            ws.Range(footerRow, 1, footerRow, 3).Merge()
            ws.Range(footerRow, 4, footerRow, 6).Merge()
            ws.Range(footerRow, 7, footerRow, 9).Merge()
            ws.Cell(footerRow, 1).Value = "تم إصدار هذا التقرير آليًا من النظام"
            ws.Cell(footerRow, 4).Value = "صفحة 1 من 1"
            ws.Cell(footerRow, 7).Value = "نظام DRAVOVO لإدارة المدارس"
            For Each fc As IXLCell In {ws.Cell(footerRow, 1), ws.Cell(footerRow, 4), ws.Cell(footerRow, 7)}
                With fc.Style
                    .Font.FontName = "Cairo"
                    .Font.FontSize = 8
                    .Font.FontColor = darkBlue
                    .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                    .Alignment.Vertical = XLAlignmentVerticalValues.Center
                End With
            Next
            ws.Row(footerRow).Height = 20

            ws.PageSetup.PrintAreas.Clear()
            ' ExportExcelFileToPdf keeps print areas in force, so this A1-to-footer range is what
            ' reaches the PDF.
            ws.PageSetup.PrintAreas.Add("A1:I" & footerRow.ToString())
            wb.SaveAs(outputFile)
        End Using
    End Sub

    ''' <summary>
    ''' Exports to PDF in three steps: build a temporary workbook, add the logo, then print it to
    ''' the chosen path through Excel automation. The temporary workbook is deleted on both success
    ''' and failure.
    ''' </summary>
    Private Sub btnPdf_Click(sender As Object, e As EventArgs)
        If dgvReport.DataSource Is Nothing OrElse dgvReport.Rows.Count = 0 Then
            AppMsg.Warning("لا توجد بيانات لتصديرها.")
            Exit Sub
        End If

        Using dlg As New SaveFileDialog()
            dlg.Title = "حفظ تقرير تأخر الطلاب PDF"
            dlg.Filter = "PDF (*.pdf)|*.pdf"
            dlg.DefaultExt = "pdf"
            dlg.AddExtension = True
            dlg.FileName = "تقرير_تأخر_الطلاب_" & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".pdf"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Dim waitDialog As FrmPleaseWait = Nothing
            Dim xlsxTemp As String = ""
            Dim logoTemp As String = ""
            Try
                waitDialog = FrmPleaseWait.ShowWait(Me, "جاري تصدير تقرير تأخر الطلاب إلى PDF...", "فضلاً انتظر")
                Application.DoEvents()

                ' A GUID in the temp name keeps repeated or overlapping exports from writing the
                ' same file.
                xlsxTemp = Path.Combine(Path.GetTempPath(), "DRAVOVO_LateStudents_" & Guid.NewGuid().ToString("N") & ".xlsx")
                CreateLateStudentsReportWorkbook(xlsxTemp)

                logoTemp = SaveMoeLogoToTempFile()
                If logoTemp <> "" AndAlso File.Exists(logoTemp) Then AddLogoToExcelFile(xlsxTemp, logoTemp)

                ExportExcelFileToPdf(xlsxTemp, dlg.FileName)

                ' Deletion errors are swallowed so a locked temp file does not turn a finished
                ' export into a failure message.
                Try
                    If File.Exists(xlsxTemp) Then File.Delete(xlsxTemp)
                Catch
                End Try

                FrmPleaseWait.CloseWait(waitDialog)
                waitDialog = Nothing

                If AppMsg.Confirm("تم تصدير تقرير تأخر الطلاب إلى PDF بنجاح." & vbCrLf & vbCrLf & "هل تريد فتح ملف PDF الآن؟") = DialogResult.Yes Then
                    Process.Start(dlg.FileName)
                End If
            Catch ex As Exception
                FrmPleaseWait.CloseWait(waitDialog)
                waitDialog = Nothing
                ' Cleanup runs here too, and a failed delete must not replace the original error
                ' message.
                Try
                    If xlsxTemp <> "" AndAlso File.Exists(xlsxTemp) Then File.Delete(xlsxTemp)
                Catch
                End Try
                AppMsg.Error("تعذر تصدير التقرير إلى PDF:" & vbCrLf & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Opens excelFile in a hidden Excel instance through late-bound COM and writes it out as PDF.
    ''' CreateObject throws when Excel is not available, and the caller shows that message.
    ''' </summary>
    Private Sub ExportExcelFileToPdf(excelFile As String, pdfFile As String)
        Dim excelApp As Object = Nothing
        Dim workbook As Object = Nothing

        Try
            excelApp = CreateObject("Excel.Application")
            excelApp.Visible = False
            excelApp.DisplayAlerts = False
            workbook = excelApp.Workbooks.Open(excelFile)
            ' ExportAsFixedFormat arguments: type 0 is PDF, quality 0 is standard, True includes
            ' document properties, and False keeps print areas in force so only the defined area
            ' is printed.
            workbook.ExportAsFixedFormat(0, pdfFile, 0, True, False)
        Finally
            If workbook IsNot Nothing Then
                Try
                    workbook.Close(False)
                Catch
                End Try
            End If
            If excelApp IsNot Nothing Then
                Try
                    excelApp.Quit()
                Catch
                End Try
            End If
            workbook = Nothing
            excelApp = Nothing
            ' Dropping the references and forcing a collection with finalizers lets the COM
            ' wrappers release Excel so the hidden process can exit.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Date pickers show yyyy/MM/dd, the same pattern as the grid's date column and the status
    ''' line.
    ''' </summary>
    Private Function CreateDatePicker() As DateTimePicker
        Return New DateTimePicker() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4, 1, 4, 3),
            .Height = 26,
            .Format = DateTimePickerFormat.Custom,
            .CustomFormat = "yyyy/MM/dd",
            .Font = New Font("Cairo", 8.0!, FontStyle.Regular),
            .RightToLeft = RightToLeft.No,
            .RightToLeftLayout = False
        }
    End Function

    ''' <summary>
    ''' DropDownList stops free typing, so SelectedItem is one of the PeriodFilterItem objects added
    ''' in LoadPeriodsFilter, or nothing.
    ''' </summary>
    Private Function CreateCombo() As ComboBox
        Return New ComboBox() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4, 1, 4, 3),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Cairo", 8.0!, FontStyle.Regular),
            .RightToLeft = RightToLeft.Yes
        }
    End Function

    Private Function CreateFieldLabel(textValue As String) As Label
        Dim fieldLabel As New Label()
        fieldLabel.Text = textValue
        fieldLabel.Dock = DockStyle.Fill
        fieldLabel.Font = New Font("Cairo", 7.5!, FontStyle.Bold)
        fieldLabel.ForeColor = Navy
        fieldLabel.TextAlign = ContentAlignment.MiddleCenter
        fieldLabel.RightToLeft = RightToLeft.Yes
        fieldLabel.Dock = DockStyle.Fill
        fieldLabel.Margin = New Padding(4, 0, 4, 0)
        fieldLabel.Padding = New Padding(0)
        Return fieldLabel
    End Function

    ''' <summary>
    ''' With Dock set to None and anchors on top, left and right, the button stretches to its
    ''' column's width but keeps its 25 px height at the top of the cell.
    ''' </summary>
    Private Function CreateButton(textValue As String, buttonColor As Color) As Button
        Dim actionButton As New Button()
        actionButton.Text = textValue
        actionButton.Dock = DockStyle.None
        actionButton.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        actionButton.Height = 25
        actionButton.Margin = New Padding(4, 1, 4, 2)
        actionButton.Font = New Font("Cairo", 7.5!, FontStyle.Bold)
        actionButton.BackColor = buttonColor
        actionButton.ForeColor = Color.White
        actionButton.FlatStyle = FlatStyle.Flat
        actionButton.FlatAppearance.BorderSize = 0
        actionButton.Cursor = Cursors.Hand
        actionButton.UseVisualStyleBackColor = False
        actionButton.RightToLeft = RightToLeft.Yes
        actionButton.TextAlign = ContentAlignment.MiddleCenter
        Return actionButton
    End Function

    ''' <summary>
    ''' Sets the header text and relative fill weight when the column exists, and does nothing
    ''' otherwise.
    ''' </summary>
    Private Sub SetColumn(columnName As String, headerText As String, fillWeight As Single)
        If dgvReport.Columns.Contains(columnName) Then
            dgvReport.Columns(columnName).HeaderText = headerText
            dgvReport.Columns(columnName).FillWeight = fillWeight
        End If
    End Sub

    Private Sub HideColumn(columnName As String)
        If dgvReport.Columns.Contains(columnName) Then
            dgvReport.Columns(columnName).Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Returns the school fields through ByRef outputs. Each output is first reset to an empty
    ''' string, so callers get empty strings when SchoolInfo has no rows; otherwise the row with the
    ''' highest SchoolID supplies trimmed values, with NULLs turned into empty strings by ISNULL.
    ''' </summary>
    Private Sub LoadSchoolInfoForReport(ByRef schoolName As String,
                                        ByRef schoolCode As String,
                                        ByRef educationDept As String,
                                        ByRef principalName As String)
        schoolName = ""
        schoolCode = ""
        educationDept = ""
        principalName = ""

        Using cn As New SqlConnection(ConnectionString)
            cn.Open()
            Dim sql As String =
                "SELECT TOP 1 " &
                "ISNULL(SchoolName,N'') AS SchoolName, " &
                "ISNULL(SchoolCode,N'') AS SchoolCode, " &
                "ISNULL(EducationDept,N'') AS EducationDept, " &
                "ISNULL(PrincipalName,N'') AS PrincipalName " &
                "FROM SchoolInfo ORDER BY SchoolID DESC"
            Using cmd As New SqlCommand(sql, cn)
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    If dr.Read() Then
                        schoolName = Convert.ToString(dr("SchoolName")).Trim()
                        schoolCode = Convert.ToString(dr("SchoolCode")).Trim()
                        educationDept = Convert.ToString(dr("EducationDept")).Trim()
                        principalName = Convert.ToString(dr("PrincipalName")).Trim()
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes the embedded MOE_Logo resource to a PNG in the temp folder and returns its path, or
    ''' an empty string if the resource is absent or any step fails. The file name is fixed, so each
    ''' export overwrites the previous copy.
    ''' </summary>
    Private Function SaveMoeLogoToTempFile() As String
        Try
            Using img As Image = TryCast(My.Resources.ResourceManager.GetObject("MOE_Logo"), Image)
                If img Is Nothing Then Return ""

                Dim tempFile As String = Path.Combine(Path.GetTempPath(), "DRAVOVO_MOE_Logo.png")
                Using bmp As New Bitmap(img)
                    bmp.Save(tempFile, Imaging.ImageFormat.Png)
                End Using
                Return tempFile
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Formats a Gregorian date as year/month/day in the Um Al-Qura calendar, padding month and day
    ''' to two digits, so month 3 and day 5 become 03 and 05. UmAlQuraCalendar covers a limited
    ''' range and throws outside it; the Catch then returns the Gregorian date in the same pattern.
    ''' </summary>
    Private Function FormatUmmAlQuraDate(value As Date) As String
        Try
            Dim hijri As New UmAlQuraCalendar()
            Dim hYear As Integer = hijri.GetYear(value)
            Dim hMonth As Integer = hijri.GetMonth(value)
            Dim hDay As Integer = hijri.GetDayOfMonth(value)
            Return hYear.ToString("0000") & "/" & hMonth.ToString("00") & "/" & hDay.ToString("00")
        Catch
            Return value.ToString("yyyy/MM/dd")
        End Try
    End Function

    ''' <summary>
    ''' Reopens the saved workbook in hidden Excel, sets the zoom for the first sheet to 85 percent,
    ''' embeds the logo centred on G3:I6 and saves. The picture is placed through Excel's shape API.
    ''' </summary>
    Private Sub AddLogoToExcelFile(excelFile As String, logoFile As String)
        Dim excelApp As Object = Nothing
        Dim workbook As Object = Nothing
        Dim worksheet As Object = Nothing

        Try
            excelApp = CreateObject("Excel.Application")
            excelApp.Visible = False
            excelApp.DisplayAlerts = False
            workbook = excelApp.Workbooks.Open(excelFile)
            worksheet = workbook.Worksheets(1)
            worksheet.Activate()
            excelApp.ActiveWindow.Zoom = 85

            ' Positions are in points. G3:I6 spans four rows of 20 pt, 80 pt in all, so a 115 pt
            ' logo gets a top 17.5 pt above the range and extends equally past both edges.
            ' Horizontally it is centred the same way on the three columns' combined width.
            Dim logoRange As Object = worksheet.Range("G3:I6")
            Dim logoWidth As Double = 145
            Dim logoHeight As Double = 115
            Dim logoLeft As Double = logoRange.Left + ((logoRange.Width - logoWidth) / 2)
            Dim logoTop As Double = logoRange.Top + ((logoRange.Height - logoHeight) / 2)

            ' The arguments False and True embed the picture in the workbook instead of linking
            ' it, so later overwrites of the temp logo do not affect saved reports.
            worksheet.Shapes.AddPicture(logoFile, False, True, logoLeft, logoTop, logoWidth, logoHeight)
            workbook.Save()
        Finally
            If workbook IsNot Nothing Then
                Try
                    workbook.Close(False)
                Catch
                End Try
            End If
            If excelApp IsNot Nothing Then
                Try
                    excelApp.Quit()
                Catch
                End Try
            End If
            worksheet = Nothing
            workbook = Nothing
            excelApp = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

End Class
