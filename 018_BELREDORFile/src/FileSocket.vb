Imports System.Net
Imports System.Net.Sockets
Imports BELREDOR.Client

''' <summary>
''' The client end of a relay's SOCKS5 file connection (the peer server's FileSocket is the other end):
''' it greets without authentication, asks to CONNECT to the transfer hash as a domain name, and then
''' carries the file's bytes. Sent is raised once each block is written, which paces the sender.
''' </summary>
Public Class FileSocket
    Inherits OMConnection

    Private _socket As Socket
    Private _hash As String
    Public Event Connected(ByVal s As FileSocket)
    Public Event Sent(ByVal sender As OMConnection, ByVal length As Integer)

    Public Sub Connect(ByVal server As String, ByVal port As Integer, ByVal hash As String, Optional ByVal useProxyServer As Boolean = False)
        _hash = hash
        _socket = New Socket(AddressFamily.InterNetworkV6, SocketType.Stream, ProtocolType.Tcp)
        _socket.SetSocketOption(SocketOptionLevel.IPv6, SocketOptionName.IPv6Only, False)
        Dim e As New SocketAsyncEventArgs With {.RemoteEndPoint = New DnsEndPoint(server, port)}
        AddHandler e.Completed, AddressOf OnConnected
        If Not _socket.ConnectAsync(e) Then OnConnected(_socket, e)
    End Sub

    Private Sub OnConnected(ByVal sender As Object, ByVal e As SocketAsyncEventArgs)
        Try
            If e.SocketError <> SocketError.Success Then Throw New SocketException(e.SocketError)
            Dim h As Byte() = Encoding.UTF8.GetBytes(_hash)
            _socket.Send(New Byte() {5, 1, 0})
            Dim reply(1) As Byte
            ReceiveAll(reply)
            If reply(0) <> 5 OrElse reply(1) <> 0 Then Throw New IOException("the relay refused the greeting")
            Dim request(6 + h.Length) As Byte
            request(0) = 5 : request(1) = 1 : request(3) = 3 : request(4) = CByte(h.Length)
            System.Buffer.BlockCopy(h, 0, request, 5, h.Length)
            _socket.Send(request)
            Dim answer(6 + h.Length) As Byte
            ReceiveAll(answer)
            If answer(1) <> 0 Then Throw New IOException("the relay refused the transfer")
            RaiseEvent Connected(Me)
            ReceiveBegin()
        Catch ex As Exception
            CloseConnection()
            RaiseEvent_ErrorConnection(EventArgs.Empty)
        End Try
    End Sub

    Private Sub ReceiveAll(ByVal b As Byte())
        Dim got As Integer
        While got < b.Length
            Dim n As Integer = _socket.Receive(b, got, b.Length - got, SocketFlags.None)
            If n = 0 Then Throw New IOException("the relay closed the connection")
            got += n
        End While
    End Sub

    Private Sub ReceiveBegin()
        Dim m As New Message(4096)
        _socket.BeginReceive(m.Buffer, 0, m.Buffer.Length, SocketFlags.None, AddressOf OnReceived, m)
    End Sub

    Private Sub OnReceived(ByVal ar As IAsyncResult)
        Dim n As Integer
        Try
            n = _socket.EndReceive(ar)
            If n > 0 Then
                Dim m As Message = CType(ar.AsyncState, Message)
                m.Length = n
                RaiseEvent_Received(m.Buffer)
                ReceiveBegin()
            End If
        Catch ex As Exception
            n = 0
        End Try
        If n = 0 Then
            CloseConnection()
            RaiseEvent_Disconnected(EventArgs.Empty)
        End If
    End Sub

    Public Overrides Sub Send(ByVal m As Message)
        Try
            _socket.BeginSend(m.Buffer, m.Offset, m.Remaining, SocketFlags.None, AddressOf OnSent, m)
        Catch ex As Exception
            CloseConnection()
            RaiseEvent_Disconnected(EventArgs.Empty)
        End Try
    End Sub

    Private Sub OnSent(ByVal ar As IAsyncResult)
        Try
            Dim n As Integer = _socket.EndSend(ar)
            Threading.ThreadPool.QueueUserWorkItem(Sub() RaiseEvent Sent(Me, n))
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub Send(ByVal s As String)
        Send(New Message(s))
    End Sub

    Public Overrides Sub Send(ByVal b As Byte())
        Send(New Message(b))
    End Sub

    Public Overrides Function RemoteEndPoint() As IPEndPoint
        Return TryCast(_socket?.RemoteEndPoint, IPEndPoint)
    End Function

    Public Overrides Function isConnected() As Boolean
        Return _socket IsNot Nothing AndAlso _socket.Connected
    End Function

    Public Overrides Sub CloseConnection()
        Authenticated = False
        Try
            If _socket Is Nothing Then Return
            _socket.Shutdown(SocketShutdown.Both)
            _socket.Close()
        Catch ex As Exception
        End Try
    End Sub
End Class
