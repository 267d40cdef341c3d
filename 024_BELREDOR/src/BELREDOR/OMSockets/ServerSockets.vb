Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates

Namespace BELREDOR.OMSockets

    ''' <summary>
    ''' The server's XMPP listener: one dual-mode IPv6 socket; each client becomes an anonymous XmppSocket (or
    ''' XmppSSLSocket when isSSL; with isFullSSL TLS starts at once with the certificate, else on the client's
    ''' starttls) whose first data goes to processAnonymousData. validate may refuse a remote address; reset runs
    ''' after five accepts in a row fail.
    ''' </summary>
    Public Class XmppListener
        Inherits Listener

        Protected _socket As Socket
        Protected _ipEndPt As IPEndPoint
        Protected _p As OMConnection.ProcessAnonymousDataDeligate
        Protected _validate As ValidateDeligate
        Protected _reset As ResetDeligate
        Protected _isSSL, _isFullSSL, _selfStop As Boolean
        Protected _tls As SslProtocols
        Protected _certificate As X509Certificate2
        Private _acceptErrors As Short

        Public Overrides Sub StartListen(ipEndPt As IPEndPoint, processAnonymousData As OMConnection.ProcessAnonymousDataDeligate)
            StartListen(ipEndPt, processAnonymousData, Nothing, False, False, Nothing, SslProtocols.Default, Nothing, False)
        End Sub

        Public Overrides Sub StartListen(ipEndPt As IPEndPoint, processAnonymousData As OMConnection.ProcessAnonymousDataDeligate, validate As ValidateDeligate, forWeb As Boolean, isSSL As Boolean,
                                         reset As ResetDeligate, tls As SslProtocols, certificate As X509Certificate2, isFullSSL As Boolean)
            _ipEndPt = ipEndPt : _p = processAnonymousData : _validate = validate : _reset = reset
            _isSSL = isSSL : _tls = tls : _certificate = certificate : _isFullSSL = isFullSSL
            If _socket IsNot Nothing Then _socket.Close()
            _socket = New Socket(AddressFamily.InterNetworkV6, SocketType.Stream, ProtocolType.Tcp)
            _socket.SetSocketOption(SocketOptionLevel.IPv6, SocketOptionName.IPv6Only, False)
            If ipEndPt.AddressFamily = AddressFamily.InterNetwork Then ipEndPt = New IPEndPoint(ipEndPt.Address.MapToIPv6(), ipEndPt.Port)
            _socket.Bind(ipEndPt)
            _socket.Listen(50)
            _socket.BeginAccept(AddressOf ClientConnect, _socket)
        End Sub

        Private Sub ClientConnect(ar As IAsyncResult)
            Dim listenSocket = CType(ar.AsyncState, Socket)
            Try
                Dim client As Socket = listenSocket.EndAccept(ar)
                listenSocket.BeginAccept(AddressOf ClientConnect, listenSocket)
                _acceptErrors = 0
                If _validate IsNot Nothing AndAlso Not _validate(client.RemoteEndPoint) Then
                    client.Close()
                    Return
                End If
                Dim conn = CreateConnection(client)
                If conn Is Nothing Then Return
                AnonymousConnections.Add(conn)
                conn.Start()
            Catch ex As Exception
                If _selfStop Then Return
                _acceptErrors += 1S
                Global.BELREDOR.ValvaTec.Func.AppendFile(String.Format("*** Error on ClientConnect: Port: {0}, Count: {1}", _ipEndPt.Port, _acceptErrors), ex)
                If _acceptErrors >= 5 AndAlso _reset IsNot Nothing Then
                    _reset()
                ElseIf _socket Is listenSocket Then
                    listenSocket.BeginAccept(AddressOf ClientConnect, listenSocket)
                End If
            End Try
        End Sub

        Protected Overridable Function CreateConnection(client As Socket) As XmppSocket
            Dim stream As New NetworkStream(client, True)
            If _isSSL Then Return New XmppSSLSocket(stream, _p, client.RemoteEndPoint, _tls, If(_isFullSSL, _certificate, Nothing))
            Return New XmppSocket(stream, _p, client.RemoteEndPoint)
        End Function

        Public Overrides Sub EndListen()
            _selfStop = True
            If _socket IsNot Nothing Then _socket.Close()
            _socket = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' The switching server's listener: plain clients become FileSockets (an application server's sign-in or a
    ''' SOCKS5 bytestream); TLS clients become 022's WinSSLSocket.
    ''' </summary>
    Public Class FileListener
        Inherits XmppListener

        Private _sslSockets As New List(Of WinSSLSocket)

        Protected Overrides Function CreateConnection(client As Socket) As XmppSocket
            If Not _isSSL Then Return New FileSocket(New NetworkStream(client, True), _p, client.RemoteEndPoint)
            ' WinSSLSocket starts reading (and, full TLS, its handshake) in its constructor.
            Dim ssl As New WinSSLSocket(New NetworkStream(client, True), _p, client.RemoteEndPoint, _tls, _certificate, _isFullSSL)
            AnonymousConnections.Add(ssl)
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' A server-side client connection with its own session id: data goes to the anonymous handler until the
    ''' connection is signed in, then into the XML stream parser.
    ''' </summary>
    Public Class XmppSocket
        Inherits XmppConnection

        Protected _stream As IO.Stream
        Protected _p As OMConnection.ProcessAnonymousDataDeligate
        Private ReadOnly _remoteEndPoint As EndPoint

        Public Sub New(stream As IO.Stream, processAnonymousData As OMConnection.ProcessAnonymousDataDeligate, remoteEndPoint As EndPoint)
            _stream = stream
            _p = processAnonymousData
            _remoteEndPoint = remoteEndPoint
            SessionId = CreateSessionId()
        End Sub

        Public Overridable Sub Start()
            ReceiveBegin()
        End Sub

        Protected Sub ReceiveBegin()
            Try
                Dim s = _stream
                Dim m As New BELREDOR.ValvaTec.Message(4096)
                s.BeginRead(m.Buffer, 0, m.Buffer.Length, Sub(ar) ReceiveCallBack(s, ar, m), Nothing)
            Catch ex As Exception
                CloseConnection()
                RaiseEvent_Disconnected(Nothing)
            End Try
        End Sub

        Private Sub ReceiveCallBack(s As IO.Stream, ar As IAsyncResult, m As BELREDOR.ValvaTec.Message)
            Dim size As Integer = 0
            Try
                size = s.EndRead(ar)
                If size > 0 Then
                    m.Length = size
                    OnData(m.Buffer)
                    If s Is _stream Then ReceiveBegin()
                End If
            Catch ex As Exception
                size = 0
            End Try
            If size = 0 AndAlso s Is _stream Then
                CloseConnection()
                RaiseEvent_Disconnected(Nothing)
            End If
        End Sub

        Protected Overridable Sub OnData(b As Byte())
            If Authenticated Then
                PushStreamData(b)
            Else
                _p.Invoke(Me, b)
            End If
        End Sub

        Public Overrides Function RemoteEndPoint() As IPEndPoint
            Return TryCast(_remoteEndPoint, IPEndPoint)
        End Function

        Public Overrides Function isConnected() As Boolean
            Return _stream IsNot Nothing AndAlso _stream.CanRead
        End Function

        Public Overrides Sub CloseConnection()
            Try
                ClearStreamParser()
                If Not Authenticated Then AnonymousConnections.Remove(AnonymousConnectionId)
                Authenticated = False
                If _stream IsNot Nothing Then _stream.Close()
                _stream = Nothing
            Catch
            End Try
        End Sub

        Public Overrides Sub Send(s As String)
            Send(New BELREDOR.ValvaTec.Message(s))
        End Sub

        Public Overrides Sub Send(b As Byte())
            Send(New BELREDOR.ValvaTec.Message(b))
        End Sub

        Public Overrides Sub Send(m As BELREDOR.Packet.protocol.Element)
            Send(m.ToString())
        End Sub

        ''' <summary>Writes in order: the lock keeps each message's bytes together.</summary>
        Public Overrides Sub Send(m As BELREDOR.ValvaTec.Message)
            Try
                SyncLock Me
                    If _stream Is Nothing Then Return
                    _stream.Write(m.Buffer, m.Offset, m.Remaining)
                    _stream.Flush()
                End SyncLock
            Catch ex As Exception
                CloseConnection()
                RaiseEvent_Disconnected(Nothing)
            End Try
        End Sub
    End Class

    ''' <summary>A client connection that can carry TLS: at once with a certificate (full TLS), else after starttls.</summary>
    Public Class XmppSSLSocket
        Inherits XmppSocket

        Private ReadOnly _tls As SslProtocols
        Private ReadOnly _certificate As X509Certificate2

        Public Sub New(stream As IO.Stream, processAnonymousData As OMConnection.ProcessAnonymousDataDeligate, remoteEndPoint As EndPoint, tls As SslProtocols, certificate As X509Certificate2)
            MyBase.New(stream, processAnonymousData, remoteEndPoint)
            SslSupport = True
            _tls = tls
            _certificate = certificate
        End Sub

        Public Overrides Sub Start()
            If _certificate IsNot Nothing Then StartTLS(_certificate) Else ReceiveBegin()
        End Sub

        Public Sub StartTLS(certificate As X509Certificate2)
            Try
                SyncLock Me
                    _stream.Flush()
                    Dim ssl As New System.Net.Security.SslStream(_stream)
                    _stream = ssl
                    ssl.AuthenticateAsServer(certificate, False, If(_tls = SslProtocols.None, SslProtocols.Default, _tls), False)
                End SyncLock
                ResetStreamParser()
                ReceiveBegin()
            Catch ex As Exception
                Global.BELREDOR.ValvaTec.Func.AppendFile("XmppSSLSocket-StartTLS", ex)
                CloseConnection()
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' A switching-server connection: an application server signs in with its key (flag byte first); a client
    ''' of a file transfer speaks SOCKS5 (no authentication) and names the transfer's hash as the host to reach.
    ''' Signed-in data is raised as Received.
    ''' </summary>
    Public Class FileSocket
        Inherits XmppSocket

        Private _socksRequest As Boolean

        Public Sub New(stream As IO.Stream, processAnonymousData As OMConnection.ProcessAnonymousDataDeligate, remoteEndPoint As EndPoint)
            MyBase.New(stream, processAnonymousData, remoteEndPoint)
        End Sub

        Protected Overrides Sub OnData(b As Byte())
            If Authenticated Then
                RaiseEvent_Received(b)
            ElseIf b.Length >= 2 AndAlso b(0) = 5 AndAlso Not _socksRequest Then
                _socksRequest = True
                Send(New Byte() {5, If(b.Skip(2).Take(b(1)).Contains(CByte(0)), CByte(0), CByte(&HFF))})
            ElseIf _socksRequest AndAlso b.Length >= 5 AndAlso b(0) = 5 AndAlso b(1) = 1 AndAlso b(3) = 3 Then
                Dim hash As String = Global.BELREDOR.ValvaTec.Func.BytesToString(b, 5, b(4))
                Send(New Byte() {5, 0, 0, 3, b(4)}.Concat(b.Skip(5).Take(b(4))).Concat({CByte(0), CByte(0)}).ToArray())
                Authenticated = True
                _p.Invoke(Me, Global.BELREDOR.ValvaTec.Func.StringToBytes(hash))
            Else
                _p.Invoke(Me, b)
            End If
        End Sub
    End Class
End Namespace
