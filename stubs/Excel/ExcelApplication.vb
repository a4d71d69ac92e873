' Stand-in for Microsoft Excel's automation object "Excel.Application" (COM, Windows only), which
' 003 creates late-bound with CreateObject("Excel.Application") in FrmMessageLogs.2/3,
' FrmExitGateReport, FrmLateStudentsReport and FrmMain.42/43. Mono has no COM; its CreateObject
' makes the class whose ProgId attribute matches. Only the members those callers use are here.
' The work is done by ClosedXML, so the files written are real .xlsx workbooks, and
' ExportAsFixedFormat writes a real PDF (each printed page rendered by System.Drawing, see
' ExcelPdfWriter.vb).
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

Namespace ExcelStandIn

    <ProgId("Excel.Application")>
    Public Class ExcelApplication
        Private ReadOnly openBooks As ExcelWorkbooks
        Private ReadOnly window As ExcelWindow

        Public Sub New()
            openBooks = New ExcelWorkbooks(Me)
            window = New ExcelWindow(Me)
        End Sub

        ''' <summary>
        ''' Visible is only stored, and nothing here reads it, so no window ever appears. In Excel,
        ''' setting it to True shows the application window.
        ''' </summary>
        Public Property Visible As Boolean
        ''' <summary>
        ''' DisplayAlerts is only stored and is never read here, so this stub never asks anything.
        ''' Excel uses it to decide whether to prompt, for example before overwriting a file.
        ''' </summary>
        Public Property DisplayAlerts As Boolean = True

        ''' <summary>The sheet last activated; ActiveWindow settings act on it.</summary>
        Friend Property ActiveSheet As ExcelWorksheet

        Public ReadOnly Property Workbooks As ExcelWorkbooks
            Get
                Return openBooks
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As ExcelWindow
            Get
                Return window
            End Get
        End Property

        Public Function InchesToPoints(inches As Double) As Double
            Return inches * 72.0
        End Function

        ''' <summary>Closes every open workbook without saving.</summary>
        Public Sub Quit()
            ' No prompt about unsaved changes is shown, whatever DisplayAlerts holds. Excel, when
            ' alerts are on, asks about each changed workbook before quitting.
            For Each book As ExcelWorkbook In openBooks.Items.ToArray()
                book.Close(False)
            Next
        End Sub
    End Class

    Public Class ExcelWorkbooks
        Private ReadOnly app As ExcelApplication
        Friend ReadOnly Items As New List(Of ExcelWorkbook)()

        Friend Sub New(owner As ExcelApplication)
            app = owner
        End Sub

        ''' <summary>A new workbook with one empty sheet, as Excel makes it.</summary>
        Public Function Add() As ExcelWorkbook
            Dim xl As New XLWorkbook()
            xl.Worksheets.Add("Sheet1")
            Return Register(New ExcelWorkbook(app, xl, ""))
        End Function

        Public Function Open(fileName As String) As ExcelWorkbook
            Dim fullPath As String = Path.GetFullPath(fileName)
            Return Register(New ExcelWorkbook(app, New XLWorkbook(fullPath), fullPath))
        End Function

        Private Function Register(book As ExcelWorkbook) As ExcelWorkbook
            Items.Add(book)
            app.ActiveSheet = book.Worksheets(1)
            Return book
        End Function
    End Class

    Public Class ExcelWorkbook
        Private ReadOnly app As ExcelApplication
        Private xl As XLWorkbook
        Private filePath As String
        Private ReadOnly sheets As New Dictionary(Of IXLWorksheet, ExcelWorksheet)()

        Friend Sub New(owner As ExcelApplication, book As XLWorkbook, path As String)
            app = owner
            xl = book
            filePath = path
        End Sub

        ''' <summary>index is the 1-based position or the sheet name.</summary>
        Public ReadOnly Property Worksheets(index As Object) As ExcelWorksheet
            Get
                Dim sheet As IXLWorksheet
                If TypeOf index Is String Then
                    sheet = xl.Worksheet(CStr(index))
                Else
                    sheet = xl.Worksheet(CInt(index))
                End If
                If Not sheets.ContainsKey(sheet) Then sheets(sheet) = New ExcelWorksheet(app, sheet)
                Return sheets(sheet)
            End Get
        End Property

        ''' <summary>fileFormat 51 is .xlsx, the only format ClosedXML writes.</summary>
        Public Sub SaveAs(fileName As String, Optional fileFormat As Object = Nothing)
            If fileFormat IsNot Nothing AndAlso CInt(fileFormat) <> 51 Then
                Throw New NotSupportedException("Only the .xlsx format (51) can be written.")
            End If
            filePath = Path.GetFullPath(fileName)
            xl.SaveAs(filePath)
        End Sub

        Public Sub Save()
            If filePath = "" Then Throw New InvalidOperationException("The workbook has no file name yet; use SaveAs.")
            xl.SaveAs(filePath)
        End Sub

        Public Sub Close(Optional saveChanges As Object = Nothing)
            If xl Is Nothing Then Return
            ' When saveChanges is omitted, the workbook closes without saving. Excel in that case
            ' asks the user whether to save a changed workbook.
            If saveChanges IsNot Nothing AndAlso CBool(saveChanges) Then Save()
            xl.Dispose()
            xl = Nothing
            app.Workbooks.Items.Remove(Me)
        End Sub

        ''' <summary>type 0 is PDF (1, XPS, is not written); every sheet is printed in order.</summary>
        Public Sub ExportAsFixedFormat(type As Integer, fileName As String, Optional quality As Object = Nothing,
                                       Optional includeDocProperties As Object = Nothing, Optional ignorePrintAreas As Object = Nothing)
            If type <> 0 Then Throw New NotSupportedException("Only PDF (type 0) is written.")
            ' quality and includeDocProperties are accepted but ignored here. Excel uses them for
            ' the output quality and to write document properties into the PDF.
            ExcelPdfWriter.Write(xl.Worksheets.ToList(), fileName, ignorePrintAreas IsNot Nothing AndAlso CBool(ignorePrintAreas))
        End Sub
    End Class

    Public Class ExcelWorksheet
        Private ReadOnly app As ExcelApplication
        Friend ReadOnly Sheet As IXLWorksheet

        Friend Sub New(owner As ExcelApplication, ws As IXLWorksheet)
            app = owner
            Sheet = ws
        End Sub

        Public Property Name As String
            Get
                Return Sheet.Name
            End Get
            Set(value As String)
                Sheet.Name = value
            End Set
        End Property

        Public Property DisplayRightToLeft As Boolean
            Get
                Return Sheet.RightToLeft
            End Get
            Set(value As Boolean)
                Sheet.RightToLeft = value
            End Set
        End Property

        Public ReadOnly Property PageSetup As ExcelPageSetup
            Get
                Return New ExcelPageSetup(Sheet)
            End Get
        End Property

        Public ReadOnly Property Shapes As ExcelShapes
            Get
                Return New ExcelShapes(Sheet)
            End Get
        End Property

        Public ReadOnly Property Cells(row As Integer, column As Integer) As ExcelRange
            Get
                Return New ExcelRange(Sheet.Range(row, column, row, column))
            End Get
        End Property

        ''' <summary>An "A1:B2" address, or two cells (ExcelRange) spanning the range.</summary>
        Public ReadOnly Property Range(cell1 As Object, Optional cell2 As Object = Nothing) As ExcelRange
            Get
                Dim first As IXLRange = If(TypeOf cell1 Is ExcelRange, DirectCast(cell1, ExcelRange).Target, Sheet.Range(CStr(cell1)))
                If cell2 Is Nothing Then Return New ExcelRange(first)
                Dim last As IXLRange = If(TypeOf cell2 Is ExcelRange, DirectCast(cell2, ExcelRange).Target, Sheet.Range(CStr(cell2)))
                Return New ExcelRange(Sheet.Range(first.FirstCell(), last.LastCell()))
            End Get
        End Property

        Public ReadOnly Property Columns(index As Integer) As ExcelColumn
            Get
                Return New ExcelColumn(Sheet.Column(index))
            End Get
        End Property

        Public ReadOnly Property Rows(index As Integer) As ExcelRow
            Get
                Return New ExcelRow(Sheet.Row(index))
            End Get
        End Property

        Public Sub Activate()
            app.ActiveSheet = Me
        End Sub

        Public Sub ExportAsFixedFormat(type As Integer, fileName As String, Optional quality As Object = Nothing,
                                       Optional includeDocProperties As Object = Nothing, Optional ignorePrintAreas As Object = Nothing)
            If type <> 0 Then Throw New NotSupportedException("Only PDF (type 0) is written.")
            ExcelPdfWriter.Write(New List(Of IXLWorksheet) From {Sheet}, fileName, ignorePrintAreas IsNot Nothing AndAlso CBool(ignorePrintAreas))
        End Sub
    End Class

    Public Class ExcelWindow
        Private ReadOnly app As ExcelApplication

        Friend Sub New(owner As ExcelApplication)
            app = owner
        End Sub

        Public Property Zoom As Object
            Get
                Return app.ActiveSheet.Sheet.SheetView.ZoomScale
            End Get
            Set(value As Object)
                app.ActiveSheet.Sheet.SheetView.ZoomScale = CInt(value)
            End Set
        End Property

        Public Property DisplayGridlines As Boolean
            Get
                Return app.ActiveSheet.Sheet.ShowGridLines
            End Get
            Set(value As Boolean)
                app.ActiveSheet.Sheet.ShowGridLines = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Excel's constants: Orientation 1 portrait / 2 landscape; PaperSize 9 A4, 8 A3, 1 Letter;
    ''' margins in points; FitToPages* False means "not limited".
    ''' </summary>
    Public Class ExcelPageSetup
        Private ReadOnly ws As IXLWorksheet

        Friend Sub New(sheet As IXLWorksheet)
            ws = sheet
        End Sub

        Public Property Orientation As Integer
            Get
                Return If(ws.PageSetup.PageOrientation = XLPageOrientation.Landscape, 2, 1)
            End Get
            Set(value As Integer)
                ws.PageSetup.PageOrientation = If(value = 2, XLPageOrientation.Landscape, XLPageOrientation.Portrait)
            End Set
        End Property

        Public Property PaperSize As Integer
            Get
                Return CInt(ws.PageSetup.PaperSize)
            End Get
            Set(value As Integer)
                ' ClosedXML's XLPaperSize values are Excel's xlPaperSize numbers.
                ws.PageSetup.PaperSize = CType(value, XLPaperSize)
            End Set
        End Property

        ''' <summary>False switches scaling off so FitToPagesWide/Tall apply; a number is a percentage.</summary>
        Public Property Zoom As Object
            Get
                Return If(ws.PageSetup.PagesWide > 0 OrElse ws.PageSetup.PagesTall > 0, CObj(False), CObj(ws.PageSetup.Scale))
            End Get
            Set(value As Object)
                If TypeOf value Is Boolean Then
                    If CBool(value) Then ws.PageSetup.Scale = 100
                Else
                    ws.PageSetup.Scale = CInt(value)
                End If
            End Set
        End Property

        Public Property FitToPagesWide As Object
            Get
                Return ws.PageSetup.PagesWide
            End Get
            Set(value As Object)
                ws.PageSetup.PagesWide = If(TypeOf value Is Boolean, 0, CInt(value))
            End Set
        End Property

        Public Property FitToPagesTall As Object
            Get
                Return ws.PageSetup.PagesTall
            End Get
            Set(value As Object)
                ws.PageSetup.PagesTall = If(TypeOf value Is Boolean, 0, CInt(value))
            End Set
        End Property

        Public Property TopMargin As Double
            Get
                Return ws.PageSetup.Margins.Top * 72.0
            End Get
            Set(value As Double)
                ws.PageSetup.Margins.Top = value / 72.0
            End Set
        End Property

        Public Property BottomMargin As Double
            Get
                Return ws.PageSetup.Margins.Bottom * 72.0
            End Get
            Set(value As Double)
                ws.PageSetup.Margins.Bottom = value / 72.0
            End Set
        End Property

        Public Property LeftMargin As Double
            Get
                Return ws.PageSetup.Margins.Left * 72.0
            End Get
            Set(value As Double)
                ws.PageSetup.Margins.Left = value / 72.0
            End Set
        End Property

        Public Property RightMargin As Double
            Get
                Return ws.PageSetup.Margins.Right * 72.0
            End Get
            Set(value As Double)
                ws.PageSetup.Margins.Right = value / 72.0
            End Set
        End Property

        Public Property HeaderMargin As Double
            Get
                Return ws.PageSetup.Margins.Header * 72.0
            End Get
            Set(value As Double)
                ws.PageSetup.Margins.Header = value / 72.0
            End Set
        End Property

        Public Property FooterMargin As Double
            Get
                Return ws.PageSetup.Margins.Footer * 72.0
            End Get
            Set(value As Double)
                ws.PageSetup.Margins.Footer = value / 72.0
            End Set
        End Property

        Public Property CenterHorizontally As Boolean
            Get
                Return ws.PageSetup.CenterHorizontally
            End Get
            Set(value As Boolean)
                ws.PageSetup.CenterHorizontally = value
            End Set
        End Property

        ''' <summary>An address such as "$A$1:$I$20"; it replaces any earlier print area.</summary>
        Public Property PrintArea As String
            Get
                Dim area As IXLRange = ws.PageSetup.PrintAreas.FirstOrDefault()
                Return If(area Is Nothing, "", area.RangeAddress.ToStringFixed())
            End Get
            Set(value As String)
                ws.PageSetup.PrintAreas.Clear()
                ws.PageSetup.PrintAreas.Add(value.Replace("$", ""))
            End Set
        End Property
    End Class

    Public Class ExcelShapes
        Private ReadOnly ws As IXLWorksheet

        Friend Sub New(sheet As IXLWorksheet)
            ws = sheet
        End Sub

        ''' <summary>
        ''' Position and size are in points from the sheet's top-left corner (for a right-to-left
        ''' sheet, from column A's outer edge, as Range.Left measures). The picture is always
        ''' embedded, so linkToFile and saveWithDocument change nothing.
        ''' </summary>
        Public Function AddPicture(fileName As String, linkToFile As Object, saveWithDocument As Object,
                                   left As Double, top As Double, width As Double, height As Double) As Object
            ' Excel keeps shapes on the sheet: a position left of or above A1 becomes 0.
            Return ws.AddPicture(fileName).MoveTo(ExcelUnits.PointsToPixels(Math.Max(0.0, left)), ExcelUnits.PointsToPixels(Math.Max(0.0, top))) _
                     .WithSize(ExcelUnits.PointsToPixels(width), ExcelUnits.PointsToPixels(height))
        End Function
    End Class

    Public Class ExcelColumn
        Private ReadOnly col As IXLColumn

        Friend Sub New(column As IXLColumn)
            col = column
        End Sub

        ''' <summary>In characters, as Excel counts column widths.</summary>
        Public Property ColumnWidth As Double
            Get
                Return col.Width
            End Get
            Set(value As Double)
                col.Width = value
            End Set
        End Property

        Public Property NumberFormat As String
            Get
                Return col.Style.NumberFormat.Format
            End Get
            Set(value As String)
                col.Style.NumberFormat.Format = value
            End Set
        End Property
    End Class

    Public Class ExcelRow
        Private ReadOnly row As IXLRow

        Friend Sub New(sheetRow As IXLRow)
            row = sheetRow
        End Sub

        ''' <summary>In points.</summary>
        Public Property RowHeight As Double
            Get
                Return row.Height
            End Get
            Set(value As Double)
                row.Height = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A block of cells. Setting a property sets it on every cell of the block, as Excel does.
    ''' Alignment constants: -4108 centre, -4131 left, -4152 right, -4160 top, -4107 bottom.
    ''' </summary>
    Public Class ExcelRange
        Friend ReadOnly Target As IXLRange

        Friend Sub New(range As IXLRange)
            Target = range
        End Sub

        Public Property Value As Object
            Get
                ' Only the first cell is read, and it always comes back as a String. Excel's Value
                ' gives a Double, Date, Boolean or String for one cell, and a two-dimensional
                ' array for a larger range.
                Return Target.FirstCell().Value.ToString()
            End Get
            Set(v As Object)
                For Each cell As IXLCell In Target.Cells()
                    ' Each cell gets the same value, converted once per cell. Excel instead
                    ' spreads a two-dimensional array over the cells, which this loop does not do.
                    cell.Value = XLCellValue.FromObject(v, CultureInfo.CurrentCulture)
                Next
            End Set
        End Property

        Public ReadOnly Property Font As ExcelFont
            Get
                Return New ExcelFont(Target)
            End Get
        End Property

        Public ReadOnly Property Interior As ExcelInterior
            Get
                Return New ExcelInterior(Target)
            End Get
        End Property

        ''' <summary>Without an index, all edges of every cell; 7-10 are the outer left, top, bottom and right edges.</summary>
        Public ReadOnly Property Borders(Optional index As Integer = 0) As ExcelBorders
            Get
                Return New ExcelBorders(Target, index)
            End Get
        End Property

        Public ReadOnly Property Rows As ExcelRangeRows
            Get
                Return New ExcelRangeRows(Target)
            End Get
        End Property

        Public Property HorizontalAlignment As Integer
            Get
                Select Case Target.Style.Alignment.Horizontal
                    Case XLAlignmentHorizontalValues.Center : Return -4108
                    Case XLAlignmentHorizontalValues.Left : Return -4131
                    Case XLAlignmentHorizontalValues.Right : Return -4152
                    Case Else : Return 1
                End Select
            End Get
            Set(value As Integer)
                Select Case value
                    Case -4108 : Target.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                    Case -4131 : Target.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Left
                    Case -4152 : Target.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Right
                    ' Every other constant, such as justify or distributed, becomes General here,
                    ' whereas Excel applies those alignments.
                    Case Else : Target.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.General
                End Select
            End Set
        End Property

        Public Property VerticalAlignment As Integer
            Get
                Select Case Target.Style.Alignment.Vertical
                    Case XLAlignmentVerticalValues.Center : Return -4108
                    Case XLAlignmentVerticalValues.Top : Return -4160
                    Case Else : Return -4107
                End Select
            End Get
            Set(value As Integer)
                Select Case value
                    Case -4108 : Target.Style.Alignment.Vertical = XLAlignmentVerticalValues.Center
                    Case -4160 : Target.Style.Alignment.Vertical = XLAlignmentVerticalValues.Top
                    ' Any vertical constant other than centre and top, such as justify or
                    ' distributed, becomes Bottom here, unlike Excel, which applies it.
                    Case Else : Target.Style.Alignment.Vertical = XLAlignmentVerticalValues.Bottom
                End Select
            End Set
        End Property

        Public Property WrapText As Boolean
            Get
                Return Target.Style.Alignment.WrapText
            End Get
            Set(value As Boolean)
                Target.Style.Alignment.WrapText = value
            End Set
        End Property

        Public Sub Merge()
            Target.Merge()
        End Sub

        ''' <summary>Distance in points from the sheet's left edge (column A side).</summary>
        Public ReadOnly Property Left As Double
            Get
                Return ExcelUnits.ColumnsWidthPoints(Target.Worksheet, 1, Target.RangeAddress.FirstAddress.ColumnNumber - 1)
            End Get
        End Property

        Public ReadOnly Property Top As Double
            Get
                Return ExcelUnits.RowsHeightPoints(Target.Worksheet, 1, Target.RangeAddress.FirstAddress.RowNumber - 1)
            End Get
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return ExcelUnits.ColumnsWidthPoints(Target.Worksheet, Target.RangeAddress.FirstAddress.ColumnNumber, Target.RangeAddress.LastAddress.ColumnNumber)
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return ExcelUnits.RowsHeightPoints(Target.Worksheet, Target.RangeAddress.FirstAddress.RowNumber, Target.RangeAddress.LastAddress.RowNumber)
            End Get
        End Property
    End Class

    Public Class ExcelRangeRows
        Private ReadOnly target As IXLRange

        Friend Sub New(range As IXLRange)
            target = range
        End Sub

        ''' <summary>
        ''' Sets each row's height to what its tallest wrapped cell in the range needs, measured with
        ''' the cell's font at its column width, and never below Excel's default 15 points.
        ''' </summary>
        Public Sub AutoFit()
            Using measureBitmap As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(measureBitmap)
                g.PageUnit = GraphicsUnit.Pixel
                For Each rangeRow As IXLRangeRow In target.Rows()
                    Dim needed As Double = 15.0
                    For Each cell As IXLCell In rangeRow.Cells()
                        Dim text As String = cell.GetFormattedString(CultureInfo.CurrentCulture)
                        If text = "" Then Continue For
                        Dim widthPoints As Single = CSng(ExcelUnits.ColumnsWidthPoints(cell.Worksheet, cell.Address.ColumnNumber, cell.Address.ColumnNumber))
                        Using cellFont As Font = ExcelUnits.CreateFont(cell.Style.Font, 1.0F)
                            Dim size As SizeF = g.MeasureString(text, cellFont, CInt(Math.Max(1.0F, widthPoints - 4.0F)))
                            needed = Math.Max(needed, size.Height + 4.0)
                        End Using
                    Next
                    rangeRow.WorksheetRow().Height = needed
                Next
            End Using
        End Sub
    End Class

    ''' <summary>Color is an OLE colour number (0x00BBGGRR), as ColorTranslator.ToOle gives.</summary>
    Public Class ExcelFont
        Private ReadOnly target As IXLRange

        Friend Sub New(range As IXLRange)
            target = range
        End Sub

        Public Property Name As String
            Get
                Return target.Style.Font.FontName
            End Get
            Set(value As String)
                target.Style.Font.FontName = value
            End Set
        End Property

        Public Property Bold As Boolean
            Get
                Return target.Style.Font.Bold
            End Get
            Set(value As Boolean)
                target.Style.Font.Bold = value
            End Set
        End Property

        Public Property Size As Double
            Get
                Return target.Style.Font.FontSize
            End Get
            Set(value As Double)
                target.Style.Font.FontSize = value
            End Set
        End Property

        Public Property Color As Integer
            Get
                Return ColorTranslator.ToOle(target.Style.Font.FontColor.Color)
            End Get
            Set(value As Integer)
                target.Style.Font.FontColor = XLColor.FromColor(ColorTranslator.FromOle(value))
            End Set
        End Property
    End Class

    Public Class ExcelInterior
        Private ReadOnly target As IXLRange

        Friend Sub New(range As IXLRange)
            target = range
        End Sub

        Public Property Color As Integer
            Get
                Return ColorTranslator.ToOle(target.Style.Fill.BackgroundColor.Color)
            End Get
            Set(value As Integer)
                target.Style.Fill.BackgroundColor = XLColor.FromColor(ColorTranslator.FromOle(value))
            End Set
        End Property
    End Class

    ''' <summary>
    ''' LineStyle 1 is a continuous line, -4142 none. Weight 1 hairline, 2 thin, 3 and -4138 medium,
    ''' 4 thick.
    ''' </summary>
    Public Class ExcelBorders
        Private ReadOnly target As IXLRange
        Private ReadOnly edge As Integer

        Friend Sub New(range As IXLRange, index As Integer)
            target = range
            edge = index
        End Sub

        ''' <summary>
        ''' Each Borders call builds a new object, so this field starts at Thin and LineStyle reads
        ''' back 1 unless it was set on the same object. Excel instead reports the cells' actual
        ''' border style.
        ''' </summary>
        Private lineStyleValue As XLBorderStyleValues = XLBorderStyleValues.Thin

        Public Property LineStyle As Integer
            Get
                Return If(lineStyleValue = XLBorderStyleValues.None, -4142, 1)
            End Get
            Set(value As Integer)
                ' Only "none" is told apart: dashed, dotted, double and Excel's other line styles
                ' all become a thin continuous line here.
                lineStyleValue = If(value = -4142, XLBorderStyleValues.None, XLBorderStyleValues.Thin)
                ApplyStyle(lineStyleValue)
            End Set
        End Property

        ''' <summary>
        ''' Weight can only be set here, while Excel's Borders.Weight can also be read.
        ''' </summary>
        Public WriteOnly Property Weight As Integer
            Set(value As Integer)
                Select Case value
                    Case 1 : ApplyStyle(XLBorderStyleValues.Hair)
                    Case 3, -4138 : ApplyStyle(XLBorderStyleValues.Medium)
                    Case 4 : ApplyStyle(XLBorderStyleValues.Thick)
                    Case Else : ApplyStyle(XLBorderStyleValues.Thin)
                End Select
            End Set
        End Property

        Public WriteOnly Property Color As Integer
            Set(value As Integer)
                Dim c As XLColor = XLColor.FromColor(ColorTranslator.FromOle(value))
                Dim b As IXLBorder = target.Style.Border
                Select Case edge
                    Case 7 : b.LeftBorderColor = c
                    Case 8 : b.TopBorderColor = c
                    Case 9 : b.BottomBorderColor = c
                    Case 10 : b.RightBorderColor = c
                    Case Else
                        b.OutsideBorderColor = c
                        b.InsideBorderColor = c
                End Select
            End Set
        End Property

        Private Sub ApplyStyle(style As XLBorderStyleValues)
            Dim b As IXLBorder = target.Style.Border
            ' Any index outside 7-10 styles every outer and inner edge here, and the Color setter
            ' does the same. This includes Excel's 11 and 12 (inside vertical and inside
            ' horizontal) and 5 and 6 (the diagonals). Excel touches only the edge named.
            Select Case edge
                Case 7 : b.LeftBorder = style
                Case 8 : b.TopBorder = style
                Case 9 : b.BottomBorder = style
                Case 10 : b.RightBorder = style
                Case Else
                    b.OutsideBorder = style
                    b.InsideBorder = style
            End Select
        End Sub
    End Class

    ''' <summary>Excel's units: column widths in characters (7 px each plus 5 px padding), row heights and positions in points.</summary>
    Friend Module ExcelUnits

        Friend Function PointsToPixels(points As Double) As Integer
            Return CInt(Math.Round(points * 96.0 / 72.0))
        End Function

        Friend Function ColumnWidthPoints(characters As Double) As Double
            If characters <= 0 Then Return 0
            Return Math.Truncate(characters * 7.0 + 5.0) * 72.0 / 96.0
        End Function

        Friend Function ColumnsWidthPoints(ws As IXLWorksheet, firstColumn As Integer, lastColumn As Integer) As Double
            Dim total As Double = 0
            For c As Integer = firstColumn To lastColumn
                total += ColumnWidthPoints(ws.Column(c).Width)
            Next
            Return total
        End Function

        Friend Function RowsHeightPoints(ws As IXLWorksheet, firstRow As Integer, lastRow As Integer) As Double
            Dim total As Double = 0
            For r As Integer = firstRow To lastRow
                total += ws.Row(r).Height
            Next
            Return total
        End Function

        ''' <summary>
        ''' A GDI+ font for a cell font, its size in points multiplied by scale. The font is sized in
        ''' world units (GraphicsUnit.Pixel with no page scaling), which the drawing code keeps equal
        ''' to points.
        ''' </summary>
        Friend Function CreateFont(cellFont As IXLFont, scale As Single) As Font
            Dim style As FontStyle = FontStyle.Regular
            If cellFont.Bold Then style = style Or FontStyle.Bold
            If cellFont.Italic Then style = style Or FontStyle.Italic
            Return New Font(cellFont.FontName, CSng(cellFont.FontSize) * scale, style, GraphicsUnit.Pixel)
        End Function

    End Module

End Namespace
