' Server-side connection base. Built from 024 TOMConnection.vb (with the SessionId of 004 OMConnection.vb), the copies left out of the build.
Imports BELREDOR.ValvaTec
Imports System.Net
Imports System.Net.Sockets

Namespace OMSockets
Public MustInherit Class OMConnection

    Public Property SessionId As String

    ''' <summary>A new unique session id.</summary>
    Public Function CreateSessionId() As String
        Return Guid.NewGuid().ToString("N")
    End Function

    Public Event Received(ByVal sender As OMConnection, ByVal b As Byte())

    Public Event onSuccessAuthentication(ByVal sender As OMConnection, ByVal e As EventArgs)

    Public Event Disconnected(ByVal sender As OMConnection, ByVal e As EventArgs)
    Public Event ErrorConnection(ByVal sender As Object, ByVal e As EventArgs)

    Private _writeQueue As New Queue(Of Message)
    Private _authenticated As Boolean = False
    Private _anonymousConnectionId As Long

    Public Property AnonymousConnectionId() As Long
        Get
            Return _anonymousConnectionId
        End Get
        Set(ByVal value As Long)
            _anonymousConnectionId = value
        End Set
    End Property
    Public Property Authenticated() As Boolean
        Get
            Return _authenticated
        End Get
        Set(ByVal value As Boolean)
            _authenticated = value
            If _authenticated Then
                StopAnonymousTimer()
                RaiseEvent onSuccessAuthentication(Me, Nothing)
            End If
        End Set
    End Property

    Private _anonymousTimer As System.Timers.Timer
    Private _tag As String = String.Empty

    Public Property Tag() As String
        Get
            Return _tag
        End Get
        Set(ByVal value As String)
            _tag = value
        End Set
    End Property

    Public MustOverride Function RemoteEndPoint() As IPEndPoint

    Public MustOverride Function isConnected() As Boolean

    Public MustOverride Sub Send(ByVal s As String)
    Public MustOverride Sub Send(ByVal m As Message)
    Public MustOverride Sub Send(ByVal b As Byte())
    Public MustOverride Sub CloseConnection()

    Protected Sub RaiseEvent_Received(ByVal b As Byte())
        RaiseEvent Received(Me, b)
    End Sub

    Protected Sub RaiseEvent_ErrorConnection(ByVal e As EventArgs)
        RaiseEvent ErrorConnection(Me, e)
        Dispose()
    End Sub

    Protected Sub RaiseEvent_Disconnected(ByVal e As EventArgs)
        RaiseEvent Disconnected(Me, e)
        Dispose()
    End Sub

    Private Shared _lock As New Object()

    Public Function WriteQueueCount() As Integer
        SyncLock (_lock)
            Try
                Return _writeQueue.Count
            Catch ex As Exception
            End Try
        End SyncLock
    End Function

    Public Sub New()
        Try
            StopAnonymousTimer()
            _anonymousTimer = New System.Timers.Timer
            _anonymousTimer.Enabled = True
            _anonymousTimer.Interval = 300000 '' 5 minutes interval
            AddHandler _anonymousTimer.Elapsed, New Timers.ElapsedEventHandler(AddressOf AnonymousTimerElapsed)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>Gives a connection not yet signed in the full unauthenticated time again.</summary>
    Public Function ExtendTimeOut(Optional sendFreeToLs As Boolean = False) As Boolean
        If _anonymousTimer Is Nothing Then Return False
        _anonymousTimer.Stop()
        _anonymousTimer.Start()
        Return True
    End Function

    Private Sub StopAnonymousTimer()
        Try
            If _anonymousTimer IsNot Nothing Then
                _anonymousTimer.Stop()
                _anonymousTimer.Enabled = False
                _anonymousTimer = Nothing
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Protected Sub WriteQueueAdd(ByVal m As Message, Optional ByVal splitBufferSize As Int32 = 0)
        Try
            SyncLock (_lock)
                Try
                    _writeQueue.Enqueue(m)
                Catch ex As Exception
                End Try
            End SyncLock
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''pull item from queue and return it
    Protected Function WriteQueuePull() As Message
        SyncLock (_lock)
            Try
                If _writeQueue.Count > 0 Then
                    Return _writeQueue.Dequeue()
                Else
                    Return Nothing
                End If
            Catch ex As Exception
            End Try
        End SyncLock
        Return Nothing
    End Function

    Private Sub AnonymousTimerElapsed()
        Try
            StopAnonymousTimer()
            If _authenticated Then Exit Sub
            Try
                CloseConnection()
                Dispose()
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Dispose()
        _authenticated = False
        StopAnonymousTimer()
    End Sub

    Public Delegate Sub ProcessAnonymousDataDeligate(c As OMConnection, b() As Byte)

End Class
End Namespace
