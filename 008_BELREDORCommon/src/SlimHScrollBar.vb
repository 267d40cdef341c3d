' Draws and drives a thin horizontal scroll bar that belongs to a SlimScrollPanel. The bar never
' stores a scroll position of its own: each time it paints or is clicked, it reads the content
' width, view width and current X offset from the parent panel. It reports every requested new
' offset, clamped to the range 0 to content minus view, through ScrollChanged. The handler of that
' event applies the offset and leads to a repaint. Clicks set the state: dragging the thumb,
' holding an arrow (repeated by a timer), or paging by clicking the track.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Friend Class SlimHScrollBar
    Inherits Control

    ''' <summary>
    ''' Supplies the content width, view width and current X offset. Several methods return early
    ''' when it is Nothing.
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

    Private _isDragging As Boolean
    Private _dragStartScreenX As Integer
    Private _dragStartScroll As Integer
    Private _isThumbHovered As Boolean
    Private _isLeftHovered As Boolean
    Private _isRightHovered As Boolean
    ''' <summary>
    ''' A Windows Forms timer, so Tick runs on the UI thread. It repeats arrow scrolling every 60 ms
    ''' while an arrow is held.
    ''' </summary>
    Private WithEvents _scrollTimer As New Timer() With {.Interval = 60}
    ''' <summary>
    ''' Holds -1 for the left arrow and +1 for the right arrow, multiplied by the 40-pixel step on
    ''' each tick.
    ''' </summary>
    Private _scrollDirection As Integer

    Public Event ScrollChanged(ByVal newScrollPos As Integer)

    Public Sub New(ByVal parent As SlimScrollPanel)
        _parentPanel = parent
        ' Double-buffered user painting keeps the bar from flickering while it is redrawn on each
        ' hover change or drag.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        Me.Cursor = Cursors.Default
    End Sub

#Region " Rectangle Calculations "

    Private Function LeftArrowRect() As Rectangle
        Return New Rectangle(0, 0, ARROW_WIDTH, Height)
    End Function

    Private Function RightArrowRect() As Rectangle
        Return New Rectangle(Width - ARROW_WIDTH, 0, ARROW_WIDTH, Height)
    End Function

    Private Function TrackRect() As Rectangle
        ' The track is the space between the two arrow buttons, so its width is Width minus 24.
        Return New Rectangle(ARROW_WIDTH, 0, Width - ARROW_WIDTH * 2, Height)
    End Function

    ''' <summary>
    ''' The thumb width is proportional to view over content, and its position is proportional to
    ''' offset over maximum offset. For example, Width 212 gives a track of 188; content 1000 and
    ''' view 250 give a thumb width of 47 and a travel of 141. An offset of 300 out of a maximum of
    ''' 750 gives 0.4 × 141, or 56, so tx = 12 + 56 = 68.
    ''' </summary>
    Private Function ThumbRect() As Rectangle
        If _parentPanel Is Nothing Then Return Rectangle.Empty
        Dim cw = _parentPanel.GetContentWidth()
        Dim vw = _parentPanel.GetViewWidth()
        ' When the content fits in the view, an empty rectangle means no thumb is drawn or
        ' hit-tested.
        If cw <= vw Then Return Rectangle.Empty

        Dim track = TrackRect()
        If track.Width <= 0 Then Return Rectangle.Empty

        Dim ratio As Double = CDbl(vw) / CDbl(cw)
        Dim tw As Integer = Math.Max(CInt(track.Width * ratio), THUMB_MIN_WIDTH)
        ' A thumb that would fill the whole track, for example because of the 20-pixel minimum on
        ' a short bar, is hidden.
        If tw >= track.Width Then Return Rectangle.Empty

        Dim maxScroll As Integer = cw - vw
        Dim scrollPos As Integer = _parentPanel.GetScrollPositionX()
        Dim travel As Integer = track.Width - tw
        Dim tx As Integer = track.X + CInt(CDbl(scrollPos) / maxScroll * travel)

        ' Insets the thumb by 2 pixels at the top and bottom, so it sits inside the border.
        Dim m As Integer = 2
        Return New Rectangle(tx, m, tw, Height - m * 2)
    End Function

#End Region

#Region " Paint "

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        Using b As New SolidBrush(_trackColor)
            g.FillRectangle(b, ClientRectangle)
        End Using

        Using p As New Pen(_borderColor)
            g.DrawRectangle(p, 0, 0, Width - 1, Height - 1)
        End Using

        'left arrow (hover bg)
        If _isLeftHovered Then
            Using b As New SolidBrush(_arrowHoverBg)
                ' Starts at 1 and stops short of the separator at ARROW_WIDTH, so the border and
                ' separator lines stay visible.
                g.FillRectangle(b, New Rectangle(1, 1, ARROW_WIDTH - 1, Height - 2))
            End Using
        End If
        SlimScrollBarHelper.DrawArrow(g, LeftArrowRect(), True, True)

        'right arrow (hover bg)
        If _isRightHovered Then
            Using b As New SolidBrush(_arrowHoverBg)
                g.FillRectangle(b, New Rectangle(Width - ARROW_WIDTH, 1, ARROW_WIDTH - 1, Height - 2))
            End Using
        End If
        SlimScrollBarHelper.DrawArrow(g, RightArrowRect(), False, True)

        'separator lines at arrow boundaries
        Using p As New Pen(_borderColor)
            g.DrawLine(p, ARROW_WIDTH, 0, ARROW_WIDTH, Height - 1)
            g.DrawLine(p, Width - ARROW_WIDTH, 0, Width - ARROW_WIDTH, Height - 1)
        End Using

        'thumb pill
        Dim tr = ThumbRect()
        If Not tr.IsEmpty Then
            ' Dragging takes precedence over hover, and hover takes precedence over the normal
            ' thumb color.
            Dim clr = If(_isDragging, _thumbActiveColor, If(_isThumbHovered, _thumbHoverColor, _thumbColor))
            DrawPillH(g, tr, clr)
        End If
    End Sub

#End Region

#Region " Mouse Events "

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _isDragging Then
            HandleDrag(e)
            Return
        End If

        Dim wasThumb = _isThumbHovered
        Dim wasLeft = _isLeftHovered
        Dim wasRight = _isRightHovered

        _isThumbHovered = ThumbRect().Contains(e.Location)
        _isLeftHovered = LeftArrowRect().Contains(e.Location)
        _isRightHovered = RightArrowRect().Contains(e.Location)

        ' Repaints only when a hover flag actually changes, not on every mouse move.
        If _isThumbHovered <> wasThumb OrElse _isLeftHovered <> wasLeft OrElse _isRightHovered <> wasRight Then
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> Windows.Forms.MouseButtons.Left Then Return

        Dim tr = ThumbRect()
        If Not tr.IsEmpty AndAlso tr.Contains(e.Location) Then
            _isDragging = True
            ' Records the starting point in screen coordinates, so drag deltas stay consistent
            ' while the pointer moves outside the bar.
            _dragStartScreenX = PointToScreen(e.Location).X
            _dragStartScroll = _parentPanel.GetScrollPositionX()
            Invalidate()
        ElseIf LeftArrowRect().Contains(e.Location) Then
            _scrollDirection = -1
            ' Scrolls one 40-pixel step at once; the timer then repeats the step until mouse up or
            ' mouse leave.
            ScrollByAmount(-40)
            _scrollTimer.Start()
        ElseIf RightArrowRect().Contains(e.Location) Then
            _scrollDirection = 1
            ScrollByAmount(40)
            _scrollTimer.Start()
        ElseIf TrackRect().Contains(e.Location) AndAlso Not tr.IsEmpty Then
            ' A page is the view width less 40, so some of the old view stays in sight. For
            ' example, a view of 250 pages by 210, toward whichever side of the thumb was clicked.
            Dim pageAmount = _parentPanel.GetViewWidth() - 40
            If e.X < tr.X Then
                ScrollByAmount(-pageAmount)
            Else
                ScrollByAmount(pageAmount)
            End If
        End If
    End Sub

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
        ' Arrow repeat stops when the pointer leaves. A thumb drag is not affected, because it is
        ' ended only by mouse up.
        If Not _isDragging Then _scrollTimer.Stop()
        Invalidate()
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>
    ''' Converts pointer movement into an offset by scaling with maxScroll / travel. With maxScroll
    ''' 750 and travel 141, each pixel is about 5.32 units, so a 10-pixel drag adds 53 to the offset
    ''' recorded at mouse down.
    ''' </summary>
    Private Sub HandleDrag(ByVal e As MouseEventArgs)
        If _parentPanel Is Nothing Then Return
        Dim cw = _parentPanel.GetContentWidth()
        Dim vw = _parentPanel.GetViewWidth()
        If cw <= vw Then Return

        Dim track = TrackRect()
        Dim ratio As Double = CDbl(vw) / CDbl(cw)
        Dim tw As Integer = Math.Max(CInt(track.Width * ratio), THUMB_MIN_WIDTH)
        Dim travel As Integer = track.Width - tw
        ' Guards the division below when the thumb fills the track.
        If travel <= 0 Then Return

        Dim maxScroll As Integer = cw - vw
        Dim delta As Integer = PointToScreen(e.Location).X - _dragStartScreenX
        Dim newScroll As Integer = _dragStartScroll + CInt(delta * (CDbl(maxScroll) / CDbl(travel)))
        ' Clamps the offset so that it stays between 0 and maxScroll, whatever the pointer
        ' overshoot.
        newScroll = Math.Max(0, Math.Min(newScroll, maxScroll))

        RaiseEvent ScrollChanged(newScroll)
    End Sub

    Private Sub ScrollByAmount(ByVal amount As Integer)
        If _parentPanel Is Nothing Then Return
        Dim cw = _parentPanel.GetContentWidth()
        Dim vw = _parentPanel.GetViewWidth()
        If cw <= vw Then Return
        Dim maxScroll As Integer = cw - vw
        ' Adds to the panel's current offset and clamps it, so repeated arrow ticks stop at either
        ' end.
        Dim newScroll As Integer = _parentPanel.GetScrollPositionX() + amount
        newScroll = Math.Max(0, Math.Min(newScroll, maxScroll))
        RaiseEvent ScrollChanged(newScroll)
    End Sub

    Private Sub ScrollTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _scrollTimer.Tick
        ScrollByAmount(_scrollDirection * 40)
    End Sub

    ''' <summary>
    ''' Draws a horizontal capsule. When the rectangle is no wider than it is tall, it becomes an
    ''' ellipse. Otherwise, half circles of diameter h form the left end (from 90° sweeping through
    ''' the left side) and the right end (from 270° through the right side). The path joins them
    ''' with the straight top and bottom edges.
    ''' </summary>
    Private Sub DrawPillH(ByVal g As Graphics, ByVal rect As Rectangle, ByVal clr As Color)
        Dim w As Integer = rect.Width
        Dim h As Integer = rect.Height
        Using path As New Drawing2D.GraphicsPath()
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

#End Region

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The timer is created by this control's field initializer and not placed in a
            ' component container, so it is disposed here.
            _scrollTimer.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
