' Builds the teachers and students reports for this form: two queries load active rows into
' DataTables, a formatter sets up the students grid, and the grid then feeds printing, Excel
' export and PDF export. Both print routines follow one pattern: a PrintDocument whose PrintPage
' handler redraws the title, the filter line and the column header on every page, then resumes the
' rows from an index captured in the closure and reset by BeginPrint. Printed column order and
' widths come from the grid's own columns and FillWeight values, so changes made in
' FormatStudentsReportGrid carry through to paper. The students Excel and PDF exports build a
' workbook through shared helpers, add a logo from a temporary file and delete their temporary
' files afterwards. A last routine lays out the tiles of the import section.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports System.IO
Imports System.Drawing.Printing
Imports ClosedXML.Excel
Imports System.Globalization

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Prints the teachers grid, or writes it straight to a PDF file when exportToPdf is True. It
    ''' prints only rows that are visible and are not the new-row placeholder, and only the columns
    ''' that GetTeachersReportExportColumns returns. If either set is empty, the method warns and
    ''' returns before any PrintDocument is created. specializationText and mobileStatusText only
    ''' appear in the information line of each page.
    ''' </summary>
    Private Sub PrintTeachersReportInternal(dgv As DataGridView, specializationText As String, mobileStatusText As String, exportToPdf As Boolean)

        If dgv Is Nothing Then
            AppMsg.Warning("لا توجد بيانات للطباعة.")
            Exit Sub
        End If

        ' This count only decides whether there is anything to print; the page handler walks
        ' dgv.Rows again on its own.
        Dim visibleRowsCount As Integer = 0

        For Each row As DataGridViewRow In dgv.Rows

            If Not row.IsNewRow AndAlso row.Visible Then
                visibleRowsCount += 1
            End If

        Next

        If visibleRowsCount = 0 Then
            AppMsg.Warning("لا توجد نتائج ظاهرة للطباعة.")
            Exit Sub
        End If

        ' The order of this list is the order of the columns on paper, drawn from the right edge
        ' leftwards.
        Dim printColumns As List(Of DataGridViewColumn) =
        GetTeachersReportExportColumns(dgv)

        If printColumns.Count = 0 Then
            AppMsg.Warning("لا توجد أعمدة متاحة للطباعة.")
            Exit Sub
        End If

        Dim reportDocument As New PrintDocument()

        ' Margins are in hundredths of an inch, so 25 is a quarter inch on each side.
        ' OriginAtMargins False keeps the Graphics origin at the page corner, which is why the
        ' drawing code offsets everything by MarginBounds itself.
        reportDocument.DefaultPageSettings.Landscape = True
        reportDocument.DefaultPageSettings.Margins = New Margins(25, 25, 25, 25)
        reportDocument.OriginAtMargins = False
        reportDocument.DocumentName = "تقرير المعلمين"

        ' Both handlers share this variable through their closures. It always points at the next
        ' grid row not yet printed, so each PrintPage call continues where the previous page
        ' stopped.
        Dim currentRowIndex As Integer = 0

        AddHandler reportDocument.BeginPrint,
        Sub(senderObject As Object, printEvent As Printing.PrintEventArgs)
            ' Reset at the start of every print job, so a second Print on the same document starts
            ' again from the first row instead of printing nothing.
            currentRowIndex = 0
        End Sub

        AddHandler reportDocument.PrintPage,
        Sub(senderObject As Object, printEvent As PrintPageEventArgs)

            Dim graphicsObject As Graphics = printEvent.Graphics

            Dim pageRect As Rectangle = printEvent.PageBounds
            Dim marginBounds As Rectangle = printEvent.MarginBounds

            ' Taken on each page, so on a long job every page shows the time it was drawn.
            Dim printDate As String =
            DateTime.Now.ToString("yyyy/MM/dd  hh:mm tt", New System.Globalization.CultureInfo("ar-SA"))

            ' Fonts, brushes, pens and formats are created per page and disposed at the end of the
            ' handler, so none of these drawing objects outlive the page.
            Dim titleFont As New Font("Cairo", 16)
            Dim subTitleFont As New Font("Cairo", 10)

            Dim tableHeaderFont As New Font("Cairo", 8, FontStyle.Bold)
            Dim tableCellFont As New Font("Cairo", 8)

            Dim leftInfoFont As New Font("Cairo", 8)

            Dim tableHeaderBrush As New SolidBrush(Color.FromArgb(0, 150, 90))
            Dim rowBrush As New SolidBrush(Color.FromArgb(240, 248, 255))
            Dim borderPen As New Pen(Color.FromArgb(180, 190, 200))

            Dim stringFormatCenter As New StringFormat()
            stringFormatCenter.Alignment = StringAlignment.Center
            stringFormatCenter.LineAlignment = StringAlignment.Center

            Dim stringFormatLeft As New StringFormat()
            stringFormatLeft.Alignment = StringAlignment.Near
            stringFormatLeft.LineAlignment = StringAlignment.Center

            Dim currentY As Integer = marginBounds.Top - 7

            graphicsObject.DrawString("تقرير المعلمين",
                                  titleFont,
                                  Brushes.Black,
                                  New Rectangle(marginBounds.Left,
                              currentY,
                              marginBounds.Width,
                              24),
                                  stringFormatCenter)

            currentY += 25

            graphicsObject.DrawString("نظام واتساب",
                                  subTitleFont,
                                  Brushes.Black,
                                  New Rectangle(marginBounds.Left,
                              currentY,
                              marginBounds.Width,
                              16),
                                  stringFormatCenter)

            currentY += 20

            ' A blank or whitespace filter text is replaced by a fixed placeholder word, so the
            ' info line never shows an empty label.
            Dim infoBoxTextMobileStatus As String =
            If(String.IsNullOrWhiteSpace(mobileStatusText),
            "الكل",
            mobileStatusText)

            Dim infoBoxTextSpecialization As String =
            If(String.IsNullOrWhiteSpace(specializationText),
            "الكل",
            specializationText)

            Dim leftInfoText As String =
            "التخصص: " & infoBoxTextSpecialization &
            "    |    المعلومات المتوفرة: " & infoBoxTextMobileStatus &
            "    |    وقت التقرير: " & printDate

            Dim leftInfoRect As New Rectangle(marginBounds.Left,
                                          currentY,
                                          marginBounds.Width,
                                          18)

            graphicsObject.DrawString(leftInfoText,
                                  leftInfoFont,
                                  Brushes.Black,
                                  leftInfoRect,
                                  stringFormatLeft)

            currentY += 24

            Dim tableLeft As Integer = marginBounds.Left
            Dim tableWidth As Integer = marginBounds.Width

            ' Widths are worked out again on every page from the fill weights of the printed
            ' columns.
            Dim columnWidths As New List(Of Integer)

            Dim totalColumnWidth As Integer = 0

            Dim totalFillWeight As Single = 0

            ' A grid column's FillWeight must be greater than zero and printColumns is non-empty
            ' here, so the divisor used below is never zero.
            For Each weightColumn As DataGridViewColumn In printColumns
                totalFillWeight += weightColumn.FillWeight
            Next

            For Each columnDefinition As DataGridViewColumn In printColumns

                ' The width is the column's share of the summed FillWeight of the printed
                ' columns, scaled by tableWidth. With tableWidth 1119, FillWeight 200 and a
                ' summed weight of 1000, the column is 224 wide. The widths add up to tableWidth
                ' apart from rounding.
                Dim newWidth As Integer =
                CInt(tableWidth * columnDefinition.FillWeight / totalFillWeight)

                columnWidths.Add(newWidth)

                totalColumnWidth += newWidth

            Next

            Dim headerHeight As Integer = 30

            ' The header band is filled once across the full table width; cell borders and white
            ' header texts are drawn on top of it.
            graphicsObject.FillRectangle(tableHeaderBrush,
                                     tableLeft,
                                     currentY,
                                     tableWidth,
                                     headerHeight)

            ' Columns are laid out right to left. currentX starts at the table's right edge, and
            ' each column's width is subtracted before it is drawn, so printColumns(0) lands
            ' rightmost. With tableLeft 25, tableWidth 1119 and widths 300, 400 and 419, the cells
            ' start at 844, 444 and 25.
            Dim currentX As Integer = tableLeft + tableWidth

            For columnIndex As Integer = 0 To printColumns.Count - 1

                Dim columnDefinition As DataGridViewColumn = printColumns(columnIndex)
                Dim columnWidth As Integer = columnWidths(columnIndex)

                currentX -= columnWidth

                Dim cellRect As New Rectangle(currentX,
                                          currentY,
                                          columnWidth,
                                          headerHeight)

                graphicsObject.DrawRectangle(borderPen, cellRect)

                graphicsObject.DrawString(columnDefinition.HeaderText,
                                      tableHeaderFont,
                                      Brushes.White,
                                      cellRect,
                                      stringFormatCenter)

            Next

            currentY += headerHeight

            Dim rowHeight As Integer = 26
            ' Rows stop 40 units above the bottom margin, which leaves a free strip below the
            ' table.
            Dim bottomPrintableY As Integer = marginBounds.Bottom - 40

            While currentRowIndex < dgv.Rows.Count

                Dim row As DataGridViewRow = dgv.Rows(currentRowIndex)

                ' Hidden and new rows are stepped over before the fit test, so they never use
                ' space and never force a page break.
                If row.IsNewRow OrElse Not row.Visible Then
                    currentRowIndex += 1
                    Continue While
                End If

                ' When the next row does not fit, HasMorePages asks for another PrintPage call,
                ' and currentRowIndex stays on this row so it opens the next page. When the loop
                ' runs out of rows instead, HasMorePages stays False and the job ends.
                If currentY + rowHeight > bottomPrintableY Then
                    printEvent.HasMorePages = True
                    Exit While
                End If

                ' Striping follows the grid index, not the count of printed rows, so hidden rows
                ' shift the pattern: with row 1 hidden, rows 0 and 2 both print white.
                If currentRowIndex Mod 2 = 0 Then
                    rowBrush.Color = Color.FromArgb(255, 255, 255)
                Else
                    rowBrush.Color = Color.FromArgb(240, 248, 255)
                End If

                ' The row background is filled first so the cell borders and text drawn after it
                ' stay visible.
                graphicsObject.FillRectangle(rowBrush,
                                             tableLeft,
                                             currentY,
                                             tableWidth,
                                             rowHeight)

                currentX = tableLeft + tableWidth

                For columnIndex As Integer = 0 To printColumns.Count - 1

                    Dim columnDefinition As DataGridViewColumn = printColumns(columnIndex)
                    Dim columnWidth As Integer = columnWidths(columnIndex)

                    currentX -= columnWidth

                    Dim cellRect As New Rectangle(currentX,
                              currentY,
                              columnWidth,
                              rowHeight)

                    graphicsObject.DrawRectangle(borderPen, cellRect)

                    ' The cell text comes from the helper, looked up by column name, rather than
                    ' straight from the cell's value.
                    Dim cellValue As String = GetTeachersReportExportCellValue(row,
                                                            columnDefinition.Name)

                    graphicsObject.DrawString(cellValue,
                                      tableCellFont,
                                      Brushes.Black,
                                      cellRect,
                                      stringFormatCenter)

                Next

                currentY += rowHeight
                currentRowIndex += 1

            End While

            titleFont.Dispose()
            subTitleFont.Dispose()
            tableHeaderFont.Dispose()
            tableCellFont.Dispose()
            leftInfoFont.Dispose()

            tableHeaderBrush.Dispose()
            rowBrush.Dispose()
            borderPen.Dispose()

            stringFormatCenter.Dispose()
            stringFormatLeft.Dispose()

        End Sub

        ' An Exit Sub inside this Try still runs the Finally block, so the document is disposed on
        ' every path, including a missing PDF printer or a cancelled dialog.
        Try

            If exportToPdf Then

                Dim pdfPrinterName As String = "Microsoft Print to PDF"

                Dim pdfPrinterFound As Boolean = False

                ' Looks for the PDF printer by name among the installed printers, ignoring case.
                ' Without that printer the file route cannot run, so the method warns and stops.
                For Each installedPrinterName As String In Drawing.Printing.PrinterSettings.InstalledPrinters

                    If String.Equals(installedPrinterName,
                                     pdfPrinterName,
                                     StringComparison.OrdinalIgnoreCase) Then

                        pdfPrinterFound = True
                        Exit For

                    End If

                Next

                If Not pdfPrinterFound Then
                    AppMsg.Warning("طابعة Microsoft Print to PDF غير مثبتة على الجهاز.")
                    Exit Sub
                End If

                Using saveDialog As New SaveFileDialog()

                    saveDialog.Title = "حفظ تقرير المعلمين PDF"
                    saveDialog.Filter = "PDF (*.pdf)|*.pdf"
                    saveDialog.DefaultExt = "pdf"
                    saveDialog.AddExtension = True
                    ' The suggested name carries a 24-hour timestamp down to the second, so
                    ' repeated exports propose different names.
                    saveDialog.FileName = "تقرير_المعلمين_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".pdf"

                    If saveDialog.ShowDialog(Me) <> DialogResult.OK Then
                        Exit Sub
                    End If

                    ' PrinterName is set before PaperSizes is read, so the paper list below is the
                    ' PDF printer's own list.
                    reportDocument.PrinterSettings.PrinterName = pdfPrinterName

                    ' Picks the A4 entry from that list. If the printer lists no A4, the paper
                    ' stays at the printer default.
                    For Each pageSize As Printing.PaperSize In reportDocument.PrinterSettings.PaperSizes

                        If pageSize.Kind = Printing.PaperKind.A4 Then
                            reportDocument.DefaultPageSettings.PaperSize = pageSize
                            Exit For
                        End If

                    Next

                    ' Orientation and margins are applied again after the printer and paper
                    ' change, so Print uses exactly these values.
                    reportDocument.DefaultPageSettings.Landscape = True
                    reportDocument.DefaultPageSettings.Margins = New Printing.Margins(25, 25, 25, 25)

                    ' تصدير مباشر إلى PDF بدون ظهور نافذة طباعة Windows
                    reportDocument.PrinterSettings.PrintToFile = True
                    ' The printer writes its output to the path chosen in the dialog.
                    reportDocument.PrinterSettings.PrintFileName = saveDialog.FileName
                    ' StandardPrintController prints without the progress window that the default
                    ' controller shows.
                    reportDocument.PrintController = New Printing.StandardPrintController()

                    ' Print returns only after every page has been rendered, so the success
                    ' message follows the whole job.
                    reportDocument.Print()

                    AppMsg.Success("تم حفظ تقرير المعلمين بصيغة PDF بنجاح.")

                End Using

            Else

                Using printDialogBox As New PrintDialog()

                    printDialogBox.Document = reportDocument
                    ' UseEXDialog True selects the newer style of the Windows print dialog.
                    printDialogBox.UseEXDialog = True

                    ' Printing happens only on OK. On cancel the document is never printed, and
                    ' the Finally block disposes it.
                    If printDialogBox.ShowDialog(Me) = DialogResult.OK Then
                        reportDocument.Print()
                    End If

                End Using

            End If

        Catch ex As Exception

            AppMsg.Error("تعذر تصدير تقرير المعلمين إلى PDF." & vbCrLf & ex.Message)

        Finally

            reportDocument.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Loads the active teachers for the report. ISNULL turns missing text into empty strings, so
    ''' those columns never hold DBNull, and a NULL IsActive counts as active. Rows are sorted by
    ''' full name. On any error the message is shown and the table is still returned with whatever
    ''' it holds, so callers never receive Nothing.
    ''' </summary>
    Private Function GetTeachersReportTable() As DataTable

        Dim reportTable As New DataTable

        Try

            Using connectionObject As New SqlConnection(ConnectionString)

                connectionObject.Open()

                Dim reportQuery As String =
                "SELECT TeacherID, ISNULL(NationalID, N'') AS NationalID, ISNULL(FullName, N'') AS TeacherName, ISNULL(PhoneNumber, N'') AS MobileNumber, ISNULL(Specialization, N'') AS Specialization FROM Teachers WHERE ISNULL(IsActive, 1) = 1 ORDER BY FullName"

                Using adapterObject As New SqlDataAdapter(reportQuery, connectionObject)
                    adapterObject.Fill(reportTable)
                End Using

            End Using

        Catch ex As Exception
            AppMsg.Error("تعذر تحميل تقرير المعلمين:" & vbCrLf & ex.Message)
        End Try

        Return reportTable

    End Function

    ''' <summary>
    ''' Styles the students grid for right-to-left display and fixes the order, captions and
    ''' relative widths of its five report columns. Each column is changed only if it exists, so a
    ''' table missing one of them is still formatted without error. PrintStudentsReportInternal
    ''' reads back the FillWeight values set here to size the printed columns.
    ''' </summary>
    Private Sub FormatStudentsReportGrid(dgv As DataGridView)

        If dgv Is Nothing Then
            Exit Sub
        End If

        ' اتجاه الجدول العربي
        dgv.RightToLeft = RightToLeft.Yes

        ' تعبئة الأعمدة لتغطي كامل العرض
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        ' ارتفاع رأس الجدول
        dgv.ColumnHeadersHeight = 29
        dgv.ColumnHeadersHeightSizeMode =
                DataGridViewColumnHeadersHeightSizeMode.DisableResizing

        ' خط رأس الجدول
        dgv.ColumnHeadersDefaultCellStyle.Font =
                New Font("Cairo", 8.25!, FontStyle.Bold)

        dgv.ColumnHeadersDefaultCellStyle.Alignment =
                DataGridViewContentAlignment.MiddleCenter

        ' خط صفوف الجدول
        dgv.DefaultCellStyle.Font =
                New Font("Cairo", 8.25!, FontStyle.Regular)

        dgv.DefaultCellStyle.Alignment =
                DataGridViewContentAlignment.MiddleCenter

        ' ارتفاع الصفوف مضبوط
        dgv.RowTemplate.Height = 26

        ' RowTemplate only affects rows added later, so rows already in the grid are set to 26 one
        ' by one.
        For Each row As DataGridViewRow In dgv.Rows

            If Not row.IsNewRow Then
                row.Height = 26
            End If

        Next

        ' إخفاء العمود الخفي
        If dgv.Columns.Contains("ContactID") Then
            ' ContactID is also missing from the export column list, so it never reaches print,
            ' Excel or PDF.
            dgv.Columns("ContactID").Visible = False
        End If

        ' رقم الهوية
        If dgv.Columns.Contains("NationalID") Then

            Dim nationalIDColumn As DataGridViewColumn = dgv.Columns("NationalID")

            nationalIDColumn.HeaderText = "رقم الهوية"
            ' In a right-to-left grid, DisplayIndex 0 to 4 puts the national ID rightmost and the
            ' phone leftmost. That is the same order GetStudentsReportExportColumns returns and
            ' the print loop draws from the right, so paper matches the screen.
            nationalIDColumn.DisplayIndex = 0
            nationalIDColumn.FillWeight = 90
            nationalIDColumn.MinimumWidth = 115
            nationalIDColumn.DefaultCellStyle.Alignment =
                    DataGridViewContentAlignment.MiddleCenter

        End If

        ' اسم الطالب
        If dgv.Columns.Contains("StudentName") Then

            Dim studentNameColumn As DataGridViewColumn = dgv.Columns("StudentName")

            studentNameColumn.HeaderText = "اسم الطالب"
            studentNameColumn.DisplayIndex = 1
            ' In Fill mode, widths are shared out by FillWeight. The five weights sum to 575, so
            ' on a landscape A4 table 1119 wide this column prints at 1119 × 200 / 575 ≈ 389, and
            ' MinimumWidth keeps it at least 220 on screen.
            studentNameColumn.FillWeight = 200
            studentNameColumn.MinimumWidth = 220
            studentNameColumn.DefaultCellStyle.Alignment =
                    DataGridViewContentAlignment.MiddleCenter

        End If

        ' الصف
        If dgv.Columns.Contains("GradeName") Then

            Dim gradeColumn As DataGridViewColumn = dgv.Columns("GradeName")

            gradeColumn.HeaderText = "الصف"
            gradeColumn.DisplayIndex = 2
            gradeColumn.FillWeight = 90
            gradeColumn.MinimumWidth = 105

        End If

        ' الفصل
        If dgv.Columns.Contains("ClassName") Then

            Dim classColumn As DataGridViewColumn = dgv.Columns("ClassName")

            classColumn.HeaderText = "الفصل"
            classColumn.DisplayIndex = 3
            classColumn.FillWeight = 90
            classColumn.MinimumWidth = 105

        End If

        ' جوال ولي الأمر
        If dgv.Columns.Contains("MobileNumber") Then

            Dim phoneColumn As DataGridViewColumn = dgv.Columns("MobileNumber")

            phoneColumn.HeaderText = "جوال ولي الأمر"
            phoneColumn.DisplayIndex = 4
            phoneColumn.FillWeight = 105
            phoneColumn.MinimumWidth = 135

        End If

    End Sub

    ''' <summary>
    ''' Returns the students report columns in a fixed order, keeping only those that exist in the
    ''' grid and are visible. A Nothing grid gives an empty list, which every caller here treats as
    ''' nothing to export.
    ''' </summary>
    Private Function GetStudentsReportExportColumns(dgv As DataGridView) As List(Of DataGridViewColumn)

        Dim selectedColumns As New List(Of DataGridViewColumn)

        If dgv Is Nothing Then
            Return selectedColumns
        End If

        Dim requiredColumnNames() As String = {
        "NationalID",
        "StudentName",
        "GradeName",
        "ClassName",
        "MobileNumber"
    }

        For Each columnName As String In requiredColumnNames

            If dgv.Columns.Contains(columnName) Then

                Dim columnObject As DataGridViewColumn =
                dgv.Columns(columnName)

                If columnObject.Visible Then
                    selectedColumns.Add(columnObject)
                End If

            End If

        Next

        Return selectedColumns

    End Function

    ''' <summary>
    ''' Builds the info line for the printed students page: the grade and class, trimmed, or a
    ''' placeholder word when blank, followed by the current time formatted with the ar-SA culture.
    ''' The Excel and PDF exports use GetStudentsReportCenterInfo instead.
    ''' </summary>
    Private Function GetStudentsReportFilterText(gradeText As String, classText As String) As String

        Dim gradeInfo As String =
        If(String.IsNullOrWhiteSpace(gradeText), "الكل", gradeText.Trim())

        Dim classInfo As String =
        If(String.IsNullOrWhiteSpace(classText), "الكل", classText.Trim())

        Dim printDate As String =
        DateTime.Now.ToString("yyyy/MM/dd  hh:mm tt",
                          New System.Globalization.CultureInfo("ar-SA"))

        Dim leftInfoText As String =
        "الصف: " & gradeInfo &
        "    |    الفصل: " & classInfo &
        "    |    وقت التقرير: " & printDate

        Return leftInfoText

    End Function

    ''' <summary>
    ''' Saves the visible students rows to an .xlsx file the user chooses. The steps run in this
    ''' order: check the rows, ask for the path, show the wait form, pick the columns, build the
    ''' workbook at the final path, then insert the logo into that same file. The logo file is
    ''' temporary and is deleted in Finally whether the export succeeded or not.
    ''' </summary>
    Private Sub ExportStudentsReportToExcel(dgv As DataGridView, gradeText As String, classText As String)

        If dgv Is Nothing Then
            AppMsg.Warning("لا توجد بيانات لتصديرها.")
            Exit Sub
        End If

        Dim visibleRowsCount As Integer = 0

        For Each row As DataGridViewRow In dgv.Rows

            If Not row.IsNewRow AndAlso row.Visible Then
                visibleRowsCount += 1
            End If

        Next

        If visibleRowsCount = 0 Then
            AppMsg.Warning("لا توجد نتائج ظاهرة لتصديرها.")
            Exit Sub
        End If

        Using saveDialog As New SaveFileDialog()

            saveDialog.Title = "تصدير تقرير الطلاب إلى Excel"
            saveDialog.Filter = "Excel Workbook (*.xlsx)|*.xlsx"
            saveDialog.DefaultExt = "xlsx"
            saveDialog.AddExtension = True
            saveDialog.FileName = "تقرير_الطلاب_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".xlsx"

            If saveDialog.ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If

            Dim waitForm As FrmPleaseWait = Nothing
            Dim logoFilePath As String = ""

            Try

                waitForm = FrmPleaseWait.ShowWait(Me, "جاري تصدير تقرير الطلاب إلى Excel...", "فضلاً انتظر")
                ' DoEvents lets the wait form paint before the blocking workbook build runs on the
                ' UI thread.
                Application.DoEvents()

                Dim exportColumns As List(Of DataGridViewColumn) =
                GetStudentsReportExportColumns(dgv)

                ' The wait form is closed before the warning so the message is not hidden behind
                ' it. The Exit Sub still runs Finally, which finds no logo path to delete.
                If exportColumns.Count = 0 Then
                    FrmPleaseWait.CloseWait(waitForm)
                    waitForm = Nothing

                    AppMsg.Warning("لا توجد أعمدة متاحة للتصدير.")
                    Exit Sub
                End If

                CreateSimpleSchoolReportWorkbook(
                dgv,
                exportColumns,
                "تقرير الطلاب",
                "تقرير الطلاب",
                GetStudentsReportCenterInfo(gradeText, classText),
                saveDialog.FileName,
                False
            )

                ' If the logo helper returns an empty path or a file that does not exist, the logo
                ' step is skipped and the workbook is kept without it. The insert step receives
                ' the column count of the exported table.
                logoFilePath = SaveAttendanceMoeLogoToTempFile()

                If logoFilePath <> "" AndAlso File.Exists(logoFilePath) Then
                    AddAttendanceLogoToExcelFile(
                    saveDialog.FileName,
                    logoFilePath,
                    exportColumns.Count
                )
                End If

                ' Closed before the confirm prompt so the prompt does not sit under the wait form.
                FrmPleaseWait.CloseWait(waitForm)
                waitForm = Nothing

                If AppMsg.Confirm("تم تصدير تقرير الطلاب إلى Excel بنجاح." & vbCrLf & vbCrLf &
               "هل تريد فتح ملف Excel الآن؟") = DialogResult.Yes Then

                    ' The saved file's path is handed to Process.Start only when the user answers
                    ' Yes.
                    Process.Start(saveDialog.FileName)

                End If

            Catch ex As Exception

                FrmPleaseWait.CloseWait(waitForm)
                waitForm = Nothing

                AppMsg.Error("تعذر تصدير تقرير الطلاب إلى Excel:" & vbCrLf & ex.Message)

            Finally

                ' Errors while deleting the temporary logo are swallowed, so cleanup cannot
                ' replace the outcome already reported to the user.
                Try

                    If logoFilePath <> "" AndAlso File.Exists(logoFilePath) Then
                        File.Delete(logoFilePath)
                    End If

                Catch
                End Try

            End Try

        End Using

    End Sub

    ''' <summary>
    ''' Produces the students PDF in three steps: build the same workbook as the Excel export into a
    ''' temporary .xlsx, add the logo, then convert that file to PDF at the chosen path. Both
    ''' temporary files are removed in Finally on every path after the dialog.
    ''' </summary>
    Private Sub ExportStudentsReportToPdf(dgv As DataGridView, gradeText As String, classText As String)

        If dgv Is Nothing Then
            AppMsg.Warning("لا توجد بيانات لتصديرها.")
            Exit Sub
        End If

        Dim visibleRowsCount As Integer = 0

        For Each row As DataGridViewRow In dgv.Rows

            If Not row.IsNewRow AndAlso row.Visible Then
                visibleRowsCount += 1
            End If

        Next

        If visibleRowsCount = 0 Then
            AppMsg.Warning("لا توجد نتائج ظاهرة لتصديرها.")
            Exit Sub
        End If

        Using saveDialog As New SaveFileDialog()

            saveDialog.Title = "حفظ تقرير الطلاب PDF"
            saveDialog.Filter = "PDF (*.pdf)|*.pdf"
            saveDialog.DefaultExt = "pdf"
            saveDialog.AddExtension = True
            saveDialog.FileName = "تقرير_الطلاب_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".pdf"

            If saveDialog.ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If

            Dim waitForm As FrmPleaseWait = Nothing
            Dim tempExcelFile As String = ""
            Dim logoFilePath As String = ""

            Try

                waitForm = FrmPleaseWait.ShowWait(Me, "جاري تصدير تقرير الطلاب إلى PDF...", "فضلاً انتظر")
                Application.DoEvents()

                Dim exportColumns As List(Of DataGridViewColumn) =
                GetStudentsReportExportColumns(dgv)

                If exportColumns.Count = 0 Then
                    ' Throwing here sends the empty-columns case through the shared Catch, which
                    ' closes the wait form and shows the message.
                    Throw New Exception("لا توجد أعمدة متاحة للتصدير.")
                End If

                ' A GUID in N format adds 32 hex digits without hyphens, so repeated or
                ' overlapping exports get distinct temporary names.
                tempExcelFile = Path.Combine(Path.GetTempPath(),
                                         "DRAVOVO_Students_" &
                                         Guid.NewGuid().ToString("N") &
                                         ".xlsx")

                CreateSimpleSchoolReportWorkbook(
                dgv,
                exportColumns,
                "تقرير الطلاب",
                "تقرير الطلاب",
                GetStudentsReportCenterInfo(gradeText, classText),
                tempExcelFile,
                False
            )

                logoFilePath = SaveAttendanceMoeLogoToTempFile()

                If logoFilePath <> "" AndAlso File.Exists(logoFilePath) Then
                    AddAttendanceLogoToExcelFile(
                    tempExcelFile,
                    logoFilePath,
                    exportColumns.Count
                )
                End If

                ' The conversion reads the finished temporary workbook, so it must run after the
                ' logo has been added.
                ExportAttendanceExcelToPdf(
                tempExcelFile,
                saveDialog.FileName
            )

                FrmPleaseWait.CloseWait(waitForm)
                waitForm = Nothing

                If AppMsg.Confirm("تم تصدير تقرير الطلاب إلى PDF بنجاح." & vbCrLf & vbCrLf &
               "هل تريد فتح ملف PDF الآن؟") = DialogResult.Yes Then

                    Process.Start(saveDialog.FileName)

                End If

            Catch ex As Exception

                FrmPleaseWait.CloseWait(waitForm)
                waitForm = Nothing

                AppMsg.Error("تعذر تصدير تقرير الطلاب إلى PDF:" & vbCrLf & ex.Message)

            Finally

                ' Each deletion has its own Try, so a failure to remove the workbook does not stop
                ' the logo file from being removed.
                Try

                    If tempExcelFile <> "" AndAlso File.Exists(tempExcelFile) Then
                        File.Delete(tempExcelFile)
                    End If

                Catch
                End Try

                Try

                    If logoFilePath <> "" AndAlso File.Exists(logoFilePath) Then
                        File.Delete(logoFilePath)
                    End If

                Catch
                End Try

            End Try

        End Using

    End Sub

    ''' <summary>
    ''' Works like the teachers print and PDF routine, with three differences: it uses the students
    ''' columns, takes the info line from GetStudentsReportFilterText, and reads cell text from the
    ''' cell at each column's Index.
    ''' </summary>
    Private Sub PrintStudentsReportInternal(dgv As DataGridView, gradeText As String, classText As String, exportToPdf As Boolean)

        If dgv Is Nothing Then
            AppMsg.Warning("لا توجد بيانات للطباعة.")
            Exit Sub
        End If

        Dim visibleRowsCount As Integer = 0

        For Each row As DataGridViewRow In dgv.Rows

            If Not row.IsNewRow AndAlso row.Visible Then
                visibleRowsCount += 1
            End If

        Next

        If visibleRowsCount = 0 Then
            AppMsg.Warning("لا توجد نتائج ظاهرة للطباعة.")
            Exit Sub
        End If

        Dim printColumns As List(Of DataGridViewColumn) =
        GetStudentsReportExportColumns(dgv)

        If printColumns.Count = 0 Then
            AppMsg.Warning("لا توجد أعمدة متاحة للطباعة.")
            Exit Sub
        End If

        Dim reportDocument As New PrintDocument()

        reportDocument.DefaultPageSettings.Landscape = True
        reportDocument.DefaultPageSettings.Margins = New Margins(25, 25, 25, 25)
        reportDocument.OriginAtMargins = False
        reportDocument.DocumentName = "تقرير الطلاب"

        ' As in the teachers routine, both handlers share this index, and BeginPrint resets it so
        ' each job starts at the first row.
        Dim currentRowIndex As Integer = 0

        AddHandler reportDocument.BeginPrint,
        Sub(senderObject As Object, printEvent As Printing.PrintEventArgs)
            currentRowIndex = 0
        End Sub

        AddHandler reportDocument.PrintPage,
        Sub(senderObject As Object, printEvent As Printing.PrintPageEventArgs)

            Dim graphicsObject As Graphics = printEvent.Graphics

            Dim pageRect As Rectangle = printEvent.PageBounds
            Dim marginBounds As Rectangle = printEvent.MarginBounds

            Dim printDate As String =
            DateTime.Now.ToString("yyyy/MM/dd  hh:mm tt", New System.Globalization.CultureInfo("ar-SA"))

            Dim titleFont As New Font("Cairo", 16)
            Dim subTitleFont As New Font("Cairo", 10)

            Dim tableHeaderFont As New Font("Cairo", 8, FontStyle.Bold)
            Dim tableCellFont As New Font("Cairo", 8)

            Dim leftInfoFont As New Font("Cairo", 8)

            Dim tableHeaderBrush As New SolidBrush(Color.FromArgb(0, 150, 90))
            Dim rowBrush As New SolidBrush(Color.FromArgb(240, 248, 255))
            Dim borderPen As New Pen(Color.FromArgb(180, 190, 200))

            Dim stringFormatCenter As New StringFormat()
            stringFormatCenter.Alignment = StringAlignment.Center
            stringFormatCenter.LineAlignment = StringAlignment.Center

            Dim stringFormatLeft As New StringFormat()
            stringFormatLeft.Alignment = StringAlignment.Near
            stringFormatLeft.LineAlignment = StringAlignment.Center

            Dim currentY As Integer = marginBounds.Top - 7

            graphicsObject.DrawString("تقرير الطلاب",
                                  titleFont,
                                  Brushes.Black,
                                  New Rectangle(marginBounds.Left,
                              currentY,
                              marginBounds.Width,
                              24),
                                  stringFormatCenter)

            currentY += 25

            graphicsObject.DrawString("نظام واتساب",
                                  subTitleFont,
                                  Brushes.Black,
                                  New Rectangle(marginBounds.Left,
                              currentY,
                              marginBounds.Width,
                              16),
                                  stringFormatCenter)

            currentY += 20

            ' The helper supplies the grade, the class and the time, with placeholders when the
            ' filters are blank.
            Dim leftInfoText As String =
            GetStudentsReportFilterText(gradeText, classText)

            Dim leftInfoRect As New Rectangle(marginBounds.Left,
                                          currentY,
                                          marginBounds.Width,
                                          18)

            graphicsObject.DrawString(leftInfoText,
                                  leftInfoFont,
                                  Brushes.Black,
                                  leftInfoRect,
                                  stringFormatLeft)

            currentY += 24

            Dim tableLeft As Integer = marginBounds.Left
            Dim tableWidth As Integer = marginBounds.Width

            Dim columnWidths As New List(Of Integer)

            Dim totalColumnWidth As Integer = 0

            Dim totalFillWeight As Single = 0

            ' With the weights from FormatStudentsReportGrid the sum is 575, so a column with
            ' weight 90 gets 1119 × 90 / 575 ≈ 175 of a 1119 wide table.
            For Each weightColumn As DataGridViewColumn In printColumns
                totalFillWeight += weightColumn.FillWeight
            Next

            For Each columnDefinition As DataGridViewColumn In printColumns

                Dim newWidth As Integer =
                CInt(tableWidth * columnDefinition.FillWeight / totalFillWeight)

                columnWidths.Add(newWidth)

                totalColumnWidth += newWidth

            Next

            Dim headerHeight As Integer = 30

            graphicsObject.FillRectangle(tableHeaderBrush,
                                     tableLeft,
                                     currentY,
                                     tableWidth,
                                     headerHeight)

            Dim currentX As Integer = tableLeft + tableWidth

            For columnIndex As Integer = 0 To printColumns.Count - 1

                Dim columnDefinition As DataGridViewColumn = printColumns(columnIndex)
                Dim columnWidth As Integer = columnWidths(columnIndex)

                currentX -= columnWidth

                Dim cellRect As New Rectangle(currentX,
                                          currentY,
                                          columnWidth,
                                          headerHeight)

                graphicsObject.DrawRectangle(borderPen, cellRect)

                graphicsObject.DrawString(columnDefinition.HeaderText,
                                      tableHeaderFont,
                                      Brushes.White,
                                      cellRect,
                                      stringFormatCenter)

            Next

            currentY += headerHeight

            Dim rowHeight As Integer = 26
            Dim bottomPrintableY As Integer = marginBounds.Bottom - 40

            While currentRowIndex < dgv.Rows.Count

                Dim row As DataGridViewRow = dgv.Rows(currentRowIndex)

                If row.IsNewRow OrElse Not row.Visible Then
                    currentRowIndex += 1
                    Continue While
                End If

                ' A row that does not fit leaves currentRowIndex in place, and that row becomes
                ' the first row of the next page.
                If currentY + rowHeight > bottomPrintableY Then
                    printEvent.HasMorePages = True
                    Exit While
                End If

                If currentRowIndex Mod 2 = 0 Then
                    rowBrush.Color = Color.FromArgb(255, 255, 255)
                Else
                    rowBrush.Color = Color.FromArgb(240, 248, 255)
                End If

                graphicsObject.FillRectangle(rowBrush,
                                             tableLeft,
                                             currentY,
                                             tableWidth,
                                             rowHeight)

                currentX = tableLeft + tableWidth

                For columnIndex As Integer = 0 To printColumns.Count - 1

                    Dim columnDefinition As DataGridViewColumn = printColumns(columnIndex)
                    Dim columnWidth As Integer = columnWidths(columnIndex)

                    currentX -= columnWidth

                    Dim cellRect As New Rectangle(currentX,
                              currentY,
                              columnWidth,
                              rowHeight)

                    graphicsObject.DrawRectangle(borderPen, cellRect)

                    ' The cell is taken by the column's grid Index, so it matches the column
                    ' object from printColumns whatever its DisplayIndex is.
                    Dim cellValue As String = GetTableCellDisplayValue(row.Cells(columnDefinition.Index))

                    graphicsObject.DrawString(cellValue,
                                      tableCellFont,
                                      Brushes.Black,
                                      cellRect,
                                      stringFormatCenter)

                Next

                currentY += rowHeight
                currentRowIndex += 1

            End While

            titleFont.Dispose()
            subTitleFont.Dispose()
            tableHeaderFont.Dispose()
            tableCellFont.Dispose()
            leftInfoFont.Dispose()

            tableHeaderBrush.Dispose()
            rowBrush.Dispose()
            borderPen.Dispose()

            stringFormatCenter.Dispose()
            stringFormatLeft.Dispose()

        End Sub

        Try

            If exportToPdf Then

                Dim pdfPrinterName As String = "Microsoft Print to PDF"

                Dim pdfPrinterFound As Boolean = False

                For Each installedPrinterName As String In Drawing.Printing.PrinterSettings.InstalledPrinters

                    If String.Equals(installedPrinterName,
                                     pdfPrinterName,
                                     StringComparison.OrdinalIgnoreCase) Then

                        pdfPrinterFound = True
                        Exit For

                    End If

                Next

                If Not pdfPrinterFound Then
                    AppMsg.Warning("طابعة Microsoft Print to PDF غير مثبتة على الجهاز.")
                    Exit Sub
                End If

                Using saveDialog As New SaveFileDialog()

                    saveDialog.Title = "حفظ تقرير الطلاب PDF"
                    saveDialog.Filter = "PDF (*.pdf)|*.pdf"
                    saveDialog.DefaultExt = "pdf"
                    saveDialog.AddExtension = True
                    saveDialog.FileName = "تقرير_الطلاب_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".pdf"

                    If saveDialog.ShowDialog(Me) <> DialogResult.OK Then
                        Exit Sub
                    End If

                    ' The PDF printer is selected first, so the A4 search below runs over that
                    ' printer's paper sizes.
                    reportDocument.PrinterSettings.PrinterName = pdfPrinterName

                    For Each pageSize As Printing.PaperSize In reportDocument.PrinterSettings.PaperSizes

                        If pageSize.Kind = Printing.PaperKind.A4 Then
                            reportDocument.DefaultPageSettings.PaperSize = pageSize
                            Exit For
                        End If

                    Next

                    reportDocument.DefaultPageSettings.Landscape = True
                    reportDocument.DefaultPageSettings.Margins = New Printing.Margins(25, 25, 25, 25)

                    ' تصدير مباشر إلى PDF بدون ظهور نافذة طباعة Windows
                    reportDocument.PrinterSettings.PrintToFile = True
                    reportDocument.PrinterSettings.PrintFileName = saveDialog.FileName
                    reportDocument.PrintController = New Printing.StandardPrintController()

                    reportDocument.Print()

                    AppMsg.Success("تم حفظ تقرير الطلاب بصيغة PDF بنجاح.")

                End Using

            Else

                Using printDialogBox As New PrintDialog()

                    printDialogBox.Document = reportDocument
                    printDialogBox.UseEXDialog = True

                    If printDialogBox.ShowDialog(Me) = DialogResult.OK Then
                        reportDocument.Print()
                    End If

                End Using

            End If

        Catch ex As Exception

            AppMsg.Error("تعذر تصدير تقرير الطلاب إلى PDF." & vbCrLf & ex.Message)

        Finally

            reportDocument.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Loads the active contacts for the students report. The aliases StudentName and MobileNumber
    ''' match the names that FormatStudentsReportGrid and GetStudentsReportExportColumns look for,
    ''' and ContactID stays as the hidden key column. Rows are sorted by grade, class, then name. On
    ''' an error the message is shown and the table is still returned.
    ''' </summary>
    Private Function GetStudentsReportTable() As DataTable

        Dim reportTable As New DataTable

        Try

            Using connectionObject As New SqlConnection(ConnectionString)

                connectionObject.Open()

                Dim reportQuery As String =
                "SELECT ContactID, ISNULL(FullName, N'') AS StudentName, ISNULL(NationalID, N'') AS NationalID, ISNULL(GradeName, N'') AS GradeName, ISNULL(ClassName, N'') AS ClassName, ISNULL(PhoneNumber, N'') AS MobileNumber FROM WhatsAppContacts WHERE ISNULL(IsActive, 1) = 1 ORDER BY GradeName, ClassName, FullName"

                Using adapterObject As New SqlDataAdapter(reportQuery, connectionObject)
                    adapterObject.Fill(reportTable)
                End Using

            End Using

        Catch ex As Exception
            AppMsg.Error("تعذر تحميل تقرير الطلاب:" & vbCrLf & ex.Message)
        End Try

        Return reportTable

    End Function

    ''' <summary>
    ''' Builds a coloured right-to-left label that shows the title above the value on two lines.
    ''' AutoSize is off, so the caller must give it a size and a location.
    ''' </summary>
    Private Function CreateReportStatLabel(controlName As String, titleText As String, valueText As String, backColorValue As Color) As Label

        Dim statLabel As New Label()

        statLabel.Name = controlName
        statLabel.Text = titleText & vbCrLf & valueText
        statLabel.BackColor = backColorValue
        statLabel.ForeColor = Color.White
        statLabel.Font = New Font("Cairo", 8.5!, FontStyle.Bold)
        statLabel.TextAlign = ContentAlignment.MiddleCenter
        statLabel.RightToLeft = RightToLeft.Yes
        statLabel.AutoSize = False

        Return statLabel

    End Function

    ''' <summary>
    ''' Shows the import section: three tiles of equal size side by side, starting from the right
    ''' edge, plus a back button at the bottom left.
    ''' </summary>
    Private Sub ShowImportTiles()

        Dim page = CreatePageContainer(
        "استيراد البيانات",
        "استيراد الطلاب والمعلمين وتسجيل بيانات المدرسة"
    )

        ' Layout is suspended while the controls are added and resumed at the end, so the page is
        ' laid out once.
        page.SuspendLayout()

        Dim tileWidth As Integer = GetResponsiveSectionTileWidth(page)
        Dim tileHeight As Integer = 145

        Dim tileGap As Integer = 22

        Dim topPosition As Integer = 155

        Dim rightMargin As Integer = 35
        ' The tiles run right to left, each placed one tile width plus a 22 gap left of the
        ' previous one. With page width 1000 and tile width 280, they start at 685, 383 and 81. On
        ' a page narrower than three tiles, two gaps and the 35 margin, the left tile starts at a
        ' negative x.
        Dim rightPosition As Integer = page.Width - rightMargin - tileWidth

        Dim middlePosition As Integer = rightPosition - tileWidth - tileGap

        Dim leftPosition As Integer = middlePosition - tileWidth - tileGap

        Dim importStudentsTile = CreateSectionTile(
        "",
        "استيراد الطلاب",
        "الطلاب وأولياء الأمور من Excel",
        Color.FromArgb(0, 150, 90),
        "IMPORT_STUDENTS"
    )

        Dim importTeachersTile = CreateSectionTile(
        "",
        "استيراد المعلمين",
        "أسماء المعلمين وبياناتهم من Excel",
        Color.FromArgb(0, 130, 170),
        "IMPORT_TEACHERS"
    )

        Dim syncTile = CreateSectionTile(
        "",
        "المزامنة",
        "مزامنة بيانات الطلاب مع تطبيق ولي الأمر",
        Color.FromArgb(0, 150, 90),
        "IMPORT_SYNC"
    )

        importStudentsTile.Size = New Size(tileWidth, tileHeight)
        importTeachersTile.Size = New Size(tileWidth, tileHeight)
        syncTile.Size = New Size(tileWidth, tileHeight)

        importStudentsTile.Location = New Point(rightPosition, topPosition)
        importTeachersTile.Location = New Point(middlePosition, topPosition)
        syncTile.Location = New Point(leftPosition, topPosition)

        ' Anchoring to Top and Right keeps each tile at its distance from the right edge when the
        ' page is resized, so the row stays aligned to the right.
        importStudentsTile.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        importTeachersTile.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        syncTile.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        page.Controls.Add(importStudentsTile)
        page.Controls.Add(importTeachersTile)
        page.Controls.Add(syncTile)

        Dim backButton = CreateStandardScreenBackButton("btnBackImportTiles")
        backButton.Left = 35
        ' Placed 60 above the page bottom and anchored to Bottom and Left, so it follows the
        ' bottom-left corner on resize.
        backButton.Top = page.Height - 60
        backButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left

        AddHandler backButton.Click,
        Sub()
            btnBackToDashboard_Click()
        End Sub

        page.Controls.Add(backButton)
        ' Brought to the front so it sits above the tiles in z-order.
        backButton.BringToFront()

        page.ResumeLayout()

    End Sub

End Class
