''' <summary>
''' Paints the small glyphs for slim scroll bars. DrawArrow fills a gray triangle centered in the
''' given rectangle: isHorizontal chooses left/right rather than up/down, and isUp picks left or up.
''' The triangle extends about 2 to 3 pixels from the center, set by s = 2 plus one-pixel offsets.
''' DrawPill fills a vertical capsule in the passed color: a circle when the rectangle is no taller
''' than it is wide, otherwise two half circles with a diameter equal to the width, at the top and
''' bottom, joined by straight sides. SlimHScrollBar uses DrawArrow for its arrows but draws its
''' horizontal thumb with its own routine.
''' </summary>
Friend Module SlimScrollBarHelper

    ''' <summary>Draw a small filled triangle arrow in the given rectangle.</summary>
    Public Sub DrawArrow(ByVal g As Drawing.Graphics, ByVal rect As Drawing.Rectangle, ByVal isUp As Boolean, ByVal isHorizontal As Boolean)
        Dim cx As Integer = rect.X + rect.Width \ 2
        Dim cy As Integer = rect.Y + rect.Height \ 2
        Dim s As Integer = 2
        Dim arrowColor = Drawing.Color.FromArgb(80, 80, 80)

        Dim pts() As Drawing.Point
        If isHorizontal Then
            If isUp Then
                pts = {New Drawing.Point(cx + 1, cy - s - 1), New Drawing.Point(cx + 1, cy + s + 1), New Drawing.Point(cx - s, cy)}
            Else
                pts = {New Drawing.Point(cx - 1, cy - s - 1), New Drawing.Point(cx - 1, cy + s + 1), New Drawing.Point(cx + s, cy)}
            End If
        Else
            If isUp Then
                pts = {New Drawing.Point(cx, cy - s), New Drawing.Point(cx + s + 1, cy + 1), New Drawing.Point(cx - s - 1, cy + 1)}
            Else
                pts = {New Drawing.Point(cx - s - 1, cy - 1), New Drawing.Point(cx + s + 1, cy - 1), New Drawing.Point(cx, cy + s)}
            End If
        End If

        Using br As New Drawing.SolidBrush(arrowColor)
            g.FillPolygon(br, pts)
        End Using
    End Sub

    ''' <summary>Draw a filled pill (rounded rectangle ends) for a vertical scrollbar.</summary>
    Public Sub DrawPill(ByVal g As Drawing.Graphics, ByVal rect As Drawing.Rectangle, ByVal clr As Drawing.Color)
        Dim w As Integer = rect.Width
        Dim h As Integer = rect.Height
        Using path As New Drawing.Drawing2D.GraphicsPath()
            If h <= w Then
                path.AddEllipse(rect)
            Else
                path.AddArc(rect.X, rect.Y, w, w, 180, 180)
                path.AddArc(rect.X, rect.Bottom - w, w, w, 0, 180)
                path.CloseFigure()
            End If
            Using br As New Drawing.SolidBrush(clr)
                g.FillPath(br, path)
            End Using
        End Using
    End Sub

End Module
