' Builds the message-log report outputs: it converts an Excel workbook to PDF through late-bound
' Excel automation, and it draws the log grid page by page for printing. A set of helpers supplies
' report data, including the visible row count, the newest school record, Hijri-formatted dates
' and a temporary copy of the logo image. PreparePdfColumns must fill the shared
' printVisibleColumns list before PrintLogsPage runs. PrintLogsPage keeps its position in the
' shared printRowIndex field, so each page resumes where the previous one stopped.
' GetPdfHeaderText and GetPdfCellValueByName turn column names and raw cell values into the text
' that is printed.
Imports System.Data.SqlClient

Partial Public Class FrmMessageLogs
    Inherits System.Windows.Forms.Form

#Region "Excel to PDF Export"

    ''' <summary>
    ''' تحويل ملف Excel إلى PDF بتنسيق رسمي منسق.
    ''' </summary>
    Private Sub ExportMessageLogsExcelToPdf(excelFile As String, pdfFile As String)
        ' The three objects are declared outside the Try so the Finally block can close the
        ' workbook and quit Excel even when opening, page setup or export fails partway.
        Dim excelApp As Object = Nothing
        Dim excelWorkbook As Object = Nothing
        Dim excelSheet As Object = Nothing

        Try
            excelApp = CreateObject("Excel.Application")
            excelApp.Visible = False
            ' Hiding the application and turning off alerts keeps Excel from showing windows or
            ' prompts that would block an unattended conversion.
            excelApp.DisplayAlerts = False

            excelWorkbook = excelApp.Workbooks.Open(excelFile)
            excelSheet = excelWorkbook.Worksheets(1)

            excelSheet.PageSetup.Orientation = 2
            excelSheet.PageSetup.PaperSize = 9
            ' Zoom must be turned off for the FitToPages settings to take effect; the sheet is
            ' then scaled to one page wide, with as many pages down as the data needs.
            excelSheet.PageSetup.Zoom = False
            excelSheet.PageSetup.FitToPagesWide = 1
            excelSheet.PageSetup.FitToPagesTall = False

            excelSheet.ExportAsFixedFormat(0, pdfFile, 0, True, False)
        Finally
            If excelWorkbook IsNot Nothing Then
                Try
                    ' Closing with False discards changes, so the page-setup edits are never saved
                    ' back to the source Excel file. Errors here are swallowed so that Quit still
                    ' runs.
                    excelWorkbook.Close(False)
                Catch
                End Try
            End If

            If excelApp IsNot Nothing Then
                Try
                    excelApp.Quit()
                Catch
                End Try
            End If

            excelSheet = Nothing
            excelWorkbook = Nothing
            excelApp = Nothing

            ' Collecting and waiting for finalizers releases the runtime wrappers around the
            ' late-bound COM objects, after they were set to Nothing, so the Excel process is not
            ' held open by lingering references.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

#End Region

#Region "Message Report Helpers"

    ''' <summary>
    ''' Counts only rows a user can see: the placeholder new row and hidden (filtered) rows are
    ''' excluded, and a missing grid gives 0.
    ''' </summary>
    Private Function GetMessageReportActualRowCount() As Integer
        If dgvLogs Is Nothing Then Return 0

        Dim rowCount As Integer = 0
        For Each row As DataGridViewRow In dgvLogs.Rows
            If row IsNot Nothing AndAlso Not row.IsNewRow AndAlso row.Visible Then
                rowCount += 1
            End If
        Next

        Return rowCount
    End Function

    ''' <summary>
    ''' Both outputs are cleared first, so any connection, query or read failure, or an empty
    ''' SchoolInfo table, leaves them as empty strings rather than unassigned.
    ''' </summary>
    Private Sub LoadMessageReportSchoolInfo(ByRef schoolName As String, ByRef educationDept As String)
        schoolName = ""
        educationDept = ""

        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()

                ' ISNULL turns missing values into empty text, and ordering by SchoolID descending
                ' picks the most recently added school row.
                Dim sql As String = "SELECT TOP 1 ISNULL(SchoolName,N'') AS SchoolName, ISNULL(EducationDept,N'') AS EducationDept FROM SchoolInfo ORDER BY SchoolID DESC"

                Using cmd As New SqlCommand(sql, conn)
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        If reader.Read() Then
                            schoolName = Convert.ToString(reader("SchoolName")).Trim()
                            educationDept = Convert.ToString(reader("EducationDept")).Trim()
                        End If
                    End Using
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Formats a date as year/month/day in the Umm al-Qura calendar with zero padding. Dates
    ''' outside that calendar's supported range throw, and the Catch then falls back to the
    ''' Gregorian date in the same yyyy/MM/dd shape.
    ''' </summary>
    Private Function FormatMessageReportHijriDate(value As DateTime) As String
        Try
            Dim hijriCalendar As New Globalization.UmAlQuraCalendar()
            Return hijriCalendar.GetYear(value).ToString("0000") & "/" & hijriCalendar.GetMonth(value).ToString("00") & "/" & hijriCalendar.GetDayOfMonth(value).ToString("00")
        Catch
            Return value.ToString("yyyy/MM/dd")
        End Try
    End Function

    ''' <summary>
    ''' Returns a Hijri date plus a 12-hour time with ar-SA day-period designators, or a dash when
    ''' the row, grid, column or value is missing or any step throws.
    ''' </summary>
    Private Function FormatMessageReportGridDate(row As DataGridViewRow, columnName As String) As String
        Try
            If row Is Nothing OrElse dgvLogs Is Nothing OrElse Not dgvLogs.Columns.Contains(columnName) Then Return "—"

            Dim cellValue As Object = row.Cells(columnName).Value
            If cellValue Is Nothing OrElse cellValue Is DBNull.Value Then Return "—"

            Dim dateValue As DateTime
            ' A real DateTime is used directly. Other values are parsed as text, and text that
            ' will not parse is shown exactly as the grid displays it instead of being dropped.
            If TypeOf cellValue Is DateTime Then
                dateValue = DirectCast(cellValue, DateTime)
            ElseIf Not DateTime.TryParse(Convert.ToString(cellValue), dateValue) Then
                Dim displayText As String = GetGridCellDisplayText(row, columnName)
                If String.IsNullOrWhiteSpace(displayText) Then Return "—"
                Return displayText
            End If

            Return FormatMessageReportHijriDate(dateValue) & " " & dateValue.ToString("hh:mm tt", Globalization.CultureInfo.GetCultureInfo("ar-SA"))
        Catch
            Return "—"
        End Try
    End Function

    ''' <summary>
    ''' Writes the embedded logo to a fixed file name in the temp folder and returns its path, so
    ''' each call overwrites the same file. A missing resource or failed save returns an empty
    ''' string.
    ''' </summary>
    Private Function SaveMessageReportMoeLogoToTempFile() As String
        Try
            Using logo As Image = TryCast(My.Resources.ResourceManager.GetObject("MOE_Logo"), Image)
                If logo Is Nothing Then Return ""

                Dim tempFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "DRAVOVO_MessageReport_MOE.png")

                ' Copying into a new Bitmap before saving writes a fresh PNG from the resource
                ' image.
                Using logoBitmap As New Bitmap(logo)
                    logoBitmap.Save(tempFile, Drawing.Imaging.ImageFormat.Png)
                End Using

                Return tempFile
            End Using
        Catch
            Return ""
        End Try
    End Function

#End Region

#Region "Export Helpers"

    ''' <summary>
    ''' Both public entry points run the same click handlers as the buttons, so callers outside the
    ''' form get identical export behaviour.
    ''' </summary>
    Public Sub ExportLogsToExcel()
        btnExportExcel_Click(Me, EventArgs.Empty)
    End Sub

    Public Sub ExportLogsToPdf()
        btnExportPdf_Click(Me, EventArgs.Empty)
    End Sub

#End Region

#Region "PDF / Print Layout"

    ''' <summary>
    ''' The list is replaced on each call and holds only the listed columns that exist in the grid,
    ''' in this order. The order sets the right-to-left print order, with PhoneNumber at the
    ''' rightmost position.
    ''' </summary>
    Private Sub PreparePdfColumns()
        printVisibleColumns = New List(Of DataGridViewColumn)

        If dgvLogs Is Nothing Then Exit Sub

        Dim columnNames() As String = {
            "PhoneNumber",
            "StudentName",
            "TemplateName",
            "SendChannel",
            "MessageStatus",
            "SentAt",
            "DeliveredAt",
            "AppReadAt",
            "MessageBody"
        }

        For Each columnName As String In columnNames
            If dgvLogs.Columns.Contains(columnName) Then
                printVisibleColumns.Add(dgvLogs.Columns(columnName))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Called once per printed page. Each call redraws the title, export info and header row, then
    ''' prints rows from printRowIndex until one no longer fits. It sets HasMorePages to request
    ''' another call.
    ''' </summary>
    Private Sub PrintLogsPage(sender As Object, e As Drawing.Printing.PrintPageEventArgs)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Using titleFont As New Font("Cairo", 15, FontStyle.Bold),
            bodyFont As New Font("Cairo", 8.5, FontStyle.Regular),
            headerFont As New Font("Cairo", 7.8, FontStyle.Bold),
            cellFont As New Font("Cairo", 7.4, FontStyle.Regular),
            textBrush As New SolidBrush(Color.FromArgb(35, 45, 65)),
            mutedTextBrush As New SolidBrush(Color.FromArgb(105, 115, 130)),
            dark As New SolidBrush(Color.FromArgb(35, 45, 65)),
            white As New SolidBrush(Color.White),
            lightFill As New SolidBrush(Color.FromArgb(247, 249, 252)),
            gridPen As New Pen(Color.FromArgb(215, 220, 228), 1)

            Dim leftPos As Integer = e.MarginBounds.Left
            Dim topPos As Integer = e.MarginBounds.Top
            Dim totalWidth As Integer = e.MarginBounds.Width

            Using rightAlign As New StringFormat With {
                .Alignment = StringAlignment.Center,
                .LineAlignment = StringAlignment.Center,
                .FormatFlags = StringFormatFlags.DirectionRightToLeft
            }

            Dim titleRect As New Rectangle(leftPos, topPos, totalWidth, 32)
            e.Graphics.DrawString("سجل الرسائل", titleFont, textBrush, titleRect, rightAlign)
            topPos += 34

            ' This count includes hidden rows and skips only the new-row placeholder, so it can
            ' differ from GetMessageReportActualRowCount.
            Dim rowCount As Integer = 0
            For Each row As DataGridViewRow In dgvLogs.Rows
                If row IsNot Nothing AndAlso Not row.IsNewRow Then
                    rowCount += 1
                End If
            Next

            Dim exportInfo As String = "تاريخ التصدير: " & DateTime.Now.ToString("yyyy/MM/dd hh:mm tt") & "    |    عدد السجلات: " & rowCount.ToString()
            Dim infoRect As New Rectangle(leftPos, topPos, totalWidth, 22)
            e.Graphics.DrawString(exportInfo, bodyFont, mutedTextBrush, infoRect, rightAlign)
            topPos += 30

            ' With no columns prepared, the page shows only the title and info lines, and printing
            ' ends.
            If printVisibleColumns Is Nothing OrElse printVisibleColumns.Count = 0 Then
                e.HasMorePages = False
                Exit Sub
            End If

            Dim columnWidths As New Dictionary(Of String, Single)
            Dim totalRequestedWidth As Single = 0

            For Each col As DataGridViewColumn In printVisibleColumns
                Dim width As Integer = 90

                ' Preferred width measures every cell. A failure falls back to 90, MessageBody is
                ' capped at 320 so long texts do not crowd out other columns, and every column
                ' gets at least 70.
                Try
                    width = col.GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, True)
                Catch
                    width = 90
                End Try

                If col.Name = "MessageBody" Then width = Math.Min(width, 320)

                width = Math.Max(width, 70)
                columnWidths(col.Name) = width
                totalRequestedWidth += width
            Next

            ' Guards the later division that scales widths.
            If totalRequestedWidth <= 0 Then totalRequestedWidth = printVisibleColumns.Count

            Using headerFormat As New StringFormat With {
                .Alignment = StringAlignment.Center,
                .LineAlignment = StringAlignment.Center,
                .FormatFlags = StringFormatFlags.DirectionRightToLeft,
                .Trimming = StringTrimming.EllipsisCharacter
            }

            Using cellFormat As New StringFormat With {
                .Alignment = StringAlignment.Near,
                .LineAlignment = StringAlignment.Near,
                .FormatFlags = StringFormatFlags.DirectionRightToLeft,
                .Trimming = StringTrimming.EllipsisCharacter
            }

            Dim headerHeight As Integer = 30

            ' Columns are laid out right to left from the right margin to match the Arabic reading
            ' order, subtracting each column's width from currentX.
            Dim currentX As Integer = e.MarginBounds.Right
            For Each col As DataGridViewColumn In printVisibleColumns
                Dim colWidth As Single = 10

                If columnWidths.ContainsKey(col.Name) Then
                    colWidth = columnWidths(col.Name)
                End If

                ' Widths are scaled to fill the printable width: with requested widths of 100 and
                ' 300 and a width of 1000, the columns get 250 and 750. CInt rounding can leave
                ' the total a pixel off.
                Dim columnPixelWidth As Integer = CInt(totalWidth * colWidth / totalRequestedWidth)
                Dim headerText As String = GetPdfHeaderText(col.Name)
                Dim headerRect As New Rectangle(currentX - columnPixelWidth, topPos, columnPixelWidth, headerHeight)

                e.Graphics.FillRectangle(dark, headerRect)
                e.Graphics.DrawRectangle(Pens.White, headerRect)
                e.Graphics.DrawString(headerText, headerFont, white, headerRect, headerFormat)

                currentX -= columnPixelWidth
            Next

            topPos += headerHeight

            ' printRowIndex is not reset here, so the next page continues from the first row that
            ' did not fit.
            While printRowIndex < dgvLogs.Rows.Count
                Dim row As DataGridViewRow = dgvLogs.Rows(printRowIndex)

                If row Is Nothing OrElse row.IsNewRow Then
                    printRowIndex += 1
                    Continue While
                End If

                Dim messageText As String = GetPdfCellValueByName(row, "MessageBody")
                ' Row height is estimated from message length instead of being measured: a
                ' 130-character message exceeds 120 but not 220, so the row is 58 tall.
                Dim estimatedRowHeight As Integer = 28

                If messageText.Length > 55 Then estimatedRowHeight = 44
                If messageText.Length > 120 Then estimatedRowHeight = 58
                If messageText.Length > 220 Then estimatedRowHeight = 72

                Dim nextY As Integer = topPos + estimatedRowHeight

                ' When the row would cross the bottom margin, the page ends before drawing it and
                ' printRowIndex is left unchanged, so the same row starts the next page.
                If nextY > e.MarginBounds.Bottom Then
                    e.HasMorePages = True
                    Exit Sub
                End If

                ' Shading follows the grid row index, not the printed position, so skipped
                ' placeholder rows affect which printed rows are shaded.
                If printRowIndex Mod 2 = 1 Then
                    e.Graphics.FillRectangle(lightFill, New Rectangle(e.MarginBounds.Left, topPos, totalWidth, estimatedRowHeight))
                End If

                currentX = e.MarginBounds.Right

                For Each col As DataGridViewColumn In printVisibleColumns
                    Dim colWidth As Single = 10

                    If columnWidths.ContainsKey(col.Name) Then
                        colWidth = columnWidths(col.Name)
                    End If

                    Dim columnPixelWidth As Integer = CInt(totalWidth * colWidth / totalRequestedWidth)
                    Dim rawCellText As String = GetPdfCellValueByName(row, col.Name)
                    Dim cellRect As New Rectangle(currentX - columnPixelWidth, topPos, columnPixelWidth, estimatedRowHeight)

                    e.Graphics.DrawRectangle(gridPen, cellRect)

                    If col.Name = "MessageBody" Then
                        ' The message body is inset by 4 on each side and drawn top-aligned, so it
                        ' can wrap inside the estimated height. Overflow is trimmed with an
                        ' ellipsis.
                        Dim bodyRect As New Rectangle(cellRect.X + 4, cellRect.Y + 4, cellRect.Width - 8, cellRect.Height - 8)
                        e.Graphics.DrawString(rawCellText, cellFont, textBrush, bodyRect, cellFormat)
                    Else
                        Dim statusBrush As Brush = textBrush
                        Dim extraBrush As SolidBrush = Nothing

                        ' Only the mapped sent and failed labels from GetPdfCellValueByName get
                        ' green or red text, and every channel value is drawn in blue. Other
                        ' statuses keep the default text colour.
                        If col.Name = "MessageStatus" Then
                            If rawCellText = "تم الإرسال" Then
                                extraBrush = New SolidBrush(Color.FromArgb(0, 145, 85))
                                statusBrush = extraBrush
                            ElseIf rawCellText = "فشل الإرسال" Then
                                extraBrush = New SolidBrush(Color.FromArgb(190, 55, 55))
                                statusBrush = extraBrush
                            End If
                        ElseIf col.Name = "SendChannel" Then
                            extraBrush = New SolidBrush(Color.FromArgb(25, 105, 190))
                            statusBrush = extraBrush
                        End If

                        e.Graphics.DrawString(rawCellText, cellFont, statusBrush, cellRect, headerFormat)

                        ' Brushes made for a single cell are disposed right after use. The shared
                        ' textBrush is left for the outer Using block.
                        If extraBrush IsNot Nothing Then extraBrush.Dispose()
                    End If

                    currentX -= columnPixelWidth
                Next

                topPos += estimatedRowHeight
                printRowIndex += 1
            End While

            e.HasMorePages = False
            End Using
            End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Maps known column names to Arabic headings; any other name is printed as it stands.
    ''' </summary>
    Private Function GetPdfHeaderText(columnName As String) As String
        Select Case columnName
            Case "PhoneNumber" : Return "الجوال"
            Case "StudentName" : Return "اسم الطالب"
            Case "TemplateName" : Return "العنوان"
            Case "SendChannel" : Return "النوع"
            Case "MessageStatus" : Return "الحالة"
            Case "SentAt" : Return "وقت الإرسال"
            Case "DeliveredAt" : Return "وقت التسليم"
            Case "AppReadAt" : Return "وقت الاطلاع"
            Case "MessageBody" : Return "نص الرسالة"
            Case Else : Return columnName
        End Select
    End Function

    ''' <summary>
    ''' Converts a cell to printable text, with a dash for missing or blank values and for any
    ''' exception.
    ''' </summary>
    Private Function GetPdfCellValueByName(row As DataGridViewRow, columnName As String) As String
        Try
            If row Is Nothing Then Return "—"
            If dgvLogs Is Nothing OrElse Not dgvLogs.Columns.Contains(columnName) Then Return "—"

            If row.Cells(columnName).Value Is Nothing OrElse row.Cells(columnName).Value Is DBNull.Value Then
                ' An empty AppReadAt cell falls back to the displayed text of a ReadAt column.
                ' GetGridCellDisplayText is relied on to handle a grid that has no such column.
                If columnName = "AppReadAt" Then
                    Dim readAtValue As String = GetGridCellDisplayText(row, "ReadAt")
                    If String.IsNullOrWhiteSpace(readAtValue) Then Return "—"
                    Return readAtValue
                End If

                Return "—"
            End If

            Dim value As String = row.Cells(columnName).Value.ToString().Trim()

            If columnName = "PhoneNumber" Then Return FormatPhoneForDisplay(value)

            If columnName = "TemplateName" Then
                ' An SMS row whose template name is also "SMS" gets a descriptive SMS label
                ' instead of repeating the channel name.
                If GetGridCellText(row, "SendChannel").Equals("SMS", StringComparison.OrdinalIgnoreCase) AndAlso
                   value.Equals("SMS", StringComparison.OrdinalIgnoreCase) Then
                    Return "رسالة SMS"
                End If

                If String.IsNullOrWhiteSpace(value) Then Return "—"
                Return value
            End If

            If columnName = "SendChannel" Then
                ' Channel values are matched regardless of case, and only AppNotification is
                ' translated. An unrecognised channel falls through to the generic return at the
                ' end and prints as stored.
                If value.Equals("WhatsApp", StringComparison.OrdinalIgnoreCase) Then Return "WhatsApp"
                If value.Equals("SMS", StringComparison.OrdinalIgnoreCase) Then Return "SMS"
                If value.Equals("AppNotification", StringComparison.OrdinalIgnoreCase) Then Return "إشعار"
            End If

            If columnName = "MessageStatus" Then
                ' Only accepted and failed statuses are translated; any other status prints as
                ' stored.
                If value.Equals("accepted", StringComparison.OrdinalIgnoreCase) Then Return "تم الإرسال"
                If value.Equals("failed", StringComparison.OrdinalIgnoreCase) Then Return "فشل الإرسال"
            End If

            If columnName = "SentAt" OrElse columnName = "DeliveredAt" OrElse columnName = "AppReadAt" Then
                ' Date columns print the grid's own display text, not the Hijri format from
                ' FormatMessageReportGridDate. AppReadAt again falls back to ReadAt when its
                ' display text is blank.
                Dim gridDateValue As String = GetGridCellDisplayText(row, columnName)
                If String.IsNullOrWhiteSpace(gridDateValue) AndAlso columnName = "AppReadAt" Then gridDateValue = GetGridCellDisplayText(row, "ReadAt")
                If String.IsNullOrWhiteSpace(gridDateValue) Then Return "—"
                Return gridDateValue
            End If

            If String.IsNullOrWhiteSpace(value) Then Return "—"
            Return value
        Catch
            Return "—"
        End Try
    End Function

#End Region

End Class
