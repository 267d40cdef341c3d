' Replaces a Panel's native scroll bars with slim custom-painted ones. The panel keeps WinForms
' AutoScroll for the actual scrolling, but hides the native bars whenever the non-client area is
' recalculated or layout runs. Its own vertical and horizontal bar controls sit as siblings in its
' parent, overlapping its right and bottom edges. Each bar reads content size, view size and
' position from the panel's Friend primitives, then raises ScrollChanged with an absolute position
' that the panel writes back to AutoScrollPosition. Almost every panel event, plus wheel events
' from any nested child, ends in UpdateScrollBars, which re-parents, positions, shows or hides the
' bars and reports vertical movement.
#Region "Namespaces"
Imports System.Runtime.InteropServices
#End Region

Public Class SlimScrollPanel
    Inherits Panel

#Region "Win32 API"
    Private Const SB_VERT As Integer = 1
    Private Const SB_HORZ As Integer = 0
    Private Const SB_BOTH As Integer = 3
    Private Const WM_NCCALCSIZE As Integer = &H83

    ''' <summary>
    ''' Raw import; callers go through the ShowScrollBar wrapper below instead of calling this
    ''' directly.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="ShowScrollBar")>
    Private Shared Function NativeShowScrollBar(hWnd As IntPtr, wBar As Integer, bShow As Boolean) As Boolean
    End Function

    ''' <summary> Where user32 lacks ShowScrollBar (Mono), the native bars are left as they are. </summary>
    Private Shared Function ShowScrollBar(hWnd As IntPtr, wBar As Integer, bShow As Boolean) As Boolean
        Try
            Return NativeShowScrollBar(hWnd, wBar, bShow)
        Catch ex As EntryPointNotFoundException
        Catch ex As DllNotFoundException
        End Try
        ' Reached only when the native function could not be found; the result then matches a
        ' failed native call.
        Return False
    End Function

#End Region

