' Prints, previews and exports the attendance report shown in dgvAttendanceReport, and adds a data
' bar to a percentage column of a saved workbook. The printed path builds a PrintDocument whose
' PrintPage handler keeps a running row index between pages, draws the school header block on the
' first page only, and splits rows into pages by the space left below the header. The Excel-to-PDF
' path asks ExportAttendanceReportToExcel for a silent temporary workbook through two shared
' fields, then has Excel turn it into a PDF through COM automation. Helper functions supply column
' letters, print column weights, school details from SQL Server, Um Al-Qura dates and a temporary
' copy of the logo resource.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows.Forms
Imports WhatsAppSenderPro.CloudEngine
Imports WhatsAppSenderPro.FrmLoginLog
Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Adds one data-bar conditional format over a single column of an existing xlsx file by
    ''' editing the OpenXML package in place. Invalid input, a missing file, sheet or worksheet
    ''' part, and any exception all end the method quietly, so the caller gets no signal whether the
    ''' bar was added.
    ''' </summary>
    Private Sub AddAttendancePercentageDataBarSafe(filePath As String,
                                                   worksheetName As String,
                                                   columnNumber As Integer,
                                                   firstDataRow As Integer,
                                                   lastDataRow As Integer)

        ' Column numbers start at 1, and an empty or reversed row range has nothing to format.
        If columnNumber <= 0 OrElse lastDataRow < firstDataRow OrElse Not File.Exists(filePath) Then
            Return
        End If

        Dim columnLetter As String
        Dim cellRange As String

        Try
            ' Example: column 3 with rows 2 to 30 gives the reference "C2:C30".
            columnLetter = GetAttendanceExcelColumnLetterSafe(columnNumber)
            cellRange = columnLetter & firstDataRow.ToString() & ":" &
                        columnLetter & lastDataRow.ToString()

            ' Opened for editing, because the worksheet XML is changed and saved below.
            Using spreadsheetDocument As SpreadsheetDocument = SpreadsheetDocument.Open(filePath, True)

                Dim workbookPart As WorkbookPart = spreadsheetDocument.WorkbookPart
                If workbookPart Is Nothing Then Return

                Dim targetSheet As Sheet = Nothing

                ' Sheet names are matched exactly and case-sensitively; the first match wins.
                For Each sheet As Sheet In workbookPart.Workbook.Sheets.Elements(Of Sheet)()
                    If sheet.Name IsNot Nothing AndAlso
                       sheet.Name.Value = worksheetName Then

                        targetSheet = sheet
                        Exit For
                    End If
                Next

                If targetSheet Is Nothing Then Return
                If targetSheet.Id Is Nothing Then Return

                ' The sheet element only holds a relationship id, which must be resolved to the
                ' worksheet part that holds the cells.
                Dim worksheetPart As WorksheetPart =
                    TryCast(workbookPart.GetPartById(targetSheet.Id.Value), WorksheetPart)

                If worksheetPart Is Nothing Then Return

                Dim conditionalFormatting As New ConditionalFormatting()
                conditionalFormatting.SequenceOfReferences = New ListValue(Of StringValue)()
                ' Setting InnerText fills the reference list from the space-separated range text
                ' built above.
                conditionalFormatting.SequenceOfReferences.InnerText = cellRange

                Dim rule As New ConditionalFormattingRule()
                rule.Type = ConditionalFormatValues.DataBar
                rule.Priority = 1

                Dim dataBar As New DataBar()
                dataBar.ShowValue = True
                ' The bar length can run from 0 to 100 percent of the cell width.
                dataBar.MinLength = New UInt32Value(0UI)
                dataBar.MaxLength = New UInt32Value(100UI)

                Dim minimumPoint As New ConditionalFormatValueObject()
                minimumPoint.Type = ConditionalFormatValueObjectValues.Number
                ' Fixed minimum 0 and maximum 1 make the bar scale to fractions, so a cell holding
                ' 0.75 fills three quarters of the range and values above 1 show a full bar.
                minimumPoint.Val = New StringValue("0")

                Dim maximumPoint As New ConditionalFormatValueObject()
                maximumPoint.Type = ConditionalFormatValueObjectValues.Number
                maximumPoint.Val = New StringValue("1")

                Dim barFillColor As New DocumentFormat.OpenXml.Spreadsheet.Color()
                barFillColor.Rgb = New HexBinaryValue() With {
                    .Value = "FF63BE7B"
                }

                ' The schema expects the two value points before the colour, so the order of these
                ' appends matters.
                dataBar.Append(minimumPoint)
                dataBar.Append(maximumPoint)
                dataBar.Append(barFillColor)

                rule.Append(dataBar)
                conditionalFormatting.Append(rule)

                Dim worksheet As Worksheet = worksheetPart.Worksheet

                Dim insertBeforeElement As OpenXmlElement = Nothing

                ' The worksheet schema fixes the order of its child elements, and conditional
                ' formatting must come before data validations, hyperlinks, print and page
                ' settings, drawings, tables and the extension list. The loop finds the first such
                ' element so the new block lands in a valid position.
                For Each child As OpenXmlElement In worksheet.ChildElements
                    If TypeOf child Is DataValidations OrElse
                       TypeOf child Is Hyperlinks OrElse
                       TypeOf child Is PrintOptions OrElse
                       TypeOf child Is PageMargins OrElse
                       TypeOf child Is PageSetup OrElse
                       TypeOf child Is HeaderFooter OrElse
                       TypeOf child Is RowBreaks OrElse
                       TypeOf child Is ColumnBreaks OrElse
                       TypeOf child Is DocumentFormat.OpenXml.Spreadsheet.Drawing OrElse
                       TypeOf child Is LegacyDrawing OrElse
                       TypeOf child Is TableParts OrElse
                       TypeOf child Is WorksheetExtensionList Then

                        insertBeforeElement = child
                        Exit For
                    End If
                Next

                If insertBeforeElement IsNot Nothing Then
                    worksheet.InsertBefore(conditionalFormatting, insertBeforeElement)
                Else
                    ' With none of those elements present, appending at the end keeps the order
                    ' valid.
                    worksheet.Append(conditionalFormatting)
                End If

                ' Writes the changed worksheet XML back into the package before it is closed.
                worksheet.Save()

            End Using

        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Turns a 1-based column number into its spreadsheet letters in bijective base 26, where there
    ''' is no zero digit.
    ''' </summary>
    Private Function GetAttendanceExcelColumnLetterSafe(columnNumber As Integer) As String

        If columnNumber <= 0 Then Return ""

        Dim result As String = ""
        Dim number As Integer = columnNumber

        While number > 0
            ' Subtracting 1 before each division maps 1..26 onto A..Z. Example: 28 becomes 27, 27
            ' Mod 26 = 1 gives "B", 27 \ 26 = 1; then 0 gives "A", so the result is "AB". For 26,
            ' 25 gives "Z" and the loop ends.
            number -= 1
            result = ChrW(AscW("A"c) + (number Mod 26)) & result
            number = number \ 26
        End While

        Return result

    End Function

    ''' <summary>
    ''' Opens the print preview of the report; PrintAttendanceReportInternal with True would save
    ''' through the PDF printer instead.
    ''' </summary>
    Private Sub PrintAttendanceReport()

        PrintAttendanceReportInternal(False)

    End Sub

    ''' <summary>
    ''' Exports to PDF by first writing a temporary workbook with the Excel export, then converting
    ''' that workbook through Excel automation.
    ''' </summary>
    Private Sub ExportAttendanceReportToPdf()

        If dgvAttendanceReport Is Nothing OrElse
           dgvAttendanceReport.Rows.Count = 0 Then

            AppMsg.Warning("لا توجد نتائج لتصديرها.")
            Return
        End If

        Using sfd As New SaveFileDialog()

            sfd.Title = "حفظ تقرير الحضور PDF"
            sfd.Filter = "PDF (*.pdf)|*.pdf"
            sfd.DefaultExt = "pdf"
            sfd.AddExtension = True
            ' The timestamp down to seconds keeps repeated exports from proposing the same file
            ' name.
            sfd.FileName = "تقرير_الحضور_" & Date.Now.ToString("yyyyMMdd_HHmmss") & ".pdf"

            If sfd.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim wait As FrmPleaseWait = Nothing
            Dim tempExcel As String = ""

            Try

                wait = FrmPleaseWait.ShowWait(Me, "جاري تصدير تقرير الحضور إلى PDF...", "فضلاً انتظر")
                ' Lets the wait form paint before the long export blocks the UI thread.
                Application.DoEvents()

                ' A GUID name keeps the temporary workbook from colliding with another run's file.
                tempExcel = Path.Combine(Path.GetTempPath(),
                                         "DRAVOVO_Attendance_" & Guid.NewGuid().ToString("N") & ".xlsx")

                ' These two shared fields are set only for the length of the Excel export call and
                ' are cleared straight after it and again in Finally, so later exports never see a
                ' leftover temp path or silent flag.
                attendanceExcelInternalOutputPath = tempExcel
                attendanceExcelInternalSilentMode = True

                ExportAttendanceReportToExcel()

                attendanceExcelInternalOutputPath = ""
                attendanceExcelInternalSilentMode = False

                ' The export is expected to leave the workbook at the temp path; without it there
                ' is nothing to convert, so an exception sends control to the error message.
                If Not File.Exists(tempExcel) Then
                    Throw New Exception("تعذر إنشاء ملف التقرير المؤقت.")
                End If

                ExportAttendanceExcelToPdf(tempExcel, sfd.FileName)

                ' The wait form is closed before the confirmation, so the question is not covered
                ' by it.
                FrmPleaseWait.CloseWait(wait)
                wait = Nothing

                If AppMsg.Confirm("تم تصدير تقرير الحضور إلى PDF بنجاح." & vbCrLf & vbCrLf &
                                  "هل تريد فتح ملف PDF الآن؟") = DialogResult.Yes Then

                    ' Opens the PDF with the program the system associates with that file type.
                    Process.Start(sfd.FileName)
                End If

            Catch ex As Exception

                ' CloseWait is given whatever was stored in wait, which stays Nothing if the
                ' failure came before the wait form was shown.
                FrmPleaseWait.CloseWait(wait)
                wait = Nothing

                AppMsg.Error("تعذر تصدير تقرير الحضور إلى PDF:" & vbCrLf & ex.Message)

            Finally

                attendanceExcelInternalOutputPath = ""
                attendanceExcelInternalSilentMode = False

                Try
                    ' The temporary workbook is removed whether the export worked or not; a failed
                    ' delete is ignored so it cannot hide the real result.
                    If tempExcel <> "" AndAlso File.Exists(tempExcel) Then
                        File.Delete(tempExcel)
                    End If
                Catch
                End Try

            End Try

        End Using

    End Sub

    ''' <summary>
    ''' Uses late-bound COM calls on Excel to print the first worksheet of a workbook to a PDF file.
    ''' Errors are not caught here; they reach the caller, which shows them to the user.
    ''' </summary>
    Private Sub ExportAttendanceExcelToPdf(excelFile As String, pdfFile As String)

        Dim excelApp As Object = Nothing
        Dim workbook As Object = Nothing
        Dim worksheet As Object = Nothing

        Try

            excelApp = CreateObject("Excel.Application")
            ' Hidden with alerts off, so Excel never shows a window or a prompt during the
            ' conversion.
            excelApp.Visible = False
            excelApp.DisplayAlerts = False

            workbook = excelApp.Workbooks.Open(excelFile)
            worksheet = workbook.Worksheets(1)

            worksheet.PageSetup.Orientation = 2 ' landscape
            worksheet.PageSetup.PaperSize = 9 ' A4
            ' Zoom must be False for the FitToPages settings to apply: all columns are fitted to
            ' one page width while the height may run over as many pages as needed.
            worksheet.PageSetup.Zoom = False
            worksheet.PageSetup.FitToPagesWide = 1
            worksheet.PageSetup.FitToPagesTall = False

            worksheet.ExportAsFixedFormat(0,
                                          pdfFile,
                                          0,
                                          True,
                                          False)

        Finally

            ' The workbook is closed without saving and Excel is told to quit even after a
            ' failure; each step has its own Try so one failed cleanup call does not skip the
            ' next.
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

            ' Dropping the references and forcing a collection with pending finalizers lets the
            ' COM wrappers be released, so the hidden Excel process can exit.
            GC.Collect()
            GC.WaitForPendingFinalizers()

        End Try

    End Sub

    ''' <summary>
    ''' Returns relative width weights for printed columns; a page splits its width in proportion to
    ''' these. Example: on a 1000-unit page holding only StudentName (3.35) and Notes (2.0), the
    ''' widths are about 626 and 374. Columns not named here get 0.78.
    ''' </summary>
    Private Function GetAttendancePrintColumnWeight(column As DataGridViewColumn) As Single

        If column Is Nothing Then Return 1.0F

        Select Case column.Name

            Case "StudentName"
                Return 3.35F

            Case "Notes"
                Return 2.0F

            Case "NationalID"
                Return 1.05F

            Case "GradeName"
                Return 0.95F

            Case "ClassName"
                Return 1.15F

            Case "AttendanceDate"
                Return 1.15F

            Case "FirstPunch", "LastPunch", "AttendanceStatus"
                Return 1.0F

            Case "AttendancePercent"
                Return 1.2F

            Case Else
                Return 0.78F

        End Select

    End Function

    ''' <summary>
    ''' Draws header text slanted inside a cell rectangle, keeping the graphics state unchanged for
    ''' the caller.
    ''' </summary>
    Private Sub DrawAttendanceRotatedHeader(graphics As Graphics,
                                            textValue As String,
                                            fontValue As System.Drawing.Font,
                                            brushValue As Brush,
                                            rect As Rectangle)

        ' The saved state covers the clip and transforms set below, and Restore in Finally undoes
        ' them even if drawing throws.
        Dim state As Drawing2D.GraphicsState = graphics.Save()

        Try
            graphics.SetClip(rect)
            ' Moving the origin to the cell centre makes the rotation turn the text about that
            ' centre.
            graphics.TranslateTransform(rect.Left + (rect.Width / 2.0F), rect.Top + (rect.Height / 2.0F))
            ' A negative angle in GDI+ turns counter-clockwise, so the text rises from left to
            ' right at 67 degrees.
            graphics.RotateTransform(-67)

            Dim format As New StringFormat()
            format.Alignment = StringAlignment.Center
            format.LineAlignment = StringAlignment.Center
            format.FormatFlags = StringFormatFlags.DirectionRightToLeft

            ' The layout box is centred on the new origin and doubled in both directions with
            ' width and height swapped, so slanted text has room along its axis; the clip set
            ' above cuts off anything outside the cell.
            graphics.DrawString(textValue,
                                fontValue,
                                brushValue,
                                New RectangleF(-rect.Height, -rect.Width, rect.Height * 2.0F, rect.Width * 2.0F),
                                format)

        Finally
            graphics.Restore(state)
        End Try

    End Sub
    ''' <summary>
    ''' Builds and runs a PrintDocument for the report, either in a maximised right-to-left preview
    ''' or saved directly as PDF through the system PDF printer. Pages are produced by the PrintPage
    ''' handler, which reads and advances the row counter pageIndex shared by both handlers.
    ''' </summary>
    Private Sub PrintAttendanceReportInternal(exportToPdf As Boolean)

        If dgvAttendanceReport Is Nothing OrElse
    dgvAttendanceReport.Rows.Count = 0 Then

            AppMsg.Warning("لا توجد نتائج للطباعة.")
            Return
        End If

        Dim pd As New PrintDocument()

        pd.DefaultPageSettings.Landscape = True

        ' هوامش أصغر قليلًا حتى يسع عرض المستند عدد الأعمدة المطلوب.
        pd.DefaultPageSettings.Margins = New Margins(35, 55, 25, 25)
        ' With OriginAtMargins on, drawing coordinates start at the margin corner and not at the
        ' paper edge.
        pd.OriginAtMargins = True

        pd.DocumentName = GetAttendanceReportTitle()

        ' Despite its name this holds the index of the next data row to print: it is 0 only on the
        ' first page and grows by the number of rows drawn on each page.
        Dim pageIndex As Integer = 0

        Dim exportColumns As List(Of DataGridViewColumn) = GetAttendanceReportExportColumns()

        ' Printing from the preview runs the document again, so the row counter is reset at every
        ' start; without this the second run would begin past the last row.
        AddHandler pd.BeginPrint,
            Sub(sender As Object, e As PrintEventArgs)

                pageIndex = 0

            End Sub

        AddHandler pd.PrintPage,
            Sub(sender As Object, e As PrintPageEventArgs)

                Dim g As Graphics = e.Graphics
                Dim bounds As Rectangle = e.MarginBounds

                Dim schoolName As String = ""
                Dim educationDept As String = ""
                ' The logo is written to a temp file and the school details are queried again for
                ' each page; empty results leave the header lines blank.
                Dim logoPath As String = SaveAttendanceMoeLogoToTempFile()

                LoadAttendanceReportSchoolInfo(schoolName, educationDept)

                Dim fontCell As System.Drawing.Font = FontPrintedCellBold

                ' The year line is built from the current calendar year and the one after it.
                Dim year As Integer = Now.Year
                Dim schoolYearText As String = "العام الدراسي " & CStr(year) & " – " & CStr(year + 1) & " هـ"
                Dim semester As String = Trim(cmbSemesterFilter.Text)

                ' ============================================================
                ' Header / First page only
                ' ============================================================

                Dim logoSize As Single = 82.0F
                Dim logoX As Single = bounds.Left + 34.0F
                Dim logoY As Single = bounds.Top - 70.0F

                Dim infoBoxWidth As Single = 310.0F
                Dim infoBoxHeight As Single = 92.0F
                Dim infoBoxX As Single = bounds.Left + 116.0F
                Dim infoBoxY As Single = bounds.Top - 72.0F

                Dim titleTop As Single = bounds.Top + 50.0F

                ' The logo and the school information box are drawn on the first page only, at
                ' positions above the top margin line.
                If pageIndex = 0 Then

                    If File.Exists(logoPath) Then
                        Try
                            Using logoImage As Image = Image.FromFile(logoPath)
                                g.DrawImage(logoImage,
                                            New RectangleF(logoX, logoY, logoSize, logoSize))
                            End Using
                        Catch
                        End Try
                    End If

                    ' These fonts and the format are disposed by hand at the end of the block
                    ' instead of through Using.
                    Dim fBoxTitle As New System.Drawing.Font("Tahoma", 10.5F, FontStyle.Bold)
                    Dim fBoxLine As New System.Drawing.Font("Tahoma", 10.0F, FontStyle.Bold)

                    Dim boxStartY As Single = infoBoxY + 10.0F

                    Dim sfCenter As New StringFormat() With {
                        .Alignment = StringAlignment.Center,
                        .LineAlignment = StringAlignment.Center
                    }

                    g.DrawString(schoolName,
                                 fBoxTitle,
                                 Brushes.Black,
                                 New RectangleF(infoBoxX, boxStartY, infoBoxWidth, 24),
                                 sfCenter)

                    g.DrawString(educationDept,
                                 fBoxLine,
                                 Brushes.Black,
                                 New RectangleF(infoBoxX, boxStartY + 22.0F, infoBoxWidth, 22),
                                 sfCenter)

                    g.DrawString(schoolYearText,
                                 fBoxLine,
                                 Brushes.Black,
                                 New RectangleF(infoBoxX, boxStartY + 44.0F, infoBoxWidth, 22),
                                 sfCenter)

                    fBoxTitle.Dispose()
                    fBoxLine.Dispose()
                    sfCenter.Dispose()

                End If

                ' ============================================================
                ' قياس وتوزيع الأعمدة داخل الصفحة
                ' ============================================================

                Dim availableWidth As Single = bounds.Width

                ' Every non-null export column is kept and its weight added up, giving the total
                ' used to share the page width.
                Dim totalWeight As Single = 0.0F
                Dim visibleColumns As New List(Of DataGridViewColumn)()

                For Each col As DataGridViewColumn In exportColumns

                    If col Is Nothing Then Continue For

                    visibleColumns.Add(col)
                    totalWeight += GetAttendancePrintColumnWeight(col)

                Next

                ' Width of one weight unit across all columns. Example: 1000 units of width and a
                ' total weight of 20 give 50 per unit, so a 0.78 column gets 39, under the 48
                ' minimum, and allColumnsFit becomes False.
                Dim baseColWidth As Single = availableWidth / totalWeight
                Dim allColumnsFit As Boolean = True

                For Each wCol As DataGridViewColumn In visibleColumns

                    If GetAttendancePrintColumnWeight(wCol) * baseColWidth < 48.0F Then

                        allColumnsFit = False
                        Exit For

                    End If

                Next

                ' إذا لم تسع الأعمدة في صفحة واحدة، نطبعها أفقيًا في
                ' صفحات جديدة مع تكرار الشعار والبيانات العامة.

                Dim selectedCols As List(Of DataGridViewColumn)

                If allColumnsFit Then

                    selectedCols = visibleColumns

                Else

                    ' The counter starts at 1 and goes up once for each column whose width still
                    ' fits in the running total, so it ends one above the number accepted; the
                    ' clamp below brings it back within the column count.
                    Dim maxColumnsPerPage As Integer = 1
                    Dim usedWidth As Single = 0.0F

                    For i As Integer = 0 To visibleColumns.Count - 1

                        Dim w As Single = GetAttendancePrintColumnWeight(visibleColumns(i)) * baseColWidth

                        If maxColumnsPerPage > 0 AndAlso (usedWidth + w) > availableWidth Then
                            Exit For
                        End If

                        usedWidth += w
                        maxColumnsPerPage += 1

                    Next

                    If maxColumnsPerPage > visibleColumns.Count Then
                        maxColumnsPerPage = visibleColumns.Count
                    End If

                    ' A page with no columns ends the job at once.
                    If maxColumnsPerPage <= 0 Then

                        pageIndex = visibleColumns.Count
                        e.HasMorePages = False

                        Return

                    End If

                    selectedCols =
                        visibleColumns.GetRange(0, maxColumnsPerPage)

                End If

                Dim totalSelectedWeight As Single = 0.0F

                For Each col As DataGridViewColumn In selectedCols
                    totalSelectedWeight += GetAttendancePrintColumnWeight(col)
                Next

                ' Width per weight unit for the columns actually printed on this page.
                Dim colWidth As Single = availableWidth / totalSelectedWeight

                Dim headerHeight As Single = 92.0F
                Dim rowHeight As Single = 20.0F

                Dim y As Single
                Dim availableRowsOnFirstPage As Integer

                If pageIndex = 0 Then

                    fontCell = FontPrintedCellBold

                    y = titleTop + 50.0F + 10.0F

                    ' Rows that fit under the title: the space left above the page bottom, less a
                    ' header band of 92, divided into 20-unit rows, with 3 rows kept spare and at
                    ' least 1 allowed. The count is worked out again below once the semester box
                    ' has moved y.
                    availableRowsOnFirstPage = (bounds.Bottom - y - headerHeight) \ rowHeight
                    availableRowsOnFirstPage -= 3
                    If availableRowsOnFirstPage < 1 Then availableRowsOnFirstPage = 1


                    ' The semester label goes in a boxed strip below the information box, shifted
                    ' 200 units left of its centre, and pushes the table 75 units further down.
                    If semester <> "" Then

                        Dim semesterText As String = "الفصل الدراسي : " & semester

                        Dim semesterCenterX As Single =
                                 (infoBoxX + (infoBoxWidth / 2.0F)) - 200.0F

                        Dim semesterY As Single = infoBoxY + infoBoxHeight + 25.0F
                        Dim semesterWidth As Single = infoBoxWidth
                        Dim semesterX As Single = semesterCenterX - (semesterWidth / 2.0F)

                        g.FillRectangle(Brushes.WhiteSmoke,
                                        semesterX, semesterY, semesterWidth, 22)

                        g.DrawRectangle(Pens.Black,
                                        semesterX, semesterY, semesterWidth, 22)

                        Using fSemester As New System.Drawing.Font("Tahoma", 10.0F, FontStyle.Bold),
                              sfSemester As New StringFormat() With {
                                  .Alignment = StringAlignment.Center,
                                  .LineAlignment = StringAlignment.Center
                              }
                            g.DrawString(semesterText,
                                         fSemester,
                                         Brushes.Black,
                                         New RectangleF(semesterX, semesterY, semesterWidth, 22),
                                         sfSemester)
                        End Using

                        y = y + 75.0F

                    Else

                        y = titleTop + 60.0F

                    End If

                    ' Example with no semester, top margin 25 and bottom 820: y = 25 + 50 + 60 =
                    ' 135, (820 - 135 - 92) \ 20 = 29, less 3 gives 26 rows on the first page.
                    availableRowsOnFirstPage = (bounds.Bottom - y - headerHeight) \ rowHeight

                    availableRowsOnFirstPage -= 3
                    If availableRowsOnFirstPage < 1 Then availableRowsOnFirstPage = 1

                    ' avoid overlapping semester line with table header
                    y = y + 28.0F

                Else

                    ' Later pages have no header block, so the table starts just below the top
                    ' margin.
                    y = bounds.Top + 8.0F
                    availableRowsOnFirstPage = 0

                End If

                Dim oldBottom As Double
                Dim availableRowsOnContinuation As Integer

                oldBottom = bounds.Bottom

                ' Every later page has the same capacity. Example with top 25 and bottom 820:
                ' Floor((820 - 25 - 92) / 20) = 35, less 3 gives 32 rows.
                availableRowsOnContinuation =
                    CInt(System.Math.Floor((oldBottom - bounds.Top - headerHeight) / rowHeight))

                availableRowsOnContinuation -= 3
                If availableRowsOnContinuation < 1 Then availableRowsOnContinuation = 1


                If pageIndex = 0 Then

                    ' On the first page more pages are needed only when the rows that fit are
                    ' fewer than all report rows.
                    e.HasMorePages = (availableRowsOnFirstPage < dgvAttendanceReport.Rows.Count AndAlso availableRowsOnFirstPage > 0)

                Else

                    ' On later pages the rows already printed plus this page's capacity are
                    ' compared with the total row count.
                    e.HasMorePages = (pageIndex + availableRowsOnContinuation < dgvAttendanceReport.Rows.Count)

                End If

                ' ============================================================
                ' رسم الجدول أو إكمال الجدول
                ' ============================================================

                Dim rowsPerPage As Integer

                If pageIndex = 0 Then
                    rowsPerPage = availableRowsOnFirstPage
                Else
                    rowsPerPage = availableRowsOnContinuation
                End If

                ' The last page draws only the rows that remain, so fewer than a full page is
                ' normal.
                Dim rowsToDraw As Integer = System.Math.Min(rowsPerPage, dgvAttendanceReport.Rows.Count - pageIndex)

                DrawAttendanceReportHeaderOrContinuation(g,
                                                         bounds,
                                                         pageIndex = 0,
                                                         schoolName,
                                                         educationDept,
                                                         logoPath,
                                                         selectedCols,
                                                         y)

                Dim areaTop As Single = y
                ' The grey block is one row taller than the data rows, leaving room for the table
                ' header row.
                Dim areaHeight As Single = rowHeight * (rowsToDraw + 1)

                g.FillRectangle(Brushes.Gray,
                                bounds.Left,
                                areaTop,
                                bounds.Width,
                                areaHeight)

                ' تغميق حدود الجدول.
                DrawAttendanceReportTableGrid(g,
                                              bounds,
                                              selectedCols,
                                              colWidth,
                                              y)

                ' Draws rows from the current counter onward, using the same column set and widths
                ' as the grid.
                If pageIndex = 0 OrElse pageIndex + rowsToDraw <= dgvAttendanceReport.Rows.Count Then

                    For i As Integer = pageIndex To pageIndex + rowsToDraw - 1

                        DrawAttendanceReportDataRow(g,
                                                    bounds,
                                                    i,
                                                    selectedCols,
                                                    colWidth,
                                                    y,
                                                    fontCell,
                                                    Brushes.Black)

                    Next

                End If

                ' Moves the counter past the rows just drawn, so the next PrintPage call continues
                ' from the first row not yet printed.
                pageIndex += rowsToDraw

                ' ============================================================
                ' نهاية الصفحة
                ' ============================================================

            End Sub

        Try

            If exportToPdf Then

                ' ============================================================
                ' تصدير PDF
                ' ============================================================

                Dim pdfPrinter As String = "Microsoft Print to PDF"

                ' The PDF printer has to be among the installed printers; the name is compared
                ' without regard to case.
                Dim pdfPrinterFound As Boolean = False

                For Each printerName As String In PrinterSettings.InstalledPrinters

                    If String.Equals(printerName, pdfPrinter, StringComparison.OrdinalIgnoreCase) Then

                        pdfPrinterFound = True
                        Exit For

                    End If

                Next

                If Not pdfPrinterFound Then

                    AppMsg.Warning("طابعة Microsoft Print to PDF غير مثبتة على الجهاز.")
                    Return

                End If

                Using sfd As New SaveFileDialog()

                    sfd.Title = "حفظ تقرير الحضور PDF"
                    sfd.Filter = "PDF (*.pdf)|*.pdf"
                    sfd.DefaultExt = "pdf"
                    sfd.AddExtension = True
                    sfd.FileName = "تقرير_الحضور_" & Date.Now.ToString("yyyyMMdd_HHmm") & ".pdf"

                    If sfd.ShowDialog(Me) <> DialogResult.OK Then
                        Return
                    End If

                    ' With PrintToFile and a file name set, the printer writes straight to the
                    ' path chosen in the dialog.
                    pd.PrinterSettings.PrinterName = pdfPrinter
                    pd.PrinterSettings.PrintToFile = True
                    pd.PrinterSettings.PrintFileName = sfd.FileName
                    ' The standard controller prints without the progress dialog the default
                    ' controller shows.
                    pd.PrintController = New StandardPrintController()

                    pd.Print()

                    AppMsg.Success("تم حفظ تقرير الحضور بصيغة PDF بنجاح.")

                End Using

            Else

                ' ============================================================
                ' معاينة الطباعة
                ' ============================================================

                Using preview As New PrintPreviewDialog()

                    preview.Document = pd
                    preview.WindowState = FormWindowState.Maximized
                    ' Both settings are needed for the preview window to lay out right-to-left.
                    preview.RightToLeft = RightToLeft.Yes
                    preview.RightToLeftLayout = True

                    preview.ShowDialog(Me)

                End Using

            End If

        Catch ex As Exception

            AppMsg.Error("تعذر تنفيذ الطباعة:" & vbCrLf & ex.Message)

        Finally

            ' The document is disposed after either path, including after an error or an early
            ' Return.
            pd.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Returns the school name and education department of the newest SchoolInfo row through its
    ''' ByRef arguments.
    ''' </summary>
    Private Sub LoadAttendanceReportSchoolInfo(ByRef schoolName As String,
                                                      ByRef educationDept As String)

        ' Both outputs are cleared first, so when there is no row or the query fails the caller
        ' gets empty strings and not its old values.
        schoolName = ""
        educationDept = ""

        Try

            Using cn As New SqlConnection(ConnectionString)

                cn.Open()

                ' ISNULL turns NULL columns into empty strings, and ordering by SchoolID
                ' descending makes TOP 1 pick the row with the highest id.
                Dim sql As String =
                    "SELECT TOP 1 " &
                    "ISNULL(SchoolName,N'') AS SchoolName, " &
                    "ISNULL(EducationDept,N'') AS EducationDept " &
                    "FROM SchoolInfo " &
                    "ORDER BY SchoolID DESC"

                Using cmd As New SqlCommand(sql, cn)
                    Using rd As SqlDataReader = cmd.ExecuteReader()

                        If rd.Read() Then

                            schoolName = Convert.ToString(rd("SchoolName")).Trim()
                            educationDept = Convert.ToString(rd("EducationDept")).Trim()

                        End If

                    End Using
                End Using

            End Using

        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Formats a date in the Um Al-Qura calendar as year/month/day with fixed-width numbers, for
    ''' example year 4 digits and month and day 2 digits each.
    ''' </summary>
    Private Function FormatAttendanceHijriDate(value As Date) As String

        Try

            ' The calendar throws for dates outside its supported range; those dates drop to the
            ' fallback below.
            Dim hijri As New System.Globalization.UmAlQuraCalendar()
            Dim year As Integer = hijri.GetYear(value)
            Dim month As Integer = hijri.GetMonth(value)
            Dim day As Integer = hijri.GetDayOfMonth(value)

            Return year.ToString("0000") & "/" &
                   month.ToString("00") & "/" &
                   day.ToString("00")

        Catch
            ' The fallback goes through the current culture, so the calendar and the separator
            ' shown for "/" follow that culture.
            Return value.ToString("yyyy/MM/dd")
        End Try

    End Function

    ''' <summary>
    ''' Copies the logo image resource to a PNG file in the temp folder and returns its path, or an
    ''' empty string when the resource is missing or saving fails; callers check File.Exists before
    ''' loading it.
    ''' </summary>
    Private Function SaveAttendanceMoeLogoToTempFile() As String

        Try

            Using logoImage As Image = TryCast(My.Resources.ResourceManager.GetObject("MOE_Logo"), Image)
                If logoImage Is Nothing Then
                    Return ""
                End If

                ' The file name is fixed, so each call writes over the previous copy instead of
                ' adding new files.
                Dim logoPath As String = Path.Combine(Path.GetTempPath(), "DRAVOVO_Attendance_MOE.png")
                ' A new Bitmap copy is saved, so the file is always PNG whatever format the
                ' resource was stored in.
                Using logoBitmap As New Bitmap(logoImage)
                    logoBitmap.Save(logoPath, ImageFormat.Png)
                End Using
                Return logoPath
            End Using

        Catch
            Return ""
        End Try

    End Function

End Class
