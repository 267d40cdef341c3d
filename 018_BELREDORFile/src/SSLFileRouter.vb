Imports BELREDOR.Client

''' <summary>
''' Holds at most one OMConnection at a time and re-raises its events, passing Received and Sent on
''' only once the connection's Authenticated flag is set. Authentication is a handshake: on connect
''' the stored hash is sent, and the first data received before authentication completes it.
''' </summary>
Public Class SSLFileRouter
    Implements IFileRouter

    ''' <summary>
    ''' The single active connection; Nothing means none, which HasConnection reports and which lets
    ''' SetConnection adopt a new one.
    ''' </summary>
    Protected _cSocket As ClientSocket
    ''' <summary>
    ''' Sent to the peer as the first message once the socket reports Connected.
    ''' </summary>
    Private _hash As String
    ''' <summary>
    ''' When False, ProcessAnonymous upgrades the link with StartTLS after the handshake reply; the
    ''' same value is passed to ClientSocket.Connect.
    ''' </summary>
    Private _isFullSSL As Boolean
    Private _isAnonymousConnection As Boolean

    Public Sub New()

    End Sub

    Public Sub New(ByVal isFullSSL As Boolean)
        Me._isFullSSL = isFullSSL
    End Sub

    Public Sub InitializeSocket() Implements IFileRouter.InitializeSocket
        Try
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Sub CloseConnection() Implements IFileRouter.CloseConnection
        Try
            If _cSocket Is Nothing Then Return
            _cSocket.CloseConnection()
            RemoveHandlers()
            _cSocket = Nothing
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Sub ConnectToServerByReceiver(ByVal server As String, ByVal port As Integer, ByVal hash As String) Implements IFileRouter.ConnectToServerByReceiver
        Try
            ' Any existing socket is closed and unhooked first, so its events can no longer reach
            ' this router once it is replaced.
            If _cSocket IsNot Nothing Then CloseConnection()

            ' Stored before connecting because RaiseEvent_Connected reads it as soon as the socket
            ' reports the connection.
            Me._hash = hash

            _cSocket = New ClientSocket
            AddHandler _cSocket.Connected, AddressOf RaiseEvent_Connected
            ' Both Received_Anonymous and Received are hooked; Received on an unauthenticated
            ' socket also falls through to ProcessAnonymous, so either event completes the
            ' handshake.
            AddHandler _cSocket.Received_Anonymous, AddressOf Received_Anonymous
            AddHandler _cSocket.Received, AddressOf RaiseEvent_Received
            AddHandler _cSocket.Disconnected, AddressOf RaiseEvent_Disconnected
            AddHandler _cSocket.ErrorConnection, AddressOf RaiseEvent_ErrorConnection
            _cSocket.Connect(server, port, Nothing, _isFullSSL, False)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ConnectToServerBySender(ByVal server As String, ByVal port As Integer, ByVal hash As String) Implements IFileRouter.ConnectToServerBySender
        Try
            If _cSocket IsNot Nothing Then CloseConnection()

            Me._hash = hash

            _cSocket = New ClientSocket
            AddHandler _cSocket.Sent, AddressOf RaiseEvent_Sent
            AddHandler _cSocket.Connected, AddressOf RaiseEvent_Connected
            ' Received goes straight to Received_Anonymous, so on this path incoming data only
            ' drives the handshake and is never re-raised as Received.
            AddHandler _cSocket.Received, AddressOf Received_Anonymous
            AddHandler _cSocket.Disconnected, AddressOf RaiseEvent_Disconnected
            AddHandler _cSocket.ErrorConnection, AddressOf RaiseEvent_ErrorConnection

            ' The host comes from XMPPCON.StreamHost, falling back to ServerIP when that is
            ' Nothing or empty; the port is StreamPort.
            Dim svr As String = ModCommon.XMPPCON.StreamHost
            If String.IsNullOrEmpty(svr) Then
                svr = ModCommon.XMPPCON.ServerIP
            End If
            _cSocket.Connect(svr, CInt(ModCommon.XMPPCON.StreamPort), Nothing, _isFullSSL, False)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub Send(ByVal m As Message) Implements IFileRouter.Send
        _cSocket.Send(m)
    End Sub

    Public Sub SetConnection(ByVal c As OMConnection) Implements IFileRouter.SetConnection
        Try
            ' Only one connection is held; a second one offered while a socket exists is marked
            ' unauthenticated and not adopted.
            If _cSocket IsNot Nothing Then
                c.Authenticated = False
                Return
            End If
            _cSocket = c
            ' No Connected handler is attached here, so no hash is sent for an adopted connection;
            ' its first received data still reaches ProcessAnonymous through RaiseEvent_Received.
            AddHandler _cSocket.Received, AddressOf RaiseEvent_Received
            AddHandler _cSocket.Disconnected, AddressOf RaiseEvent_Disconnected
            AddHandler _cSocket.ErrorConnection, AddressOf RaiseEvent_ErrorConnection
            AddHandler _cSocket.Sent, AddressOf RaiseEvent_Sent
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Protected Sub RaiseEvent_Connected(ByVal s As OMConnection)
        s.Send(Me._hash)
    End Sub

    Protected Sub Received_Anonymous(ByVal s As OMConnection, ByVal b() As Byte)
        Try
            ' Exceptions are swallowed here; ProcessAnonymous already logs its own.
            ProcessAnonymous(b)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ProcessAnonymous(ByVal b() As Byte)
        Try
            ' Runs at most once per socket: once Authenticated is set, later calls return at once.
            ' The payload b is not inspected.
            If _cSocket Is Nothing OrElse _cSocket.Authenticated Then Return
            If Not Me._isFullSSL Then
                _cSocket.StartTLS()
            End If
            ' Set before raising Connected so listeners see an authenticated socket and later
            ' Received and Sent events pass their gates.
            _cSocket.Authenticated = True
            RaiseEvent Connected(_cSocket)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Protected Sub RaiseEvent_Received(ByVal s As OMConnection, ByVal b() As Byte)
        ' For example, the peer's first reply arrives while Authenticated is False and completes
        ' the handshake; every later packet is raised as Received.
        If s.Authenticated Then
            RaiseEvent Received(s, b)
        Else
            ProcessAnonymous(b)
        End If
    End Sub


    Protected Sub RaiseEvent_Sent(ByVal s As OMConnection, ByVal length As Integer)
        ' Sends made before authentication, such as the hash, are not reported to listeners.
        If s.Authenticated Then RaiseEvent Sent(s, length)
    End Sub

    Protected Sub RaiseEvent_ReceivedActSent(ByVal s As OMConnection, ByVal b() As Byte)
        RaiseEvent Sent(s, 0)
    End Sub

    Protected Sub RaiseEvent_ErrorConnection(ByVal s As Object, ByVal e As EventArgs)
        RaiseEvent ErrorConnection(s, e)
    End Sub

    Protected Sub RaiseEvent_Disconnected(ByVal s As Object, ByVal e As EventArgs)
        RaiseEvent Disconnected(s, e)
    End Sub

    Public Function HasConnection() As Boolean Implements IFileRouter.HasConnection
        ' True from the moment a socket is assigned, even before the handshake completes.
        Return _cSocket IsNot Nothing
    End Function

    Public Sub Dispose() Implements IFileRouter.Dispose
        ' Dispose only closes the connection; a later connect call creates a fresh socket.
        Me.CloseConnection()
    End Sub

    Private Sub RemoveHandlers()
        Try
            If _cSocket Is Nothing Then Return
            ' Removes every handler that either connect method or SetConnection may have added,
            ' including the Received-to-Received_Anonymous binding; removing a handler that was
            ' never attached has no effect.
            RemoveHandler _cSocket.Connected, AddressOf RaiseEvent_Connected
            RemoveHandler _cSocket.Received_Anonymous, AddressOf Received_Anonymous

            RemoveHandler _cSocket.Received, AddressOf RaiseEvent_Received
            RemoveHandler _cSocket.Received, AddressOf Received_Anonymous
            RemoveHandler _cSocket.Sent, AddressOf RaiseEvent_Sent
            RemoveHandler _cSocket.Disconnected, AddressOf RaiseEvent_Disconnected
            RemoveHandler _cSocket.ErrorConnection, AddressOf RaiseEvent_ErrorConnection
        Catch

        End Try
    End Sub

    Public Event Connected(ByVal s As Object) Implements IFileRouter.Connected
    Public Event Disconnected(ByVal sender As OMConnection, ByVal e As System.EventArgs) Implements IFileRouter.Disconnected
    Public Event ErrorConnection(ByVal sender As Object, ByVal e As System.EventArgs) Implements IFileRouter.ErrorConnection
    Public Event Received(ByVal sender As OMConnection, ByVal b() As Byte) Implements IFileRouter.Received
    Public Event Sent(ByVal sender As OMConnection, ByVal length As Integer) Implements IFileRouter.Sent
End Class
