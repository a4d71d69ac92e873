Imports System.Drawing.Printing
Imports System.Globalization
Imports System.IO
Imports ClosedXML.Excel

Partial Public Class FrmMain
    Inherits Form

#Region "تقرير المعلمين - التصفية والإحصائيات"

    ''' <summary>
    ''' "الكل" first, then each non-blank specialization once, sorted.
    ''' </summary>
    Private Function GetTeachersReportSpecializationList(reportTable As DataTable) As List(Of String)
        Return GetReportDistinctValues(reportTable, "Specialization", Nothing, "")
    End Function

    ''' <summary>
    ''' total, with and without mobile are counted over the whole table; visible is the number of
    ''' rows the filter keeps. A filter that cannot be applied keeps every row, as the grid does.
    ''' </summary>
    Private Sub GetTeachersReportStatsData(reportTable As DataTable,
                                           filterExpression As String,
                                           ByRef totalTeachers As Integer,
                                           ByRef visibleTeachers As Integer,
                                           ByRef teachersWithMobile As Integer,
                                           ByRef teachersWithoutMobile As Integer)
        totalTeachers = 0
        visibleTeachers = 0
        teachersWithMobile = 0
        teachersWithoutMobile = 0
        If reportTable Is Nothing Then Return

        totalTeachers = reportTable.Rows.Count
        For Each row As DataRow In reportTable.Rows
            If Convert.ToString(row("MobileNumber")).Trim() <> "" Then
                teachersWithMobile += 1
            Else
                teachersWithoutMobile += 1
            End If
        Next

        Dim dv As DataView = BuildTeachersReportFilteredView(reportTable, filterExpression)
        visibleTeachers = If(dv Is Nothing, totalTeachers, dv.Count)
    End Sub

    Private Function GetTeachersReportFilterExpression(searchText As String,
                                                       specializationText As String,
                                                       mobileStatusText As String) As String
        Dim conditions As New List(Of String)()
        Dim search As String = EscapeReportLikeText(searchText)
        Dim specialization As String = If(specializationText, "").Trim().Replace("'", "''")
        Dim mobileStatus As String = If(mobileStatusText, "").Trim()

        If search <> "" Then
            conditions.Add("(TeacherName LIKE '%" & search & "%' OR NationalID LIKE '%" & search & "%' OR MobileNumber LIKE '%" & search & "%')")
        End If

        ' The catch-all entry means no specialization condition.
        If specialization <> "" AndAlso specialization <> "الكل" Then
            conditions.Add("Specialization = '" & specialization & "'")
        End If

        If mobileStatus = "لديهم رقم جوال" Then
            conditions.Add("MobileNumber <> ''")
        ElseIf mobileStatus = "بدون رقم جوال" Then
            conditions.Add("MobileNumber = ''")
        End If

        ' No condition gives an empty filter, which shows every row.
        Return String.Join(" AND ", conditions.ToArray())
    End Function

    Private Function BuildTeachersReportFilteredView(reportTable As DataTable, filterExpression As String) As DataView
        Return BuildReportFilteredView(reportTable, filterExpression)
    End Function

#End Region

#Region "تقرير الطلاب - التصفية والإحصائيات"

    Private Function GetStudentsReportGradeList(reportTable As DataTable) As List(Of String)
        Return GetReportDistinctValues(reportTable, "GradeName", Nothing, "")
    End Function

    ''' <summary>
    ''' Classes of the given grade; a blank grade or "الكل" lists the classes of every grade.
    ''' </summary>
    Private Function GetStudentsReportClassList(reportTable As DataTable, gradeText As String) As List(Of String)
        Return GetReportDistinctValues(reportTable, "ClassName", "GradeName", gradeText)
    End Function

    ''' <summary>
    ''' Everything but visible is counted over the whole table. A class is counted once per grade,
    ''' so class 1 of two grades counts twice.
    ''' </summary>
    Private Sub GetStudentsReportStatsData(reportTable As DataTable,
                                           filterExpression As String,
                                           ByRef totalStudents As Integer,
                                           ByRef visibleStudents As Integer,
                                           ByRef studentsWithMobile As Integer,
                                           ByRef gradesCount As Integer,
                                           ByRef classesCount As Integer)
        totalStudents = 0
        visibleStudents = 0
        studentsWithMobile = 0
        gradesCount = 0
        classesCount = 0
        If reportTable Is Nothing Then Return

        Dim grades As New HashSet(Of String)()
        Dim classes As New HashSet(Of String)()

        totalStudents = reportTable.Rows.Count
        For Each row As DataRow In reportTable.Rows
            Dim gradeName As String = Convert.ToString(row("GradeName")).Trim()
            Dim className As String = Convert.ToString(row("ClassName")).Trim()

            If Convert.ToString(row("MobileNumber")).Trim() <> "" Then studentsWithMobile += 1
            If gradeName <> "" Then grades.Add(gradeName)
            If className <> "" Then classes.Add(gradeName & "|" & className)
        Next

        gradesCount = grades.Count
        classesCount = classes.Count

        Dim dv As DataView = BuildStudentsReportFilteredView(reportTable, filterExpression)
        visibleStudents = If(dv Is Nothing, totalStudents, dv.Count)
    End Sub

    Private Function GetStudentsReportFilterExpression(searchText As String,
                                                       gradeText As String,
                                                       classText As String) As String
        Dim conditions As New List(Of String)()
        Dim search As String = EscapeReportLikeText(searchText)
        Dim grade As String = If(gradeText, "").Trim().Replace("'", "''")
        Dim className As String = If(classText, "").Trim().Replace("'", "''")

        If search <> "" Then
            conditions.Add("(StudentName LIKE '%" & search & "%' OR NationalID LIKE '%" & search & "%' OR MobileNumber LIKE '%" & search & "%')")
        End If

        If grade <> "" AndAlso grade <> "الكل" Then
            conditions.Add("GradeName = '" & grade & "'")
        End If

        If className <> "" AndAlso className <> "الكل" Then
            conditions.Add("ClassName = '" & className & "'")
        End If

        Return String.Join(" AND ", conditions.ToArray())
    End Function

    Private Function BuildStudentsReportFilteredView(reportTable As DataTable, filterExpression As String) As DataView
        Return BuildReportFilteredView(reportTable, filterExpression)
    End Function

