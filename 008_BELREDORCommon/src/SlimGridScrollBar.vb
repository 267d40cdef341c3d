Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' A slim overlay scroll bar that replaces the unstyled native VScroll rail.
''' </summary>
Public Class SlimGridScrollBar
  Inherits Control

#Region " Declarations "

  'Defaults
  Private Const THUMB_WIDTH As Integer = 4
  Private _thumbWidth As Integer = THUMB_WIDTH
  Private Const THUMB_MIN_HEIGHT As Integer = 26
  Private Const OVERLAY_WIDTH As Integer = 8
  Private Const TOP_PAD As Integer = 2
  Private Const RAIL_ALPHA As Integer = 55

  'Fields
  Private _grid As DataGridView
  Private _panel As ScrollableControl
  Private _host As ISlimScrollHost
  Private _nativeBar As VScrollBar
  Private _native As Control
  Private _nativeHook As NativeScrollHook
  Private _inNativeSync As Boolean
  Private _alwaysMask As Boolean

  'Theming
  Private _useTheme As Boolean
  Private _trackColor As Color = Color.Empty
  Private _thumb As Color = Color.FromArgb(195, 200, 206)
  Private _thumbHover As Color = Color.FromArgb(167, 174, 182)
  Private _thumbActive As Color = Color.FromArgb(139, 147, 156)
  Private _suppressed As Boolean
  Private _overlayContent As Boolean
  Private _barWidth As Integer = OVERLAY_WIDTH
  Private _autoHide As Boolean
  Private _showTrackRail As Boolean
  Private _thumbAlpha As Integer = 255
  Private WithEvents _fadeTimer As New Timer With {.Interval = 50}
  Private WithEvents _hideTimer As New Timer With {.Interval = 150}
  Private _hideNow As Boolean
  Private _lastThumb As Rectangle = Rectangle.Empty
  Private _lastTrack As Color = Color.Empty

  'Hover
  Private _isThumbHovered As Boolean
  'Drag
  Private _isDragging As Boolean
  Private _dragStartScreenY As Integer
  Private _dragStartPos As Integer

  'Page
  Private Const PAGE_REPEAT_DELAY As Integer = 350
  Private Const PAGE_REPEAT_INTERVAL As Integer = 60
  Private WithEvents _pageTimer As New Timer With {.Interval = PAGE_REPEAT_DELAY}
  Private _pageDir As Integer
  Private _pageY As Integer

  'Mounted Scroll
  Private Const HOVER_WATCH_INTERVAL As Integer = 150

  'Win32
  <StructLayout(LayoutKind.Sequential)>
  Private Structure SCROLLINFO
    ''' <summary>
    ''' Field order and types must match the Win32 SCROLLINFO layout, which the sequential layout
    ''' preserves.
    ''' </summary>
    Public cbSize As Integer
    Public fMask As Integer
    Public nMin As Integer
    Public nMax As Integer
    Public nPage As Integer
    Public nPos As Integer
    Public nTrackPos As Integer
  End Structure

  Private Const SB_VERT As Integer = 1
  Private Const SIF_ALL As Integer = &H17
  Private Const EM_LINESCROLL As Integer = &HB6
  Private Const EM_GETSCROLLPOS As Integer = &H4DD
  Private Const EM_SETSCROLLPOS As Integer = &H4DE

  <StructLayout(LayoutKind.Sequential)>
  Private Structure POINTAPI
    Public x As Integer
    Public y As Integer
  End Structure

  <DllImport("user32.dll")>
  Private Shared Function GetScrollInfo(ByVal hWnd As IntPtr, ByVal fnBar As Integer, ByRef si As SCROLLINFO) As Boolean
  End Function

  <DllImport("user32.dll")>
  Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
  End Function

  ''' <summary>
  ''' Binding SendMessageW with a ByRef POINTAPI passes the point's address as lParam.
  ''' </summary>
  <DllImport("user32.dll", EntryPoint:="SendMessageW")>
  Private Shared Function SendMessagePoint(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByRef pt As POINTAPI) As Integer
  End Function

#End Region

#Region " Constructor "

  ''' <summary>
  ''' Constructs a new instance of <c>SlimGridScrollBar</c>.
  ''' </summary>
  Public Sub New()
    SetStyle(ControlStyles.UserPaint Or
             ControlStyles.ResizeRedraw Or
             ControlStyles.AllPaintingInWmPaint Or
             ControlStyles.OptimizedDoubleBuffer, True)
    ' The bar is not selectable, so clicking it does not take focus from the attached control.
    SetStyle(ControlStyles.Selectable, False)
    Me.TabStop = False
    Me.Cursor = Cursors.Default
    ' The bar stays hidden until SyncBar finds something to scroll.
    Me.Visible = False
  End Sub

#End Region

#Region " Methods "

#Region " Properties "

  ''' <summary>
  ''' Gets or sets a boolean value that determines whether the theme colors are used for the thumb.
  ''' </summary>
  Public Property UseTheme As Boolean
    Get
      Return _useTheme
    End Get
    Set(value As Boolean)
      _useTheme = value
      Me.ApplyTheme()
    End Set
  End Property

  ''' <summary>
  ''' The color of the track (background) of the scroll bar.
  ''' </summary>
  Public Property TrackColor As Color
    Get
      Return _trackColor
    End Get
    Set(ByVal value As Color)
      _trackColor = value
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>
  ''' The width, in pixels, of the scroll bar.
  ''' </summary>
  Public Property BarWidth As Integer
    Get
      Return _barWidth
    End Get
    Set(ByVal value As Integer)
      ' The bar is never narrower than the thumb.
      Dim w As Integer = Math.Max(_thumbWidth, value)
      If _barWidth <> w Then
        _barWidth = w
        SyncBar()
      End If
    End Set
  End Property

  ''' <summary>
  ''' The width, in pixels, of the thumb (the draggable grip inside the scroll bar).
  ''' </summary>
  Public Property ThumbWidth As Integer
    Get
      Return _thumbWidth
    End Get
    Set(ByVal value As Integer)
      Dim w As Integer = Math.Max(1, value)
      If _thumbWidth <> w Then
        _thumbWidth = w
        ' Widening the thumb widens the bar with it so the thumb always fits.
        If _barWidth < w Then _barWidth = w
        SyncBar()
        Invalidate()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets a boolean value that determines whether the <c>SlimGridScrollBar</c> overlays its attached content instead of sitting beside it.
  ''' </summary>
  Public Property OverlayContent As Boolean
    Get
      Return _overlayContent
    End Get
    Set(ByVal value As Boolean)
      If _overlayContent <> value Then
        _overlayContent = value
        ApplyGridScrollMode()
        SyncBar()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets a boolean value that determines whether the <c>SlimGridScrollBar</c> hides when not in use.
  ''' </summary>
  Public Property AutoHide As Boolean
    Get
      Return _autoHide
    End Get
    Set(ByVal value As Boolean)
      If _autoHide <> value Then
        _autoHide = value
        ' Enabling AutoHide starts the thumb fully transparent until mouse activity fades it in.
        ' Disabling it shows the thumb at full opacity at once.
        _thumbAlpha = If(value, 0, 255)
        _fadeTimer.Stop()
        Invalidate()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets a boolean value that determines whether the <c>SlimGridScrollBar</c> shows a rail behind the thumb.
  ''' </summary>
  Public Property ShowTrackRail As Boolean
    Get
      Return _showTrackRail
    End Get
    Set(ByVal value As Boolean)
      If _showTrackRail <> value Then
        _showTrackRail = value
        Invalidate()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets a boolean value that determines whether the <c>SlimGridScrollBar</c> is hidden and cannot be interacted with.
  ''' </summary>
  Public Property Suppressed As Boolean
    Get
      Return _suppressed
    End Get
    Set(value As Boolean)
      If _suppressed <> value Then
        _suppressed = value
        SyncBar()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets a boolean value that determines whether the <c>SlimGridScrollBar</c>
  ''' keeps covering the native scroll bar of an attached control even when there is nothing to scroll.
  ''' </summary>
  Public Property AlwaysMask As Boolean
    Get
      Return _alwaysMask
    End Get
    Set(ByVal value As Boolean)
      If _alwaysMask <> value Then
        _alwaysMask = value
        SyncBar()
      End If
    End Set
  End Property

