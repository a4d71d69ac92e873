' Part of the stand-in for Excel's "Excel.Application" (see ExcelApplication.vb): what Excel's
' ExportAsFixedFormat(xlTypePDF) does. A worksheet's print area (or its used range) is laid out on
' the sheet's paper, orientation, margins and fit-to-width setting, split into pages by rows, each
' page drawn with System.Drawing (fills, borders, merged cells, fonts, alignment, pictures,
' right-to-left sheets) and written to the PDF as a page-sized JPEG image.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports ClosedXML.Excel

Namespace ExcelStandIn

    Friend Module ExcelPdfWriter

        Private Const RenderDpi As Single = 150.0F

        Private Class PdfPage
            Public Jpeg As Byte()
            Public PixelWidth As Integer
            Public PixelHeight As Integer
            Public PointWidth As Single
            Public PointHeight As Single
        End Class

        Friend Sub Write(sheets As List(Of IXLWorksheet), pdfFile As String, ignorePrintAreas As Boolean)
            Dim pages As New List(Of PdfPage)()
            For Each ws As IXLWorksheet In sheets
                RenderSheet(ws, ignorePrintAreas, pages)
            Next

            ' Excel also refuses to export when nothing would be printed.
            If pages.Count = 0 Then Throw New InvalidOperationException("There is nothing to print.")

            WritePdf(pdfFile, pages)
        End Sub

        Private Function PaperPoints(ws As IXLWorksheet) As SizeF
            Dim size As SizeF
            Select Case ws.PageSetup.PaperSize
                Case XLPaperSize.A3Paper : size = New SizeF(841.89F, 1190.55F)
                Case XLPaperSize.LetterPaper : size = New SizeF(612.0F, 792.0F)
                Case XLPaperSize.LegalPaper : size = New SizeF(612.0F, 1008.0F)
                Case Else : size = New SizeF(595.28F, 841.89F)
            End Select
            If ws.PageSetup.PageOrientation = XLPageOrientation.Landscape Then size = New SizeF(size.Height, size.Width)
            Return size
        End Function

        Private Sub RenderSheet(ws As IXLWorksheet, ignorePrintAreas As Boolean, pages As List(Of PdfPage))
            Dim area As IXLRange = Nothing
            ' Only the first print area is used, whereas Excel prints each print area of a sheet
            ' on pages of its own.
            If Not ignorePrintAreas Then area = ws.PageSetup.PrintAreas.FirstOrDefault()
            If area Is Nothing Then area = ws.RangeUsed(XLCellsUsedOptions.All)
            If area Is Nothing Then Return

            Dim firstRow As Integer = area.RangeAddress.FirstAddress.RowNumber
            Dim lastRow As Integer = area.RangeAddress.LastAddress.RowNumber
            Dim firstCol As Integer = area.RangeAddress.FirstAddress.ColumnNumber
            Dim lastCol As Integer = area.RangeAddress.LastAddress.ColumnNumber
            Dim rtl As Boolean = ws.RightToLeft

            ' Column and row edges in points, relative to the area's first column and row.
            Dim colEdge(lastCol - firstCol + 1) As Single
            For c As Integer = firstCol To lastCol
                colEdge(c - firstCol + 1) = colEdge(c - firstCol) + CSng(ExcelUnits.ColumnWidthPoints(ws.Column(c).Width))
            Next
            Dim rowEdge(lastRow - firstRow + 1) As Single
            For r As Integer = firstRow To lastRow
                rowEdge(r - firstRow + 1) = rowEdge(r - firstRow) + CSng(ws.Row(r).Height)
            Next
            Dim tableWidth As Single = colEdge(colEdge.Length - 1)

            Dim paper As SizeF = PaperPoints(ws)
            Dim marginLeft As Single = CSng(ws.PageSetup.Margins.Left * 72.0)
            Dim marginRight As Single = CSng(ws.PageSetup.Margins.Right * 72.0)
            Dim marginTop As Single = CSng(ws.PageSetup.Margins.Top * 72.0)
            Dim marginBottom As Single = CSng(ws.PageSetup.Margins.Bottom * 72.0)
            Dim printableWidth As Single = paper.Width - marginLeft - marginRight
            Dim printableHeight As Single = paper.Height - marginTop - marginBottom

            ' Fit to N pages wide shrinks (never enlarges) the sheet; otherwise the scale percentage applies.
            Dim scale As Single = 1.0F
            ' Only the pages-wide half of fit-to-page is applied: PagesTall is never read, so rows
            ' are not shrunk to a page count as Excel does when that limit is set.
            If ws.PageSetup.PagesWide > 0 Then
                If tableWidth > printableWidth * ws.PageSetup.PagesWide Then scale = printableWidth * ws.PageSetup.PagesWide / tableWidth
            ElseIf ws.PageSetup.Scale > 0 Then
                scale = ws.PageSetup.Scale / 100.0F
            End If

            Dim offsetX As Single = marginLeft
            ' CenterVertically is not read, so the table always starts at the top margin, while
            ' Excel can centre it between the top and bottom margins.
            If ws.PageSetup.CenterHorizontally Then offsetX += Math.Max(0.0F, (printableWidth - tableWidth * scale) / 2.0F)

            ' Rows go onto a page while they fit; a row taller than a page still gets a page of its own.
            Dim pageStart As Integer = 0
            ' Pages break only between rows, where the next row would overflow. Manual page breaks
            ' are not honoured, and columns past the printable width run off the page instead of
            ' going onto further pages as they do in Excel.
            While pageStart <= lastRow - firstRow
                Dim pageEnd As Integer = pageStart
                While pageEnd + 1 <= lastRow - firstRow AndAlso (rowEdge(pageEnd + 2) - rowEdge(pageStart)) * scale <= printableHeight
                    pageEnd += 1
                End While

                ' No header, footer, repeated print titles or gridlines are drawn on a page,
                ' though Excel prints each of these when the page setup asks for them.
                pages.Add(RenderPage(ws, area, firstRow + pageStart, firstRow + pageEnd, firstCol, lastCol, colEdge, rowEdge, rtl,
                                     paper, offsetX, marginTop, scale))
                pageStart = pageEnd + 1
            End While
        End Sub

        Private Function RenderPage(ws As IXLWorksheet, area As IXLRange, pageFirstRow As Integer, pageLastRow As Integer,
                                    firstCol As Integer, lastCol As Integer, colEdge As Single(), rowEdge As Single(), rtl As Boolean,
                                    paper As SizeF, offsetX As Single, offsetY As Single, scale As Single) As PdfPage
            Dim firstRow As Integer = area.RangeAddress.FirstAddress.RowNumber
            Dim tableWidth As Single = colEdge(colEdge.Length - 1)
            Dim pixelWidth As Integer = CInt(paper.Width / 72.0F * RenderDpi)
            Dim pixelHeight As Integer = CInt(paper.Height / 72.0F * RenderDpi)

            ' x of a column span in page points, mirrored for a right-to-left sheet.
            Dim spanX = Function(c1 As Integer, c2 As Integer) As RectangleF
                            Dim left As Single = colEdge(c1 - firstCol)
                            Dim width As Single = colEdge(c2 - firstCol + 1) - left
                            If rtl Then left = tableWidth - left - width
                            Return New RectangleF(left, 0, width, 0)
                        End Function

            ' Merged blocks by their top-left cell; the other cells of a block draw only borders.
            Dim mergedByTopLeft As New Dictionary(Of String, IXLRange)()
            Dim coveredCells As New HashSet(Of String)()
            For Each merged As IXLRange In ws.MergedRanges
                mergedByTopLeft(merged.FirstCell().Address.ToStringRelative()) = merged
                For Each cell As IXLCell In merged.Cells()
                    If cell.Address.ToStringRelative() <> merged.FirstCell().Address.ToStringRelative() Then coveredCells.Add(cell.Address.ToStringRelative())
                Next
            Next

            Using bmp As New Bitmap(pixelWidth, pixelHeight)
                bmp.SetResolution(RenderDpi, RenderDpi)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                    ' Drawing is done in points: one world unit is one point on the page.
                    g.PageUnit = GraphicsUnit.Pixel
                    g.SmoothingMode = SmoothingMode.AntiAlias
                    g.TextRenderingHint = TextRenderingHint.AntiAlias
                    g.ScaleTransform(RenderDpi / 72.0F, RenderDpi / 72.0F)
                    g.TranslateTransform(offsetX, offsetY)
                    g.ScaleTransform(scale, scale)
                    g.TranslateTransform(0, -rowEdge(pageFirstRow - firstRow))
                    g.SetClip(New RectangleF(0, rowEdge(pageFirstRow - firstRow), tableWidth,
                                             rowEdge(pageLastRow - firstRow + 1) - rowEdge(pageFirstRow - firstRow)))

                    For r As Integer = pageFirstRow To pageLastRow
                        For c As Integer = firstCol To lastCol
                            Dim cell As IXLCell = ws.Cell(r, c)
                            Dim key As String = cell.Address.ToStringRelative()
                            Dim cellRect As RectangleF = spanX(c, c)
                            cellRect.Y = rowEdge(r - firstRow)
                            cellRect.Height = rowEdge(r - firstRow + 1) - cellRect.Y

                            If Not coveredCells.Contains(key) Then
                                Dim contentRect As RectangleF = cellRect
                                Dim merged As IXLRange = Nothing
                                If mergedByTopLeft.TryGetValue(key, merged) Then
                                    Dim lastMergedRow As Integer = Math.Min(merged.RangeAddress.LastAddress.RowNumber, area.RangeAddress.LastAddress.RowNumber)
                                    Dim lastMergedCol As Integer = Math.Min(merged.RangeAddress.LastAddress.ColumnNumber, lastCol)
                                    contentRect = spanX(c, lastMergedCol)
                                    contentRect.Y = cellRect.Y
                                    contentRect.Height = rowEdge(lastMergedRow - firstRow + 1) - cellRect.Y
                                End If
                                DrawCellContent(g, cell, contentRect, rtl)
                            End If

                            DrawCellBorders(g, cell, cellRect, rtl)
                        Next
                    Next

                    DrawPictures(g, ws, area, colEdge, rowEdge, rtl)
                End Using

                Dim page As New PdfPage With {.PixelWidth = pixelWidth, .PixelHeight = pixelHeight, .PointWidth = paper.Width, .PointHeight = paper.Height}
                Using ms As New MemoryStream()
                    Dim jpegCodec As ImageCodecInfo = ImageCodecInfo.GetImageEncoders().First(Function(codec) codec.FormatID = ImageFormat.Jpeg.Guid)
                    Using parameters As New EncoderParameters(1)
                        parameters.Param(0) = New EncoderParameter(Imaging.Encoder.Quality, 90L)
                        bmp.Save(ms, jpegCodec, parameters)
                    End Using
                    page.Jpeg = ms.ToArray()
                End Using
                Return page
            End Using
        End Function

        Private Function ToDrawingColor(value As XLColor, fallback As Color) As Color
            Try
                If value Is Nothing OrElse Not value.HasValue Then Return fallback
                Return value.Color
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentException
                ' Theme colours have no fixed RGB value without the theme.
                Return fallback
            End Try
        End Function

        Private Sub DrawCellContent(g As Graphics, cell As IXLCell, rect As RectangleF, rtl As Boolean)
            Dim style As IXLStyle = cell.Style

            If style.Fill.PatternType <> XLFillPatternValues.None Then
                Dim fillColor As Color = ToDrawingColor(style.Fill.BackgroundColor, Color.Empty)
                If fillColor <> Color.Empty Then
                    Using fillBrush As New SolidBrush(fillColor)
                        g.FillRectangle(fillBrush, rect)
                    End Using
                End If
            End If

            Dim text As String = cell.GetFormattedString(CultureInfo.CurrentCulture)
            If text = "" Then Return

            Using format As New StringFormat(), textFont As Font = ExcelUnits.CreateFont(style.Font, 1.0F),
                  textBrush As New SolidBrush(ToDrawingColor(style.Font.FontColor, Color.Black))

                Select Case style.Alignment.Horizontal
                    Case XLAlignmentHorizontalValues.Center, XLAlignmentHorizontalValues.CenterContinuous
                        format.Alignment = StringAlignment.Center
                    Case XLAlignmentHorizontalValues.Right
                        format.Alignment = StringAlignment.Far
                    Case XLAlignmentHorizontalValues.General
                        ' Numbers go to the far side, text starts on the reading side of the sheet.
                        format.Alignment = If(cell.DataType = XLDataType.Number Xor rtl, StringAlignment.Far, StringAlignment.Near)
                    Case Else
                        format.Alignment = StringAlignment.Near
                End Select

                Select Case style.Alignment.Vertical
                    Case XLAlignmentVerticalValues.Top : format.LineAlignment = StringAlignment.Near
                    Case XLAlignmentVerticalValues.Center : format.LineAlignment = StringAlignment.Center
                    Case Else : format.LineAlignment = StringAlignment.Far
                End Select

                If Not style.Alignment.WrapText Then format.FormatFlags = StringFormatFlags.NoWrap
                format.Trimming = StringTrimming.None

                Dim textRect As New RectangleF(rect.X + 2.0F, rect.Y + 1.0F, Math.Max(1.0F, rect.Width - 4.0F), Math.Max(1.0F, rect.Height - 2.0F))
                ' GDI+ clips text to the layout rectangle unless StringFormatFlags.NoClip is set,
                ' so unwrapped text is cut at its cell edge; Excel lets it spill into empty
                ' neighbouring cells. Indent, rotation and shrink-to-fit are not read either.
                g.DrawString(text, textFont, textBrush, textRect, format)
            End Using
        End Sub

        Private Sub DrawCellBorders(g As Graphics, cell As IXLCell, rect As RectangleF, rtl As Boolean)
            Dim border As IXLBorder = cell.Style.Border
            ' A right-to-left sheet is drawn mirrored, so Excel's left edge is on the right.
            Dim leftStyle As XLBorderStyleValues = If(rtl, border.RightBorder, border.LeftBorder)
            Dim leftColor As XLColor = If(rtl, border.RightBorderColor, border.LeftBorderColor)
            Dim rightStyle As XLBorderStyleValues = If(rtl, border.LeftBorder, border.RightBorder)
            Dim rightColor As XLColor = If(rtl, border.LeftBorderColor, border.RightBorderColor)

            DrawEdge(g, border.TopBorder, border.TopBorderColor, rect.Left, rect.Top, rect.Right, rect.Top)
            DrawEdge(g, border.BottomBorder, border.BottomBorderColor, rect.Left, rect.Bottom, rect.Right, rect.Bottom)
            DrawEdge(g, leftStyle, leftColor, rect.Left, rect.Top, rect.Left, rect.Bottom)
            DrawEdge(g, rightStyle, rightColor, rect.Right, rect.Top, rect.Right, rect.Bottom)
        End Sub

        Private Sub DrawEdge(g As Graphics, style As XLBorderStyleValues, edgeColor As XLColor, x1 As Single, y1 As Single, x2 As Single, y2 As Single)
            If style = XLBorderStyleValues.None Then Return

            Dim width As Single
            Select Case style
                Case XLBorderStyleValues.Hair : width = 0.25F
                Case XLBorderStyleValues.Medium, XLBorderStyleValues.MediumDashed, XLBorderStyleValues.MediumDashDot, XLBorderStyleValues.MediumDashDotDot : width = 1.5F
                Case XLBorderStyleValues.Thick, XLBorderStyleValues.Double : width = 2.25F
                Case Else : width = 0.5F
            End Select

            ' Every style becomes one solid line: dashed and dotted styles lose their pattern, and
            ' Double is a single thick line, where Excel draws the dashes and two thin lines.
            Using edgePen As New Pen(ToDrawingColor(edgeColor, Color.Black), width)
                g.DrawLine(edgePen, x1, y1, x2, y2)
            End Using
        End Sub

        ''' <summary>Pictures are placed by their pixel offsets from the sheet's top-left corner.</summary>
        Private Sub DrawPictures(g As Graphics, ws As IXLWorksheet, area As IXLRange, colEdge As Single(), rowEdge As Single(), rtl As Boolean)
            Dim tableWidth As Single = colEdge(colEdge.Length - 1)
            Dim areaLeft As Single = CSng(ExcelUnits.ColumnsWidthPoints(ws, 1, area.RangeAddress.FirstAddress.ColumnNumber - 1))
            Dim areaTop As Single = CSng(ExcelUnits.RowsHeightPoints(ws, 1, area.RangeAddress.FirstAddress.RowNumber - 1))

            For Each picture As Drawings.IXLPicture In ws.Pictures
                Dim width As Single = picture.Width * 0.75F
                Dim height As Single = picture.Height * 0.75F
                Dim x As Single = picture.Left * 0.75F - areaLeft
                If rtl Then x = tableWidth - x - width
                Dim y As Single = picture.Top * 0.75F - areaTop

                picture.ImageStream.Position = 0
                Using image As Image = Image.FromStream(picture.ImageStream)
                    g.DrawImage(image, New RectangleF(x, y, width, height))
                End Using
            Next
        End Sub

        Private Sub WritePdf(pdfFile As String, pages As List(Of PdfPage))
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            Dim offsets As New List(Of Long)()

            Using fs As New FileStream(pdfFile, FileMode.Create, FileAccess.Write)
                Dim writeText = Sub(text As String)
                                    Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
                                    fs.Write(bytes, 0, bytes.Length)
                                End Sub
                Dim beginObject = Sub(number As Integer)
                                      While offsets.Count < number
                                          offsets.Add(0)
                                      End While
                                      offsets(number - 1) = fs.Position
                                      writeText(number.ToString(inv) & " 0 obj" & vbLf)
                                  End Sub

                writeText("%PDF-1.4" & vbLf)

                beginObject(1)
                writeText("<< /Type /Catalog /Pages 2 0 R >>" & vbLf & "endobj" & vbLf)

                Dim kids As New StringBuilder()
                For i As Integer = 0 To pages.Count - 1
                    kids.Append((3 + i * 3).ToString(inv)).Append(" 0 R ")
                Next
                beginObject(2)
                writeText("<< /Type /Pages /Kids [" & kids.ToString() & "] /Count " & pages.Count.ToString(inv) & " >>" & vbLf & "endobj" & vbLf)

                For i As Integer = 0 To pages.Count - 1
                    Dim page As PdfPage = pages(i)
                    Dim pageObj As Integer = 3 + i * 3
                    Dim w As String = page.PointWidth.ToString("0.##", inv)
                    Dim h As String = page.PointHeight.ToString("0.##", inv)

                    beginObject(pageObj)
                    writeText("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & w & " " & h & "] /Resources << /XObject << /Im0 " &
                              (pageObj + 2).ToString(inv) & " 0 R >> >> /Contents " & (pageObj + 1).ToString(inv) & " 0 R >>" & vbLf & "endobj" & vbLf)

                    Dim content As String = "q " & w & " 0 0 " & h & " 0 0 cm /Im0 Do Q"
                    beginObject(pageObj + 1)
                    writeText("<< /Length " & content.Length.ToString(inv) & " >>" & vbLf & "stream" & vbLf & content & vbLf & "endstream" & vbLf & "endobj" & vbLf)

                    beginObject(pageObj + 2)
                    writeText("<< /Type /XObject /Subtype /Image /Width " & page.PixelWidth.ToString(inv) & " /Height " & page.PixelHeight.ToString(inv) &
                              " /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /DCTDecode /Length " & page.Jpeg.Length.ToString(inv) & " >>" & vbLf & "stream" & vbLf)
                    fs.Write(page.Jpeg, 0, page.Jpeg.Length)
                    writeText(vbLf & "endstream" & vbLf & "endobj" & vbLf)
                Next

                Dim xrefPosition As Long = fs.Position
                writeText("xref" & vbLf & "0 " & (offsets.Count + 1).ToString(inv) & vbLf & "0000000000 65535 f " & vbLf)
                For Each offset As Long In offsets
                    writeText(offset.ToString("0000000000", inv) & " 00000 n " & vbLf)
                Next
                writeText("trailer" & vbLf & "<< /Size " & (offsets.Count + 1).ToString(inv) & " /Root 1 0 R >>" & vbLf &
                          "startxref" & vbLf & xrefPosition.ToString(inv) & vbLf & "%%EOF" & vbLf)
            End Using
        End Sub

    End Module

End Namespace
