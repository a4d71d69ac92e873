' Drives the attendance report screen and adds a logo to its exported Excel file. Factory methods
' build the styled stat cards, combos, date pickers, filter fields and grid. The grade and class
' loaders fill their combos from active contacts and share the attendanceReportLoadingFilters
' flag, which stops the class loader from running while lists are being rebuilt.
' LoadAttendanceReportData runs the report in order: fix the date range, query through
' GetAttendanceReportDetails, update the cards, then bind the daily or summary view.
' AddAttendanceLogoToExcelFile uses Excel automation to place a logo in a workbook that has
' already been written.
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

#Region " AttendanceReportHelpers "

    ''' <summary>
    ''' Opens an existing workbook through late-bound Excel automation and centers a logo over the
    ''' rightmost three columns of rows 3 to 6 on the first sheet. It then saves in place. Any
    ''' failure before Save reaches the caller only after the Finally block has closed the workbook
    ''' and quit Excel.
    ''' </summary>
    Private Sub AddAttendanceLogoToExcelFile(excelFile As String,
                                             logoFile As String,
                                             totalColumns As Integer)

        Dim xlApp As Object = Nothing
        Dim wb As Object = Nothing
        Dim ws As Object = Nothing

        Try
            ' CreateObject binds late, so no interop reference is needed. Hiding Excel and turning
            ' off alerts keeps Save and Close from showing prompts.
            xlApp = CreateObject("Excel.Application")
            xlApp.Visible = False
            xlApp.DisplayAlerts = False

            wb = xlApp.Workbooks.Open(excelFile)
            ws = wb.Worksheets(1)
            ws.Activate()

            ' Zoom goes through ActiveWindow, which can throw when Excel runs hidden. The empty
            ' Catch keeps this cosmetic step from aborting the logo insertion.
            Try
                xlApp.ActiveWindow.Zoom = 85
            Catch
            End Try

            ' The logo spans the last three columns, and Math.Max stops the start at column 1 for
            ' narrow sheets. For example, totalColumns 10 gives range H3:J6, and totalColumns 2
            ' gives A3:B6.
            Dim logoFirstCol As Integer = Math.Max(1, totalColumns - 2)
            Dim logoTopLeft As String = GetAttendanceExcelColumnLetter(logoFirstCol) & "3"
            Dim logoBottomRight As String = GetAttendanceExcelColumnLetter(totalColumns) & "6"

            Dim targetRange As Object = ws.Range(logoTopLeft & ":" & logoBottomRight)

            ' The picture has a fixed size of 130 by 75 points and is centered using the range's
            ' Left, Top, Width and Height in points. If the range is smaller than the picture, the
            ' offsets go negative and the image overhangs the range evenly on both sides.
            Dim logoWidth As Double = 130
            Dim logoHeight As Double = 75
            Dim logoLeft As Double = targetRange.Left + ((targetRange.Width - logoWidth) / 2)
            Dim logoTop As Double = targetRange.Top + ((targetRange.Height - logoHeight) / 2)

            ' LinkToFile False with SaveWithDocument True embeds the image, so the workbook no
            ' longer needs the logo file.
            ws.Shapes.AddPicture(
                logoFile, False, True,
                logoLeft, logoTop, logoWidth, logoHeight)

            wb.Save()

        Finally
            ' Close(False) discards unsaved changes: after a successful Save nothing is lost, and
            ' after an earlier failure the file stays untouched. Each call has its own Try so a
            ' failing Close still lets Quit run.
            If wb IsNot Nothing Then
                Try : wb.Close(False) : Catch : End Try
            End If
            If xlApp IsNot Nothing Then
                Try : xlApp.Quit() : Catch : End Try
            End If

            ' Dropping the references and then forcing collection and finalizers releases the COM
            ' wrappers. Without this, the Excel process can stay alive after Quit.
            ws = Nothing
            wb = Nothing
            xlApp = Nothing

            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Converts a 1-based column number to Excel letters in bijective base 26. Decrementing before
    ''' Mod maps 1 to 26 onto A to Z with no zero digit. For example, 28 becomes 27, 27 Mod 26 = 1
    ''' gives "B", 27 \ 26 = 1 then gives "A", so the result is "AB". Zero or a negative number
    ''' returns an empty string.
    ''' </summary>
    Private Function GetAttendanceExcelColumnLetter(columnNumber As Integer) As String
        Dim result As String = ""

        Do While columnNumber > 0
            columnNumber -= 1
            result = Chr(65 + (columnNumber Mod 26)) & result
            columnNumber \= 26
        Loop

        Return result
    End Function

    ''' <summary>
    ''' Builds a stat card and hands its value label back through ByRef. This lets the caller keep
    ''' the label in a field that UpdateAttendanceReportCards later writes to.
    ''' </summary>
    Private Function CreateAttendanceReportCard(titleText As String,
                                                accentColor As Color,
                                                ByRef valueLabel As Label,
                                                defaultText As String) As Panel
        Dim card As New AttendanceSurfacePanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4, 0, 4, 0),
            .Padding = New Padding(4),
            .BackColor = Color.White,
            .BorderColor = accentColor,
            .BorderWidth = 0.7F,
            .CornerRadius = 10,
            .AccentColor = accentColor,
            .ShowAccent = True
        }

        Dim titleLabel As New Label With {
            .Text = titleText,
            .Dock = DockStyle.Top,
            .Height = 24,
            .Font = New Font("Cairo", 7.2F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(85, 95, 110),
            .TextAlign = ContentAlignment.BottomCenter
        }

        valueLabel = New Label With {
            .Text = defaultText,
            .Dock = DockStyle.Fill,
            .Font = New Font("Cairo", 13.0F, FontStyle.Bold),
            .ForeColor = accentColor,
            .TextAlign = ContentAlignment.TopCenter
        }

        ' WinForms docks the last-added control first, so the title takes the top strip and the
        ' value label fills the rest. Swapping these two Add calls would let the fill label cover
        ' the title.
        card.Controls.Add(valueLabel)
        card.Controls.Add(titleLabel)

        Return card
    End Function

    Private Function CreateAttendanceReportCombo() As ComboBox
        Return New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Cairo", 8.0F, FontStyle.Regular),
            .FlatStyle = FlatStyle.Flat,
            .RightToLeft = RightToLeft.Yes
        }
    End Function

    Private Function CreateAttendanceReportDatePicker() As DateTimePicker
        Return New DateTimePicker With {
            .Format = DateTimePickerFormat.Custom,
            .CustomFormat = "yyyy/MM/dd",
            .Font = New Font("Cairo", 8.0F, FontStyle.Regular),
            .RightToLeft = RightToLeft.No,
            .RightToLeftLayout = False
        }
    End Function

    Private Function CreateAttendanceReportFilterField(titleText As String,
                                                       fieldControl As Control) As Panel
        Dim host As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4, 0, 4, 0),
            .BackColor = Color.Transparent
        }

        Dim titleLabel As New Label With {
            .Text = titleText,
            .Dock = DockStyle.Top,
            .Height = 22,
            .Font = New Font("Cairo", 7.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(80, 90, 105),
            .TextAlign = ContentAlignment.MiddleRight
        }

        ' The field is forced to fill the space under the title, using the same add order as the
        ' card.
        fieldControl.Dock = DockStyle.Fill

        host.Controls.Add(fieldControl)
        host.Controls.Add(titleLabel)

        Return host
    End Function

    Private Sub ConfigureAttendanceReportGrid(dgv As DataGridView)
        ' The grid is read-only with single full-row selection and no new-row line, so the bound
        ' report table can't be edited from the screen.
        dgv.Dock = DockStyle.Fill
        dgv.RightToLeft = RightToLeft.Yes
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.AllowUserToResizeRows = False
        dgv.RowHeadersVisible = False
        dgv.ReadOnly = True
        dgv.MultiSelect = False
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgv.BackgroundColor = Color.White
        dgv.BorderStyle = BorderStyle.None
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.GridColor = Color.FromArgb(232, 236, 243)
        dgv.EnableHeadersVisualStyles = False
        dgv.ColumnHeadersHeight = 38

        dgv.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(8, 31, 78)
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        dgv.DefaultCellStyle.Font = New Font("Cairo", 8.0F, FontStyle.Regular)
        dgv.DefaultCellStyle.ForeColor = Color.FromArgb(35, 45, 65)
        dgv.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgv.DefaultCellStyle.SelectionBackColor = Color.FromArgb(232, 242, 255)
        dgv.DefaultCellStyle.SelectionForeColor = Color.FromArgb(20, 38, 65)

        dgv.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(250, 252, 255)
        dgv.RowTemplate.Height = 31
    End Sub

    ''' <summary>
    ''' Rebuilds the grade list as the "all" entry plus the distinct non-empty grades of active
    ''' contacts; a NULL IsActive counts as active. While the flag is set,
    ''' LoadAttendanceReportClasses exits if anything reaches it. The explicit call at the end loads
    ''' classes once, for the final grade selection.
    ''' </summary>
    Private Sub LoadAttendanceReportGrades()
        If cmbAttendanceReportGrade Is Nothing Then Exit Sub

        attendanceReportLoadingFilters = True
        cmbAttendanceReportGrade.Items.Clear()
        cmbAttendanceReportGrade.Items.Add("الكل")

        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()

                Dim sql = "SELECT DISTINCT ISNULL(GradeName,N'') GradeName FROM WhatsAppContacts WHERE ISNULL(IsActive,1)=1 AND ISNULL(GradeName,N'')<>N'' ORDER BY GradeName"
                Using cmd As New SqlCommand(sql, conn)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            cmbAttendanceReportGrade.Items.Add(dr("GradeName").ToString())
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' If the query fails, the combo keeps only the "all" entry, and the selection below
            ' still works.
            AppMsg.Error("فشل تحميل صفوف التقرير:" & vbCrLf & ex.Message)
        End Try

        ' Index 0 is the "all" entry, which exists even when the query failed. That makes this
        ' assignment valid in every case.
        cmbAttendanceReportGrade.SelectedIndex = 0
        attendanceReportLoadingFilters = False

        LoadAttendanceReportClasses()
    End Sub

    Private Sub LoadAttendanceReportClasses()
        ' Leaves when the flag is set, so it neither runs during a grade rebuild nor re-enters
        ' through its own combo changes.
        If cmbAttendanceReportClass Is Nothing OrElse attendanceReportLoadingFilters Then Exit Sub

        attendanceReportLoadingFilters = True
        cmbAttendanceReportClass.Items.Clear()
        cmbAttendanceReportClass.Items.Add("الكل")

        ' An empty grade means no grade filter, which is the case for the "all" entry or no
        ' selection.
        Dim gradeName As String = ""

        If cmbAttendanceReportGrade.SelectedItem IsNot Nothing AndAlso
           cmbAttendanceReportGrade.SelectedItem.ToString() <> "الكل" Then
            gradeName = cmbAttendanceReportGrade.SelectedItem.ToString()
        End If

        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()

                ' When @GradeName is empty the grade condition is true, so one query serves both
                ' "all" and a specific grade.
                Dim sql = "SELECT DISTINCT ISNULL(ClassName,N'') ClassName " &
                          "FROM WhatsAppContacts WHERE ISNULL(IsActive,1)=1 AND ISNULL(ClassName,N'')<>N'' " &
                          "AND (@GradeName=N'' OR ISNULL(GradeName,N'')=@GradeName) ORDER BY ClassName"

                Using cmd As New SqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@GradeName", gradeName)

                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            cmbAttendanceReportClass.Items.Add(dr("ClassName").ToString())
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            AppMsg.Error("فشل تحميل فصول التقرير:" & vbCrLf & ex.Message)
        End Try

        cmbAttendanceReportClass.SelectedIndex = 0
        attendanceReportLoadingFilters = False
    End Sub

    ''' <summary>
    ''' Keeps To from being earlier than From by moving To forward, never From back. For example, if
    ''' From is three days after To, To becomes From's day. Time parts are dropped by comparing Date
    ''' values.
    ''' </summary>
    Private Sub ValidateAttendanceReportDates()
        If dtpAttendanceReportFrom Is Nothing OrElse dtpAttendanceReportTo Is Nothing Then Exit Sub

        If dtpAttendanceReportFrom.Value.Date > dtpAttendanceReportTo.Value.Date Then
            dtpAttendanceReportTo.Value = dtpAttendanceReportFrom.Value.Date
        End If
    End Sub

    Private Function GetAttendanceReportDetails() As DataTable
        Dim dt As New DataTable()

        ' Filters are read from each combo's Text. A missing control or the "all" text becomes an
        ' empty string, which the query treats as no filter.
        Dim gradeName As String = If(cmbAttendanceReportGrade Is Nothing OrElse cmbAttendanceReportGrade.Text = "الكل", "", cmbAttendanceReportGrade.Text.Trim())
        Dim className As String = If(cmbAttendanceReportClass Is Nothing OrElse cmbAttendanceReportClass.Text = "الكل", "", cmbAttendanceReportClass.Text.Trim())
        Dim statusName As String = If(cmbAttendanceReportStatus Is Nothing OrElse cmbAttendanceReportStatus.Text = "الكل", "", cmbAttendanceReportStatus.Text.Trim())
        Dim searchText As String = If(txtAttendanceReportSearch Is Nothing, "", txtAttendanceReportSearch.Text.Trim())

        ' The search box's placeholder text counts as no search, so an untouched box doesn't
        ' filter on that text.
        If searchText = AttendanceReportSearchPlaceholder Then searchText = ""

        Using conn As New SqlConnection(ConnectionString)
            conn.Open()

            ' The date range is half-open: at or after From and before the day after To, so rows
            ' at any time on the To day are included. A NULL LateMinutes is returned as 0, so
            ' later Convert.ToInt32 calls never see DBNull.
            Dim sql =
                "SELECT A.ContactID, A.AttendanceDate, " &
                "ISNULL(C.NationalID,N'') NationalID, ISNULL(C.FullName,N'') StudentName, " &
                "ISNULL(C.GradeName,N'') GradeName, ISNULL(C.ClassName,N'') ClassName, " &
                "A.FirstPunchTime, A.LastPunchTime, ISNULL(A.AttendanceStatus,N'غائب') AttendanceStatus, " &
                "ISNULL(A.LateMinutes,0) LateMinutes, ISNULL(A.Notes,N'') Notes " &
                "FROM StudentAttendance A INNER JOIN WhatsAppContacts C ON C.ContactID=A.ContactID " &
                "WHERE A.AttendanceDate>=@DateFrom AND A.AttendanceDate<DATEADD(DAY,1,@DateTo) " &
                "AND ISNULL(C.IsActive,1)=1 AND (@GradeName=N'' OR ISNULL(C.GradeName,N'')=@GradeName) " &
                "AND (@ClassName=N'' OR ISNULL(C.ClassName,N'')=@ClassName) " &
                "AND (@StatusName=N'' OR ISNULL(A.AttendanceStatus,N'')=@StatusName) " &
                "AND (@SearchText=N'' OR ISNULL(C.FullName,N'') LIKE @SearchLike OR ISNULL(C.NationalID,N'') LIKE @SearchLike) " &
                "ORDER BY A.AttendanceDate DESC, C.GradeName, C.ClassName, C.FullName"

            Using cmd As New SqlCommand(sql, conn)
                cmd.Parameters.AddWithValue("@DateFrom", dtpAttendanceReportFrom.Value.Date)
                cmd.Parameters.AddWithValue("@DateTo", dtpAttendanceReportTo.Value.Date)
                cmd.Parameters.AddWithValue("@GradeName", gradeName)
                cmd.Parameters.AddWithValue("@ClassName", className)
                cmd.Parameters.AddWithValue("@StatusName", statusName)
                cmd.Parameters.AddWithValue("@SearchText", searchText)
                ' The search text is wrapped in % so it matches anywhere in the full name or
                ' national ID.
                cmd.Parameters.AddWithValue("@SearchLike", "%" & searchText & "%")

                Using da As New SqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using

        Return dt
    End Function

    ''' <summary>
    ''' Validating the dates first means the query uses the corrected range. The cards always count
    ''' the full result, whichever view is bound. Any exception, including database errors, is shown
    ''' as a message, and the grid keeps its previous contents.
    ''' </summary>
    Private Sub LoadAttendanceReportData()
        If dgvAttendanceReport Is Nothing Then Exit Sub

        Try
            ValidateAttendanceReportDates()

            Dim dt = GetAttendanceReportDetails()
            UpdateAttendanceReportCards(dt)

            ' Only this exact daily-log view text selects the per-row grid. Any other view text,
            ' including an empty one, binds the summary.
            If cmbAttendanceReportView IsNot Nothing AndAlso
               cmbAttendanceReportView.Text = "السجل اليومي" Then

                BindAttendanceReportDaily(dt)
            Else
                BindAttendanceReportSummary(dt)
            End If

            UpdateAttendanceReportResultCount()

        Catch ex As Exception
            AppMsg.Error("فشل تحميل تقرير الحضور:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Counts rows per known status; a row with any other status adds only to the total. Late
    ''' minutes are summed over every row. For example, rows with present, late (12 minutes) and
    ''' absent give a total of 3, one in each count, and 12 minutes.
    ''' </summary>
    Private Sub UpdateAttendanceReportCards(dt As DataTable)
        Dim total As Integer = dt.Rows.Count
        Dim present As Integer = 0
        Dim late As Integer = 0
        Dim absent As Integer = 0
        Dim excused As Integer = 0
        Dim excusedAbsence As Integer = 0
        Dim lateMinutes As Integer = 0

        For Each row As DataRow In dt.Rows
            Select Case row("AttendanceStatus").ToString().Trim()
                Case "حاضر"
                    present += 1
                Case "متأخر"
                    late += 1
                Case "غائب"
                    absent += 1
                Case "مستأذن"
                    excused += 1
                Case "غياب بعذر"
                    excusedAbsence += 1
            End Select

            lateMinutes += Convert.ToInt32(row("LateMinutes"))
        Next

        If lblAttendanceReportTotal IsNot Nothing Then lblAttendanceReportTotal.Text = total.ToString()
        If lblAttendanceReportPresent IsNot Nothing Then lblAttendanceReportPresent.Text = present.ToString()
        If lblAttendanceReportLate IsNot Nothing Then lblAttendanceReportLate.Text = late.ToString()
        If lblAttendanceReportAbsent IsNot Nothing Then lblAttendanceReportAbsent.Text = absent.ToString()
        If lblAttendanceReportExcused IsNot Nothing Then lblAttendanceReportExcused.Text = excused.ToString()
        If lblAttendanceReportExcusedAbsence IsNot Nothing Then lblAttendanceReportExcusedAbsence.Text = excusedAbsence.ToString()
        If lblAttendanceReportLateMinutes IsNot Nothing Then lblAttendanceReportLateMinutes.Text = lateMinutes.ToString() & " دقيقة"
    End Sub

    ''' <summary>
    ''' Clearing DataSource first drops the previous view's columns before the new schema is bound.
    ''' The display table holds dates and punch times as preformatted strings.
    ''' </summary>
    Private Sub BindAttendanceReportDaily(dt As DataTable)
        dgvAttendanceReport.DataSource = Nothing

        Dim data As New DataTable()
        data.Columns.Add("ContactID", GetType(Integer))
        data.Columns.Add("AttendanceDate", GetType(String))
        data.Columns.Add("NationalID", GetType(String))
        data.Columns.Add("StudentName", GetType(String))
        data.Columns.Add("GradeName", GetType(String))
        data.Columns.Add("ClassName", GetType(String))
        data.Columns.Add("FirstPunch", GetType(String))
        data.Columns.Add("LastPunch", GetType(String))
        data.Columns.Add("AttendanceStatus", GetType(String))
        data.Columns.Add("LateMinutes", GetType(Integer))
        data.Columns.Add("Notes", GetType(String))

        For Each row As DataRow In dt.Rows
            Dim firstPunchText As String = ""
            Dim lastPunchText As String = ""

            ' A NULL punch time shows as an empty cell rather than a default time.
            If Not IsDBNull(row("FirstPunchTime")) Then
                ' "hh:mm tt" gives 12-hour time with the current culture's AM/PM designator. For
                ' example, 13:05 shows as 01:05 PM in a culture that uses PM.
                firstPunchText = Convert.ToDateTime(row("FirstPunchTime")).ToString("hh:mm tt")
            End If

            If Not IsDBNull(row("LastPunchTime")) Then
                lastPunchText = Convert.ToDateTime(row("LastPunchTime")).ToString("hh:mm tt")
            End If

            data.Rows.Add(
                Convert.ToInt32(row("ContactID")),
                Convert.ToDateTime(row("AttendanceDate")).ToString("yyyy/MM/dd"),
                row("NationalID").ToString(),
                row("StudentName").ToString(),
                row("GradeName").ToString(),
                row("ClassName").ToString(),
                firstPunchText,
                lastPunchText,
                row("AttendanceStatus").ToString(),
                Convert.ToInt32(row("LateMinutes")),
                row("Notes").ToString()
            )
        Next

        ' Column formatting must come after binding, because the grid creates its columns only
        ' when DataSource is assigned.
        dgvAttendanceReport.DataSource = data
        FormatAttendanceReportDailyColumns()
    End Sub

#End Region

End Class
