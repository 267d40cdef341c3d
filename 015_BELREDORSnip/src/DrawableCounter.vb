''' <summary>A numbered disc centred where it was placed (ImageEditor numbers them 1, 2, 3 ...).</summary>
<Serializable()>
Public Class DrawableCounter
    Inherits Drawable
    Private ReadOnly textFont As Font

    Public Sub New(ByVal fore_color As Color, ByVal fill_color As Color, ByVal line_width As Integer,
                   ByVal new_x1 As Integer, ByVal new_y1 As Integer, ByVal new_x2 As Integer, ByVal new_y2 As Integer,
                   ByVal ttext1 As String, ByVal fontname1 As String, ByVal fontsize1 As Integer,
                   ByVal fontbold1 As Boolean, ByVal fontitalic1 As Boolean, ByVal fontunderline1 As Boolean, ByVal textcolor1 As Color)
        MyBase.New(fore_color, fill_color, line_width)
        X1 = new_x1 : Y1 = new_y1 : X2 = new_x2 : Y2 = new_y2
        ttext = ttext1
        textcolor = textcolor1
        textFont = New Font(fontname1, fontsize1, If(fontbold1, FontStyle.Bold, FontStyle.Regular) Or If(fontitalic1, FontStyle.Italic, FontStyle.Regular) Or If(fontunderline1, FontStyle.Underline, FontStyle.Regular))
    End Sub

    Public Overrides Sub Draw(ByVal gr As Graphics)
        Dim r As Rectangle = GetBounds()
        gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using b As New SolidBrush(If(FillColor.Equals(Color.Transparent), ForeColor, FillColor)), t As New SolidBrush(textcolor),
              sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            gr.FillEllipse(b, r)
            gr.DrawString(ttext, textFont, t, r, sf)
        End Using
        If IsSelected Then MiscGraphics.DrawGrabHandle(gr, r.X, r.Y)
    End Sub

    ''' <summary>A disc 2.5 times the font height across, centred on X1,Y1.</summary>
    Public Overrides Function GetBounds() As Rectangle
        Dim d As Integer = CInt(textFont.Height * 2.5)
        Return New Rectangle(X1 - d \ 2, Y1 - d \ 2, d, d)
    End Function

    Public Overrides Function IsAt(ByVal x As Integer, ByVal y As Integer) As Boolean
        StartDrag(x, y)
        Return GetBounds().Contains(x, y)
    End Function

    ''' <summary>A counter is placed with a click; dragging does not size it.</summary>
    Public Overrides Sub NewPoint(ByVal x As Integer, ByVal y As Integer)
    End Sub

    Public Overrides Sub NewPointResize(ByVal x As Integer, ByVal y As Integer)
        DragTo(x, y)
    End Sub

    Public Overrides Function IsEmpty() As Boolean
        Return False
    End Function
End Class
