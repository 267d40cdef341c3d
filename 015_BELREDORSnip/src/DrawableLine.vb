Imports System.Drawing.Drawing2D

''' <summary>A straight line from X1,Y1 to X2,Y2; moved, not resized, with the pointer.</summary>
<Serializable()>
Public Class DrawableLine
    Inherits Drawable

    Public Sub New(ByVal fore_color As Color, Optional ByVal line_width As Integer = 0,
                   Optional ByVal new_x1 As Integer = 0, Optional ByVal new_y1 As Integer = 0,
                   Optional ByVal new_x2 As Integer = 1, Optional ByVal new_y2 As Integer = 1)
        MyBase.New(fore_color, Color.Transparent, line_width)
        X1 = new_x1 : Y1 = new_y1 : X2 = new_x2 : Y2 = new_y2
    End Sub

    Public Overrides Sub Draw(ByVal gr As Graphics)
        Using pen As New Pen(ForeColor, LineWidth)
            StylePen(pen)
            gr.SmoothingMode = SmoothingMode.AntiAlias
            gr.DrawLine(pen, X1, Y1, X2, Y2)
        End Using
        If IsSelected Then
            MiscGraphics.DrawGrabHandle(gr, X1 - 3, Y1 - 3)
            MiscGraphics.DrawGrabHandle(gr, X2 - 3, Y2 - 3)
        End If
    End Sub

    Protected Overridable Sub StylePen(ByVal pen As Pen)
    End Sub

    Public Overrides Function GetBounds() As Rectangle
        Return Normalized()
    End Function

    ''' <summary>True within 5 pixels (plus half the pen) of the line.</summary>
    Public Overrides Function IsAt(ByVal x As Integer, ByVal y As Integer) As Boolean
        StartDrag(x, y)
        Using path As New GraphicsPath, pen As New Pen(Color.Black, LineWidth + 10)
            path.AddLine(X1, Y1, X2, Y2)
            Return path.IsOutlineVisible(x, y, pen)
        End Using
    End Function

    Public Overrides Sub NewPoint(ByVal x As Integer, ByVal y As Integer)
        X2 = x
        Y2 = y
    End Sub

    Public Overrides Sub NewPointResize(ByVal x As Integer, ByVal y As Integer)
        DragTo(x, y)
    End Sub

    Public Overrides Function IsEmpty() As Boolean
        Return X1 = X2 AndAlso Y1 = Y2
    End Function
End Class

''' <summary>A line with an arrow head at X2,Y2.</summary>
<Serializable()>
Public Class DrawableArrow
    Inherits DrawableLine

    Public Sub New(ByVal fore_color As Color, Optional ByVal line_width As Integer = 0,
                   Optional ByVal new_x1 As Integer = 0, Optional ByVal new_y1 As Integer = 0,
                   Optional ByVal new_x2 As Integer = 1, Optional ByVal new_y2 As Integer = 1)
        MyBase.New(fore_color, line_width, new_x1, new_y1, new_x2, new_y2)
    End Sub

    Protected Overrides Sub StylePen(ByVal pen As Pen)
        pen.CustomEndCap = New AdjustableArrowCap(4, 4)
    End Sub
End Class
