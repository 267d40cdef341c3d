Imports System
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
''' <summary>
''' Owner-drawn ComboBox with a fully custom down-arrow.
'''
''' How it works:
'''   WM_PAINT  – after base.WndProc draws the native widget the control's
'''               own surface is painted, we wipe the native arrow out with a
'''               clean background-color rectangle and draw our own chevron.
'''
'''   WM_NCPAINT – We block the entire non-client paint pass (which is what
'''               draws the native arrow) by simply not calling base.WndProc
'''               for that message.  The non-client area is already our
'''               background color, so skipping the pass is harmless.
''' </summary>
Public Class CustomArrowComboBox : Inherits ComboBox

    ' -----------------------------------------------------------------------
    '  Win32 constants / imports
    ' -----------------------------------------------------------------------
   
    Private Const WM_PAINT As Integer = &HF
    Private Const WM_NCPAINT As Integer = &H85
    Private Const WM_UPDATEUISTATE As Integer = &H128
    Private Const UIS_SET As Integer = 1
    Private Const UISF_HIDEFOCUS As Integer = &H1

    ''' <summary>
    ''' The field order must match the Win32 layout, since Structures are passed sequentially.
    ''' </summary>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Fields follow the native COMBOBOXINFO order. hwndList is the handle that the popup subclass
    ''' attaches to.
    ''' </summary>
    Private Structure COMBOBOXINFO
        Public cbSize As Integer
        Public rcItem As RECT
        Public rcButton As RECT
        Public stateButton As Integer
        Public hwndCombo As IntPtr
        Public hwndItem As IntPtr
        Public hwndList As IntPtr
    End Structure

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function GetComboBoxInfo(hwndCombo As IntPtr, ByRef info As COMBOBOXINFO) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetWindowDC(hwnd As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll")>
    Private Shared Function ReleaseDC(hwnd As IntPtr, hdc As IntPtr) As Integer
    End Function
    <DllImport("user32.dll")>
    Private Shared Function GetWindowRect(hwnd As IntPtr, ByRef rect As RECT) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    '''Modify Visual styles of the control
    <DllImport("uxtheme.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SetWindowTheme(hWnd As IntPtr, pszSubAppName As String, pszSubIdList As String) As Integer
    End Function


    ' -----------------------------------------------------------------------
    '  Custom popup border — subclass the native dropdown listbox so its
    '  border uses PopupBorderColor instead of the theme-forced Gray.
    ' -----------------------------------------------------------------------
    Private Class PopupListboxSubclass : Inherits NativeWindow
        Private Const WM_NCPAINT As Integer = &H85
        Private Const WM_PAINT As Integer = &HF
        ''' <summary>
        ''' The colour is read from the owner on every paint, so a new PopupBorderColor shows on the
        ''' list's next repaint.
        ''' </summary>
        Private ReadOnly _owner As CustomArrowComboBox

        Public Sub New(owner As CustomArrowComboBox)
            _owner = owner
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' The base runs first so the border is drawn over whatever native painting just
            ' happened, on both client and non-client passes.
            MyBase.WndProc(m)
            If m.Msg = WM_NCPAINT OrElse m.Msg = WM_PAINT Then
                DrawCustomBorder(m.HWnd)
            End If
        End Sub

        Private Sub DrawCustomBorder(hwnd As IntPtr)
            Dim hdc As IntPtr
            Dim r As RECT
            Try
                ' A window DC covers the whole window, including the non-client frame. That is why
                ' the rectangle starts at 0,0 and only the size is taken from the screen
                ' rectangle.
                hdc = CustomArrowComboBox.GetWindowDC(hwnd)
                If hdc = IntPtr.Zero Then Return
                Try
                    Using g As Graphics = Graphics.FromHdc(hdc)
                        If Not CustomArrowComboBox.GetWindowRect(hwnd, r) Then Return
                        Dim w As Integer = r.Right - r.Left
                        Dim h As Integer = r.Bottom - r.Top
                        ' Windows 2 pixels or smaller in either direction are skipped.
                        If w <= 2 OrElse h <= 2 Then Return
                        Using p As New Pen(_owner.PopupBorderColor, 1.0F)
                            g.DrawRectangle(p, 0, 0, w - 1, h - 1)
                        End Using
                    End Using
                Finally
                    ' ReleaseDC pairs with GetWindowDC and runs even on the early returns. The
                    ' Graphics is disposed before it.
                    CustomArrowComboBox.ReleaseDC(hwnd, hdc)
                End Try
            Catch
            End Try
        End Sub

    End Class

    ' -----------------------------------------------------------------------
    '  State
    ' -----------------------------------------------------------------------
    Private _hoverBtn As Boolean = False
    ''' <summary>
    ''' This is True from scheduling until the second queued callback runs, so extra calls meanwhile
    ''' add nothing.
    ''' </summary>
    Private _repaintQueued As Boolean = False        ' coalesce repaints
    Private _popupSubclass As PopupListboxSubclass   ' ← Custom popup border

    ' -----------------------------------------------------------------------
    '  Designer properties (visible in the Properties window)
    ' -----------------------------------------------------------------------
    Private _ArrowColor As Color
    ''' <summary>Arrow stroke color.</summary>
    Public Property ArrowColor As Color
        Get
            Return _ArrowColor
        End Get
        Set(value As Color)
            _ArrowColor = value
        End Set
    End Property

    Private _ArrowButtonBackColor As Color
    ''' <summary>Background fill for the arrow button strip (idle state).</summary>
    Public Property ArrowButtonBackColor As Color
        Get
            Return _ArrowButtonBackColor
        End Get
        Set(value As Color)
            _ArrowButtonBackColor = value
        End Set
    End Property

    Private _ArrowButtonHoverColor As Color
    ''' <summary>Background fill for the arrow button on mouse-hover.</summary>
    Public Property ArrowButtonHoverColor As Color
        Get
            Return _ArrowButtonHoverColor
        End Get
        Set(value As Color)
            _ArrowButtonHoverColor = value
        End Set
    End Property
    ' ---------- Arrow Properties ----------
    Private _ArrowStrokeWidth As Single
    ''' <summary>Thickness of the arrow strokes.</summary>
    Public Property ArrowStrokeWidth As Single
        Get
            Return _ArrowStrokeWidth
        End Get
        Set(value As Single)
            _ArrowStrokeWidth = value
        End Set
    End Property

    Private _ArrowHalfWidth As Integer
    ''' <summary>Half the arrow's horizontal span (controls arrow size).</summary>
    Public Property ArrowHalfWidth As Integer
        Get
            Return _ArrowHalfWidth
        End Get
        Set(value As Integer)
            _ArrowHalfWidth = value
        End Set
    End Property

    ' ---------- Separator ----------
    Private _SeparatorColor As Color
    ''' <summary>Color of the vertical divider between the combo text area and
    ''' the arrow button strip.  Set to <c>Color.Transparent</c> to hide it.</summary>
    Public Property SeparatorColor As Color
        Get
            Return _SeparatorColor
        End Get
        Set(value As Color)
            _SeparatorColor = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        ' Default values (the Properties window will persist them in Designer.vb)
        ArrowColor = Color.FromArgb(100, 100, 110)
        ArrowButtonBackColor = Color.White
        ArrowButtonHoverColor = Color.FromArgb(232, 236, 245)
        ArrowStrokeWidth = 1.8F
        ArrowHalfWidth = 4
        SeparatorColor = Color.FromArgb(210, 210, 215)
        ' This only takes effect while the popup subclass is attached, which happens only under
        ' the dark theme.
        PopupBorderColor = Color.FromArgb(46, 46, 46)

        ' The native control keeps painting itself, so WM_PAINT reaches the base and
        ' DrawCustomArrow overlays the result.
        SetStyle(ControlStyles.UserPaint, False)

        ' FlatStyle.Flat gives us the simplest non-client border
        ' which combined with WM_NCPAINT suppression means just the
        ' raw BackColor background, no Visual-Style frame at all.
        Me.FlatStyle = FlatStyle.Flat

        ' DrawMode.Normal uses WM_PAINT for selected-item rendering,
        ' DrawItem is never called, so DrawItem background colors are
        ' irrelevant.
        Me.DrawMode = DrawMode.Normal


    End Sub

    ''' <summary>Border color of the native dropdown list popup.</summary>
    Private _PopupBorderColor As Color
    Public Property PopupBorderColor As Color
        Get
            Return _PopupBorderColor
        End Get
        Set(value As Color)
            _PopupBorderColor = value
        End Set
    End Property

    ''' <summary>
    ''' Remove the keyboard-focus rectangle (the dotted line that surrounds
    ''' the combo's text area, visible between the text and the dropdown arrow
    ''' button on the Standard theme).
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)

        Try
            ' wParam packs the action in the high word and the flag in the low word: (1 << 16) Or
            ' 1 = &H10001. Each call is in its own Try, so one failure leaves the later steps
            ' running.
            SendMessage(Me.Handle, WM_UPDATEUISTATE, New IntPtr((UIS_SET << 16) Or UISF_HIDEFOCUS), IntPtr.Zero)
        Catch
        End Try

        ' ---- Disable Visual Styles entirely ----
        Try
            SetWindowTheme(Me.Handle, "", "")
        Catch
        End Try

        ' ---- Subclass the dropdown listbox so its border follows our theme ----
        Try
            ' Under a light theme the method ends here and the popup keeps its native border.
            If Not Template.IS_DARK_THEME Then Return
            Dim info As New COMBOBOXINFO()
            ' cbSize must be filled in before the call, or GetComboBoxInfo does not fill the
            ' structure.
            info.cbSize = Marshal.SizeOf(GetType(COMBOBOXINFO))
            If GetComboBoxInfo(Me.Handle, info) AndAlso info.hwndList <> IntPtr.Zero Then
                ' A subclass left from an earlier handle is detached first, so only one
                ' NativeWindow is attached at a time.
                If _popupSubclass IsNot Nothing Then _popupSubclass.ReleaseHandle()
                _popupSubclass = New PopupListboxSubclass(Me)
                _popupSubclass.AssignHandle(info.hwndList)
            End If
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        Try
            If _popupSubclass IsNot Nothing Then
                ' It is detached before the base handler runs, while the list handle still exists.
                _popupSubclass.ReleaseHandle()
                _popupSubclass = Nothing
            End If
        Catch
        End Try
        MyBase.OnHandleDestroyed(e)
    End Sub

    ' -----------------------------------------------------------------------
    '  WndProc
    '
    '  1. Block WM_NCPAINT entirely – this is the message that makes the
    '     native (themed) arrow appear.  Our non-client area is already
    '     painted by the parent form's background, so skipping is safe.
    '
    '  2. Let base.WndProc handle WM_PAINT so ComboBox renders the selected
    '     item text and focus rectangle normally.
    '
    '  3. After base.WndProc returns from WM_PAINT draw our button strip
    '     (fills the right edge with the arrow button color) and
    '     paint the chevron glyph on top.
    ' -----------------------------------------------------------------------
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' WM_NCPAINT never reaches the base, so no default non-client drawing happens for this
        ' window.
        If m.Msg = WM_NCPAINT Then Exit Sub
      
        MyBase.WndProc(m)
        ' Disabled controls skip the overlay and show only the native painting.
        If m.Msg = WM_PAINT AndAlso Me.Enabled Then DrawCustomArrow()
    End Sub

    ' -----------------------------------------------------------------------
    '  Paint the custom arrow button.
    '
    '  Visual:
    '    ┌─────────────────┬──────┐
    '    │   selected text │  ○   │   ○ = custom strip with chevron
    '    └─────────────────┴──────┘     ArrowButtonBackColor at normal, hover-color on over
    ' -----------------------------------------------------------------------
    Private Sub DrawCustomArrow()
        ' This draws straight onto the client area after the base paint. Nothing here goes through
        ' OnPaint.
        Using g As Graphics = Graphics.FromHwnd(Me.Handle)
            g.SmoothingMode = SmoothingMode.AntiAlias


            ' 1. Background (Edges)
            Using bg As New SolidBrush(Me.BackColor)
                ' A one-pixel frame in BackColor is painted over the outermost edge pixels.
                g.FillRectangle(bg, 0, 0, Me.Width, 1) ' Top Edge
                g.FillRectangle(bg, 0, Me.Height - 1, Me.Width, 1) ' Bottom Edge
                g.FillRectangle(bg, 0, 0, 1, Me.Height) ' Left Edge
                g.FillRectangle(bg, Me.Width - 1, 0, 1, Me.Height) ' Right Edge
            End Using
            ' 2. Button strip ────────────────────────────────────────────────

            Dim sbw As Integer = SystemInformation.VerticalScrollBarWidth
            ' Example: Width 120 and a scroll-bar width of 17 give a strip starting at x = 103.
            Dim strip As New Rectangle(Me.Width - sbw, 0, sbw, Me.Height)

            Dim fillColor As Color = If(_hoverBtn, ArrowButtonHoverColor, ArrowButtonBackColor)
            Using br As New SolidBrush(fillColor)
                ' The fill extends 3 pixels left of the strip. ButtonStripRect adds the same 3, so
                ' the invalidated area covers the whole fill; keep the two in step.
                g.FillRectangle(br, strip.Left - 3, strip.Top, strip.Width + 3, strip.Height)
            End Using

            Dim cx As Integer = strip.Left + strip.Width \ 2
            Dim cy As Integer = strip.Top + strip.Height \ 2
            Dim halfWidth As Integer = ArrowHalfWidth
            ' With ArrowHalfWidth 4, CInt(2.4) = 2, so the points are (cx-4, cy-2), (cx, cy+2),
            ' (cx+4, cy-2).
            Dim chevronH As Integer = CInt(halfWidth * 0.6)
            Dim pts As PointF() = {New PointF(cx - halfWidth, cy - chevronH), New PointF(cx, cy + chevronH), New PointF(cx + halfWidth, cy - chevronH)}
            Using p As New Pen(ArrowColor, ArrowStrokeWidth)
                p.LineJoin = LineJoin.Round
                p.StartCap = LineCap.Round
                p.EndCap = LineCap.Round
                g.DrawLines(p, pts)
            End Using

            ' 3. Separator line (hidden when the color is Transparent)
            If SeparatorColor <> Color.Transparent Then
                ' strip.Top is 0, so the line runs from y = 6 to Height - 6, for example 6 to 15
                ' at height 21.
                Dim vPad As Integer = strip.Top + 6  ' pixels of padding from each end
                Using pen As New Pen(SeparatorColor, 1.0F)
                    g.DrawLine(pen, strip.Left, vPad, strip.Left, Me.Height - vPad)
                End Using
            End If
        End Using

    End Sub

    Private Function ButtonStripRect() As Rectangle
        Dim stripWidth As Integer = SystemInformation.VerticalScrollBarWidth + 3
        Return New Rectangle(Me.Width - stripWidth, 0, stripWidth, Me.Height)
    End Function

    ' -----------------------------------------------------------------------
    '  Mouse hover - changes background of the button strip only
    ' -----------------------------------------------------------------------
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' The hover test uses the strip width without the extra 3 pixels. With Width 120 and 17,
        ' hover starts at X = 103.
        Dim nowHover As Boolean = e.X >= Me.Width - SystemInformation.VerticalScrollBarWidth
        If nowHover <> _hoverBtn Then
            _hoverBtn = nowHover
            ' The invalidate is only issued when the hover state flips, so moving within one
            ' region causes no repaint.
            Me.Invalidate(ButtonStripRect())
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        If _hoverBtn Then
            _hoverBtn = False
            Me.Invalidate(ButtonStripRect())
        End If
    End Sub

    Private Sub QueueArrowRepaint()
        ' BeginInvoke needs a created handle. The flag makes repeated calls collapse into one
        ' pending repaint.
        If Me.IsHandleCreated AndAlso Not Me.IsDisposed AndAlso Not _repaintQueued Then
            _repaintQueued = True
            ' BeginInvoke → runs on the UI thread after the current paint
            ' has finished, so no nested WndProc interruptions.
            Me.BeginInvoke(CType(Sub()

                                     ' The flag is cleared on this path too; otherwise no later
                                     ' repaint could be queued.
                                     If Me.IsDisposed Then
                                         _repaintQueued = False
                                         Exit Sub
                                     End If

                                     ' Wait one more idle cycle before drawing.
                                     Me.BeginInvoke(CType(Sub()

                                                              _repaintQueued = False
                                                              If Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
                                                                  Me.Invalidate(ButtonStripRect())
                                                                  ' Update paints the invalidated strip at once
                                                                  ' instead of waiting for the next WM_PAINT.
                                                                  Me.Update()
                                                              End If
                                                          End Sub, MethodInvoker))
                                 End Sub, MethodInvoker))
        End If
    End Sub

    '' -----------------------------------------------------------------------
    ''  Repaint after dropdown closes
    '' -----------------------------------------------------------------------
    Protected Overrides Sub OnDropDownClosed(e As EventArgs)
        MyBase.OnDropDownClosed(e)
        ' The strip is redrawn after each of these events through the same coalesced queue.
        QueueArrowRepaint()
    End Sub

    Protected Overrides Sub OnSelectionChangeCommitted(e As EventArgs)
        MyBase.OnSelectionChangeCommitted(e)
        QueueArrowRepaint()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ' When disabled, the queued repaint shows only native painting. When re-enabled, it
        ' restores the custom strip.
        QueueArrowRepaint()
    End Sub
    'Keep the focus rectangle hidden when the control receives focus
    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        Try
            ' The hide-focus state is sent again on every focus gain, not only at handle creation.
            SendMessage(Me.Handle, WM_UPDATEUISTATE, New IntPtr((UIS_SET << 16) Or UISF_HIDEFOCUS), IntPtr.Zero)
        Catch
        End Try
    End Sub
End Class
