Imports System.Threading
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports BELREDOR.Common
Imports BELREDOR.Packet.protocol


''' <summary>
''' Carries one client connection over an IO.Stream that starts plain and can be switched to TLS by
''' StartTLS. Reads chain one BeginRead after another. Writes are queued and drained one BeginWrite
''' at a time, guarded by _sending and _sendLock.
''' </summary>
Class XmppSSLSocket : Inherits XmppConnection

    Protected _connection As System.Net.Sockets.Socket
    Protected _stream As IO.Stream
    Dim _processAnonymousData As OMConnection.ProcessAnonymousDataDeligate
    ''' <summary>
    ''' True from the moment a caller claims the queue until SendFromQueue finds it empty. Send and
    ''' SendFromQueue change it under _sendLock.
    ''' </summary>
    Dim _sending As Boolean
    Dim _remoteEndPoint As Net.EndPoint
    Dim _sendLock As New Object

    Sub New(ByVal ClientConnection As IO.Stream, ByVal processAnonymousData As OMConnection.ProcessAnonymousDataDeligate, ByVal remoteEndPoint As Net.EndPoint)
        Try
            _stream = ClientConnection
            _processAnonymousData = processAnonymousData
            _remoteEndPoint = remoteEndPoint
            SslSupport = True
            If _stream IsNot Nothing Then ReceiveBegin()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ReceiveBegin()
        Try
            If _stream Is Nothing Then Return
            ' A new buffer for each read keeps the next read from overwriting bytes that a
            ' thread-pool worker may still be processing.
            Dim m As New Message(SERVER_BUFFER_REC_SIZE)
            _stream.BeginRead(m.Buffer, 0, m.Buffer.Length, New AsyncCallback(AddressOf ReceiveCallBack), m)
        Catch ex As Exception
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End Try
    End Sub

    Private Sub ReceiveCallBack(ByVal asyn As System.IAsyncResult)
        Dim size As Integer = 0
        Try
            Dim m As Message = CType(asyn.AsyncState, Message)
            If _stream IsNot Nothing Then
                ' EndRead returns 0 when the peer has closed the stream. size also stays 0 if
                ' _stream is already gone or EndRead throws, so each of these cases ends in
                ' CloseConnection and Disconnected below. A positive size queues the next read.
                size = _stream.EndRead(asyn)
                If (size > 0) Then
                    m.Length = size
                    ReceiveCallBackProcessing(m)
                    ReceiveBegin()
                End If
            End If
        Catch ex As Exception
            ' Errors after a successful read are logged. Failures of EndRead itself are not, since
            ' size is still 0.
            If size > 0 Then Func.LogData("*** Error on ReceiveCallBack: " & ex.Message)
        Finally
        End Try
        If (size = 0) Then
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End If
    End Sub

    Private Sub ReceiveCallBackProcessing(ByVal m As Message)
        Try
            If Authenticated Then
                PushStreamData(m.Buffer)
            Else
                ' Unauthenticated chunks are handed to separate work items, so two chunks may be
                ' processed concurrently or out of order.
                ThreadPool.QueueUserWorkItem(AddressOf ProcessAnonymous, m.Buffer)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Flushes pending plain data, wraps the stream and runs the server handshake synchronously.
    ''' The handshake allows TLS 1.2 only, requests no client certificate and does no revocation
    ''' check. Resetting the parser makes parsing restart on the decrypted stream. If the handshake
    ''' fails, the error is only logged and _stream stays the SslStream.
    ''' </summary>
    Public Sub StartTLS(ByVal certificate As X509Certificate2)
        Try
            _stream.Flush()
            _stream = New System.Net.Security.SslStream(_stream)
            CType(_stream, System.Net.Security.SslStream).AuthenticateAsServer(certificate, False, Security.Authentication.SslProtocols.Tls12, False)
            ResetStreamParser()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ProcessAnonymous(ByVal b As Byte())
        Try
            _processAnonymousData.Invoke(Me, b)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Overrides Function RemoteEndPoint() As System.Net.IPEndPoint
        Dim ep As System.Net.IPEndPoint = Nothing
        Try
            ep = CType(_remoteEndPoint, Net.IPEndPoint)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return ep
    End Function

    Public Overrides Sub CloseConnection()
        Try
            ClearStreamParser()
            ' Authenticated is read before it is cleared, so only a still-anonymous connection is
            ' removed from AnonymousConnections.
            If Authenticated = False Then AnonymousConnections.Remove(AnonymousConnectionId)
            Authenticated = False
            Try
                If _stream IsNot Nothing Then
                    _stream.Close()
                    _stream.Dispose()
                    _stream = Nothing
                End If
            Catch
            Finally
            End Try
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Overrides Function isConnected() As Boolean
        If _stream Is Nothing Then Return False
        Return _stream.CanRead
    End Function

    Public Overrides Sub Send(ByVal b As Byte())
        Try
            Send(New Message(b))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Overrides Sub Send(ByVal s As String)
        Try
            Send(New Message(s))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Overrides Sub Send(ByVal m As Element)
        Try
            Send(CType(m, Node).ToString)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Overrides Sub Send(ByVal m As Message)
        Try
            If _stream IsNot Nothing AndAlso _stream.CanWrite Then
                ' The message is queued even while another send is under way. Whichever caller
                ' changes _sending from False to True below drains the queue. Errors here are
                ' dropped without logging.
                WriteQueueAdd(m, SERVER_BUFFER_SEND_SIZE)
                ' One send at a time: while one is under way the message only waits in the queue.
                SyncLock _sendLock
                    If _sending Then Return
                    _sending = True
                End SyncLock
                SendFromQueue()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SendBegin(ByVal m As Message)
        Try
            _sending = True
            ' Stream.BeginWrite writes the whole range, so there is no partial-write loop.
            ' Completion goes straight to SendCallBackProcessing, which pulls the next message.
            _stream.BeginWrite(m.Buffer, m.Offset, m.Length, New AsyncCallback(AddressOf SendCallBackProcessing), m)
        Catch ex As Exception
            _sending = False
            ' AndAlso binds tighter than OrElse. The unauthenticated-context error therefore
            ' closes the connection only when not Binded, while the forcibly-closed error always
            ' does. Any other error leaves the stream open and drops the message.
            If Binded = False AndAlso ex.Message.Equals("This operation is only allowed using a successfully authenticated context.") OrElse ex.Message.Contains("An existing connection was forcibly closed by the remote host") Then
                CloseConnection()
                RaiseEvent_Disconnected(Nothing)
            End If
        End Try
    End Sub

    Private Sub SendCallBack(ByVal asyn As System.IAsyncResult)
        Try
            ThreadPool.QueueUserWorkItem(AddressOf SendCallBackProcessing, asyn)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The Finally runs even on the early Return, so the queue keeps being pulled after a write
    ''' error. EndWrite and Flush errors are ignored.
    ''' </summary>
    Private Sub SendCallBackProcessing(ByVal asyn As System.IAsyncResult)
        Try
            If _stream Is Nothing Then Return
            Dim m As Message = CType(asyn.AsyncState, Message)
            _stream.EndWrite(asyn)
            _stream.Flush()
        Catch
        Finally
            SendFromQueue()
        End Try
    End Sub

    Private Sub SendFromQueue()
        Try
            Dim m As Message
            ' Pulling and clearing _sending under one lock means a Send that queued a message
            ' either sees _sending still True, so this loop picks it up, or sees False and drains
            ' the queue itself.
            SyncLock _sendLock
                m = WriteQueuePull()
                If m Is Nothing Then _sending = False
            End SyncLock
            If m IsNot Nothing Then SendBegin(m)
        Catch ex As Exception
            Func.LogData("*** Error in SendFromQueue: " & ex.Message)
        End Try
    End Sub

End Class
