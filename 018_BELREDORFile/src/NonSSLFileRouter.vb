Imports BELREDOR.Client

''' <summary>
''' The plain router: one SOCKS5 FileSocket to the relay (or a connection handed over by SetConnection),
''' its events passed on as IFileRouter events. 028 keeps its own copy over its connection.
''' </summary>
Public Class NonSSLFileRouter
    Implements IFileRouter

    Private _socket As OMConnection

    Public Sub InitializeSocket() Implements IFileRouter.InitializeSocket
    End Sub

    Public Sub ConnectToServerByReceiver(ByVal server As String, ByVal port As Integer, ByVal hash As String) Implements IFileRouter.ConnectToServerByReceiver
        If _socket IsNot Nothing Then CloseConnection()
        Dim fs As New FileSocket
        _socket = fs
        AddHandler fs.Connected, AddressOf RaiseEvent_Connected
        AddHandler fs.Received, AddressOf RaiseEvent_Received
        AddHandler fs.Disconnected, AddressOf RaiseEvent_Disconnected
        AddHandler fs.ErrorConnection, AddressOf RaiseEvent_ErrorConnection
        fs.Connect(server, port, hash, False)
    End Sub

    ''' <summary>As the SSL router: the relay is the connection's stream host, else its server, on StreamPort.</summary>
    Public Sub ConnectToServerBySender(ByVal server As String, ByVal port As Integer, ByVal hash As String) Implements IFileRouter.ConnectToServerBySender
        If _socket IsNot Nothing Then CloseConnection()
        Dim fs As New FileSocket
        _socket = fs
        AddHandler fs.Sent, AddressOf RaiseEvent_Sent
        AddHandler fs.Connected, AddressOf RaiseEvent_Connected
        AddHandler fs.Disconnected, AddressOf RaiseEvent_Disconnected
        AddHandler fs.ErrorConnection, AddressOf RaiseEvent_ErrorConnection
        Dim svr As String = XMPPCON.StreamHost
        If String.IsNullOrEmpty(svr) Then svr = XMPPCON.ServerIP
        fs.Connect(svr, CInt(XMPPCON.StreamPort), hash, False)
    End Sub

    Public Sub SetConnection(ByVal c As OMConnection) Implements IFileRouter.SetConnection
        If _socket IsNot Nothing Then
            c.Authenticated = False
            Return
        End If
        _socket = c
        AddHandler c.Received, AddressOf RaiseEvent_Received
        AddHandler c.Disconnected, AddressOf RaiseEvent_Disconnected
        AddHandler c.ErrorConnection, AddressOf RaiseEvent_ErrorConnection
        Dim fs = TryCast(c, FileSocket)
        If fs IsNot Nothing Then AddHandler fs.Sent, AddressOf RaiseEvent_Sent
    End Sub

    Public Sub Send(ByVal m As Message) Implements IFileRouter.Send
        _socket.Send(m)
    End Sub

    Public Sub CloseConnection() Implements IFileRouter.CloseConnection
        If _socket Is Nothing Then Return
        _socket.CloseConnection()
        _socket = Nothing
    End Sub

    Public Function HasConnection() As Boolean Implements IFileRouter.HasConnection
        Return _socket IsNot Nothing
    End Function

    Public Sub Dispose() Implements IFileRouter.Dispose
    End Sub

    Private Sub RaiseEvent_Connected(ByVal s As OMConnection)
        RaiseEvent Connected(s)
    End Sub

    Private Sub RaiseEvent_Received(ByVal s As OMConnection, ByVal b As Byte())
        RaiseEvent Received(s, b)
    End Sub

    Private Sub RaiseEvent_Sent(ByVal s As OMConnection, ByVal length As Integer)
        RaiseEvent Sent(s, length)
    End Sub

    Private Sub RaiseEvent_Disconnected(ByVal s As Object, ByVal e As EventArgs)
        RaiseEvent Disconnected(s, e)
    End Sub

    Private Sub RaiseEvent_ErrorConnection(ByVal s As Object, ByVal e As EventArgs)
        RaiseEvent ErrorConnection(s, e)
    End Sub

    Public Event Connected(ByVal s As Object) Implements IFileRouter.Connected
    Public Event Disconnected(ByVal sender As OMConnection, ByVal e As EventArgs) Implements IFileRouter.Disconnected
    Public Event ErrorConnection(ByVal sender As Object, ByVal e As EventArgs) Implements IFileRouter.ErrorConnection
    Public Event Received(ByVal sender As OMConnection, ByVal b As Byte()) Implements IFileRouter.Received
    Public Event Sent(ByVal sender As OMConnection, ByVal length As Integer) Implements IFileRouter.Sent
End Class
