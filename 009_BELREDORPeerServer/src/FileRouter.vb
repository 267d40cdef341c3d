' Relays one file transfer between a sending connection and one or more receiving connections, or
' writes the incoming chunks to disk so they can be delivered later. The FromUser setter chooses
' which Received handlers to attach, based on the file name, the recipient count and the
' online/offline keys. So RecipientCount, FileName, TempFileName and those keys must be set before
' the sender is added. AddToUser collects receivers, and InvokeCheck fires the SEND_START callback
' once, guarded by _sendLock and _requestSent. CloseTransfer closes the file, sends the CLOSED
' callback, closes every connection, drops the user maps and raises Closed.
Imports BELREDOR.Common
Imports System.Timers

Class FileRouter

    ''' <summary>
    ''' Raised at the end of CloseTransfer with the file key, so the owner can drop this router.
    ''' </summary>
    Public Event Closed(ByVal filekey As String)
    Friend Enum Transfer_Event
        SEND_START
        CLOSED
    End Enum
    ''' <summary>
    ''' Raised together with OfflineFileWritten once the bytes written reach FileLength.
    ''' </summary>
    Public Event OnlineFileWritten(ByVal fleRouter As FileRouter, ByVal companyID As Short, ByVal from As String, ByVal [to] As String, ByVal filename As String, ByVal orgFilename As String)
    Public Event OfflineFileWritten(ByVal fleRouter As FileRouter, ByVal companyID As Short, ByVal from As String, ByVal [to] As String, ByVal filename As String, ByVal orgFilename As String)
    Public C_Id As Integer
    Public ToUserKey As String
    Public OfflineUsersKey As String
    Public OnlineUserKey As String

    ''' <summary>
    ''' Callback to the sending side: InvokeRequestSender passes SEND_START with the sender user,
    ''' and CloseTransfer passes CLOSED with Nothing as the from user.
    ''' </summary>
    Public Delegate Function MessageToSender(ByVal sender As User, ByVal from As User, ByVal dest As String, ByVal fileKey As String, ByVal e As Transfer_Event, ByVal companyID As Integer) As Boolean

    Protected _fromUser As User
    ''' <summary>
    ''' Receivers keyed by User.Key; their count is compared with _recipientCount to decide when to
    ''' start, and CloseTransfer sets the map to Nothing.
    ''' </summary>
    Protected _toUsers As New SafeDictionary(Of String, User)
    ''' <summary>
    ''' Receivers added through AddLateToUser; SendtoAll feeds them live chunks, but they never
    ''' count toward starting the transfer.
    ''' </summary>
    Protected _lateToUsers As New SafeDictionary(Of String, User)
    ''' <summary>
    ''' Set by AddToUser only when exactly one recipient is expected; it is the only target of
    ''' sendtoSingleUser.
    ''' </summary>
    Protected _toSingleUser As User
    Protected _sender As User
    ''' <summary>
    ''' Expected number of receivers; RemoveToConnection lowers it by one for each removal.
    ''' </summary>
    Protected _recipientCount As Integer = 0

    Private _fileKey As String
    Private _timer As Timer
    Private _transferStarted As Boolean = False
    Private _requestSender As MessageToSender

    Private _lsUserFrom As String = ""
    ''' <summary>
    ''' Timer interval in milliseconds, so by default the start request waits 5 seconds for more
    ''' receivers.
    ''' </summary>
    Private _waitInterval As Short = 5000
    '1 toUserKey => 1 fileName
    Private _fileName As String
    Private _orgFileName As String
    Private _tempFileName As String
    Private _tempToUserKey As String
    Private _fileLength As Long
    ''' <summary>
    ''' Checked and set under _sendLock so the start request goes out at most once.
    ''' </summary>
    Private _requestSent As Boolean
    Private ReadOnly _sendLock As New Object
    Private received As Byte()

    Private _isValidFilePacket As Boolean = False
    Private _fileStream As System.IO.FileStream
    ''' <summary>
    ''' Running byte total shared by both disk writers and compared against _fileLength.
    ''' </summary>
    Private _bytesTransmitted As Long
    Public Property EncFileSize As Long
    Public Property EncFileKey As String
    Public Property OriginalFileKey As String

    Public ReadOnly Property FileKey As String
        Get
            Return _fileKey
        End Get
    End Property

    Public Property FileName As String
        Get
            Return _fileName
        End Get
        Set(ByVal value As String)
            _fileName = value
        End Set
    End Property

    Public Property OrgFileName As String
        Get
            Return _orgFileName
        End Get
        Set(ByVal value As String)
            _orgFileName = value
        End Set
    End Property

    Public Property TempFileName As String
        Get
            Return _tempFileName
        End Get
        Set(ByVal value As String)
            _tempFileName = value
        End Set
    End Property

    Public Property TempToUserKey As String
        Get
            Return _tempToUserKey
        End Get
        Set(ByVal value As String)
            _tempToUserKey = value
        End Set
    End Property

    Public Property FileLength As Long
        Get
            Return _fileLength
        End Get
        Set(ByVal value As Long)
            _fileLength = value
        End Set
    End Property

    ''' <summary>
    ''' Lets a caller write router(key) to ask whether that key is a current receiver.
    ''' </summary>
    Default Public ReadOnly Property ContainsToUser(ByVal toKey) As Boolean
        Get
            Return _toUsers.ContainsKey(toKey)
        End Get
    End Property

    Public Property FromUser() As User
        Get
            Return _fromUser
        End Get
        Set(ByVal value As User)
            _fromUser = value
            ' With a file name, chunks go straight to that file; otherwise one expected recipient
            ' gets direct forwarding, several get broadcast, and a count of zero attaches no
            ' forwarding handler.
            If Not String.IsNullOrEmpty(_fileName) Then
                AddHandler _fromUser.Received, AddressOf SenderOnReceivedtoOffline
            Else
                If _recipientCount = 1 Then
                    AddHandler _fromUser.Received, AddressOf ValidPacketSenderOnReceived
                ElseIf _recipientCount > 1 Then
                    AddHandler _fromUser.Received, AddressOf ValidPacketSenderOnReceivedtoALL
                End If
            End If

            ' This handler can be added on top of a forwarding one, so a chunk is both relayed
            ' live and written to the temp file. A route with a file name has its own writer.
            If String.IsNullOrEmpty(_fileName) AndAlso (Not String.IsNullOrEmpty(OfflineUsersKey) OrElse Not String.IsNullOrEmpty(OnlineUserKey)) Then
                If Not String.IsNullOrEmpty(_tempFileName) Then
                    ' The folder is created ahead of time so the FileMode.Create open in
                    ' SenderOnReceivedtoGroupOffline does not meet a missing directory.
                    Dim fileParentPath = IO.Path.GetDirectoryName(_tempFileName)
                    If Not IO.Directory.Exists(fileParentPath) Then
                        IO.Directory.CreateDirectory(fileParentPath)
                    End If
                End If
                AddHandler _fromUser.Received, AddressOf SenderOnReceivedtoGroupOffline
            End If

            ' Losing the sender always ends the whole transfer.
            AddHandler _fromUser.Disconnected, AddressOf SenderOnDisconnected
            ' For a key ending in "1" with no request sent yet, the start check runs now instead
            ' of waiting for a receiver to join.
            If Right(_fileKey, 1) = "1" And _requestSent = False Then
                InvokeCheck()
            End If

        End Set
    End Property

    Public Property RecipientCount() As Integer
        Get
            Return _recipientCount
        End Get
        Set(ByVal value As Integer)
            _recipientCount = value
            ' This only detaches the single-receiver handler; it does not attach the broadcast
            ' one.
            If (_recipientCount > 1 And Not _fromUser Is Nothing) Then
                RemoveHandler _fromUser.Received, AddressOf ValidPacketSenderOnReceived
            End If
        End Set
    End Property

    Public Property TransferStarted() As Boolean
        Get
            Return _transferStarted
        End Get
        Set(ByVal value As Boolean)
            _transferStarted = value
        End Set
    End Property

    Public Property LSUserFrom() As String
        Get
            Return _lsUserFrom
        End Get
        Set(ByVal value As String)
            _lsUserFrom = value
        End Set
    End Property

    Public Property WaitInerval() As Short
        Get
            Return _waitInterval
        End Get
        Set(ByVal value As Short)
            _waitInterval = value
        End Set
    End Property

    Public Property IsValidFilePacket() As Boolean
        Get
            Return _isValidFilePacket
        End Get
        Set(ByVal value As Boolean)
            _isValidFilePacket = value
        End Set
    End Property

    Public Property RequestSent() As String
        Get
            Return _requestSent
        End Get
        Set(ByVal value As String)
            _requestSent = value
        End Set
    End Property

    ''' <summary>
    ''' The sender given here is the first argument of every callback, and OriginalFileKey keeps the
    ''' key as constructed.
    ''' </summary>
    Public Sub New(ByVal sender As User, ByVal fileKey As String, ByVal MessageToSenderDelegate As MessageToSender)
        _sender = sender
        _fileKey = fileKey
        Me.OriginalFileKey = fileKey
        _requestSender = MessageToSenderDelegate
    End Sub

    Overridable Sub AddFromUser(ByVal fUser As User)
        Me.FromUser = fUser
    End Sub

    Overridable Function AddToUser(ByVal tUser As User) As Boolean
        Try
            If _transferStarted Then '_transferStarted is true when this FileRoute object is on Closing process
                ' A receiver arriving during closing is disconnected and rejected with False.
                tUser.CloseConnection()
                Return False
            End If
            AddHandler tUser.Disconnected, AddressOf ReceiverOnDisconnected
            ' Data from a receiver is relayed back to the sender only for valid file packets and
            ' never for the "CS" key.
            If Me.IsValidFilePacket() And tUser.Key <> "CS" Then
                AddHandler tUser.Received, AddressOf ReceiverOnReceived
            End If
            ' For a duplicate key the first User stays in the map, although handlers were already
            ' attached to the new one.
            If Not _toUsers.ContainsKey(tUser.Key) Then
                _toUsers.Add(tUser.Key, tUser)
            End If

            ' With several expected recipients _toSingleUser stays unset and forwarding goes
            ' through SendtoAll.
            If _recipientCount = 1 Then
                _toSingleUser = tUser
            End If
            InvokeCheck()
            Return True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Unlike AddToUser, there is no closing check and no InvokeCheck, so late receivers never
    ''' trigger or delay the start.
    ''' </summary>
    Overridable Function AddLateToUser(ByVal tUser As User) As Boolean
        Try
            AddHandler tUser.Disconnected, AddressOf ReceiverOnDisconnected
            If Me.IsValidFilePacket() Then
                AddHandler tUser.Received, AddressOf ReceiverOnReceived
            End If

            If Not _lateToUsers.ContainsKey(tUser.Key) Then
                _lateToUsers.Add(tUser.Key, tUser)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Example: 3 expected and 3 joined sends now; 3 expected and 1 joined starts the timer; 1
    ''' expected and 0 joined does nothing; 0 expected with none joined sends at once.
    ''' </summary>
    Sub InvokeCheck()
        Try
            If (_recipientCount = _toUsers.Count) Then
                Me.InvokeRequestSender()
            ElseIf (_timer Is Nothing And _recipientCount > 1 And _toUsers.Count > 0) Then '_Count>More 2 user that sent file
                ' The timer is created only once, so later joins do not restart the wait, and
                ' InvokeRequestSender stops it when it fires.
                _timer = New Timer
                _timer.Enabled = True
                _timer.Interval = _waitInterval
                AddHandler _timer.Elapsed, AddressOf Me.InvokeRequestSender
            End If
        Catch ex As Exception

            Func.LogData(ex)
        End Try
    End Sub

    Private Sub InvokeRequestSender()
        Try
            ' The lock makes the check and the set one step, so the timer thread and an AddToUser
            ' call cannot both send.
            SyncLock _sendLock
                If _requestSent Then Return
                _requestSent = True
            End SyncLock
            If Not _timer Is Nothing Then
                ' System.Timers.Timer repeats by default, so it is stopped to keep Elapsed from
                ' firing again.
                _timer.Stop()
                _timer.Enabled = False
            End If

            If Not _requestSender Is Nothing Then
                ' _fromUser can still be Nothing here if receivers were complete before the sender
                ' was set.
                _requestSender.Invoke(_sender, _fromUser, _lsUserFrom, _fileKey, Transfer_Event.SEND_START, Me.C_Id)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes and drops one receiver, lowering the expected count even if the key is missing or
    ''' closing throws. Example: with 2 receivers, removing one leaves 1 and the transfer goes on;
    ''' removing the last gives 0 and CloseTransfer runs. After a close, _toUsers is Nothing and
    ''' count stays -1, so no second close happens.
    ''' </summary>
    Public Sub RemoveToConnection(ByVal userKey As String)
        Try
            Dim count As Integer = -1
            Try
                If _toUsers.ContainsKey(userKey) Then
                    _toUsers.Item(userKey).CloseConnection()
                    _toUsers.Remove(userKey)
                End If

            Catch
            Finally
                _recipientCount -= 1
                If Not IsNothing(_toUsers) Then
                    count = _toUsers.Count
                End If
            End Try
            If count = 0 Then Me.CloseTransfer()
        Catch ex As Exception

        End Try
    End Sub

