' Web-facing user session with an idle timeout: incoming data restarts a System.Timers countdown,
' and when it elapses the timer is dropped, TimeOut is raised and the user is taken offline
' through LSActions. Sends go straight to the inherited connection, and the user always reports
' itself connected, so the timer alone decides when the session ends.
Imports System.Runtime.Remoting.Messaging
Imports BELREDOR.OMSockets
Imports System.Timers

Friend Class LSWebUser
    Inherits LSUser

    Private _encKey As String
    Private _timeoutTimer As Timer

    Public Event TimeOut()

    Public Property IdleTimeOutInterval() As Integer
        Get
            Return CInt(_timeoutTimer.Interval)
        End Get
        Set(ByVal Value As Integer)
            ' The reset makes the new interval count from now, so setting 60000 gives a fresh 60
            ' seconds of idle time.
            _timeoutTimer.Interval = Value
            ResetIdleTimer()
        End Set
    End Property

    Public Property EncKey() As String
        Get
            Return _encKey
        End Get
        Set(ByVal value As String)
            _encKey = value
        End Set
    End Property

    Protected ReadOnly gCmdSeparator As String = "<D<"
    Protected ReadOnly EndSep As String = ";"
    Protected ReadOnly SOM As String = "|"   'start of message
    Protected ReadOnly MOM As String = "^M^"

    Public Sub New()
        _timeoutTimer = New Timer
        ' Enabled is set before the interval, so the countdown runs from construction, not from
        ' the first packet.
        _timeoutTimer.Enabled = True
        _timeoutTimer.Interval = 300000         'five minutes
        AddHandler _timeoutTimer.Elapsed, AddressOf OnTimeOut
    End Sub

    Public Overrides ReadOnly Property isConnected() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub Send(bSend() As Byte)
        _userConnection.Send(bSend)
    End Sub

    Public Overloads Sub Send(s As String)
        _userConnection.Send(s)
    End Sub

    Protected Overrides Sub OnReceived(s As OMConnection, b() As Byte)
        ' Any incoming data counts as activity and restarts the full idle interval before the base
        ' class handles it.
        ResetIdleTimer()
        MyBase.OnReceived(s, b)
    End Sub

    Protected Overrides Sub onDisconnected(s As OMConnection, e As EventArgs)
        s = Nothing
    End Sub

    Private Sub OnTimeOut()
        ' Clearing the field makes the timeout final, since later resets and stops find Nothing
        ' and return at once.
        _timeoutTimer.Enabled = False
        _timeoutTimer = Nothing
        RaiseEvent TimeOut()
        Console.WriteLine("Fire LSWebUser OnTimeOut")
        LSActions.Offline_Process(Me, False)
    End Sub

    Public Sub ResetIdleTimer()
        ' Reading the field once into a local keeps the null check and the calls on the same
        ' object even if the timer thread clears the field meanwhile.
        Dim timer As Timer = _timeoutTimer
        If timer Is Nothing Then Exit Sub
        ' Stopping and restarting makes the countdown begin again from the full interval.
        timer.Stop()
        timer.Enabled = False
        timer.Enabled = True
        timer.Start()
    End Sub

    Public Sub StopIdleTimer()
        Dim timer As Timer = _timeoutTimer
        If timer Is Nothing Then Exit Sub
        timer.Stop()
        timer.Enabled = False
    End Sub

    Protected Overridable Sub ProcessWebData(ldata As String)
    End Sub


End Class
