' Stand-in for System.Windows.Forms.DataVisualization.dll, the .NET Framework's chart control. Mono ships that assembly
' only as a shell (a ChartArea has no axes, so the first chart 003 builds throws). 003 compiles against the reference
' assembly; at run time this one, copied beside WhatsAppSenderPro.exe, answers in its place (Mono looks in the
' program's folder before its own). It holds only the members 003 uses, with the framework's enum values, and draws
' what they describe: lines with markers, columns and stacked columns, pies and doughnuts, value labels, category
' labels, value grid lines and a legend.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Linq
Imports System.Windows.Forms

Namespace System.Windows.Forms.DataVisualization.Charting

    Public Enum SeriesChartType
        Point = 0 : FastPoint = 1 : Bubble = 2 : Line = 3 : Spline = 4 : StepLine = 5 : FastLine = 6 : Bar = 7
        StackedBar = 8 : StackedBar100 = 9 : Column = 10 : StackedColumn = 11 : StackedColumn100 = 12 : Area = 13
        SplineArea = 14 : StackedArea = 15 : StackedArea100 = 16 : Pie = 17 : Doughnut = 18
    End Enum
    Public Enum AxisEnabled
        Auto = 0 : [True] = 1 : [False] = 2
    End Enum
    Public Enum AxisType
        Primary = 0 : Secondary = 1
    End Enum
    Public Enum MarkerStyle
        None = 0 : Square = 1 : Circle = 2 : Diamond = 3 : Triangle = 4 : Cross = 5
    End Enum
    <Flags> Public Enum AntiAliasingStyles
        None = 0 : Text = 1 : Graphics = 2 : All = 3
    End Enum
    Public Enum TextAntiAliasingQuality
        Normal = 0 : High = 1 : SystemDefault = 2
    End Enum
    Public Enum ChartColorPalette
        None = 0 : Bright = 1 : Grayscale = 2 : Excel = 3 : Light = 4 : Pastel = 5 : EarthTones = 6 : SemiTransparent = 7
        Berry = 8 : Chocolate = 9 : Fire = 10 : SeaGreen = 11 : BrightPastel = 12
    End Enum
    <Flags> Public Enum LabelAutoFitStyles
        None = 0 : IncreaseFont = 1 : DecreaseFont = 2 : StaggeredLabels = 4 : LabelsAngleStep30 = 8 : LabelsAngleStep45 = 16
        LabelsAngleStep90 = 32 : WordWrap = 64
    End Enum
    Public Enum LabelOutsidePlotAreaStyle
        Yes = 0 : No = 1 : [Partial] = 2
    End Enum
    <Flags> Public Enum LabelAlignmentStyles
        Top = 1 : Bottom = 2 : Right = 4 : Left = 8 : TopLeft = 16 : TopRight = 32 : BottomLeft = 64 : BottomRight = 128
        Center = 256
    End Enum
    Public Enum Docking
        Top = 0 : Right = 1 : Bottom = 2 : Left = 3
    End Enum

    Public Class ChartElement
    End Class

    Public Class ChartNamedElement
        Inherits ChartElement
        Public Overridable Property Name As String = ""
    End Class

    ''' <summary>A change to the collection repaints the chart that owns it.</summary>
    Public Class ChartElementCollection(Of T)
        Inherits Collection(Of T)
        Friend Owner As Control

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            Owner?.Invalidate()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            Owner?.Invalidate()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            Owner?.Invalidate()
        End Sub
    End Class

    Public Class ChartNamedElementCollection(Of T As ChartNamedElement)
        Inherits ChartElementCollection(Of T)

        Default Public Overloads ReadOnly Property Item(name As String) As T
            Get
                Dim found = Me.FirstOrDefault(Function(x) x.Name = name)
                If found Is Nothing Then Throw New ArgumentException("No chart element named '" & name & "'.")
                Return found
            End Get
        End Property
    End Class

    Public Class ChartAreaCollection
        Inherits ChartNamedElementCollection(Of ChartArea)
    End Class

    Public Class SeriesCollection
        Inherits ChartNamedElementCollection(Of Series)
    End Class

    Public Class LegendCollection
        Inherits ChartNamedElementCollection(Of Legend)
    End Class

    Public Class Grid
        Public Property Enabled As Boolean = True
        Public Property LineColor As Color = Color.Black
    End Class

    Public Class LabelStyle
        Inherits ChartElement
        Public Property Angle As Integer
        Public Property Font As Font = SystemFonts.DefaultFont
        Public Property ForeColor As Color = Color.Black
        Public Property Format As String = ""
        Public Property IsStaggered As Boolean
    End Class

    Public Class Axis
        Inherits ChartNamedElement
        Public Property Enabled As AxisEnabled = AxisEnabled.Auto
        Public Property Interval As Double
        Public Property IsLabelAutoFit As Boolean = True
        Public Property IsReversed As Boolean
        Public Property IsStartedFromZero As Boolean = True
        Public Property LabelAutoFitStyle As LabelAutoFitStyles
        Public Property LineColor As Color = Color.Black
        Public Property Minimum As Double = Double.NaN
        Public ReadOnly Property LabelStyle As New LabelStyle()
        Public ReadOnly Property MajorGrid As New Grid()
    End Class

    Public Class ChartArea
        Inherits ChartNamedElement
        Public Sub New()
        End Sub
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public Property BackColor As Color = Color.Empty
        Public ReadOnly Property AxisX As New Axis()
        Public ReadOnly Property AxisY As New Axis()
        Public ReadOnly Property AxisY2 As New Axis()
    End Class

    Public Class Legend
        Inherits ChartNamedElement
        Public Sub New()
        End Sub
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public Property Alignment As StringAlignment = StringAlignment.Near
        Public Property Docking As Docking = Docking.Right
        Public Property Font As Font = SystemFonts.DefaultFont
    End Class

    ''' <summary>
    ''' Nothing in this stub reads these settings, so overlapping labels stay where they are drawn;
    ''' the real chart moves them apart.
    ''' </summary>
    Public Class SmartLabelStyle
        Public Property AllowOutsidePlotArea As LabelOutsidePlotAreaStyle = LabelOutsidePlotAreaStyle.[Partial]
        Public Property Enabled As Boolean = True
        Public Property MovingDirection As LabelAlignmentStyles
    End Class

    ''' <summary>Settings shared by a series and its points; the string indexer holds custom properties such as DoughnutRadius.</summary>
    Public Class DataPointCustomProperties
        Inherits ChartNamedElement
        Private ReadOnly custom As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(name As String) As String
            Get
                Dim value As String = Nothing
                Return If(custom.TryGetValue(name, value), value, "")
            End Get
            Set(value As String)
                custom(name) = value
            End Set
        End Property

        Public Property BorderWidth As Integer = 1
        Public Property Color As Color = Color.Empty
        Public Property Font As Font = SystemFonts.DefaultFont
        Public Property IsValueShownAsLabel As Boolean
        Public Property Label As String = ""
        Public Property LabelForeColor As Color = Color.Black
        Public Property MarkerSize As Integer = 5
        Public Property MarkerStyle As MarkerStyle = MarkerStyle.None
        ''' <summary>
        ''' ToolTip is stored but never shown here; the real chart displays it when the pointer
        ''' rests on the point.
        ''' </summary>
        Public Property ToolTip As String = ""
    End Class

    Public Class DataPoint
        Inherits DataPointCustomProperties
        Public Property AxisLabel As String = ""
        Public Property XValue As Double
        Public Property YValues As Double() = {0.0}
    End Class

    Public Class DataPointCollection
        Inherits ChartElementCollection(Of DataPoint)

        ''' <summary>Adds a point; a text X value becomes its category label. Returns its index.</summary>
        Public Function AddXY(xValue As Object, ParamArray yValue As Object()) As Integer
            Dim point As New DataPoint With {
                .YValues = yValue.Select(Function(v) Convert.ToDouble(v)).DefaultIfEmpty(0.0).ToArray(),
                .XValue = If(TypeOf xValue Is String, Count + 1, Convert.ToDouble(xValue)),
                .AxisLabel = If(TypeOf xValue Is String, CStr(xValue), "")
            }
            Add(point)
            Return Count - 1
        End Function
    End Class

    Public Class Series
        Inherits DataPointCustomProperties
        Public Sub New()
        End Sub
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Points As New DataPointCollection()
        Public ReadOnly Property SmartLabelStyle As New SmartLabelStyle()
        Public Property ChartType As SeriesChartType = SeriesChartType.Column
        Public Property YAxisType As AxisType = AxisType.Primary
    End Class

    Public Class Chart
        Inherits Control

        Private Shared ReadOnly PaletteColors As Color() = {
            Color.FromArgb(65, 140, 240), Color.FromArgb(252, 180, 65), Color.FromArgb(224, 64, 10), Color.FromArgb(5, 100, 146),
            Color.FromArgb(191, 191, 191), Color.FromArgb(26, 59, 105), Color.FromArgb(255, 227, 130), Color.FromArgb(18, 156, 221)}

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            ChartAreas.Owner = Me
            Series.Owner = Me
            Legends.Owner = Me
        End Sub

        Public ReadOnly Property ChartAreas As New ChartAreaCollection()
        Public ReadOnly Property Series As New SeriesCollection()
        Public ReadOnly Property Legends As New LegendCollection()
        Public Property AntiAliasing As AntiAliasingStyles = AntiAliasingStyles.All
        ''' <summary>
        ''' Palette is ignored here: ColorOf always picks from the fixed PaletteColors list, whereas
        ''' the real chart colours series from whichever palette is chosen.
        ''' </summary>
        Public Property Palette As ChartColorPalette = ChartColorPalette.BrightPastel
        ''' <summary>
        ''' This setting and the Text flag of AntiAliasing are never read, so text is not
        ''' anti-aliased on request as in the real chart; only the Graphics flag changes drawing.
        ''' </summary>
        Public Property TextAntiAliasingQuality As TextAntiAliasingQuality = TextAntiAliasingQuality.High

        Private Function ColorOf(item As DataPointCustomProperties, index As Integer) As Color
            Return If(item.Color.IsEmpty, PaletteColors(index Mod PaletteColors.Length), item.Color)
        End Function

        Private Shared Function LabelOf(point As DataPoint, series As Series) As String
            Dim text = If(point.Label <> "", point.Label, series.Label)
            If text = "" Then Return If(series.IsValueShownAsLabel, point.YValues(0).ToString("0.##"), "")
            Return text.Replace("#VALY", point.YValues(0).ToString("0.##")).Replace("#VALX", point.AxisLabel)
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            g.Clear(BackColor)
            g.SmoothingMode = If(AntiAliasing.HasFlag(AntiAliasingStyles.Graphics), SmoothingMode.AntiAlias, SmoothingMode.None)
            ' Only the first chart area, and further down only the first legend, is drawn; the
            ' real chart draws every area and legend in its collections.
            Dim area = ChartAreas.FirstOrDefault()
            Dim bounds = Rectangle.Inflate(ClientRectangle, -6, -6)
            If area Is Nothing OrElse Series.Count = 0 OrElse bounds.Width < 20 OrElse bounds.Height < 20 Then Return
            If Not area.BackColor.IsEmpty Then g.Clear(area.BackColor)

            Dim round = Series.FirstOrDefault(Function(s) s.ChartType = SeriesChartType.Pie OrElse s.ChartType = SeriesChartType.Doughnut)
            Dim legendItems As List(Of Tuple(Of String, Color)) =
                If(round IsNot Nothing,
                   round.Points.Select(Function(p, i) Tuple.Create(p.AxisLabel, ColorOf(p, i))).ToList(),
                   Series.Select(Function(s, i) Tuple.Create(s.Name, ColorOf(s, i))).ToList())
            If Legends.Count > 0 Then bounds = DrawLegend(g, Legends(0), legendItems, bounds)
            If round IsNot Nothing Then
                DrawRound(g, round, bounds)
            Else
                DrawCartesian(g, area, bounds)
            End If
        End Sub

        ''' <summary>Draws the legend on its docking side and returns what is left of the bounds.</summary>
        Private Function DrawLegend(g As Graphics, legend As Legend, items As List(Of Tuple(Of String, Color)), bounds As Rectangle) As Rectangle
            Dim rowHeight = CInt(legend.Font.GetHeight(g)) + 6
            Dim widths = items.Select(Function(it) CInt(g.MeasureString(it.Item1, legend.Font).Width) + 22).ToList()
            Dim vertical = legend.Docking = Docking.Left OrElse legend.Docking = Docking.Right
            Dim size As New Size(If(vertical, If(widths.Count = 0, 0, widths.Max()), widths.Sum()), If(vertical, rowHeight * items.Count, rowHeight))
            Dim origin As Point
            Dim along = Function(space As Integer, used As Integer) If(legend.Alignment = StringAlignment.Center, (space - used) \ 2, If(legend.Alignment = StringAlignment.Far, space - used, 0))
            Select Case legend.Docking
                Case Docking.Top
                    origin = New Point(bounds.Left + along(bounds.Width, size.Width), bounds.Top)
                    bounds = Rectangle.FromLTRB(bounds.Left, bounds.Top + size.Height, bounds.Right, bounds.Bottom)
                Case Docking.Bottom
                    origin = New Point(bounds.Left + along(bounds.Width, size.Width), bounds.Bottom - size.Height)
                    bounds = Rectangle.FromLTRB(bounds.Left, bounds.Top, bounds.Right, bounds.Bottom - size.Height)
                Case Docking.Left
                    origin = New Point(bounds.Left, bounds.Top + along(bounds.Height, size.Height))
                    bounds = Rectangle.FromLTRB(bounds.Left + size.Width, bounds.Top, bounds.Right, bounds.Bottom)
                Case Else
                    origin = New Point(bounds.Right - size.Width, bounds.Top + along(bounds.Height, size.Height))
                    bounds = Rectangle.FromLTRB(bounds.Left, bounds.Top, bounds.Right - size.Width, bounds.Bottom)
            End Select
            For i = 0 To items.Count - 1
                Using brush As New SolidBrush(items(i).Item2)
                    g.FillRectangle(brush, origin.X + 2, origin.Y + (rowHeight - 10) \ 2, 12, 10)
                End Using
                g.DrawString(items(i).Item1, legend.Font, Brushes.Black, origin.X + 18, origin.Y + 3)
                If vertical Then origin.Y += rowHeight Else origin.X += widths(i)
            Next
            Return bounds
        End Function

        Private Sub DrawRound(g As Graphics, series As Series, bounds As Rectangle)
            Dim total = series.Points.Sum(Function(p) Math.Max(0.0, p.YValues(0)))
            If total <= 0 Then Return
            Dim outside = series("PieLabelStyle").Equals("Outside", StringComparison.OrdinalIgnoreCase)
            Dim margin = If(outside, CInt(series.Font.GetHeight(g) * 2), 4)
            Dim diameter = Math.Max(10, Math.Min(bounds.Width, bounds.Height) - margin * 2)
            Dim circle As New RectangleF(bounds.Left + (bounds.Width - diameter) / 2.0F, bounds.Top + (bounds.Height - diameter) / 2.0F, diameter, diameter)
            Dim angle As Single = 0
            Single.TryParse(series("PieStartAngle"), angle)
            For i = 0 To series.Points.Count - 1
                Dim point = series.Points(i)
                Dim sweep = CSng(Math.Max(0.0, point.YValues(0)) / total * 360)
                Using brush As New SolidBrush(ColorOf(point, i))
                    g.FillPie(brush, circle.X, circle.Y, circle.Width, circle.Height, angle, sweep)
                End Using
                Dim label = LabelOf(point, series)
                If label <> "" AndAlso sweep > 0 Then
                    Dim middle = (angle + sweep / 2) * Math.PI / 180
                    Dim radius = diameter / 2.0 * If(outside, 1.15, 0.8)
                    Dim size = g.MeasureString(label, series.Font)
                    Dim x = circle.X + diameter / 2.0F + CSng(Math.Cos(middle) * radius) - size.Width / 2
                    Dim y = circle.Y + diameter / 2.0F + CSng(Math.Sin(middle) * radius) - size.Height / 2
                    Using brush As New SolidBrush(series.LabelForeColor)
                        g.DrawString(label, series.Font, brush, x, y)
                    End Using
                End If
                angle += sweep
            Next
            If series.ChartType = SeriesChartType.Doughnut Then
                Dim hole As Single = 60
                Single.TryParse(series("DoughnutRadius"), hole)
                Dim inner = diameter * hole / 100.0F
                Using brush As New SolidBrush(BackColor)
                    g.FillEllipse(brush, circle.X + (diameter - inner) / 2, circle.Y + (diameter - inner) / 2, inner, inner)
                End Using
            End If
        End Sub

        Private Sub DrawCartesian(g As Graphics, area As ChartArea, bounds As Rectangle)
            Dim count = Series.Max(Function(s) s.Points.Count)
            If count = 0 Then Return
            Dim stacked = Series.Where(Function(s) s.ChartType = SeriesChartType.StackedColumn).ToList()
            Dim top = Series.SelectMany(Function(s) s.Points.Select(Function(p) p.YValues(0))).DefaultIfEmpty(0).Max()
            For i = 0 To count - 1
                Dim index = i
                top = Math.Max(top, stacked.Where(Function(s) index < s.Points.Count).Sum(Function(s) s.Points(index).YValues(0)))
            Next
            ' If any series uses the secondary axis, every series is scaled and labelled against
            ' AxisY2 alone, unlike the real chart, which places each series on its own Y axis.
            Dim secondary = Series.Any(Function(s) s.YAxisType = AxisType.Secondary)
            Dim yAxis = If(secondary, area.AxisY2, area.AxisY)
            Dim bottom = If(Double.IsNaN(yAxis.Minimum), 0.0, yAxis.Minimum)
            If top <= bottom Then top = bottom + 1
            ' Interval, IsStartedFromZero, LabelStyle.Angle and the label auto-fit settings are
            ' not read: the range always runs from Minimum (or zero) in five equal steps, whereas
            ' the real chart honours a set Interval and rotates labels by Angle.
            Dim steps = 5
            Dim stepValue = Math.Max(1.0, Math.Ceiling((top - bottom) / steps))
            top = bottom + stepValue * steps

            Dim labelFont = yAxis.LabelStyle.Font
            Dim xFont = area.AxisX.LabelStyle.Font
            Dim yText = Function(v As Double) v.ToString(If(yAxis.LabelStyle.Format = "", "0.##", yAxis.LabelStyle.Format))
            Dim yLabelWidth = If(yAxis.Enabled = AxisEnabled.False, 0, CInt(g.MeasureString(yText(top), labelFont).Width) + 6)
            Dim xRows = If(area.AxisX.LabelStyle.IsStaggered, 2, 1)
            Dim plot = Rectangle.FromLTRB(bounds.Left + If(secondary, 4, yLabelWidth), bounds.Top + 4,
                                          bounds.Right - If(secondary, yLabelWidth, 4),
                                          bounds.Bottom - If(area.AxisX.Enabled = AxisEnabled.False, 0, CInt(xFont.GetHeight(g) * xRows) + 6))
            If plot.Width < 10 OrElse plot.Height < 10 Then Return
            Dim yOf = Function(v As Double) CSng(plot.Bottom - (v - bottom) / (top - bottom) * plot.Height)
            Dim slot = plot.Width / CSng(count)
            ' Points sit in equal slots by index, so XValue never affects position; the real chart
            ' places numeric X values along a scaled axis.
            Dim xOf = Function(i As Integer) plot.Left + slot * (If(area.AxisX.IsReversed, count - 1 - i, i) + 0.5F)

            For s = 0 To steps
                Dim v = bottom + stepValue * s
                If yAxis.MajorGrid.Enabled Then
                    Using pen As New Pen(yAxis.MajorGrid.LineColor)
                        g.DrawLine(pen, plot.Left, yOf(v), plot.Right, yOf(v))
                    End Using
                End If
                If yAxis.Enabled <> AxisEnabled.False Then
                    Dim text = yText(v)
                    Dim w = g.MeasureString(text, labelFont).Width
                    Using brush As New SolidBrush(yAxis.LabelStyle.ForeColor)
                        g.DrawString(text, labelFont, brush, If(secondary, plot.Right + 3, plot.Left - w - 3), yOf(v) - labelFont.GetHeight(g) / 2)
                    End Using
                End If
            Next
            Using pen As New Pen(area.AxisX.LineColor)
                g.DrawLine(pen, plot.Left, plot.Bottom, plot.Right, plot.Bottom)
            End Using

            Dim categories = Series.First(Function(s) s.Points.Count = count).Points
            If area.AxisX.Enabled <> AxisEnabled.False Then
                Using brush As New SolidBrush(area.AxisX.LabelStyle.ForeColor)
                    For i = 0 To count - 1
                        Dim text = If(categories(i).AxisLabel <> "", categories(i).AxisLabel, categories(i).XValue.ToString("0.##"))
                        Dim w = g.MeasureString(text, xFont).Width
                        g.DrawString(text, xFont, brush, xOf(i) - w / 2, plot.Bottom + 3 + If(xRows = 2 AndAlso i Mod 2 = 1, xFont.GetHeight(g), 0))
                    Next
                End Using
            End If

            Dim columns = Series.Where(Function(s) s.ChartType = SeriesChartType.Column).ToList()
            Dim stackBase(count - 1) As Double
            For si = 0 To Series.Count - 1
                Dim series As Series = Me.Series(si)
                Dim color = ColorOf(series, si)
                Dim points = series.Points
                Select Case series.ChartType
                    Case SeriesChartType.StackedColumn, SeriesChartType.Column
                        Dim width = slot * 0.6F / If(series.ChartType = SeriesChartType.Column, Math.Max(1, columns.Count), 1)
                        Dim shift = If(series.ChartType = SeriesChartType.Column, (columns.IndexOf(series) - (columns.Count - 1) / 2.0F) * width, 0)
                        For i = 0 To points.Count - 1
                            Dim low = If(series.ChartType = SeriesChartType.StackedColumn, stackBase(i), bottom)
                            Dim high = low + points(i).YValues(0)
                            If series.ChartType = SeriesChartType.StackedColumn Then stackBase(i) = high
                            Using brush As New SolidBrush(ColorOf(points(i), si))
                                If points(i).Color.IsEmpty Then brush.Color = color
                                g.FillRectangle(brush, xOf(i) + shift - width / 2, yOf(high), width, Math.Max(0, yOf(low) - yOf(high)))
                            End Using
                            DrawPointLabel(g, series, points(i), xOf(i) + shift, yOf(high))
                        Next
                    ' Every type other than Column and StackedColumn, including Bar, Area, Spline,
                    ' Point and the 100% stacks, is drawn here as straight lines with optional
                    ' markers, whereas the real chart draws each type in its own form.
                    Case Else
                        Dim spots = Enumerable.Range(0, points.Count).Select(Function(i) New PointF(xOf(i), yOf(points(i).YValues(0)))).ToArray()
                        If spots.Length > 1 Then
                            Using pen As New Pen(color, Math.Max(1, series.BorderWidth))
                                g.DrawLines(pen, spots)
                            End Using
                        End If
                        For i = 0 To spots.Length - 1
                            If series.MarkerStyle <> MarkerStyle.None Then
                                Dim m = Math.Max(2, series.MarkerSize)
                                Using brush As New SolidBrush(color)
                                    g.FillEllipse(brush, spots(i).X - m / 2.0F, spots(i).Y - m / 2.0F, m, m)
                                End Using
                            End If
                            DrawPointLabel(g, series, points(i), spots(i).X, spots(i).Y)
                        Next
                End Select
            Next
        End Sub

        Private Shared Sub DrawPointLabel(g As Graphics, series As Series, point As DataPoint, x As Single, y As Single)
            Dim label = LabelOf(point, series)
            If label = "" Then Return
            Dim size = g.MeasureString(label, series.Font)
            Using brush As New SolidBrush(series.LabelForeColor)
                g.DrawString(label, series.Font, brush, x - size.Width / 2, y - size.Height - 2)
            End Using
        End Sub
    End Class

End Namespace
