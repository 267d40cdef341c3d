Imports System.Drawing.Drawing2D

''' <summary> Rounded rectangles for the pill and card controls. </summary>
Public Module GraphicsHelper

    ''' <summary> The outline of r with corners of the given radius. </summary>
    Public Function RoundedRectangle(ByVal r As Rectangle, ByVal radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim d As Integer = Math.Max(1, Math.Min(radius * 2, Math.Min(r.Width, r.Height)))
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    Public Sub FillRoundedRectangle(ByVal g As Graphics, ByVal r As Rectangle, ByVal brush As Brush, ByVal radius As Integer)
        Dim mode As SmoothingMode = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias
        Using path As GraphicsPath = RoundedRectangle(r, radius)
            g.FillPath(brush, path)
        End Using
        g.SmoothingMode = mode
    End Sub

    ''' <summary> The outline is drawn one pixel inside r, so its right and bottom edges show. </summary>
    Public Sub DrawRoundedRectangle(ByVal g As Graphics, ByVal pen As Pen, ByVal r As Rectangle, ByVal radius As Integer)
        Dim mode As SmoothingMode = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias
        Using path As GraphicsPath = RoundedRectangle(New Rectangle(r.X, r.Y, r.Width - 1, r.Height - 1), radius)
            g.DrawPath(pen, path)
        End Using
        g.SmoothingMode = mode
    End Sub

    ''' <summary> The same outline drawn as separate arcs and lines, for pens wider than one pixel. </summary>
    Public Sub DrawRoundedRectangleByAddArc(ByVal g As Graphics, ByVal pen As Pen, ByVal r As Rectangle, ByVal radius As Integer)
        Dim d As Integer = radius * 2
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.DrawArc(pen, r.X, r.Y, d, d, 180, 90)
        g.DrawLine(pen, r.X + radius, r.Y, r.Right - radius, r.Y)
        g.DrawArc(pen, r.Right - d, r.Y, d, d, 270, 90)
        g.DrawLine(pen, r.Right, r.Y + radius, r.Right, r.Bottom - radius)
        g.DrawArc(pen, r.Right - d, r.Bottom - d, d, d, 0, 90)
        g.DrawLine(pen, r.Right - radius, r.Bottom, r.X + radius, r.Bottom)
        g.DrawArc(pen, r.X, r.Bottom - d, d, d, 90, 90)
        g.DrawLine(pen, r.X, r.Bottom - radius, r.X, r.Y + radius)
    End Sub

End Module
