''' <summary>
''' A text mark: ImageEditor shows _textbox over it for typing (ShowTextBox) and hides it again
''' (HideTextBox); the text is then drawn in the box's font and colour.
''' </summary>
<Serializable()>
Public Class DrawableTextBox
    Inherits Drawable

    Public Sub New(ByVal fore_color As Color, ByVal fill_color As Color, ByVal pic As PictureBox, ByVal pnlfont As Panel,
                   Optional ByVal line_width As Integer = 0,
                   Optional ByVal new_x1 As Integer = 0, Optional ByVal new_y1 As Integer = 0,
                   Optional ByVal new_x2 As Integer = 1, Optional ByVal new_y2 As Integer = 1)
        MyBase.New(fore_color, fill_color, line_width)
        X1 = new_x1 : Y1 = new_y1 : X2 = new_x2 : Y2 = new_y2
        _textbox = New ImageEditor.TransparentTextBox With {
            .Multiline = True, .AcceptsReturn = True, .BorderStyle = BorderStyle.None, .Visible = False,
            .ForeColor = fore_color,
            .Font = New Font(MiscGraphics.FONT_NAME, CSng(MiscGraphics.FONT_SIZE), MiscGraphics.GetFontStyle())}
    End Sub

    Public Overrides Sub Draw(ByVal gr As Graphics)
        Dim r As Rectangle = GetBounds()
        If Not FillColor.Equals(Color.Transparent) Then
            Using b As New SolidBrush(FillColor)
                gr.FillRectangle(b, r)
            End Using
        End If
        If Not hideborder Then
            Using p As New Pen(Color.Gray) With {.DashStyle = Drawing2D.DashStyle.Dash}
                gr.DrawRectangle(p, r)
            End Using
        End If
        Using b As New SolidBrush(_textbox.ForeColor)
            gr.DrawString(_textbox.Text, _textbox.Font, b, New RectangleF(r.X + 3, r.Y + 3, r.Width, r.Height))
        End Using
        If IsSelected Then
            MiscGraphics.DrawGrabHandle(gr, r.X, r.Y)
            MiscGraphics.DrawGrabHandle(gr, r.Right, r.Bottom)
        End If
    End Sub

    Public Overrides Function GetBounds() As Rectangle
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

    Public Overrides Function IsEmpty() As Boolean
        Return X1 = X2 AndAlso Y1 = Y2
    End Function
End Class