#End Region

#Region "تقارير - دوال مشتركة"

    ''' <summary>
    ''' Quotes are doubled for the RowFilter literal and "[" becomes "[[]", since a bracket opens a
    ''' character set in a LIKE pattern. "*" and "%" are wrapped the same way so they match literally.
    ''' </summary>
    Private Function EscapeReportLikeText(searchText As String) As String
        Return If(searchText, "").Trim().Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
    End Function

    ''' <summary>
    ''' A new view over the table with the filter applied, or Nothing when there is no table or the
    ''' expression is not a valid RowFilter (for example "*" inside a LIKE pattern).
    ''' </summary>
    Private Function BuildReportFilteredView(reportTable As DataTable, filterExpression As String) As DataView
        If reportTable Is Nothing Then Return Nothing

        Try
            Return New DataView(reportTable, If(filterExpression, ""), "", DataViewRowState.CurrentRows)
        Catch ex As Exception When TypeOf ex Is EvaluateException OrElse TypeOf ex Is SyntaxErrorException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' "الكل" followed by the distinct non-blank values of columnName, sorted. When filterColumn is
    ''' given and filterValue is neither blank nor "الكل", only rows whose filterColumn equals it
    ''' are read.
    ''' </summary>
    Private Function GetReportDistinctValues(reportTable As DataTable,
                                             columnName As String,
                                             filterColumn As String,
                                             filterValue As String) As List(Of String)
        Dim values As New List(Of String)()
        Dim filterText As String = If(filterValue, "").Trim()
        Dim useFilter As Boolean = filterColumn IsNot Nothing AndAlso filterText <> "" AndAlso filterText <> "الكل"

        If reportTable IsNot Nothing Then
            For Each row As DataRow In reportTable.Rows
                If useFilter AndAlso Convert.ToString(row(filterColumn)).Trim() <> filterText Then Continue For
                Dim value As String = Convert.ToString(row(columnName)).Trim()
                If value <> "" AndAlso Not values.Contains(value) Then values.Add(value)
            Next
        End If

        values.Sort()
        values.Insert(0, "الكل")
        Return values
    End Function

    ''' <summary>
    ''' Text of a cell as the grid shows it; empty for Nothing or DBNull.
    ''' </summary>
    Private Function GetTableCellDisplayValue(cell As DataGridViewCell) As String
        If cell Is Nothing Then Return ""

        Dim value As Object = cell.FormattedValue
        If value Is Nothing OrElse IsDBNull(value) Then Return ""

        Return value.ToString().Trim()
    End Function

    ''' <summary>
    ''' A column the row's grid does not have prints as an empty cell.
    ''' </summary>
    Private Function GetTeachersReportExportCellValue(row As DataGridViewRow, columnName As String) As String
        If row Is Nothing OrElse row.DataGridView Is Nothing OrElse Not row.DataGridView.Columns.Contains(columnName) Then Return ""

        Return GetTableCellDisplayValue(row.Cells(columnName))
    End Function

    ''' <summary>
    ''' Asks for an .xlsx name and writes the table's mapped columns, in the mapping's order, under
    ''' the school header, the title and the filter line. Errors are shown, not thrown.
    ''' </summary>
    Private Sub ExportModernSimpleExcelSafe(data As DataTable,
                                            columnsMapping As Dictionary(Of String, String),
                                            sheetName As String,
                                            reportTitle As String,
                                            filterText As String,
                                            footerText As String)
        If data Is Nothing OrElse data.Rows.Count = 0 Then
            AppMsg.Warning("لا توجد بيانات لتصديرها.")
            Return
        End If

        Using sfd As New SaveFileDialog()
            sfd.Title = "تصدير " & reportTitle & " إلى Excel"
            sfd.Filter = "Excel Workbook (*.xlsx)|*.xlsx"
            sfd.DefaultExt = "xlsx"
            sfd.AddExtension = True
            sfd.FileName = reportTitle.Replace(" ", "_") & "_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".xlsx"

            If sfd.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim wait As FrmPleaseWait = Nothing

            Try
                wait = FrmPleaseWait.ShowWait(Me, "جاري تصدير " & reportTitle & " إلى Excel...", "فضلاً انتظر")
                Application.DoEvents()

                CreateModernSimpleReportWorkbook(data, columnsMapping, sheetName, reportTitle, filterText, footerText, PaperKind.A4, True, sfd.FileName)

                FrmPleaseWait.CloseWait(wait)
                wait = Nothing

                If AppMsg.Confirm("تم تصدير " & reportTitle & " إلى Excel بنجاح." & vbCrLf & vbCrLf & "هل تريد فتح ملف Excel الآن؟") = DialogResult.Yes Then
                    Process.Start(sfd.FileName)
                End If

            Catch ex As Exception
                FrmPleaseWait.CloseWait(wait)
                wait = Nothing
                AppMsg.Error("تعذر تصدير " & reportTitle & " إلى Excel:" & vbCrLf & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Asks for a .pdf name, lays the report out as a temporary workbook with the given paper and
    ''' orientation and converts it through ExportAttendanceExcelToPdf. The temporary workbook is
    ''' deleted afterwards. Errors are shown, not thrown.
    ''' </summary>
    Private Sub PrintModernPdfReportSafe(data As DataTable,
                                         columnsMapping As Dictionary(Of String, String),
                                         paperSize As PaperKind,
                                         reportTitle As String,
                                         filterText As String,
                                         landscape As Boolean,
                                         footerText As String)
        If data Is Nothing OrElse data.Rows.Count = 0 Then
            AppMsg.Warning("لا توجد بيانات للطباعة.")
            Return
        End If

        Using sfd As New SaveFileDialog()
            sfd.Title = "حفظ " & reportTitle & " PDF"
            sfd.Filter = "PDF (*.pdf)|*.pdf"
            sfd.DefaultExt = "pdf"
            sfd.AddExtension = True
            sfd.FileName = reportTitle.Replace(" ", "_") & "_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".pdf"

            If sfd.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim wait As FrmPleaseWait = Nothing
            Dim tempExcelPath As String = Path.Combine(Path.GetTempPath(), "DRAVOVO_Report_" & Guid.NewGuid().ToString("N") & ".xlsx")

            Try
                wait = FrmPleaseWait.ShowWait(Me, "جاري تصدير " & reportTitle & " إلى PDF...", "فضلاً انتظر")
                Application.DoEvents()

                CreateModernSimpleReportWorkbook(data, columnsMapping, reportTitle, reportTitle, filterText, footerText, paperSize, landscape, tempExcelPath)
                ExportAttendanceExcelToPdf(tempExcelPath, sfd.FileName)

                FrmPleaseWait.CloseWait(wait)
                wait = Nothing

                If AppMsg.Confirm("تم تصدير " & reportTitle & " إلى PDF بنجاح." & vbCrLf & vbCrLf & "هل تريد فتح ملف PDF الآن؟") = DialogResult.Yes Then
                    Process.Start(sfd.FileName)
                End If

            Catch ex As Exception
                FrmPleaseWait.CloseWait(wait)
                wait = Nothing
                AppMsg.Error("تعذر تصدير " & reportTitle & " إلى PDF:" & vbCrLf & ex.Message)
            Finally
                Try
                    If File.Exists(tempExcelPath) Then File.Delete(tempExcelPath)
                Catch
                End Try
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Rows 1-2 carry the ministry and the school, row 4 the title, row 5 the filter line, row 7
    ''' the column headers and row 8 onward the data; the footer follows one blank row later.
    ''' Sheet names are cut to Excel's 31 characters.
    ''' </summary>
    Private Sub CreateModernSimpleReportWorkbook(data As DataTable,
                                                 columnsMapping As Dictionary(Of String, String),
                                                 sheetName As String,
                                                 reportTitle As String,
                                                 filterText As String,
                                                 footerText As String,
                                                 paperSize As PaperKind,
                                                 landscape As Boolean,
                                                 fileName As String)
        Dim columnNames As New List(Of String)()
        For Each pair As KeyValuePair(Of String, String) In columnsMapping
            If data.Columns.Contains(pair.Key) Then columnNames.Add(pair.Key)
        Next

        If columnNames.Count = 0 Then Throw New Exception("لا توجد أعمدة متاحة للتصدير.")

        Dim schoolName As String = ""
        Dim educationDept As String = ""
        LoadAttendanceReportSchoolInfo(schoolName, educationDept)

        Dim darkBlue As XLColor = XLColor.FromHtml("#15445A")
        Dim borderColor As XLColor = XLColor.FromHtml("#D9DEE5")
        Dim lastColumn As Integer = columnNames.Count

        Using wb As New XLWorkbook()
            Dim ws As IXLWorksheet = wb.Worksheets.Add(If(sheetName.Length > 31, sheetName.Substring(0, 31), sheetName))
            ws.RightToLeft = True
            ws.ShowGridLines = False
            ws.PageSetup.PageOrientation = If(landscape, XLPageOrientation.Landscape, XLPageOrientation.Portrait)
            ws.PageSetup.PaperSize = If(paperSize = PaperKind.A3, XLPaperSize.A3Paper, If(paperSize = PaperKind.Letter, XLPaperSize.LetterPaper, XLPaperSize.A4Paper))
            ws.PageSetup.FitToPages(1, 0)
            ws.PageSetup.CenterHorizontally = True

            Dim headerLines() As String = {"وزارة التعليم - " & educationDept, schoolName, "", reportTitle, filterText}
            For i As Integer = 0 To headerLines.Length - 1
                ws.Range(i + 1, 1, i + 1, lastColumn).Merge()
                With ws.Cell(i + 1, 1)
                    .Value = headerLines(i)
                    .Style.Font.FontName = "Cairo"
                    .Style.Font.Bold = True
                    .Style.Font.FontSize = If(i = 3, 16, 10)
                    .Style.Font.FontColor = darkBlue
                    .Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                End With
            Next
            ws.Row(4).Height = 28

            Dim headerRow As Integer = 7
            For c As Integer = 0 To lastColumn - 1
                With ws.Cell(headerRow, c + 1)
                    .Value = columnsMapping(columnNames(c))
                    .Style.Font.FontName = "Cairo"
                    .Style.Font.Bold = True
                    .Style.Font.FontColor = XLColor.White
                    .Style.Fill.BackgroundColor = darkBlue
                    .Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                End With
                ws.Column(c + 1).Width = If(columnNames(c).EndsWith("Name"), 30, 18)
            Next

            Dim excelRow As Integer = headerRow + 1
            For Each dataRow As DataRow In data.Rows
                For c As Integer = 0 To lastColumn - 1
                    Dim xcell As IXLCell = ws.Cell(excelRow, c + 1)
                    ' Text format first, so IDs and mobile numbers keep their leading zeros.
                    xcell.Style.NumberFormat.Format = "@"
                    xcell.Value = Convert.ToString(dataRow(columnNames(c))).Trim()
                    xcell.Style.Font.FontName = "Cairo"
                    xcell.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                    xcell.Style.Border.OutsideBorder = XLBorderStyleValues.Thin
                    xcell.Style.Border.OutsideBorderColor = borderColor
                Next
                excelRow += 1
            Next

            Dim footerRow As Integer = excelRow + 1
            ws.Range(footerRow, 1, footerRow, lastColumn).Merge()
            ws.Cell(footerRow, 1).Value = footerText
            ws.Cell(footerRow, 1).Style.Font.FontName = "Cairo"
            ws.Cell(footerRow, 1).Style.Font.FontColor = darkBlue
            ws.Cell(footerRow, 1).Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center
            ws.Range(footerRow, 1, footerRow, lastColumn).Style.Border.TopBorder = XLBorderStyleValues.Medium

            ws.PageSetup.PrintAreas.Add("A1:" & GetAttendanceExcelColumnLetter(lastColumn) & footerRow.ToString())
            wb.SaveAs(fileName)
        End Using
    End Sub

#End Region

#Region "تقرير الحضور"

    ''' <summary>
    ''' No screen offers a semester choice, so the printout's semester line stays empty unless a
    ''' semester text is set here.
    ''' </summary>
    Private ReadOnly cmbSemesterFilter As New ComboBox()

    Private ReadOnly FontPrintedCellBold As New Font("Tahoma", 8.0F, FontStyle.Bold)

    ''' <summary>
    ''' Height of one printed row, the same 20 units PrintAttendanceReportInternal counts with.
    ''' </summary>
    Private Const AttendancePrintRowHeight As Single = 20.0F

    Private Sub AttendanceReport_SearchButtonClick(sender As Object, e As EventArgs)
        LoadAttendanceReportData()
    End Sub

    ''' <summary>
    ''' The class list follows the grade. While LoadAttendanceReportGrades fills the list the
    ''' selection change is ignored; it reloads the classes itself.
    ''' </summary>
    Private Sub AttendanceReport_GradeChanged(sender As Object, e As EventArgs)
        If attendanceReportLoadingFilters Then Return
        LoadAttendanceReportClasses()
        LoadAttendanceReportData()
    End Sub

    ''' <summary>
    ''' The first page gets the report title bar and the period line in the space kept above y; a
    ''' continuation page gets one line naming the school and the report, and y moves below it.
    ''' </summary>
    Private Sub DrawAttendanceReportHeaderOrContinuation(g As Graphics,
                                                         bounds As Rectangle,
                                                         isFirstPage As Boolean,
                                                         schoolName As String,
                                                         educationDept As String,
                                                         logoPath As String,
                                                         columns As List(Of DataGridViewColumn),
                                                         ByRef y As Single)
        Using titleFont As New Font("Tahoma", 13.0F, FontStyle.Bold),
              infoFont As New Font("Tahoma", 9.0F, FontStyle.Bold),
              navyBrush As New SolidBrush(Color.FromArgb(8, 31, 78)),
              sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center, .FormatFlags = StringFormatFlags.DirectionRightToLeft}

            If isFirstPage Then
                Dim titleRect As New RectangleF(bounds.Left, bounds.Top + 50.0F, bounds.Width, 30.0F)
                g.FillRectangle(navyBrush, titleRect)
                g.DrawString(GetAttendanceReportTitle(), titleFont, Brushes.White, titleRect, sf)

                Dim periodText As String = "الفترة من " & FormatAttendanceHijriDate(dtpAttendanceReportFrom.Value.Date) &
                                           " إلى " & FormatAttendanceHijriDate(dtpAttendanceReportTo.Value.Date)
                g.DrawString(periodText, infoFont, navyBrush, New RectangleF(bounds.Left, titleRect.Bottom + 2.0F, bounds.Width, 22.0F), sf)
            Else
                Dim lineRect As New RectangleF(bounds.Left, y, bounds.Width, 20.0F)
                g.DrawString(schoolName & "  -  " & GetAttendanceReportTitle() & " (تابع)", infoFont, navyBrush, lineRect, sf)

                If logoPath <> "" AndAlso File.Exists(logoPath) Then
                    Using logoImage As Image = Image.FromFile(logoPath)
                        g.DrawImage(logoImage, New RectangleF(bounds.Right - 20.0F, y, 20.0F, 20.0F))
                    End Using
                End If

                y += 24.0F
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Draws the column header row at y. Columns run from the right edge leftwards, each
    ''' weight × colWidth wide; cells are inset by one unit so the grey fill behind the table shows
    ''' as dark borders.
    ''' </summary>
    Private Sub DrawAttendanceReportTableGrid(g As Graphics,
                                              bounds As Rectangle,
                                              columns As List(Of DataGridViewColumn),
                                              colWidth As Single,
                                              y As Single)
        Using headerFont As New Font("Tahoma", 7.5F, FontStyle.Bold),
              navyBrush As New SolidBrush(Color.FromArgb(8, 31, 78)),
              sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.DirectionRightToLeft Or StringFormatFlags.NoWrap}

            Dim x As Single = bounds.Right
            For Each col As DataGridViewColumn In columns
                Dim w As Single = GetAttendancePrintColumnWeight(col) * colWidth
                x -= w
                Dim cellRect As New RectangleF(x + 0.5F, y + 0.5F, w - 1.0F, AttendancePrintRowHeight - 1.0F)
                g.FillRectangle(navyBrush, cellRect)
                g.DrawString(col.HeaderText, headerFont, Brushes.White, cellRect, sf)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Moves y down one row and draws grid row rowIndex there with its displayed values.
    ''' Percentage cells are coloured by the thresholds the Excel export uses (0.75 and 0.5).
    ''' </summary>
    Private Sub DrawAttendanceReportDataRow(g As Graphics,
                                            bounds As Rectangle,
                                            rowIndex As Integer,
                                            columns As List(Of DataGridViewColumn),
                                            colWidth As Single,
                                            ByRef y As Single,
                                            cellFont As Font,
                                            textBrush As Brush)
        y += AttendancePrintRowHeight

        Dim row As DataGridViewRow = dgvAttendanceReport.Rows(rowIndex)
        Dim backColor As Color = If(rowIndex Mod 2 = 0, Color.White, Color.FromArgb(247, 249, 252))

        Using backBrush As New SolidBrush(backColor),
              sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.DirectionRightToLeft Or StringFormatFlags.NoWrap}

            Dim x As Single = bounds.Right
            For Each col As DataGridViewColumn In columns
                Dim w As Single = GetAttendancePrintColumnWeight(col) * colWidth
                x -= w
                Dim cellRect As New RectangleF(x + 0.5F, y + 0.5F, w - 1.0F, AttendancePrintRowHeight - 1.0F)
                g.FillRectangle(backBrush, cellRect)

                Dim cellText As String = GetTableCellDisplayValue(row.Cells(col.Index))

                If IsAttendancePercentageColumn(col.Name, col.HeaderText) Then
                    Dim percentage As Double = ClampAttendancePercentage(ParseAttendancePercentage(row.Cells(col.Index).Value, cellText))
                    Dim percentColor As Color = If(percentage >= 0.75, Color.FromArgb(20, 83, 45), If(percentage >= 0.5, Color.FromArgb(133, 77, 14), Color.FromArgb(185, 28, 28)))
                    Using percentBrush As New SolidBrush(percentColor)
                        g.DrawString(cellText, cellFont, percentBrush, cellRect, sf)
                    End Using
                Else
                    g.DrawString(cellText, cellFont, textBrush, cellRect, sf)
                End If
            Next
        End Using
    End Sub

#End Region

End Class
