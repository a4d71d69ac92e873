' A button that paints itself as a rounded rectangle with a fill, a border and centered text.
' Mouse enter and leave events set a hover flag and invalidate the control, so OnPaint redraws
' with the hover fill. A disabled button uses fixed grey fill and text colors in place of the
' normal and hover ones. The constructor removes the flat border and visual-style background so
' that only the drawn shape shows.
Imports System.Drawing.Drawing2D

Public Class ZenletraRoundedButton
    Inherits Button

    Public Property Radius As Integer = 6
    Public Property BorderThickness As Single = 1.4F
    Public Property BorderColor As Color = Color.FromArgb(135, 153, 177)
    Public Property NormalBackColor As Color = Color.White
    Public Property HoverBackColor As Color = Color.FromArgb(245, 247, 250)
    Public Property NormalForeColor As Color = Color.FromArgb(60, 70, 85)

    ''' <summary>
    ''' Written only by the mouse enter and leave handlers and read only by OnPaint.
    ''' </summary>
    Private IsHovering As Boolean = False

    Public Sub New()
        Me.FlatStyle = FlatStyle.Flat
        Me.FlatAppearance.BorderSize = 0
        Me.UseVisualStyleBackColor = False
        Me.Cursor = Cursors.Hand
        Me.TabStop = False
        ' Double buffering reduces flicker when each hover change triggers a full repaint.
        Me.DoubleBuffered = True
        Me.BackColor = Color.Transparent
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        IsHovering = True
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        IsHovering = False
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
        pevent.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' The rectangle is inset by one pixel on each side to keep the 1.4-wide border inside the
        ' control's edges: a 100x30 button gives a rectangle at 1,1 of size 98x28.
        Dim rect As New RectangleF(1, 1, Me.Width - 2, Me.Height - 2)
        Dim fillCol As Color = If(IsHovering, HoverBackColor, NormalBackColor)
        ' The disabled color overrides the hover color even while the mouse is over the button.
        If Not Me.Enabled Then fillCol = Color.FromArgb(246, 247, 249)

        Using path As GraphicsPath = CreateButtonPath(rect, Radius)
            Using bBrush As New SolidBrush(fillCol)
                pevent.Graphics.FillPath(bBrush, path)
            End Using
            Using bPen As New Pen(BorderColor, BorderThickness)
                pevent.Graphics.DrawPath(bPen, path)
            End Using
        End Using

        Dim txtColor As Color = NormalForeColor
        If Not Me.Enabled Then txtColor = Color.FromArgb(165, 172, 183)
        TextRenderer.DrawText(pevent.Graphics, Me.Text, Me.Font, Rectangle.Round(rect), txtColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
    End Sub

    ''' <summary>
    ''' Builds the outline from four quarter-circle arcs of diameter 2*radius, clockwise from the
    ''' top-left corner at 180 degrees, and AddArc joins them with straight edges. With radius 6, d
    ''' is 12, so the top-right arc starts at x = Right - 12.
    ''' </summary>
    Private Function CreateButtonPath(rect As RectangleF, radius As Single) As GraphicsPath
        Dim gp As New GraphicsPath()
        Dim d = radius * 2.0F
        gp.AddArc(rect.X, rect.Y, d, d, 180, 90)
        gp.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        gp.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        gp.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        gp.CloseFigure()
        Return gp
    End Function
End Class
