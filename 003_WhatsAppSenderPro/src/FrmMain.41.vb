' Exports the attendance report grid with ClosedXML to a styled Excel workbook laid out
' right-to-left on landscape A4, and supplies the column tests and percentage helpers that the
' export needs. ExportAttendanceReportToExcel takes an output path from a dialog or a preset
' field, then writes a letterhead in rows 1–11, column headers in row 12, one sheet row per
' visible grid row from row 13, and a footer, and saves the file. After saving, it passes the file
' path to helpers that add a data bar over the percentage column and a logo, then deletes the
' temporary logo file. The three Is...Column functions decide each column's width and how its
' cells are written. ParseAttendancePercentage and ClampAttendancePercentage turn grid text into a
' 0–1 fraction, which ApplyAttendancePercentageGradientColor then colours.
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.DataVisualization.Charting
Imports ClosedXML.Excel
Imports ZXing
Imports ZXing.Common
Imports ZXing.Windows.Compatibility

Partial Public Class FrmMain
    Inherits Form

    '=========================
    'Report: Excel Exports
    '=========================
    Private Sub ExportAttendanceReportToExcel()
        ' waitForm and persianLogoTempPath are declared outside the Try so that Catch and Finally
        ' can close the wait form and delete the temp logo whichever step fails; an empty path
        ' means no temp file was made.
        Dim waitForm As FrmPleaseWait = Nothing
        Dim persianLogoTempPath As String = ""

        ' A grid whose rows are all hidden still passes this check, and produces a sheet with
        ' headers and footer but no data rows.
        If dgvAttendanceReport Is Nothing OrElse dgvAttendanceReport.Rows.Count = 0 Then
            AppMsg.Warning("لا توجد نتائج لتصديرها.")
            Return
        End If

        Using sfd As New SaveFileDialog()
            sfd.Title = "تصدير تقرير الحضور إلى Excel"
            sfd.Filter = "Excel Workbook (*.xlsx)|*.xlsx"
            sfd.DefaultExt = "xlsx"
            sfd.AddExtension = True
            sfd.FileName = "تقرير_الحضور_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".xlsx"

            ' When the attendanceExcelInternalOutputPath field holds a path, the dialog is skipped
            ' and the file is written straight there; otherwise cancelling the dialog ends the
            ' export before anything is created.
            If String.IsNullOrWhiteSpace(attendanceExcelInternalOutputPath) Then
                If sfd.ShowDialog(Me) <> DialogResult.OK Then Return
            Else
                ' The dialog object still carries the target path, and later steps read
                ' sfd.FileName, which is why all the work stays inside this Using.
                sfd.FileName = attendanceExcelInternalOutputPath
            End If

            Try
                waitForm = FrmPleaseWait.ShowWait(Me, "جاري تصدير تقرير الحضور إلى Excel...", "فضلاً انتظر")
                ' DoEvents lets the wait form paint before the long workbook build blocks the UI
                ' thread.
                Application.DoEvents()

                ' Each entry supplies Name, HeaderText and Index. Position i in this list becomes
                ' Excel column i + 1, while Index addresses the grid cell, so the sheet follows
                ' this list's order rather than the grid's.
                Dim exportColumns = GetAttendanceReportExportColumns()
                If exportColumns Is Nothing OrElse exportColumns.Count = 0 Then
                    ' The wait form is closed and cleared on each early exit so the Catch block
                    ' does not close it a second time.
                    FrmPleaseWait.CloseWait(waitForm)
                    waitForm = Nothing
                    AppMsg.Warning("لا توجد أعمدة متاحة للتصدير.")
                    Return
                End If

                Dim schoolName As String = ""
                Dim directorate As String = ""
                ' schoolName and directorate are filled ByRef and printed in rows 6 and 5 of the
                ' letterhead.
                LoadAttendanceReportSchoolInfo(schoolName, directorate)

                ' Only the date part of the two pickers is used; the time of export is shown
                ' separately through reportTime, formatted with the ar-SA culture.
                Dim hijriPrintDate As String = FormatAttendanceHijriDate(DateTime.Now)
                Dim hijriFromDate As String = FormatAttendanceHijriDate(dtpAttendanceReportFrom.Value.Date)
                Dim hijriToDate As String = FormatAttendanceHijriDate(dtpAttendanceReportTo.Value.Date)
                Dim reportTime As String = DateTime.Now.ToString("hh:mm:ss tt", CultureInfo.GetCultureInfo("ar-SA"))

                Dim darkBlueColor As XLColor = XLColor.FromHtml("#15445A")
                Dim goldColor As XLColor = XLColor.FromHtml("#C58A16")
                Dim lightRowColor As XLColor = XLColor.FromHtml("#F7F9FB")
                Dim thinBorderColor As XLColor = XLColor.FromHtml("#D9DEE5")

                ' Rows 1–11 hold the letterhead and row 12 the column headers, so data starts at
                ' 13. excelRowNo advances once per exported grid row and afterwards points one
                ' past the last data row.
                Dim firstDataRow As Integer = 13
                ' Despite its name, this receives a column number (colNo) of the percentage
                ' column; zero means none was found, and that later skips the data bar.
                Dim percentageDataStartRow As Integer = 0
                Dim excelRowNo As Integer = firstDataRow

                Using wb As New XLWorkbook()
                    Dim ws As IXLWorksheet = wb.Worksheets.Add("تقرير الحضور")

                    ' With RightToLeft set, column A is displayed at the right edge, so column 1
                    ' in the merges below is the right-hand side of the printed page.
                    ws.RightToLeft = True
                    ws.ShowGridLines = False

                    Dim exportedColumnsCount As Integer = exportColumns.Count

                    ' =========================
                    ' اعدادات الطباعة
                    ' =========================
                    ws.PageSetup.PageOrientation = XLPageOrientation.Landscape ' افقي
                    ws.PageSetup.PaperSize = XLPaperSize.A4Paper ' A4

                    ' هوامش صغيرة
                    ws.PageSetup.Margins.Top = 0.15
                    ws.PageSetup.Margins.Bottom = 0.15
                    ws.PageSetup.Margins.Left = 0.15
                    ws.PageSetup.Margins.Right = 0.15
                    ws.PageSetup.Margins.Header = 0
                    ws.PageSetup.Margins.Footer = 0

                    ' تصغير ليكون عرض الجدول في صفحة واحدة
                    ws.PageSetup.FitToPages(1, 0)

                    ' توسيط الصفحة أفقياً
                    ws.PageSetup.CenterHorizontally = True

                    ' =========================
                    ' تحديد عرض الاعمدة حسب نوع المحتوى
                    ' =========================
                    For i As Integer = 0 To exportColumns.Count - 1
                        ' Widths come from the first test that matches, so the order matters: a
                        ' header containing both "الفصل" and "الصف" gets 17 because the "الفصل"
                        ' test runs first. A column that matches none of the tests falls back to
                        ' 9.
                        Dim colInfo = exportColumns(i)
                        Dim xlCol As IXLColumn = ws.Column(i + 1)

                        ' اسم الطالب: عرض ارفع حتى لو بدنا نلف من كلمتين
                        If IsAttendanceStudentNameColumn(colInfo.Name, colInfo.HeaderText) Then
                            xlCol.Width = 30

                            ' الهوية: رفع العرض لمنع سكرنتها
                        ElseIf IsAttendanceIdentityColumn(colInfo.Name, colInfo.HeaderText) Then
                            xlCol.Width = 14

                            ' الفصل: خفضنا العرض لمنع خروج الاسم لطبقة ثانية وانكسار الجدول
                        ElseIf colInfo.HeaderText.Contains("الفصل") Then
                            xlCol.Width = 17

                            ' الصف
                        ElseIf colInfo.HeaderText.Contains("الصف") Then
                            xlCol.Width = 12

                            ' ارقام
                        ElseIf colInfo.HeaderText.Contains("إجمالي الأيام") Then
                            xlCol.Width = 9
                        ElseIf IsAttendancePercentageColumn(colInfo.Name, colInfo.HeaderText) Then
                            xlCol.Width = 11
                        ElseIf colInfo.HeaderText.Contains("مجموع التأخر") Then
                            xlCol.Width = 10
                        ElseIf colInfo.HeaderText.Contains("غياب بعذر") Then
                            xlCol.Width = 10
                        ElseIf colInfo.HeaderText.Contains("استئذان") Then
                            xlCol.Width = 10
                        Else
                            xlCol.Width = 9
                        End If
                    Next

                    ' =========================
                    ' الشريط العلوي - ثابت
                    ' =========================
                    For r As Integer = 3 To 6
                        ' Rows 3–6 each merge columns 1–2 for the four lines of the ministry
                        ' header; only cell (r, 1) of each merge receives text and style.
                        ws.Range(r, 1, r, 2).Merge()
                    Next

                    ws.Cell(3, 1).Value = "المملكة العربية السعودية"
                    ws.Cell(4, 1).Value = "وزارة التعليم"
                    ws.Cell(5, 1).Value = directorate
                    ws.Cell(6, 1).Value = schoolName

                    For r As Integer = 3 To 6
                        With ws.Cell(r, 1).Style
                            .Font.FontName = "Cairo"
                            .Font.Bold = True
                            ' The first line (row 3) is printed at 12 points and the three lines
                            ' below it at 10.5.
                            .Font.FontSize = If(r = 3, 12, 10.5)
                            .Font.FontColor = darkBlueColor
                            .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                            .Alignment.Vertical = XLAlignmentVerticalValues.Center

                            .Border.TopBorder = XLBorderStyleValues.None
                            .Border.BottomBorder = XLBorderStyleValues.None
                            .Border.LeftBorder = XLBorderStyleValues.None
                            .Border.RightBorder = XLBorderStyleValues.None
                        End With
                    Next

                    ' Rows 1–2, 8 and 11 are set 2–3 points high so they act as thin spacers
                    ' rather than content rows.
                    ws.Row(1).Height = 2
                    ws.Row(2).Height = 3

                    For r As Integer = 3 To 6
                        ws.Row(r).Height = 20
                    Next

                    ' دمج الشريط العلوي يصير لحد اخر عمود موجود فعلا
                    If exportedColumnsCount >= 3 Then
                        ' The other end of rows 3–6 becomes one merged block over the last three
                        ' columns, e.g. columns 8–10 when 10 are exported. With fewer than three
                        ' columns the block is skipped, because its start column would fall below
                        ' 1.
                        ws.Range(3, exportedColumnsCount - 2, 6, exportedColumnsCount).Merge()
                    End If

                    ' =========================
                    ' خط فاصل
                    ' =========================
                    ws.Range(7, 1, 7, exportedColumnsCount).Merge()
                    ws.Row(7).Height = 3
                    ' Row 7 is a 3-point strip filled with dark blue across every exported column,
                    ' forming a divider under the letterhead.
                    ws.Range(7, 1, 7, exportedColumnsCount).Style.Fill.BackgroundColor = darkBlueColor

                    ws.Row(8).Height = 3

                    ' =========================
                    ' عنوان التقرير
                    ' =========================
                    ws.Range(9, 1, 9, exportedColumnsCount).Merge()
                    ' The title text comes from GetAttendanceReportTitle and is centred across the
                    ' full width of row 9.
                    ws.Cell(9, 1).Value = GetAttendanceReportTitle()
                    With ws.Cell(9, 1).Style
                        .Font.FontName = "Cairo"
                        .Font.FontSize = 17
                        .Font.Bold = True
                        .Font.FontColor = darkBlueColor
                        .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                        .Alignment.Vertical = XLAlignmentVerticalValues.Center
                    End With
                    ws.Row(9).Height = 30

                    ' =========================
                    ' معلومات التقرير
                    ' =========================
                    ws.Range(10, 1, 10, 2).Merge()
                    ws.Cell(10, 1).Value = "تاريخ التقرير: " & hijriPrintDate
                    With ws.Cell(10, 1).Style
                        .Font.FontName = "Cairo"
                        .Font.FontSize = 9
                        .Font.Bold = True
                        .Font.FontColor = darkBlueColor
                        .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                        .Alignment.Vertical = XLAlignmentVerticalValues.Center
                    End With

                    ' Row 10 is split into three zones: columns 1–2 for the print date, 3 to
                    ' count−4 for the period, and the last two for the time. With 10 columns the
                    ' period spans 3–6 and columns 7–8 stay blank. With 6 columns count−4 is 2, so
                    ' it is raised to 3 and the period occupies column 3 alone.
                    Dim rangeFromColIndex As Integer = 3
                    Dim rangeToColIndex As Integer = exportedColumnsCount - 4
                    If rangeToColIndex < rangeFromColIndex Then rangeToColIndex = rangeFromColIndex
                    ws.Range(10, rangeFromColIndex, 10, rangeToColIndex).Merge()
                    ws.Cell(10, rangeFromColIndex).Value = "للفترة من " & hijriFromDate & " إلى " & hijriToDate
                    With ws.Cell(10, rangeFromColIndex).Style
                        .Font.FontName = "Cairo"
                        .Font.FontSize = 9
                        .Font.Bold = True
                        .Font.FontColor = goldColor
                        .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                        .Alignment.Vertical = XLAlignmentVerticalValues.Center
                    End With

                    ' The report time takes the last two columns, e.g. 9–10 when 10 columns are
                    ' exported.
                    ws.Range(10, exportedColumnsCount - 1, 10, exportedColumnsCount).Merge()
                    ws.Cell(10, exportedColumnsCount - 1).Value = "وقت التقرير: " & reportTime
                    With ws.Cell(10, exportedColumnsCount - 1).Style
                        .Font.FontName = "Cairo"
                        .Font.FontSize = 9
                        .Font.Bold = True
                        .Font.FontColor = darkBlueColor
                        .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                        .Alignment.Vertical = XLAlignmentVerticalValues.Center
                    End With

                    ws.Row(10).Height = 22
                    ws.Row(11).Height = 3

                    ' =========================
                    ' رؤوس الاعمدة
                    ' =========================
                    Dim headerRow As Integer = 12

                    For i As Integer = 0 To exportColumns.Count - 1
                        Dim col = exportColumns(i)
                        Dim cell As IXLCell = ws.Cell(headerRow, i + 1)

                        ' Headers are written as the grid shows them. WrapText together with the
                        ' 25-point row height lets long Arabic headers break onto two lines within
                        ' the fixed widths set above.
                        cell.Value = col.HeaderText

                        With cell.Style
                            .Font.FontName = "Cairo"
                            .Font.FontSize = 9
                            .Font.Bold = True
                            .Font.FontColor = XLColor.White
                            .Fill.BackgroundColor = darkBlueColor
                            .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                            .Alignment.Vertical = XLAlignmentVerticalValues.Center
                            .Alignment.WrapText = True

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

                    ' =========================
                    ' بيانات الجدول
                    ' =========================
                    For Each dgvRow As DataGridViewRow In dgvAttendanceReport.Rows
                        ' Only rows visible in the grid are exported, and the grid's new-entry
                        ' placeholder row is skipped, so filtering done by hiding rows carries
                        ' into the file.
                        If dgvRow.IsNewRow OrElse Not dgvRow.Visible Then Continue For

                        For i As Integer = 0 To exportColumns.Count - 1
                            Dim col = exportColumns(i)
                            Dim colNo As Integer = i + 1
                            Dim xlCell As IXLCell = ws.Cell(excelRowNo, colNo)

                            ' rawValue is used only as a fallback in the percentage branch; every
                            ' other column takes the grid's formatted display text, trimmed.
                            Dim rawValue As Object = dgvRow.Cells(col.Index).Value
                            Dim formattedValue As String = ""

                            ' A Nothing FormattedValue leaves the text empty, so the cell is
                            ' written blank instead of failing.
                            If dgvRow.Cells(col.Index).FormattedValue IsNot Nothing Then
                                formattedValue = dgvRow.Cells(col.Index).FormattedValue.ToString().Trim()
                            End If

                            With xlCell.Style
                                .Font.FontName = "Cairo"
                                .Font.FontSize = 8.5
                                .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                                .Alignment.Vertical = XLAlignmentVerticalValues.Center
                                .Alignment.WrapText = True

                                .Border.TopBorder = XLBorderStyleValues.Thin
                                .Border.BottomBorder = XLBorderStyleValues.Thin
                                .Border.LeftBorder = XLBorderStyleValues.Thin
                                .Border.RightBorder = XLBorderStyleValues.Thin

                                .Border.TopBorderColor = thinBorderColor
                                .Border.BottomBorderColor = thinBorderColor
                                .Border.LeftBorderColor = thinBorderColor
                                .Border.RightBorderColor = thinBorderColor
                            End With

                            ' Even sheet rows (14, 16, …) get the light fill, producing stripes;
                            ' percentage cells are later reset to white by
                            ' ApplyAttendancePercentageGradientColor.
                            If excelRowNo Mod 2 = 0 Then
                                xlCell.Style.Fill.BackgroundColor = lightRowColor
                            End If

                            If IsAttendanceIdentityColumn(col.Name, col.HeaderText) Then
                                ' The "@" text format keeps identity numbers as text, so Excel
                                ' does not turn a long digit string into a number, which would
                                ' drop leading zeros or show it in exponent form.
                                xlCell.Style.NumberFormat.Format = "@"
                                xlCell.Value = formattedValue

                            ElseIf IsAttendanceStudentNameColumn(col.Name, col.HeaderText) Then
                                xlCell.Value = formattedValue
                                ' Names stay on one line and rely on the wider 30-unit column
                                ' instead of wrapping.
                                xlCell.Style.Alignment.WrapText = False

                            ElseIf IsAttendancePercentageColumn(col.Name, col.HeaderText) Then
                                ' This is overwritten on every row with the same column number, so
                                ' after the loop it holds the percentage column's position; if
                                ' several columns match, the last one wins.
                                percentageDataStartRow = colNo

                                ' نخزن 12% مثلا على انها 0.12
                                Dim percentageValue As Double = ParseAttendancePercentage(rawValue, formattedValue)
                                ' The value is stored as a fraction under the 0.00% format, so
                                ' 0.855 shows as 85.50% and stays numeric for the data bar.
                                xlCell.Value = percentageValue

                                xlCell.Style.NumberFormat.Format = "0.00%"

                                ' نخليها غامقة مثل طباعة الداشبورد
                                xlCell.Style.Font.Bold = True

                                ' لون النص حسب النسبة
                                ApplyAttendancePercentageGradientColor(xlCell, percentageValue)

                            Else
                                xlCell.Value = formattedValue
                            End If
                        Next

                        ' Every data row is fixed at 21 points; excelRowNo then advances, so after
                        ' the loop it is one past the last written row.
                        ws.Row(excelRowNo).Height = 21
                        excelRowNo += 1
                    Next

                    ' =========================
                    ' تذييل التقرير
                    ' =========================
                    Dim footerLineRow As Integer = excelRowNo + 1
                    ' One blank row is left after the data, and the row after that gets a medium
                    ' top border as the footer rule. With 20 data rows (13–32) the rule falls on
                    ' row 34 and the footer text on row 35.
                    ws.Range(footerLineRow, 1, footerLineRow, exportedColumnsCount).Style.Border.TopBorder = XLBorderStyleValues.Medium
                    ws.Range(footerLineRow, 1, footerLineRow, exportedColumnsCount).Style.Border.TopBorderColor = darkBlueColor

                    Dim footerRow As Integer = footerLineRow + 1
                    ' The footer row is split into thirds using floating division and then Floor.
                    ' For 10 columns the zones are 1–3, 4–6 and 7–10; for 3 columns each column is
                    ' its own zone. The Max calls keep the first zone at least one column wide and
                    ' make the second zone end after the first.
                    Dim firstFooterLastCol As Integer = Math.Max(1, CInt(Math.Floor(exportedColumnsCount / 3)))
                    Dim secondFooterLastCol As Integer = Math.Max(firstFooterLastCol + 1, CInt(Math.Floor(exportedColumnsCount * 2 / 3)))

                    ' Leaves at least one column for the third zone when rounding would push the
                    ' end of the second zone onto the last column.
                    If secondFooterLastCol >= exportedColumnsCount Then
                        secondFooterLastCol = exportedColumnsCount - 1
                    End If

                    ws.Range(footerRow, 1, footerRow, firstFooterLastCol).Merge()
                    ws.Range(footerRow, firstFooterLastCol + 1, footerRow, secondFooterLastCol).Merge()
                    ws.Range(footerRow, secondFooterLastCol + 1, footerRow, exportedColumnsCount).Merge()

                    ws.Cell(footerRow, 1).Value = "تم إصدار هذا التقرير آليًا من النظام"
                    ' The page label is fixed text and does not reflect how many pages the
                    ' printout actually takes.
                    ws.Cell(footerRow, firstFooterLastCol + 1).Value = "صفحة 1 من 1"
                    ws.Cell(footerRow, secondFooterLastCol + 1).Value = "نظام DRAVOVO لإدارة المدارس"

                    Dim footerCells() As IXLCell = {
                        ws.Cell(footerRow, 1),
                        ws.Cell(footerRow, firstFooterLastCol + 1),
                        ws.Cell(footerRow, secondFooterLastCol + 1)
                    }

                    For Each fc In footerCells
                        With fc.Style
                            .Font.FontName = "Cairo"
                            .Font.FontSize = 8
                            .Font.FontColor = darkBlueColor
                            .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                            .Alignment.Vertical = XLAlignmentVerticalValues.Center
                        End With
                    Next

                    ws.Row(footerRow).Height = 20

                    ' =========================
                    ' حفظ الملف
                    ' =========================

                    ws.PageSetup.PrintAreas.Clear()
                    ' The print area runs from A1 to the last exported column and the footer row,
                    ' so nothing outside that block prints; GetAttendanceExcelColumnLetter turns
                    ' the 1-based column count into its letter.
                    ws.PageSetup.PrintAreas.Add("A1:" & GetAttendanceExcelColumnLetter(exportedColumnsCount) & footerRow.ToString())

                    ' The workbook is saved and its Using ends before the next two steps, which
                    ' work on the file at sfd.FileName rather than on this in-memory workbook.
                    wb.SaveAs(sfd.FileName)
                End Using

                ' The data bar is added only when a percentage column was found and at least one
                ' data row was written; it covers rows 13 through the last data row in that
                ' column.
                If percentageDataStartRow > 0 AndAlso excelRowNo > firstDataRow Then
                    AddAttendancePercentageDataBarSafe(sfd.FileName, "تقرير الحضور", percentageDataStartRow, firstDataRow, excelRowNo - 1)
                End If

                ' The logo is written to a temporary file, and its path is kept so Finally can
                ' delete it; an empty path or a missing file simply skips the logo.
                persianLogoTempPath = SaveAttendanceMoeLogoToTempFile()
                If persianLogoTempPath <> "" AndAlso File.Exists(persianLogoTempPath) Then
                    ' exportColumns.Count is passed so the logo helper knows how wide the sheet
                    ' is.
                    AddAttendanceLogoToExcelFile(sfd.FileName, persianLogoTempPath, exportColumns.Count)
                End If

                FrmPleaseWait.CloseWait(waitForm)
                waitForm = Nothing

                ' attendanceExcelInternalSilentMode suppresses the success prompt and the offer to
                ' open the file, for callers that run the export without user interaction.
                If Not attendanceExcelInternalSilentMode Then
                    Dim result = AppMsg.Confirm("تم تصدير تقرير الحضور إلى Excel بنجاح." & vbCrLf &
                                                 vbCrLf & "هل تريد فتح ملف Excel الآن؟")
                    If result = DialogResult.Yes Then
                        ' Process.Start with a file path asks the shell to open it in the program
                        ' associated with .xlsx.
                        Process.Start(sfd.FileName)
                    End If
                End If

            Catch ex As Exception
                ' Any failure while building, saving or post-processing lands here; the wait form
                ' is closed first so it does not hide the error message.
                FrmPleaseWait.CloseWait(waitForm)
                waitForm = Nothing
                AppMsg.Error("تعذر تصدير تقرير الحضور إلى Excel:" & vbCrLf & ex.Message)
            Finally
                ' Cleanup of the temporary logo runs on success and on failure alike, and any
                ' error while deleting it is swallowed so it cannot replace the outcome already
                ' reported.
                Try
                    If persianLogoTempPath <> "" AndAlso File.Exists(persianLogoTempPath) Then
                        File.Delete(persianLogoTempPath)
                    End If
                Catch
                End Try
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Applies a thin border of one colour to all four sides of one cell, the same pattern that is
    ''' written inline for header and data cells above.
    ''' </summary>
    Private Sub ApplyAttendanceExcelBorder(cell As IXLCell, borderColor As XLColor)
        cell.Style.Border.TopBorder = XLBorderStyleValues.Thin
        cell.Style.Border.BottomBorder = XLBorderStyleValues.Thin
        cell.Style.Border.LeftBorder = XLBorderStyleValues.Thin
        cell.Style.Border.RightBorder = XLBorderStyleValues.Thin

        cell.Style.Border.TopBorderColor = borderColor
        cell.Style.Border.BottomBorderColor = borderColor
        cell.Style.Border.LeftBorderColor = borderColor
        cell.Style.Border.RightBorderColor = borderColor
    End Sub

    ''' <summary>
    ''' Matching is by substring. The column name is trimmed and lower-cased, so "NationalID" or
    ''' "IdentityNo" match, while the header is only trimmed and must contain "الهوية" as written. A
    ''' Nothing name or header counts as empty, so it fails that test rather than throwing.
    ''' </summary>
    Private Function IsAttendanceIdentityColumn(columnName As String, headerText As String) As Boolean
        Dim normalizedColumnName As String = ""
        Dim normalizedHeaderText As String = ""

        If columnName IsNot Nothing Then
            normalizedColumnName = columnName.Trim().ToLowerInvariant()
        End If

        If headerText IsNot Nothing Then
            normalizedHeaderText = headerText.Trim()
        End If

        If normalizedColumnName.Contains("nationalid") Then Return True
        If normalizedColumnName.Contains("identity") Then Return True
        If normalizedHeaderText.Contains("الهوية") Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Uses the same scheme as the identity test: a lower-cased name containing "studentname" or
    ''' "fullname", or a header containing "اسم الطالب", marks the name column, which gets width 30
    ''' and unwrapped text.
    ''' </summary>
    Private Function IsAttendanceStudentNameColumn(columnName As String, headerText As String) As Boolean
        Dim normalizedColumnName As String = ""
        Dim normalizedHeaderText As String = ""

        If columnName IsNot Nothing Then
            normalizedColumnName = columnName.Trim().ToLowerInvariant()
        End If

        If headerText IsNot Nothing Then
            normalizedHeaderText = headerText.Trim()
        End If

        If normalizedColumnName.Contains("studentname") Then Return True
        If normalizedColumnName.Contains("fullname") Then Return True
        If normalizedHeaderText.Contains("اسم الطالب") Then Return True

        Return False
    End Function

    ''' <summary>
    ''' A column counts as a percentage when its lower-cased name contains "percent" or "rate" (e.g.
    ''' "AttendanceRate"), or its header contains "نسبة الحضور". Such columns get width 11 and are
    ''' written as numbers.
    ''' </summary>
    Private Function IsAttendancePercentageColumn(columnName As String, headerText As String) As Boolean
        Dim normalizedColumnName As String = ""
        Dim normalizedHeaderText As String = ""

        If columnName IsNot Nothing Then
            normalizedColumnName = columnName.Trim().ToLowerInvariant()
        End If

        If headerText IsNot Nothing Then
            normalizedHeaderText = headerText.Trim()
        End If

        If normalizedColumnName.Contains("percent") Then Return True
        If normalizedColumnName.Contains("percentage") Then Return True
        If normalizedColumnName.Contains("rate") Then Return True
        If normalizedHeaderText.Contains("نسبة الحضور") Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Returns a fraction from 0 to 1. Formatted text ending in "%" is tried first: "85%" becomes
    ''' 85 and then 0.85. Otherwise the raw value is read with the current culture, and values above
    ''' 1 are taken as percentages, so 85 becomes 0.85 while 0.85 is kept. Anything unparsable, or
    ''' any exception, yields 0.
    ''' </summary>
    Private Function ParseAttendancePercentage(rawValue As Object, formattedText As String) As Double
        Try
            Dim textValue As String = ""

            If formattedText IsNot Nothing Then
                textValue = formattedText.Trim()
            End If

            If textValue.EndsWith("%") Then
                ' Replace removes every % sign, and the trim then lets text such as "85 %" parse
                ' as well.
                textValue = textValue.Replace("%", "").Trim()

                Dim parsedValue As Double

                If Double.TryParse(textValue, NumberStyles.Any, CultureInfo.CurrentCulture, parsedValue) Then
                    Return ClampAttendancePercentage(parsedValue / 100)
                End If

                ' This is reached only when the current-culture parse fails; the invariant culture
                ' reads "." as the decimal point.
                If Double.TryParse(textValue, NumberStyles.Any, CultureInfo.InvariantCulture, parsedValue) Then
                    Return ClampAttendancePercentage(parsedValue / 100)
                End If
            End If

            Dim singleValue As Double

            If rawValue IsNot Nothing AndAlso Double.TryParse(rawValue.ToString(), NumberStyles.Any, CultureInfo.CurrentCulture, singleValue) Then
                ' Values of 1 or less are taken as fractions already, so a raw 1 means 100%; a raw
                ' 150 becomes 1.5 and is then clamped to 1.
                If singleValue > 1 Then
                    singleValue = singleValue / 100
                End If

                Return ClampAttendancePercentage(singleValue)
            End If
        Catch
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Bounds the value to the range 0 to 1, e.g. -0.2 gives 0 and 1.3 gives 1, so a percentage
    ''' cell never shows more than 100% or less than 0%.
    ''' </summary>
    Private Function ClampAttendancePercentage(percentageValue As Double) As Double
        If percentageValue < 0 Then Return 0
        If percentageValue > 1 Then Return 1
        Return percentageValue
    End Function

    ''' <summary>
    ''' Sets a white fill, overriding the striped background for this cell, and picks one of three
    ''' font colours by band: 0.75 and above, 0.5 up to 0.75, and below 0.5. For example, 0.80 takes
    ''' the first colour, 0.60 the second and 0.30 the third. The value is clamped first, so
    ''' out-of-range input lands in the top or bottom band.
    ''' </summary>
    Private Sub ApplyAttendancePercentageGradientColor(cell As IXLCell, percentageValue As Double)
        Dim safeValue As Double = ClampAttendancePercentage(percentageValue)

        ' خلفية بيضاء شبيهة بالتصميم الموجود في الإكسل 
        cell.Style.Fill.BackgroundColor = XLColor.White

        ' نص غامق كما هو في الإكسل 
        cell.Style.Font.Bold = True

        If safeValue >= 0.75 Then
            cell.Style.Font.FontColor = XLColor.FromHtml("#14532D")
        ElseIf safeValue >= 0.5 Then
            cell.Style.Font.FontColor = XLColor.FromHtml("#854D0E")
        Else
            cell.Style.Font.FontColor = XLColor.FromHtml("#B91C1C")
        End If

        cell.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center
        cell.Style.Alignment.Vertical = XLAlignmentVerticalValues.Center
    End Sub

End Class
