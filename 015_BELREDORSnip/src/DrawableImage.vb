''' <summary>
''' A picture inserted with ImageEditor's Insert Picture tool (the file picked is NewImage), drawn over
''' the dragged box, or at its own size where the drag was a click.
''' </summary>
<Serializable()>
Public Class DrawableImage
    Inherits Drawable
    Public Shared NewImage As Image
    Private ReadOnly picture As Image = NewImage

    Public Sub New(ByVal new_x1 As Integer, ByVal new_y1 As Integer, ByVal new_x2 As Integer, ByVal new_y2 As Integer)
        X1 = new_x1 : Y1 = new_y1 : X2 = new_x2 : Y2 = new_y2
    End Sub

    Public Overrides Sub Draw(ByVal gr As Graphics)
        Dim r As Rectangle = GetBounds()
        gr.DrawImage(picture, r)
        If IsSelected Then gr.DrawRectangle(Pens.Gray, r)
    End Sub

    Public Overrides Function GetBounds() As Rectangle
        If X1 = X2 OrElse Y1 = Y2 Then Return New Rectangle(New Point(X1, Y1), picture.Size)
        Return Normalized()
    End Function

    Public Overrides Function IsAt(ByVal x As Integer, ByVal y As Integer) As Boolean
        StartDrag(x, y)
        Return GetBounds().Contains(x, y)
    End Function

    Public Overrides Sub NewPoint(ByVal x As Integer, ByVal y As Integer)
        X2 = x
        Y2 = y
    End Sub

    Public Overrides Sub NewPointResize(ByVal x As Integer, ByVal y As Integer)
        DragTo(x, y)
    End Sub

    ''' <summary>A click places the picture at its own size, so it is never empty.</summary>
    Public Overrides Function IsEmpty() As Boolean
        Return False
    End Function
End Class
