Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Threading
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports BELREDOR.ValvaTec
Imports BELREDOR.ValvaTec.Constants
Imports BELREDOR.ValvaTec.Func
Imports BELREDOR.OMSockets.OMConnection

Namespace OMSockets
    Public Class WinSSLSocket
        Inherits XmppConnection

#Region " Member Variables "
        Protected _connection As Socket
        Protected _stream As IO.Stream
        Dim _sending As Boolean
        Dim _remoteEndPoint As System.Net.EndPoint
        Dim _tls As System.Security.Authentication.SslProtocols
        Dim _processAnonymousData As ProcessAnonymousDataDeligate
        Dim _certificate As X509Certificate2
        Dim _receiveCnt As Short = 0
        Dim _isFullSSL As Boolean = False
        Private ReadOnly _sendLock As New Object
#End Region

#Region " Constructor "
        ''' <summary>
        ''' The order matters: in full SSL mode the server-side TLS handshake runs before the first
        ''' read, so every byte received is already decrypted. The receive loop then starts on
        ''' whichever stream is current. Exceptions are swallowed here, so an instance is still
        ''' built when the handshake or the first read fails.
        ''' </summary>
        Public Sub New(ClientConnection As System.IO.Stream, processAnonymousData As ProcessAnonymousDataDeligate, remoteEndPoint As System.Net.EndPoint, tls As System.Security.Authentication.SslProtocols, certificate As X509Certificate2, Optional isFullSSL As Boolean = False)
            Try

                _stream = ClientConnection
                _processAnonymousData = processAnonymousData
                _tls = tls
                _certificate = certificate
                _remoteEndPoint = remoteEndPoint
                _isFullSSL = isFullSSL
                If _isFullSSL Then StartTLS()
                If _stream IsNot Nothing Then ReceiveBegin()

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Pending plain bytes are flushed before wrapping. _stream is switched to the SslStream
        ''' before the handshake, so later reads, writes and closes go through the TLS layer even if
        ''' AuthenticateAsServer throws. The arguments are the server certificate, no client
        ''' certificate, the protocols in _tls and no revocation check.
        ''' </summary>
        Public Sub StartTLS()
            Try
                _stream.Flush()
                Dim tmpStream = New SslStream(_stream)
                _stream = tmpStream
                tmpStream.AuthenticateAsServer(_certificate, False, _tls, False)
            Catch exp As Exception
            End Try
        End Sub
#End Region

