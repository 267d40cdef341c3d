''' <summary>
''' A small borderless, always-on-top form that shows a user's picture next to a screen point, with
''' an arrow image that can appear above it. Setting LastAccessingTime starts the timer, which hides
''' the arrow. On each tick the form moves to the local mouse pointer and, for a non-current user,
''' checks whether access times have stopped arriving. When the timer stops (through that check,
''' DisableMe or closing), the arrow is shown and the form grows taller. RemoteUserImageChanged
''' reports the user id when a non-current user's updates go stale.
''' </summary>
Public Class CursorUserImage
    Private _rdUserID As Integer
    Private _lastAccessingTime As DateTime
    Private _isCurrentUser As Boolean
    Public PrevUserCursorPosition As Point
    ''' <summary>
    ''' ToggleTimer sets this to the opposite of the timer's state. It drives the arrow's
    ''' visibility, the form height and the placement offsets.
    ''' </summary>
    Private _showCursor As Boolean = False
    Public Event RemoteUserImageChanged(ByVal rdUserID As Integer)

    Private Const WS_EX_TRANSPARENT As Integer = &H20

    Public Property LastAccessingTime() As DateTime
        Get
            Return _lastAccessingTime
        End Get
        Set(ByVal value As DateTime)
            _lastAccessingTime = value
            ' Each new access time re-enables the timer, which hides the arrow. If the timer is
            ' already running, ToggleTimer does nothing.
            ToggleTimer(True)
        End Set
    End Property

    Public Sub New(ByVal rdUserID As Integer, ByVal userImg As Image, Optional ByVal isCurrentUser As Boolean = False)
        ' This call is required by the designer.
        Try
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

            Me.TopMost = True
            Me.BackColor = Color.Yellow
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None

            _rdUserID = rdUserID
            _isCurrentUser = isCurrentUser

            SetUserPhoto(userImg)

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' Together with the layered style that TransparencyKey brings, this lets mouse input
            ' pass through to windows beneath.
            cp.ExStyle = cp.ExStyle Or WS_EX_TRANSPARENT
            Return cp
        End Get
    End Property

    Private Sub CursorUserImage_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.Size = New Size(25, 25)
            ' A matching TransparencyKey makes the background invisible, replacing the yellow set
            ' in the constructor.
            Me.BackColor = Color.LimeGreen
            Me.TransparencyKey = Color.LimeGreen
            Me.TopMost = True
            SetLocation()

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetUserPhoto(ByVal img As Image)

        Try
            picUserImage.Image = img
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub CheckLastAccessingTime()
        Try
            If _isCurrentUser Then Return

            ' Skips the default DateTime (year 1) that is present before any access time is set.
            If LastAccessingTime.Year > 1900 Then
                Dim ts As TimeSpan = Now - LastAccessingTime
                ' Uses the Seconds component of the span, so 3.5 s elapsed gives 3 and fires.
                ' Stopping the timer first keeps the event from repeating.
                If ts.Seconds > 2 Then
                    ToggleTimer(False)
                    RaiseEvent RemoteUserImageChanged(_rdUserID)
                End If
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub DisableMe()

        Try
            ToggleTimer(False)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Sub

    Private Sub ToggleTimer(ByVal val As Boolean)
        Try
            ' Calls with an unchanged state return early, so the layout changes only on real
            ' transitions.
            If tmrUserImage.Enabled = val Then Return

            tmrUserImage.Enabled = val

            _showCursor = Not val

            ' If the current user's pointer still matches PrevUserCursorPosition, the arrow and
            ' size are left as they are. SetLocation syncs them once the pointer moves.
            If IsCurrentUserSamePosition() Then Return

            picArrow.Visible = _showCursor
            SetWindowSize()
            Me.BringToFront()

            If _showCursor Then
                ' Applies the offset to the form's present location rather than to the pointer.
                SetLocation(Me.Location)
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetWindowSize()
        Try
            ' The form is 25x46 with the arrow and 25x25 without it.
            Me.Size = New Size(25, CInt(IIf(_showCursor, 46, 25)))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Function IsCurrentUserSamePosition() As Boolean
        Try
            If _isCurrentUser AndAlso PrevUserCursorPosition = System.Windows.Forms.Cursor.Position Then
                Return True
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

        Return False
    End Function

    Private Sub SetLocation()
        Try
            If _isCurrentUser Then
                If IsCurrentUserSamePosition() Then Return

                If picArrow.Visible <> _showCursor Then
                    picArrow.Visible = _showCursor
                    SetWindowSize()
                End If
            End If

            SetLocation(System.Windows.Forms.Cursor.Position)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub SetLocation(ByVal pt As Point)

        Try
            If _showCursor Then
                ' At 25x46, x is CInt(-0.5) = 0 and y is CInt(1) = 1, so the form's top-left sits
                ' 1 px below the point.
                pt.Offset(CInt(-1 * Me.Width / 2 + 12), CInt(-1 * Me.Height / 2 + Me.Height - 22))
            Else
                ' At 25x25, y is CInt(22.5) = 22 under banker's rounding, which places the picture
                ' below the point.
                pt.Offset(CInt(-1 * Me.Width / 2 + 12), CInt(-1 * Me.Height / 2 + Me.Height + 10))
            End If

            Me.Location = pt

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub tmrUserImage_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrUserImage.Tick
        Try
            ' The staleness check runs first, so a stale user's arrow is shown before the form is
            ' repositioned.
            CheckLastAccessingTime()
            SetLocation()

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub CursorUserImage_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try

            ' Stops ticks from touching the form after it has closed.
            tmrUserImage.Enabled = False

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
End Class
