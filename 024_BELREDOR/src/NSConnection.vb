Imports System.Net.WebSockets

Public Class NSConnection

    Private _SessionID As String
    Private _Authenticated As Boolean
    Private _webSocket As WebSocket
    Private _userID As Long
    Private _groups As List(Of String)
    ''' <summary>
    ''' Serialises sends on this socket, since a WebSocket allows only one outstanding SendAsync and
    ''' the subscriber handlers may call Send while an earlier send is still running.
    ''' </summary>
    Private ReadOnly _sendLock As New Threading.SemaphoreSlim(1, 1)
    Public Property SessionID() As String
        Get
            SessionID = _SessionID
        End Get
        Set(value As String)
            _SessionID = value
        End Set
    End Property

    Public Property Authenticated() As Boolean
        Get
            Authenticated = _Authenticated
        End Get
        Set(value As Boolean)
            _Authenticated = value
        End Set
    End Property

    'Event handler that allows clients to observe incoming
    'messages
    Event Received(sender As NSConnection, b As Byte())

    'Event handler that allows clients to observe disconnections
    Event Disconnected(sender As NSConnection)


    ''' <summary>
    ''' Registers the connection in NSConnectionCollection under a new session id, stores the socket
    ''' and then starts the receive loop. Any exception is only logged, so a half-built connection
    ''' can stay registered.
    ''' </summary>
    Public Sub New(webSocket As WebSocket)
        Try
            'Create a session id
            Me.SessionID = NSFunc.CreateSessionId()
            NSConnectionCollection.Add(Me.SessionID, Me)

            'Store the web socket
            Me._webSocket = webSocket

            'Begin listening
            ReceiveBegin()
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles only subscription requests; events with any other name are ignored. A
    ''' deserialisation or conversion error is logged, and the receive loop carries on.
    ''' </summary>
    Private Sub ProcessMessage(w As NSConnection, b As Byte())
        Try
            Dim s = NSFunc.MessageDeserialize(b)

            Select Case s.[event]
                Case "subscribe_all", "subscribe_wall"
                    ' _groups is Nothing only before the first group subscription, so the
                    ' GroupSubscribe handler is attached once. Later group subscriptions just
                    ' append their key, and repeated keys are stored again without harm to
                    ' Contains.
                    If _groups Is Nothing Then
                        _groups = New List(Of String)
                        AddHandler NSSubscriber.GroupSubscribe, AddressOf OnGroupSubscribe
                    End If
                    _groups.Add(s.[event])
                Case "subscribe_user"
                    ' CLng throws on a non-numeric user_id; the exception is caught and logged,
                    ' leaving _userID and the handlers unchanged.
                    _userID = CLng(s.user_id)
                    ' One handler per connection, however often the client subscribes.
                    RemoveHandler NSSubscriber.UserSubscribe, AddressOf OnUserSubscribe
                    AddHandler NSSubscriber.UserSubscribe, AddressOf OnUserSubscribe
            End Select

        Catch ex As Exception
            AppendLog(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Forwards the payload only when this connection's user id is among the recipients. Until
    ''' subscribe_user arrives, _userID holds 0.
    ''' </summary>
    Public Sub OnUserSubscribe(aUserID As Long(), b As Byte())
        Try
            If aUserID.Contains(_userID) Then
                Me.Send(b)
            End If
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Public Sub OnGroupSubscribe(key As String, postedBy As Long, b As Byte())
        Try
            ' Skips messages posted by this connection's own user. For example, with postedBy = 42
            ' and _userID = 42 nothing is sent, even when the key is subscribed.
            If _groups.Contains(key) AndAlso postedBy <> _userID Then
                Me.Send(b)
            End If
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one frame into a 1024-byte buffer, hands it to ProcessMessage and then calls itself to
    ''' wait for the next frame. The loop ends through CloseConnection on a non-open state, a close
    ''' frame or any exception.
    ''' </summary>
    Private Async Sub ReceiveBegin()

        Try
            If _webSocket.State <> WebSocketState.Open Then
                Me.CloseConnection()
                Exit Try
            End If

            Dim buff(1023) As Byte
            Dim received As WebSocketReceiveResult =
            Await _webSocket.ReceiveAsync(New ArraySegment(Of Byte)(buff),
                                          Threading.CancellationToken.None)

            If received.MessageType = WebSocketMessageType.Close Then
                Me.CloseConnection()
                Exit Try
            End If

            ' The received byte count is passed as a Short, so a count above 32767 would overflow.
            Dim b As Byte() = NSFunc.TrimBytes(New ArraySegment(Of Byte)(buff, 0, received.Count).Array, CShort(received.Count))

            ProcessMessage(Me, b)

            ReceiveBegin()
        Catch
            Me.CloseConnection()
        End Try

    End Sub

    ''' <summary>
    ''' Async Sub: callers neither wait for the send nor see its errors, because every exception is
    ''' swallowed. Release sits in Finally so a failed send cannot leave the lock held.
    ''' </summary>
    Public Async Sub Send(b As Byte())
        Try
            Await _sendLock.WaitAsync()
            Try
                Await _webSocket.SendAsync(New ArraySegment(Of Byte)(b, 0, b.Count),
                                           WebSocketMessageType.Text,
                                           True, Threading.CancellationToken.None)
            Finally
                _sendLock.Release()
            End Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs the close handshake, whose failure is logged without stopping, then disposes the socket
    ''' and raises Disconnected. After that it detaches both subscriber handlers, so the publishers
    ''' stop calling this instance, and removes it from the collection.
    ''' </summary>
    Public Async Sub CloseConnection()
        Try
            Try
                Await _webSocket.CloseAsync(WebSocketCloseStatus.NormalClosure, "",
                                            Threading.CancellationToken.None)
            Catch ex As Exception
                AppendLog(ex)
            End Try
            _webSocket.Dispose()

            RaiseEvent Disconnected(Me)

            RemoveHandler NSSubscriber.GroupSubscribe, AddressOf OnGroupSubscribe
            RemoveHandler NSSubscriber.UserSubscribe, AddressOf OnUserSubscribe

            NSConnectionCollection.Remove(Me.SessionID)

        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

End Class
