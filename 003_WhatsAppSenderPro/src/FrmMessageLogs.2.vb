' Exports the visible rows of the message-log grid to a formatted Excel workbook through
' late-bound COM automation. The method builds a right-to-left landscape A4 sheet in this order: a
' school header block with an optional logo, a title and date band, a styled column-header row,
' one row per visible grid row with Arabic display text for channel and status, and a footer.
' School info, Hijri dates, the logo file, cell text and phone formatting come from helper methods
' of the same form. The date range comes from the two date pickers. The Finally block tears down
' Excel, the workbook and the temp logo file whether building or saving succeeds or fails.
Partial Public Class FrmMessageLogs
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' There is no Catch around the main build, so any Excel automation error reaches the caller
    ''' after cleanup has run.
    ''' </summary>
    Private Sub CreateMessageLogsUnifiedReportExcel(fileName As String)
        Dim schoolName As String = ""
        Dim generalAdministration As String = ""
        ' Both strings start empty and are passed for the helper to fill, so header rows 5 and 6
        ' stay blank unless it assigns them.
        LoadMessageReportSchoolInfo(schoolName, generalAdministration)
        Dim hijriReportDate As String = FormatMessageReportHijriDate(DateTime.Now)
        Dim hijriDateFrom As String = FormatMessageReportHijriDate(dtpFromDate.Value.Date)
        Dim hijriDateTo As String = FormatMessageReportHijriDate(dtpToDate.Value.Date)
        ' The report time is formatted with the ar-SA culture, so the AM/PM designator is Arabic,
        ' while the dates go through the Hijri helper instead.
        Dim nowTimeArabic As String = DateTime.Now.ToString("hh:mm:ss tt", System.Globalization.CultureInfo.GetCultureInfo("ar-SA"))
        ' The COM references are declared outside the Try so the Finally block can close and
        ' release whatever was created before a failure.
        Dim excelApp As Object = Nothing
        Dim workbook As Object = Nothing
        Dim ws As Object = Nothing
        Dim tempLogoFile As String = ""
        Try
            excelApp = CreateObject("Excel.Application")
            ' Hiding Excel and turning alerts off keeps windows and prompts, such as an overwrite
            ' question on SaveAs, from interrupting the export.
            excelApp.Visible = False
            excelApp.DisplayAlerts = False
            workbook = excelApp.Workbooks.Add()
            ws = workbook.Worksheets(1)
            ws.Name = "سجل الرسائل"
            ws.DisplayRightToLeft = True
            ' ToOle converts each RGB colour into the integer form that Excel's Color properties
            ' take.
            Dim darkBlue As Integer = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(21, 68, 90))
            Dim goldColor As Integer = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(197, 138, 22))
            Dim lightBg As Integer = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(247, 249, 251))
            Dim borderColor As Integer = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(217, 222, 229))
            Dim headers() As String = {
                "الجوال", "اسم الطالب", "العنوان", "النوع", "الحالة",
                "وقت الإرسال", "وقت التسليم", "وقت الاطلاع", "نص الرسالة"
            }
            ' Orientation 2 is landscape and PaperSize 9 is A4. Zoom must be False for
            ' FitToPagesWide to apply, which squeezes all nine columns onto one page width, while
            ' FitToPagesTall False lets the rows run over as many pages as needed.
            With ws.PageSetup
                .Orientation = 2
                .PaperSize = 9
                .Zoom = False
                .FitToPagesWide = 1
                .FitToPagesTall = False
                .TopMargin = excelApp.InchesToPoints(0.15)
                .BottomMargin = excelApp.InchesToPoints(0.15)
                .LeftMargin = excelApp.InchesToPoints(0.15)
                .RightMargin = excelApp.InchesToPoints(0.15)
                .HeaderMargin = 0
                .FooterMargin = 0
                .CenterHorizontally = True
            End With
            ws.Columns(1).ColumnWidth = 15
            ws.Columns(2).ColumnWidth = 27
            ws.Columns(3).ColumnWidth = 19
            ws.Columns(4).ColumnWidth = 10
            ws.Columns(5).ColumnWidth = 12
            ws.Columns(6).ColumnWidth = 19
            ws.Columns(7).ColumnWidth = 19
            ws.Columns(8).ColumnWidth = 19
            ws.Columns(9).ColumnWidth = 34
            ' Text format on column A keeps phone numbers as written, so Excel does not turn them
            ' into numbers and drop leading zeros.
            ws.Columns(1).NumberFormat = "@"
            ' Rows 3 to 6 merge columns A and B to hold the four-line header, which appears on the
            ' right because the sheet is right-to-left.
            For r As Integer = 3 To 6
                ws.Range(ws.Cells(r, 1), ws.Cells(r, 2)).Merge()
            Next
            ws.Cells(3, 1).Value = "المملكة العربية السعودية"
            ws.Cells(4, 1).Value = "وزارة التعليم"
            ws.Cells(5, 1).Value = generalAdministration
            ws.Cells(6, 1).Value = schoolName
            For r As Integer = 3 To 6
                With ws.Cells(r, 1)
                    .Font.Name = "Cairo"
                    .Font.Bold = True
                    .Font.Size = If(r = 3, 12, 10.5)
                    .Font.Color = darkBlue
                    ' -4108 is Excel's centre alignment constant, used for both axes throughout
                    ' the sheet.
                    .HorizontalAlignment = -4108
                    .VerticalAlignment = -4108
                End With
            Next
            ' Rows 1 and 2 are thin spacers above the header block.
            ws.Rows(1).RowHeight = 2
            ws.Rows(2).RowHeight = 3
            ws.Rows(3).RowHeight = 20
            ws.Rows(4).RowHeight = 20
            ws.Rows(5).RowHeight = 20
            ws.Rows(6).RowHeight = 20
            ' The logo is optional: if the helper returns an empty path or the file is missing,
            ' the sheet is built without it.
            tempLogoFile = SaveMessageReportMoeLogoToTempFile()
            If tempLogoFile <> "" AndAlso System.IO.File.Exists(tempLogoFile) Then
                Dim logoAreaRange As Object = ws.Range("H3:I6")
                Dim logoW As Double = 130
                Dim logoH As Double = 75
                ' The picture is embedded rather than linked, so the temp file can be deleted
                ' later. It is centred in H3:I6 by offsetting half the spare space: if the block
                ' were 200 points wide, the left edge would sit (200 − 130) / 2 = 35 points in.
                ws.Shapes.AddPicture(
                    tempLogoFile, False, True,
                    logoAreaRange.Left + (logoAreaRange.Width - logoW) / 2,
                    logoAreaRange.Top + (logoAreaRange.Height - logoH) / 2,
                    logoW, logoH
                )
            End If
            ' Row 7 is a thin dark-blue rule across all nine columns, and row 8 is a gap before
            ' the title.
            ws.Range(ws.Cells(7, 1), ws.Cells(7, 9)).Merge()
            ws.Rows(7).RowHeight = 3
            ws.Range(ws.Cells(7, 1), ws.Cells(7, 9)).Interior.Color = darkBlue
            ws.Rows(8).RowHeight = 3
            ws.Range(ws.Cells(9, 1), ws.Cells(9, 9)).Merge()
            Dim titleCell As Object = ws.Cells(9, 1)
            titleCell.Value = "سجل الرسائل"
            titleCell.Font.Name = "Cairo"
            titleCell.Font.Size = 17
            titleCell.Font.Bold = True
            titleCell.Font.Color = darkBlue
            titleCell.HorizontalAlignment = -4108
            titleCell.VerticalAlignment = -4108
            ws.Rows(9).RowHeight = 30
            ' Row 10 holds three merged meta blocks: the report date in A:B, the period in C:E and
            ' the report time in H:I, with F:G left empty.
            ws.Range(ws.Cells(10, 1), ws.Cells(10, 2)).Merge()
            Dim leftMeta As Object = ws.Cells(10, 1)
            leftMeta.Value = "تاريخ التقرير: " & hijriReportDate
            leftMeta.Font.Name = "Cairo"
            leftMeta.Font.Size = 9
            leftMeta.Font.Bold = True
            leftMeta.Font.Color = darkBlue
            leftMeta.HorizontalAlignment = -4108
            leftMeta.VerticalAlignment = -4108
            ws.Range(ws.Cells(10, 3), ws.Cells(10, 5)).Merge()
            Dim centerMeta As Object = ws.Cells(10, 3)
            centerMeta.Value = "للفترة من " & hijriDateFrom & " إلى " & hijriDateTo
            centerMeta.Font.Name = "Cairo"
            centerMeta.Font.Size = 9
            centerMeta.Font.Bold = True
            centerMeta.Font.Color = goldColor
            centerMeta.HorizontalAlignment = -4108
            centerMeta.VerticalAlignment = -4108
            ws.Range(ws.Cells(10, 8), ws.Cells(10, 9)).Merge()
            Dim rightMeta As Object = ws.Cells(10, 8)
            rightMeta.Value = "وقت التقرير: " & nowTimeArabic
            rightMeta.Font.Name = "Cairo"
            rightMeta.Font.Size = 9
            rightMeta.Font.Bold = True
            rightMeta.Font.Color = darkBlue
            rightMeta.HorizontalAlignment = -4108
            rightMeta.VerticalAlignment = -4108
            ws.Rows(10).RowHeight = 22
            ws.Rows(11).RowHeight = 3
            Dim headerRow As Integer = 12
            ' Index 0 to 8 maps to columns 1 to 9, so headers must hold exactly nine entries to
            ' match the nine column widths.
            For i As Integer = 0 To 8
                ws.Cells(headerRow, i + 1).Value = headers(i)
            Next
            With ws.Range(ws.Cells(headerRow, 1), ws.Cells(headerRow, 9))
                .Font.Name = "Cairo"
                .Font.Size = 9
                .Font.Bold = True
                .Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White)
                .Interior.Color = darkBlue
                .HorizontalAlignment = -4108
                .VerticalAlignment = -4108
                .WrapText = True
                .Borders.LineStyle = 1
                .Borders.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White)
            End With
            ws.Rows(headerRow).RowHeight = 25
            Dim currentRow As Integer = headerRow + 1
            ' Only visible, committed rows are exported, so the grid's current filtering carries
            ' into the report; the placeholder new row is skipped.
            For Each row As DataGridViewRow In dgvLogs.Rows
                If row Is Nothing OrElse row.IsNewRow OrElse Not row.Visible Then Continue For
                Dim phone As String = GetGridCellText(row, "PhoneNumber")
                Dim studentName As String = GetGridCellText(row, "StudentName")
                Dim messageTitle As String = GetGridCellText(row, "TemplateName")
                Dim channel As String = GetGridCellText(row, "SendChannel")
                Dim statusEn As String = GetGridCellText(row, "MessageStatus")
                Dim messageBody As String = GetGridCellText(row, "MessageBody")

                ' SMS logs whose template name is just SMS get a fuller Arabic title; all other
                ' titles pass through unchanged.
                If channel.Equals("SMS", StringComparison.OrdinalIgnoreCase) AndAlso
                   messageTitle.Equals("SMS", StringComparison.OrdinalIgnoreCase) Then
                    messageTitle = "رسالة SMS"
                End If

                ' Only AppNotification is translated; any other channel, SMS included, is shown as
                ' stored.
                Dim typeDisplay As String = channel
                If channel.Equals("AppNotification", StringComparison.OrdinalIgnoreCase) Then
                    typeDisplay = "إشعار"
                End If

                ' The values accepted and failed map to Arabic text regardless of case; any other
                ' status is written as it came.
                Dim statusDisplay As String = statusEn
                If statusEn.Equals("accepted", StringComparison.OrdinalIgnoreCase) Then
                    statusDisplay = "تم الإرسال"
                ElseIf statusEn.Equals("failed", StringComparison.OrdinalIgnoreCase) Then
                    statusDisplay = "فشل الإرسال"
                End If

                ' The read time prefers AppReadAt and falls back to ReadAt only when the first
                ' formats to the dash placeholder.
                Dim readDisplay As String = FormatMessageReportGridDate(row, "AppReadAt")
                If readDisplay = "—" Then readDisplay = FormatMessageReportGridDate(row, "ReadAt")

                ws.Cells(currentRow, 1).Value = FormatPhoneForDisplay(phone)
                ' Blank or whitespace-only values are written as a dash so that no data cell is
                ' left empty.
                ws.Cells(currentRow, 2).Value = If(studentName.Trim() = "", "—", studentName)
                ws.Cells(currentRow, 3).Value = If(messageTitle.Trim() = "", "—", messageTitle)
                ws.Cells(currentRow, 4).Value = If(typeDisplay.Trim() = "", "—", typeDisplay)
                ws.Cells(currentRow, 5).Value = If(statusDisplay.Trim() = "", "—", statusDisplay)
                ws.Cells(currentRow, 6).Value = FormatMessageReportGridDate(row, "SentAt")
                ws.Cells(currentRow, 7).Value = FormatMessageReportGridDate(row, "DeliveredAt")
                ws.Cells(currentRow, 8).Value = readDisplay
                ws.Cells(currentRow, 9).Value = If(messageBody.Trim() = "", "—", messageBody)
                With ws.Range(ws.Cells(currentRow, 1), ws.Cells(currentRow, 9))
                    .Font.Name = "Cairo"
                    .Font.Size = 8.5
                    .Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(45, 55, 70))
                    .HorizontalAlignment = -4108
                    .VerticalAlignment = -4108
                    .WrapText = True
                    .Borders.LineStyle = 1
                    .Borders.Color = borderColor
                End With
                ' Shading follows the sheet row number, not the grid row: the first data row, 13,
                ' is odd and stays white, row 14 gets the light background, and so on.
                If currentRow Mod 2 = 0 Then
                    ws.Range(ws.Cells(currentRow, 1), ws.Cells(currentRow, 9)).Interior.Color = lightBg
                End If
                ' The type column always gets a blue font, overriding the row colour set above.
                With ws.Cells(currentRow, 4)
                    .Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(25, 105, 190))
                End With
                ' The status colour keys off the translated text, so only accepted and failed rows
                ' are coloured and bolded.
                If statusDisplay = "تم الإرسال" Then
                    With ws.Cells(currentRow, 5)
                        .Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(0, 145, 85))
                        .Font.Bold = True
                    End With
                ElseIf statusDisplay = "فشل الإرسال" Then
                    With ws.Cells(currentRow, 5)
                        .Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(190, 55, 55))
                        .Font.Bold = True
                    End With
                End If
                ' -4152 right-aligns the message body, overriding the centring applied to the
                ' whole row.
                With ws.Range(ws.Cells(currentRow, 9), ws.Cells(currentRow, 9))
                    .HorizontalAlignment = -4152
                End With
                ' Each data row starts at 28 points; the AutoFit below then resizes rows to fit
                ' the wrapped message body.
                ws.Rows(currentRow).RowHeight = 28
                currentRow += 1
            Next
            Dim lastDataRow As Integer = currentRow - 1
            ' With no visible rows, lastDataRow equals headerRow and AutoFit is skipped. AutoFit
            ' errors are swallowed, which leaves the fixed 28-point heights.
            If lastDataRow >= headerRow + 1 Then
                Try
                    With ws.Range(ws.Cells(headerRow + 1, 9), ws.Cells(lastDataRow, 9))
                        .Rows.AutoFit()
                    End With
                Catch
                End Try
            End If
            ' The row right after the data stays blank, the next one gets the top border and the
            ' one after that holds the footer text. For example, three data rows fill rows 13 to
            ' 15, currentRow is 16, the border goes on row 17 and the text on row 18.
            Dim footerStartRow As Integer = currentRow + 1
            With ws.Range(ws.Cells(footerStartRow, 1), ws.Cells(footerStartRow, 9))
                ' Borders(8) is the top edge and Weight 3 is a medium line, which draws a
                ' dark-blue rule above the footer.
                .Borders(8).LineStyle = 1
                .Borders(8).Weight = 3
                .Borders(8).Color = darkBlue
            End With
            Dim r2 As Integer = footerStartRow + 1
            With ws.Range(ws.Cells(r2, 1), ws.Cells(r2, 3))
                .Merge()
            End With
            With ws.Range(ws.Cells(r2, 4), ws.Cells(r2, 6))
                .Merge()
            End With
            With ws.Range(ws.Cells(r2, 7), ws.Cells(r2, 9))
                .Merge()
            End With
            ws.Cells(r2, 1).Value = "تم إصدار هذا التقرير آليًا من النظام"
            ' This placeholder is replaced below once Excel can report the page count.
            ws.Cells(r2, 4).Value = "صفحة 1 من 1"
            ws.Cells(r2, 7).Value = "نظام DRAVOVO لإدارة المدارس"
            Dim footerCols() As Integer = {1, 4, 7}
            For Each fc As Integer In footerCols
                With ws.Cells(r2, fc)
                    .Font.Name = "Cairo"
                    .Font.Size = 8
                    .Font.Color = darkBlue
                    .HorizontalAlignment = -4108
                    .VerticalAlignment = -4108
                End With
            Next
            ws.Rows(r2).RowHeight = 20
            ' The print area ends at the footer row, so pagination and printing cover exactly the
            ' report.
            ws.PageSetup.PrintArea = "$A$1:$I$" & r2.ToString()
            ' The footer row is on the last printed page, so it shows the total page count.
            Try
                ' Pages.Count makes Excel paginate the print area; if the call fails or returns
                ' zero, the placeholder text stays.
                Dim pageCount As Integer = CInt(ws.PageSetup.Pages.Count)
                If pageCount > 0 Then ws.Cells(r2, 4).Value = "صفحة " & pageCount.ToString() & " من " & pageCount.ToString()
            Catch
            End Try
            ' Format 51 is Excel's xlsx workbook format.
            workbook.SaveAs(fileName, 51)
            ' The window settings are applied after the first save, and the workbook is saved
            ' again so that the 85% zoom and hidden gridlines are stored in the file; failures
            ' there are ignored, and the file from the first save is kept.
            ws.Activate()
            Try
                excelApp.ActiveWindow.Zoom = 85
                excelApp.ActiveWindow.DisplayGridlines = False
            Catch
            End Try
            workbook.Save()
        Finally
            ' Close(False) discards any changes made after the last save. Each cleanup step has
            ' its own Try, so one failure does not skip the rest.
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
            ' Releasing the sheet, workbook and application wrappers, then nulling the variables
            ' and running GC.Collect and WaitForPendingFinalizers, frees the COM references so the
            ' Excel process can exit.
            Try
                If ws IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
            Catch
            End Try
            Try
                If workbook IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(workbook)
            Catch
            End Try
            Try
                If excelApp IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(excelApp)
            Catch
            End Try
            ws = Nothing
            workbook = Nothing
            excelApp = Nothing
            Try
                ' The temp logo is deleted only after Excel has closed, since the workbook keeps
                ' its own embedded copy.
                If tempLogoFile <> "" AndAlso System.IO.File.Exists(tempLogoFile) Then System.IO.File.Delete(tempLogoFile)
            Catch
            End Try
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

End Class
