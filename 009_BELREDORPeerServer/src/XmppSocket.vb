Imports BELREDOR.Common
Imports BELREDOR.Packet.protocol
Imports System.Threading

''' <summary>
''' Same read path and send queue as the TLS variant, but over a raw Socket, with partial sends
''' resumed from the message offset.
''' </summary>
Class XmppSocket : Inherits XmppConnection

    Protected _connection As System.Net.Sockets.Socket
    Dim _processAnonymousData As OMConnection.ProcessAnonymousDataDeligate
    Dim _sending As Boolean
    Private ReadOnly _sendLock As New Object

    Sub New(ByVal ClientConnection As System.Net.Sockets.Socket, ByVal processAnonymousData As OMConnection.ProcessAnonymousDataDeligate)
        Try
            _connection = ClientConnection
            _processAnonymousData = processAnonymousData
            If ClientConnection IsNot Nothing Then ReceiveBegin()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ReceiveBegin()
        Try
            If _connection Is Nothing Then Return
            Dim m As New Message(SERVER_BUFFER_REC_SIZE)
            _connection.BeginReceive(m.Buffer, 0, m.Buffer.Length, Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallBack), m)
        Catch ex As Exception
            CloseConnection()
        End Try
    End Sub

    Private Sub ReceiveCallBack(ByVal asyn As System.IAsyncResult)
        Dim size As Integer = 0
        Try
            Dim m As Message = CType(asyn.AsyncState, Message)
            If _connection IsNot Nothing Then
                ' EndReceive returns 0 when the peer shuts down. That case, a missing socket, or
                ' an error before it returns all leave size at 0 and lead to close plus
                ' Disconnected below.
                size = _connection.EndReceive(asyn)
                If (size > 0) Then
                    m.Length = size
                    ReceiveCallBackProcessing(m)
                    ReceiveBegin()
                End If
            End If
        Catch ex As Exception
            Func.LogData("*** Error on ReceiveCallBack: " & ex.Message)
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
                ' Unauthenticated chunks run as separate work items, so they may be processed
                ' concurrently or out of order.
                ThreadPool.QueueUserWorkItem(AddressOf ProcessAnonymous, m.Buffer)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A failure in the anonymous handler drops the connection and raises Disconnected, where the
    ''' TLS variant only logs it.
    ''' </summary>
    Private Sub ProcessAnonymous(ByVal b As Byte())
        Try
            _processAnonymousData.Invoke(Me, b)
        Catch ex As Exception
            Func.LogData(ex)
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End Try
    End Sub

    Public Overrides Function RemoteEndPoint() As System.Net.IPEndPoint
        Dim ep As System.Net.IPEndPoint = Nothing
        Try
            ' If _connection is already Nothing, the access throws. The error is logged and
            ' Nothing is returned.
            ep = CType(_connection.RemoteEndPoint, Net.IPEndPoint)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return ep
    End Function

    Public Overrides Sub CloseConnection()
        Try
            ClearStreamParser()
            ' Authenticated is read before it is cleared, so only a still-anonymous connection
            ' leaves AnonymousConnections.
            If Authenticated = False Then AnonymousConnections.Remove(AnonymousConnectionId)
            Authenticated = False
            If _connection IsNot Nothing Then
                Try
                    ' Shutdown throws on a socket that is no longer connected. The error is
                    ' ignored so that Close still runs.
                    _connection.Shutdown(Net.Sockets.SocketShutdown.Both)
                Catch
                End Try
                _connection.Close()
                _connection = Nothing
            End If
        Catch
        Finally
        End Try
    End Sub

    Public Overrides Function isConnected() As Boolean
        If _connection Is Nothing Then Return False
        Return _connection.Connected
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
            If _connection IsNot Nothing AndAlso _connection.Connected Then
                ' Messages are dropped when the socket is gone or reports not connected. Otherwise
                ' the message is queued, and only the caller that changes _sending from False to
                ' True drains the queue.
                WriteQueueAdd(m, SERVER_BUFFER_SEND_SIZE)
                ' One send at a time: while one is under way the message only waits in the queue.
                SyncLock _sendLock
                    If _sending Then Return
                    _sending = True
                End SyncLock
                SendFromQueue()
            End If
        Catch ex As Exception
            Func.LogData("***** Error PeerListener-Not Send >> " & Convert.ToString(RemoteEndPoint()) & " - " & Func.BytesToString(m.Buffer) & ", " & ex.Message)
        End Try
    End Sub

    Private Sub SendBegin(ByVal m As Message)
        Try
            _sending = True
            ' Sends Remaining bytes starting at Offset. Completion goes through SendCallBack onto
            ' the thread pool.
            _connection.BeginSend(m.Buffer, m.Offset, m.Remaining, Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf SendCallBack), m)
        Catch ex As Exception
            _sending = False
            Func.LogData("XmppSocket-SendBegin-Error", ex)
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End Try
    End Sub

    Private Sub SendCallBack(ByVal asyn As System.IAsyncResult)
        Try
            ' Moving the rest to a work item keeps a send that completes synchronously from
            ' starting the next BeginSend deeper in the same call stack.
            ThreadPool.QueueUserWorkItem(AddressOf SendCallBackProcessing, asyn)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SendCallBackProcessing(ByVal asyn As System.IAsyncResult)
        Try
            If _connection Is Nothing Then Return
            Dim m As Message = CType(asyn.AsyncState, Message)
            Dim size As Integer = _connection.EndSend(asyn)
            ' Socket sends can be partial. If 600 of 1000 remaining bytes went out, Offset moves
            ' by 600 and the same message is sent again from there. The next queued message is
            ' pulled only after this one is fully written.
            If (size < m.Remaining) Then
                'not all data was sent, so send again
                m.Offset += size
                SendBegin(m)
                Return
            End If
            SendFromQueue()
        Catch ex As Exception
            Try
                ' Any failure ends the connection: _sending is cleared and Disconnected is raised.
                ' The inner guard keeps this callback from throwing.
                _sending = False
                Func.LogData("XmppSocket-SendCallBackProcessing-Error", ex)
                CloseConnection()
                RaiseEvent_Disconnected(Nothing)
            Catch
            End Try
        End Try
    End Sub

    Private Sub SendFromQueue()
        Try
            Dim m As Message
            ' Pulling and clearing _sending under one lock means a Send that just queued a message
            ' either sees _sending True, so this loop sends it, or sees False and sends it itself.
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