#Region "   Sender / Send to Receivers    "
    Private Sub ValidPacketSenderOnReceived(ByVal s As User, ByVal b() As Byte)
        Try

            Me.sendtoSingleUser(b)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ValidPacketSenderOnReceivedtoALL(ByVal s As User, ByVal b() As Byte)
        Try
            Me.SendtoAll(b)
        Catch ex As Exception
        End Try
    End Sub


    Private Sub SenderOnReceivedtoOffline(ByVal s As User, ByVal b() As Byte)
        Try
            ' The file is created on the first chunk, and FileMode.Create overwrites any existing
            ' file of that name.
            If _fileStream Is Nothing Then _fileStream = New IO.FileStream(_fileName, IO.FileMode.Create)
            _fileStream.Write(b, 0, b.Length)
            _bytesTransmitted += b.Length
            ' Whole chunks are written, so the total can pass the length. Example: FileLength 1000
            ' with chunks of 600 and 600 gives 1200, which ends the transfer.
            If _bytesTransmitted >= _fileLength Then
                ' Closing comes before the events so the file is closed when handlers read it;
                ' this also sends CLOSED and closes every connection.
                Me.CloseTransfer()
                RaiseEvent OnlineFileWritten(Me, Me.C_Id, Me.OnlineUserKey, Me.ToUserKey, _fileName, _orgFileName)
                RaiseEvent OfflineFileWritten(Me, Me.C_Id, Me._lsUserFrom, Me.ToUserKey, _fileName, _orgFileName)
            End If
        Catch ex As Exception
            ' A failed write ends the transfer, which also closes the file.
            Func.LogData(ex)
            Me.CloseTransfer()
        End Try
    End Sub

    ''' <summary>
    ''' Writes a copy of each chunk to the temp file, alongside any live forwarding handler attached
    ''' in FromUser.
    ''' </summary>
    Private Sub SenderOnReceivedtoGroupOffline(ByVal s As User, ByVal b() As Byte)
        Try
            If _fileStream Is Nothing Then _fileStream = New IO.FileStream(Me._tempFileName, IO.FileMode.Create)
            _fileStream.Write(b, 0, b.Length)
            _bytesTransmitted += b.Length
            If _bytesTransmitted >= _fileLength Then
                ' With no live receivers left, the router fully closes; otherwise only the file is
                ' closed so forwarding to connected receivers continues.
                If Me._toUsers Is Nothing OrElse Me._toUsers.Count = 0 Then
                    Me.CloseTransfer()
                Else
                    CloseFileStream()
                End If
                RaiseEvent OnlineFileWritten(Me, Me.C_Id, Me.OnlineUserKey, Me.ToUserKey, _tempFileName, _orgFileName)
                ' The offline event uses OfflineUsersKey as the recipient, while the online event
                ' uses ToUserKey.
                RaiseEvent OfflineFileWritten(Me, Me.C_Id, Me._lsUserFrom, Me.OfflineUsersKey, _tempFileName, _orgFileName)
            End If
        Catch
        End Try
    End Sub

    Private Sub SendtoAll(ByVal b() As Byte)
        Try
            If Me._toUsers Is Nothing Then Return
            ' Looping over a snapshot keeps concurrent adds or removals from breaking the loop,
            ' and each send is caught on its own so one failing receiver does not stop the rest.
            Dim toUsers = Me._toUsers.Copy
            For i = 0 To toUsers.Length - 1
                Dim toUser As User = toUsers(i)
                Try
                    toUser.Send(b)
                Catch ex As Exception

                End Try
            Next
            Dim lateToUsers = Me._lateToUsers.Copy
            For i = 0 To lateToUsers.Length - 1
                Dim toUser As User = lateToUsers(i)
                Try
                    toUser.Send(b)
                Catch ex As Exception

                End Try
            Next
        Catch
        End Try
    End Sub

    Public Sub sendtoSingleUser(ByVal b() As Byte)
        Try
            ' If no single receiver was set, the exception is swallowed and the chunk is not
            ' delivered.
            _toSingleUser.Send(b)
        Catch
        End Try
    End Sub

    Private Sub SenderOnDisconnected(ByVal s As User, ByVal e As EventArgs)
        Try
            Me.CloseTransfer()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "   Receiver / Send to Sender   "
    Private Sub ReceiverOnDisconnected(ByVal s As User, ByVal e As EventArgs)
        Try
            ' VB compares Nothing as an empty string here, so this branch means a file-writing
            ' route, where any receiver disconnect closes everything.
            If Me._fileName <> Nothing Then
                Me.CloseTransfer()
            Else
                ' If the sender is gone, nothing is done here; the sender's own disconnect handler
                ' closes the transfer.
                If _fromUser Is Nothing Then Return
                If (_fromUser.isConnected) Then
                    Me.RemoveToConnection(s.Key)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ReceiverOnReceived(ByVal s As User, ByVal b() As Byte)
        Try
            Me.sendtoSenderUser(b)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub sendtoSenderUser(ByVal b() As Byte)
        Try
            ' After CloseTransfer, _fromUser is Nothing and the send error is swallowed.
            _fromUser.Send(b)
        Catch
        End Try
    End Sub

