' Draws a flat combo box with no native frame, and overpaints its drop-down button with a coloured
' strip, a chevron and a separator after each native paint. WndProc drops WM_NCPAINT, lets the
' base control paint, then calls DrawCustomArrow, so all custom drawing lands on top of the native
' output. The mouse handlers flip _hoverBtn and invalidate only the button strip.
' QueueArrowRepaint forces a delayed second paint after drop-down, selection and enable changes.
' In the dark theme, a nested NativeWindow is attached to the drop-down list window when the
' handle is created and released when it is destroyed; it draws a 1-px border in PopupBorderColor
' after each of that window's paints.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Public Class CustomArrowComboBox
    Inherits ComboBox

#Region "Win32"

    ''' <summary>
    ''' Sequential layout makes the four edges marshal in the same order as the Win32 RECT that
    ''' GetWindowRect and GetComboBoxInfo fill.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure COMBOBOXINFO
        Public cbSize As Integer
        Public rcItem As RECT
        Public rcButton As RECT
        Public stateButton As Integer
        Public hwndCombo As IntPtr
        Public hwndItem As IntPtr
        ''' <summary>
        ''' This is the handle of the drop-down list window, and the only field read after
        ''' GetComboBoxInfo; it becomes the target of the popup subclass.
        ''' </summary>
        Public hwndList As IntPtr
    End Structure

    Private Declare Auto Function GetComboBoxInfo Lib "user32.dll" _
       (hwndCombo As IntPtr, ByRef info As COMBOBOXINFO) As Boolean

    Private Declare Function GetWindowDC Lib "user32.dll" (hwnd As IntPtr) As IntPtr
    Private Declare Function ReleaseDC Lib "user32.dll" (hwnd As IntPtr, hdc As IntPtr) As Integer
    Private Declare Function GetWindowRect Lib "user32.dll" _
        (hwnd As IntPtr, ByRef rect As RECT) As Boolean

    Private Const WM_PAINT As Integer = &HF
    Private Const WM_NCPAINT As Integer = &H85
    Private Const WM_UPDATEUISTATE As Integer = &H128

    <System.Runtime.InteropServices.DllImport("user32.dll")> _
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("uxtheme.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)> _
    Private Shared Function SetWindowTheme(ByVal hWnd As IntPtr, ByVal pszSubAppName As String, ByVal pszSubIdList As String) As Integer
    End Function

    ''' <summary>
    ''' The literal &amp;H10001 sent with WM_UPDATEUISTATE is these two flags packed into wParam:
    ''' UIS_SET (1) in the low word and UISF_HIDEFOCUS (1) in the high word.
    ''' </summary>
    Private Const UIS_SET As Integer = 1
    Private Const UISF_HIDEFOCUS As Integer = &H1

#End Region

    Public Sub New()
        MyBase.New()
        ' With UserPaint off, the native control still paints text and list, and the custom look
        ' is drawn afterwards from WndProc rather than from OnPaint.
        Me.SetStyle(ControlStyles.UserPaint, False)
        FlatStyle = Windows.Forms.FlatStyle.Flat
        DrawMode = Windows.Forms.DrawMode.Normal
    End Sub

    ' ══════════════════════════════════════════════════════════════════════════════════
    ' ══  ARROW SETTINGS  ══════════════════════════════════════════════════════════════
    ' ══════════════════════════════════════════════════════════════════════════════════

    Private _hoverBtn As Boolean = False
    ''' <summary>
    ''' Guards QueueArrowRepaint so that a burst of events posts at most one pending repaint chain;
    ''' it is cleared when the chain ends or finds the control disposed.
    ''' </summary>
    Private _repaintQueued As Boolean = False

    Private _ArrowColor As Color = Color.FromArgb(100, 100, 110)
    ''' <summary>
    ''' The setters of these appearance properties only store the value and trigger no repaint, so a
    ''' change shows at the next WM_PAINT.
    ''' </summary>
    Public Property ArrowColor As Color
        Get
            Return _ArrowColor
        End Get
        Set(value As Color)
            _ArrowColor = value
        End Set
    End Property

    Private _ArrowButtonBackColor As Color = Color.White
    Public Property ArrowButtonBackColor As Color
        Get
            Return _ArrowButtonBackColor
        End Get
        Set(value As Color)
            _ArrowButtonBackColor = value
        End Set
    End Property

    Private _ArrowButtonHoverColor As Color = Color.FromArgb(232, 236, 245)
    Public Property ArrowButtonHoverColor As Color
        Get
            Return _ArrowButtonHoverColor
        End Get
        Set(value As Color)
            _ArrowButtonHoverColor = value
        End Set
    End Property

    Private _ArrowStrokeWidth As Single = 1.8F
    Public Property ArrowStrokeWidth As Single
        Get
            Return _ArrowStrokeWidth
        End Get
        Set(value As Single)
            _ArrowStrokeWidth = value
        End Set
    End Property

    Private _ArrowHalfWidth As Integer = 4
    ''' <summary>
    ''' This is half the chevron's width in pixels; its half-height is derived as CInt(value * 0.6),
    ''' so 4 gives 2 and 5 gives 3.
    ''' </summary>
    Public Property ArrowHalfWidth As Integer
        Get
            Return _ArrowHalfWidth
        End Get
        Set(value As Integer)
            _ArrowHalfWidth = value
        End Set
    End Property


    Private _SeparatorColor As Color = Color.FromArgb(210, 210, 215)
    ''' <summary>
    ''' A value equal to Color.Transparent skips the separator line drawn at the left edge of the
    ''' button.
    ''' </summary>
    Public Property SeparatorColor As Color
        Get
            Return _SeparatorColor
        End Get
        Set(value As Color)
            _SeparatorColor = value
        End Set
    End Property

    Private _PopupBorderColor As Color = Color.FromArgb(46, 46, 46)   ' default dark‑grey

    ''' <summary>
    ''' The popup subclass reads this on every paint of the list window, so a change applies at that
    ''' window's next paint; it is only used when the dark-theme hook is installed.
    ''' </summary>
    Public Property PopupBorderColor As Color
        Get
            Return _PopupBorderColor
        End Get
        Set(value As Color)
            _PopupBorderColor = value
        End Set
    End Property

    ' Subclass that listens to the drop‑down Listbox and overpaints its border
    Private _popupSubclass As PopupListboxSubclass

    ''' <summary>
    ''' Wraps the drop-down list's window without replacing its painting: each message goes to the
    ''' default procedure first, and the border is drawn afterwards.
    ''' </summary>
    Private Class PopupListboxSubclass
        Inherits NativeWindow

        Private Const WM_NCPAINT As Integer = &H85
        Private Const WM_PAINT As Integer = &HF

        ''' <summary>
        ''' This back-reference is used only to read PopupBorderColor at draw time.
        ''' </summary>
        Private ReadOnly _owner As CustomArrowComboBox

        Public Sub New(owner As CustomArrowComboBox)
            _owner = owner
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Windows.Forms.Message)
            MyBase.WndProc(m)
            If m.Msg = WM_NCPAINT OrElse m.Msg = WM_PAINT Then
                DrawCustomBorder(m.HWnd)
            End If
        End Sub

        Private Sub DrawCustomBorder(hwnd As IntPtr)
            Dim dc As IntPtr
            Dim rect As RECT

            Try
                ' The window DC covers the whole window, including its non-client frame, so 0,0 is
                ' the window's outer corner rather than the client area's.
                dc = GetWindowDC(hwnd)
                If dc = IntPtr.Zero Then Exit Sub

                Try
                    Using g As Graphics = Graphics.FromHdc(dc)
                        ' Only width and height are used, so the screen coordinates need no
                        ' conversion; exiting here still releases the DC through the Finally.
                        If Not GetWindowRect(hwnd, rect) Then Exit Sub

                        Dim w As Integer = rect.Right - rect.Left
                        Dim h As Integer = rect.Bottom - rect.Top
                        ' A window of 2 px or less in either dimension gets no border.
                        If w <= 2 OrElse h <= 2 Then Exit Sub

                        ' Now draw the border *inside* the 1‑pixel perimeter
                        Using p As New Pen(_owner.PopupBorderColor, 1)   ' width 1
                            ' Width-1 and height-1 keep the 1-px pen on the outermost pixels; for
                            ' example, a 150x200 window gets a rectangle from 0,0 to 149,199.
                            g.DrawRectangle(p, 0, 0, w - 1, h - 1)
                        End Using
                    End Using
                Finally
                    ReleaseDC(hwnd, dc)
                End Try
            Catch
            End Try
        End Sub
    End Class

    ' Re‑assign / release the subclass wrapper when the handle is (re)created
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)

        Try
            ' Hides focus cues as soon as the handle exists; OnGotFocus sends the same message
            ' again on every focus.
            SendMessage(Handle, WM_UPDATEUISTATE, CType(&H10001, IntPtr), IntPtr.Zero)
        Catch
        End Try

        Try
            ' Any failure of the theme call is swallowed, so handle creation carries on.
            SetWindowTheme(Handle, "", "")
        Catch
        End Try

        Try
            ' Outside the dark theme no popup hook is installed, and the list keeps its native
            ' frame.
            If Not Template.IS_DARK_THEME Then Return

            ' Hook the combo's popup listbox for 1‑px frame colouring
            Dim info As COMBOBOXINFO = New COMBOBOXINFO()
            ' GetComboBoxInfo requires cbSize to hold the structure size before the call.
            info.cbSize = Marshal.SizeOf(GetType(COMBOBOXINFO))

            ' If the call fails or reports no list window, no hook is installed.
            If GetComboBoxInfo(Handle, info) AndAlso info.hwndList <> IntPtr.Zero Then

                ' A recreated handle brings a new list window, so any old wrapper is detached
                ' before a new one is attached.
                If Not _popupSubclass Is Nothing Then
                    _popupSubclass.ReleaseHandle()
                End If
                _popupSubclass = New PopupListboxSubclass(Me)
                _popupSubclass.AssignHandle(info.hwndList)
            End If

        Catch ex As Exception
        End Try
    End Sub

    ' Dispose current subclass
    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        Try
            ' The wrapper is detached before the base handler runs and the field is cleared, so
            ' the next OnHandleCreated starts without a stale wrapper.
            If Not _popupSubclass Is Nothing Then
                _popupSubclass.ReleaseHandle()
                _popupSubclass = Nothing
            End If
        Catch
        End Try

        MyBase.OnHandleDestroyed(e)
    End Sub

    ' ══════════════════════════════════════════════════════════════════════════════════
    ' ══  OWNER‑DRAW BACKGROUND / CORNERS  ═════════════════════════════════════════════
    ' ══════════════════════════════════════════════════════════════════════════════════
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Returning here means the native non-client frame is never drawn.
        If m.Msg = WM_NCPAINT Then Exit Sub

        MyBase.WndProc(m)

        ' Custom arrow paint on WM_PAINT (end) so it stays above the native arrow/title
        If m.Msg = WM_PAINT AndAlso Enabled Then
            ' This runs after the base paint so the overpaint covers the native arrow; a disabled
            ' control keeps its native look.
            DrawCustomArrow()
        End If
    End Sub

    ' ── Draw the custom chevron arrow on top of the native one ──────────────
    Private Sub DrawCustomArrow()

        ' Drawing goes straight onto the window handle rather than through a PaintEventArgs
        ' Graphics.
        Using g As Graphics = Graphics.FromHwnd(Handle)
            g.SmoothingMode = SmoothingMode.AntiAlias

            ' ── Cover the 1‑px frame with the back colour ──────────────────
            Using edge As New SolidBrush(BackColor)
                ' These four 1-px fills paint the control's outermost rows and columns in
                ' BackColor.
                g.FillRectangle(edge, 0, 0, Width, 1)
                g.FillRectangle(edge, 0, Height - 1, Width, 1)
                g.FillRectangle(edge, 0, 0, 1, Height)
                g.FillRectangle(edge, Width - 1, 0, 1, Height)
            End Using

            ' ── Arrow button background ────────────────────────────────────
            Dim scrollW As Integer = SystemInformation.VerticalScrollBarWidth
            ' The button area is taken as one vertical scroll bar width at the right edge, at full
            ' height.
            Dim arrowRect As New Rectangle(Width - scrollW, 0, scrollW, Height)
            Dim btnBg As Color = If(_hoverBtn, ArrowButtonHoverColor, ArrowButtonBackColor)
            Using btn As New SolidBrush(btnBg)
                ' The fill starts 3 px left of arrowRect, which matches the strip that
                ' ButtonStripRect invalidates.
                g.FillRectangle(btn, arrowRect.Left - 3, arrowRect.Top, arrowRect.Width + 3, arrowRect.Height)
            End Using

            ' ── Chevron centred in the arrow button ───────────────
            Dim cx As Integer = arrowRect.Left + arrowRect.Width \ 2
            ' Example: Width 120, Height 24 and a 17-px scroll bar give arrowRect.Left 103, cx 111
            ' and cy 12; with ArrowHalfWidth 4 and gap 2, the chevron runs from 107,10 to 111,14
            ' to 115,10.
            Dim cy As Integer = arrowRect.Top + arrowRect.Height \ 2
            Dim hw As Integer = ArrowHalfWidth   ' half‑width of the chevron
            Dim gap As Integer = CInt(hw * 0.6)    ' half‑height of the chevron

            Dim pts1 As PointF() = New PointF() {
                New PointF(cx - hw, cy - gap),
                New PointF(cx, cy + gap),
                New PointF(cx + hw, cy - gap)
            }

            ' Round joins and caps soften the chevron's tip and ends under anti-aliasing.
            Using pen As New Pen(ArrowColor, ArrowStrokeWidth)
                pen.LineJoin = LineJoin.Round
                pen.StartCap = LineCap.Round
                pen.EndCap = LineCap.Round
                g.DrawLines(pen, pts1)
            End Using

            ' ── Separator between text area and arrow button ────────────────
            If Not SeparatorColor = Color.Transparent Then
                ' The separator is inset 6 px from the top and bottom and sits on the button's
                ' left edge.
                Dim sep As Integer = 6
                Using pen As New Pen(SeparatorColor, 1)
                    g.DrawLine(pen, arrowRect.Left, sep, arrowRect.Left, Height - sep)
                End Using
            End If
        End Using
    End Sub

    Private Function ButtonStripRect() As Rectangle
        ' The extra 3 px match the leftward overhang of the button fill in DrawCustomArrow, so
        ' invalidating this rectangle repaints the whole filled strip.
        Dim btnW As Integer = SystemInformation.VerticalScrollBarWidth + 3
        Return New Rectangle(Me.Width - btnW, 0, btnW, Me.Height)
    End Function

    Protected Overrides Sub OnMouseMove(e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)

        ' The hover test uses the plain scroll bar width, so the 3-px overhang counts as outside
        ' the button.
        Dim ths = e.X >= (Me.Width - SystemInformation.VerticalScrollBarWidth)
        ' Invalidating only when the state changes avoids a repaint on every mouse move.
        If ths <> _hoverBtn Then
            _hoverBtn = ths
            Me.Invalidate(ButtonStripRect())
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As System.EventArgs)
        MyBase.OnMouseLeave(e)

        If _hoverBtn Then
            _hoverBtn = False
            Me.Invalidate(ButtonStripRect())
        End If
    End Sub
    Private Sub QueueArrowRepaint()
        ' Returns early before the handle exists, after disposal, or while a chain is already
        ' pending.
        If Not IsHandleCreated OrElse IsDisposed OrElse _repaintQueued Then Exit Sub
        _repaintQueued = True

        ' The outer post only schedules the inner one, so the redraw runs after the messages
        ' already queued behind the first post have been handled.
        BeginInvoke(New MethodInvoker(
            Sub()
                If IsDisposed Then
                    ' The flag is cleared on every exit path so later requests can queue again.
                    _repaintQueued = False
                    Exit Sub
                End If

                ' One idle tick later, force redraw in case native arrow painted late
                BeginInvoke(New MethodInvoker(
                    Sub()
                        _repaintQueued = False
                        If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
                        Me.Invalidate(ButtonStripRect())
                        ' Update makes the invalidated strip paint now instead of at the next
                        ' WM_PAINT.
                        Me.Update()
                    End Sub))
            End Sub))
    End Sub
    Protected Overrides Sub OnDropDownClosed(e As EventArgs)
        MyBase.OnDropDownClosed(e)
        ' Closing the drop-down, committing a selection and changing Enabled each request the
        ' delayed repaint.
        QueueArrowRepaint()
    End Sub
    Protected Overrides Sub OnSelectionChangeCommitted(e As EventArgs)
        MyBase.OnSelectionChangeCommitted(e)
        QueueArrowRepaint()
    End Sub
    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        QueueArrowRepaint()
    End Sub
    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        ' Tell Windows to hide the focus rectangle
        Try
            SendMessage(Handle, WM_UPDATEUISTATE, CType(&H10001, IntPtr), IntPtr.Zero)
        Catch
        End Try
    End Sub

End Class
