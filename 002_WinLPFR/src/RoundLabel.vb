' Label that fills and outlines a rounded rectangle in _BackColor, then draws Text over it.
' OnPaint takes the outline from _getRoundRectangle, paints it with antialiasing and renders the
' text within the client area.
Imports System.Drawing.Drawing2D
Public Class RoundLabel
    Inherits Label
    <System.ComponentModel.Browsable(True)> _
    Public Property _BackColor As Color

    Public Sub New()
        DoubleBuffered = True
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' The base paints its text first, and the fill below covers it, so Text has to be drawn
        ' again at the end.
        MyBase.OnPaint(e)

        Using path As GraphicsPath = _getRoundRectangle(ClientRectangle)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

            Using brush = New SolidBrush(_BackColor)
                e.Graphics.FillPath(brush, path)
            End Using

            Using pen = New Pen(_BackColor, 1)
                e.Graphics.DrawPath(pen, path)
            End Using

            TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, ForeColor)
        End Using
    End Sub

    Private Function _getRoundRectangle(rectangle As Rectangle) As GraphicsPath
        ' radius is used as the width and height of each arc's box, so each corner spans 15
        ' pixels.
        Dim radius As Integer = 15
        Dim borderWidth As Integer = 1

        Dim path = New GraphicsPath()
        path.AddArc(rectangle.X, rectangle.Y, radius, radius, 180, 90)
        ' Right and bottom arcs sit borderWidth inside the edge: with X 0 and width 100, the box
        ' runs from x 84 to 99.
        path.AddArc(rectangle.X + rectangle.Width - radius - borderWidth, rectangle.Y, radius, radius, 270, 90)
        path.AddArc(rectangle.X + rectangle.Width - radius - borderWidth, rectangle.Y + rectangle.Height - radius - borderWidth, radius, radius, 0, 90)
        path.AddArc(rectangle.X, rectangle.Y + rectangle.Height - radius - borderWidth, radius, radius, 90, 90)
        path.CloseAllFigures()

        Return path
    End Function

End Class