#Region "Fields"
    ''' <summary>
    ''' Thickness in pixels of both custom bars, and the smallest client height or width at which
    ''' NeedsVScroll or NeedsHScroll can report true.
    ''' </summary>
    Private Const SCROLLBAR_SIZE As Integer = 9
    Private _vScrollBar As SlimVScrollBar
    Private _hScrollBar As SlimHScrollBar
    ''' <summary>
    ''' Every descendant control that has the MouseWheel, ControlAdded and ControlRemoved handlers
    ''' attached; the set stops a control being hooked twice and lets Dispose unhook all of them.
    ''' </summary>
    Private _hookedControls As New HashSet(Of Control)()
    ''' <summary>
    ''' Last vertical position reported through ScrollPositionChanged; it starts at -1, which no
    ''' real position equals, so the first successful UpdateScrollBars raises the event.
    ''' </summary>
    Private _lastScrollY As Integer = -1

    ''' <summary>
    ''' Raised only when the vertical position changes; horizontal scrolling never raises it.
    ''' </summary>
    Public Event ScrollPositionChanged(sender As Object, e As EventArgs)
#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()
        ' AutoScroll keeps WinForms computing the scroll range and moving the children; only its
        ' native bars are suppressed.
        AutoScroll = True

        ' The bars are created hidden and without a parent; they get one only once the panel
        ' itself has a parent.
        _vScrollBar = New SlimVScrollBar(Me)
        _vScrollBar.Visible = False
        AddHandler _vScrollBar.ScrollChanged, AddressOf OnVScrollChanged

        _hScrollBar = New SlimHScrollBar(Me)
        _hScrollBar.Visible = False
        AddHandler _hScrollBar.ScrollChanged, AddressOf OnHScrollChanged
    End Sub
#End Region

#Region "Attach scrollbars to the parent panel"
    ''' <summary>
    ''' The bars live in the panel's parent rather than inside the panel, so they do not scroll with
    ''' the content and their bounds use the parent's coordinates. With no parent they are removed
    ''' from wherever they were. Otherwise each bar is moved only when it sits in a different
    ''' container, so repeated calls do no work.
    ''' </summary>
    Private Sub AttachScrollBarsToParent()
        If Parent Is Nothing Then
            If _vScrollBar IsNot Nothing AndAlso _vScrollBar.Parent IsNot Nothing Then _vScrollBar.Parent.Controls.Remove(_vScrollBar)
            If _hScrollBar IsNot Nothing AndAlso _hScrollBar.Parent IsNot Nothing Then _hScrollBar.Parent.Controls.Remove(_hScrollBar)
            Return
        End If

        If _vScrollBar IsNot Nothing AndAlso _vScrollBar.Parent IsNot Parent Then
            If _vScrollBar.Parent IsNot Nothing Then _vScrollBar.Parent.Controls.Remove(_vScrollBar)
            Parent.Controls.Add(_vScrollBar)
            ' Keeps the bar above the panel in the parent's z-order, since it overlaps the panel's
            ' edge.
            _vScrollBar.BringToFront()
        End If

        If _hScrollBar IsNot Nothing AndAlso _hScrollBar.Parent IsNot Parent Then
            If _hScrollBar.Parent IsNot Nothing Then _hScrollBar.Parent.Controls.Remove(_hScrollBar)
            Parent.Controls.Add(_hScrollBar)
            _hScrollBar.BringToFront()
        End If
    End Sub

    Protected Overrides Sub OnParentChanged(e As EventArgs)
        MyBase.OnParentChanged(e)
        AttachScrollBarsToParent()
        UpdateScrollBars()
    End Sub
#End Region

#Region "WndProc"

    ''' <summary>
    ''' Base handling runs first; WM_NCCALCSIZE recomputes the non-client area that holds the native
    ''' bars, so they are hidden again straight afterwards.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        If m.Msg = WM_NCCALCSIZE Then
            ShowScrollBar(Handle, SB_BOTH, False)
        End If
    End Sub
#End Region