#Region " AsyncCallBack Member Receive "
        ''' <summary>
        ''' Each read gets a fresh 1024-byte Message as its buffer and state. Only ReceiveCallBack
        ''' issues the next read, after processing, so at most one read is pending. If a read cannot
        ''' be started, the connection is closed.
        ''' </summary>
        Private Sub ReceiveBegin()
            Try

                If _stream Is Nothing Then Exit Sub
                Dim m As New Message(1024) 'objects/message instance

                _stream.BeginRead(m.Buffer, 0, m.Buffer.Length, New AsyncCallback(AddressOf ReceiveCallBack), m)

            Catch ex As Exception
                Try

                    If TRACE_LOG Then AppendFile("*** Error on ReceiveBegin: " & SessionId)
                    CloseConnection()

                Catch ex_Inner As Exception
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' n stays 0 in three cases: the stream is already gone, the peer closed (EndRead returns
        ''' 0), or EndRead threw. In each of these the second block closes the connection. When n
        ''' &gt; 0, the chunk is processed and then the next read is armed.
        ''' </summary>
        Private Sub ReceiveCallBack(ByVal asyn As IAsyncResult)
            Dim n As Integer = 0
            Try

                Try

                    Dim m As Message = CType(asyn.AsyncState, Message)  'we assign m message to received data

                    'disconnect 00 length or wrong data
                    If _stream IsNot Nothing Then
                        n = _stream.EndRead(asyn) 'gets how many bytes are received
                        If n > 0 Then 'discard 00 length
                            m.Length = n
                            ReceiveCallBackProcessing(m)
                            ReceiveBegin()
                        End If
                    End If

                Catch ex As Exception
                    ' Logged only when bytes had arrived. A failure with n = 0 is reported just by
                    ' the close path below.
                    If n > 0 Then AppendFile(String.Format("*** Error on ReceiveCallBack-{0}: ", SessionId), ex) '20150706 changed to avoid flood logging.
                End Try
            Finally
            End Try
            Try
                ' For example, the peer shuts its side, EndRead returns 0, and CloseConnection
                ' releases the stream and raises Disconnected.
                If n = 0 Then 'ask disconnect
                    If TRACE_LOG Then AppendFile("*** Error on ReceiveCallBack: " & SessionId)
                    CloseConnection()
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' The first chunk from a peer that is not yet authenticated goes to the anonymous handler.
        ''' Every later chunk is raised as Received.
        ''' </summary>
        Private Sub ReceiveCallBackProcessing(ByVal m As Message)
            Try
                If Authenticated Then
                    RaiseEvent_Received(m.Buffer)
                Else
                    ProcessAnonymous(m.Buffer)
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Authenticated is set before the delegate runs, so the next chunk takes the Received
        ''' path. A greeting with the application version is then returned. In full SSL mode it goes
        ''' through the send queue on the encrypted stream. Otherwise it is written synchronously in
        ''' plain text and only then is TLS started, so the peer gets the greeting before the
        ''' handshake.
        ''' </summary>
        Private Sub ProcessAnonymous(ByVal b As Byte())
            Try
                Authenticated = True
                _processAnonymousData.Invoke(Me, b)
                Dim s As String = String.Format("Ouput Messenger Server - Switching Server V{0}", My.Application.Info.Version.ToString)
                Dim gb As Byte() = StringToBytes(s)
                If _isFullSSL Then
                    Send(gb)
                Else
                    _stream.Write(gb, 0, gb.Length)
                    StartTLS()
                End If
            Catch exp As Exception
            End Try
        End Sub
#End Region

#Region " Functions/Sub and so on "
        Public Overrides Function RemoteEndPoint() As System.Net.IPEndPoint
            Return CType(_remoteEndPoint, System.Net.IPEndPoint)
        End Function

        ''' <summary>
        ''' This can be reached from both the receive path and the send path. On a second call
        ''' _stream is already Nothing, but Disconnected is raised again. Setting _stream to Nothing
        ''' is what makes the receive and send code stop, since both check it. Only a connection
        ''' that never authenticated is removed from AnonymousConnections.
        ''' </summary>
        Public Overrides Sub CloseConnection()
            Try
                If TRACE_LOG Then AppendFile("XmppSSLSocket-CloseConnection: " & SessionId)
                If Authenticated = False Then AnonymousConnections.Remove(AnonymousConnectionId)
                Authenticated = False
                If _stream IsNot Nothing Then
                    _stream.Close()
                    _stream.Dispose()
                    _stream = Nothing
                End If
                RaiseEvent_Disconnected(Nothing)
            Catch ex As Exception
            Finally
            End Try
        End Sub

        Public Overrides Function isConnected() As Boolean
            Try
                If _stream Is Nothing Then
                    Return False
                Else
                    ' After CloseConnection _stream is Nothing, so this reports False. Otherwise
                    ' it reflects CanRead of the plain stream or of the SslStream, whichever is
                    ' current.
                    Return _stream.CanRead 'is this right for ssl...?
                End If
            Catch ex As Exception
            End Try
        End Function
#End Region

#Region " AsyncCallBack Member Send "

        ''' <summary>
        ''' The byte and string overloads only wrap their input in a Message, so all sending funnels
        ''' through Send(Message).
        ''' </summary>
        Public Overrides Sub Send(ByVal b As Byte())
            Try
                Send(New Message(b))
            Catch ex As Exception
            End Try
        End Sub

        Public Overrides Sub Send(s As String)
            Try
                Send(New Message(s))
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' The message is queued first and only then is the _sending flag checked. So a call that
        ''' finds a write under way still leaves its message to be drained by the sender in
        ''' progress.
        ''' </summary>
        Public Overrides Sub Send(ByVal m As Message)
            Try
                If _stream IsNot Nothing Then
                    WriteQueueAdd(m, 1024)
                    ' One write at a time: the caller that finds no write under way sends the queue;
                    ' it keeps _sending until SendFromQueue finds the queue empty. The write itself
                    ' runs outside the lock.
                    SyncLock _sendLock
                        If _sending Then Return
                        _sending = True
                    End SyncLock
                    SendFromQueue()
                Else
                    ' A Send after close cannot write, so it calls CloseConnection again, which
                    ' raises Disconnected once more.
                    If TRACE_LOG Then AppendFile(String.Format("Send-Stream unable to write-{0}: ", SessionId))
                    CloseConnection()
                End If
            Catch ex As Exception
                AppendFile(String.Format("*** Error on Send-{0}: ", SessionId), ex)
            End Try
        End Sub

        ''' <summary>
        ''' The write completes directly into SendCallBackProcessing, which pulls the next message,
        ''' so each completed write starts the next one.
        ''' </summary>
        Private Sub SendBegin(ByVal m As Message)
            Try
                _sending = True
                _stream.BeginWrite(m.Buffer, m.Offset, m.Length, New AsyncCallback(AddressOf SendCallBackProcessing), m)
            Catch exc As Exception
                Try
                    ' Here the stream cannot carry data, so the flag is cleared and the connection
                    ' closed. The queued messages stay unsent.
                    If Binded = False AndAlso exc.Message.Equals("This operation is only allowed using a successfully authenticated context.") OrElse exc.Message.Contains("An existing connection was forcibly closed by the remote host") Then
                        _sending = False
                        If TRACE_LOG Then AppendFile(String.Format("WinSSLSocket-SendBegin Error2{0}: ", SessionId), exc)
                        CloseConnection()
                    ElseIf exc.Message.Contains("The BeginWrite method cannot be called when another write operation is pending.") Then
                        ' Another write was still pending, so m is handed back to Send. Send
                        ' queues it again and restarts sending if no one else holds _sending.
                        _sending = False
                        Send(m)
                    Else
                        ' The message is dropped; while the stream is open the next one in the
                        ' queue goes on.
                        If TRACE_LOG Then AppendFile(String.Format("XMPPSSLSocket-SendBegin Error-{0}: ", SessionId), exc)
                        If _stream IsNot Nothing Then SendFromQueue() Else _sending = False
                    End If
                Catch
                End Try
            End Try
        End Sub

        Private Sub SendCallBack(ByVal asyn As System.IAsyncResult)
            Try
                '20130313 completed thread to avoid block (when the server is pushing from other thread at high request). otherwise SendCallBackProcessing is called directly
                ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf SendCallBackProcessing), asyn)
            Catch e As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Whether EndWrite and Flush succeed or throw, the Finally block pulls the next message.
        ''' The chain therefore keeps going until SendFromQueue finds the queue empty.
        ''' </summary>
        Private Sub SendCallBackProcessing(ByVal asyn As IAsyncResult)
            Try
                If _stream Is Nothing Then Exit Sub
                Dim m As Message = CType(asyn.AsyncState, Message)
                If _stream IsNot Nothing Then
                    _stream.EndWrite(asyn)
                    _stream.Flush()
                End If
            Catch ex As Exception
            Finally
                Try
                    SendFromQueue()
                Catch ex As Exception
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Pulling and clearing _sending under the same lock that Send uses for its check keeps a
        ''' message queued at the moment the queue drains from being stranded. Either this pull sees
        ''' the message, or Send then finds _sending False and starts a new drain.
        ''' </summary>
        Private Sub SendFromQueue()
            Try
                Dim m As Message
                SyncLock _sendLock
                    m = WriteQueuePull()
                    If m Is Nothing Then _sending = False
                End SyncLock
                If m IsNot Nothing Then SendBegin(m) 'new message to send
            Catch ex As Exception
                AppendFile(String.Format("*** Error in SendFromQueue-{0}: ", SessionId), ex)
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' The element is sent as its Node string form through the string overload.
        ''' </summary>
        Public Overrides Sub Send(ByVal m As BELREDOR.Packet.protocol.Element)
            Try
                Send(CType(m, BELREDOR.Packet.protocol.Node).ToString)
            Catch
            End Try
        End Sub
    End Class
End Namespace
