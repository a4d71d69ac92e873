' Fills the panel's client area with a fixed vertical two-color gradient on every paint.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class LoginBrandPanel : Inherits Panel

    Public Sub New()
        DoubleBuffered = True
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Using grad As New LinearGradientBrush(ClientRectangle, Color.FromArgb(8, 31, 78), Color.FromArgb(20, 78, 145), LinearGradientMode.Vertical)
            e.Graphics.FillRectangle(grad, ClientRectangle)
        End Using
        ' Called after the fill so Paint handlers draw over the gradient.
        MyBase.OnPaint(e)
    End Sub

End Class
