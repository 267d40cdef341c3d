' A custom-drawn horizontal scrollbar for a SlimScrollPanel. It has arrow buttons at both ends, a
' track between them, and a pill thumb sized by the ratio of visible width to content width. It
' never moves content itself. Clicks, arrow auto-repeat and thumb drags read GetContentWidth,
' GetViewWidth and GetScrollPositionX from the panel, clamp a target position, and raise
' ScrollChanged for the owner to apply. Drag and hover flags set by the mouse handlers decide the
' thumb colour and arrow backgrounds that OnPaint draws. SlimScrollBarHelper supplies the arrow
' triangles and a vertical pill routine.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Friend Class SlimHScrollBar
    Inherits Control

    ''' <summary>
    ''' The panel supplies every size and position. When it is Nothing, ThumbRect returns empty and
    ''' scrolling does nothing.
    ''' </summary>
    Private _parentPanel As SlimScrollPanel

    Private Const ARROW_WIDTH As Integer = 12
    Private Const THUMB_MIN_WIDTH As Integer = 20

    Private _trackColor As Color = Color.FromArgb(248, 248, 248)
    Private _borderColor As Color = Color.FromArgb(228, 228, 228)
    Private _thumbColor As Color = Color.FromArgb(190, 195, 200)
    Private _thumbHoverColor As Color = Color.FromArgb(160, 165, 170)
    Private _thumbActiveColor As Color = Color.FromArgb(140, 145, 150)
    Private _arrowColor As Color = Color.FromArgb(80, 80, 80)
    Private _arrowHoverBg As Color = Color.FromArgb(235, 235, 235)

    Private _isDragging As Boolean = False
    ''' <summary>
    ''' These are the drag anchor. Each move measures its offset from the start values rather than
    ''' from the previous move, so rounding errors do not build up.
    ''' </summary>
    Private _dragStartScreenX As Integer
    Private _dragStartScroll As Integer

    Private _isThumbHovered As Boolean = False
    Private _isLeftHovered As Boolean = False
    Private _isRightHovered As Boolean = False

    ''' <summary>
    ''' While an arrow is held, the timer repeats a 40 px step every 60 ms. _scrollDirection holds
    ''' -1 for left and 1 for right.
    ''' </summary>
    Private WithEvents _scrollTimer As New Timer With {.Interval = 60}
    Private _scrollDirection As Integer

    ''' <summary>
    ''' The value passed is already clamped to the range from 0 to content width minus view width.
    ''' </summary>
    Public Event ScrollChanged(ByVal newScrollPos As Integer)

    Public Sub New(ByVal parent As SlimScrollPanel)
        MyBase.New()
        _parentPanel = parent
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        Cursor = Cursors.Default
    End Sub

    Private Function LeftArrowRect() As Rectangle
        Return New Rectangle(0, 0, ARROW_WIDTH, Height)
    End Function

    Private Function RightArrowRect() As Rectangle
        Return New Rectangle(Width - ARROW_WIDTH, 0, ARROW_WIDTH, Height)
    End Function

    ''' <summary>
    ''' The track width is zero or negative when the control is 24 px wide or less; ThumbRect checks
    ''' for this before using it.
    ''' </summary>
    Private Function TrackRect() As Rectangle
        Return New Rectangle(ARROW_WIDTH, 0, Width - ARROW_WIDTH * 2, Height)
    End Function

    ''' <summary>
    ''' An empty result means "no thumb" to every caller. It occurs with no panel, no overflow, no
    ''' track, or a thumb that would fill the track. For example, content 1000, view 250 and track
    ''' 200 give a ratio of 0.25 and a thumb of 50. That leaves maxScroll 750 and 150 px of travel,
    ''' so a scroll of 375 places the thumb at 12 + 75 = 87.
    ''' </summary>
    Private Function ThumbRect() As Rectangle
        If _parentPanel Is Nothing Then Return Rectangle.Empty

        Dim contentWidth As Integer = _parentPanel.GetContentWidth()
        Dim viewWidth As Integer = _parentPanel.GetViewWidth()

        If contentWidth <= viewWidth Then Return Rectangle.Empty

        Dim track As Rectangle = TrackRect()
        If track.Width <= 0 Then Return Rectangle.Empty

        Dim ratio As Double = CDbl(viewWidth) / CDbl(contentWidth)
        Dim thumbWidth As Integer = Math.Max(CInt(track.Width * ratio), THUMB_MIN_WIDTH)
        If thumbWidth >= track.Width Then Return Rectangle.Empty

        Dim maxScroll As Integer = contentWidth - viewWidth
        Dim currentScroll As Integer = _parentPanel.GetScrollPositionX()
        Dim maxThumbTravel As Integer = track.Width - thumbWidth
        Dim thumbX As Integer = track.X + CInt((CDbl(currentScroll) / CDbl(maxScroll)) * maxThumbTravel)

        Dim pad As Integer = 2
        Return New Rectangle(thumbX, pad, thumbWidth, Height - pad * 2)
    End Function

    ''' <summary>
    ''' Layers are painted back to front: track, outline, arrow hover backgrounds, arrows, separator
    ''' lines, and finally the thumb so it stays on top.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        Using trackBrush As New SolidBrush(_trackColor)
            g.FillRectangle(trackBrush, ClientRectangle)
        End Using

        Using pen As New Pen(_borderColor)
            g.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
        End Using

        If _isLeftHovered Then
            Using hoverBrush As New SolidBrush(_arrowHoverBg)
                g.FillRectangle(hoverBrush, New Rectangle(1, 1, ARROW_WIDTH - 1, Height - 2))
            End Using
        End If
        SlimScrollBarHelper.DrawArrow(g, LeftArrowRect(), True, True)

        If _isRightHovered Then
            Using hoverBrush As New SolidBrush(_arrowHoverBg)
                g.FillRectangle(hoverBrush, New Rectangle(Width - ARROW_WIDTH, 1, ARROW_WIDTH - 1, Height - 2))
            End Using
        End If
        SlimScrollBarHelper.DrawArrow(g, RightArrowRect(), False, True)

        Using pen As New Pen(_borderColor)
            g.DrawLine(pen, ARROW_WIDTH, 0, ARROW_WIDTH, Height - 1)
            g.DrawLine(pen, Width - ARROW_WIDTH, 0, Width - ARROW_WIDTH, Height - 1)
        End Using

        Dim thumb As Rectangle = ThumbRect()
        If Not thumb.IsEmpty Then
            ' The dragging colour takes precedence over the hover colour, which takes precedence
            ' over the normal colour.
            Dim thumbColor As Color = If(_isDragging, _thumbActiveColor,
                                    If(_isThumbHovered, _thumbHoverColor, _thumbColor))
            DrawPillH(g, thumb, thumbColor)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        ' During a drag the hover flags are frozen and only the scroll target is updated.
        If _isDragging Then
            HandleDrag(e)
            Return
        End If

        Dim prevThumb As Boolean = _isThumbHovered
        Dim prevLeft As Boolean = _isLeftHovered
        Dim prevRight As Boolean = _isRightHovered

        _isThumbHovered = ThumbRect().Contains(e.Location)
        _isLeftHovered = LeftArrowRect().Contains(e.Location)
        _isRightHovered = RightArrowRect().Contains(e.Location)

        ' Repainting happens only when a hover flag changes, not on every mouse move.
        If _isThumbHovered <> prevThumb OrElse _isLeftHovered <> prevLeft OrElse _isRightHovered <> prevRight Then
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Only the left button acts. The thumb is hit-tested first, then the arrows, then the bare
    ''' track for paging.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Return

        Dim thumb As Rectangle = ThumbRect()

        If Not thumb.IsEmpty AndAlso thumb.Contains(e.Location) Then
            _isDragging = True
            _dragStartScreenX = PointToScreen(e.Location).X
            _dragStartScroll = _parentPanel.GetScrollPositionX()
            Invalidate()
            Return
        End If

        If LeftArrowRect().Contains(e.Location) Then
            _scrollDirection = -1
            ' One step is taken immediately, so a quick click still scrolls before the first timer
            ' tick.
            ScrollByAmount(-40)
            _scrollTimer.Start()
            Return
        End If

        If RightArrowRect().Contains(e.Location) Then
            _scrollDirection = 1
            ScrollByAmount(40)
            _scrollTimer.Start()
            Return
        End If

        If TrackRect().Contains(e.Location) AndAlso Not thumb.IsEmpty Then
            ' A page is the view width minus 40 px, so part of the previous view stays visible; a
            ' 250 px view pages by 210. Clicking left of the thumb pages left, and clicking right
            ' of it pages right.
            Dim page As Integer = _parentPanel.GetViewWidth() - 40
            If e.X < thumb.X Then
                ScrollByAmount(-page)
            Else
                ScrollByAmount(page)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releasing the button always ends both dragging and arrow auto-repeat.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        _isDragging = False
        _scrollTimer.Stop()
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        _isThumbHovered = False
        _isLeftHovered = False
        _isRightHovered = False
        ' Leaving the control clears the hover highlights and stops auto-repeat, unless a drag is
        ' in progress.
        If Not _isDragging Then _scrollTimer.Stop()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Thumb movement is converted to a scroll position using maxScroll over the free thumb travel.
    ''' With maxScroll 750 and 150 px of travel, each thumb pixel is 5 scroll pixels. Moving 10 px
    ''' right from a start of 375 therefore targets 425, clamped to the valid range.
    ''' </summary>
    Private Sub HandleDrag(ByVal e As MouseEventArgs)
        If _parentPanel Is Nothing Then Exit Sub

        Dim contentWidth As Integer = _parentPanel.GetContentWidth()
        Dim viewWidth As Integer = _parentPanel.GetViewWidth()
        If contentWidth <= viewWidth Then Exit Sub

        Dim track As Rectangle = TrackRect()
        Dim ratio As Double = CDbl(viewWidth) / CDbl(contentWidth)
        Dim thumbWidth As Integer = Math.Max(CInt(track.Width * ratio), THUMB_MIN_WIDTH)
        Dim maxThumbX As Integer = track.Width - thumbWidth
        ' This guard prevents dividing by zero when the thumb would fill the track.
        If maxThumbX <= 0 Then Exit Sub

        Dim maxScroll As Integer = contentWidth - viewWidth
        Dim screenDelta As Integer = PointToScreen(e.Location).X - _dragStartScreenX
        Dim scrollDelta As Integer = CInt(screenDelta * (CDbl(maxScroll) / CDbl(maxThumbX)))
        Dim newScroll As Integer = Math.Max(0, Math.Min(_dragStartScroll + scrollDelta, maxScroll))
        RaiseEvent ScrollChanged(newScroll)
    End Sub

    ''' <summary>
    ''' The new position is the current one plus amount, clamped to the valid range. For example,
    ''' 730 + 40 with a maxScroll of 750 gives 750.
    ''' </summary>
    Private Sub ScrollByAmount(ByVal amount As Integer)
        If _parentPanel Is Nothing Then Exit Sub

        Dim contentWidth As Integer = _parentPanel.GetContentWidth()
        Dim viewWidth As Integer = _parentPanel.GetViewWidth()
        If contentWidth <= viewWidth Then Exit Sub

        Dim maxScroll As Integer = contentWidth - viewWidth
        Dim newScroll As Integer = Math.Max(0, Math.Min(_parentPanel.GetScrollPositionX() + amount, maxScroll))
        RaiseEvent ScrollChanged(newScroll)
    End Sub

    Private Sub ScrollTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _scrollTimer.Tick
        ScrollByAmount(_scrollDirection * 40)
    End Sub

    ''' <summary>
    ''' For a pill wider than it is tall, the end caps are half-circles with diameter h. Anything no
    ''' wider than tall is drawn as an ellipse.
    ''' </summary>
    Private Sub DrawPillH(ByVal g As Graphics, ByVal rect As Rectangle, ByVal clr As Color)
        Dim w As Integer = rect.Width
        Dim h As Integer = rect.Height
        Using path As New GraphicsPath()
            If w <= h Then
                path.AddEllipse(rect)
            Else
                path.AddArc(rect.X, rect.Y, h, h, 90, 180)
                path.AddArc(rect.Right - h, rect.Y, h, h, 270, 180)
                path.CloseFigure()
            End If
            Using b As New SolidBrush(clr)
                g.FillPath(b, path)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The timer is disposed with the control, so it cannot tick against a disposed scrollbar.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then _scrollTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class