#End Region

#Region " Attachment "

  ''' <summary>
  ''' Attaches the <c>SlimGridScrollBar</c> to the specified <c>DataGridView</c>.
  ''' </summary>
  Public Sub Attach(ByVal grid As DataGridView)
    If grid Is Nothing Then Return
    Detach()
    Me._grid = grid

    AddHandler _grid.Scroll, AddressOf Grid_Scroll
    AddHandler _grid.RowsAdded, AddressOf Grid_RowsAdded
    AddHandler _grid.RowsRemoved, AddressOf Grid_RowsRemoved
    AddHandler _grid.RowHeightChanged, AddressOf Grid_RowHeightChanged
    AddHandler _grid.SizeChanged, AddressOf Grid_Changed
    AddHandler _grid.LocationChanged, AddressOf Grid_Changed
    AddHandler _grid.VisibleChanged, AddressOf Grid_Changed
    AddHandler _grid.ParentChanged, AddressOf Grid_Changed
    AddHandler _grid.HandleCreated, AddressOf Grid_Changed
    AddHandler _grid.MouseEnter, AddressOf Grid_MouseOver
    AddHandler _grid.MouseMove, AddressOf Grid_MouseMove
    AddHandler _grid.MouseLeave, AddressOf Grid_MouseOver
    AddHandler _grid.MouseWheel, AddressOf Grid_MouseWheel
    AddHandler _grid.CurrentCellChanged, AddressOf Grid_CurrentCellChanged
    AddHandler _grid.Disposed, AddressOf Grid_Disposed

    HookNativeBar()
    ApplyGridScrollMode()
    ApplyTheme()
    SyncBar()
  End Sub

  ''' <summary>
  ''' Attaches the <c>SlimGridScrollBar</c> to the specified <c>ScrollableControl</c>.
  ''' </summary>
  Public Sub AttachPanel(ByVal panel As ScrollableControl)
    If panel Is Nothing Then Return
    Detach()
    Me._panel = panel
    Me._host = TryCast(panel, ISlimScrollHost)

    If Me._host IsNot Nothing Then AddHandler _host.ScrollOffsetChanged, AddressOf Panel_HostScrolled

    AddHandler _panel.Scroll, AddressOf Panel_Scroll
    AddHandler _panel.MouseWheel, AddressOf Panel_MouseWheel
    AddHandler _panel.SizeChanged, AddressOf Grid_Changed
    AddHandler _panel.LocationChanged, AddressOf Grid_Changed
    AddHandler _panel.VisibleChanged, AddressOf Grid_Changed
    AddHandler _panel.ParentChanged, AddressOf Grid_Changed
    AddHandler _panel.HandleCreated, AddressOf Grid_Changed
    AddHandler _panel.Layout, AddressOf Panel_Layout
    AddHandler _panel.MouseEnter, AddressOf Grid_MouseOver
    AddHandler _panel.MouseMove, AddressOf Grid_MouseMove
    AddHandler _panel.MouseLeave, AddressOf Grid_MouseOver
    AddHandler _panel.Disposed, AddressOf Grid_Disposed

    StartHoverWatch()
    ApplyTheme()
    SyncBar()
  End Sub

  ''' <summary>
  ''' Attaches the <c>SlimGridScrollBar</c> to the specified textbox.
  ''' </summary>
  Public Sub AttachTextBox(ByVal txt As TextBoxBase)
    AttachNative(txt)
  End Sub

  ''' <summary>
  ''' Attaches the <c>SlimGridScrollBar</c> to the specified textbox.
  ''' </summary>
  Public Sub AttachTextBox(ByVal txt As TextBox)
    AttachNative(txt)
  End Sub

  ''' <summary>
  ''' Attaches the <c>SlimGridScrollBar</c> to the specified listbox.
  ''' </summary>
  Public Sub AttachListBox(ByVal lst As ListBox)
    AttachNative(lst)
  End Sub

  ''' <summary>
  ''' Attaches the <c>SlimGridScrollBar</c> to the specified native control.
  ''' </summary>
  Private Sub AttachNative(ByVal ctl As Control)
    If ctl Is Nothing Then Return
    Detach()
    Me._native = ctl
    AddHandler _native.TextChanged, AddressOf Grid_Changed
    AddHandler _native.SizeChanged, AddressOf Grid_Changed
    AddHandler _native.LocationChanged, AddressOf Grid_Changed
    AddHandler _native.VisibleChanged, AddressOf Grid_Changed
    AddHandler _native.ParentChanged, AddressOf Grid_Changed
    AddHandler _native.HandleCreated, AddressOf Native_HandleCreated
    AddHandler _native.MouseEnter, AddressOf Grid_MouseOver
    AddHandler _native.MouseMove, AddressOf Grid_MouseMove
    AddHandler _native.MouseLeave, AddressOf Grid_MouseOver
    AddHandler _native.Disposed, AddressOf Grid_Disposed
    HookNative()
    StartHoverWatch()
    ApplyTheme()
    SyncBar()
  End Sub

  ''' <summary>
  ''' Detaches the scroll bar from whatever it was attached to.
  ''' </summary>
  Public Sub Detach()
    ' Paging and hover polling stop before handlers are removed, so no tick runs against a
    ' half-detached control.
    StopPaging()
    If _hoverTimer.Enabled Then _hoverTimer.Stop()
    UnhookNativeBar()

    If Me._native IsNot Nothing Then
      ' The window subclass is released before the control reference is dropped.
      UnhookNative()
      RemoveHandler _native.TextChanged, AddressOf Grid_Changed
      RemoveHandler _native.SizeChanged, AddressOf Grid_Changed
      RemoveHandler _native.LocationChanged, AddressOf Grid_Changed
      RemoveHandler _native.VisibleChanged, AddressOf Grid_Changed
      RemoveHandler _native.ParentChanged, AddressOf Grid_Changed
      RemoveHandler _native.HandleCreated, AddressOf Native_HandleCreated
      RemoveHandler _native.MouseEnter, AddressOf Grid_MouseOver
      RemoveHandler _native.MouseMove, AddressOf Grid_MouseMove
      RemoveHandler _native.MouseLeave, AddressOf Grid_MouseOver
      RemoveHandler _native.Disposed, AddressOf Grid_Disposed
      Me._native = Nothing
    End If

    If Me._panel IsNot Nothing Then

      If _host IsNot Nothing Then
        RemoveHandler _host.ScrollOffsetChanged, AddressOf Panel_HostScrolled
        _host = Nothing
      End If

      RemoveHandler _panel.Scroll, AddressOf Panel_Scroll
      RemoveHandler _panel.MouseWheel, AddressOf Panel_MouseWheel
      RemoveHandler _panel.SizeChanged, AddressOf Grid_Changed
      RemoveHandler _panel.LocationChanged, AddressOf Grid_Changed
      RemoveHandler _panel.VisibleChanged, AddressOf Grid_Changed
      RemoveHandler _panel.ParentChanged, AddressOf Grid_Changed
      RemoveHandler _panel.HandleCreated, AddressOf Grid_Changed
      RemoveHandler _panel.Layout, AddressOf Panel_Layout
      RemoveHandler _panel.MouseEnter, AddressOf Grid_MouseOver
      RemoveHandler _panel.MouseMove, AddressOf Grid_MouseMove
      RemoveHandler _panel.MouseLeave, AddressOf Grid_MouseOver
      RemoveHandler _panel.Disposed, AddressOf Grid_Disposed
      Me._panel = Nothing
    End If

    If Me._grid IsNot Nothing Then
      RemoveHandler _grid.Scroll, AddressOf Grid_Scroll
      RemoveHandler _grid.RowsAdded, AddressOf Grid_RowsAdded
      RemoveHandler _grid.RowsRemoved, AddressOf Grid_RowsRemoved
      RemoveHandler _grid.RowHeightChanged, AddressOf Grid_RowHeightChanged
      RemoveHandler _grid.SizeChanged, AddressOf Grid_Changed
      RemoveHandler _grid.LocationChanged, AddressOf Grid_Changed
      RemoveHandler _grid.VisibleChanged, AddressOf Grid_Changed
      RemoveHandler _grid.ParentChanged, AddressOf Grid_Changed
      RemoveHandler _grid.HandleCreated, AddressOf Grid_Changed
      RemoveHandler _grid.MouseEnter, AddressOf Grid_MouseOver
      RemoveHandler _grid.MouseMove, AddressOf Grid_MouseMove
      RemoveHandler _grid.MouseLeave, AddressOf Grid_MouseOver
      RemoveHandler _grid.MouseWheel, AddressOf Grid_MouseWheel
      RemoveHandler _grid.CurrentCellChanged, AddressOf Grid_CurrentCellChanged
      RemoveHandler _grid.Disposed, AddressOf Grid_Disposed
      Me._grid = Nothing
    End If
  End Sub

#End Region

#Region " Native Detection "

  ''' <summary>
  ''' Looks for the vertical native scroll bar in the grid and hooks its events.
  ''' </summary>
  Private Sub HookNativeBar()
    UnhookNativeBar()
    _nativeBar = FindNativeBar()
    If _nativeBar IsNot Nothing Then
      AddHandler _nativeBar.ValueChanged, AddressOf NativeBar_Changed
      AddHandler _nativeBar.VisibleChanged, AddressOf NativeBar_Changed
      AddHandler _nativeBar.SizeChanged, AddressOf NativeBar_Changed
      AddHandler _nativeBar.LocationChanged, AddressOf NativeBar_Changed
    End If
  End Sub

  ''' <summary>
  ''' Unhooks the events between the <c>SlimGridScrollBar</c> and the native scroll bar.
  ''' </summary>
  Private Sub UnhookNativeBar()
    If _nativeBar IsNot Nothing Then
      RemoveHandler _nativeBar.ValueChanged, AddressOf NativeBar_Changed
      RemoveHandler _nativeBar.VisibleChanged, AddressOf NativeBar_Changed
      RemoveHandler _nativeBar.SizeChanged, AddressOf NativeBar_Changed
      RemoveHandler _nativeBar.LocationChanged, AddressOf NativeBar_Changed
      _nativeBar = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Sets the default scrolling behavior of the attached grid to cope with the attached bar.
  ''' </summary>
  Private Sub ApplyGridScrollMode()
    Try

      If _grid Is Nothing OrElse _grid.IsDisposed Then Return

      If _overlayContent Then
        ' Overlay mode turns off the grid's own bars, horizontal included. Leaving overlay
        ' restores a vertical bar only if none was set.
        If _grid.ScrollBars <> ScrollBars.None Then _grid.ScrollBars = ScrollBars.None
      Else
        If _grid.ScrollBars = ScrollBars.None Then _grid.ScrollBars = ScrollBars.Vertical
      End If

    Catch

    End Try
  End Sub

  ''' <summary>
  ''' Returns the native vertical scroll bar of the grid.
  ''' </summary>
  Private Function FindNativeBar() As VScrollBar
    If _grid Is Nothing OrElse _grid.IsDisposed Then Return Nothing
    ' The DataGridView keeps its scroll bars as child controls; the first VScrollBar found is
    ' used.
    For Each c As Control In _grid.Controls
      Dim bar As VScrollBar = TryCast(c, VScrollBar)
      If bar IsNot Nothing Then Return bar
    Next
    Return Nothing
  End Function

#End Region

#Region " Theme and Paint "

  ''' <summary>
  ''' Applies a ready-to-use theme including the correct colors.
  ''' </summary>
  Public Sub ApplyTheme()
    Try

      If _useTheme AndAlso Template.IS_DARK_THEME Then
        _thumb = SafeColor(Template.SCROLLBAR_SCROLL_COLOR, Color.FromArgb(104, 104, 104))
        ' On a dark theme, hover and active are lighter than the resting colour. Example: the
        ' 104 grey fallback gives 134 for hover and 159 for active.
        _thumbHover = Shift(_thumb, 30)
        _thumbActive = Shift(_thumb, 55)
      Else
        _thumb = Color.FromArgb(195, 200, 206)
        _thumbHover = Color.FromArgb(167, 174, 182)
        _thumbActive = Color.FromArgb(139, 147, 156)
      End If
      Invalidate()
    Catch

    End Try
  End Sub

  ''' <summary>
  ''' Checks the passed in color, and if it is invalid (empty or fully transparent), returns the fallback instead.
  ''' </summary>
  Private Shared Function SafeColor(ByVal c As Color, ByVal fallback As Color) As Color
    If c.IsEmpty OrElse c.A = 0 Then Return fallback
    Return c
  End Function

  ''' <summary>
  ''' Returns a lighter or darker color, based on the passed in amount.
  ''' </summary>
  Private Shared Function Shift(ByVal c As Color, ByVal amount As Integer) As Color
    Dim r As Integer = Math.Max(0, Math.Min(255, c.R + amount))
    Dim g As Integer = Math.Max(0, Math.Min(255, c.G + amount))
    Dim b As Integer = Math.Max(0, Math.Min(255, c.B + amount))
    ' Each channel is clamped to 0..255. The result is always fully opaque, because the input
    ' alpha is dropped.
    Return Color.FromArgb(r, g, b)
  End Function

  ''' <summary>
  ''' Gets the set background color specified by the .TrackColor property.
  ''' </summary>
  Private Function CurrentTrackColor() As Color
    ' An empty or fully transparent TrackColor falls back to the attached control's background.
    ' For a grid that is BackgroundColor, the area behind the cells.
    If Not _trackColor.IsEmpty AndAlso _trackColor.A > 0 Then Return _trackColor
    If _grid IsNot Nothing AndAlso Not _grid.IsDisposed Then Return _grid.BackgroundColor
    If _panel IsNot Nothing AndAlso Not _panel.IsDisposed Then Return _panel.BackColor
    If _native IsNot Nothing AndAlso Not _native.IsDisposed Then Return _native.BackColor
    Return Color.White
  End Function

#End Region

#Region " Visibility "

  ''' <summary>
  ''' Makes the <c>SlimGridScrollBar</c> visible at the specified location.
  ''' </summary>
  Private Sub ShowBarAt(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
    _hideTimer.Stop()
    SetBounds(x, y, w, h)
    If Not Visible Then Visible = True
    ' Index 0 is the top of the z-order. The bar has to stay above the attached control to cover
    ' its native scroll bar.
    If Parent IsNot Nothing AndAlso Parent.Controls.GetChildIndex(Me, False) <> 0 Then BringToFront()
    ' The bar repaints only when the thumb rectangle or track colour actually changed, which
    ' keeps the frequent calls from the native hook cheap.
    InvalidateIfChanged()
  End Sub

  ''' <summary>
  ''' Makes the <c>SlimGridScrollBar</c> invisible.
  ''' </summary>
  Private Sub HideBar(Optional ByVal immediate As Boolean = False)
    If Not Visible Then
      _hideTimer.Stop()
      Return
    End If
    If immediate OrElse _hideNow Then
      _hideTimer.Stop()
      Visible = False
      ' Clearing the cached thumb forces a repaint the next time the bar is shown.
      _lastThumb = Rectangle.Empty
      Return
    End If
    ' A non-immediate hide is deferred by the hide timer interval (150 ms), so short moments
    ' with nothing to scroll during layout do not make the bar flicker.
    If Not _hideTimer.Enabled Then _hideTimer.Start()
  End Sub

  ''' <summary>
  ''' Event raised when the hide timer completes.
  ''' </summary>
  Private Sub HideTimer_Tick(sender As Object, e As EventArgs) Handles _hideTimer.Tick
    _hideTimer.Stop()
    ' SyncBar runs again with _hideNow set. If the bar should still be hidden, it now hides at
    ' once; if there is content again, ShowBarAt stops the timer and the bar stays. The flag is
    ' reset in Finally, so later syncs go back to deferred hiding.
    _hideNow = True
    Try
      SyncBar()
    Finally
      _hideNow = False
    End Try
  End Sub

  ''' <summary>
  ''' If necessary, invalidates the bar with the updated thumb rectangle and track color.
  ''' </summary>
  Private Sub InvalidateIfChanged()
    Dim thumb As Rectangle = ThumbRect()
    Dim track As Color = CurrentTrackColor()
    If Not thumb.Equals(_lastThumb) OrElse Not track.Equals(_lastTrack) Then
      _lastThumb = thumb
      _lastTrack = track
      Invalidate()
    End If
  End Sub

#End Region

#Region " Sync "

  ''' <summary>
  ''' Positions, shows or hides the <c>SlimGridScrollBar</c> according to the attached control.
  ''' </summary>
  Public Sub SyncBar()
    Try

      If _suppressed Then
        HideBar(True)
        Return
      End If

      ' In a single-line If every statement after Then belongs to the If, so Return runs only
      ' when that attachment exists. Each Attach method calls Detach first, so at most one of
      ' _native, _panel and _grid is set.
      If Me._native IsNot Nothing Then SyncOverNative() : Return
      If Me._panel IsNot Nothing Then SyncOverPanel() : Return
      If Me._grid Is Nothing OrElse Me._grid.IsDisposed OrElse Me._grid.Parent Is Nothing OrElse Not Me._grid.IsHandleCreated Then
        HideBar(True)
        Return
      End If

      ' The bar is moved into the attached control's parent so it can sit above that control in
      ' the same z-order. Positions are converted through screen coordinates into that parent.
      If Not Object.ReferenceEquals(Me.Parent, Me._grid.Parent) Then
        If Me.Parent IsNot Nothing Then Me.Parent.Controls.Remove(Me)
        Me._grid.Parent.Controls.Add(Me)
      End If

      If _overlayContent Then
        Dim totalH, viewH, posY As Integer
        ' HideBar and Return both belong to the single-line If. The overlay sits against the
        ' grid's right client edge at the full client height.
        If Not Me._grid.Visible OrElse Not GetMetrics(totalH, viewH, posY) Then HideBar() : Return
        Dim loc As Point = Me.Parent.PointToClient(Me._grid.PointToScreen(New Point(Me._grid.ClientSize.Width - _barWidth, 0)))
        ShowBarAt(loc.X, loc.Y, _barWidth, Me._grid.ClientSize.Height)
      Else
        ' A missing or disposed reference triggers a fresh lookup of the grid's bar.
        If Me._nativeBar Is Nothing OrElse Me._nativeBar.IsDisposed Then HookNativeBar()
        If Me._nativeBar Is Nothing OrElse Not Me._grid.Visible OrElse Not Me._nativeBar.Visible Then HideBar() : Return
        Dim barLocation As Point = Me.Parent.PointToClient(Me._grid.PointToScreen(Me._nativeBar.Location))
        ' The bar covers the native bar exactly, converted from grid coordinates into the shared
        ' parent.
        ShowBarAt(barLocation.X, barLocation.Y, Me._nativeBar.Width, Me._nativeBar.Height)
      End If

    Catch

    End Try
  End Sub

  ''' <summary>
  ''' Gets the metrics of the attached control's scrolling.
  ''' </summary>
  Private Function GetMetrics(ByRef totalH As Integer, ByRef viewH As Integer, ByRef posY As Integer) As Boolean

    'Attached to a native control: the TextBox / ListBox case
    If Me._native IsNot Nothing Then
      If Me._native.IsDisposed OrElse Not Me._native.IsHandleCreated Then Return False
      Dim si As New SCROLLINFO
      ' cbSize must hold the structure size. SIF_ALL asks for range, page and position in one
      ' call.
      si.cbSize = Marshal.SizeOf(GetType(SCROLLINFO))
      si.fMask = SIF_ALL
      If Not GetScrollInfo(Me._native.Handle, SB_VERT, si) Then Return False
      ' SCROLLINFO values are in the control's own scroll units, which depend on the control and
      ' need not be pixels. Offsets passed to ScrollToPixel for native controls are in those
      ' same units.
      viewH = si.nPage
      ' nMax is inclusive, hence the +1. Example: nMin 0, nMax 99, nPage 20 gives totalH 100 and
      ' viewH 20.
      totalH = (si.nMax - si.nMin) + 1
      posY = si.nPos - si.nMin
      Return viewH > 0 AndAlso totalH > viewH
    End If

    'Attached to a scrollable panel: the Panel case
    If Me._panel IsNot Nothing Then
      If Me._panel.IsDisposed Then Return False

      If Me._host IsNot Nothing Then
        'Scroll host: metrics from the host.
        viewH = Me._host.ScrollViewHeight
        ' A host reporting content shorter than its view is treated as exactly filling it, which
        ' means nothing to scroll.
        totalH = Math.Max(Me._host.ScrollContentHeight, viewH)
        posY = Me._host.ScrollOffset
      Else
        'Plain ScrollableControl attached directly: use AutoScrollPosition.
        viewH = Me._panel.ClientSize.Height
        totalH = Math.Max(Me._panel.DisplayRectangle.Height, viewH)
        ' AutoScrollPosition is negative when scrolled, so it is negated into a positive offset.
        posY = -Me._panel.AutoScrollPosition.Y
      End If

      Return viewH > 0 AndAlso totalH > viewH
    End If

    'If the grid is set to overlay scroll mode: the Grid case
    If _overlayContent Then
      If Me._grid Is Nothing OrElse Me._grid.IsDisposed Then Return False
      viewH = Me._grid.DisplayRectangle.Height - If(Me._grid.ColumnHeadersVisible, Me._grid.ColumnHeadersHeight, 0)
      totalH = 0
      posY = 0

      'TotalH
      Dim top As Integer = Me._grid.FirstDisplayedScrollingRowIndex
      For Each vRow As DataGridViewRow In Me._grid.Rows
        If vRow.Visible Then
          ' posY is the summed height of visible rows above the first displayed row. When
          ' FirstDisplayedScrollingRowIndex is 0 or -1 it stays 0. Hidden rows count toward
          ' neither total.
          If top > 0 AndAlso vRow.Index < top Then posY += vRow.Height
          totalH += vRow.Height
        End If
      Next

      Return viewH > 0 AndAlso totalH > viewH
    Else
      If Me._nativeBar Is Nothing OrElse Me._nativeBar.IsDisposed Then Return False
      viewH = Me._nativeBar.LargeChange
      ' In side-by-side mode, the native bar's LargeChange stands for the visible height and
      ' Maximum - Minimum + 1 for the content height.
      totalH = (Me._nativeBar.Maximum - Me._nativeBar.Minimum) + 1
      posY = Me._nativeBar.Value - Me._nativeBar.Minimum

      Return viewH > 0 AndAlso totalH > viewH
    End If

  End Function

#End Region

#Region " Paint "

  ''' <summary>
  ''' Returns the track rectangle of the scroll bar.
  ''' </summary>
  Private Function TrackRect() As Rectangle
    ' The track has 2 px of padding at top and bottom, and its height is never negative.
    Return New Rectangle(0, TOP_PAD, Me.Width, Math.Max(0, Me.Height - (TOP_PAD * 2)))
  End Function

  ''' <summary>
  ''' If necessary, sets the rail rectangle of the scroll bar.
  ''' </summary>
  Private Function RailRect() As Rectangle
    Dim trk As Rectangle = TrackRect()
    If trk.Height <= 0 Then Return Rectangle.Empty
    Dim w As Integer = _thumbWidth
    ' The rail is centred. Example: bar width 8 and thumb width 4 give x = 2.
    Dim x As Integer = Math.Max(0, (Me.Width - w) \ 2)
    Return New Rectangle(x, trk.Y, w, trk.Height)
  End Function

  ''' <summary>
  ''' If necessary, sets the thumb rectangle of the scroll bar.
  ''' </summary>
  Private Function ThumbRect() As Rectangle
    Dim totalH, viewH, posY As Integer
    If Not GetMetrics(totalH, viewH, posY) Then Return Rectangle.Empty
    Dim trk As Rectangle = TrackRect()
    If trk.Height <= 0 Then Return Rectangle.Empty

    ' Thumb height is proportional to the visible share, with a floor of 26 px. Example: a 200
    ' px bar gives a 196 px track, and viewH 400 of totalH 1600 gives a 49 px thumb.
    Dim thumbH As Integer = Math.Max(CInt(trk.Height * (viewH / CDbl(totalH))), THUMB_MIN_HEIGHT)
    ' A thumb that would fill the track is not drawn, and presses on the bar then neither drag
    ' nor page.
    If thumbH >= trk.Height Then Return Rectangle.Empty
    Dim maxPos As Integer = totalH - viewH
    Dim maxTravel As Integer = trk.Height - thumbH
    ' posY is clamped to maxPos, and maxPos is always above zero because GetMetrics only
    ' succeeds when totalH > viewH. Example: track 196, thumb 49, maxTravel 147, posY 600 of
    ' maxPos 1200 puts the thumb at 2 + 74 = 76.
    Dim thumbY As Integer = trk.Y + CInt((Math.Min(posY, maxPos) / CDbl(maxPos)) * maxTravel)
    Dim w As Integer = _thumbWidth
    Dim x As Integer = Math.Max(0, (Me.Width - w) \ 2)
    Return New Rectangle(x, thumbY, w, thumbH)
  End Function

  ''' <summary>
  ''' Overrides OnPaint to paint the custom scroll bar.
  ''' </summary>
  Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
    Dim g As Graphics = e.Graphics
    Using trackBrush As New SolidBrush(CurrentTrackColor)
      g.FillRectangle(trackBrush, Me.ClientRectangle)
    End Using

    ' The track is always painted first, so the covered native bar stays hidden even when the
    ' thumb is faded out or absent.
    If _autoHide AndAlso _thumbAlpha <= 0 Then Return
    Dim thumb As Rectangle = ThumbRect()
    If thumb.IsEmpty Then Return

    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
    If _showTrackRail Then
      Dim rail As Rectangle = RailRect()
      If Not rail.IsEmpty Then
        Dim railAlpha As Integer = RAIL_ALPHA
        ' The rail fades in step with the thumb. Example: thumb alpha 170 gives rail alpha 55 ×
        ' 170 / 255 ≈ 37.
        If _autoHide AndAlso _thumbAlpha < 255 Then railAlpha = CInt(railAlpha * (_thumbAlpha / 255.0))
        If railAlpha > 0 Then DrawPill(g, rail, Color.FromArgb(railAlpha, _thumb))
      End If
    End If

    ' Dragging takes priority over hover, and hover over the resting colour.
    Dim c As Color = If(_isDragging, _thumbActive, If(_isThumbHovered, _thumbHover, _thumb))
    If _autoHide AndAlso _thumbAlpha < 255 Then c = Color.FromArgb(_thumbAlpha, c)
    DrawPill(g, thumb, c)
  End Sub

  ''' <summary>
  ''' Draws a pill-shaped thumb rectangle.
  ''' </summary>
  Private Shared Sub DrawPill(ByVal g As Graphics, ByVal rect As Rectangle, ByVal clr As Color)
    Dim d As Integer = rect.Width
    If d <= 0 OrElse rect.Height <= 0 Then Return
    Using path As New Drawing2D.GraphicsPath
      ' A thumb no taller than it is wide is drawn as an ellipse. Otherwise it is two
      ' half-circles of the bar width joined by straight sides.
      If rect.Height <= d Then
        path.AddEllipse(rect)
      Else
        path.AddArc(rect.X, rect.Y, d, d, 180, 180)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 0, 180)
        path.CloseFigure()
      End If
      Using b As New SolidBrush(clr)
        g.FillPath(b, path)
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Scrolls the attached control so the given pixel offset lands at the top of the view.
  ''' </summary>
  Private Sub ScrollToPixel(ByVal offsetPx As Integer)

    Try

      If Me._native IsNot Nothing Then
        If Me._native.IsDisposed OrElse Not Me._native.IsHandleCreated Then Return
        Dim totalH, viewH, posY As Integer
        If Not GetMetrics(totalH, viewH, posY) Then Return
        ' The target is clamped to 0..(totalH - viewH). An unchanged position sends nothing but
        ' still resyncs.
        Dim target As Integer = Math.Max(0, Math.Min(offsetPx, totalH - viewH))
        If target <> posY Then
          Dim lst As ListBox = TryCast(Me._native, ListBox)
          If lst IsNot Nothing Then
            ' For a ListBox the target is used directly as the top item index.
            lst.TopIndex = target
          ElseIf TypeOf Me._native Is RichTextBox Then
            'RichTextBox scrolls by pixel position
            Dim pt As POINTAPI
            ' The current position is read first so the horizontal x is kept; only y is replaced
            ' before it is written back.
            SendMessagePoint(Me._native.Handle, EM_GETSCROLLPOS, IntPtr.Zero, pt)
            pt.y = target
            SendMessagePoint(Me._native.Handle, EM_SETSCROLLPOS, IntPtr.Zero, pt)
          Else
            ' EM_LINESCROLL takes a relative vertical line count in lParam, so the difference
            ' from the current position is sent. wParam 0 leaves the horizontal position
            ' unchanged.
            SendMessage(Me._native.Handle, EM_LINESCROLL, IntPtr.Zero, New IntPtr(target - posY))
          End If
        End If
        SyncBar()
        Return
      End If

      If Me._panel IsNot Nothing Then
        Dim totalH, viewH, posY As Integer
        If Not GetMetrics(totalH, viewH, posY) Then Return
        Dim target As Integer = Math.Max(0, Math.Min(offsetPx, totalH - viewH))
        If Me._host IsNot Nothing Then
          Me._host.ScrollOffset = target
        Else
          ' AutoScrollPosition reads back negative but is assigned positive values, so X is
          ' negated to keep the current horizontal offset.
          Me._panel.AutoScrollPosition = New Point(-Me._panel.AutoScrollPosition.X, target)
        End If
        SyncBar()
        Return
      End If

      If Me._grid Is Nothing OrElse Me._grid.IsDisposed OrElse Me._grid.Rows.Count = 0 Then Return
      If offsetPx < 0 Then offsetPx = 0
      Dim accumulated As Integer = 0
      Dim targetIdx As Integer = -1
      For Each vRow As DataGridViewRow In Me._grid.Rows
        If vRow.Visible Then
          targetIdx = vRow.Index
          ' This picks the first visible row whose bottom passes the offset, so grid scrolling
          ' snaps to row starts. An offset beyond all rows selects the last visible row.
          If accumulated + vRow.Height > offsetPx Then Exit For
          accumulated += vRow.Height
        End If
      Next

      ' targetIdx stays -1 only when no row is visible.
      If targetIdx < 0 Then Return
      If Me._grid.FirstDisplayedScrollingRowIndex <> targetIdx Then Me._grid.FirstDisplayedScrollingRowIndex = targetIdx
      SyncBar()

    Catch

    End Try
  End Sub

  ''' <summary>
  ''' Scrolls by the given number of pixels, relative to the current scroll position.
  ''' </summary>
  Private Sub ScrollByPixels(ByVal deltaPx As Integer)
    Dim totalH, viewH, posY As Integer
    If Not GetMetrics(totalH, viewH, posY) Then Return
    ' Only the lower end is clamped here; ScrollToPixel clamps the upper end.
    ScrollToPixel(Math.Max(0, posY + deltaPx))
  End Sub

