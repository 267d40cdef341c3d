Imports System.Net.Sockets
Imports System.Net
Imports BELREDOR.Common.Func
Imports OM.Packet
Imports OM.Packet.protocol

''' <summary>
''' Runs the server side of a SOCKS5 handshake on one accepted socket, then a receive loop that
''' routes data by Authenticated, and a queued, chunked send path.
''' </summary>
Friend Class FileSocket : Inherits XmppConnection

    Private _cSocket As Socket
    Private _processAnonymousData As OMConnection.ProcessAnonymousDataDeligate
    Private _readBuffer() As Byte
    ''' <summary>
    ''' The lock is Shared, so the queue access and _sending flags of every connection serialize on
    ''' one lock.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()
    Private _hash As String
    ''' <summary>
    ''' True while a send chain runs. Only the caller that flips it from False starts SendFromQueue,
    ''' and SendFromQueue clears it when the queue is empty.
    ''' </summary>
    Private _sending As Boolean
    Private _emptyQueue As Boolean

    Public Event Connected(ByVal s As FileSocket)
    Public Event Sent(ByVal sender As OMConnection, ByVal length As Integer)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ClientConnection As Socket, ByVal processAnonymousData As OMConnection.ProcessAnonymousDataDeligate)
        Try
            _cSocket = ClientConnection
            _processAnonymousData = processAnonymousData
            _readBuffer = Nothing
            ' This 1024-byte handshake buffer holds the largest greeting (2 + 255 method bytes)
            ' and the largest request (5 + 255 name bytes).
            ReDim _readBuffer(SERVER_BUFFER_SEND_SIZE - 1)
            _cSocket.BeginReceive(_readBuffer, 0, _readBuffer.Length, SocketFlags.None, AddressOf OnAuthReceiveServer, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnAuthReceiveServer(ByVal ar As IAsyncResult)
        Try
            Dim received As Integer = _cSocket.EndReceive(ar)
            ' Greeting layout: version 5, a method count, then that many method bytes. For
            ' example, 05 01 00 offers only method 0 (no authentication).
            If received < 2 Then Throw New Exception("incomplete proxy greeting")
            If Not _readBuffer(0) = &H5 Then Throw New Exception("wrong proxy version")
            Dim numMethods As Byte = _readBuffer(1)
            If received < 2 + CInt(numMethods) Then Throw New Exception("incomplete proxy greeting")
            Dim options As New Dictionary(Of Integer, Integer)
            For i As Integer = 2 To numMethods + 1
                ' A method byte listed twice makes Add throw, and the Catch then closes the
                ' connection.
                options.Add(CInt(_readBuffer(i)), CInt(_readBuffer(i)))
            Next

            Dim sendData() As Byte = New Byte(1) {}
            sendData(0) = &H5
            ' Only method 0 is accepted. Any other offer is answered with FF, which
            ' OnSendAuthReply reads back from the state buffer and closes on.
            If options.ContainsKey(0) Then
                sendData(1) = &H0
            Else
                sendData(1) = &HFF
            End If

            _cSocket.BeginSend(sendData, 0, sendData.Length, SocketFlags.None, AddressOf OnSendAuthReply, sendData)
        Catch ex As Exception
            CloseConnection()
        End Try
    End Sub

    Private Sub OnSendAuthReply(ByVal ar As IAsyncResult)
        Try
            _cSocket.EndSend(ar)
            If CType(ar.AsyncState, Byte())(1) = &HFF Then
                CloseConnection()
                Return
            End If
            _cSocket.BeginReceive(_readBuffer, 0, SERVER_BUFFER_SEND_SIZE, SocketFlags.None, AddressOf OnRequestProxyConnectionReceiveServer, Nothing)
        Catch ex As Exception
            CloseConnection()
        End Try
    End Sub

    Private Sub OnRequestProxyConnectionReceiveServer(ByVal ar As IAsyncResult)
        Try
            Dim received As Integer = _cSocket.EndReceive(ar)
            ' Request layout: version 5, command 1 (CONNECT), reserved 0, address type 3 (domain
            ' name), the name length, then the name. The name carries the hash and is never
            ' resolved.
            If received < 5 Then Throw New Exception("incomplete proxy request")
            If Not _readBuffer(0) = &H5 Then Throw New Exception("wrong proxy version")
            If Not _readBuffer(1) = &H1 Then Throw New Exception("")
            If Not _readBuffer(2) = &H0 Then Throw New Exception("")
            If Not _readBuffer(3) = &H3 Then Throw New Exception("")
            Dim lengthHash As Integer = CInt(_readBuffer(4))
            If received < 5 + lengthHash Then Throw New Exception("incomplete proxy request")
            _hash = BytesToString(_readBuffer, 5, lengthHash)
            ' A non-empty hash marks the connection authenticated before the delegate sees it. An
            ' empty one leaves the connection anonymous.
            If String.IsNullOrEmpty(_hash) = False Then
                Me.Authenticated = True
                _processAnonymousData.Invoke(Me, StringToBytes(_hash))
            End If

            ' The reply echoes the request address: 5 header bytes, the name, and a two-byte zero
            ' port. For example, a 40-byte hash gives a 47-byte reply with status 0 (succeeded).
            Dim sendData() As Byte = New Byte(7 + (lengthHash - 1)) {}
            sendData(0) = &H5
            sendData(1) = &H0
            sendData(2) = &H0
            sendData(3) = &H3
            sendData(4) = CByte(lengthHash)
            System.Buffer.BlockCopy(_readBuffer, 5, sendData, 5, lengthHash)
            sendData(5 + lengthHash) = CByte(0)
            sendData(6 + lengthHash) = CByte(0)

            _cSocket.BeginSend(sendData, 0, sendData.Length, SocketFlags.None, AddressOf OnSendRequestProxyConnectionReply, Nothing)
        Catch ex As Exception
            CloseConnection()
        End Try
    End Sub

    Private Sub OnSendRequestProxyConnectionReply(ByVal ar As IAsyncResult)
        Try
            _cSocket.EndSend(ar)
            ' Authenticated may have been cleared since the request, for example by
            ' CloseConnection. In that case the connection ends instead of raising Connected.
            If String.IsNullOrEmpty(_hash) = False AndAlso Me.Authenticated = False Then
                CloseConnection()
                Return
            End If

            RaiseEvent Connected(Me)

            ' The data phase starts only after the reply is fully sent and Connected has been
            ' raised.
            ReceiveBegin()
        Catch ex As Exception
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End Try
    End Sub

    Private Sub ReceiveBegin()
        Try
            ' A fresh Message per receive means a buffer handed to ProcessAnonymous on the thread
            ' pool is not overwritten by the next receive.
            Dim m As Message = New Message(SERVER_BUFFER_REC_SIZE)
            _cSocket.BeginReceive(m.Buffer, 0, m.Buffer.Length, SocketFlags.None, AddressOf ReceiveCallBack, m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ReceiveCallBack(ByVal asyn As IAsyncResult)


        ' This stays 0 when EndReceive throws. So both an error and a graceful close (0 bytes) end
        ' in CloseConnection and Disconnected.
        Dim bytesReceived As Integer = 0
        Try
            Dim m As Message = CType(asyn.AsyncState, Message)
            bytesReceived = _cSocket.EndReceive(asyn)
            If bytesReceived > 0 Then
                ' Setting Length shrinks the buffer to the received bytes, for example 300 of
                ' 1024, so consumers get exactly the data read.
                m.Length = bytesReceived
                ReceiveCallBackProcessing(m)
                ' The next receive is posted only after processing, so each connection has one
                ' receive pending at a time.
                ReceiveBegin()
            End If
        Catch
        End Try
        If bytesReceived = 0 Then
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End If
    End Sub

    Private Sub ReceiveCallBackProcessing(ByVal m As Message)
        Try
            ' Authenticated data is raised to subscribers on this thread. Anonymous data goes to
            ' the delegate on a pool thread.
            If Me.Authenticated Then
                RaiseEvent_Received(m.Buffer)
            Else
                'Analyzing packet.... Waiting for Authentication
                Threading.ThreadPool.QueueUserWorkItem(AddressOf ProcessAnonymous, m.Buffer)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ProcessAnonymous(ByVal b() As Byte)
        Try
            ' Any exception from the delegate is swallowed here.
            _processAnonymousData.Invoke(Me, b)
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Function RemoteEndPoint() As System.Net.IPEndPoint
        Try
            ' Returns Nothing, after logging, when the socket is Nothing or disposed.
            Return CType(_cSocket.RemoteEndPoint, IPEndPoint)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Overrides Sub CloseConnection()
        ' Authenticated is cleared first, even when the socket is already Nothing. Setting
        ' _cSocket to Nothing makes repeat calls return early.
        Me.Authenticated = False
        Try
            If (_cSocket Is Nothing) Then Exit Sub
            _cSocket.Shutdown(SocketShutdown.Both)
            _cSocket.Close()
            _cSocket = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Function isConnected() As Boolean
        Try
            ' Returns False (the Boolean default) when the socket is Nothing or disposed.
            Return _cSocket.Connected
        Catch
            'object disposed exception.... So return nothing
        End Try
    End Function

    Public Overrides Sub Send(ByVal s As String)
        Try
            Send(New Message(s))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Overrides Sub Send(ByVal s() As Byte)
        Try
            ' These bytes go straight to the socket, outside the write queue and the _sending
            ' chain.
            _cSocket.BeginSend(s, 0, s.Length, SocketFlags.None, Nothing, Nothing)
        Catch

        End Try
    End Sub

    Private Sub ThreadSend(ByVal s() As Byte)
        Try
            _cSocket.BeginSend(s, 0, s.Length, SocketFlags.None, Nothing, Nothing)
        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Sub Send(ByVal m As BELREDOR.Packet.protocol.Element)
        Try
            Send(m.ToString)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Overrides Sub Send(ByVal m As Message)
        Try
            ' A Nothing socket throws here, and the Catch drops the message.
            If _cSocket.Connected = False Then Exit Sub
            Dim startSend As Boolean = False
            SyncLock _lock
                WriteQueueAdd(m, 0)
                If Not _sending Then
                    _sending = True
                    startSend = True
                End If
            End SyncLock

            ' Called outside the lock. If a chain is already running, it will pull this message
            ' itself.
            If startSend Then SendFromQueue()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SendBegin(ByVal m As Message)
        Try
            ' Sends at most 1024 bytes from Offset. For example, a 2500-byte message goes out as
            ' 1024, 1024 and 452 bytes across SendCallBackProcessing calls.
            _cSocket.BeginSend(m.Buffer, m.Offset, CInt(IIf(m.Remaining <= SERVER_BUFFER_SEND_SIZE, m.Remaining, SERVER_BUFFER_SEND_SIZE)), SocketFlags.None, New AsyncCallback(AddressOf SendCallBack), m)
        Catch ex As Exception
            Console.WriteLine(AnonymousConnectionId & "  --- SendError: " & BytesToString(m.Buffer) & " --- " & ex.Message)
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End Try
    End Sub

    Public Sub SendCallBack(ByVal asyn As IAsyncResult)
        Try
            ' EndSend and the next chunk run on a pool thread rather than inside the completion
            ' callback.
            Threading.ThreadPool.QueueUserWorkItem(AddressOf SendCallBackProcessing, asyn)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SendCallBackProcessing(ByVal asyn As IAsyncResult)
        Try
            Dim m As Message = CType(asyn.AsyncState, Message)
            Dim j As Integer = _cSocket.EndSend(asyn)
            ' A capped chunk or a short write leaves bytes unsent, so Offset advances by j. For
            ' example, j = 1024 < 2500 moves Offset to 1024.
            If j < m.Remaining Then
                m.Offset += j
                SendBegin(m)
            Else
                ' The next queued message starts before Sent is raised. Sent carries j, the size
                ' of the last chunk, not the whole message length.
                SendFromQueue()
                RaiseEvent Sent(Me, j)
            End If
        Catch ex As Exception
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End Try

    End Sub

    Private Sub SendFromQueue()
        Try
            Dim m As Message
            SyncLock _lock
                m = WriteQueuePull
                ' _sending is cleared under the same lock as Send's check. So a message added
                ' concurrently is either pulled here or starts a new chain.
                If m Is Nothing Then _sending = False
            End SyncLock
            If m IsNot Nothing Then SendBegin(m)
        Catch ex As Exception
            LogData("*** Error in SendFromQueue: ", ex)
        End Try
    End Sub
End Class