#Region "Scroll Primitives"
    ''' <summary>
    ''' Returns the full scrollable height in content coordinates. AutoScrollPosition.Y is zero or
    ''' negative, so subtracting it undoes the scroll offset: a child with Bottom 400 while scrolled
    ''' 100 down (Y = -100) counts as 500. The result is never below DisplayRectangle.Height, and an
    ''' empty panel yields exactly that.
    ''' </summary>
    Friend Function GetContentHeight() As Integer
        Dim maxBottom As Integer = 0
        For Each c As Control In Controls
            Dim b = c.Bottom - AutoScrollPosition.Y
            If b > maxBottom Then maxBottom = b
        Next
        If DisplayRectangle.Height > maxBottom Then maxBottom = DisplayRectangle.Height
        Return maxBottom
    End Function

    ''' <summary>
    ''' Horizontal counterpart of GetContentHeight, using Right and AutoScrollPosition.X.
    ''' </summary>
    Friend Function GetContentWidth() As Integer
        Dim maxRight As Integer = 0
        For Each c As Control In Controls
            Dim r = c.Right - AutoScrollPosition.X
            If r > maxRight Then maxRight = r
        Next
        If DisplayRectangle.Width > maxRight Then maxRight = DisplayRectangle.Width
        Return maxRight
    End Function

    Friend Function GetViewHeight() As Integer
        Return ClientSize.Height
    End Function

    Friend Function GetViewWidth() As Integer
        Return ClientSize.Width
    End Function

    ''' <summary>
    ''' WinForms reports AutoScrollPosition as negative offsets; negating gives the non-negative
    ''' position the bars work with, from 0 to content minus view.
    ''' </summary>
    Friend Function GetScrollPositionY() As Integer
        Return -AutoScrollPosition.Y
    End Function

    Friend Function GetScrollPositionX() As Integer
        Return -AutoScrollPosition.X
    End Function

    ''' <summary>
    ''' False before the handle exists or when the client area is thinner than one bar, so no bar
    ''' appears on an uncreated or collapsed panel.
    ''' </summary>
    Friend Function NeedsVScroll() As Boolean
        If Not IsHandleCreated OrElse Me.ClientSize.Height < SCROLLBAR_SIZE Then Return False
        Return GetContentHeight() > Me.ClientSize.Height
    End Function

    Friend Function NeedsHScroll() As Boolean
        If Not IsHandleCreated OrElse Me.ClientSize.Width < SCROLLBAR_SIZE Then Return False
        Return GetContentWidth() > Me.ClientSize.Width
    End Function
#End Region

#Region "Update ScrollBars"
    ''' <summary>
    ''' Central resync called from nearly every event. Vertical is handled first because the
    ''' horizontal bar's width depends on whether the vertical one ended up visible. Any exception
    ''' is caught and ignored, leaving the bars as they were.
    ''' </summary>
    Private Sub UpdateScrollBars()
        Try
            If Parent Is Nothing Then Return
            AttachScrollBarsToParent()

            '--- Vertical scroll bar ---
            If _vScrollBar IsNot Nothing Then
                If Not NeedsVScroll() Then
                    _vScrollBar.Visible = False
                Else
                    ' Bounds are in the parent's coordinates: the bar covers the panel's rightmost
                    ' 9 pixels over its full height.
                    _vScrollBar.SetBounds(Me.Right - SCROLLBAR_SIZE, Me.Top, SCROLLBAR_SIZE, Me.Height)
                    _vScrollBar.BringToFront()
                    _vScrollBar.Visible = True
                    _vScrollBar.Invalidate()
                End If
            End If

            '--- Horizontal scroll bar ---
            If _hScrollBar IsNot Nothing Then
                If Not NeedsHScroll() Then
                    _hScrollBar.Visible = False
                Else
                    Dim hW As Integer = Width
                    ' Example: a 300-wide panel with the vertical bar showing gets a 291-wide
                    ' horizontal bar, so the two do not overlap in the bottom-right corner.
                    If _vScrollBar IsNot Nothing AndAlso _vScrollBar.Visible Then hW -= SCROLLBAR_SIZE
                    _hScrollBar.SetBounds(Left, Bottom - SCROLLBAR_SIZE, hW, SCROLLBAR_SIZE)
                    _hScrollBar.BringToFront()
                    _hScrollBar.Visible = True
                    _hScrollBar.Invalidate()
                End If
            End If

            Dim sp = GetScrollPositionY()
            ' Compared with the last reported value, so repeated updates at an unchanged position
            ' raise nothing.
            If sp <> _lastScrollY Then
                _lastScrollY = sp
                RaiseEvent ScrollPositionChanged(Me, EventArgs.Empty)
            End If
        Catch
        End Try
    End Sub
#End Region

