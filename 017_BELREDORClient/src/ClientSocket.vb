' The client's TLS-capable socket. Built from 024 TClientSocket.vb (that copy serves 024's TXMPPClient); WinClientSocket is its simpler sibling without TLS.
Imports System.Net.Sockets
Imports System.Net

Public Class ClientSocket
    Inherits OMConnection
    Protected _stream As IO.Stream
    Private _cSocket As Socket ''client socket. important it stays.
    Private _useProxyServer As Boolean
    Private _sending As Boolean
    Private _sendLock As New Object
    Private _connectionReadError As String = "Unable to read data from the transport connection: An existing connection was forcibly closed by the remote host."
    Private _connectionWriteError As String = "Unable to write data to the transport connection: An existing connection was forcibly closed by the remote host."
    Public Event Connected(ByVal s As ClientSocket)
    Public Event Received_Anonymous(ByVal sender As OMConnection, ByVal b As Byte())
    Public Event Sent(ByVal sender As OMConnection, ByVal length As Integer)

    Private Shared _lock As New Object()

    Public Function Connect(ByVal server As String, ByVal port As Integer, Optional ByVal clientproxy As Object = Nothing, Optional ByVal useProxyServer As Boolean = False, Optional ByVal useFileServer As Boolean = False) As Boolean
        _cSocket = New Socket(System.Net.Sockets.AddressFamily.InterNetworkV6, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
        _cSocket.SetSocketOption(SocketOptionLevel.IPv6, SocketOptionName.IPv6Only, False)
        Dim cEventArgs As New SocketAsyncEventArgs

        _useProxyServer = useProxyServer

        cEventArgs.RemoteEndPoint = New System.Net.DnsEndPoint(server, port)
        AddHandler cEventArgs.Completed, AddressOf connectEventArgs_Completed
        If Not _cSocket.ConnectAsync(cEventArgs) Then connectEventArgs_Completed(_cSocket, cEventArgs)

        Return True
    End Function
    Public Shared Function ValidateCert(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ValidateCert = True
    End Function
    Private Sub connectEventArgs_Completed(ByVal sender As Object, ByVal e As SocketAsyncEventArgs)
        Try
            If e.SocketError = Nothing Then
                RemoveHandler e.Completed, AddressOf connectEventArgs_Completed
                _stream = New NetworkStream(_cSocket, True)
                ReceiveBegin()
                RaiseEvent Connected(Me)
            Else
                RaiseEvent_ErrorConnection(e)
            End If
        Catch ex As Exception
            RaiseEvent_ErrorConnection(e)
        End Try
    End Sub
    Public Sub [StartTLS]()
        _stream.Flush()
        _stream = New System.Net.Security.SslStream(_stream, False, New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateCert))
        CType(_stream, System.Net.Security.SslStream).AuthenticateAsClient("Link Server Service for Outlook Messenger")
    End Sub
    Private Sub connectEventArgs_Error(ByVal sender As Object, ByVal e As SocketAsyncEventArgs)
        RaiseEvent_ErrorConnection(e)
    End Sub

    Private Sub ReceiveBegin()
        Dim m As New Message(1024)
        _stream.BeginRead(m.Buffer, 0, m.Buffer.Length, AddressOf ReceiveCallBack, m)
    End Sub

    Private Sub ReceiveCallBack(ByVal asyn As IAsyncResult)
        ''close connection if count = 0.
        Dim read As Integer = 0

        Try
            Dim m As Message = CType(asyn.AsyncState, Message)

            If _stream IsNot Nothing Then
                read = _stream.EndRead(asyn)
                If read > 0 Then
                    m.Length = read

                    '' Only starts processing a single message here b/c it's recursive.
                    ReceiveCallBackProcessing(m)
                    ReceiveBegin()
                End If
            End If
        Catch Ex As Exception
            If Ex.GetType Is GetType(System.Net.Sockets.SocketException) Then
                read = 0
            End If

            If read > 0 AndAlso Ex.Message = _connectionReadError Then
                read = 0
            End If
        End Try

        If read = 0 Then
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End If
    End Sub

    Private Sub ReceiveCallBackProcessing(ByVal m As Message)
        Try
            RaiseEvent_Received(m.Buffer)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Overrides Function RemoteEndPoint() As IPEndPoint
    End Function

    Public Overrides Sub CloseConnection()
        Authenticated = False
        ' What is being written or still queued (the closing stream tag at sign-out) goes out first, for up to 2 s.
        Dim until = Now.AddSeconds(2)
        Do While _cSocket IsNot Nothing AndAlso (_sending OrElse WriteQueueCount() > 0) AndAlso Now < until
            Threading.Thread.Sleep(10)
        Loop

        Try
            If _cSocket IsNot Nothing Then
                _cSocket.Shutdown(SocketShutdown.Both)
                _cSocket.Close()
                _cSocket = Nothing
            End If

            If _stream Is Nothing Then
                Exit Sub
            End If

            _stream.Close()
            _stream.Dispose()
            _stream = Nothing
        Catch Ex As Exception
        End Try
    End Sub

    Public Overrides Function isConnected() As Boolean
        Try
            isConnected = _stream.CanRead
        Catch ex As Exception
        End Try
    End Function

    Public Overrides Sub Send(ByVal s As String)
        Try
            Send(New Message(s))
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Overrides Sub Send(ByVal s() As Byte)
        Try
            Send(New Message(s))
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Overrides Sub Send(ByVal m As Message)
        Try
            If (_stream.CanWrite) Then
                WriteQueueAdd(m)
                ' One write at a time: while one is under way the message only waits in the queue.
                SyncLock _sendLock
                    If _sending Then Return
                    _sending = True
                End SyncLock
                SendFromQueue()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SendBegin(ByVal m As Message)
        Try
            _sending = True
            ' Mono's SslStream.BeginWrite waits while the BeginRead is pending, so until the server sends again; WriteAsync does not.
            _stream.WriteAsync(m.Buffer, m.Offset, m.Length).ContinueWith(Sub(t, s) t.Wait(), m).ContinueWith(AddressOf SendCallBackProcessing)
        Catch ex As Exception
            _sending = False
            If ex.Message = _connectionWriteError Then
                CloseConnection()
                RaiseEvent_Disconnected(Nothing)
            End If
        End Try
    End Sub

    Public Sub SendCallBack(ByVal asyn As IAsyncResult)
        Try
            If Tag.Length > 0 Then
                SendCallBackProcessing(asyn)
            Else
                Threading.ThreadPool.QueueUserWorkItem(AddressOf SendCallBackProcessing, asyn)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SendCallBackProcessing(ByVal asyn As IAsyncResult)
        Dim m As Message = Nothing

        Try
            m = asyn.AsyncState
            CType(asyn, Threading.Tasks.Task).Wait()
            _stream.Flush()
        Catch ex As Exception
        Finally
            Try
                ''start another message sending process
                SendFromQueue()
                If (m Is Nothing = False) Then
                    RaiseEvent Sent(Me, m.Length)
                End If
            Catch ex2 As Exception
            End Try
        End Try
    End Sub

    Private Sub SendFromQueue()
        Try
            Dim m As Message
            SyncLock _sendLock
                m = WriteQueuePull()
                If m Is Nothing Then _sending = False
            End SyncLock
            If Not m Is Nothing Then SendBegin(m)
        Catch ex As Exception
            Func.AppendFile("*** Error in SendFromQueue: " + ex.Message)
        End Try
    End Sub
End Class
