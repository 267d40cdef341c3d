Imports System.Net
Imports System.Net.Sockets
Imports BELREDOR.Common.Func
Imports System.Threading

Public Class WinClientSocket
    Inherits OMConnection

#Region "Events Declarations"
    Public Event Connected(ByVal s As WinClientSocket)
    Public Event Received_Anonymous(ByVal sender As OMConnection, ByVal b As Byte())
    Public Event Sent(ByVal sender As OMConnection, ByVal length As Integer)
#End Region

#Region "Connection"
    Private _cSocket As Socket
    Private _useProxyServer As Boolean
    Private _useFileServer As Boolean
    Private _sending As Boolean
    Private ReadOnly _sendLock As New Object

    Private Function IsIPAddress(ByVal addrString As String) As Boolean
        Try
            Dim a As IPAddress = Nothing
            Return IPAddress.TryParse(addrString, a)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' True only means the connect was started; the outcome arrives through Connected or
    ''' ErrorConnection. Returns False if starting throws.
    ''' </summary>
    Public Function Connect(ByVal server As String, ByVal port As Integer) As Boolean
        Try

            _cSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            _sending = False
            Dim connectEventArgs As New SocketAsyncEventArgs()
            ' Without useproxy ,wanted server address and port should be first
            _useProxyServer = False
            connectEventArgs.RemoteEndPoint = New DnsEndPoint(server, port)
            AddHandler connectEventArgs.Completed, AddressOf connectEventArgs_Completed
            If Not _cSocket.ConnectAsync(connectEventArgs) Then
                connectEventArgs_Completed(_cSocket, connectEventArgs)
            End If
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub connectEventArgs_Completed(ByVal sender As Object, ByVal e As SocketAsyncEventArgs)
        Try
            If (e.SocketError = SocketError.Success) Then
                RemoveHandler e.Completed, AddressOf connectEventArgs_Completed
                ' The receive loop starts before Connected is raised, so data the server sends
                ' right away is read.
                ReceiveBegin()
                RaiseEvent Connected(Me)

            Else
                RaiseEvent_ErrorConnection(e)
            End If
        Catch ex As Exception
            RaiseEvent_ErrorConnection(e)
        End Try
    End Sub

    Private Sub connectEventArgs_Error(ByVal sender As Object, ByVal e As SocketAsyncEventArgs)
        Try
            RaiseEvent_ErrorConnection(e)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region


    Private Sub ReceiveBegin()
        Try
            If _cSocket.Connected = False Then
                Return
            End If
            ' Each read gets its own 1024-byte Message, so an array passed to handlers is not
            ' overwritten by the next read.
            Dim m As New Message(SERVER_BUFFER_REC_SIZE)
            _cSocket.BeginReceive(m.Buffer, 0, m.Buffer.Length, SocketFlags.None, _
                                         New AsyncCallback(AddressOf ReceiveCallBack), m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ReceiveCallBack(ByVal asyn As IAsyncResult)
        Dim bytesReceived As Integer = 0

        Try
            Dim m As Message = DirectCast(asyn.AsyncState, Message)
            bytesReceived = _cSocket.EndReceive(asyn)

            If bytesReceived > 0 Then
                ' Trims the buffer to the bytes read, e.g. 300 received gives a 300-byte array.
                m.Length = bytesReceived
                ReceiveCallBackProcessing(m)

                ' The next read starts only after handlers return, so chunks are delivered in
                ' order, one at a time.
                ReceiveBegin()
            End If
        Catch
        End Try
        ' Zero means the peer closed or EndReceive threw before assigning; both are handled as a
        ' disconnect.
        If bytesReceived = 0 Then
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End If
    End Sub

    Private Sub ReceiveCallBackProcessing(ByVal m As Message)
        Try
            ' Checked per chunk: before login data goes to Received_Anonymous, after it to
            ' Received.
            If Me.Authenticated Then
                RaiseEvent_Received(m.Buffer)
            Else
                RaiseEvent Received_Anonymous(Me, m.Buffer)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Overrides Function RemoteEndPoint() As System.Net.IPEndPoint
        Try
            Return _cSocket.RemoteEndPoint
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Overrides Sub CloseConnection()
        ' Setting False raises no authentication event.
        Me.Authenticated = False

        Try
            _cSocket.Close()
        Finally

        End Try
    End Sub

    Public Overrides Function isConnected() As Boolean
        Try
            Return _cSocket.Connected
        Catch
        End Try
    End Function

    Public Overrides Sub Send(ByVal s As String)
        Try
            Send(New Message(s))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Overrides Sub Send(ByVal s As Byte())
        Try
            Send(New Message(s))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Overrides Sub Send(ByVal m As Message)
        Try


            ' When not connected the message is dropped, not queued.
            If _cSocket.Connected Then
                WriteQueueAdd(m)
                SyncLock _sendLock
                    If _sending Then
                        Return
                    End If
                    _sending = True
                End SyncLock
                SendFromQueue()
            End If
        Catch ex As Exception
        End Try

    End Sub

    Public Sub SendBegin(ByVal m As Message)
        Try
            ' Sends from Offset, so a resumed partial send continues where the last one stopped.
            _cSocket.BeginSend(m.Buffer, m.Offset, m.Remaining, SocketFlags.None, _
                AddressOf SendCallBack, m)
        Catch ex As Exception
            Console.WriteLine(CStr(AnonymousConnectionId) + "  --- SendError: " + BytesToString(m.Buffer) + " --- " + ex.Message)
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End Try
    End Sub

    Public Sub SendCallBack(ByVal asyn As IAsyncResult)
        Try
            ' With a non-empty Tag completion runs on the callback thread; with the default empty
            ' Tag it moves to the thread pool.
            If Tag.Length > 0 Then
                SendCallBackProcessing(asyn)
            Else
                ThreadPool.QueueUserWorkItem( _
                                        Sub(a As Object)
                                            Dim x As IAsyncResult = CType(a, IAsyncResult)
                                            SendCallBackProcessing(x)
                                        End Sub, asyn)
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub SendCallBackProcessing(ByVal asyn As IAsyncResult)
        Try
            Dim m As Message = DirectCast(asyn.AsyncState, Message)
            Dim bytestoSend As Integer = _cSocket.EndSend(asyn)


            ' Partial send: the rest goes out before the next queued message. For a 1000-byte
            ' message with 600 sent, Offset becomes 600 and 400 remain.
            If bytestoSend < m.Remaining Then
                m.Offset += bytestoSend
                SendBegin(m)
            Else


                ' The next message starts before Sent is raised, and Sent reports only the last
                ' EndSend count, e.g. 400, not 1000.
                SendFromQueue()

                RaiseEvent Sent(Me, bytestoSend)
            End If
        Catch ex As Exception
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End Try
    End Sub


    Private Sub SendFromQueue()
        Try
            Dim m As Message
            SyncLock _sendLock
                m = WriteQueuePull()
                If m Is Nothing Then
                    _sending = False
                End If
            End SyncLock
            If m IsNot Nothing Then
                SendBegin(m)
            End If
        Catch ex As Exception

        End Try

    End Sub

End Class
