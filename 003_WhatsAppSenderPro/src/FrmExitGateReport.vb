' Builds a right-to-left report screen over student exit permits and the gate scan log, loads rows
' from SQL Server for the chosen filter and date range, and exports what the grid shows to Excel
' or PDF. Every filter click, date change or refresh ends in LoadReport. LoadReport makes sure the
' supporting tables exist, fills _reportTable from the SQL that BuildReportSql picks for
' _currentFilter, binds it to the grid and refreshes the summary cards on the same open
' connection. Typing a search only re-filters that table's DefaultView in memory. Both exports
' build a ClosedXML workbook from the grid, then drive Excel through late-bound COM to add a logo
' and, for PDF, to convert the saved workbook.
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Globalization
Imports System.IO
Imports ClosedXML.Excel

Partial Public Class FrmExitGateReport

    ''' <summary>
    ''' Key of the active filter, normally one of TODAY_EXITED, REJECTED, USED or UNUSED.
    ''' BuildReportSql, the button highlighting and the export title all branch on it, and any other
    ''' value falls into their default cases.
    ''' </summary>
    Private _currentFilter As String = "TODAY_EXITED"
    ''' <summary>
    ''' Last table loaded by LoadReport and bound to the grid. It stays Nothing until the first
    ''' successful load, which is why ApplySearchFilter checks it before touching its DefaultView.
    ''' </summary>
    Private _reportTable As DataTable
    ''' <summary>
    ''' Index of the next grid row to draw, carried across PrintPage calls so each page resumes
    ''' where the previous one stopped; Report_BeginPrint resets it to 0.
    ''' </summary>
    Private _printRowIndex As Integer = 0

    ''' <summary>
    ''' Sets the form-wide look and right-to-left layout, then builds every control before the Load
    ''' handler is attached, so the pickers and grid exist by the time FrmExitGateReport_Load
    ''' touches them.
    ''' </summary>
    Public Sub New()
        Text = "DRAVOVO - تقرير بوابة خروج الطلاب"
        StartPosition = FormStartPosition.CenterScreen
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(1150, 700)
        BackColor = Color.FromArgb(247, 250, 253)
        Font = New Font("Cairo", 8.5F, FontStyle.Regular)
        RightToLeft = RightToLeft.Yes
        RightToLeftLayout = True
        ' KeyPreview lets the form receive Escape even while the grid or the search box has focus.
        KeyPreview = True
        BuildScreen()
        AddHandler Load, AddressOf FrmExitGateReport_Load
        AddHandler KeyDown, AddressOf FrmExitGateReport_KeyDown
    End Sub

    ''' <summary>
    ''' Stacks five rows: header, filter bar, summary cards, grid and footer. Heights are fixed in
    ''' pixels except the grid row, which takes all remaining height as the window is resized.
    ''' </summary>
    Private Sub BuildScreen()
        Dim root As New TableLayoutPanel()
        root.Dock = DockStyle.Fill
        root.Padding = New Padding(14)
        root.BackColor = BackColor
        root.ColumnCount = 1
        root.RowCount = 5

        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 66))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 118))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 105))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))

        root.Controls.Add(BuildHeader(), 0, 0)
        root.Controls.Add(BuildFilterBar(), 0, 1)
        root.Controls.Add(BuildSummaryCards(), 0, 2)
        root.Controls.Add(BuildGridCard(), 0, 3)

        Dim footer As New Panel()
        footer.Dock = DockStyle.Fill
        footer.BackColor = BackColor

        lblStatus = New Label()
        lblStatus.AutoSize = False
        lblStatus.Width = 420
        lblStatus.Height = 28
        ' Left is computed against the panel's not-yet-docked width, which puts the label's right
        ' edge on the panel's right edge. The Right anchor then keeps that edge pinned once the
        ' footer is stretched to the full window width.
        lblStatus.Left = footer.Width - lblStatus.Width
        lblStatus.Top = 0
        lblStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblStatus.Text = "جاهز"
        lblStatus.ForeColor = Color.FromArgb(85, 100, 120)
        lblStatus.TextAlign = ContentAlignment.MiddleRight

        btnClose = CreateUnifiedBackButton()
        btnClose.Left = 0
        btnClose.Top = 0
        btnClose.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        ' The back button closes the form, the same as pressing Escape.
        AddHandler btnClose.Click, Sub() Close()

        footer.Controls.Add(lblStatus)
        footer.Controls.Add(btnClose)

        root.Controls.Add(footer, 0, 4)
        Controls.Add(root)
    End Sub

    Private Function BuildHeader() As Control
        Dim card = CreateCard()
        card.Padding = New Padding(14, 8, 14, 8)

        Dim lblTitle As New Label()
        lblTitle.Dock = DockStyle.Fill
        lblTitle.Text = "تقرير بوابة خروج الطلاب"
        lblTitle.Font = New Font("Cairo", 16, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(24, 92, 160)
        lblTitle.TextAlign = ContentAlignment.MiddleCenter

        card.Controls.Add(lblTitle)
        Return card
    End Function

    ''' <summary>
    ''' Builds two stacked rows: four filter buttons plus refresh on top, and the date range, search
    ''' box and export buttons below. It also wires every control to its reload, search or export
    ''' handler, so this is the only place that connects the UI to the report logic.
    ''' </summary>
    Private Function BuildFilterBar() As Control
        Dim card = CreateCard()
        card.Padding = New Padding(10, 8, 10, 8)

        Dim table As New TableLayoutPanel()
        table.Dock = DockStyle.Fill
        table.RightToLeft = RightToLeft.Yes
        table.ColumnCount = 1
        table.RowCount = 2
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

        Dim filterButtons As New TableLayoutPanel()
        filterButtons.Dock = DockStyle.Fill
        filterButtons.RightToLeft = RightToLeft.Yes
        filterButtons.ColumnCount = 5
        filterButtons.RowCount = 1

        filterButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        filterButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        filterButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        filterButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        ' The four filter columns share the remaining width equally; the refresh button keeps a
        ' fixed 238 px column.
        filterButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 238))

        btnTodayExited = CreateButton("خرج اليوم", Color.FromArgb(0, 167, 111), 135)
        btnRejected = CreateButton("المرفوضون", Color.FromArgb(229, 57, 53), 135)
        btnUsed = CreateButton("الأذونات المستخدمة", Color.FromArgb(30, 136, 229), 135)
        btnUnused = CreateButton("الأذونات غير المستخدمة", Color.FromArgb(255, 152, 0), 135)
        btnRefresh = CreateButton("تحديث", Color.FromArgb(0, 172, 193), 100)

        btnTodayExited.Dock = DockStyle.Fill
        btnRejected.Dock = DockStyle.Fill
        btnUsed.Dock = DockStyle.Fill
        btnUnused.Dock = DockStyle.Fill
        btnRefresh.Dock = DockStyle.Fill

        filterButtons.Controls.Add(btnTodayExited, 0, 0)
        filterButtons.Controls.Add(btnRejected, 1, 0)
        filterButtons.Controls.Add(btnUsed, 2, 0)
        filterButtons.Controls.Add(btnUnused, 3, 0)
        filterButtons.Controls.Add(btnRefresh, 4, 0)

        Dim dateSearch As New TableLayoutPanel()
        dateSearch.Dock = DockStyle.Fill
        dateSearch.RightToLeft = RightToLeft.Yes
        dateSearch.ColumnCount = 8
        dateSearch.RowCount = 1

        ' Column order is: "from" label, from picker, "to" label, to picker, search box (the only
        ' stretching column), Excel, PDF, and an 8 px spacer that stays empty.
        dateSearch.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 42))
        dateSearch.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170))
        dateSearch.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 42))
        dateSearch.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170))
        dateSearch.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        dateSearch.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
        dateSearch.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
        dateSearch.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 8))

        Dim lblFrom As New Label()
        lblFrom.Dock = DockStyle.Fill
        lblFrom.Text = "من"
        lblFrom.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
        lblFrom.ForeColor = Color.FromArgb(55, 75, 95)
        lblFrom.TextAlign = ContentAlignment.MiddleCenter

        Dim lblTo As New Label()
        lblTo.Dock = DockStyle.Fill
        lblTo.Text = "إلى"
        lblTo.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
        lblTo.ForeColor = Color.FromArgb(55, 75, 95)
        lblTo.TextAlign = ContentAlignment.MiddleCenter

        dtpFrom = New DateTimePicker()
        ConfigureDatePicker(dtpFrom)

        dtpTo = New DateTimePicker()
        ConfigureDatePicker(dtpTo)

        txtSearch = New TextBox()
        txtSearch.Dock = DockStyle.Fill
        txtSearch.Margin = New Padding(6, 7, 6, 7)
        txtSearch.Font = New Font("Cairo", 9)
        txtSearch.RightToLeft = RightToLeft.Yes
        txtSearch.TextAlign = HorizontalAlignment.Center
        txtSearch.BorderStyle = BorderStyle.FixedSingle
        ' Gray text marks the placeholder. ApplySearchFilter and the focus handlers treat a gray
        ' ForeColor, not the text value, as "no search entered".
        txtSearch.ForeColor = Color.Gray
        txtSearch.Text = "بحث باسم الطالب أو رقم الإذن"

        ' On focus, the placeholder is cleared only while it is still gray, so text the user typed
        ' is never wiped.
        AddHandler txtSearch.GotFocus, Sub()
                                           If txtSearch.ForeColor = Color.Gray Then
                                               txtSearch.Text = ""
                                               txtSearch.ForeColor = Color.FromArgb(45, 65, 85)
                                           End If
                                       End Sub

        ' On leaving a blank or whitespace-only box, the placeholder text and gray color come
        ' back.
        AddHandler txtSearch.LostFocus, Sub()
                                            If txtSearch.Text.Trim() = "" Then
                                                txtSearch.Text = "بحث باسم الطالب أو رقم الإذن"
                                                txtSearch.ForeColor = Color.Gray
                                            End If
                                        End Sub

        btnExcel = CreateButton("Excel", Color.FromArgb(0, 150, 100), 95)
        ' Although its field is named btnPrint, this button is labeled PDF and its handler writes
        ' a PDF file.
        btnPrint = CreateButton("PDF", Color.FromArgb(82, 103, 142), 95)
        btnExcel.Dock = DockStyle.Fill
        btnPrint.Dock = DockStyle.Fill

        AddHandler btnTodayExited.Click, Sub() ChangeFilter("TODAY_EXITED")
        AddHandler btnRejected.Click, Sub() ChangeFilter("REJECTED")
        AddHandler btnUsed.Click, Sub() ChangeFilter("USED")
        AddHandler btnUnused.Click, Sub() ChangeFilter("UNUSED")
        AddHandler btnRefresh.Click, Sub() LoadReport()
        ' Each picker change reloads from the database immediately. Moving one date past the other
        ' therefore triggers the range warning in LoadReport straight away.
        AddHandler dtpFrom.ValueChanged, Sub() LoadReport()
        AddHandler dtpTo.ValueChanged, Sub() LoadReport()
        ' Typing re-filters the rows already loaded, with no database round trip.
        AddHandler txtSearch.TextChanged, Sub() ApplySearchFilter()

        AddHandler btnExcel.Click, AddressOf btnExcel_Click
        AddHandler btnPrint.Click, AddressOf btnPrint_Click

        dateSearch.Controls.Add(lblFrom, 0, 0)
        dateSearch.Controls.Add(dtpFrom, 1, 0)
        dateSearch.Controls.Add(lblTo, 2, 0)
        dateSearch.Controls.Add(dtpTo, 3, 0)
        dateSearch.Controls.Add(txtSearch, 4, 0)
        dateSearch.Controls.Add(btnExcel, 5, 0)
        dateSearch.Controls.Add(btnPrint, 6, 0)

        table.Controls.Add(filterButtons, 0, 0)
        table.Controls.Add(dateSearch, 0, 1)

        card.Controls.Add(table)
        Return card
    End Function

    ''' <summary>
    ''' Five equal 20% columns. Each card's value label is kept in a field so LoadSummaryCounts and
    ''' ApplySearchFilter can update it later.
    ''' </summary>
    Private Function BuildSummaryCards() As Control
        Dim table As New TableLayoutPanel()
        table.Dock = DockStyle.Fill
        table.Margin = New Padding(0, 5, 0, 5)
        table.ColumnCount = 5
        table.RowCount = 1

        For i = 0 To 4
            table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20.0F))
        Next

        lblTotal = CreateSummaryCard(table, 0, "الإجمالي", Color.FromArgb(24, 92, 160))
        lblExited = CreateSummaryCard(table, 1, "خرج اليوم", Color.FromArgb(0, 167, 111))
        lblRejected = CreateSummaryCard(table, 2, "المرفوضون", Color.FromArgb(229, 57, 53))
        lblUsed = CreateSummaryCard(table, 3, "المستخدمة", Color.FromArgb(30, 136, 229))
        lblUnused = CreateSummaryCard(table, 4, "غير المستخدمة", Color.FromArgb(255, 152, 0))

        Return table
    End Function

    ''' <summary>
    ''' Adds a caption-over-value card to the given column of parent and returns only the value
    ''' label, because the caption never changes after creation. The value reads 0 until the first
    ''' load.
    ''' </summary>
    Private Function CreateSummaryCard(parent As TableLayoutPanel, columnIndex As Integer, caption As String, accentColor As Color) As Label
        Dim card = CreateCard()
        card.Margin = New Padding(4)
        card.Padding = New Padding(8)

        Dim layout As New TableLayoutPanel()
        layout.Dock = DockStyle.Fill
        layout.ColumnCount = 1
        layout.RowCount = 2
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 42.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 58.0F))

        Dim lblCaption As New Label()
        lblCaption.Dock = DockStyle.Fill
        lblCaption.Text = caption
        lblCaption.ForeColor = accentColor
        lblCaption.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblCaption.Margin = New Padding(0)
        lblCaption.Padding = New Padding(0)
        lblCaption.TextAlign = ContentAlignment.BottomCenter

        Dim lblValue As New Label()
        lblValue.Dock = DockStyle.Fill
        lblValue.Text = "0"
        lblValue.ForeColor = Color.FromArgb(45, 65, 85)
        lblValue.Font = New Font("Cairo", 14, FontStyle.Bold)
        lblValue.Margin = New Padding(0)
        lblValue.Padding = New Padding(0)
        lblValue.TextAlign = ContentAlignment.TopCenter

        layout.Controls.Add(lblCaption, 0, 0)
        layout.Controls.Add(lblValue, 0, 1)
        card.Controls.Add(layout)
        parent.Controls.Add(card, columnIndex, 0)

        Return lblValue
    End Function

    ''' <summary>
    ''' Read-only grid with single full-row selection. Its columns are generated from whatever
    ''' DataTable LoadReport binds, so each column's Name equals the SQL alias.
    ''' </summary>
    Private Function BuildGridCard() As Control
        Dim card = CreateCard()
        card.Padding = New Padding(7)

        dgvReport = New DataGridView()
        dgvReport.Dock = DockStyle.Fill
        dgvReport.ReadOnly = True
        dgvReport.AllowUserToAddRows = False
        dgvReport.AllowUserToDeleteRows = False
        dgvReport.AllowUserToResizeRows = False
        dgvReport.MultiSelect = False
        dgvReport.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvReport.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvReport.BackgroundColor = Color.White
        dgvReport.BorderStyle = BorderStyle.None
        dgvReport.RowHeadersVisible = False
        dgvReport.RightToLeft = RightToLeft.Yes
        dgvReport.EnableHeadersVisualStyles = False
        dgvReport.ColumnHeadersHeight = 38
        dgvReport.RowTemplate.Height = 34

        dgvReport.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(30, 136, 229)
        dgvReport.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgvReport.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
        dgvReport.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvReport.DefaultCellStyle.Font = New Font("Cairo", 8)
        dgvReport.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvReport.DefaultCellStyle.SelectionBackColor = Color.FromArgb(226, 246, 250)
        dgvReport.DefaultCellStyle.SelectionForeColor = Color.FromArgb(30, 70, 90)
        dgvReport.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 252, 255)
        ' CellFormatting turns the raw minute count of the absence column into hours-and-minutes
        ' text for display and for the export's FormattedValue.
        AddHandler dgvReport.CellFormatting, AddressOf dgvReport_CellFormatting
        card.Controls.Add(dgvReport)
        Return card
    End Function

    ''' <summary>
    ''' Rewrites only the absence-duration column. Null shows as "-", values under 60 stay in
    ''' minutes, and larger values become hours plus the remaining minutes. Example: 135 gives 135 \
    ''' 60 = 2 hours and 135 Mod 60 = 15 minutes; 120 gives just 2 hours. A negative difference is
    ''' also under 60 and prints as negative minutes.
    ''' </summary>
    Private Sub dgvReport_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If dgvReport Is Nothing OrElse e.ColumnIndex < 0 OrElse e.ColumnIndex >= dgvReport.Columns.Count Then
            Return
        End If

        Dim col = dgvReport.Columns(e.ColumnIndex)

        ' The column is matched by Name (the SQL alias) or by HeaderText because
        ' ConfigureReportColumns shortens the header while Name keeps the alias.
        If col.Name = "مدة الغياب بالدقائق" OrElse col.HeaderText = "مدة الغياب" Then
            If e.Value Is Nothing OrElse e.Value Is DBNull.Value Then
                e.Value = "-"
                e.FormattingApplied = True
                Return
            End If

            Dim minutes As Integer = 0

            ' Convert.ToString followed by TryParse accepts both integer and string cell values.
            ' Anything that does not parse keeps the grid's own formatting.
            If Integer.TryParse(Convert.ToString(e.Value), minutes) Then
                If minutes < 60 Then
                    e.Value = minutes.ToString() & " دقيقة"
                Else
                    Dim hours = minutes \ 60
                    Dim remainingMinutes = minutes Mod 60

                    If remainingMinutes = 0 Then
                        e.Value = hours.ToString() & " ساعة"
                    Else
                        e.Value = hours.ToString() & " ساعة و" & remainingMinutes.ToString() & " دقيقة"
                    End If
                End If

                ' FormattingApplied stops the grid from applying the column's "0" format on top of
                ' the text.
                e.FormattingApplied = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts both pickers at today and shows today's exits. Setting a picker can raise
    ''' ValueChanged, which already calls LoadReport, so the report may load more than once during
    ''' startup.
    ''' </summary>
    Private Sub FrmExitGateReport_Load(sender As Object, e As EventArgs)
        dtpFrom.Value = Date.Today
        dtpTo.Value = Date.Today
        ' Creates or verifies the gate log table before any query reads it.
        EnsureGateLogTable()
        ChangeFilter("TODAY_EXITED")
    End Sub

    Private Sub FrmExitGateReport_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Single entry point for switching filters: it stores the key, recolors the buttons, then
    ''' reloads. The order matters because both the styling and BuildReportSql read _currentFilter.
    ''' </summary>
    Private Sub ChangeFilter(filterName As String)
        _currentFilter = filterName
        ApplyFilterButtonStyles()
        LoadReport()
    End Sub

    ''' <summary>
    ''' A button gets its accent color only when _currentFilter equals its key, so at most one is
    ''' highlighted; an unknown key leaves all four neutral.
    ''' </summary>
    Private Sub ApplyFilterButtonStyles()
        SetFilterButtonStyle(btnTodayExited, _currentFilter = "TODAY_EXITED", Color.FromArgb(0, 167, 111))
        SetFilterButtonStyle(btnRejected, _currentFilter = "REJECTED", Color.FromArgb(229, 57, 53))
        SetFilterButtonStyle(btnUsed, _currentFilter = "USED", Color.FromArgb(30, 136, 229))
        SetFilterButtonStyle(btnUnused, _currentFilter = "UNUSED", Color.FromArgb(255, 152, 0))
    End Sub

    Private Sub SetFilterButtonStyle(button As Button, selected As Boolean, selectedColor As Color)
        If selected Then
            button.BackColor = selectedColor
            button.ForeColor = Color.White
        Else
            button.BackColor = Color.FromArgb(235, 244, 250)
            button.ForeColor = Color.FromArgb(55, 75, 95)
        End If
    End Sub

    ''' <summary>
    ''' Refuses an inverted range before touching the database; equal dates pass. It then prepares
    ''' both supporting tables and runs the filter's query with date-only parameters. Next it binds
    ''' the result, configures the columns, reapplies the current search and loads the summary
    ''' counts on the same connection. Any exception is shown in the status label and a message box
    ''' instead of propagating.
    ''' </summary>
    Private Sub LoadReport()
        If dtpFrom.Value.Date > dtpTo.Value.Date Then
            AppMsg.Warning("تاريخ البداية يجب أن يكون قبل تاريخ النهاية.")
            Return
        End If

        Try
            EnsureGateLogTable()

            Dim returnsRepo As New StudentPermitReturnsRepository()
            ' Prepared before the query because the permit query LEFT JOINs
            ' dbo.StudentPermitReturns.
            returnsRepo.EnsureTable()

            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()

                Dim sql As String = BuildReportSql()

                Using cmd As New SqlCommand(sql, con)
                    cmd.CommandTimeout = 60
                    ' SqlDbType.Date drops the time part, matching the CONVERT(date, ...)
                    ' comparisons in the SQL so that BETWEEN covers whole days at both ends.
                    cmd.Parameters.Add("@DateFrom", SqlDbType.Date).Value = dtpFrom.Value.Date
                    cmd.Parameters.Add("@DateTo", SqlDbType.Date).Value = dtpTo.Value.Date

                    Dim table As New DataTable()

                    Using adapter As New SqlDataAdapter(cmd)
                        adapter.Fill(table)
                    End Using

                    ' Kept in a field so ApplySearchFilter can set RowFilter on its DefaultView.
                    ' The grid is bound to the same table, so it shows the filtered view.
                    _reportTable = table
                    dgvReport.DataSource = table
                    ConfigureReportColumns()
                    ' Reapplied after every reload so an active search survives a filter or date
                    ' change.
                    ApplySearchFilter()
                    ' Runs after ApplySearchFilter, so the total card ends up showing the database
                    ' total rather than the filtered row count that ApplySearchFilter wrote.
                    LoadSummaryCounts(con)
                End Using
            End Using

            lblStatus.ForeColor = Color.FromArgb(0, 150, 100)
            lblStatus.Text = "تم تحديث التقرير: " & DateTime.Now.ToString("hh:mm:ss tt")

        Catch ex As Exception
            lblStatus.ForeColor = Color.FromArgb(220, 72, 72)
            lblStatus.Text = "تعذر تحميل التقرير"
            AppMsg.Error("تعذر تحميل تقرير بوابة الخروج:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns one of two query shapes. REJECTED reads the gate scan log; every other key reads
    ''' permits joined with contacts and returns, and those keys differ only in the WHERE fragment.
    ''' Both shapes share aliases for permit number, student name, grade, class, user and device, so
    ''' search and export code can rely on them.
    ''' </summary>
    Private Function BuildReportSql() As String
        If _currentFilter = "REJECTED" Then
            ' Rejected scans: the student name falls back from the logged name (empty counts as
            ' missing via NULLIF) to the contact's full name. The CASE maps English and Arabic
            ' stored results to Arabic labels, though the WHERE keeps only N'Rejected' rows.
            ' Newest scans come first.
            Return "" &
       "SELECT " &
       "L.GateLogID AS [الرقم], " &
       "ISNULL(L.PermitNumber,N'') AS [رقم الإذن], " &
       "COALESCE(NULLIF(L.StudentName,N''),C.FullName,N'') AS [اسم الطالب], " &
       "ISNULL(C.GradeName,N'') AS [الصف], " &
       "ISNULL(C.ClassName,N'') AS [الفصل], " &
       "L.ScannedAt AS [وقت المسح], " &
       "CASE L.OperationResult " &
       "WHEN N'Rejected' THEN N'مرفوض' " &
       "WHEN N'Scanned' THEN N'تم التحقق' " &
       "WHEN N'Confirmed' THEN N'تم تأكيد الخروج' " &
       "WHEN N'مرفوض' THEN N'مرفوض' " &
       "WHEN N'تم التحقق' THEN N'تم التحقق' " &
       "WHEN N'تم تأكيد الخروج' THEN N'تم تأكيد الخروج' " &
       "ELSE ISNULL(L.OperationResult,N'') END AS [النتيجة], " &
       "L.RejectReason AS [سبب الرفض], " &
       "L.GateUser AS [المستخدم], " &
       "L.GateDevice AS [جهاز البوابة] " &
       "FROM dbo.StudentPermitGateLog L " &
       "LEFT JOIN dbo.WhatsAppContacts C ON C.ContactID=L.ContactID " &
       "WHERE CONVERT(date,L.ScannedAt) BETWEEN @DateFrom AND @DateTo " &
       "AND L.OperationResult=N'Rejected' " &
       "ORDER BY L.ScannedAt DESC"
        End If

        ' The fragment is built from constant strings only; the only values that reach the query
        ' come in through the date parameters.
        Dim extraWhere As String = ""

        Select Case _currentFilter
            Case "TODAY_EXITED"
                ' Uses the server's GETDATE() rather than the pickers, so this filter lists
                ' today's confirmed exits whatever range is selected.
                extraWhere = "P.ExitConfirmed=1 AND CONVERT(date,P.ExitConfirmedAt)=CONVERT(date,GETDATE()) "

            Case "USED"
                ' Filters on the exit confirmation date, not the permit date, so a permit issued
                ' before the range but used inside it is listed.
                extraWhere = "P.ExitConfirmed=1 AND CONVERT(date,P.ExitConfirmedAt) BETWEEN @DateFrom AND @DateTo "

            Case "UNUSED"
                ' Keeps only the exit permit type with no confirmed exit that is not cancelled. A
                ' NULL status counts as Issued and a NULL ExitConfirmed counts as 0.
                extraWhere = "P.PermitType=N'خروج' " &
                         "AND P.PermitDate BETWEEN @DateFrom AND @DateTo " &
                         "AND ISNULL(P.ExitConfirmed,0)=0 " &
                         "AND ISNULL(P.PermitStatus,N'Issued')<>N'Cancelled' "

            Case Else
                ' Fallback for any other key: every permit dated in the range, matching the "all
                ' permits" title from GetExitGateFilterTitle.
                extraWhere = "P.PermitDate BETWEEN @DateFrom AND @DateTo "
        End Select

        ' Absence minutes and student state come from the LEFT JOIN to returns. An exit with no
        ' return row is "outside school", an exit with a return row is "returned", then cancelled,
        ' else "not exited". A permit with several return rows appears once per row. Ordering by
        ' ExitConfirmedAt, falling back to PermitTime, puts the latest activity first.
        Return "" &
        "SELECT " &
        "P.PermitID AS [الرقم], " &
        "ISNULL(P.PermitNumber,N'') AS [رقم الإذن], " &
        "ISNULL(C.FullName,N'') AS [اسم الطالب], " &
        "ISNULL(C.GradeName,N'') AS [الصف], " &
        "ISNULL(C.ClassName,N'') AS [الفصل], " &
        "ISNULL(P.PermitType,N'') AS [نوع الإذن], " &
        "P.PermitTime AS [وقت إصدار الإذن], " &
        "P.ExitConfirmedAt AS [وقت الخروج الفعلي], " &
        "R.ReturnTime AS [وقت الرجوع], " &
        "CASE WHEN ISNULL(P.ExitConfirmed,0)=1 AND R.ReturnTime IS NOT NULL THEN DATEDIFF(MINUTE,P.ExitConfirmedAt,R.ReturnTime) ELSE NULL END AS [مدة الغياب بالدقائق], " &
        "CASE WHEN ISNULL(P.ExitConfirmed,0)=1 AND R.ReturnID IS NULL THEN N'خارج المدرسة' " &
        "WHEN ISNULL(P.ExitConfirmed,0)=1 AND R.ReturnID IS NOT NULL THEN N'عاد إلى المدرسة' " &
        "WHEN ISNULL(P.PermitStatus,N'Issued')=N'Cancelled' THEN N'ملغي' ELSE N'لم يخرج' END AS [حالة الطالب], " &
        "CASE WHEN ISNULL(P.ExitConfirmed,0)=1 THEN N'مستخدم' " &
        "WHEN ISNULL(P.PermitStatus,N'Issued')=N'Cancelled' THEN N'ملغي' " &
        "ELSE N'غير مستخدم' END AS [حالة الإذن], " &
        "ISNULL(P.ExitConfirmedBy,N'') AS [المستخدم], " &
        "ISNULL(P.ExitGateDevice,N'') AS [جهاز البوابة] " &
        "FROM dbo.StudentPermits P " &
        "LEFT JOIN dbo.WhatsAppContacts C ON C.ContactID=P.ContactID " &
        "LEFT JOIN dbo.StudentPermitReturns R ON R.PermitID=P.PermitID " &
        "WHERE " & extraWhere &
        "ORDER BY ISNULL(P.ExitConfirmedAt,P.PermitTime) DESC"
    End Function

    ''' <summary>
    ''' Five scalar subqueries in one round trip. Exited-today, rejected, used and unused repeat the
    ''' WHERE of the matching filter in BuildReportSql. The total counts exit-type permits dated in
    ''' the range. It reuses the caller's open connection, so it is only valid inside LoadReport's
    ''' Using block.
    ''' </summary>
    Private Sub LoadSummaryCounts(con As SqlConnection)
        Dim sql As String =
            "SELECT " &
            "(SELECT COUNT(1) FROM dbo.StudentPermits P " &
            " WHERE P.PermitType=N'خروج' " &
            " AND P.PermitDate BETWEEN @DateFrom AND @DateTo) AS TotalCount, " &
            "(SELECT COUNT(1) FROM dbo.StudentPermits P " &
            " WHERE ISNULL(P.ExitConfirmed,0)=1 " &
            " AND CONVERT(date,P.ExitConfirmedAt)=CONVERT(date,GETDATE())) AS ExitedTodayCount, " &
            "(SELECT COUNT(1) FROM dbo.StudentPermitGateLog L " &
            " WHERE L.OperationResult=N'Rejected' " &
            " AND CONVERT(date,L.ScannedAt) BETWEEN @DateFrom AND @DateTo) AS RejectedCount, " &
            "(SELECT COUNT(1) FROM dbo.StudentPermits P " &
            " WHERE ISNULL(P.ExitConfirmed,0)=1 " &
            " AND CONVERT(date,P.ExitConfirmedAt) BETWEEN @DateFrom AND @DateTo) AS UsedCount, " &
            "(SELECT COUNT(1) FROM dbo.StudentPermits P " &
            " WHERE P.PermitType=N'خروج' " &
            " AND P.PermitDate BETWEEN @DateFrom AND @DateTo " &
            " AND ISNULL(P.ExitConfirmed,0)=0 " &
            " AND ISNULL(P.PermitStatus,N'Issued')<>N'Cancelled') AS UnusedCount"

        ' Same date-only binding as the report query, so the cards and the grid use identical
        ' range limits.
        Using cmd As New SqlCommand(sql, con)
            cmd.Parameters.Add("@DateFrom", SqlDbType.Date).Value = dtpFrom.Value.Date
            cmd.Parameters.Add("@DateTo", SqlDbType.Date).Value = dtpTo.Value.Date

            Using reader = cmd.ExecuteReader()
                ' An aggregate SELECT like this returns one row, so Read normally succeeds. Each
                ' COUNT is an int that Convert.ToInt32 takes directly.
                If reader.Read() Then
                    lblTotal.Text = Convert.ToInt32(reader("TotalCount")).ToString()
                    lblExited.Text = Convert.ToInt32(reader("ExitedTodayCount")).ToString()
                    lblRejected.Text = Convert.ToInt32(reader("RejectedCount")).ToString()
                    lblUsed.Text = Convert.ToInt32(reader("UsedCount")).ToString()
                    lblUnused.Text = Convert.ToInt32(reader("UnusedCount")).ToString()
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Filters the loaded rows in memory with a DataView RowFilter on permit number or student
    ''' name, then writes the visible row count into the total card. Blank input or the gray
    ''' placeholder clears the filter. Example: typing 12 produces LIKE '%12%' on both columns,
    ''' joined by OR.
    ''' </summary>
    Private Sub ApplySearchFilter()
        If _reportTable Is Nothing Then Return

        ' LIKE wildcards are bracketed first, then single quotes are doubled, because RowFilter
        ' uses quoted string literals. Example: 50%'A becomes 50[%]''A.
        Dim safeText = EscapeLikeValue(txtSearch.Text.Trim()).Replace("'", "''")

        ' The placeholder is recognized by its color, not its text, and overrides whatever the
        ' escaping produced.
        If txtSearch.ForeColor = Color.Gray Then
            safeText = ""
        End If

        If safeText = "" Then
            _reportTable.DefaultView.RowFilter = ""
        Else
            ' Converting to System.String lets LIKE work whatever type the column has. Both
            ' aliases exist in every query shape, so the filter always names real columns.
            _reportTable.DefaultView.RowFilter =
                "Convert([رقم الإذن],'System.String') LIKE '%" & safeText & "%' OR " &
                "Convert([اسم الطالب],'System.String') LIKE '%" & safeText & "%'"
        End If

        ' Overwrites the total card with the visible row count. During LoadReport the database
        ' total replaces it right after, so this count stays only for searches typed after a load.
        lblTotal.Text = _reportTable.DefaultView.Count.ToString()
    End Sub

    ''' <summary>
    ''' Wraps each of [, ], * and % in brackets so DataView LIKE matches them literally; every other
    ''' character, including quotes, passes through unchanged. Example: a*b becomes a[*]b.
    ''' </summary>
    Private Function EscapeLikeValue(value As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In value
            Select Case ch
                Case "["c, "]"c, "*"c, "%"c
                    sb.Append("[").Append(ch).Append("]")
                Case Else
                    sb.Append(ch)
            End Select
        Next
        Return sb.ToString()
    End Function

    Private Sub ConfigureReportColumns()
        If dgvReport.Columns.Count = 0 Then Return

        For Each col As DataGridViewColumn In dgvReport.Columns
            col.SortMode = DataGridViewColumnSortMode.Automatic
            col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        Next

        ' The key column stays in the table but is hidden. Hiding it also keeps it out of the
        ' exports, which take only visible columns.
        If dgvReport.Columns.Contains("الرقم") Then dgvReport.Columns("الرقم").Visible = False
        If dgvReport.Columns.Contains("اسم الطالب") Then dgvReport.Columns("اسم الطالب").FillWeight = 170
        If dgvReport.Columns.Contains("سبب الرفض") Then dgvReport.Columns("سبب الرفض").FillWeight = 180

        If dgvReport.Columns.Contains("وقت إصدار الإذن") Then
            dgvReport.Columns("وقت إصدار الإذن").DefaultCellStyle.Format = "yyyy/MM/dd hh:mm tt"
        End If

        If dgvReport.Columns.Contains("وقت الخروج الفعلي") Then
            dgvReport.Columns("وقت الخروج الفعلي").DefaultCellStyle.Format = "yyyy/MM/dd hh:mm tt"
        End If

        If dgvReport.Columns.Contains("وقت الرجوع") Then
            dgvReport.Columns("وقت الرجوع").DefaultCellStyle.Format = "yyyy/MM/dd hh:mm tt"
            dgvReport.Columns("وقت الرجوع").FillWeight = 115
        End If

        ' The header is shortened while Name keeps the SQL alias. CellFormatting and the Excel
        ' width table look for the short header, while cell lookups use the alias.
        If dgvReport.Columns.Contains("مدة الغياب بالدقائق") Then
            dgvReport.Columns("مدة الغياب بالدقائق").HeaderText = "مدة الغياب"
            dgvReport.Columns("مدة الغياب بالدقائق").DefaultCellStyle.Format = "0"
            dgvReport.Columns("مدة الغياب بالدقائق").FillWeight = 80
        End If

        If dgvReport.Columns.Contains("حالة الطالب") Then
            dgvReport.Columns("حالة الطالب").FillWeight = 105
        End If

        If dgvReport.Columns.Contains("وقت المسح") Then
            dgvReport.Columns("وقت المسح").DefaultCellStyle.Format = "yyyy/MM/dd hh:mm:ss tt"
        End If
    End Sub

    ''' <summary>
    ''' Asks for a path and writes the workbook there. It then reopens the file in Excel over COM to
    ''' place the logo and offers to open the result. The wait form is closed on the success and the
    ''' failure path before any message box appears. Because AllowUserToAddRows is off, a zero row
    ''' count means the current view has no data rows.
    ''' </summary>
    Private Sub btnExcel_Click(sender As Object, e As EventArgs)
        If dgvReport.Rows.Count = 0 Then
            AppMsg.Warning("لا توجد بيانات لتصديرها.")
            Return
        End If

        Using sfd As New SaveFileDialog()
            sfd.Title = "حفظ تقرير بوابة خروج الطلاب"
            sfd.Filter = "ملف Excel (*.xlsx)|*.xlsx"
            sfd.FileName = "تقرير_بوابة_الخروج_" & FormatHijriDate(Date.Today, "yyyyMMdd") & ".xlsx"

            If sfd.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim pleaseWait As FrmPleaseWait = Nothing
            Dim logoFile As String = ""

            Try
                pleaseWait = FrmPleaseWait.ShowWait(Me, "جاري تصدير تقرير بوابة خروج الطلاب إلى Excel...", "فضلاً انتظر")
                ' DoEvents lets the wait form paint before the long synchronous export blocks the
                ' UI thread.
                Application.DoEvents()

                CreateExitGateReportWorkbook(sfd.FileName)

                ' The logo is optional: an empty path from SaveExitGateMoeLogoToTempFile skips
                ' this step and the export still counts as successful.
                logoFile = SaveExitGateMoeLogoToTempFile()

                If logoFile <> "" AndAlso File.Exists(logoFile) Then
                    AddExitGateLogoToExcelFile(sfd.FileName, logoFile)
                End If

                FrmPleaseWait.CloseWait(pleaseWait)
                pleaseWait = Nothing

                If AppMsg.Confirm("تم تصدير تقرير بوابة خروج الطلاب إلى Excel بنجاح." & vbCrLf & vbCrLf &
                              "هل تريد فتح ملف Excel الآن؟") = DialogResult.Yes Then
                    ' Opens the saved file with the program associated with its extension.
                    Process.Start(sfd.FileName)
                End If

            Catch ex As Exception
                FrmPleaseWait.CloseWait(pleaseWait)
                pleaseWait = Nothing
                AppMsg.Error("تعذر تصدير التقرير إلى Excel:" & vbCrLf & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Writes the workbook to a uniquely named temp .xlsx and adds the logo. Excel then exports it
    ''' to the chosen PDF path, and the temp file is deleted on success and on failure. Deletion
    ''' errors are swallowed so cleanup cannot change the reported outcome.
    ''' </summary>
    Private Sub btnPrint_Click(sender As Object, e As EventArgs)
        If dgvReport.Rows.Count = 0 Then
            AppMsg.Warning("لا توجد بيانات لتصديرها.")
            Return
        End If

        Using sfd As New SaveFileDialog()
            sfd.Title = "حفظ تقرير بوابة خروج الطلاب PDF"
            sfd.Filter = "PDF (*.pdf)|*.pdf"
            sfd.DefaultExt = "pdf"
            sfd.AddExtension = True
            sfd.FileName = "تقرير_بوابة_الخروج_" & FormatHijriDate(Date.Today, "yyyyMMdd") & ".pdf"

            If sfd.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim pleaseWait As FrmPleaseWait = Nothing
            Dim tempExcel As String = ""
            Dim logoFile As String = ""

            Try
                pleaseWait = FrmPleaseWait.ShowWait(Me, "جاري تصدير تقرير بوابة خروج الطلاب إلى PDF...", "فضلاً انتظر")
                Application.DoEvents()

                ' A GUID in the name keeps repeated exports from colliding on the same temp
                ' workbook.
                tempExcel = Path.Combine(Path.GetTempPath(), "DRAVOVO_ExitGate_" & Guid.NewGuid().ToString("N") & ".xlsx")

                CreateExitGateReportWorkbook(tempExcel)

                logoFile = SaveExitGateMoeLogoToTempFile()

                If logoFile <> "" AndAlso File.Exists(logoFile) Then
                    AddExitGateLogoToExcelFile(tempExcel, logoFile)
                End If

                ExportExitGateExcelToPdf(tempExcel, sfd.FileName)

                ' Cleanup failure is ignored so that a locked temp file does not turn a finished
                ' PDF into an error message.
                Try
                    If File.Exists(tempExcel) Then
                        File.Delete(tempExcel)
                    End If
                Catch
                End Try

                FrmPleaseWait.CloseWait(pleaseWait)
                pleaseWait = Nothing

                If AppMsg.Confirm("تم تصدير تقرير بوابة خروج الطلاب إلى PDF بنجاح." & vbCrLf & vbCrLf &
                              "هل تريد فتح ملف PDF الآن؟") = DialogResult.Yes Then
                    Process.Start(sfd.FileName)
                End If

            Catch ex As Exception
                FrmPleaseWait.CloseWait(pleaseWait)
                pleaseWait = Nothing

                Try
                    If tempExcel <> "" AndAlso File.Exists(tempExcel) Then
                        File.Delete(tempExcel)
                    End If
                Catch
                End Try

                AppMsg.Error("تعذر تصدير التقرير إلى PDF:" & vbCrLf & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Writes the grid's visible columns, except the user and device columns, in on-screen order to
    ''' one A4 landscape sheet. Rows 3-6 hold the letterhead, with text on the left and a merged
    ''' block on the right for the logo. Then come a rule, the title, a date line, headers on row
    ''' 12, one row per grid row from row 13, and a three-part footer. Every cell is stored as text
    ''' so Excel keeps the on-screen wording.
    ''' </summary>
    Private Sub CreateExitGateReportWorkbook(fileName As String)
        Dim exportColumns As New List(Of DataGridViewColumn)()

        For Each col As DataGridViewColumn In dgvReport.Columns
            ' Exclusion is by HeaderText, so the user and device columns are dropped from both
            ' query shapes.
            If col.Visible AndAlso col.HeaderText <> "المستخدم" AndAlso col.HeaderText <> "جهاز البوابة" Then
                exportColumns.Add(col)
            End If
        Next

        ' DisplayIndex follows any column reordering done in the grid, so the export matches the
        ' screen.
        exportColumns = exportColumns.OrderBy(Function(c) c.DisplayIndex).ToList()

        ' Guard before the layout math below, which needs at least one column.
        If exportColumns.Count = 0 Then Throw New Exception("لا توجد أعمدة متاحة للتصدير.")

        Dim schoolName As String = ""
        Dim educationDept As String = ""

        ' Both values stay empty strings when SchoolInfo has no rows, which leaves those
        ' letterhead lines blank.
        LoadExitGateSchoolInfo(schoolName, educationDept)

        Dim primaryDark = XLColor.FromHtml("#15445A")
        Dim primaryGold = XLColor.FromHtml("#C58A16")
        Dim rowFill = XLColor.FromHtml("#F7F9FB")
        Dim borderGray = XLColor.FromHtml("#D9DEE5")
        Dim todayHijri As String = FormatHijriDate(Date.Now, "yyyy/MM/dd")
        Dim todayTime As String = Date.Now.ToString("hh:mm:ss tt", CultureInfo.GetCultureInfo("ar-SA"))
        Dim fromDate As String = FormatHijriDate(dtpFrom.Value.Date, "yyyy/MM/dd")
        Dim toDate As String = FormatHijriDate(dtpTo.Value.Date, "yyyy/MM/dd")
        Dim filterTitle As String = GetExitGateFilterTitle()

        Using wb As New XLWorkbook()
            Dim ws = wb.Worksheets.Add("تقرير بوابة الخروج")

            ws.RightToLeft = True
            ws.ShowGridLines = False

            Dim totalColumns As Integer = exportColumns.Count

            ws.PageSetup.PageOrientation = XLPageOrientation.Landscape
            ws.PageSetup.PaperSize = XLPaperSize.A4Paper

            ws.PageSetup.Margins.Top = 0.15
            ws.PageSetup.Margins.Bottom = 0.15
            ws.PageSetup.Margins.Left = 0.15
            ws.PageSetup.Margins.Right = 0.15
            ws.PageSetup.Margins.Header = 0
            ws.PageSetup.Margins.Footer = 0

            ' FitToPages(1, 0) fits all columns to one page wide and lets the rows flow onto as
            ' many pages as needed.
            ws.PageSetup.FitToPages(1, 0)
            ws.PageSetup.CenterHorizontally = True

            ' Widths come from a fixed table keyed by header text; any header not listed gets 10.
            For i = 0 To exportColumns.Count - 1
                Dim col = exportColumns(i)
                Dim xlCol = ws.Column(i + 1)

                Select Case col.HeaderText
                    Case "رقم الإذن"
                        xlCol.Width = 16
                    Case "اسم الطالب"
                        xlCol.Width = 30
                    Case "الصف"
                        xlCol.Width = 12
                    Case "الفصل"
                        xlCol.Width = 17
                    Case "نوع الإذن"
                        xlCol.Width = 8
                    Case "وقت إصدار الإذن"
                        xlCol.Width = 16
                    Case "وقت الخروج الفعلي"
                        xlCol.Width = 16
                    Case "وقت الرجوع"
                        xlCol.Width = 16
                    Case "مدة الغياب"
                        xlCol.Width = 10
                    Case "حالة الطالب"
                        xlCol.Width = 11
                    Case "حالة الإذن"
                        xlCol.Width = 10
                    Case "وقت المسح"
                        xlCol.Width = 15
                    Case "النتيجة"
                        xlCol.Width = 10
                    Case "سبب الرفض"
                        xlCol.Width = 17
                    Case Else
                        xlCol.Width = 10
                End Select
            Next

            ' Columns 1-2 of rows 3-6 hold the four letterhead lines, and each row is merged
            ' across those two columns.
            Dim headerStartCol As Integer = 1
            Dim headerEndCol As Integer = 2

            For r = 3 To 6
                ws.Range(r, headerStartCol, r, headerEndCol).Merge()
            Next

            ws.Cell(3, 1).Value = "المملكة العربية السعودية"
            ws.Cell(4, 1).Value = "وزارة التعليم"
            ws.Cell(5, 1).Value = educationDept
            ws.Cell(6, 1).Value = schoolName

            For r = 3 To 6
                With ws.Cell(r, 1).Style
                    .Font.FontName = "Cairo"
                    .Font.Bold = True
                    .Font.FontSize = If(r = 3, 12, 10.5)
                    .Font.FontColor = primaryDark
                    .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                    .Alignment.Vertical = XLAlignmentVerticalValues.Center
                    .Border.TopBorder = XLBorderStyleValues.None
                    .Border.BottomBorder = XLBorderStyleValues.None
                    .Border.LeftBorder = XLBorderStyleValues.None
                    .Border.RightBorder = XLBorderStyleValues.None
                End With
            Next

            ws.Row(1).Height = 2
            ws.Row(2).Height = 3
            ws.Row(3).Height = 20
            ws.Row(4).Height = 20
            ws.Row(5).Height = 20
            ws.Row(6).Height = 20

            ' The right-hand letterhead block covers rows 3-6 of the last three columns, or starts
            ' at column 1 when there are fewer. AddExitGateLogoToExcelFile computes the same range
            ' to center the logo. Example: 12 columns gives J3:L6.
            Dim infoStart As Integer = Math.Max(1, totalColumns - 2)

            ws.Range(3, infoStart, 6, totalColumns).Merge()

            ' A thin dark rule across the full width on row 7 separates the letterhead from the
            ' title.
            ws.Range(7, 1, 7, totalColumns).Merge()
            ws.Row(7).Height = 3
            ws.Range(7, 1, 7, totalColumns).Style.Fill.BackgroundColor = primaryDark

            ws.Row(8).Height = 3

            ws.Range(9, 1, 9, totalColumns).Merge()
            ws.Cell(9, 1).Value = "تقرير بوابة خروج الطلاب - " & filterTitle

            With ws.Cell(9, 1).Style
                .Font.FontName = "Cairo"
                .Font.FontSize = 14
                .Font.Bold = True
                .Font.FontColor = primaryDark
                .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                .Alignment.Vertical = XLAlignmentVerticalValues.Center
            End With

            ws.Row(9).Height = 30

            ' Row 10 is split into three merged zones: the report date in columns 1-2, the period
            ' from column 3 to totalColumns-3, and the report time in the last two columns.
            ' Example: 12 columns gives A-B, C-I and K-L, leaving J unmerged.
            ws.Range(10, 1, 10, 2).Merge()
            ws.Cell(10, 1).Value = "تاريخ التقرير: " & todayHijri

            With ws.Cell(10, 1).Style
                .Font.FontName = "Cairo"
                .Font.FontSize = 9
                .Font.Bold = True
                .Font.FontColor = primaryDark
                .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                .Alignment.Vertical = XLAlignmentVerticalValues.Center
            End With

            Dim centerStart As Integer = 3
            Dim centerEnd As Integer = Math.Max(centerStart, totalColumns - 3)

            ws.Range(10, centerStart, 10, centerEnd).Merge()
            ws.Cell(10, centerStart).Value = "للفترة من " & fromDate & " إلى " & toDate

            With ws.Cell(10, centerStart).Style
                .Font.FontName = "Cairo"
                .Font.FontSize = 9
                .Font.Bold = True
                .Font.FontColor = primaryGold
                .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                .Alignment.Vertical = XLAlignmentVerticalValues.Center
            End With

            ws.Range(10, totalColumns - 1, 10, totalColumns).Merge()
            ws.Cell(10, totalColumns - 1).Value = "وقت التقرير: " & todayTime

            With ws.Cell(10, totalColumns - 1).Style
                .Font.FontName = "Cairo"
                .Font.FontSize = 9
                .Font.Bold = True
                .Font.FontColor = primaryDark
                .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                .Alignment.Vertical = XLAlignmentVerticalValues.Center
            End With

            ws.Row(10).Height = 22

            ws.Row(11).Height = 3

            ' Header row is fixed at 12; data starts directly below it.
            Dim headerRow As Integer = 12

            For c = 0 To exportColumns.Count - 1
                Dim cell = ws.Cell(headerRow, c + 1)
                cell.Value = exportColumns(c).HeaderText

                With cell.Style
                    .Font.FontName = "Cairo"
                    .Font.FontSize = 9
                    .Font.Bold = True
                    .Font.FontColor = XLColor.White
                    .Fill.BackgroundColor = primaryDark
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

            Dim r2 As Integer = headerRow + 1

            ' dgvReport.Rows follows the grid's current sort and search filter, so the export
            ' holds exactly the rows on screen in their on-screen order.
            For Each gridRow As DataGridViewRow In dgvReport.Rows
                If gridRow.IsNewRow Then Continue For

                For c = 0 To exportColumns.Count - 1
                    Dim col = exportColumns(c)
                    ' Cells are looked up by Name (the SQL alias), which stays stable after the
                    ' header rename.
                    Dim value = gridRow.Cells(col.Name).Value
                    Dim text As String = ""

                    Dim shouldFormatDate As Boolean =
                    col.HeaderText = "وقت إصدار الإذن" OrElse
                    col.HeaderText = "وقت الخروج الفعلي" OrElse
                    col.HeaderText = "وقت الرجوع" OrElse
                    col.HeaderText = "وقت المسح"

                    ' Null and DBNull leave the cell empty. The duration column therefore exports
                    ' blank where the screen shows "-", because the FormattedValue path is
                    ' skipped.
                    If value IsNot Nothing AndAlso value IsNot DBNull.Value Then
                        If shouldFormatDate Then
                            ' Date columns become the Hijri date followed by the ar-SA 12-hour
                            ' time. A value that is neither a DateTime nor parseable falls back to
                            ' the grid's display text.
                            If TypeOf value Is DateTime Then
                                Dim dt As DateTime = CType(value, DateTime)
                                text = FormatHijriDate(dt, "yyyy/MM/dd") & " " &
                                   dt.ToString("hh:mm tt", CultureInfo.GetCultureInfo("ar-SA"))
                            Else
                                Dim dt As DateTime
                                If DateTime.TryParse(Convert.ToString(value), dt) Then
                                    text = FormatHijriDate(dt, "yyyy/MM/dd") & " " &
                                       dt.ToString("hh:mm tt", CultureInfo.GetCultureInfo("ar-SA"))
                                Else
                                    text = Convert.ToString(gridRow.Cells(col.Name).FormattedValue)
                                End If
                            End If
                        Else
                            ' FormattedValue raises CellFormatting, so the duration exports as the
                            ' same hours-and-minutes text the grid shows.
                            text = Convert.ToString(gridRow.Cells(col.Name).FormattedValue)
                        End If
                    End If

                    Dim cell = ws.Cell(r2, c + 1)
                    ' The text number format is set before the value so Excel stores the string as
                    ' is and does not reinterpret permit numbers or dates.
                    cell.Style.NumberFormat.Format = "@"
                    cell.Value = text

                    With cell.Style
                        .Font.FontName = "Cairo"
                        .Font.FontSize = 8.5
                        .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                        .Alignment.Vertical = XLAlignmentVerticalValues.Center
                        .Alignment.WrapText = True
                        .Border.TopBorder = XLBorderStyleValues.Thin
                        .Border.BottomBorder = XLBorderStyleValues.Thin
                        .Border.LeftBorder = XLBorderStyleValues.Thin
                        .Border.RightBorder = XLBorderStyleValues.Thin
                        .Border.TopBorderColor = borderGray
                        .Border.BottomBorderColor = borderGray
                        .Border.LeftBorderColor = borderGray
                        .Border.RightBorderColor = borderGray

                        ' Shading follows sheet row parity, so the first data row (13, odd) stays
                        ' white and the next one is filled.
                        If r2 Mod 2 = 0 Then
                            .Fill.BackgroundColor = rowFill
                        End If
                    End With
                Next

                ws.Row(r2).Height = 21
                r2 += 1
            Next

            ' One blank row is left after the data, then a medium top border across the full width
            ' marks the footer.
            Dim footerTop As Integer = r2 + 1

            ws.Range(footerTop, 1, footerTop, totalColumns).Style.Border.TopBorder = XLBorderStyleValues.Medium
            ws.Range(footerTop, 1, footerTop, totalColumns).Style.Border.TopBorderColor = primaryDark

            Dim footerRow As Integer = footerTop + 1

            ' The footer is split into thirds by floor division. Example: 12 columns gives leftEnd
            ' 4 and centerEnd2 8, so A-D, E-H and I-L.
            Dim leftEnd As Integer = Math.Max(1, CInt(Math.Floor(totalColumns / 3)))
            Dim centerEnd2 As Integer = Math.Max(leftEnd + 1, CInt(Math.Floor(totalColumns * 2 / 3)))

            If centerEnd2 >= totalColumns Then centerEnd2 = Math.Max(leftEnd + 1, totalColumns - 1)

            ws.Range(footerRow, 1, footerRow, leftEnd).Merge()
            ws.Range(footerRow, leftEnd + 1, footerRow, centerEnd2).Merge()
            ws.Range(footerRow, centerEnd2 + 1, footerRow, totalColumns).Merge()

            ws.Cell(footerRow, 1).Value = "تم إصدار هذا التقرير آليًا من النظام"
            ' This page text is fixed, not a live page-number field.
            ws.Cell(footerRow, leftEnd + 1).Value = "صفحة 1 من 1"
            ws.Cell(footerRow, centerEnd2 + 1).Value = "نظام DRAVOVO لإدارة المدارس"

            For Each fc In {ws.Cell(footerRow, 1), ws.Cell(footerRow, leftEnd + 1), ws.Cell(footerRow, centerEnd2 + 1)}
                With fc.Style
                    .Font.FontName = "Cairo"
                    .Font.FontSize = 8
                    .Font.FontColor = primaryDark
                    .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                    .Alignment.Vertical = XLAlignmentVerticalValues.Center
                End With
            Next

            ws.Row(footerRow).Height = 20

            ws.PageSetup.PrintAreas.Clear()
            ' The print area runs from A1 to the last column and the footer row. Example: 12
            ' columns and 6 data rows fill rows 13-18, put the border on 20 and the footer on 21,
            ' giving A1:L21. The PDF export honors this area.
            ws.PageSetup.PrintAreas.Add("A1:" & GetExcelColumnLetter(totalColumns) & footerRow.ToString())

            ' The workbook is saved and closed when the Using block ends, before the COM steps
            ' reopen the same file.
            wb.SaveAs(fileName)
        End Using
    End Sub

    ''' <summary>
    ''' Maps the filter key to the title shown in the export; unknown keys get the "all permits"
    ''' title, matching the fallback query.
    ''' </summary>
    Private Function GetExitGateFilterTitle() As String
        Select Case _currentFilter
            Case "TODAY_EXITED" : Return "خرج اليوم"
            Case "REJECTED" : Return "المرفوضون"
            Case "USED" : Return "الأذونات المستخدمة"
            Case "UNUSED" : Return "الأذونات غير المستخدمة"
            Case Else : Return "جميع الأذونات"
        End Select
    End Function

    ''' <summary>
    ''' Reads the newest SchoolInfo row by SchoolID. ISNULL plus Trim gives trimmed empty strings
    ''' for missing values, and no row leaves both outputs empty. Connection or query errors
    ''' propagate to the export's error handler.
    ''' </summary>
    Private Sub LoadExitGateSchoolInfo(ByRef schoolName As String, ByRef educationDept As String)
        schoolName = ""
        educationDept = ""

        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()

            Dim sql As String = "SELECT TOP 1 ISNULL(SchoolName,N'') AS SchoolName, ISNULL(EducationDept,N'') AS EducationDept FROM SchoolInfo ORDER BY SchoolID DESC"

            Using cmd As New SqlCommand(sql, con)
                Using reader = cmd.ExecuteReader()
                    If reader.Read() Then
                        schoolName = Convert.ToString(reader("SchoolName")).Trim()
                        educationDept = Convert.ToString(reader("EducationDept")).Trim()
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Loads the MOE_Logo resource, writes it as PNG to a fixed temp path and returns that path. A
    ''' missing resource or any failure returns an empty string so callers skip the logo. The fixed
    ''' name means each export overwrites the previous logo file.
    ''' </summary>
    Private Function SaveExitGateMoeLogoToTempFile() As String
        Try
            Using img As Image = TryCast(My.Resources.ResourceManager.GetObject("MOE_Logo"), Image)

                If img Is Nothing Then
                    Return ""
                End If

                Dim tempFile As String =
                Path.Combine(Path.GetTempPath(), "DRAVOVO_MOE_Logo.png")

                ' Copying into a new Bitmap writes PNG whatever format the resource image was
                ' stored in.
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
    ''' Opens the saved workbook in a hidden Excel instance through late-bound COM. It centers the
    ''' logo in the right letterhead block, sets the zoom and saves. The Finally block closes the
    ''' workbook without saving again, quits Excel and forces collection so the COM references are
    ''' released, including after a failure.
    ''' </summary>
    Private Sub AddExitGateLogoToExcelFile(excelFile As String, logoFile As String)
        Dim app As Object = Nothing
        Dim wb As Object = Nothing
        Dim ws As Object = Nothing

        Try
            app = CreateObject("Excel.Application")
            app.Visible = False
            app.DisplayAlerts = False

            wb = app.Workbooks.Open(excelFile)
            ws = wb.Worksheets(1)

            Dim lastColumn As Integer = 0

            ' Recounts export columns with the same visibility and header rules as
            ' CreateExitGateReportWorkbook. The two must stay in step or the logo lands over the
            ' wrong columns.
            For Each col As DataGridViewColumn In dgvReport.Columns
                If col.Visible AndAlso col.HeaderText <> "المستخدم" AndAlso col.HeaderText <> "جهاز البوابة" Then
                    lastColumn += 1
                End If
            Next

            If lastColumn <= 0 Then lastColumn = 1

            ' Uses the same start column as infoStart in the workbook builder, so the picture
            ' targets rows 3-6 of the last three columns.
            Dim logoRangeStartCol As Integer = Math.Max(1, lastColumn - 2)

            Dim targetCellAddress As String = GetExcelColumnLetter(logoRangeStartCol) & "3"
            Dim lastCellAddress As String = GetExcelColumnLetter(lastColumn) & "6"

            Dim targetRange As Object = ws.Range(targetCellAddress & ":" & lastCellAddress)

            Dim logoWidth As Double = 130
            Dim logoHeight As Double = 75

            ' Centers a 130 by 75 point picture in the range. Example: a range 150 wide and 80
            ' tall at left 400 and top 10 gives left 400 + 10 = 410 and top 10 + 2.5 = 12.5.
            Dim centeredLeft As Double = targetRange.Left + ((targetRange.Width - logoWidth) / 2)
            Dim centeredTop As Double = targetRange.Top + ((targetRange.Height - logoHeight) / 2)

            ' Arguments are the file, LinkToFile False, SaveWithDocument True, then position and
            ' size, so the picture is embedded and does not depend on the temp logo file
            ' afterwards.
            ws.Shapes.AddPicture(
                logoFile,
                False,
                True,
                centeredLeft,
                centeredTop,
                logoWidth,
                logoHeight
            )

            ws.Activate()

            Try
                ' Zoom needs an active window, which a hidden instance may not provide; a failure
                ' here is ignored.
                app.ActiveWindow.Zoom = 85
            Catch
            End Try

            wb.Save()

        Finally
            If wb IsNot Nothing Then
                Try : wb.Close(False) : Catch : End Try
            End If

            If app IsNot Nothing Then
                Try : app.Quit() : Catch : End Try
            End If

            ws = Nothing
            wb = Nothing
            app = Nothing

            ' Collect followed by WaitForPendingFinalizers releases the COM wrappers so the Excel
            ' process can exit.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Converts the workbook to PDF through Excel's ExportAsFixedFormat, which applies the print
    ''' area and fit-to-width page setup written by CreateExitGateReportWorkbook. Cleanup mirrors
    ''' AddExitGateLogoToExcelFile.
    ''' </summary>
    Private Sub ExportExitGateExcelToPdf(excelFile As String, pdfFile As String)
        Dim app As Object = Nothing
        Dim wb As Object = Nothing

        Try
            app = CreateObject("Excel.Application")
            app.Visible = False
            app.DisplayAlerts = False

            wb = app.Workbooks.Open(excelFile)

            ' Positional arguments: type 0 is PDF, quality 0 is standard, IncludeDocProperties
            ' True, IgnorePrintAreas False, so the print area limits the output.
            wb.ExportAsFixedFormat(
            0,
            pdfFile,
            0,
            True,
            False
        )

        Finally
            If wb IsNot Nothing Then
                Try : wb.Close(False) : Catch : End Try
            End If

            If app IsNot Nothing Then
                Try : app.Quit() : Catch : End Try
            End If

            wb = Nothing
            app = Nothing

            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Converts a 1-based column number to letters in bijective base 26. Example: 28 gives modulo
    ''' 1, so B, and dividend (28 - 1) / 26 floored to 1; then modulo 0, so A, giving AB. Zero or
    ''' negative input returns an empty string.
    ''' </summary>
    Private Function GetExcelColumnName(columnNumber As Integer) As String
        Dim dividend As Integer = columnNumber
        Dim columnName As String = ""

        While dividend > 0
            Dim modulo As Integer = (dividend - 1) Mod 26
            columnName = Chr(65 + modulo) & columnName
            dividend = CInt(Math.Floor((dividend - modulo) / 26))
        End While

        Return columnName
    End Function

    ''' <summary>
    ''' Resets the row cursor so every print job starts from the first grid row.
    ''' </summary>
    Private Sub Report_BeginPrint(sender As Object, e As PrintEventArgs)
        _printRowIndex = 0
    End Sub

    ''' <summary>
    ''' Draws the title, the period line and a header row, then as many grid rows as fit. When the
    ''' next row would cross the bottom margin it sets HasMorePages and returns, leaving
    ''' _printRowIndex on that row for the next page. Each page repeats the title and header.
    ''' Columns share the width equally and run from the right edge for right-to-left reading.
    ''' </summary>
    Private Sub Report_PrintPage(sender As Object, e As PrintPageEventArgs)
        Dim g = e.Graphics
        Dim bounds = e.MarginBounds
        Dim y As Single = bounds.Top

        Using titleFont As New Font("Cairo", 15, FontStyle.Bold),
            textFont As New Font("Cairo", 7.5F, FontStyle.Bold),
            cellFont As New Font("Cairo", 7),
            pen As New Pen(Color.Gray, 0.6F),
            brush As New SolidBrush(Color.Black)

            Dim title As String = "تقرير بوابة خروج الطلاب"
            g.DrawString(title, titleFont, brush, New RectangleF(bounds.Left, y, bounds.Width, 35), CreateCenteredFormat())
            y += 34

            Using infoFont As New Font("Cairo", 9, FontStyle.Regular)
                ' Both range dates and the print time are in Hijri form, each followed by the era
                ' suffix.
                Dim info = "الفترة: " & FormatHijriDate(dtpFrom.Value.Date, "yyyy/MM/dd") & " هـ إلى " & FormatHijriDate(dtpTo.Value.Date, "yyyy/MM/dd") & " هـ" & "    |    طبع في: " & FormatHijriDate(Date.Now, "yyyy/MM/dd hh:mm tt") & " هـ"
                g.DrawString(info, infoFont, brush, New RectangleF(bounds.Left, y, bounds.Width, 28), CreateCenteredFormat())
            End Using

            y += 34

            Dim columns As New List(Of DataGridViewColumn)()

            For Each col As DataGridViewColumn In dgvReport.Columns
                If col.Visible Then columns.Add(col)
            Next

            ' With no visible columns there is nothing to lay out, so printing ends after the
            ' title.
            If columns.Count = 0 Then
                e.HasMorePages = False
                Return
            End If

            ' Example: 800 units of width and 10 visible columns give 80 each; column i spans
            ' Right-(i+1)*80 to Right-i*80, so column 0 sits at the right edge.
            Dim colWidth As Single = bounds.Width / columns.Count
            Dim rowHeight As Single = 32

            For i = 0 To columns.Count - 1
                Dim r As New RectangleF(bounds.Right - ((i + 1) * colWidth), y, colWidth, rowHeight)
                g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height)
                g.DrawString(columns(i).HeaderText, textFont, brush, r, CreateCenteredFormat())
            Next

            y += rowHeight

            Dim rowPrintHeight As Single = 29

            While _printRowIndex < dgvReport.Rows.Count
                ' The check runs before a row is drawn, so no row is split across pages.
                If y + rowPrintHeight > bounds.Bottom Then
                    e.HasMorePages = True
                    Return
                End If

                Dim row = dgvReport.Rows(_printRowIndex)

                For i = 0 To columns.Count - 1
                    Dim rect As New RectangleF(bounds.Right - ((i + 1) * colWidth), y, colWidth, rowPrintHeight)
                    g.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height)
                    ' FormattedValue gives the same display text as the grid, including the
                    ' hours-and-minutes duration.
                    Dim text As String = Convert.ToString(row.Cells(columns(i).Name).FormattedValue)
                    g.DrawString(text, cellFont, brush, rect, CreateCenteredFormat())
                Next

                y += rowPrintHeight
                _printRowIndex += 1
            End While
        End Using

        ' Only reached once the loop has drawn every row, so the record count appears only on the
        ' last page, just below the bottom margin.
        Using infoFooterFont As New Font("Cairo", 8, FontStyle.Regular)
            Dim footer = "DRAVOVO - عدد السجلات: " & dgvReport.Rows.Count.ToString()
            e.Graphics.DrawString(footer, infoFooterFont, Brushes.Gray, New RectangleF(e.MarginBounds.Left, e.MarginBounds.Bottom + 6, e.MarginBounds.Width, 22), CreateCenteredFormat())
        End Using

        e.HasMorePages = False
    End Sub

    ''' <summary>
    ''' Returns a new StringFormat on each call. Ellipsis trimming keeps long text inside its cell
    ''' rectangle, and the right-to-left flag keeps Arabic text in order.
    ''' </summary>
    Private Function CreateCenteredFormat() As StringFormat
        Return New StringFormat() With {
            .Alignment = StringAlignment.Center,
            .LineAlignment = StringAlignment.Center,
            .Trimming = StringTrimming.EllipsisCharacter,
            .FormatFlags = StringFormatFlags.DirectionRightToLeft
        }
    End Function

    ''' <summary>
    ''' On a secondary device it only checks that the table, all thirteen listed columns and both
    ''' indexes exist, and throws if any is missing; it runs no DDL there. Otherwise it creates the
    ''' table and its two indexes when the table is absent. An existing table is left as it is, even
    ''' if its columns differ.
    ''' </summary>
    Private Sub EnsureGateLogTable()
        If ModuleConnection.IsSecondaryDevice Then
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()

                Dim schemaCheckSql As String =
                    "SELECT CASE " &
                    "WHEN OBJECT_ID(N'dbo.StudentPermitGateLog',N'U') IS NULL " &
                    "OR EXISTS (" &
                    "SELECT 1 FROM (VALUES " &
                    "(N'GateLogID'),(N'PermitID'),(N'ContactID'),(N'PermitNumber'),(N'StudentName'),(N'ScannedAt'),(N'ConfirmedAt'),(N'OperationResult'),(N'IsConfirmed'),(N'RejectReason'),(N'GateUser'),(N'GateDevice'),(N'IPAddress')" &
                    ") AS RequiredColumns(ColumnName) " &
                    "WHERE COL_LENGTH(N'dbo.StudentPermitGateLog', RequiredColumns.ColumnName) IS NULL" &
                    ") " &
                    "OR NOT EXISTS (SELECT 1 FROM sys.indexes WHERE object_id = OBJECT_ID(N'dbo.StudentPermitGateLog') AND name = N'IX_StudentPermitGateLog_ScannedAt') " &
                    "OR NOT EXISTS (SELECT 1 FROM sys.indexes WHERE object_id = OBJECT_ID(N'dbo.StudentPermitGateLog') AND name = N'IX_StudentPermitGateLog_PermitNumber') " &
                    "THEN 0 ELSE 1 END"

                Using cmd As New SqlCommand(schemaCheckSql, con)
                    ' The CASE yields 0 when any check fails. The thrown message reaches the user
                    ' through LoadReport's error dialog.
                    If Convert.ToInt32(cmd.ExecuteScalar()) <> 1 Then
                        Throw New ApplicationException("Exit gate log schema is not ready on the main database.")
                    End If
                End Using
            End Using
            Return
        End If

        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()

            ' The IF guard lets this run on every load without error. Index creation sits inside
            ' the same BEGIN..END, so it runs only together with table creation.
            Dim gateLogTableSql As String =
                "IF OBJECT_ID(N'dbo.StudentPermitGateLog',N'U') IS NULL " &
                "BEGIN " &
                "CREATE TABLE dbo.StudentPermitGateLog(" &
                "GateLogID INT IDENTITY(1,1) NOT NULL PRIMARY KEY," &
                "PermitID INT NULL," &
                "ContactID INT NULL," &
                "PermitNumber NVARCHAR(100) NOT NULL DEFAULT(N'')," &
                "StudentName NVARCHAR(250) NOT NULL DEFAULT(N'')," &
                "ScannedAt DATETIME NOT NULL DEFAULT(GETDATE())," &
                "ConfirmedAt DATETIME NULL," &
                "OperationResult NVARCHAR(30) NOT NULL," &
                "IsConfirmed BIT NOT NULL DEFAULT(0)," &
                "RejectReason NVARCHAR(500) NOT NULL DEFAULT(N'')," &
                "GateUser NVARCHAR(150) NOT NULL DEFAULT(N'')," &
                "GateDevice NVARCHAR(150) NOT NULL DEFAULT(N'')," &
                "IPAddress NVARCHAR(60) NOT NULL DEFAULT(N'')" &
                "); " &
                "CREATE INDEX IX_StudentPermitGateLog_ScannedAt ON dbo.StudentPermitGateLog(ScannedAt); " &
                "CREATE INDEX IX_StudentPermitGateLog_PermitNumber ON dbo.StudentPermitGateLog(PermitNumber); " &
                "END"

            Using cmd As New SqlCommand(gateLogTableSql, con)
                cmd.CommandTimeout = 60
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Formats with the ar-SA culture on the Um Al-Qura calendar. If that throws, for example for a
    ''' date outside the calendar's supported range, it falls back to the current culture with the
    ''' same pattern. A new CultureInfo is built on each call because the read-only instances from
    ''' GetCultureInfo reject a calendar change.
    ''' </summary>
    Private Function FormatHijriDate(value As DateTime, formatText As String) As String
        Try
            Dim culture As New CultureInfo("ar-SA")
            culture.DateTimeFormat.Calendar = New UmAlQuraCalendar()
            Return value.ToString(formatText, culture)
        Catch
            Return value.ToString(formatText)
        End Try
    End Function

    ''' <summary>
    ''' Image button on a flat transparent background. If the resource cannot be loaded, the catch
    ''' gives it a text caption instead, so the footer always has a usable back button.
    ''' </summary>
    Private Function CreateUnifiedBackButton() As Button
        Dim btn As New Button()
        btn.Name = "btnBackExitGateReport"
        btn.Width = 40
        btn.Height = 40
        btn.Text = ""

        Try
            btn.BackgroundImage = My.Resources.BackButtonNavy
            btn.BackgroundImageLayout = ImageLayout.Zoom
        Catch
            btn.Text = "رجوع"
            btn.ForeColor = Color.FromArgb(35, 45, 65)
            btn.Font = New Font("Cairo", 8, FontStyle.Bold)
        End Try

        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 0
        btn.FlatAppearance.MouseOverBackColor = Color.Transparent
        btn.FlatAppearance.MouseDownBackColor = Color.Transparent
        btn.BackColor = Color.Transparent
        btn.UseVisualStyleBackColor = False
        btn.Cursor = Cursors.Hand
        btn.TabStop = False
        Return btn
    End Function

    ''' <summary>
    ''' White card panel that fills its layout cell; every section of the screen is wrapped in one.
    ''' </summary>
    Private Function CreateCard() As Panel
        Return New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4),
            .BackColor = Color.White
        }
    End Function

    ''' <summary>
    ''' The width only takes effect where the caller does not dock the button; every caller on this
    ''' form sets Dock to Fill.
    ''' </summary>
    Private Function CreateButton(textValue As String, backColor As Color, widthValue As Integer) As Button
        Dim btn As New Button() With {
            .Text = textValue,
            .Width = widthValue,
            .Height = 42,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = backColor,
            .ForeColor = Color.White,
            .Font = New Font("Cairo", 8.5F, FontStyle.Bold),
            .Cursor = Cursors.Hand,
            .Margin = New Padding(4)
        }
        btn.FlatAppearance.BorderSize = 0
        Return btn
    End Function

    ''' <summary>
    ''' Only the date part of the picker values is used, since LoadReport and the exports read
    ''' Value.Date.
    ''' </summary>
    Private Sub ConfigureDatePicker(picker As DateTimePicker)
        picker.Dock = DockStyle.Fill
        picker.Margin = New Padding(4, 7, 4, 7)
        picker.Format = DateTimePickerFormat.Custom
        picker.CustomFormat = "yyyy/MM/dd"
        picker.Font = New Font("Cairo", 8.5F)
        picker.RightToLeft = RightToLeft.Yes
        picker.RightToLeftLayout = True
    End Sub

    ''' <summary>
    ''' Bijective base 26 that decrements before each digit. Zero or negative input returns A
    ''' instead of an empty string, so range addresses always get a column letter. Example: 52
    ''' becomes 51, 51 Mod 26 = 25 gives Z, 51 \ 26 = 1; then 0 gives A, so the result is AZ.
    ''' </summary>
    Private Function GetExcelColumnLetter(columnNumber As Integer) As String
        If columnNumber <= 0 Then Return "A"

        Dim result As String = ""
        Dim number As Integer = columnNumber

        While number > 0
            number -= 1
            result = ChrW(65 + (number Mod 26)) & result
            number = number \ 26
        End While

        Return result
    End Function

End Class
