' Builds a printable, right-to-left A4 Excel report from the visible rows of a DataGridView and
' exports the teachers list either straight to a chosen .xlsx file or to PDF by way of a temporary
' workbook. Both export paths count visible rows, ask for a target file, show a wait form and
' build the columns to export. They then call the workbook builder, add a logo to the saved file,
' and for PDF convert the temporary workbook. Temporary workbook and logo files are deleted in
' Finally blocks whatever the outcome, and every failure ends in a single error message.
Imports System.Globalization
Imports System.IO
Imports ClosedXML.Excel

Partial Public Class FrmMain
    Inherits Form

#Region "Export Simple Menus Reports Methods"

    ''' <summary>
    ''' Lays out a fixed grid: rows 1-2 are spacers, 3-6 hold the header text and logo block, 7 is a
    ''' coloured separator, 9 the title, 10 the date, center text and time, 12 the column headers
    ''' and 13 onward the data, followed by a footer. Each position depends on columnsCount, and the
    ''' workbook is saved to fileName before returning.
    ''' </summary>
    Private Sub CreateSimpleSchoolReportWorkbook(
    dgv As DataGridView,
    exportColumns As List(Of DataGridViewColumn),
    worksheetName As String,
    reportTitle As String,
    centerInfoText As String,
    fileName As String,
    isTeachersReport As Boolean)
        Dim ministryText As String = ""
        Dim districtText As String = ""
        ' Rows 5 and 6 receive whatever these two locals hold after this call, so they stay blank
        ' if it leaves them empty.
        LoadAttendanceReportSchoolInfo(ministryText, districtText)
        Dim hijriDateText As String = FormatAttendanceHijriDate(DateTime.Now)
        ' The ar-SA culture supplies the AM/PM designator for the 12-hour time shown in row 10.
        Dim timeText As String = DateTime.Now.ToString("hh:mm:ss tt", CultureInfo.GetCultureInfo("ar-SA"))
        Dim darkBlue As XLColor = XLColor.FromHtml("#15445A")
        Dim goldColor As XLColor = XLColor.FromHtml("#C58A16")
        Dim lightGray As XLColor = XLColor.FromHtml("#F7F9FB")
        Dim borderColor As XLColor = XLColor.FromHtml("#D9DEE5")

        Using wb As New XLWorkbook()
            Dim ws As IXLWorksheet = wb.Worksheets.Add(worksheetName)
            ws.RightToLeft = True
            ws.ShowGridLines = False

            '================= Layout Math =================
            Dim columnsCount As Integer = exportColumns.Count
            ' The exception is not handled here; the callers' Catch blocks turn it into an error
            ' message.
            If columnsCount <= 0 Then
                Throw New Exception("لا توجد أعمدة متاحة للتصدير.")
            End If

            ws.PageSetup.PageOrientation = XLPageOrientation.Landscape
            ws.PageSetup.PaperSize = XLPaperSize.A4Paper
            ws.PageSetup.Margins.Top = 0.15
            ws.PageSetup.Margins.Bottom = 0.15
            ws.PageSetup.Margins.Left = 0.15
            ws.PageSetup.Margins.Right = 0.15
            ws.PageSetup.Margins.Header = 0.0
            ws.PageSetup.Margins.Footer = 0.0
            ' One page wide with unlimited height, so wide tables shrink horizontally while long
            ' lists run onto further pages.
            ws.PageSetup.FitToPages(1, 0)
            ws.PageSetup.CenterHorizontally = True

            ' Widths are chosen by the grid column Name, not its header text, so renamed columns
            ' fall back to width 14.
            For colIndex As Integer = 0 To exportColumns.Count - 1
                Dim srcCol As DataGridViewColumn = exportColumns(colIndex)
                Dim xlCol As IXLColumn = ws.Column(colIndex + 1)
                Select Case srcCol.Name
                    Case "NationalID"
                        xlCol.Width = 16
                    Case "StudentName", "TeacherName"
                        xlCol.Width = 30
                    Case "MobileNumber"
                        xlCol.Width = 16
                    Case "Specialization"
                        xlCol.Width = 22
                    Case "GradeName"
                        xlCol.Width = 15
                    Case "ClassName"
                        xlCol.Width = 19
                    Case Else
                        xlCol.Width = 14
                End Select
            Next

            '================= Header Area =================
            Dim headerMergeTo As Integer = Math.Min(2, columnsCount)

            For r As Integer = 3 To 6
                ws.Range(r, 1, r, headerMergeTo).Merge()
            Next

            ws.Cell(3, 1).Value = "المملكة العربية السعودية"
            ws.Cell(4, 1).Value = "وزارة التعليم"
            ws.Cell(5, 1).Value = districtText
            ws.Cell(6, 1).Value = ministryText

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

            ' Rows 1 and 2 are kept almost flat so the header starts near the top margin.
            ws.Row(1).Height = 2
            ws.Row(2).Height = 3
            ws.Row(3).Height = 20
            ws.Row(4).Height = 20
            ws.Row(5).Height = 20
            ws.Row(6).Height = 20

            ' Only do this when there are at least 3 columns
            Dim logoStartColumn As Integer
            ' The logo block covers the last two columns of rows 3-6 but never overlaps the header
            ' text. With 6 columns it starts at Max(3, 5) = 5 and covers columns 5-6, while with 3
            ' columns Max(3, 2) = 3 leaves only column 3. With fewer than three columns no block
            ' is merged.
            If columnsCount >= 3 Then
                logoStartColumn = Math.Max(headerMergeTo + 1, columnsCount - 1)
                ws.Range(3, logoStartColumn, 6, columnsCount).Merge()
            End If

            '================= Separator Line =================
            ws.Range(7, 1, 7, columnsCount).Merge()
            ws.Row(7).Height = 3
            ws.Range(7, 1, 7, columnsCount).Style.Fill.BackgroundColor = darkBlue

            ws.Row(8).Height = 3

            '================= Report Title =================
            ws.Range(9, 1, 9, columnsCount).Merge()
            ws.Cell(9, 1).Value = reportTitle

            With ws.Cell(9, 1).Style
                .Font.FontName = "Cairo"
                .Font.FontSize = 17
                .Font.Bold = True
                .Font.FontColor = darkBlue
                .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                .Alignment.Vertical = XLAlignmentVerticalValues.Center
            End With

            ws.Row(9).Height = 30

            '================= Date / Center / Time =================
            Dim datePartEndColumn As Integer
            Dim centerInfoColumn As Integer
            Dim centerInfoEndColumn As Integer
            Dim timePartStartColumn As Integer

            ' Wide tables give the date and time two columns each. With 8 columns the date takes
            ' 1-2, the center text 3-6 and the time 7-8. With 5 columns the date takes 1, the
            ' center text 2-4 and the time 5.
            If columnsCount >= 7 Then
                datePartEndColumn = 2
                timePartStartColumn = columnsCount - 1
            Else
                datePartEndColumn = 1
                timePartStartColumn = columnsCount
            End If

            centerInfoColumn = datePartEndColumn + 1
            centerInfoEndColumn = timePartStartColumn - 1
            ' Keeps the center range from running backwards when the date and time parts leave no
            ' columns between them.
            If centerInfoEndColumn < centerInfoColumn Then
                centerInfoEndColumn = centerInfoColumn
            End If

            ' === Report date ===
            ws.Range(10, 1, 10, datePartEndColumn).Merge()
            With ws.Cell(10, 1)
                .Value = "تاريخ التقرير: " & hijriDateText
                With .Style
                    .Font.FontName = "Cairo"
                    .Font.FontSize = 9
                    .Font.Bold = True
                    .Font.FontColor = darkBlue
                    .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                    .Alignment.Vertical = XLAlignmentVerticalValues.Center
                End With
            End With

            ' === Center info ===
            ws.Range(10, centerInfoColumn, 10, centerInfoEndColumn).Merge()
            With ws.Cell(10, centerInfoColumn)
                .Value = centerInfoText
                With .Style
                    .Font.FontName = "Cairo"
                    .Font.FontSize = 9
                    .Font.Bold = True
                    .Font.FontColor = goldColor
                    .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                    .Alignment.Vertical = XLAlignmentVerticalValues.Center
                End With
            End With

            ' === Report time ===
            ws.Range(10, timePartStartColumn, 10, columnsCount).Merge()
            With ws.Cell(10, timePartStartColumn)
                .Value = "وقت التقرير: " & timeText
                With .Style
                    .Font.FontName = "Cairo"
                    .Font.FontSize = 9
                    .Font.Bold = True
                    .Font.FontColor = darkBlue
                    .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                    .Alignment.Vertical = XLAlignmentVerticalValues.Center
                End With
            End With

            ws.Row(10).Height = 22
            ws.Row(11).Height = 3

            '================= Table Header =================
            Dim headerRow As Integer = 12

            ' The Excel header row copies each grid column's HeaderText in exportColumns order, so
            ' the data loop below must use the same order.
            For colIndex As Integer = 0 To exportColumns.Count - 1
                With ws.Cell(headerRow, colIndex + 1)
                    .Value = exportColumns(colIndex).HeaderText
                    With .Style
                        .Font.FontName = "Cairo"
                        .Font.FontSize = 9
                        .Font.Bold = True
                        .Font.FontColor = XLColor.White
                        .Fill.BackgroundColor = darkBlue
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
                End With
            Next

            ws.Row(headerRow).Height = 25

            '================= Table Data =================
            Dim excelRow As Integer = 13

            ' Skips the new-row placeholder and hidden (filtered) rows, the same filter the
            ' callers use to count rows, so a call that passes their check writes at least one
            ' data row.
            For Each row As DataGridViewRow In dgv.Rows
                If row.IsNewRow OrElse Not row.Visible Then Continue For

                For colIndex As Integer = 0 To exportColumns.Count - 1
                    Dim col As DataGridViewColumn = exportColumns(colIndex)
                    Dim xcell As IXLCell = ws.Cell(excelRow, colIndex + 1)

                    Dim value As String = ""
                    ' FormattedValue gives the text as the grid displays it; a Nothing value
                    ' becomes an empty cell.
                    If row.Cells(col.Index).FormattedValue IsNot Nothing Then
                        value = row.Cells(col.Index).FormattedValue.ToString.Trim()
                    End If

                    ' The text format '@' is applied before the value so that digit strings such
                    ' as IDs or mobile numbers are handled as text and not as numbers.
                    xcell.Style.NumberFormat.Format = "@"
                    xcell.Value = value

                    With xcell.Style
                        .Font.FontName = "Cairo"
                        .Font.FontSize = 8.5
                        .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                        .Alignment.Vertical = XLAlignmentVerticalValues.Center
                        .Alignment.WrapText = True
                        .Border.TopBorder = XLBorderStyleValues.Thin
                        .Border.BottomBorder = XLBorderStyleValues.Thin
                        .Border.LeftBorder = XLBorderStyleValues.Thin
                        .Border.RightBorder = XLBorderStyleValues.Thin
                        .Border.TopBorderColor = borderColor
                        .Border.BottomBorderColor = borderColor
                        .Border.LeftBorderColor = borderColor
                        .Border.RightBorderColor = borderColor
                        ' Banding follows the Excel row number: the first data row, 13, is odd and
                        ' stays white, row 14 is gray, and so on.
                        If excelRow Mod 2 = 0 Then
                            xcell.Style.Fill.BackgroundColor = lightGray
                        End If
                        ' Name columns turn off the wrapping set just above so each name stays on
                        ' one line within its width of 30.
                        If col.Name = "StudentName" OrElse col.Name = "TeacherName" Then
                            xcell.Style.Alignment.WrapText = False
                        End If
                    End With
                Next

                ' After the loop excelRow points one past the last data row, which is where the
                ' footer layout starts.
                ws.Row(excelRow).Height = 21
                excelRow += 1
            Next

            '================= Footer =================
            Dim footerOuterRow As Integer = excelRow + 1

            ws.Range(footerOuterRow, 1, footerOuterRow, columnsCount).Style.Border.TopBorder = XLBorderStyleValues.Medium
            ws.Range(footerOuterRow, 1, footerOuterRow, columnsCount).Style.Border.TopBorderColor = darkBlue

            Dim footerRow As Integer = footerOuterRow + 1

            ' Splits the footer into three merged parts by thirds. With 9 columns the parts are
            ' 1-3, 4-6 and 7-9; with 6 columns they are 1-2, 3-4 and 5-6.
            Dim footerGeneratedColumn As Integer = Math.Max(1, CInt(Math.Floor(columnsCount / 3)))
            Dim footerPageColumn As Integer = Math.Max(footerGeneratedColumn + 1, CInt(Math.Floor(columnsCount * 2 / 3)))

            ' Keeps at least one column for the third part. With 5 columns the parts come out as
            ' 1, 2-3 and 4-5.
            If footerPageColumn >= columnsCount Then
                footerPageColumn = columnsCount - 1
            End If

            ' Small tables use fixed parts instead: with 4 columns they are column 1, column 2 and
            ' columns 3-4.
            If columnsCount <= 4 Then
                footerGeneratedColumn = 1
                footerPageColumn = Math.Min(2, columnsCount - 1)
            End If

            ws.Range(footerRow, 1, footerRow, footerGeneratedColumn).Merge()
            ws.Range(footerRow, footerGeneratedColumn + 1, footerRow, footerPageColumn).Merge()
            ws.Range(footerRow, footerPageColumn + 1, footerRow, columnsCount).Merge()

            ws.Cell(footerRow, 1).Value = "تم إصدار هذا التقرير آليًا من النظام"
            ' The page text is a fixed literal and is not computed from the real page count.
            ws.Cell(footerRow, footerGeneratedColumn + 1).Value = "صفحة 1 من 1"
            ws.Cell(footerRow, footerPageColumn + 1).Value = "نظام DRAVOVO لإدارة المدارس"

            For Each footerCell As IXLCell In New IXLCell() {
            ws.Cell(footerRow, 1),
            ws.Cell(footerRow, footerGeneratedColumn + 1),
            ws.Cell(footerRow, footerPageColumn + 1)
        }
                With footerCell.Style
                    .Font.FontName = "Cairo"
                    .Font.FontSize = 8
                    .Font.FontColor = darkBlue
                    .Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                    .Alignment.Vertical = XLAlignmentVerticalValues.Center
                End With
            Next

            ws.Row(footerRow).Height = 20

            ' Resets any earlier print area and prints from A1 through the last export column down
            ' to the footer row.
            ws.PageSetup.PrintAreas.Clear()
            ws.PageSetup.PrintAreas.Add("A1:" & GetAttendanceExcelColumnLetter(columnsCount) & footerRow.ToString)
            ' The workbook is written here while still open in the Using block; callers that add a
            ' logo reopen the saved file afterward.
            wb.SaveAs(fileName)
        End Using
    End Sub

    ''' <summary>
    ''' Nothing or whitespace-only filter text is replaced by the fixed 'all' word; any other text
    ''' is trimmed. Both parts are then joined with a padded vertical-bar separator into the text
    ''' shown in the middle of row 10.
    ''' </summary>
    Private Function GetTeachersReportCenterInfo(specializationText As String, mobileStatusText As String) As String
        Dim normalizedSpecialization As String = If(String.IsNullOrWhiteSpace(specializationText), "الكل", specializationText.Trim())
        Dim normalizedMobileStatus As String = If(String.IsNullOrWhiteSpace(mobileStatusText), "الكل", mobileStatusText.Trim())
        Return "التخصص: " & normalizedSpecialization & "   |   حالة الجوال: " & normalizedMobileStatus
    End Function

    ''' <summary>
    ''' Same normalization as the teachers version, applied to the grade and class filter texts.
    ''' </summary>
    Private Function GetStudentsReportCenterInfo(gradeText As String, classText As String) As String
        Dim normalizedGrade As String = If(String.IsNullOrWhiteSpace(gradeText), "الكل", gradeText.Trim())
        Dim normalizedClass As String = If(String.IsNullOrWhiteSpace(classText), "الكل", classText.Trim())
        Return "الصف: " & normalizedGrade & "   |   الفصل: " & normalizedClass
    End Function

    ''' <summary>
    ''' Writes the workbook directly to the chosen .xlsx path, so a failure after saving can leave
    ''' that file on disk without the logo.
    ''' </summary>
    Private Sub ExportTeachersReportToExcel(dgv As DataGridView, specializationText As String, mobileStatusText As String)
        If dgv Is Nothing Then
            AppMsg.Warning("لا توجد بيانات لتصديرها.")
            Exit Sub
        End If

        ' Counts rows with the same filter the workbook builder uses, so an export never produces
        ' a header-only sheet.
        Dim visibleCount As Integer = 0
        For Each row As DataGridViewRow In dgv.Rows
            If Not row.IsNewRow AndAlso row.Visible Then
                visibleCount += 1
            End If
        Next

        If visibleCount = 0 Then
            AppMsg.Warning("لا توجد نتائج ظاهرة لتصديرها.")
            Exit Sub
        End If

        Using sfd As New SaveFileDialog()
            sfd.Title = "تصدير تقرير المعلمين إلى Excel"
            sfd.Filter = "Excel Workbook (*.xlsx)|*.xlsx"
            sfd.DefaultExt = "xlsx"
            sfd.AddExtension = True
            sfd.FileName = "تقرير_المعلمين_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".xlsx"

            ' Cancelling returns before the wait form or any file is created.
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Dim wait As FrmPleaseWait = Nothing
            Dim tempLogoPath As String = ""

            Try
                wait = FrmPleaseWait.ShowWait(Me, "جاري تصدير تقرير المعلمين إلى Excel...", "فضلاً انتظر")
                ' Gives the wait form a chance to paint before the export blocks the UI thread.
                Application.DoEvents()

                Dim exportColumns As List(Of DataGridViewColumn) = GetTeachersReportExportColumns(dgv)

                ' The wait form is closed before the warning so it does not cover the message;
                ' Exit Sub inside Try still runs the Finally cleanup.
                If exportColumns.Count = 0 Then
                    FrmPleaseWait.CloseWait(wait)
                    wait = Nothing
                    AppMsg.Warning("لا توجد أعمدة متاحة للتصدير.")
                    Exit Sub
                End If

                CreateSimpleSchoolReportWorkbook(
                dgv:=dgv,
                exportColumns:=exportColumns,
                worksheetName:="تقرير المعلمين",
                reportTitle:="تقرير المعلمين",
                centerInfoText:=GetTeachersReportCenterInfo(specializationText, mobileStatusText),
                fileName:=sfd.FileName,
                isTeachersReport:=True
            )

                ' The logo goes into the already saved file, so this step must follow the workbook
                ' creation. If no logo file is produced, the export still succeeds with an empty
                ' logo area.
                tempLogoPath = SaveAttendanceMoeLogoToTempFile()
                If tempLogoPath <> "" AndAlso File.Exists(tempLogoPath) Then
                    AddAttendanceLogoToExcelFile(sfd.FileName, tempLogoPath, exportColumns.Count)
                End If

                FrmPleaseWait.CloseWait(wait)
                wait = Nothing

                ' Process.Start with a file path opens it in the program associated with .xlsx
                ' files.
                If AppMsg.Confirm("تم تصدير تقرير المعلمين إلى Excel بنجاح." & vbCrLf & vbCrLf & "هل تريد فتح ملف Excel الآن؟") = DialogResult.Yes Then
                    Process.Start(sfd.FileName)
                End If

            Catch ex As Exception
                FrmPleaseWait.CloseWait(wait)
                wait = Nothing

                AppMsg.Error("تعذر تصدير تقرير المعلمين إلى Excel:" & vbCrLf & ex.Message)
            Finally
                ' Deletion errors are swallowed so cleanup cannot replace the success or error
                ' message already shown.
                Try
                    If tempLogoPath <> "" AndAlso File.Exists(tempLogoPath) Then File.Delete(tempLogoPath)
                Catch
                End Try
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The chosen path only ever receives the PDF: the workbook is built under a unique temporary
    ''' name, given the logo, converted, and then deleted with the temporary logo.
    ''' </summary>
    Private Sub ExportTeachersReportToPdf(dgv As DataGridView, specializationText As String, mobileStatusText As String)
        If dgv Is Nothing Then
            AppMsg.Warning("لا توجد بيانات لتصديرها.")
            Exit Sub
        End If

        Dim visibleCount As Integer = 0
        For Each row As DataGridViewRow In dgv.Rows
            If Not row.IsNewRow AndAlso row.Visible Then
                visibleCount += 1
            End If
        Next

        If visibleCount = 0 Then
            AppMsg.Warning("لا توجد نتائج ظاهرة لتصديرها.")
            Exit Sub
        End If

        Using sfd As New SaveFileDialog()
            sfd.Title = "حفظ تقرير المعلمين PDF"
            sfd.Filter = "PDF (*.pdf)|*.pdf"
            sfd.DefaultExt = "pdf"
            sfd.AddExtension = True
            sfd.FileName = "تقرير_المعلمين_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".pdf"

            If sfd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Dim wait As FrmPleaseWait = Nothing
            Dim tempExcelPath As String = ""
            Dim tempLogoPath As String = ""

            Try
                wait = FrmPleaseWait.ShowWait(Me, "جاري تصدير تقرير المعلمين إلى PDF...", "فضلاً انتظر")
                Application.DoEvents()

                Dim exportColumns As List(Of DataGridViewColumn) = GetTeachersReportExportColumns(dgv)
                ' Unlike the Excel export, which shows a warning, a missing column list here is
                ' thrown and reported through the general error message.
                If exportColumns.Count = 0 Then Throw New Exception("لا توجد أعمدة متاحة للتصدير.")

                ' The "N" format gives 32 hex digits without hyphens, so repeated exports never
                ' collide in the temp folder.
                tempExcelPath = Path.Combine(Path.GetTempPath(), "DRAVOVO_Teachers_" & Guid.NewGuid().ToString("N") & ".xlsx")

                CreateSimpleSchoolReportWorkbook(
                    dgv:=dgv,
                    exportColumns:=exportColumns,
                    worksheetName:="تقرير المعلمين",
                    reportTitle:="تقرير المعلمين",
                    centerInfoText:=GetTeachersReportCenterInfo(specializationText, mobileStatusText),
                    fileName:=tempExcelPath,
                    isTeachersReport:=True
                )

                tempLogoPath = SaveAttendanceMoeLogoToTempFile()
                If tempLogoPath <> "" AndAlso File.Exists(tempLogoPath) Then
                    AddAttendanceLogoToExcelFile(tempExcelPath, tempLogoPath, exportColumns.Count)
                End If

                ' Conversion reads the temporary workbook, so it must run after the logo is
                ' inserted for the logo to appear in the PDF.
                ExportAttendanceExcelToPdf(tempExcelPath, sfd.FileName)

                FrmPleaseWait.CloseWait(wait)
                wait = Nothing

                If AppMsg.Confirm("تم تصدير تقرير المعلمين إلى PDF بنجاح." & vbCrLf & vbCrLf & "هل تريد فتح ملف PDF الآن؟") = DialogResult.Yes Then
                    Process.Start(sfd.FileName)
                End If

            Catch ex As Exception
                FrmPleaseWait.CloseWait(wait)
                wait = Nothing
                AppMsg.Error("تعذر تصدير تقرير المعلمين إلى PDF:" & vbCrLf & ex.Message)
            Finally
                ' Each temporary file is deleted in its own Try, so failing to remove one does not
                ' skip the other.
                Try
                    If tempExcelPath <> "" AndAlso File.Exists(tempExcelPath) Then File.Delete(tempExcelPath)
                Catch
                End Try

                Try
                    If tempLogoPath <> "" AndAlso File.Exists(tempLogoPath) Then File.Delete(tempLogoPath)
                Catch
                End Try
            End Try
        End Using
    End Sub

#End Region

End Class