#Region "Listen for Scrollbar Value Changes"
    ''' <summary>
    ''' The setter takes positive coordinates, so the current horizontal position is passed back
    ''' unchanged alongside the new vertical one; the resync then repaints the thumb in its new
    ''' place.
    ''' </summary>
    Private Sub OnVScrollChanged(newScrollPos As Integer)
        AutoScrollPosition = New Point(GetScrollPositionX(), newScrollPos)
        UpdateScrollBars()
    End Sub

    Private Sub OnHScrollChanged(newScrollPos As Integer)
        AutoScrollPosition = New Point(newScrollPos, GetScrollPositionY())
        UpdateScrollBars()
    End Sub

    ''' <summary>
    ''' Scrolling done by the base panel has moved the content, so the custom bars are brought in
    ''' line.
    ''' </summary>
    Protected Overrides Sub OnScroll(se As ScrollEventArgs)
        MyBase.OnScroll(se)
        UpdateScrollBars()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        UpdateScrollBars()
    End Sub
#End Region

#Region "Listen to EVENTS on the Panel"
    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        UpdateScrollBars()
    End Sub

    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        MyBase.OnLocationChanged(e)
        UpdateScrollBars()
    End Sub

    ''' <summary>
    ''' Layout may let AutoScroll recompute its range and show the native bars, so they are hidden
    ''' again before the custom ones update.
    ''' </summary>
    Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
        MyBase.OnLayout(levent)
        ShowScrollBar(Handle, SB_BOTH, False)
        UpdateScrollBars()
    End Sub

    Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
        MyBase.OnControlAdded(e)
        ' Hooking is skipped once Dispose has cleared the bar field, so controls added during
        ' teardown are not tracked.
        If _vScrollBar IsNot Nothing Then HookChild(e.Control)
        ShowScrollBar(Handle, SB_BOTH, False)
        UpdateScrollBars()
    End Sub

    Protected Overrides Sub OnControlRemoved(e As ControlEventArgs)
        MyBase.OnControlRemoved(e)
        ' Removes the handlers from the removed control and from its whole subtree.
        UnhookChild(e.Control)
    End Sub
#End Region

#Region "Listen to CHILDREN controls"
    ''' <summary>
    ''' Recursively hooks a control and its whole subtree. Listening to ControlAdded and
    ''' ControlRemoved inside that subtree means nested controls added later are covered too. The
    ''' set check prevents a second attachment of the same handlers.
    ''' </summary>
    Private Sub HookChild(ctrl As Control)
        If _hookedControls.Contains(ctrl) Then Return
        _hookedControls.Add(ctrl)
        AddHandler ctrl.MouseWheel, AddressOf Child_MouseWheel
        AddHandler ctrl.ControlAdded, AddressOf Child_ControlAdded
        AddHandler ctrl.ControlRemoved, AddressOf Child_ControlRemoved
        For Each c As Control In ctrl.Controls
            HookChild(c)
        Next
    End Sub

    ''' <summary>
    ''' Mirror of HookChild; a control not in the set returns at once, so unhooking twice does
    ''' nothing extra.
    ''' </summary>
    Private Sub UnhookChild(ctrl As Control)
        If Not _hookedControls.Contains(ctrl) Then Return
        _hookedControls.Remove(ctrl)
        RemoveHandler ctrl.MouseWheel, AddressOf Child_MouseWheel
        RemoveHandler ctrl.ControlAdded, AddressOf Child_ControlAdded
        RemoveHandler ctrl.ControlRemoved, AddressOf Child_ControlRemoved
        For Each c As Control In ctrl.Controls
            UnhookChild(c)
        Next
    End Sub

    Private Sub Child_ControlAdded(sender As Object, e As ControlEventArgs)
        HookChild(e.Control)
    End Sub

    Private Sub Child_ControlRemoved(sender As Object, e As ControlEventArgs)
        UnhookChild(e.Control)
    End Sub

    ''' <summary>
    ''' Resyncs the bars after a wheel event on any hooked descendant.
    ''' </summary>
    Private Sub Child_MouseWheel(sender As Object, e As MouseEventArgs)
        UpdateScrollBars()
    End Sub
#End Region

#Region "Dispose and Cleanup"
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' ToArray snapshots the set because UnhookChild removes entries while the loop runs.
            For Each ctrl In _hookedControls.ToArray()
                UnhookChild(ctrl)
            Next

            ' remove our scrollbars from their parent
            If _vScrollBar IsNot Nothing AndAlso _vScrollBar.Parent IsNot Nothing Then
                _vScrollBar.Parent.Controls.Remove(_vScrollBar)
            End If

            If _hScrollBar IsNot Nothing AndAlso _hScrollBar.Parent IsNot Nothing Then
                _hScrollBar.Parent.Controls.Remove(_hScrollBar)
            End If

            ' The bars are detached first and then disposed, and the fields are cleared so later
            ' calls see Nothing.
            If _vScrollBar IsNot Nothing Then
                _vScrollBar.Dispose()
                _vScrollBar = Nothing
            End If

            If _hScrollBar IsNot Nothing Then
                _hScrollBar.Dispose()
                _hScrollBar = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
#End Region

End Class

'======================================================================
'  SlimVScrollBar - Custom painted vertical scrollbar
'======================================================================
Friend Class SlimVScrollBar
    Inherits Control

#Region "Fields"
    ''' <summary>
    ''' Source of every size and position the bar uses; the bar keeps no scroll position of its own.
    ''' </summary>
    Private _parentPanel As SlimScrollPanel
    ''' <summary>
    ''' Height of each arrow button; the track is the space between the two.
    ''' </summary>
    Private Const ARROW_HEIGHT As Integer = 12
    ''' <summary>
    ''' Floor for the thumb height so that very long content still yields a thumb that can be
    ''' grabbed.
    ''' </summary>
    Private Const THUMB_MIN_HEIGHT As Integer = 20

    Private _trackColor As Color = Color.FromArgb(248, 248, 248)
    Private _borderColor As Color = Color.FromArgb(228, 228, 228)
    Private _thumbColor As Color = Color.FromArgb(190, 195, 200)
    Private _thumbHoverColor As Color = Color.FromArgb(160, 165, 170)
    Private _thumbActiveColor As Color = Color.FromArgb(140, 145, 150)
    Private _arrowColor As Color = Color.FromArgb(80, 80, 80)
    Private _arrowHoverBg As Color = Color.FromArgb(235, 235, 235)

    ''' <summary>
    ''' Drag state: the screen Y and panel position captured at mouse-down. Each move is computed
    ''' from these starting values, not from the previous move.
    ''' </summary>
    Private _isDragging As Boolean
    Private _dragStartScreenY As Integer
    Private _dragStartScroll As Integer
    Private _isThumbHovered As Boolean
    Private _isUpHovered As Boolean
    Private _isDownHovered As Boolean

    ''' <summary>
    ''' Drives auto-repeat while an arrow is held: a step of 40 every 60 ms in _scrollDirection,
    ''' which is -1 for up and 1 for down.
    ''' </summary>
    Private WithEvents _scrollTimer As New Timer() With {.Interval = 60}
    Private _scrollDirection As Integer

    ''' <summary>
    ''' Carries an absolute vertical position, already clamped to 0 through content minus view.
    ''' </summary>
    Public Event ScrollChanged(newScrollPos As Integer)