#End Region

#Region " Interaction Handlers "

  ''' <summary>
  ''' Raised when the mouse is moved in the <c>SlimGridScrollBar</c> to highlight the current thumb, or drag it if already down.
  ''' </summary>
  Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
    MyBase.OnMouseMove(e)
    WakeFade()

    If _isDragging Then HandleDrag(e) : Return

    Dim hover As Boolean = Me.ClientRectangle.Contains(e.Location)
    If hover <> _isThumbHovered Then
      _isThumbHovered = hover
      Invalidate()
    End If
  End Sub

  ''' <summary>
  ''' Raised when the mouse button is pressed down.  If the press occurred on the thumb, initiates a thumb drag.
  ''' </summary>
  Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
    MyBase.OnMouseDown(e)
    If e.Button <> MouseButtons.Left Then Return

    Dim totalH, viewH, posY As Integer
    If Not GetMetrics(totalH, viewH, posY) Then Return

    Dim thumb As Rectangle = ThumbRect()
    ' Only the vertical span is tested, so any press level with the thumb starts a drag.
    If Not thumb.IsEmpty AndAlso e.Y >= thumb.Y AndAlso e.Y <= thumb.Bottom Then
      _isDragging = True
      _dragStartScreenY = Me.PointToScreen(e.Location).Y
      _dragStartPos = posY
      Invalidate()
    ElseIf Not thumb.IsEmpty Then
      ' A press above the thumb pages up, and one below pages down.
      StartPaging(If(e.Y < thumb.Y, -1, 1), e.Y)
    End If
  End Sub

  ''' <summary>
  ''' Raised when the mouse button is let up.  If the thumb was being dragged, stops the drag.
  ''' </summary>
  Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
    MyBase.OnMouseUp(e)
    StopPaging()
    If _isDragging Then
      _isDragging = False
      Invalidate()
    End If
  End Sub

  ''' <summary>
  ''' Resets the hover status of the thumb when the mouse leaves the scroll bar.
  ''' </summary>
  Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
    MyBase.OnMouseLeave(e)
    ' While the left button is held, paging continues after the mouse leaves; the timer tick
    ' ends it on release.
    If (MouseButtons And MouseButtons.Left) <> MouseButtons.Left Then StopPaging()
    WakeFade()
    If _isThumbHovered Then
      _isThumbHovered = False
      Invalidate()
    End If
  End Sub

  ''' <summary>
  ''' Handles the mouse wheel over the scroll bar itself.
  ''' </summary>
  Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
    MyBase.OnMouseWheel(e)
    WakeFade()
    Try

      Dim lines As Integer = SystemInformation.MouseWheelScrollLines
      If lines <= 0 Then lines = 3
      Dim rowH As Integer = 20
      ' The first row's height stands in for all rows.
      If Me._grid IsNot Nothing AndAlso Not Me._grid.IsDisposed AndAlso Me._grid.Rows.Count > 0 Then
        rowH = Me._grid.Rows(0).Height
      ElseIf Me._panel IsNot Nothing Then
        rowH = 40
      ElseIf Me._native IsNot Nothing Then
        ' For a ListBox or plain text box, one unit of the native metrics counts as one line. A
        ' RichTextBox steps by its font height.
        If TypeOf Me._native Is RichTextBox Then rowH = Math.Max(1, Me._native.Font.Height) Else rowH = 1
      End If
      ' A delta of 120 is one notch. Integer division drops partial notches, so deltas under 120
      ' scroll nothing. Example: one notch down (-120) with 3 lines and 22 px rows scrolls 66
      ' px.
      Dim notches As Integer = e.Delta \ 120
      ScrollByPixels(-notches * lines * rowH)

    Catch

    End Try
  End Sub

  ''' <summary>
  ''' Starts repeatedly moving the thumb up or down as determined by the parameters.
  ''' </summary>
  Private Sub StartPaging(ByVal stepDir As Integer, ByVal y As Integer)
    _pageDir = stepDir
    _pageY = y
    WakeFade()
    StepPage()
    If _pageDir = 0 Then Return
    _pageTimer.Interval = PAGE_REPEAT_DELAY
    _pageTimer.Start()
  End Sub

  ''' <summary>
  ''' Stops repeatedly moving the thumb up or down.
  ''' </summary>
  Private Sub StopPaging()
    _pageDir = 0
    If _pageTimer.Enabled Then _pageTimer.Stop()
  End Sub

  ''' <summary>
  ''' Handles the pageTimer's timer.
  ''' </summary>
  Private Sub PageTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _pageTimer.Tick
    ' The first tick comes after the 350 ms delay; later ticks repeat every 60 ms.
    If _pageTimer.Interval <> PAGE_REPEAT_INTERVAL Then _pageTimer.Interval = PAGE_REPEAT_INTERVAL
    ' The button state is polled, so paging ends even if no mouse-up reaches this control.
    If (MouseButtons And MouseButtons.Left) <> MouseButtons.Left Then StopPaging() : Return
    StepPage()
  End Sub

  ''' <summary>
  ''' Moves the view down or up by one page of the visible height.
  ''' </summary>
  Private Sub StepPage()

    Try

      If _pageDir = 0 Then Return

      Dim totalH, viewH, posY As Integer
      If _suppressed OrElse Not Me.Visible OrElse
         Not GetMetrics(totalH, viewH, posY) Then StopPaging() : Return

      Dim thumb As Rectangle = ThumbRect()
      If thumb.IsEmpty Then StopPaging() : Return

      ' Paging stops once the thumb has passed the press point, so holding the button walks the
      ' thumb up to the cursor and no further.
      If (_pageDir < 0 AndAlso _pageY >= thumb.Y) OrElse
         (_pageDir > 0 AndAlso _pageY <= thumb.Bottom) Then StopPaging() : Return

      ScrollByPixels(_pageDir * viewH)

      Dim newTotalH, newViewH, newPosY As Integer
      ' An unchanged position means an end of the content was reached, so repeating stops.
      If Not GetMetrics(newTotalH, newViewH, newPosY) OrElse newPosY = posY Then StopPaging()

    Catch

      StopPaging()

    End Try
  End Sub

  ''' <summary>
  ''' Handles dragging the thumb of the scroll bar up or down.
  ''' </summary>
  Private Sub HandleDrag(ByVal e As MouseEventArgs)

    Try
      Dim totalH, viewH, posY As Integer
      If Not GetMetrics(totalH, viewH, posY) Then Return
      Dim trck As Rectangle = TrackRect()
      ' This must use the same thumb height formula as ThumbRect, or the thumb would drift away
      ' from the cursor during a drag.
      Dim thumbH As Integer = Math.Max(CInt(trck.Height * (viewH / CDbl(totalH))), THUMB_MIN_HEIGHT)
      Dim maxTravel As Integer = trck.Height - thumbH
      If maxTravel <= 0 Then Return
      Dim maxPos As Integer = totalH - viewH
      Dim deltaY As Integer = Me.PointToScreen(e.Location).Y - _dragStartScreenY
      ' Each pixel of thumb travel maps to maxPos / maxTravel units of content. Example: maxPos
      ' 1200 over maxTravel 147 means a 49 px drag moves the view 400 units. The delta is
      ' measured in screen coordinates from the press point, so the bar moving during the drag
      ' does not shift the reference.
      Dim newPos As Integer = _dragStartPos + CInt(deltaY * (maxPos / CDbl(maxTravel)))
      ScrollToPixel(Math.Max(0, Math.Min(newPos, maxPos)))

    Catch

    End Try
  End Sub

