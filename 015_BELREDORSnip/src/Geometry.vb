Imports System.Drawing.Drawing2D

Public Class GeometryHelper
    Public Shared Function Distance2D(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Return Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
    End Function
End Class

''' <summary>Hit tests of the marks: a point inside a shape or within a distance of its outline.</summary>
Public Class Geometry
    ''' <summary>True when (x, y) lies in the ellipse of the box x1,y1-x2,y2 grown by dist on every side.</summary>
    Public Shared Function PointNearEllipse(ByVal x As Integer, ByVal y As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal dist As Integer) As Boolean
        Dim rx As Double = Math.Abs(x2 - x1) / 2 + dist
        Dim ry As Double = Math.Abs(y2 - y1) / 2 + dist
        Return ((x - (x1 + x2) / 2) / rx) ^ 2 + ((y - (y1 + y2) / 2) / ry) ^ 2 <= 1
    End Function

    ''' <summary>True when (x, y) lies in the polygon or within 5 pixels of its outline.</summary>
    Public Shared Function PointNearPolygon(ByVal x As Integer, ByVal y As Integer, ByVal points() As PointF) As Boolean
        Using path As New GraphicsPath, pen As New Pen(Color.Black, 10)
            path.AddPolygon(points)
            Return path.IsVisible(x, y) OrElse path.IsOutlineVisible(x, y, pen)
        End Using
    End Function
End Class
