Imports System.Net.Sockets

''' <summary>
''' The server's XMPP connection to another server (contact, switching, log or remote application server):
''' the connection answers the login in bytes (Received_Anonymous), then carries an XML stream pushed into
''' its parser. Socks5Connect goes through the SOCKS5 proxy LSConfigure names when UseProxy is set.
''' </summary>
Public Class XmppClientSocket
    Inherits XmppConnection

    Private _cSocket As Socket
    Public Event Connected(ByVal s As XmppClientSocket)
    Public Event Received_Anonymous(ByVal sender As XmppConnection, ByVal b As Byte())

    Public Function Connect(ByVal server As String, ByVal port As Integer, Optional ByVal clientproxy As Object = Nothing) As Boolean
        Try
            _cSocket = New Socket(AddressFamily.InterNetworkV6, SocketType.Stream, ProtocolType.Tcp)
            _cSocket.SetSocketOption(SocketOptionLevel.IPv6, SocketOptionName.IPv6Only, False)
            Dim e As New SocketAsyncEventArgs With {.RemoteEndPoint = New Net.DnsEndPoint(server, port)}
            AddHandler e.Completed, AddressOf ConnectCompleted
            If Not _cSocket.ConnectAsync(e) Then ConnectCompleted(_cSocket, e)
            Return True
        Catch ex As Exception
            Func.AppendFile(ex)
            Return False
        End Try
    End Function

    Public Function Socks5Connect(ByVal server As String, ByVal port As Integer, Optional ByVal clientproxy As Object = Nothing) As Boolean
        If Not LSConfigure.UseProxy Then Return Connect(server, port, clientproxy)
        Try
            _cSocket = New Socket(AddressFamily.InterNetworkV6, SocketType.Stream, ProtocolType.Tcp)
            _cSocket.SetSocketOption(SocketOptionLevel.IPv6, SocketOptionName.IPv6Only, False)
            _cSocket.Connect(LSConfigure.ProxyServer, LSConfigure.ProxyPort)
            Dim useAuth As Boolean = Not String.IsNullOrEmpty(LSConfigure.ProxyUname)
            Dim reply(1) As Byte
            _cSocket.Send(If(useAuth, New Byte() {5, 1, 2}, New Byte() {5, 1, 0}))
            _cSocket.Receive(reply)
            If reply(1) = 2 Then
                Dim u = Text.Encoding.UTF8.GetBytes(LSConfigure.ProxyUname), p = Text.Encoding.UTF8.GetBytes(LSConfigure.ProxyPwd)
                _cSocket.Send(New Byte() {1, CByte(u.Length)}.Concat(u).Concat({CByte(p.Length)}).Concat(p).ToArray())
                _cSocket.Receive(reply)
                If reply(1) <> 0 Then Throw New SocketException(CInt(SocketError.AccessDenied))
            ElseIf reply(1) <> 0 Then
                Throw New SocketException(CInt(SocketError.AccessDenied))
            End If
            Dim host = Text.Encoding.ASCII.GetBytes(server)
            _cSocket.Send(New Byte() {5, 1, 0, 3, CByte(host.Length)}.Concat(host).Concat({CByte(port >> 8), CByte(port And 255)}).ToArray())
            Dim answer(255) As Byte
            _cSocket.Receive(answer)
            If answer(1) <> 0 Then Throw New SocketException(CInt(SocketError.ConnectionRefused))
            ReceiveBegin()
            RaiseEvent Connected(Me)
            Return True
        Catch ex As Exception
            RaiseEvent_ErrorConnection(New SocketAsyncEventArgs With {.SocketError = SocketError.ConnectionRefused})
            Return False
        End Try
    End Function

    Private Sub ConnectCompleted(ByVal sender As Object, ByVal e As SocketAsyncEventArgs)
        RemoveHandler e.Completed, AddressOf ConnectCompleted
        If e.SocketError = SocketError.Success Then
            ReceiveBegin()
            RaiseEvent Connected(Me)
        Else
            RaiseEvent_ErrorConnection(e)
        End If
    End Sub

    Private Sub ReceiveBegin()
        Try
            Dim m As New BELREDOR.ValvaTec.Message(1024)
            _cSocket.BeginReceive(m.Buffer, 0, m.Buffer.Length, SocketFlags.None, AddressOf ReceiveCallBack, m)
        Catch ex As Exception
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End Try
    End Sub

    Private Sub ReceiveCallBack(ByVal asyn As IAsyncResult)
        Dim size As Integer = 0
        Try
            Dim m As BELREDOR.ValvaTec.Message = CType(asyn.AsyncState, BELREDOR.ValvaTec.Message)
            If _cSocket IsNot Nothing Then size = _cSocket.EndReceive(asyn)
            If size > 0 Then
                m.Length = size
                If Authenticated Then
                    PushStreamData(m.Buffer)
                Else
                    RaiseEvent Received_Anonymous(Me, m.Buffer)
                End If
                ReceiveBegin()
            End If
        Catch ex As Exception
            size = 0
        End Try
        If size = 0 Then
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End If
    End Sub

    Public Overrides Function RemoteEndPoint() As Net.IPEndPoint
        Try
            Return CType(_cSocket.RemoteEndPoint, Net.IPEndPoint)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Overrides Function isConnected() As Boolean
        Return _cSocket IsNot Nothing AndAlso _cSocket.Connected
    End Function

    Public Overrides Sub CloseConnection()
        Authenticated = False
        Try
            ClearStreamParser()
            If _cSocket IsNot Nothing Then _cSocket.Close()
        Catch
        End Try
    End Sub

    Public Overrides Sub Send(ByVal s As String)
        Send(New BELREDOR.ValvaTec.Message(s))
    End Sub

    Public Overrides Sub Send(ByVal b As Byte())
        Send(New BELREDOR.ValvaTec.Message(b))
    End Sub

    Public Overrides Sub Send(ByVal m As BELREDOR.Packet.protocol.Element)
        Send(m.ToString())
    End Sub

    ''' <summary>Sends in order: the socket lock keeps one message's bytes together.</summary>
    Public Overrides Sub Send(ByVal m As BELREDOR.ValvaTec.Message)
        Try
            If _cSocket Is Nothing OrElse Not _cSocket.Connected Then Return
            SyncLock _cSocket
                _cSocket.Send(m.Buffer, m.Offset, m.Remaining, SocketFlags.None)
            End SyncLock
        Catch ex As Exception
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End Try
    End Sub
End Class