''' <summary>
''' Shared drawing routines for the slim scrollbars.
''' </summary>
Friend Module SlimScrollBarHelper

    ''' <summary>
    ''' Fills a small triangle of fixed dark grey, about 5 to 7 px across, centred in rect. When
    ''' isHorizontal is True, isUp True points left and False points right. Otherwise it points up
    ''' or down.
    ''' </summary>
    Public Sub DrawArrow(ByVal g As Graphics, ByVal rect As Rectangle,
                          ByVal isUp As Boolean, ByVal isHorizontal As Boolean)
        Dim cx As Integer = rect.X + rect.Width \ 2
        Dim cy As Integer = rect.Y + rect.Height \ 2
        Dim half As Integer = 2

        Dim arrowColor As Color = Color.FromArgb(80, 80, 80)

        Dim pts As Point()

        If isHorizontal Then
            If isUp Then
                pts = {
                    New Point(cx + 1, cy - half - 1),
                    New Point(cx + 1, cy + half + 1),
                    New Point(cx - half, cy)
                }
            Else
                pts = {
                    New Point(cx - 1, cy - half - 1),
                    New Point(cx - 1, cy + half + 1),
                    New Point(cx + half, cy)
                }
            End If
        Else
            If isUp Then
                pts = {
                    New Point(cx, cy - half),
                    New Point(cx + half + 1, cy + 1),
                    New Point(cx - half - 1, cy + 1)
                }
            Else
                pts = {
                    New Point(cx - half - 1, cy - 1),
                    New Point(cx + half + 1, cy - 1),
                    New Point(cx, cy + half)
                }
            End If
        End If

        Using b As New SolidBrush(arrowColor)
            g.FillPolygon(b, pts)
        End Using
    End Sub

    ''' <summary>
    ''' The vertical counterpart of DrawPillH. The caps are half-circles with diameter w at the top
    ''' and bottom, and anything no taller than wide becomes an ellipse.
    ''' </summary>
    Public Sub DrawPill(ByVal g As Graphics, ByVal rect As Rectangle, ByVal clr As Color)
        Dim w As Integer = rect.Width
        Dim h As Integer = rect.Height
        Using path As New GraphicsPath()
            If h <= w Then
                path.AddEllipse(rect)
            Else
                path.AddArc(rect.X, rect.Y, w, w, 180, 180)
                path.AddArc(rect.X, rect.Bottom - w, w, w, 0, 180)
                path.CloseFigure()
            End If
            Using b As New SolidBrush(clr)
                g.FillPath(b, path)
            End Using
        End Using
    End Sub

End Module
