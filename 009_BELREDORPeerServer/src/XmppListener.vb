' Accepts TCP clients on one endpoint and hands each accepted connection to AnonymousConnections,
' wrapped with the anonymous-data delegate given to StartListen. StartListen binds a dual-stack
' socket and posts the first asynchronous accept. Each accept callback then posts the next one, so
' a single accept is normally pending at a time. EndListen sets _selfStop before closing the
' socket. The callback that the close wakes up then sees the flag and stops the chain without
' logging. The retry counter _beginAcceptCnt is Shared, so it counts failures across every
' listener instance.
Imports System.Net
Imports System.Net.Sockets

Friend Class XmppListener
    Inherits Listener
    Private _socket As Socket
    Private _p As OMConnection.ProcessAnonymousDataDeligate
    Private _forWeb As Boolean = False
    Private _errMsg As String = "An existing connection was forcibly closed by the remote host"
    Private _ipEndPt As IPEndPoint
    Private _isSSL As Boolean
    Private _selfStop As Boolean
    Private Shared _beginAcceptCnt As Short

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Any existing socket is closed first, so calling this again rebinds the port. Errors here
    ''' are logged, and the socket created by this call is closed.
    ''' </summary>
    Public Overrides Sub StartListen(ByVal ipEndPt As IPEndPoint, ByVal processAnonymousData As OMConnection.ProcessAnonymousDataDeligate)
        Try
            _ipEndPt = ipEndPt
            _p = processAnonymousData
            If _socket IsNot Nothing Then
                _socket.Close()
                _socket = Nothing
            End If
            ' An IPv6 socket with IPv6Only turned off also accepts IPv4 clients, which arrive as
            ' IPv4-mapped addresses. The backlog of 50 caps the number of queued connections that
            ' have not been accepted yet.
            _socket = New System.Net.Sockets.Socket(AddressFamily.InterNetworkV6, SocketType.Stream, ProtocolType.Tcp)
            _socket.SetSocketOption(SocketOptionLevel.IPv6, SocketOptionName.IPv6Only, False)
            _socket.Bind(ipEndPt)
            _socket.Listen(50)
            _socket.BeginAccept(New AsyncCallback(AddressOf WinSocketClientConnect), _socket)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData("*** Error on StartListen: " + ex.Message)
            If _socket IsNot Nothing Then
                _socket.Close()
                _socket = Nothing
            End If
        End Try
    End Sub

    Private Sub WinSocketClientConnect(ByVal ar As IAsyncResult)
        Dim s As String = String.Empty
        Try
            ' XmppSocket is built from the accepted socket and the same delegate that StartListen
            ' stored in _p.
            Dim conn As XmppSocket = New XmppSocket(_socket.EndAccept(ar), _p)
            ' The next accept is posted before this client is registered. That way a failure in
            ' AnonymousConnections.Add cannot stop the listener from accepting.
            _socket.BeginAccept(New AsyncCallback(AddressOf WinSocketClientConnect), _socket)
            ' Add has its own catch, so its failure never reaches the outer handler. The outer
            ' handler would otherwise post a second accept on top of the one already pending.
            Try
                AnonymousConnections.Add(conn)
            Catch ex2 As Exception
                BELREDOR.Common.Func.LogData("*** Error on AnonymousConnections Add: " + ex2.Message)
            End Try
            _beginAcceptCnt = 0
        Catch ex As Exception
            ' EndListen's close makes the pending EndAccept throw, or dereference a Nothing
            ' _socket. The flag is consumed here so a later StartListen runs normally.
            If _selfStop Then
                _selfStop = False
                Return
            Else
                ' The count rises once per failed accept in a row and is reset to 0 by the next
                ' successful accept.
                _beginAcceptCnt = CShort(_beginAcceptCnt + 1)
                s = String.Format("Port: {0}, Count: {1}, Error:{2}", _ipEndPt.Port, _beginAcceptCnt, ex.Message)
                If ex.InnerException IsNot Nothing Then
                    s += vbCrLf + ex.InnerException.ToString()
                End If
                If ex.StackTrace IsNot Nothing Then
                    s += vbCrLf + ex.StackTrace.ToString()
                End If
                BELREDOR.Common.Func.LogData("*** Error on WinSocketClientConnect: " + s)
                Try
                    ' An accept is posted again even after a failure. Without it, no further
                    ' clients would be accepted.
                    _socket.BeginAccept(New AsyncCallback(AddressOf WinSocketClientConnect), _socket)
                Catch ex3 As Exception
                    BELREDOR.Common.Func.LogData("*** Error on WinSocketClientConnect BeginAccept: " + ex3.Message)
                End Try
            End If
        End Try
    End Sub

    Private Sub WinSocketSSLClientConnect(ByVal ar As IAsyncResult)
        Dim s As String = String.Empty
        Dim netStream As System.IO.Stream = Nothing
        Try

            Dim clientSocket As Socket = _socket.EndAccept(ar)
            ' In this callback the next accept is chained back to WinSocketSSLClientConnect
            ' itself, not the plain callback.
            _socket.BeginAccept(New AsyncCallback(AddressOf WinSocketSSLClientConnect), _socket)

            ' Passing True makes the stream own clientSocket, so closing the stream also closes
            ' the client socket.
            netStream = New NetworkStream(clientSocket, True)
            Dim conn As XmppSSLSocket = New XmppSSLSocket(netStream, _p, clientSocket.RemoteEndPoint)
            Try
                AnonymousConnections.Add(conn)
            Catch ex2 As Exception
                BELREDOR.Common.Func.LogData("*** Error on AnonymousConnections Add: " + ex2.Message)
            End Try
            _beginAcceptCnt = 0
        Catch ex As Exception
            If _selfStop Then
                _selfStop = False
                Return
            Else
                ' Unlike the plain callback, this failure path closes the half-built stream and
                ' logs, but it posts no new accept.
                _beginAcceptCnt = CShort(_beginAcceptCnt + 1)
                Try
                    If netStream IsNot Nothing Then
                        netStream.Close()
                        netStream.Dispose()
                        netStream = Nothing
                    End If
                Catch ex2 As Exception

                End Try
                s = String.Format("Port: {0}, Count: {1}, Error:{2}", _ipEndPt.Port, _beginAcceptCnt, ex.Message)
                If ex.InnerException IsNot Nothing Then
                    s += vbCrLf + ex.InnerException.ToString()
                End If
                If ex.StackTrace IsNot Nothing Then
                    s += vbCrLf + ex.StackTrace.ToString()
                End If
                BELREDOR.Common.Func.LogData("*** Error on WinSocketSSLClientConnect: " + s)
            End If
        End Try
    End Sub

    Public Overrides Sub EndListen()
        Try
            ' The flag is set before Close so the accept callback that the close triggers already
            ' sees it.
            _selfStop = True
            If _socket IsNot Nothing Then
                _socket.Close()
                _socket.Dispose()
                _socket = Nothing
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData("*** Error on EndListen: " + ex.Message)
        End Try
    End Sub

End Class
