Imports BELREDOR.ValvaTec
Namespace OMUser
Public Class FileRouter
    Implements IDisposable

    ''' <summary>
    ''' Raised at the end of CloseTransfer with the file key, in its own Try block, so it still
    ''' fires when closing the connections threw; it is not raised when CloseTransfer returns early
    ''' because both the sender and the receiver set are already Nothing.
    ''' </summary>
    Public Event Closed As ClosedEventHandler
    Public Delegate Sub ClosedEventHandler(ByVal filekey As String)
    ''' <summary>
    ''' Raised from the disk-writing handlers once the byte count reaches FileLength; it passes
    ''' OnlineUserKey as the "from" value.
    ''' </summary>
    Public Event OnlineFileWritten As OnlineFileWrittenEventHandler
    Public Delegate Sub OnlineFileWrittenEventHandler(ByVal fleRouter As FileRouter, ByVal companyID As Short, ByVal from As String, ByVal [to] As String, ByVal filename As String, ByVal orgFilename As String)

    ''' <summary>
    ''' Raised right after OnlineFileWritten with the same file names; it passes LSUserFrom as the
    ''' "from" value, and in the group path OfflineUsersKey as the "to" value.
    ''' </summary>
    Public Event OfflineFileWritten As OfflineFileWrittenEventHandler
    Public Delegate Sub OfflineFileWrittenEventHandler(ByVal fleRouter As FileRouter, ByVal companyID As Short, ByVal from As String, ByVal [to] As String, ByVal filename As String, ByVal orgFilename As String)
    ''' <summary>
    ''' The callback gets SEND_START once, when the receivers are ready, and CLOSED from
    ''' CloseTransfer with a Nothing "from" user; this class ignores its Boolean result.
    ''' </summary>
    Public Delegate Function MessageToSender(ByVal sender As User, ByVal from As User, ByVal dest As String, ByVal fileKey As String, ByVal e As Transfer_Event, ByVal companyID As Integer) As Boolean

    Public Enum Transfer_Event
        SEND_START
        CLOSED
    End Enum
    Protected _fromUser As User

    ''' <summary>
    ''' Regular receivers are keyed by User.Key, and their count is compared with _recipientCount to
    ''' decide readiness; CloseTransfer and Dispose set this field to Nothing, so readers check for
    ''' Nothing first.
    ''' </summary>
    Protected _toUsers As New SafeDictionary(Of String, User)
    ''' <summary>
    ''' Late receivers get broadcast copies in SendtoAll but do not count toward readiness, and
    ''' removing one does not lower _recipientCount.
    ''' </summary>
    Protected _lateToUsers As New SafeDictionary(Of String, User)
    ''' <summary>
    ''' The relay target for single-recipient mode; AddToUser sets it only while _recipientCount is
    ''' 1, so the latest receiver added at that time wins.
    ''' </summary>
    Protected _toSingleUser As User
    ''' <summary>
    ''' This is the connection given to the constructor and passed as the first callback argument;
    ''' it is separate from _fromUser, which carries the file bytes.
    ''' </summary>
    Protected _sender As User
    Protected _recipientCount As Integer = 0
    Dim _fileKey As String
    ''' <summary>
    ''' This delays SEND_START; it is replaced rather than reused, and StopTimer disposes it and
    ''' resets it to Nothing.
    ''' </summary>
    Dim _timer As Timers.Timer
    Private _transferStarted As Boolean = False
    Dim _requestSender As MessageToSender
    Dim _lsUserFrom As String = ""
    ''' <summary>
    ''' The wait in milliseconds while fewer receivers than expected have joined; because the field
    ''' is a Short it can hold at most 32767.
    ''' </summary>
    Dim _waitInterval As Short = 5000
    Dim _fileName As String
    Dim _orgFileName As String
    Dim _tempFileName As String
    Dim _tempToUserKey As String
    Dim _fileLength As Long
    ''' <summary>
    ''' Guards against sending SEND_START twice; InvokeRequestSender reads and sets it under
    ''' _sendLock.
    ''' </summary>
    Dim _requestSent As Boolean
    Private ReadOnly _sendLock As New Object
    Dim received As Byte()
    Dim _isValidFilePacket As Boolean = False
    Dim _fileStream As IO.FileStream
    ''' <summary>
    ''' A running total of the bytes received from the sender; the disk-writing and byte-counting
    ''' handlers compare it with _fileLength to detect completion.
    ''' </summary>
    Dim _bytesTransmitted As Long

    Public C_Id As Integer
    Public ToUserKey As String
    Public OfflineUsersKey As String
    Public OnlineToUsersKey As String ' This variable only in case of Router for Sending File from desktop to multiple users whose lastStatus is Online.
    Public OnlineUserKey As String
    Public FromResource As String
    Public IsChatroom As Boolean
    Public IsGroupFile As Boolean
    Public SID As String
    Public ESID As String
    Public Arg1 As String
    Public Property EncFileSize As Long
    Public Property EncFileKey As String
    Public Property OriginalFileKey As String
    Public Property PluginID As String
    Public Property ChatRoomkey As String
    Public Property IsDownloadFile As Boolean
    Public Property IsRetryFile As Boolean
    Public Property FileDescription As String
    Public Property CustomFolder As String
    Public Property IsCalendarFile As Boolean
    Public Property IsDriveFile As Boolean
    Public Property RemoteServerID As Long
    Public Property MessageID As String
    Public Property DriveVersionKey As String


    Public ReadOnly Property FileKey() As String
        Get
            Return _fileKey
        End Get
    End Property

    Public Property FileName() As String
        Get
            Return _fileName
        End Get
        Set(ByVal value As String)
            _fileName = value
        End Set
    End Property

    Public Property OrgFileName() As String
        Get
            Return _orgFileName
        End Get
        Set(ByVal value As String)
            _orgFileName = value
        End Set
    End Property
    Public Property TempFileName() As String
        Get
            Return _tempFileName
        End Get
        Set(ByVal value As String)
            _tempFileName = value
        End Set
    End Property

    Public Property TempToUserKey() As String
        Get
            Return _tempToUserKey
        End Get
        Set(ByVal value As String)
            _tempToUserKey = value
        End Set
    End Property
    Public Property FileLength() As Long
        Get
            Return _fileLength
        End Get
        Set(ByVal value As Long)
            _fileLength = value
        End Set
    End Property

    ''' <summary>
    ''' Only regular receivers are checked; a key held only in the late set returns False.
    ''' </summary>
    Default Public ReadOnly Property ContainsToUser(ByVal toKey) As Boolean
        Get
            Return _toUsers.ContainsKey(toKey)
        End Get
    End Property

    ''' <summary>
    ''' The setter reads FileName, TempFileName, FileLength, OfflineUsersKey, OnlineUserKey,
    ''' RecipientCount and IsValidFilePacket once and wires handlers from them, so those values must
    ''' be set before the sender is assigned.
    ''' </summary>
    Public Property FromUser() As User
        Get
            Return _fromUser
        End Get
        Set(ByVal value As User)
            Try
                _fromUser = value

                ' A non-empty file name means the incoming bytes go to that file. Otherwise the
                ' recipient count picks single or broadcast relay, and IsValidFilePacket picks
                ' whether chunks are forwarded unchanged or reassembled first; with a count of 0
                ' no relay handler is attached.
                If Not String.IsNullOrEmpty(_fileName) Then
                    AddHandler _fromUser.Received, AddressOf SenderOnReceivedtoOffline
                Else
                    If _recipientCount = 1 Then
                        If IsValidFilePacket Then
                            AddHandler _fromUser.Received, AddressOf ValidPacketSenderOnReceived
                        Else
                            AddHandler _fromUser.Received, AddressOf SenderOnReceived
                        End If
                    ElseIf _recipientCount > 1 Then
                        If IsValidFilePacket Then
                            AddHandler _fromUser.Received, AddressOf ValidPacketSenderOnReceivedtoALL
                        Else
                            AddHandler _fromUser.Received, AddressOf SenderOnReceivedtoALL
                        End If
                    End If
                End If

                ' This condition is checked on its own, after the handler chosen above. When it
                ' holds, SenderOnReceivedtoGroupOffline also gets every chunk and writes it to the
                ' temp file, whose folder is created first so the FileStream can open.
                If Not String.IsNullOrEmpty(OfflineUsersKey) OrElse (String.IsNullOrEmpty(_fileName) AndAlso Not String.IsNullOrEmpty(OnlineUserKey)) Then
                    If Not String.IsNullOrEmpty(_tempFileName) Then
                        Dim tempDirectoryName As String = IO.Path.GetDirectoryName(_tempFileName)
                        If Not IO.Directory.Exists(tempDirectoryName) Then
                            IO.Directory.CreateDirectory(tempDirectoryName)
                        End If
                    End If
                    AddHandler _fromUser.Received, AddressOf SenderOnReceivedtoGroupOffline
                Else
                    ' With a known length and no file name, the bytes are only counted, so the
                    ' sender side closes once FileLength is reached.
                    If _fileLength > 0 AndAlso String.IsNullOrEmpty(_fileName) Then AddHandler _fromUser.Received, AddressOf SenderOnReceivedBytesCalculator
                End If
                AddHandler _fromUser.Disconnected, AddressOf SenderOnDisconnected
                ' A key ending in "1" triggers a readiness check now, because receivers may
                ' already have joined before the sender arrived.
                If Right(_fileKey, 1) = "1" And Not _requestSent Then
                    InvokeCheck()
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Raising the count above 1 detaches the single-recipient handlers so a sender wired earlier
    ''' stops relaying to _toSingleUser; broadcast handlers are attached only by the FromUser
    ''' setter.
    ''' </summary>
    Public Property RecipientCount() As Integer
        Get
            Return _recipientCount
        End Get
        Set(ByVal value As Integer)
            Try
                _recipientCount = value
                If _recipientCount > 1 And _fromUser IsNot Nothing Then
                    RemoveHandler _fromUser.Received, AddressOf SenderOnReceived
                    RemoveHandler _fromUser.Received, AddressOf ValidPacketSenderOnReceived
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Once this is True, AddToUser closes and rejects any new regular receiver.
    ''' </summary>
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

    ''' <summary>
    ''' The period of the waiting timer that InvokeCheck starts while the receiver set is
    ''' incomplete.
    ''' </summary>
    Public Property WaitInerval() As Short
        Get
            Return _waitInterval
        End Get
        Set(ByVal value As Short)
            _waitInterval = value
        End Set
    End Property

    ''' <summary>
    ''' When True, sender chunks are forwarded without reassembly and receivers' bytes are relayed
    ''' back to the sender; FromUser, AddToUser and AddLateToUser read it when they run.
    ''' </summary>
    Public Property IsValidFilePacket() As Boolean
        Get
            Return _isValidFilePacket
        End Get


        Set(ByVal value As Boolean)
            _isValidFilePacket = value
        End Set
    End Property

    Public Property RequestSent() As Boolean
        Set(ByVal value As Boolean)
            _requestSent = value
        End Set
        Get
            Return _requestSent
        End Get
    End Property
    Public Sub New(ByVal sender As User, ByVal fileKey As String, ByVal MessageToSenderDelegate As MessageToSender)
        Me.New(sender, fileKey, fileKey, MessageToSenderDelegate)
    End Sub

    ''' <summary>
    ''' An empty or Nothing orgFileKey falls back to fileKey; for example, New(u, "abc1", "", cb)
    ''' leaves OriginalFileKey as "abc1".
    ''' </summary>
    Public Sub New(ByVal sender As User, ByVal fileKey As String, ByVal orgFileKey As String, ByVal MessageToSenderDelegate As MessageToSender)
        _sender = sender
        _fileKey = fileKey
        OriginalFileKey = orgFileKey
        If String.IsNullOrEmpty(OriginalFileKey) Then
            OriginalFileKey = fileKey
        End If
        _requestSender = MessageToSenderDelegate
    End Sub
    Public Overridable Sub AddFromUser(ByVal fUser As User)
        FromUser = fUser
    End Sub

    ''' <summary>
    ''' Any exception ends the function with the default result, False.
    ''' </summary>
    Public Overridable Function AddToUser(ByVal tUser As User) As Boolean
        Try
            If _transferStarted Then
                tUser.CloseConnection()
                Return False
            End If
            AddHandler tUser.Disconnected, AddressOf ReceiverOnDisconnected
            ' A receiver's bytes go back to the sender only in valid-packet mode and never for the
            ' key "CS".
            If IsValidFilePacket And tUser.Key <> "CS" Then AddHandler tUser.Received, AddressOf ReceiverOnReceived

            If Not _toUsers.ContainsKey(tUser.Key) Then
                _toUsers.Add(tUser.Key, tUser)
            End If

            If _recipientCount = 1 Then
                _toSingleUser = tUser
            End If
            ' Each added receiver re-runs the readiness check, which may send SEND_START or start
            ' a timer.
            InvokeCheck()
            Return True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Late receivers skip the TransferStarted check and the readiness check, so they can join a
    ''' transfer that is already running.
    ''' </summary>
    Public Overridable Function AddLateToUser(ByVal tUser As User) As Boolean
        Try
            AddHandler tUser.Disconnected, AddressOf ReceiverOnDisconnected

            If IsValidFilePacket Then AddHandler tUser.Received, AddressOf ReceiverOnReceived
            If Not _lateToUsers.ContainsKey(tUser.Key) Then
                _lateToUsers.Add(tUser.Key, tUser)
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' For example, with a count of 3 the first join starts the WaitInerval timer; when the third
    ''' joins the counts match and a 500 ms timer replaces it. A count of 1 on a non-group file
    ''' sends at once. A receiver that joins after SEND_START still meets a set _requestSent, so
    ''' nothing is sent again.
    ''' </summary>
    Public Sub InvokeCheck()

        Try
            If _recipientCount = _toUsers.Count() Then
                If _recipientCount = 1 AndAlso Not IsGroupFile Then
                    InvokeRequestSender()
                Else
                    ' The waiting timer is discarded first, so only the short timer can fire.
                    StopTimer()
                    _timer = New Timers.Timer()
                    _timer.Enabled = True
                    _timer.Interval = 500
                    AddHandler _timer.Elapsed, AddressOf InvokeRequestSender
                End If
            Else
                ' A timer starts only on the first partial join; later joins leave it running, so
                ' the wait counts from the first receiver. If it elapses first, SEND_START goes
                ' out with fewer receivers.
                If (_timer Is Nothing And _recipientCount > 1 And _toUsers.Count > 0) Then
                    _timer = New Timers.Timer()
                    _timer.Enabled = True
                    _timer.Interval = _waitInterval
                    AddHandler _timer.Elapsed, AddressOf InvokeRequestSender
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when no timer exists; resetting _timer to Nothing lets InvokeCheck's Is Nothing
    ''' test start a new one.
    ''' </summary>
    Private Sub StopTimer()
        Try
            If _timer IsNot Nothing Then
                _timer.Stop()
                _timer.Enabled = False
                _timer.Dispose()
                _timer = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The test-and-set runs under a lock because the timer thread and a thread adding a receiver
    ''' can both reach this method; the callback runs outside the lock.
    ''' </summary>
    Private Sub InvokeRequestSender()
        Try
            SyncLock _sendLock
                If _requestSent Then
                    StopTimer()
                    Exit Sub
                End If
                _requestSent = True
            End SyncLock
            StopTimer()
            If _requestSender IsNot Nothing Then _requestSender(_sender, _fromUser, _lsUserFrom, _fileKey, Transfer_Event.SEND_START, C_Id)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' The finally block runs even if closing the connection throws. _recipientCount drops by one
    ''' unless the key was found among late receivers. When _toUsers is already Nothing,
    ''' remainingCount stays -1, so a closed router does not close again.
    ''' </summary>
    Public Sub RemoveToConnection(ByVal userKey As String)
        Try
            Dim remainingCount As Integer = -1
            Dim wasLate As Boolean = False
            Try
                If _toUsers IsNot Nothing AndAlso _toUsers.ContainsKey(userKey) Then
                    RemoveHandler _toUsers(userKey).Disconnected, AddressOf ReceiverOnDisconnected
                    RemoveHandler _toUsers(userKey).Received, AddressOf ReceiverOnReceived
                    _toUsers(userKey).CloseConnection()
                    _toUsers.Remove(userKey)
                ElseIf _lateToUsers IsNot Nothing AndAlso _lateToUsers.ContainsKey(userKey) Then
                    wasLate = True
                    RemoveHandler _lateToUsers(userKey).Disconnected, AddressOf ReceiverOnDisconnected
                    RemoveHandler _lateToUsers(userKey).Received, AddressOf ReceiverOnReceived
                    _lateToUsers(userKey).CloseConnection()
                    _lateToUsers.Remove(userKey)
                End If
            Catch
            Finally
                If Not wasLate Then _recipientCount -= 1
                If Not IsNothing(_toUsers) Then
                    remainingCount = _toUsers.Count()
                End If
            End Try
            ' For example, with 2 receivers and one disconnecting, the count becomes 1 and one
            ' remains, so the transfer continues; when the last one leaves, the whole transfer
            ' closes.
            If remainingCount = 0 Then
                CloseTransfer()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' This forwards each chunk to _toSingleUser on the calling thread, without buffering.
    ''' </summary>
    Private Sub ValidPacketSenderOnReceived(ByVal s As User, ByVal b() As Byte)
        Try
            sendtoSingleUser(b)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reassembles the sender's stream using the buffer stored on the sender's User object;
    ''' finished packets are handed to the thread pool for delivery.
    ''' </summary>
    Private Sub SenderOnReceived(ByVal s As User, ByVal b() As Byte)
        Try
            ' The target is captured once, so queued work items still deliver to this receiver
            ' even if _toSingleUser is later replaced or cleared by Dispose.
            Dim target As User = _toSingleUser
            ' A chunk that Func.validFilePacket accepts is forwarded directly only while nothing
            ' is buffered; otherwise it is appended behind the pending bytes.
            If Func.validFilePacket(b) And IsNothing(s.ReceivedBuffer) Then
                Threading.ThreadPool.QueueUserWorkItem(Sub(packet As Byte()) sendtoUser(target, packet), b)
                Exit Sub
            End If

            Dim uBound As Long
            If IsNothing(s.ReceivedBuffer) Then
                s.ReceivedBuffer = b
            Else
                uBound = s.ReceivedBuffer.Length
                ' The buffer grows in place; for example, 600 buffered bytes plus a 500-byte chunk
                ' give 1100 bytes, with the new bytes copied at offset 600.
                ReDim Preserve s.ReceivedBuffer(s.ReceivedBuffer.Length + b.Length - 1)
                System.Buffer.BlockCopy(b, 0, s.ReceivedBuffer, uBound, b.Length)
            End If

            If Func.validFilePacket(s.ReceivedBuffer) Then
                Threading.ThreadPool.QueueUserWorkItem(Sub(packet As Byte()) sendtoUser(target, packet), s.ReceivedBuffer)
                s.ReceivedBuffer = Nothing
            Else
                ' Below 1024 bytes, a buffer that is not accepted just waits for more data.
                If s.ReceivedBuffer.Length >= 1024 Then
                    Dim packetLength() As Byte
                    Do
                        ' The frame length is Func.packetLength plus 5; for example, a result of
                        ' 1000 cuts off the first 1005 bytes, and if fewer are buffered the method
                        ' returns to wait.
                        uBound = Func.packetLength(s.ReceivedBuffer) + 5
                        If uBound > s.ReceivedBuffer.Length Then
                            Exit Sub
                        End If
                        ReDim packetLength(uBound - 1)
                        System.Buffer.BlockCopy(s.ReceivedBuffer, 0, packetLength, 0, uBound)
                        ' If the cut frame is rejected, the buffer stays as it is and later chunks
                        ' are appended to it.
                        If Func.validFilePacket(packetLength) Then
                            Threading.ThreadPool.QueueUserWorkItem(Sub(packet As Byte()) sendtoUser(target, packet), packetLength)
                        Else
                            Exit Sub
                        End If
                        Dim newPacket() As Byte
                        ' The remainder moves to a new array; for example, 2100 buffered bytes
                        ' minus a 1005-byte frame leave 1095, which is above 1024, so the loop
                        ' cuts again.
                        ReDim newPacket(s.ReceivedBuffer.Length - uBound - 1)
                        System.Buffer.BlockCopy(s.ReceivedBuffer, uBound, newPacket, 0, s.ReceivedBuffer.Length - uBound)
                        s.ReceivedBuffer = newPacket
                        ' Only a remainder strictly above 1024 loops again; one of exactly 1024 or
                        ' less is tested as a whole.
                        If s.ReceivedBuffer.Length > 1024 Then Continue Do
                        ' A short remainder is forwarded if accepted; otherwise it stays buffered
                        ' for the next chunk.
                        If Func.validFilePacket(s.ReceivedBuffer) Then
                            s.ReceivedBuffer = Nothing
                            Threading.ThreadPool.QueueUserWorkItem(Sub(packet As Byte()) sendtoUser(target, packet), newPacket)
                        End If
                        Exit Do
                    Loop
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The broadcast counterpart of ValidPacketSenderOnReceived: each chunk goes to every receiver
    ''' unchanged.
    ''' </summary>
    Private Sub ValidPacketSenderOnReceivedtoALL(ByVal s As User, ByVal b() As Byte)
        Try
            SendtoAll(b)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' This uses the same reassembly as SenderOnReceived, but each accepted packet goes to
    ''' SendtoAll instead of one receiver.
    ''' </summary>
    Private Sub SenderOnReceivedtoALL(ByVal s As User, ByVal b() As Byte)
        Try
            If Func.validFilePacket(b) And IsNothing(s.ReceivedBuffer) Then
                Threading.ThreadPool.QueueUserWorkItem(Sub(packet As Byte()) SendtoAll(packet), b)
                Exit Sub
            End If

            Dim uBound As Long
            If IsNothing(s.ReceivedBuffer) Then
                s.ReceivedBuffer = b
            Else
                uBound = s.ReceivedBuffer.Length
                ReDim Preserve s.ReceivedBuffer(s.ReceivedBuffer.Length + b.Length - 1)
                System.Buffer.BlockCopy(b, 0, s.ReceivedBuffer, uBound, b.Length)
            End If

            If Func.validFilePacket(s.ReceivedBuffer) Then
                Threading.ThreadPool.QueueUserWorkItem(Sub(packet As Byte()) SendtoAll(packet), s.ReceivedBuffer)
                s.ReceivedBuffer = Nothing
            Else
                If s.ReceivedBuffer.Length >= 1024 Then
                    Dim packetLength() As Byte
                    Do
                        uBound = Func.packetLength(s.ReceivedBuffer) + 5
                        If uBound > s.ReceivedBuffer.Length Then
                            Exit Sub
                        End If
                        ReDim packetLength(uBound - 1)
                        System.Buffer.BlockCopy(s.ReceivedBuffer, 0, packetLength, 0, uBound)
                        If Func.validFilePacket(packetLength) Then
                            Threading.ThreadPool.QueueUserWorkItem(Sub(packet As Byte()) SendtoAll(packet), packetLength)
                        Else
                            Exit Sub
                        End If
                        Dim newPacket() As Byte
                        ReDim newPacket(s.ReceivedBuffer.Length - uBound - 1)
                        System.Buffer.BlockCopy(s.ReceivedBuffer, uBound, newPacket, 0, s.ReceivedBuffer.Length - uBound)
                        s.ReceivedBuffer = newPacket
                        If s.ReceivedBuffer.Length > 1024 Then Continue Do
                        If Func.validFilePacket(s.ReceivedBuffer) Then
                            s.ReceivedBuffer = Nothing
                            Threading.ThreadPool.QueueUserWorkItem(Sub(packet As Byte()) SendtoAll(packet), newPacket)
                        End If
                        Exit Do
                    Loop
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The file is created on the first chunk, and FileMode.Create overwrites an existing file. For
    ''' example, with FileLength 10000, chunks of 4096, 4096 and 2048 finish on the third.
    ''' CloseTransfer runs before the events so the file is closed when handlers get it. Any failure
    ''' closes and disposes without raising the events.
    ''' </summary>
    Private Sub SenderOnReceivedtoOffline(ByVal s As User, ByVal b() As Byte)
        Try
            If _fileStream Is Nothing Then _fileStream = New IO.FileStream(_fileName, IO.FileMode.Create)
            _fileStream.Write(b, 0, b.Length)

            _bytesTransmitted = _bytesTransmitted + b.Length

            If _bytesTransmitted >= _fileLength Then
                CloseTransfer()
                RaiseEvent OnlineFileWritten(Me, C_Id, Me.OnlineUserKey, Me.ToUserKey, _fileName, _orgFileName)
                RaiseEvent OfflineFileWritten(Me, C_Id, _lsUserFrom, Me.ToUserKey, _fileName, _orgFileName)
                Dispose()
            End If
        Catch ex As Exception
            CloseTransfer()
            Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' At completion, if no regular receivers remain the whole transfer closes; otherwise only the
    ''' file and the sender close, so online receivers keep their connections.
    ''' </summary>
    Private Sub SenderOnReceivedtoGroupOffline(ByVal s As User, ByVal b() As Byte)
        Try
            If _fileStream Is Nothing Then _fileStream = New IO.FileStream(_tempFileName, IO.FileMode.Create)
            _fileStream.Write(b, 0, b.Length)

            _bytesTransmitted = _bytesTransmitted + b.Length

            If _bytesTransmitted >= _fileLength Then
                If _toUsers Is Nothing OrElse _toUsers.Count = 0 Then
                    CloseTransfer()
                Else
                    CloseFileStream()
                    CloseSenderConnection()
                End If
                RaiseEvent OnlineFileWritten(Me, C_Id, Me.OnlineUserKey, Me.ToUserKey, _tempFileName, _orgFileName)
                RaiseEvent OfflineFileWritten(Me, C_Id, _lsUserFrom, Me.OfflineUsersKey, _tempFileName, _orgFileName)
                Dispose()
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' This only counts bytes; completion closes the same way as the group path but raises no
    ''' events.
    ''' </summary>
    Private Sub SenderOnReceivedBytesCalculator(ByVal s As User, ByVal b() As Byte)
        Try

            _bytesTransmitted = _bytesTransmitted + b.Length

            If _bytesTransmitted >= _fileLength Then
                If _toUsers Is Nothing OrElse _toUsers.Count = 0 Then
                    CloseTransfer()
                Else
                    CloseFileStream()
                    CloseSenderConnection()
                End If
                Dispose()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The snapshot copies let receivers be added or removed during sending without breaking the
    ''' loop; each send has its own Try so one failing receiver does not stop the rest. Regular
    ''' receivers are served before late ones.
    ''' </summary>
    Private Sub SendtoAll(ByVal b() As Byte)
        Try
            If _toUsers Is Nothing Then Exit Sub
            Dim toSend() As User = _toUsers.Copy
            For Each tU As User In toSend
                Try
                    tU.Send(b)
                Catch ex As Exception
                End Try
            Next

            Dim toSend2() As User = _lateToUsers.Copy

            For Each tU As User In toSend2
                Try
                    tU.Send(b)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' This also serves as the target of ValidPacketSenderOnReceived.
    ''' </summary>
    Public Sub sendtoSingleUser(ByVal b() As Byte)
        sendtoUser(_toSingleUser, b)
    End Sub

    ''' <summary>
    ''' Send failures are swallowed, including a Nothing target.
    ''' </summary>
    Private Sub sendtoUser(ByVal target As User, ByVal b() As Byte)
        Try
            target.Send(b)
        Catch
        End Try
    End Sub

    Private Sub FUnPack(ByVal bData() As Byte)
        Try
            Dim iCount As Long
            Dim lPackLen As Long
            Dim lPackCmd As Long
            Dim sData() As Byte
            If IsNothing(received) Then
                received = bData
            Else
                lPackLen = UBound(bData) - LBound(bData) + 1
                iCount = UBound(received) - LBound(received) + 1
                ReDim Preserve received(iCount + lPackLen - 1)
                System.Buffer.BlockCopy(bData, LBound(bData), received, iCount, lPackLen)
            End If
            While (True)

                iCount = LBound(received)
                lPackLen = (CLng(received(iCount)) * 256) + (CLng(received(iCount + 1)))
                iCount = iCount + 2
                lPackCmd = (CLng(received(iCount)) * 256) + (CLng(received(iCount + 1)))
                iCount = iCount + 2
                lPackCmd = ((lPackCmd - 1) * 512) + 1

                If lPackLen > (UBound(received) + 1 - 4) Then
                    Exit Sub
                End If
                ReDim sData(lPackLen - 1)
                If lPackLen > 0 Then
                    System.Buffer.BlockCopy(received, iCount, sData, 0, lPackLen)
                End If
                iCount = iCount + lPackLen
                If received(0) >= 70 And received(0) <= 76 Then
                    Dim pos As Integer = 1
                    Dim lenCalculate As Integer
                    For i = 0 To received.Length - 1
                        If received(i) = &H3 And received(i + 1) > 200 Then
                            lenCalculate = i
                        End If
                    Next
                End If
                If iCount = UBound(received) + 1 Then
                    received = Nothing
                    Exit While

                ElseIf UBound(received) > iCount Then
                    Dim iLen As Integer = (UBound(received) - LBound(received)) + 1
                    ReDim sData((UBound(received) - iCount))
                    System.Buffer.BlockCopy(received, iCount, sData, 0, iLen - iCount)
                    received = sData
                End If
            End While
        Catch ex As Exception
            Func.AppendFile("FUnPack End: " + ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' A sender drop closes only the file and the sender connection; receivers stay connected and
    ''' Closed is not raised here.
    ''' </summary>
    Private Sub SenderOnDisconnected(ByVal s As User, ByVal e As EventArgs)
        Try
            CloseFileStream()
            CloseSenderConnection()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' In VB, comparing with Nothing tests for an empty string, so a Nothing or "" file name takes
    ''' the removal path; in file mode, any receiver drop ends the whole transfer.
    ''' </summary>
    Private Sub ReceiverOnDisconnected(ByVal s As User, ByVal e As EventArgs)
        Try
            If _fileName <> Nothing Then
                CloseTransfer()
                Dispose()
            Else
                RemoveToConnection(s.Key)
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' This handler is attached only in valid-packet mode, and bytes from a receiver are passed
    ''' straight to the sender.
    ''' </summary>
    Private Sub ReceiverOnReceived(ByVal s As User, ByVal b() As Byte)
        Try
            sendtoSenderUser(b)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub sendtoSenderUser(ByVal b() As Byte)
        Try
            _fromUser.Send(b)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The listed handlers are detached before closing, so the close does not re-enter this router
    ''' through SenderOnDisconnected; setting _fromUser to Nothing makes later calls do nothing.
    ''' </summary>
    Private Sub CloseSenderConnection()
        Try
            If _fromUser IsNot Nothing Then
                RemoveHandler _fromUser.Received, AddressOf SenderOnReceived
                RemoveHandler _fromUser.Received, AddressOf ValidPacketSenderOnReceived
                RemoveHandler _fromUser.Received, AddressOf SenderOnReceivedtoGroupOffline
                RemoveHandler _fromUser.Received, AddressOf SenderOnReceivedBytesCalculator
                RemoveHandler _fromUser.Disconnected, AddressOf SenderOnDisconnected
                _fromUser.CloseConnection()
                _fromUser = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The steps run in this order: file stream, CLOSED callback (unless requestSender is False),
    ''' sender, regular receivers, late receivers, then the Closed event.
    ''' </summary>
    Overridable Sub CloseTransfer(Optional ByVal requestSender As Boolean = True)
        Try
            CloseFileStream()
            If IsNothing(_fromUser) AndAlso IsNothing(_toUsers) Then Exit Sub
            If requestSender Then
                _requestSender(_sender, Nothing, _lsUserFrom, _fileKey, Transfer_Event.CLOSED, C_Id)
            End If
            CloseSenderConnection()
            If _toUsers IsNot Nothing Then
                Dim toSend() As User = _toUsers.Copy
                For Each tU As User In toSend
                    ' Handlers are removed before CloseConnection so the resulting disconnect does
                    ' not re-enter ReceiverOnDisconnected and RemoveToConnection.
                    RemoveHandler tU.Disconnected, AddressOf ReceiverOnDisconnected
                    RemoveHandler tU.Received, AddressOf ReceiverOnReceived
                    tU.CloseConnection()
                    tU = Nothing
                Next
                _toUsers.Clear()
                _toUsers = Nothing
            End If
            If _lateToUsers IsNot Nothing Then
                Dim toSend() As User = _lateToUsers.Copy
                For Each tU As User In toSend
                    RemoveHandler tU.Disconnected, AddressOf ReceiverOnDisconnected
                    RemoveHandler tU.Received, AddressOf ReceiverOnReceived
                    tU.CloseConnection()
                    tU = Nothing
                Next
                _lateToUsers.Clear()
                _lateToUsers = Nothing
            End If
        Catch
        End Try

        Try
            RaiseEvent Closed(_fileKey)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Closes the disk stream used by the offline paths; it does nothing when no file was opened.
    ''' </summary>
    Private Sub CloseFileStream()
        Try
            If _fileStream IsNot Nothing Then
                _fileStream.Close()
                _fileStream.Dispose()
            End If
        Catch ex As Exception
        End Try
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' This only clears references and stops the timer; it closes neither connections nor the file,
    ''' which is why the completion paths call CloseTransfer or the close helpers first. Later calls
    ''' find disposedValue set and do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _fromUser = Nothing
                _toUsers = Nothing
                _lateToUsers = Nothing
                _toSingleUser = Nothing
                _fileKey = String.Empty
                _fileName = String.Empty
                _orgFileName = String.Empty
                _tempFileName = String.Empty
                _tempToUserKey = String.Empty
                _requestSender = Nothing
                _fileLength = 0
                StopTimer()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Exceptions from cleanup are swallowed, so Dispose never throws to the caller.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dispose(True)
            GC.SuppressFinalize(Me)
        Catch
        End Try
    End Sub

#End Region

End Class
End Namespace
