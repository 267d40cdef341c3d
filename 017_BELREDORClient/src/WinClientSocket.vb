''' <summary>
''' Gives the OMConnection base a TCP transport. Connect opens a dual-mode IPv6 socket and starts an
''' asynchronous connect by host name. On success it starts a receive loop that reads into one
''' shared 1024-byte buffer and passes each chunk on as a Received or Received_Anonymous event.
''' Outgoing messages go into the base write queue, and one send chain, guarded by _sendLock and
''' _sending, drains that queue one message at a time in pieces of at most 1024 bytes. A failed read
''' or write closes the socket and raises Disconnected.
''' </summary>
Public Class WinClientSocket
Inherits OMConnection

#Region " Declarations "
    Private _cSocket As System.Net.Sockets.Socket
    Private _useProxyServer As Boolean
    Private _useFileServer As Boolean
    Public Event Connected(ByVal s As WinClientSocket)
    Public Event Received_Anonymous(ByVal sender As OMConnection, ByVal b As Byte())
    Public Event Sent(ByVal sender As OMConnection, ByVal length As Integer)

    Private _connectionReadError As String = "Unable to read data from the transport connection:"
    Private _connectionWriteError As String = "Unable to write data to the transport connection:"
    Private _receiveBuffer As Byte()
    Private _sendLock As New Object
    Private _sending As Boolean
#End Region

    Private Function IsIPAddress(ByVal addrString As String) As Boolean
        Dim parsedAddress As System.Net.IPAddress = Nothing
        Return System.Net.IPAddress.TryParse(addrString, parsedAddress)
    End Function


    Public Function Connect(ByVal server As String, ByVal port As Integer) As Boolean
        Dim result As Boolean
        Try
            _cSocket = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetworkV6, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
            ' With IPv6Only off, the IPv6 socket can also reach IPv4 hosts through mapped
            ' addresses.
            _cSocket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IPv6, System.Net.Sockets.SocketOptionName.IPv6Only, False)

            Dim connectEventArgs As New System.Net.Sockets.SocketAsyncEventArgs
            _useProxyServer = False
            ' Send returns early while _sending is True, so the flag is reset here to keep a chain
            ' left over from an earlier socket from blocking sends on this one.
            SyncLock _sendLock
                _sending = False
            End SyncLock

            ' A DnsEndPoint lets server be either a host name or an address literal; it is
            ' resolved during the connect.
            connectEventArgs.RemoteEndPoint = New System.Net.DnsEndPoint(server, port)

            AddHandler connectEventArgs.Completed, AddressOf connectEventArgs_Completed

            ' ConnectAsync returns False when it finished synchronously, and then Completed is not
            ' raised, so the handler is called directly.
            If Not _cSocket.ConnectAsync(connectEventArgs) Then
                connectEventArgs_Completed(_cSocket, connectEventArgs)
            End If

            ' True only means the connect was started; the outcome arrives later as Connected or
            ' an error-connection event.
            result = True
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        Return result
    End Function

#Region "ConnectCompleted"
    Private Sub connectEventArgs_Completed(ByVal sender As Object, ByVal e As System.Net.Sockets.SocketAsyncEventArgs)
        Try
            If e.SocketError = System.Net.Sockets.SocketError.Success Then

                RemoveHandler e.Completed, AddressOf connectEventArgs_Completed

                ' The receive loop is started before subscribers hear of the connection.
                ReceiveBegin()

                RaiseEvent Connected(Me)

            Else
                RaiseEvent_ErrorConnection(e)
            End If
        Catch ex As Exception
            RaiseEvent_ErrorConnection(e)
        End Try
    End Sub
    Private Sub connectEventArgs_Error(ByVal sender As Object, ByVal e As System.Net.Sockets.SocketAsyncEventArgs)
        Try
            RaiseEvent_ErrorConnection(e)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
#End Region