#End Region

#Region "   Close Connections   "
    Overridable Sub CloseTransfer(Optional ByVal requestSender As Boolean = True)
        Try
            ' Pass requestSender False to skip the CLOSED callback, for example when the sender
            ' itself asked to close the stream.
            Me.CloseFileStream()
            'requestSender is true when the Sender send Close Stream packet 
            If _fromUser Is Nothing And _toUsers Is Nothing Then Return
            Try
                If requestSender Then
                    _requestSender.Invoke(_sender, Nothing, _lsUserFrom, _fileKey, Transfer_Event.CLOSED, Me.C_Id)
                End If
                If Not _fromUser Is Nothing Then
                    ' Only the single-receiver and disconnect handlers are detached from the
                    ' sender before its connection closes.
                    RemoveHandler _fromUser.Received, AddressOf ValidPacketSenderOnReceived
                    RemoveHandler _fromUser.Disconnected, AddressOf SenderOnDisconnected
                    _fromUser.CloseConnection()
                    _fromUser = Nothing
                End If
                If Not _toUsers Is Nothing Then
                    Dim toUsers = Me._toUsers.Copy
                    For i = 0 To toUsers.Length - 1
                        Dim toUser As User = toUsers(i)
                        RemoveHandler toUser.Received, AddressOf ReceiverOnReceived
                        toUser.CloseConnection()
                    Next
                    _toUsers.Clear()
                    ' Setting the map to Nothing marks the router closed for the Is Nothing checks
                    ' in other methods.
                    _toUsers = Nothing
                End If
                If Not _lateToUsers Is Nothing Then
                    Dim lateToUsers = Me._lateToUsers.Copy
                    For i = 0 To lateToUsers.Length - 1
                        Dim toUser As User = lateToUsers(i)
                        RemoveHandler toUser.Received, AddressOf ReceiverOnReceived
                        toUser.CloseConnection()
                    Next
                    _lateToUsers.Clear()
                    _lateToUsers = Nothing
                End If

            Catch
            End Try
            ' Raised even if the cleanup above threw, since that inner Try swallows its errors.
            RaiseEvent Closed(_fileKey)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub CloseFileStream()
        ' Close errors are swallowed so CloseTransfer and the write handlers can carry on.
        Try
            If Not _fileStream Is Nothing Then
                _fileStream.Close()
                _fileStream.Dispose()
            End If
        Catch
        End Try
    End Sub
#End Region

End Class
