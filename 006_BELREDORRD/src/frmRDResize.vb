' Lets a form be moved and resized by dragging with the left button. A press within four pixels of
' an edge or corner reaches the default window procedure as a non-client border hit; a press
' elsewhere counts as a caption hit, so Windows runs its native drag. Mouse moves show matching
' resize cursors. WndProc caps the drag size to the screen working area, blocks maximizing and
' caption drags while maximized, and raises activation events. It also shows a WindowMenu whose
' choices return through WndProc as system commands and are reported by FormResize.
Imports BELREDOR.Common

Public Class frmRDResize
    ''' <summary>
    ''' Receives the system-command value passed through SendNCWinMessage.
    ''' </summary>
    Public Delegate Sub FormResizeEventHandler(ByVal wParam As IntPtr)

    Public Event FormResize As FormResizeEventHandler
    Public Event OnActivated()
    Public Event OnDeactivated()

    Private Const WM_GETMINMAXINFO As Integer = &H24
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    ''' <summary>
    ''' Hit-test codes go in wParam of WM_NCLBUTTONDOWN to tell the default window procedure which
    ''' edge or corner was pressed.
    ''' </summary>
    Private Const HTBORDER As Integer = 18
    Private Const HTBOTTOM As Integer = 15
    Private Const HTBOTTOMLEFT As Integer = 16
    Private Const HTBOTTOMRIGHT As Integer = 17
    Private Const HTCAPTION As Integer = 2
    Private Const HTCLOSE As Integer = 20
    Private Const HTGROWBOX As Integer = 4
    Private Const HTLEFT As Integer = 10
    Private Const HTMAXBUTTON As Integer = 9
    Private Const HTMINBUTTON As Integer = 8
    Private Const HTRIGHT As Integer = 11
    Private Const HTSYSMENU As Integer = 3
    Private Const HTTOP As Integer = 12
    Private Const HTTOPLEFT As Integer = 13
    Private Const HTTOPRIGHT As Integer = 14

    Private Const WS_CLIPCHILDREN As Integer = &H2000000
    Private Const WS_MINIMIZEBOX As Integer = &H20000
    Private Const WS_MAXIMIZEBOX As Integer = &H10000
    Private Const WS_SYSMENU As Integer = &H80000

    Private Const CS_DBLCLKS As Integer = &H8

    Private Structure POINTAPI
        Public x As Integer
        Public y As Integer
    End Structure

    ''' <summary>
    ''' Field layout matches the Win32 MINMAXINFO, so it can be copied from and back to the pointer
    ''' in lParam of WM_GETMINMAXINFO.
    ''' </summary>
    Private Structure MINMAXINFO
        Public ptReserved As POINTAPI
        Public ptMaxSize As POINTAPI
        Public ptMaxPosition As POINTAPI
        Public ptMinTrackSize As POINTAPI
        Public ptMaxTrackSize As POINTAPI
    End Structure

    Private Const WM_ACTIVATE As Integer = 6

    Private Const WA_INACTIVE As Integer = 0
    Private Const WA_ACTIVE As Integer = 1
    Private Const WA_CLICKACTIVE As Integer = 2

    ''' <summary>
    ''' Its SystemEvent is subscribed in the constructor and removed in FormClosed.
    ''' </summary>
    Private SystemMenu As WindowMenu

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after InitializeComponent().
        DoubleBuffered = True
        DoubleBufferedToAllControls(Me)
        SystemMenu = New WindowMenu(Me)
        AddHandler SystemMenu.SystemEvent, AddressOf Me.SystemMenu_SystemEvent

        ' ResizeRedraw repaints the whole form on each size change; UserPaint,
        ' AllPaintingInWmPaint and OptimizedDoubleBuffer together paint in one buffered pass.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim _FormParam As CreateParams = MyBase.CreateParams
            ' WS_CLIPCHILDREN keeps the form's painting out of child controls; CS_DBLCLKS lets the
            ' window class receive double-click messages.
            _FormParam.Style = _FormParam.Style Or WS_CLIPCHILDREN Or WS_MINIMIZEBOX
            _FormParam.ClassStyle = _FormParam.ClassStyle Or CS_DBLCLKS
            Return _FormParam
        End Get
    End Property


    Private Sub frmResize_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub

    Private Sub frmResize_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Unsubscribing stops SystemMenu from calling back into a closed form.
        RemoveHandler SystemMenu.SystemEvent, AddressOf Me.SystemMenu_SystemEvent
    End Sub


    Private Sub frmRDResize_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' No move or resize starts while frmRDReceive.labelmax equals "Max".
        If frmRDReceive.labelmax <> "Max" Then
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                ' Releasing capture lets the system take the mouse for the drag loop that the
                ' simulated non-client press starts.
                Me.Capture = False
                Dim curCursor As Cursor = Cursors.Arrow
                Dim tmpPtr As IntPtr = New IntPtr(Me.Bottom)
                ' The edge band is four pixels on each side. Example: Width 300, Height 200, press
                ' at (298, 50). X falls in 296 to 299 and Y is in neither band, so HTRIGHT is sent
                ' and a horizontal resize begins.
                If e.X = 0 OrElse e.X = 1 OrElse e.X = 2 OrElse e.X = 3 OrElse e.X = Me.Width - 1 OrElse e.X = Me.Width - 2 OrElse e.X = Me.Width - 3 OrElse e.X = Me.Width - 4 OrElse e.Y = 0 OrElse e.Y = 1 OrElse e.Y = 2 OrElse e.Y = 3 OrElse e.Y = Me.Height - 1 OrElse e.Y = Me.Height - 2 OrElse e.Y = Me.Height - 3 OrElse e.Y = Me.Height - 4 Then
                    ' A press in both bands gets a corner code. If X is in neither band, the outer
                    ' test guarantees Y is in one, so the last inner Select always assigns a code.
                    Select Case e.X
                        Case 0 To 3
                            Select Case e.Y
                                Case 0 To 3
                                    tmpPtr = CType(HTTOPLEFT, IntPtr)
                                    curCursor = Cursors.SizeNWSE
                                Case Me.Height - 4 To Me.Height - 1
                                    tmpPtr = HTBOTTOMLEFT
                                    curCursor = Cursors.SizeNESW
                                Case Else
                                    tmpPtr = CType(HTLEFT, IntPtr)
                                    curCursor = Cursors.SizeWE
                            End Select
                        Case Me.Width - 4 To Me.Width - 1
                            Select Case e.Y
                                Case 0 To 3
                                    tmpPtr = CType(HTTOPRIGHT, IntPtr)
                                    curCursor = Cursors.SizeNESW
                                Case Me.Height - 4 To Me.Height - 1
                                    tmpPtr = CType(HTBOTTOMRIGHT, IntPtr)
                                    curCursor = Cursors.SizeNWSE
                                Case Else
                                    tmpPtr = CType(HTRIGHT, IntPtr)
                                    curCursor = Cursors.SizeWE
                            End Select
                        Case Else
                            Select Case e.Y
                                Case 0 To 3
                                    tmpPtr = CType(HTTOP, IntPtr)
                                    curCursor = Cursors.SizeNS
                                Case Me.Height - 4 To Me.Height - 1
                                    tmpPtr = CType(HTBOTTOM, IntPtr)
                                    curCursor = Cursors.SizeNS
                            End Select
                    End Select

                    Me.Cursor = curCursor
                    Dim msg As Message = System.Windows.Forms.Message.Create(Me.Handle, WM_NCLBUTTONDOWN, tmpPtr, IntPtr.Zero)
                    ' DefWndProc skips this form's WndProc override, so the simulated press goes
                    ' straight to Windows, which runs its own modal size loop.
                    DefWndProc(msg)
                Else
                    Me.Cursor = Cursors.SizeAll
                    Application.DoEvents()
                    Dim msg As Message = System.Windows.Forms.Message.Create(Me.Handle, WM_NCLBUTTONDOWN, New System.IntPtr(HTCAPTION), IntPtr.Zero)
                    ' HTCAPTION makes Windows treat the press as a title-bar drag and move the
                    ' whole window.
                    DefWndProc(msg)
                End If

            End If
        End If
    End Sub

    Private Sub frmResize_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
        Me.Cursor = Cursors.Arrow
    End Sub

    Private Sub frmRDResize_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If frmRDReceive.labelmax <> "Max" Then
            ' Repeats the band and corner tests of the MouseDown handler, so the cursor matches
            ' the resize a press there would start.
            If e.X = 0 OrElse e.X = 1 OrElse e.X = 2 OrElse e.X = 3 OrElse e.X = Me.Width - 1 OrElse e.X = Me.Width - 2 OrElse e.X = Me.Width - 3 OrElse e.X = Me.Width - 4 OrElse e.Y = 0 OrElse e.Y = 1 OrElse e.Y = 2 OrElse e.Y = 3 OrElse e.Y = Me.Height - 1 OrElse e.Y = Me.Height - 2 OrElse e.Y = Me.Height - 3 OrElse e.Y = Me.Height - 4 Then
                Dim curCursor As Cursor = Cursors.Arrow
                Select Case e.X
                    Case 0 To 3
                        Select Case e.Y
                            Case 0 To 3
                                curCursor = Cursors.SizeNWSE
                            Case Me.Height - 4 To Me.Height - 1
                                curCursor = Cursors.SizeNESW
                            Case Else
                                curCursor = Cursors.SizeWE
                        End Select
                    Case Me.Width - 4 To Me.Width - 1
                        Select Case e.Y
                            Case 0 To 3
                                curCursor = Cursors.SizeNESW
                            Case Me.Height - 4 To Me.Height - 1
                                curCursor = Cursors.SizeNWSE
                            Case Else
                                curCursor = Cursors.SizeWE
                        End Select
                    Case Else
                        Select Case e.Y
                            Case 0 To 3
                                curCursor = Cursors.SizeNS
                            Case Me.Height - 4 To Me.Height - 1
                                curCursor = Cursors.SizeNS
                        End Select
                End Select

                Me.Cursor = curCursor
            Else
                ' Inside the form, a SizeAll cursor left by a move stays until MouseUp resets it.
                If Me.Cursor IsNot Cursors.SizeAll Then
                    Me.Cursor = Cursors.Arrow
                End If
            End If
        End If
    End Sub

    Private Sub frmResize_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Me.Cursor = Cursors.Arrow
    End Sub

    Private Sub frmResize_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Lets other code hand a message straight to the default window procedure, skipping this
    ''' form's WndProc filtering.
    ''' </summary>
    Public Sub OnDefWndProc(ByVal msg As Message)
        DefWndProc(msg)
    End Sub

    <System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Try
            Select Case m.Msg
                Case WM_GETMINMAXINFO
                    ' lParam points to a system-owned MINMAXINFO. The copy is edited and written
                    ' back in place, so the window can't be dragged larger than
                    ' SystemScreenWorkingAreaSize, which also becomes MaximumSize.
                    Dim mmi = CType(m.GetLParam(GetType(MINMAXINFO)), MINMAXINFO)
                    MaximumSize = SystemScreenWorkingAreaSize(Me)
                    mmi.ptMaxTrackSize.x = MaximumSize.Width
                    mmi.ptMaxTrackSize.y = MaximumSize.Height
                    System.Runtime.InteropServices.Marshal.StructureToPtr(mmi, m.LParam, True)
            End Select


            If WindowState = FormWindowState.Maximized Then
                Dim intControlCommand As Integer
                ' &H112 is WM_SYSCOMMAND. The system uses the low four bits of its command, so
                ' masking with &HFFF0 leaves only the command for comparison with &HF030
                ' (SC_MAXIMIZE).
                intControlCommand = m.WParam.ToInt32() And &HFFF0
                If ((m.Msg = &H112) AndAlso (intControlCommand = &HF030 OrElse m.WParam.ToInt32() = &HF030)) OrElse ((m.Msg = WM_NCLBUTTONDOWN AndAlso m.WParam.ToInt32() = HTCAPTION)) Then
                    ' Turning the message into 0 before the base procedure sees it means a
                    ' maximized window can't be maximized again or dragged by its caption.
                    m.Msg = 0
                End If
            End If

            If m.Msg = WM_ACTIVATE Then
                ' OnActivated covers keyboard and click activation, OnDeactivated covers losing
                ' activation; both fire before the base procedure handles the message.
                Select Case m.WParam.ToInt32()
                    Case WA_ACTIVE, WA_CLICKACTIVE
                        'active control
                        RaiseEvent OnActivated()

                    Case WA_INACTIVE
                        'inactive control
                        RaiseEvent OnDeactivated()

                End Select
            End If


            MyBase.WndProc(m)
            ' Base handling may close or hide the form, so the menu code below runs only on a
            ' live, visible form.
            If IsDisposed Then
                Exit Sub
            End If
            If Visible = False Then
                Exit Sub
            End If

            Select Case m.Msg
                ' &H106 is WM_SYSCHAR and 32 is the space character, so Alt+Space shows SystemMenu
                ' at the form's top-left corner. Negative coordinates are clamped to zero, then
                ' converted to client coordinates.
                Case &H106
                    If m.WParam.ToInt32() = 32 Then
                        If Me.WindowState <> FormWindowState.Minimized Then
                            Dim CurLeft As Int16 = Left
                            Dim CurTop As Int16 = Top
                            If CurLeft < 0 Then CurLeft = 0
                            If CurTop < 0 Then CurTop = 0
                            SystemMenu.Show(Me, PointToClient(New Point(CurLeft, CurTop)))
                        End If
                    End If
                Case &H313
                    Application.DoEvents()
                    ' lParam packs a screen point with x in the low 16 bits and y in the high 16
                    ' bits; Point(Integer) unpacks it for the menu position.
                    SystemMenu.Show(Me, PointToClient(New Point(m.LParam.ToInt32)))
            End Select

        Catch ex As Exception
            ' Exceptions raised while handling a message are logged rather than leaving the window
            ' procedure.
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub SendNCWinMessage(ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr)
        Dim m As Message
        m = Message.Create(Me.Handle, msg, wParam, lParam)
        ' The message goes through this form's own WndProc, so the maximized-state filtering
        ' applies. FormResize still reports the same wParam even when that filtering dropped the
        ' message.
        WndProc(m)
        RaiseEvent FormResize(wParam)

    End Sub

    Protected Sub SystemMenu_SystemEvent(ByVal sender As Object, ByVal ev As WindowMenuEventArgs)
        ' Turns a menu choice into a WM_SYSCOMMAND carrying the chosen command in wParam.
        SendNCWinMessage(&H112, New IntPtr(ev.SystemCommand), IntPtr.Zero)
    End Sub

End Class
