' Keeps a freehand stroke as the GraphicsPath mousePath, with one point per pointer position, and
' draws it as an opaque line in ForeColor. NewPoint appends a point while MiscGraphics.Hmousedown
' is set and records it in endpoint. When selected, Draw adds grab handles at the first and last
' path points. Hit-testing treats the path points as a closed polygon and sums the angles each
' edge subtends at the tested point. NewPointResize does nothing, so a finished stroke cannot be
' reshaped through it.
Imports System.Drawing

<Serializable()> _
Public Class DrawableFreeHand
    Inherits Drawable

    Dim myAlpha As Integer = 100
    Dim myUserColor As Color = New Color
    Dim myPenWidth As Single = 5
    Dim ptOld As New Point(0, 0)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal fore_color As Color, _
        Optional ByVal line_width As Integer = 0, _
        Optional ByVal new_x1 As Integer = 0, _
        Optional ByVal new_y1 As Integer = 0, _
        Optional ByVal new_x2 As Integer = 1, _
        Optional ByVal new_y2 As Integer = 1)
        ' The fill colour is New Color, the empty colour. The stroke is seeded with the segment
        ' from the first corner to the second, so the path already has points when this
        ' constructor returns.
        MyBase.New(fore_color, New Color, line_width)
        Me.X1 = new_x1
        Me.Y1 = new_y1
        Me.X2 = new_x2
        Me.Y2 = new_y2
        mousePath.AddLine(new_x1, new_y1, new_x2, new_y2)
        startpoint.X = Me.X1
        startpoint.Y = Me.Y1
        endpoint.X = Me.X2
        endpoint.Y = Me.Y2
    End Sub

    Private Sub MouseDownevent(ByVal pt As Point)

    End Sub
    Private Sub MouseMoveEvent(ByVal pt As Point)
        Try
            If MiscGraphics.Dragstart Then
                mousePath.AddLine(pt.X, pt.Y, pt.X, pt.Y)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub NewPointResize(ByVal x As Integer, ByVal y As Integer)

    End Sub

    Public Overrides Sub Draw(ByVal gr As System.Drawing.Graphics)
        Try
            myUserColor = ForeColor
            ' Alpha is forced to 255 on every draw, so the stroke is always opaque whatever
            ' myAlpha held before.
            myAlpha = 255
            Dim pen As New Pen(Color.FromArgb(myAlpha, myUserColor), LineWidth)
            gr.DrawPath(pen, mousePath)
            pen.Dispose()
            If IsSelected Then
                MiscGraphics.DrawGrabHandle(gr, CInt(mousePath.PathPoints(0).X), CInt(mousePath.PathPoints(0).Y))
                MiscGraphics.DrawGrabHandle(gr, CInt(mousePath.GetLastPoint.X), CInt(mousePath.GetLastPoint.Y))
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub


    Public Overrides Function GetBounds() As Rectangle
        Return Rectangle.Round(mousePath.GetBounds())
    End Function


    ''' <summary>
    ''' Z component of BA x BC with B as the vertex. Its sign gives the turn direction, and GetAngle
    ''' uses it as the sine part of the angle.
    ''' </summary>
    Public Function CrossProductLength(ByVal Ax As Single, ByVal Ay As Single, _
    ByVal Bx As Single, ByVal By As Single, ByVal Cx As Single, ByVal Cy As Single) As Single
        ' Get the vectors' coordinates.
        Dim BAx As Single = Ax - Bx
        Dim BAy As Single = Ay - By
        Dim BCx As Single = Cx - Bx
        Dim BCy As Single = Cy - By
        ' Calculate the Z coordinate of the cross product.
        Return (BAx * BCy - BAy * BCx)
    End Function

    Private Function DotProduct(ByVal Ax As Single, ByVal Ay As Single, _
        ByVal Bx As Single, ByVal By As Single, ByVal Cx As Single, ByVal _
        Cy As Single) As Single
        ' Get the vectors' coordinates.
        Dim BAx As Single = Ax - Bx
        Dim BAy As Single = Ay - By
        Dim BCx As Single = Cx - Bx
        Dim BCy As Single = Cy - By

        ' Calculate the product.
        Return (BAx * BCx + BAy * BCy)
    End Function

    ''' <summary>
    ''' Winding-angle test. The edge from the last point to the first closes the polygon, and the
    ''' signed angle each edge makes at (X,Y) is summed. Inside, the total is about ±2π; outside,
    ''' the angles cancel to about 0, so π separates the two cases. For example, the square
    ''' (0,0),(10,0),(10,10),(0,10) and point (5,5) give four angles of π/2, a total of 2π, which
    ''' counts as inside.
    ''' </summary>
    Function PointInPolygon(ByVal points() As PointF, _
        ByVal X As Single, ByVal Y As Single) _
    As Boolean
        ' Get the angle between the point and the
        ' first and last vertices.
        Dim max_point As Integer = points.Length - 1
        Dim total_angle As Single = GetAngle(points(max_point).X, points(max_point).Y, X, Y, points(0).X, points(0).Y)

        ' Add the angles from the point
        ' to each other pair of vertices.
        For i As Integer = 0 To max_point - 1
            total_angle += GetAngle(points(i).X, points(i).Y, X, Y, points(i + 1).X, points(i + 1).Y)
        Next i

        ' The total angle should be 2 * PI or -2 * PI if
        ' the point is in the polygon and close to zero
        ' if the point is outside the polygon.
        Return (Math.Abs(total_angle) > Math.PI)
    End Function

    ''' <summary>
    ''' Signed angle at B from BA to BC, in (-π, π], taken from atan2 of the cross and dot products.
    ''' For example, A (1,0), B (0,0), C (0,1) give atan2(1,0) = π/2.
    ''' </summary>
    Function GetAngle(ByVal Ax As Single, ByVal Ay As Single, _
        ByVal Bx As Single, ByVal By As Single, _
        ByVal Cx As Single, ByVal Cy As Single) _
    As Single
        ' Get the dot product.
        Dim dot_product As Single = DotProduct(Ax, Ay, Bx, By, Cx, Cy)

        ' Get the cross product.
        Dim cross_product As Single = CrossProductLength(Ax, Ay, Bx, By, Cx, Cy)

        ' Calculate the angle.
        Return CSng(Math.Atan2(cross_product, dot_product))
    End Function


    Public Overrides Function IsAt(ByVal x As Integer, ByVal y As Integer) As Boolean
        ptOld = New Point(x, y)

        ' The stroke counts as hit when the point lies inside the polygon its points form; being
        ' near the drawn line is not enough.
        Return PointInPolygon(mousePath.PathPoints, CSng(x), CSng(y))
    End Function

    Public Overrides Sub NewPoint(ByVal x As Integer, ByVal y As Integer)
        If MiscGraphics.Hmousedown Then
            Dim pt As New Point(x, y)
            ' A zero-length segment adds one point. Within an open figure, GraphicsPath joins it
            ' to the previous point, so the points form a polyline.
            mousePath.AddLine(pt.X, pt.Y, pt.X, pt.Y)
            endpoint.X = pt.X
            endpoint.Y = pt.Y
        End If
    End Sub


    Public Overrides Function IsEmpty() As Boolean
        ' Always False, however few points the path has.
        Return False
    End Function
End Class