#Region "Receive"
    Private Sub ReceiveBegin()
        Try
            ' The same buffer is reused for every read; the next read is only started after
            ' ReceiveCallBack has handed on the previous chunk.
            If (_receiveBuffer Is Nothing) Then
                _receiveBuffer = New Byte(1023) {}
            End If
            ' The buffer travels as the async state, so the callback reads the bytes from the
            ' object it was given.
            _cSocket.BeginReceive(_receiveBuffer, 0, _receiveBuffer.Length, Net.Sockets.SocketFlags.None, New System.AsyncCallback(AddressOf ReceiveCallBack), _receiveBuffer)
        Catch ex As Exception
            Func.AppendFile(ex)
            Me.CloseConnection()
            Me.RaiseEvent_Disconnected(Nothing)
        End Try
    End Sub
    Private Sub ReceiveCallBack(ByVal asyn As IAsyncResult)
        Dim nReadAvaileble As Integer = 0
        Try
            Dim buffer As Byte() = CType(asyn.AsyncState, Byte())
            ' EndReceive returns 0 when the remote side has closed, which leads to the disconnect
            ' below.
            nReadAvaileble = _cSocket.EndReceive(asyn)
            If nReadAvaileble > 0 Then
                Dim mess As New Message(buffer, 0, nReadAvaileble)
                ReceiveCallBackProcessing(mess)
                ' Each successful read schedules the next one, which keeps the loop going.
                ReceiveBegin()
            End If
        Catch ex As Exception
            ' If the exception was thrown before EndReceive returned a count, the count is still 0
            ' and the connection is closed; a SocketException always forces that.
            If ex.GetType() Is GetType(System.Net.Sockets.SocketException) Then
                nReadAvaileble = 0
            End If
            If nReadAvaileble > 0 Then
                ' After a successful read, an exception carrying the transport read-error text is
                ' also treated as a lost connection.
                If (ex.Message.Contains(_connectionReadError)) Then
                    nReadAvaileble = 0
                End If
            End If
        End Try
        ' Reached on a graceful close (0 bytes) or on a failure that forced the count to 0.
        If (nReadAvaileble = 0) Then
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End If
    End Sub

    Private Sub ReceiveCallBackProcessing(ByVal m As Message)
        Try
            ' Before authentication, data goes only to Received_Anonymous; after it, data goes
            ' through the base Received event.
            If Authenticated Then
                RaiseEvent_Received(m.Buffer)
            Else
                RaiseEvent Received_Anonymous(Me, m.Buffer)
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
#End Region

    Public Overrides Function RemoteEndPoint() As System.Net.IPEndPoint
        Dim result As System.Net.IPEndPoint
        Try
            result = CType(_cSocket.RemoteEndPoint, System.Net.IPEndPoint)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        Return result
    End Function

    Public Overrides Sub CloseConnection()
        ' The flag is cleared first, so it reads False even if Close throws.
        Me.Authenticated = False
        Try
            _cSocket.Close()
        Finally
        End Try
    End Sub

    Public Overrides Function isConnected() As Boolean
        Dim result As Boolean
        Try
            ' If the socket was never created, the exception is swallowed and False is returned.
            result = _cSocket.Connected
        Catch
        End Try
        Return result
    End Function

    Public Overloads Overrides Sub Send(ByVal s As String)
        Try
            Send(New Message(s))
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Overloads Overrides Sub Send(ByVal s As Byte())
        Try
            Send(New Message(s))
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Overloads Overrides Sub Send(ByVal m As Message)
        ' Sends on a socket that is not connected are dropped without queuing.
        If (Me._cSocket.Connected) Then
            Try
                ' this is fast and should happen on this thread to preserve order of messages
                Me.WriteQueueAdd(m, 0)
                SyncLock _sendLock
                    ' If a chain is already running it will pull this message from the queue
                    ' later, so only one BeginSend is ever outstanding.
                    If _sending Then Return
                    _sending = True
                End SyncLock
                Me.SendFromQueue()
            Catch ex As Exception
                ' Any failure here drops the message without a log entry.
                Return
            End Try
        End If
    End Sub

    Public Sub SendBegin(ByVal m As Message)
        Try
            ' Each write is capped at 1024 bytes. For example, with 3000 bytes remaining it sends
            ' 1024, and the callback then advances Offset by what was written and sends again
            ' until one write covers everything that remained.
            Me._cSocket.BeginSend(m.Buffer, m.Offset, CType(IIf((m.Remaining <= 1024), m.Remaining, 1024), Integer), Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf Me.SendCallBack), m)
        Catch ex As Exception
            Console.WriteLine(Me.AnonymousConnectionId & "  --- " & "SendError: " & Func.BytesToString(m.Buffer) & " --- " & ex.Message)
            Me.CloseConnection()
            Me.RaiseEvent_Disconnected(Nothing)
        End Try
    End Sub

    Public Sub SendCallBack(ByVal asyn As IAsyncResult)
        Try
            ' A non-empty Tag finishes the send on the I/O callback thread; otherwise the work
            ' moves to the thread pool.
            If Tag.Length > 0 Then
                SendCallBackProcessing(asyn)
            Else
                Threading.ThreadPool.QueueUserWorkItem(Sub(x) SendCallBackProcessing(CType(x, IAsyncResult)), asyn)
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Sub SendCallBackProcessing(ByVal asyn As IAsyncResult)
        Try
            Dim m As Message = CType(asyn.AsyncState, Message)
            Dim length As Integer = _cSocket.EndSend(asyn)
            'check to see if this message has more data left to write, send it... otherwise, move on
            If length < m.Remaining Then
                m.Offset += length
                Me.SendBegin(m)
                Return
            Else
                ' get the next message to write, if any
                Me.SendFromQueue()
                RaiseEvent Sent(Me, length)
            End If
        Catch ex As Exception
            ' A write failure is treated like a lost connection.
            Me.CloseConnection()
            Me.RaiseEvent_Disconnected(Nothing)
        End Try
    End Sub
    Private Sub SendFromQueue()
        Try
            Dim m As Message
            SyncLock _sendLock
                m = Me.WriteQueuePull()
                ' The queue pull and the clearing of _sending share one lock, so a concurrent Send
                ' either has its message pulled here or finds _sending False and starts a new
                ' chain; no message is stranded.
                If m Is Nothing Then _sending = False
            End SyncLock
            If Not m Is Nothing Then Me.SendBegin(m)
        Catch e As Exception
        End Try
    End Sub
End Class