#End Region

#Region " Native Overlay Sync "

  '==============================================================================================================================================================

  ''' <summary>
  ''' Positions the <c>SlimGridScrollBar</c> over the attached panel's viewport and calls <c>GetMetrics</c> for the values.
  ''' Auto-detects whether the panel's native VScrollBar is reserving layout space and overlays it instead of sitting beside it.
  ''' </summary>
  Private Sub SyncOverPanel()

    If _panel.IsDisposed OrElse _panel.Parent Is Nothing OrElse Not _panel.IsHandleCreated Then HideBar(True) : Return

    If Not Object.ReferenceEquals(Me.Parent, _panel.Parent) Then
      If Me.Parent IsNot Nothing Then Me.Parent.Controls.Remove(Me)
      _panel.Parent.Controls.Add(Me)
    End If

    Dim totalH, viewH, posY As Integer
    If Not _panel.Visible OrElse Not GetMetrics(totalH, viewH, posY) Then HideBar() : Return

    'Panel reserving scroll bar space, overlay it.
    If _panel.AutoScroll AndAlso (_panel.Width - _panel.ClientSize.Width) >= SystemInformation.VerticalScrollBarWidth Then
      Dim w As Integer = Math.Max(_barWidth, SystemInformation.VerticalScrollBarWidth)
      ShowBarAt(_panel.Left + _panel.Width - w, _panel.Top, w, _panel.Height)
      Return
    End If

    'Panel may not be reserving space, try to position against the edge.
    Dim loc As Point = Me.Parent.PointToClient(_panel.PointToScreen(New Point(_panel.ClientSize.Width - _barWidth, 0)))
    ShowBarAt(loc.X, loc.Y, _barWidth, _panel.ClientSize.Height)

  End Sub

  ''' <summary>
  ''' Positions the <c>SlimGridScrollBar</c> over the native scroll bar of the attached control, using <c>GetMetrics</c>.
  ''' </summary>
  Private Sub SyncOverNative()

    If _native.IsDisposed OrElse _native.Parent Is Nothing OrElse Not _native.IsHandleCreated Then HideBar(True) : Return

    If Not Object.ReferenceEquals(Me.Parent, _native.Parent) Then
      If Me.Parent IsNot Nothing Then Me.Parent.Controls.Remove(Me)
      _native.Parent.Controls.Add(Me)
    End If

    Dim totalH, viewH, posY As Integer
    ' Both Ifs are single-line, so HideBar and Return run only when the metrics fail and either
    ' AlwaysMask is off or the control is hidden. With AlwaysMask on and the control visible,
    ' the bar still covers the native scroll bar and paints just the track, since ThumbRect
    ' returns empty.
    If Not (_native.Visible AndAlso GetMetrics(totalH, viewH, posY)) Then If Not _alwaysMask OrElse Not _native.Visible Then HideBar() : Return

    Dim inset As Integer = NativeBorderInset()
    ' The width is at least the system scroll bar width so the native bar is fully covered. The
    ' border inset keeps the control's border visible.
    Dim w As Integer = Math.Max(_barWidth, SystemInformation.VerticalScrollBarWidth)
    ShowBarAt(_native.Left + _native.Width - inset - w, _native.Top + inset, w, Math.Max(0, _native.Height - (inset * 2)))

  End Sub

  ''' <summary>
  ''' Returns the border width of the attached native control.
  ''' </summary>
  Private Function NativeBorderInset() As Integer
    Try

      Dim border As BorderStyle = BorderStyle.None
      Dim txtBx As TextBoxBase = TryCast(Me._native, TextBoxBase)
      If txtBx IsNot Nothing Then
        border = txtBx.BorderStyle
      Else
        Dim lstBox As ListBox = TryCast(Me._native, ListBox)
        If lstBox IsNot Nothing Then
          border = lstBox.BorderStyle
        End If
      End If

      Select Case border
        Case BorderStyle.FixedSingle
          Return SystemInformation.BorderSize.Width
        Case BorderStyle.Fixed3D
          Return SystemInformation.Border3DSize.Width
        Case Else
          Return 0
      End Select

    Catch
      Return 0
    End Try
  End Function

  '==============================================================================================================================================================

  ''' <summary>
  ''' Hooks the native control when its HandleCreated event is raised.
  ''' </summary>
  Private Sub Native_HandleCreated(ByVal sender As Object, ByVal e As EventArgs)
    ' A recreated handle is a new window, so the NativeWindow subclass must be assigned to it
    ' again.
    HookNative()
    SyncBar()
  End Sub

  ''' <summary>
  ''' Hooks onto the window messages of the attached native control.
  ''' </summary>
  Private Sub HookNative()
    UnhookNative()
    ' Without a handle there is nothing to subclass yet; Native_HandleCreated hooks it later.
    If Me._native IsNot Nothing AndAlso Me._native.IsHandleCreated Then
      _nativeHook = New NativeScrollHook(Me)
      _nativeHook.AssignHandle(Me._native.Handle)
    End If
  End Sub

  ''' <summary>
  ''' Unhooks from the window messages of the attached native control.
  ''' </summary>
  Private Sub UnhookNative()
    If _nativeHook IsNot Nothing Then
      Try
        _nativeHook.ReleaseHandle()
      Catch

      End Try
      _nativeHook = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Called when the native control may have scrolled.
  ''' Guards against reentry.
  ''' </summary>
  Friend Sub OnNativeMaybeScrolled()
    ' SyncBar can move, show or repaint windows, which may send the native control another
    ' watched message. This flag stops that from recursing.
    If _inNativeSync Then Return
    _inNativeSync = True
    Try
      SyncBar()
    Catch

    Finally
      _inNativeSync = False
    End Try
  End Sub

  ''' <summary>
  ''' Handles the scrolling of the panel.
  ''' </summary>
  Private Sub Panel_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs)
    WakeFade()
    SyncBar()
  End Sub

  ''' <summary>
  ''' Handles the scroll bar's reaction to the mouse wheel attached to the control.
  ''' </summary>
  Private Sub Panel_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
    WakeFade()
    SyncBar()
  End Sub

  ''' <summary>
  ''' Handles when the layout event is raised.
  ''' </summary>
  Private Sub Panel_Layout(ByVal sender As Object, ByVal e As LayoutEventArgs)
    SyncBar()
  End Sub

  ''' <summary>
  ''' Handles when a host reports that it was scrolled.
  ''' </summary>
  Private Sub Panel_HostScrolled(ByVal sender As Object, ByVal e As EventArgs)
    WakeFade()
    SyncBar()
  End Sub

#End Region

#Region " Mounted Scroll "

  ''' <summary>
  ''' Returns true if the mouse is over any visible control in our model.
  ''' </summary>
  Private Function IsMouseOverList() As Boolean
    Try

      ' A drag counts as hovering, so the thumb does not fade while it is held outside the
      ' control.
      If Me._isDragging Then Return True
      Dim anchor As Control = Nothing
      If Me._grid IsNot Nothing Then anchor = Me._grid
      If anchor Is Nothing AndAlso Me._panel IsNot Nothing Then anchor = Me._panel
      If anchor Is Nothing AndAlso Me._native IsNot Nothing Then anchor = Me._native
      ' The anchor's precedence is grid, then panel, then native control.
      If anchor Is Nothing OrElse anchor.IsDisposed OrElse Not anchor.Visible Then Return False
      Dim mp As Point = Cursor.Position
      If anchor.IsHandleCreated Then
        Dim gridRect As New Rectangle(anchor.PointToScreen(Point.Empty), anchor.ClientSize)
        If gridRect.Contains(mp) Then Return True
      End If
      ' The bar's own rectangle is checked too, because it may lie outside the anchor's client
      ' rectangle, over the non-client scroll bar area.
      If Me.Visible AndAlso Me.IsHandleCreated Then
        Dim barRect As New Rectangle(Me.PointToScreen(Point.Empty), Me.ClientSize)
        If barRect.Contains(mp) Then Return True
      End If
      Return False

    Catch

      Return False

    End Try
  End Function

  Private WithEvents _hoverTimer As New Timer With {.Interval = HOVER_WATCH_INTERVAL}

  ''' <summary>
  ''' Makes sure that we are starting the hover watch.
  ''' </summary>
  Private Sub StartHoverWatch()
    If Not _hoverTimer.Enabled Then _hoverTimer.Start()
  End Sub

  ''' <summary>
  ''' Event raised when the hover watch timer fires.
  ''' </summary>
  Private Sub HoverTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _hoverTimer.Tick
    Try

      If Me.IsDisposed Then
        _hoverTimer.Stop()
        Return
      End If
      ' The timer returns here without stopping, so polling resumes at once if AutoHide is
      ' switched back on.
      If Not _autoHide Then Return
      ' Only panel and native attachments are polled, and only their Attach methods start this
      ' timer. It stops itself once neither is attached.
      If Me._panel Is Nothing AndAlso Me._native Is Nothing Then
        _hoverTimer.Stop()
        Return
      End If
      Dim target As Integer = If(IsMouseOverList(), 255, 0)
      If _thumbAlpha <> target Then WakeFade()

    Catch

    End Try
  End Sub

  ''' <summary>
  ''' Starts the fade timer when auto-hiding is enabled.
  ''' </summary>
  Private Sub WakeFade()
    ' The timer starts only if not already running; FadeTimer_Tick stops it once alpha reaches
    ' the target.
    If _autoHide AndAlso Not Me.IsDisposed AndAlso Not _fadeTimer.Enabled Then _fadeTimer.Start()
  End Sub

  ''' <summary>
  ''' Handles the fading in and out of the scroll bar.
  ''' </summary>
  Private Sub FadeTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _fadeTimer.Tick
    Try

      If Not _autoHide Then _fadeTimer.Stop() : Return
      ' The target follows the mouse at every tick, so a fade reverses midway if the mouse comes
      ' back.
      Dim target As Integer = If(IsMouseOverList(), 255, 0)
      If _thumbAlpha = target Then _fadeTimer.Stop() : Return
      If _thumbAlpha < target Then
        ' Steps of 85 reach 255 from 0 in three ticks (0, 85, 170, 255), about 150 ms at the 50
        ' ms interval. The timer stops once alpha equals the target.
        _thumbAlpha = Math.Min(target, _thumbAlpha + 85)
      Else
        _thumbAlpha = Math.Max(target, _thumbAlpha - 85)
      End If
      Invalidate()

    Catch

      _fadeTimer.Stop()

    End Try
  End Sub

  ''' <summary>
  ''' Event raised when the mouse enters or leaves the grid.
  ''' </summary>
  Private Sub Grid_MouseOver(ByVal sender As Object, ByVal e As EventArgs)
    WakeFade()
  End Sub

  ''' <summary>
  ''' Event raised when the mouse moves over the grid.
  ''' </summary>
  Private Sub Grid_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
    WakeFade()
  End Sub

  ''' <summary>
  ''' Event raised when the mouse wheel turns over the grid.
  ''' </summary>
  Private Sub Grid_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
    Try

      ' This runs only in overlay mode, where ApplyGridScrollMode has removed the grid's own
      ' scroll bars.
      If Not _overlayContent OrElse Me._grid Is Nothing OrElse Me._grid.IsDisposed Then Return
      Dim lines As Integer = SystemInformation.MouseWheelScrollLines
      If lines <= 0 Then lines = 3
      Dim rowH As Integer = If(Me._grid.Rows.Count > 0, Me._grid.Rows(0).Height, 20)
      ScrollByPixels(-(e.Delta \ 120) * lines * rowH)
      WakeFade()

    Catch

    End Try
  End Sub

  ''' <summary>
  ''' Event raised when the current cell of the grid changes; keeps the current row in view.
  ''' </summary>
  Private Sub Grid_CurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs)
    ' The grid shifts its first row when typing outside the scrollable area, when using Down / Up Arrow keys, or PageDown / PageUp keys

    Try

      If Not _overlayContent OrElse Me._grid Is Nothing OrElse Me._grid.IsDisposed Then Return
      If Me._grid.CurrentCell Is Nothing Then Return
      Dim rowIdx As Integer = Me._grid.CurrentCell.RowIndex
      If rowIdx < 0 Then Return
      Dim top As Integer = Me._grid.FirstDisplayedScrollingRowIndex
      If top < 0 Then Return
      ' A current row above the view becomes the first displayed row.
      If rowIdx < top Then
        Me._grid.FirstDisplayedScrollingRowIndex = rowIdx
      Else
        Dim viewH As Integer = Me._grid.DisplayRectangle.Height - If(Me._grid.ColumnHeadersVisible, Me._grid.ColumnHeadersHeight, 0)
        Dim used As Integer = 0, lastVisible As Integer = top
        ' This counts rows from the top that fit completely in the view. A row crossing the
        ' bottom edge is not counted.
        For i As Integer = top To Me._grid.Rows.Count - 1
          If Me._grid.Rows(i).Visible Then
            used += Me._grid.Rows(i).Height
            If used > viewH Then Exit For
            lastVisible = i
          End If
        Next
        If rowIdx > lastVisible Then
          Dim accum As Integer = 0, newTop As Integer = rowIdx
          ' It walks upward from the current row, adding visible row heights while they still
          ' fit in the view height, and the last row that fits becomes the new top. Example: a
          ' 100 px view with 22 px rows stops after four rows, three above the current one.
          For i As Integer = rowIdx To 0 Step -1
            If Me._grid.Rows(i).Visible Then
              If i <> rowIdx AndAlso accum + Me._grid.Rows(i).Height > viewH Then Exit For
              accum += Me._grid.Rows(i).Height
              newTop = i
              If accum >= viewH Then Exit For
            End If
          Next
          Me._grid.FirstDisplayedScrollingRowIndex = newTop
        End If
      End If
      ' Resync, since the first displayed row may have changed.
      SyncBar()

    Catch

    End Try
  End Sub

  ''' <summary>
  ''' Indicates that the mouse is over the scroll bar.
  ''' </summary>
  Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
    MyBase.OnMouseEnter(e)
    WakeFade()
  End Sub

  ''' <summary>
  ''' Handles the scrolling of the grid.
  ''' </summary>
  Private Sub Grid_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs)
    WakeFade()
    ' Scrolling moves the thumb but not the bar's bounds, so a repaint is enough.
    Invalidate()
  End Sub

  ''' <summary>
  ''' Handles grid's position and size changes.
  ''' </summary>
  Private Sub Grid_Changed(ByVal sender As Object, ByVal e As EventArgs)
    SyncBar()
  End Sub

  ''' <summary>
  ''' Handles when rows are added to the grid.
  ''' </summary>
  Private Sub Grid_RowsAdded(ByVal sender As Object, ByVal e As DataGridViewRowsAddedEventArgs)
    SyncBar()
  End Sub

  ''' <summary>
  ''' Handles when rows are removed from the grid.
  ''' </summary>
  Private Sub Grid_RowsRemoved(ByVal sender As Object, ByVal e As DataGridViewRowsRemovedEventArgs)
    SyncBar()
  End Sub

  ''' <summary>
  ''' Handles when the grid's row height changes.
  ''' </summary>
  Private Sub Grid_RowHeightChanged(ByVal sender As Object, ByVal e As DataGridViewRowEventArgs)
    SyncBar()
  End Sub

  ''' <summary>
  ''' Detaches when the attached control is disposed.
  ''' </summary>
  Private Sub Grid_Disposed(ByVal sender As Object, ByVal e As EventArgs)
    Detach()
    ' Detach leaves the bar's visibility untouched, so it is hidden explicitly.
    HideBar(True)
  End Sub

  ''' <summary>
  ''' Handles the native bar changes.
  ''' </summary>
  Private Sub NativeBar_Changed(ByVal sender As Object, ByVal e As EventArgs)
    SyncBar()
  End Sub

  ''' <summary>
  ''' When the scroll bar is disposed, also dispose our timers.
  ''' </summary>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      ' Timers are stopped and disposed before Detach, so no tick runs during teardown.
      _fadeTimer.Stop() : _fadeTimer.Dispose()
      _hideTimer.Stop() : _hideTimer.Dispose()
      _pageTimer.Stop() : _pageTimer.Dispose()
      _hoverTimer.Stop() : _hoverTimer.Dispose()
      Detach()
    End If
    MyBase.Dispose(disposing)
  End Sub

#End Region

#End Region

#Region " NativeScrollHook "

  ''' <summary>
  ''' Gets the messages of the native window that may change its scroll position.
  ''' </summary>
  Private Class NativeScrollHook
    Inherits NativeWindow

    'The window messages are the way to learn that the native control scrolled.
    Private Const WM_PAINT As Integer = &HF
    Private Const WM_VSCROLL As Integer = &H115
    Private Const WM_MOUSEWHEEL As Integer = &H20A
    Private Const WM_KEYUP As Integer = &H101
    Private Const WM_LBUTTONUP As Integer = &H202
    Private Const WM_SIZE As Integer = &H5
    Private ReadOnly _owner As SlimGridScrollBar

    Public Sub New(ByVal owner As SlimGridScrollBar)
      Me._owner = owner
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
      ' The base WndProc runs first, so the control has already updated its scroll state when
      ' the bar reads it.
      MyBase.WndProc(m)

      Select Case m.Msg
        ' Any of these messages may accompany a change of scroll position. WM_PAINT and WM_SIZE
        ' catch changes not accompanied by the others, and InvalidateIfChanged keeps the
        ' frequent calls from forcing repaints.
        Case WM_VSCROLL, WM_MOUSEWHEEL, WM_LBUTTONUP, WM_KEYUP, WM_PAINT, WM_SIZE
          Me._owner.OnNativeMaybeScrolled()

        Case Else

      End Select

    End Sub

  End Class

#End Region

End Class