#End Region

#Region "Constructor"
    Public Sub New(parent As SlimScrollPanel)
        MyBase.New()
        _parentPanel = parent
        SetStyle(ControlStyles.UserPaint Or
                 ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        Cursor = Cursors.Default
    End Sub
#End Region

#Region "Body Rectangles"
    Private Function UpArrowRect() As Rectangle
        Return New Rectangle(0, 0, Width, ARROW_HEIGHT)
    End Function

    Private Function DownArrowRect() As Rectangle
        Return New Rectangle(0, Height - ARROW_HEIGHT, Width, ARROW_HEIGHT)
    End Function

    ''' <summary>
    ''' Example: a 300-high bar gives a track starting at y 12 with height 276.
    ''' </summary>
    Private Function TrackRect() As Rectangle
        Return New Rectangle(0, ARROW_HEIGHT, Width, Height - ARROW_HEIGHT * 2)
    End Function

    ''' <summary>
    ''' Thumb height is the track scaled by view over content, at least 20; its offset is the scroll
    ''' fraction of the free track. Example: track 276 at y 12, content 1200, view 300 gives ratio
    ''' 0.25 and height 69, leaving 207 free. At position 300 of 900 the thumb starts at 12 + 69 =
    ''' 81. Returns empty when nothing scrolls, the track has no height, or the thumb would fill the
    ''' track.
    ''' </summary>
    Private Function ThumbRect() As Rectangle
        If _parentPanel Is Nothing Then Return Rectangle.Empty
        Dim cH = _parentPanel.GetContentHeight()
        Dim vH = _parentPanel.GetViewHeight()
        If cH <= vH Then Return Rectangle.Empty

        Dim track = TrackRect()
        If track.Height <= 0 Then Return Rectangle.Empty

        Dim ratio = CDbl(vH) / CDbl(cH)
        Dim tH = Math.Max(CInt(track.Height * ratio), THUMB_MIN_HEIGHT)
        If tH >= track.Height Then Return Rectangle.Empty

        Dim maxScroll = cH - vH
        Dim curScroll = _parentPanel.GetScrollPositionY()
        Dim avlY = track.Height - tH
        Dim tY = track.Y + CInt((CDbl(curScroll) / CDbl(maxScroll)) * CDbl(avlY))
        Dim pad = 2
        ' Inset by 2 pixels on each side, so a 9-wide bar gets a 5-wide thumb.
        Return New Rectangle(pad, tY, Width - pad * 2, tH)
    End Function
#End Region

#Region "Paint"
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Using bg As New SolidBrush(_trackColor)
            g.FillRectangle(bg, ClientRectangle)
        End Using
        Using bp As New Pen(_borderColor)
            g.DrawRectangle(bp, 0, 0, Width - 1, Height - 1)
        End Using

        ' up arrow
        If _isUpHovered Then
            ' Hover background is drawn inside the 1-pixel border before the arrow glyph goes on
            ' top.
            Using hb As New SolidBrush(_arrowHoverBg)
                g.FillRectangle(hb, New Rectangle(1, 1, Width - 2, ARROW_HEIGHT - 1))
            End Using
        End If
        SlimScrollBarHelper.DrawArrow(g, UpArrowRect(), True, False)

        ' down arrow
        If _isDownHovered Then
            Using hb As New SolidBrush(_arrowHoverBg)
                g.FillRectangle(hb, New Rectangle(1, Height - ARROW_HEIGHT, Width - 2, ARROW_HEIGHT - 1))
            End Using
        End If
        SlimScrollBarHelper.DrawArrow(g, DownArrowRect(), False, False)

        ' arrow/track dividers
        Using lp As New Pen(_borderColor)
            g.DrawLine(lp, 0, ARROW_HEIGHT, Width - 1, ARROW_HEIGHT)
            g.DrawLine(lp, 0, Height - ARROW_HEIGHT, Width - 1, Height - ARROW_HEIGHT)
        End Using

        ' thumb
        Dim tR = ThumbRect()
        If Not tR.IsEmpty Then
            ' Dragging takes precedence over hover, and hover over the resting colour.
            Dim tC = If(_isDragging, _thumbActiveColor, If(_isThumbHovered, _thumbHoverColor, _thumbColor))
            SlimScrollBarHelper.DrawPill(g, tR, tC)
        End If
    End Sub
#End Region

#Region "Interaction"
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' During a drag, moves only scroll and the hover flags stay as they were.
        If _isDragging Then
            HandleDrag(e)
            Return
        End If

        Dim preThumbHover = _isThumbHovered
        Dim preUpHover = _isUpHovered
        Dim preDownHover = _isDownHovered

        _isThumbHovered = ThumbRect().Contains(e.Location)
        _isUpHovered = UpArrowRect().Contains(e.Location)
        _isDownHovered = DownArrowRect().Contains(e.Location)

        ' Repaints only when a hover flag actually changed, not on every mouse move.
        If _isThumbHovered <> preThumbHover OrElse
       _isUpHovered <> preUpHover OrElse
       _isDownHovered <> preDownHover Then Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Only the left button acts. Hits are tested in the order thumb, up arrow, down arrow,
        ' track, and each branch returns early.
        If e.Button <> MouseButtons.Left Then Return

        Dim tR = ThumbRect()
        If Not tR.IsEmpty AndAlso tR.Contains(e.Location) Then
            _isDragging = True
            _dragStartScreenY = PointToScreen(e.Location).Y
            _dragStartScroll = _parentPanel.GetScrollPositionY()
            Invalidate()
            Return
        End If

        If UpArrowRect().Contains(e.Location) Then
            _scrollDirection = -1
            ' One step happens immediately; the timer then repeats it until the button is released
            ' or the pointer leaves.
            ScrollByAmount(-40)
            _scrollTimer.Start()
            Return
        End If

        If DownArrowRect().Contains(e.Location) Then
            _scrollDirection = 1
            ScrollByAmount(40)
            _scrollTimer.Start()
            Return
        End If

        If TrackRect().Contains(e.Location) AndAlso Not tR.IsEmpty Then
            ' A page is the view height less 40, so part of the previous page stays visible: a
            ' 300-high view pages by 260. Clicks above the thumb page up and clicks below it page
            ' down.
            Dim pgH = _parentPanel.GetViewHeight() - 40
            If e.Y < tR.Y Then
                ScrollByAmount(-pgH)
            Else
                ScrollByAmount(pgH)
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Ends any drag or arrow repeat, whichever button is released.
        _isDragging = False
        _scrollTimer.Stop()
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _isThumbHovered = False
        _isUpHovered = False
        _isDownHovered = False
        ' Leaving the bar stops arrow auto-repeat, but an active thumb drag keeps going.
        If Not _isDragging Then _scrollTimer.Stop()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Converts pointer travel to scroll distance with the same thumb geometry as ThumbRect. With
    ''' 207 pixels of free track for 900 of scrolling, a 46-pixel drag moves 46 × 900 / 207 = 200.
    ''' Travel is measured from the mouse-down point in screen coordinates, and the result is
    ''' clamped to 0 through maxScroll.
    ''' </summary>
    Private Sub HandleDrag(e As MouseEventArgs)
        If _parentPanel Is Nothing Then Return
        Dim cH = _parentPanel.GetContentHeight()
        Dim vH = _parentPanel.GetViewHeight()
        If cH <= vH Then Return

        Dim track = TrackRect()
        Dim ratio = CDbl(vH) / CDbl(cH)
        Dim tH = Math.Max(CInt(track.Height * ratio), THUMB_MIN_HEIGHT)
        Dim avlY = track.Height - tH
        If avlY <= 0 Then Return

        Dim maxScroll = cH - vH
        Dim deltaY = PointToScreen(e.Location).Y - _dragStartScreenY
        Dim delta = CInt(deltaY * (CDbl(maxScroll) / CDbl(avlY)))
        Dim newScroll = Math.Max(0, Math.Min(_dragStartScroll + delta, maxScroll))
        RaiseEvent ScrollChanged(newScroll)
    End Sub

    ''' <summary>
    ''' Relative step from the panel's current position, clamped to 0 through maxScroll; does
    ''' nothing when the content fits the view.
    ''' </summary>
    Private Sub ScrollByAmount(amount As Integer)
        If _parentPanel Is Nothing Then Return
        Dim cH = _parentPanel.GetContentHeight()
        Dim vH = _parentPanel.GetViewHeight()
        If cH <= vH Then Return

        Dim maxScroll = cH - vH
        Dim newScroll = Math.Max(0, Math.Min(_parentPanel.GetScrollPositionY() + amount, maxScroll))
        RaiseEvent ScrollChanged(newScroll)
    End Sub

    Private Sub ScrollTimer_Tick(sender As Object, e As EventArgs) Handles _scrollTimer.Tick
        ScrollByAmount(_scrollDirection * 40)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The timer is created by this bar, so it is disposed along with it.
        If disposing Then _scrollTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub
#End Region

End Class
