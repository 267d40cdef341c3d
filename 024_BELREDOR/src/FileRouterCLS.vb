' Routes a file transfer between a "from" user and one or more "to" connections, which go either
' to the CS side or to a link server (LS). Connections are opened asynchronously: each Connected
' event registers the new connection with the base router, either as a recipient or as the source.
' Data coming back on a recipient is relayed to the source or sent through CSConnection, depending
' on FileName. A "to" user can be held back until the "from" connection exists by calling
' AddToConnection_After... first. LSBrowserUser splits framed byte streams for a browser session
' and queues the frames for a comet connection.
Imports BELREDOR.ValvaTec
Imports BELREDOR.CALTANIA
Imports BELREDOR.OMUser

Public Class FileRouterCLS
    Inherits FileRouter

    ''' <summary>
    ''' The "to" user stored by AddToConnection_AfterCSFromConnection or
    ''' AddToConnection_AfterLSFromConnection, added to the recipients only once the "from"
    ''' connection reports Connected.
    ''' </summary>
    Private _tempToUser As User
    Private _connectionInProgress As Boolean = False

    Public ReadOnly Property ConnectionInProgress() As Boolean
        Get
            Return _connectionInProgress
        End Get
    End Property

    ''' <summary>
    ''' Passes everything to FileRouter and then sets the base WaitInerval to 4000.
    ''' </summary>
    Public Sub New(u As User, filekey As String, RequestSenderDelegate As FileRouter.MessageToSender)
        MyBase.New(u, filekey, RequestSenderDelegate)
        MyBase.WaitInerval = 4000
    End Sub

#Region "CS Connection"
    ''' <summary>
    ''' Opens a pooled connection toward CS under the fixed key "CS", which CSUserContains and
    ''' File_SendStart_toCS look up later. With a valid file packet the connection is limited to
    ''' one. When there is no file name, every send is acknowledged to the source through
    ''' onCSToFileConnection_Sent.
    ''' </summary>
    Public Sub AddToCSFileConnection()
        Dim userTo = New CSAXConnection()
        userTo.TransferMode = CSAXConnection.TransMode.TO_CS
        userTo.Key = "CS"
        userTo.Pooling = True

        If MyBase.IsValidFilePacket Then
            userTo.MaxCSConnections = 1
            userTo.IsValidFilePacket = True
        ElseIf Me.FileName = Nothing Then
            AddHandler userTo.OnSent, AddressOf onCSToFileConnection_Sent
        End If

        ' The delegate's parameter type selects the CSAXConnection overload of onConnectedTo. A
        ' disconnect of this connection closes the whole transfer.
        AddHandler userTo.Connected, AddressOf onConnectedTo
        AddHandler userTo.Disconnected, AddressOf onCSToFileConnection_Disconnected
        userTo.Connect()
    End Sub
    ''' <summary>
    ''' Sets the key again on the connected instance so the recipient dictionary entry is "CS". Then
    ''' it wires replies to onCSToFileConnection_Received before handing the connection to the base
    ''' recipient list.
    ''' </summary>
    Private Sub onConnectedTo(s As CSAXConnection)
        s.Key = "CS"
        AddHandler s.Received, AddressOf onCSToFileConnection_Received
        MyBase.AddToUser(s)
    End Sub
    ''' <summary>
    ''' Opens the source-side connection toward CS. No key is set here because it becomes FromUser,
    ''' not a recipient.
    ''' </summary>
    Public Sub AddFromCSFileConnection()
        Dim userFrom = New CSAXConnection

        userFrom.TransferMode = CSAXConnection.TransMode.FROM_CS
        userFrom.Pooling = True

        If MyBase.IsValidFilePacket Then
            userFrom.MaxCSConnections = 1
            userFrom.IsValidFilePacket = True
        End If

        AddHandler userFrom.Connected, AddressOf onConnectedFrom

        userFrom.Connect()
    End Sub
    ''' <summary>
    ''' Runs when the source connection is up. A deferred "to" user is added only after FromUser is
    ''' set, so replies relayed to FromUser have a target.
    ''' </summary>
    Private Sub onConnectedFrom(s As User)
        MyBase.FromUser = s

        If Me._connectionInProgress Then
            MyBase.AddToUser(Me._tempToUser)
        End If
    End Sub

    ''' <summary>
    ''' Sends only when there is at least one recipient and the recipient count matches
    ''' _recipientCount. If no CS recipient exists, the source instead receives a one-character code
    ''' followed by FileKey.
    ''' </summary>
    Public Sub File_SendStart_toCS(data As Byte())
        If _toUsers.Count > 0 AndAlso _recipientCount = _toUsers.Count Then
            If CSUserContains() Then
                DirectCast(_toUsers("CS"), CSAXConnection).Send_toCS(data)
            Else
                FromUser.Send(Func.StringToBytes(Convert.ToChar(114) & FileKey))
            End If
        End If
    End Sub

    Public Function CSUserContains() As Boolean
        Return MyBase._toUsers.ContainsKey("CS")
    End Function

    ''' <summary>
    ''' Stores the recipient and raises the flag before connecting, so onConnectedFrom adds it as
    ''' soon as the source connects.
    ''' </summary>
    Public Sub AddToConnection_AfterCSFromConnection(fuser As User)
        _tempToUser = fuser
        _connectionInProgress = True
        AddFromCSFileConnection()
    End Sub

    Private Sub onCSToFileConnection_Disconnected()
        MyBase.CloseTransfer(True)
    End Sub
    ''' <summary>
    ''' An empty or Nothing FileName relays the raw reply to the source. Otherwise a FileName
    ''' containing "&lt;D&lt;" needs at least two separators, because field index 2 picks the
    ''' handler: for "x&lt;D&lt;y&lt;D&lt;SH" the field is "SH", so status history is sent.
    ''' Connector types other than "C", "SH" and "SHP" send nothing, and names without the separator
    ''' are sent as an offline file.
    ''' </summary>
    Private Sub onCSToFileConnection_Received(sender As User, b() As Byte)
        If FileName = "" Then
            FromUser.Send(b)
        Else
            If InStr(FileName, "<D<") > 0 Then
                Dim serverInfo() As String = Split(FileName, "<D<")

                Dim connectorType As String = serverInfo(2)

                If connectorType = "C" Then '"Central Log Files"
                    CSConnection.SendCentralLog(Me, FileKey)
                ElseIf connectorType = "SH" OrElse connectorType = "SHP" Then '"Status History Files"
                    CSConnection.SendStatusHistory(Me, FileKey)
                End If
            Else
                CSConnection.SendOfflineFileToRemote(Me, FileKey)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each completed send on the recipient is acknowledged to the source with a character code
    ''' followed by ";".
    ''' </summary>
    Private Sub onCSToFileConnection_Sent(sender As User, length As Integer)
        _fromUser.Send(Func.StringToBytes(Convert.ToChar(121) & ";"))
    End Sub
#End Region

#Region "LS Connection"
    ''' <summary>
    ''' Mirrors AddToCSFileConnection for a link server: the connection targets serverIP and
    ''' serverPort, and it is keyed by linkserverID instead of "CS". It reuses the CS reply,
    ''' acknowledgement and disconnect handlers.
    ''' </summary>
    Public Sub AddToLSFileConnection(linkserverID As Integer, serverIP As String, serverPort As String)
        Dim userTo = New LSAXConnection(serverIP, serverPort)
        userTo.TransferMode = LSAXConnection.TransMode.TO_LS
        userTo.Key = linkserverID
        userTo.Pooling = True

        If MyBase.IsValidFilePacket Then
            userTo.MaxLSConnections = 1
            userTo.IsValidFilePacket = True
        ElseIf Me.FileName = Nothing Then
            AddHandler userTo.OnSent, AddressOf onCSToFileConnection_Sent
        End If

        AddHandler userTo.Connected, AddressOf onConnectedTo
        AddHandler userTo.Disconnected, AddressOf onCSToFileConnection_Disconnected
        userTo.Connect()
    End Sub
    ''' <summary>
    ''' Unlike the CS overload, this does not reset Key, so the key set in AddToLSFileConnection is
    ''' the one the recipient list sees.
    ''' </summary>
    Private Sub onConnectedTo(s As LSAXConnection)
        AddHandler s.Received, AddressOf onCSToFileConnection_Received
        MyBase.AddToUser(s)
    End Sub
    Public Sub AddFromLSFileConnection(serverIP As String, serverPort As String)
        Dim userFrom = New LSAXConnection(serverIP, serverPort)
        userFrom.TransferMode = LSAXConnection.TransMode.FROM_LS
        userFrom.Pooling = True

        If MyBase.IsValidFilePacket Then
            userFrom.MaxLSConnections = 1
            userFrom.IsValidFilePacket = True
        End If
        AddHandler userFrom.Connected, AddressOf onConnectedFrom
        userFrom.Connect()
    End Sub
    ''' <summary>
    ''' Same deferral as the CS variant, but the source connection goes to the given link server.
    ''' </summary>
    Public Sub AddToConnection_AfterLSFromConnection(fuser As User, serverIP As String, serverPort As String)
        _tempToUser = fuser
        _connectionInProgress = True
        AddFromLSFileConnection(serverIP, serverPort)
    End Sub
#End Region
End Class

#Region "Browser Unused"
''' <summary>
''' Browser-side user that reassembles length-prefixed frames passed to Send, rewrites user names
''' inside them and queues the results for a comet connection. A 30-second reconnection timer
''' decides whether a dropped user goes offline or is disposed.
''' </summary>
Friend Class LSBrowserUser
    Inherits LSWebUser

    ''' <summary>
    ''' Per-instance outgoing queue. It is guarded by _lock, which is Shared, so all instances
    ''' serialize on one lock.
    ''' </summary>
    Private _writeQueue As New Queue(Of Message)
    Private Shared ReadOnly _lock As New Object
    Private _reconnectionTimer As Timers.Timer
    ''' <summary>
    ''' Bytes not yet consumed by SplitData. A frame that has arrived only partly stays here until
    ''' later Send calls append the rest.
    ''' </summary>
    Private _received As Byte()

    Public Overrides ReadOnly Property isConnected As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The reconnection timer starts enabled with a 30000 ms interval as soon as the object is
    ''' built.
    ''' </summary>
    Public Sub New()
        AddHandler MyBase.TimeOut, AddressOf OnTimeOut

        _reconnectionTimer = New Timers.Timer
        _reconnectionTimer.Enabled = True
        _reconnectionTimer.Interval = 30000
        AddHandler _reconnectionTimer.Elapsed, AddressOf OnReconnectionTimeOut
    End Sub


    ''' <summary>
    ''' Messages whose first character is one of the listed codes go through whole. Other text
    ''' containing line feeds is split, and the first character of the original is put in front of
    ''' each later piece: "Xa" &amp; vbLf &amp; "b" gives "Xa" and "Xb". Empty pieces are skipped.
    ''' </summary>
    Protected Overrides Sub ProcessWebData(ldata As String)
        Dim Pcode As Short = Val(Left(ldata, 1))


        If Left(ldata, 1) = Convert.ToChar(60) _
                Or Left(ldata, 1) = Convert.ToChar(53) _
                Or Left(ldata, 1) = Convert.ToChar(52) _
                Or Left(ldata, 1) = Convert.ToChar(1) _
                Or Left(ldata, 1) = Convert.ToChar(58) Then
            ProcessData(ldata)
        ElseIf InStr(ldata, vbLf) > 0 Then
            Dim ms() As String = Split(ldata, vbLf)
            Dim code As String = Left(ldata, 1)
            For i As Integer = 0 To UBound(ms)
                If ms(i) <> Nothing Then
                    'If not first message attach message code
                    If i = 0 Then
                        ldata = ms(0)
                    Else
                        ldata = code & ms(i)
                    End If
                    ProcessData(ldata)
                End If
            Next
        Else
            ProcessData(ldata)
        End If
    End Sub
    ''' <summary>
    ''' Returns at once for empty input or for the two listed leading character codes.
    ''' </summary>
    Private Sub ProcessData(ldata As String)
        If ldata = String.Empty Then
            Exit Sub
        End If
        If Left(ldata, 1) = Convert.ToChar(50) _
                Or Left(ldata, 1) = Convert.ToChar(83) Then
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Any received data also restarts the idle timer after the base handling.
    ''' </summary>
    Protected Overrides Sub OnReceived(s As BELREDOR.OMSockets.OMConnection, b() As Byte)
        MyBase.OnReceived(s, b)

        MyBase.ResetIdleTimer()
    End Sub

    ''' <summary>
    ''' If the user is still registered in LSUserCollection, the reconnection window restarts.
    ''' Otherwise both timers stop, so neither timeout fires for a user who has left.
    ''' </summary>
    Protected Overrides Sub onDisconnected(s As BELREDOR.OMSockets.OMConnection, e As EventArgs)
        s = Nothing
        'User disconnected 
        If LSUserCollection.CheckUserExists(User_Id) Then
            'ex: the user uses with another link server
            StartReconnectionTimer()
        Else
            StopReconnectionTimer()
            StopIdleTimer()
        End If
    End Sub

    ''' <summary>
    ''' Outgoing bytes are framed and queued first. The registration check comes after that, so the
    ''' data is still queued even when the user has already gone.
    ''' </summary>
    Public Overrides Sub Send(bSend() As Byte)
        SplitData(bSend)

        If Not LSUserCollection.CheckUserExists(User_Id) Then
            StopReconnectionTimer()
            StopIdleTimer()
        End If
    End Sub


    ''' <summary>
    ''' Each frame is a 2-byte big-endian length that counts the type byte, then 1 type byte, then
    ''' the payload. For bytes 00 04 05 61 62 63, the length is 4-1=3, the type is 5, and the
    ''' payload is 61 62 63. The marker ends at 6 = UBound+1, so the buffer is cleared.
    ''' </summary>
    Private Sub SplitData(bData() As Byte)
        Dim MType As UShort
        Dim marker As UShort = 0
        Dim MLength As UShort
        Dim tempStr As String
        Dim retVal As DataPacket = Nothing
        Dim tmp As String = String.Empty
        Dim tb() As Byte

        'length of the received buffer
        Dim rBufferOffSet As Integer
        Dim tBuffer() As Byte
        Dim myData As DataPacket = Nothing
        Dim addData As DataPacket = Nothing
        Dim tempData = String.Empty
        Dim err As Exception
        Dim frameRead As Boolean = False

        Try

            ' New bytes are appended to any unconsumed remainder, so a frame split across two Send
            ' calls is parsed once both parts are present.
            If _received Is Nothing Then
                _received = bData
            Else
                'get the current buffer length
                rBufferOffSet = _received.Length
                'resize buff size
                ReDim Preserve _received(_received.Length - 1 + bData.Length)
                System.Buffer.BlockCopy(bData, LBound(bData), _received, rBufferOffSet, bData.Length)
            End If

            While True

                'Initial offset at the start of the buffer
                frameRead = False
                ' Parsing always restarts at the start of _received, because each finished frame
                ' is cut off the front below.
                marker = LBound(_received)

                'get length of the received buffer
                MLength = (_received(marker) * &H100 Or _received(marker + 1)) - 1
                marker = marker + 2

                'get command of the received buffer
                MType = _received(marker)
                marker += 1

                'get the received buffer removing the length and command
                tBuffer = New Byte(MLength - 1) {}
                ' If the buffer holds fewer bytes than the header announces, this copy throws
                ' before frameRead is set. The catch then keeps _received untouched until more
                ' data arrives.
                System.Buffer.BlockCopy(_received, marker, tBuffer, 0, MLength)
                marker += MLength
                frameRead = True

                ' Types 4 to 6 carry text directly. Any other type is first converted through
                ' LSActions.DecToByte. Within that branch, leading codes not listed produce no
                ' output.
                Select Case MType
                    Case 4, 5, 6
                        tempData = Func.BytesToString(tBuffer)
                        '2;,User_Key
                        Select Case Convert.ToInt32(Convert.ToChar(Left(tempData, 1)))
                            Case 2, 61
                                Me.SendUserKeyMessage(tempData, 13, 13, 0, 5)
                            Case 6, 7
                                Me.SendUserKeyMessage(tempData, 1, 3)
                            Case 54, 55, 8, 9
                                Me.SendUserKeyMessage(tempData, 1, 2)
                            Case 82
                                Me.SendUserKeyMessage(tempData, 1, 1)
                            Case Else
                                Me.SendMessage(tBuffer)
                        End Select

                    Case Else

                        tb = LSActions.DecToByte(tBuffer)
                        tempData = Func.BytesToString(tb)

                        Select Case Convert.ToInt32(Convert.ToChar(Left(tempData, 1)))
                            Case 3
                                '03;UserName;
                                Me.SendUserKeyMessage(tempData, 1, 1)
                            Case 1, 96, 60, 78
                                '< with Password :3;UserName,Pass;R=Col~Lang;
                                ' without Password :3;UserName;R=Col~Lang;
                                ' Standart Signature ID

                                Me.SendUserKeyMessage(tempData, 2, 2)
                            Case 53
                                '5;User1,User2,User3
                                Me.SendUserKeyMessage(tempData, 4, 12)
                            Case 58
                                ':UserName
                                Me.SendUserKeyMessage(tempData, 2, 3)
                            Case 64, 97
                                '@;UserName;UserPassword;IP
                                Me.SendUserKeyMessage(tempData, 1, 3, 2)
                            Case 52
                                '4;UserName;OldPassword;NewPassword
                                Me.SendUserKeyMessage(tempData, 3, 6)
                            Case 4, 19, 112

                                Me.SendMessage(tb)
                        End Select

                End Select

                ' When the marker reaches exactly the end, every frame has been used. Otherwise
                ' the remainder is moved to a new array starting at index 0, and the loop reads
                ' the next frame.
                If marker = UBound(_received) + 1 Then
                    _received = Nothing
                    Exit While
                Else

                    'save the new buffer
                    tb = New Byte(UBound(_received) - marker) {}
                    System.Buffer.BlockCopy(_received, marker, tb, 0, _received.Length - marker)
                    _received = tb

                End If

            End While

        Catch ex As Exception
            err = ex
            ' A fully buffered frame whose handling failed is dropped so later frames still go out.
            If frameRead Then
                If marker >= _received.Length Then
                    _received = Nothing
                Else
                    tb = New Byte(UBound(_received) - marker) {}
                    System.Buffer.BlockCopy(_received, marker, tb, 0, _received.Length - marker)
                    _received = tb
                    ' An empty array re-enters parsing with no new bytes, so the frames after the
                    ' dropped one are still processed.
                    SplitData(New Byte() {})
                End If
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Only the text before the first ";" is deserialized. Positions N refer to the DataPacket
    ''' fields named "Data" &amp; N, read by reflection, so groupNamePos 5 reads Data5. The message
    ''' is dropped when the group fails the filter. The one or two user-name fields are replaced by
    ''' encrypted keys, and the packet is serialized with packetLen fields plus a trailing ";".
    ''' </summary>
    Private Sub SendUserKeyMessage(msg As String,
                        unamePos As Short,
                        packetLen As Short,
                        Optional unamePos2 As Short = 0,
                        Optional groupNamePos As Short = 0)
        Dim tmp As String = String.Empty
        Dim tmp3 As String = String.Empty
        Dim myFields As Type = GetType(DataPacket)
        Dim myField As System.Reflection.FieldInfo
        Dim retVal As DataPacket
        Dim tmp5 As Byte()
        Dim groupName As String = String.Empty

        msg = Split(msg, ";")(0)
        retVal = DeserializePacket(msg)

        If groupNamePos > 0 Then
            myField = myFields.GetField("Data" & CStr(groupNamePos))
            groupName = myField.GetValue(retVal)
            If Not CheckFilterGroup(groupName) Then
                'not send the message
                Exit Sub
            End If
        End If

        'Replace user names with keys
        If unamePos > 0 Then
            myField = myFields.GetField("Data" & CStr(unamePos))
            tmp3 = GetUsersKey(myField.GetValue(retVal))
            myField.SetValue(retVal, tmp3)
        End If

        If unamePos2 > 0 Then
            myField = myFields.GetField("Data" & CStr(unamePos2))
            tmp3 = GetUsersKey(myField.GetValue(retVal))
            myField.SetValue(retVal, tmp3)
        End If

        'New message
        tmp = SerializePacket(retVal, packetLen)
        tmp5 = Func.StringToBytes(tmp & ";")

        'Sendmessage 
        SendMessage(tmp5)
    End Sub


    ''' <summary>
    ''' Encrypts each comma-separated name separately and joins the results with commas. The
    ''' trailing comma added in the loop is removed afterwards, so "a,b" becomes key(a) &amp; ","
    ''' &amp; key(b).
    ''' </summary>
    Private Function GetUsersKey(keys As String) As String
        Dim returnData As New Text.StringBuilder

        Dim liste() As String = Split(keys, ",")
        For Each key As String In liste

            returnData.Append(LSActions.EncryptUserKey(key)).Append(",")

        Next

        If returnData.Length > 0 Then
            returnData.Remove(returnData.Length - 1, 1)
        End If

        Return returnData.ToString
    End Function


    ''' <summary>
    ''' Nothing is queued without a user connection. With a comet connection present, one queued
    ''' message is sent at once. Without one, the message waits in the queue.
    ''' </summary>
    Private Sub SendMessage(b() As Byte)
        If MyBase._userConnection IsNot Nothing Then
            If WebServerListener.Server.CometConnectionExists(MyBase.AccessToken) Then
                Dim r = Me.WriteQueueCount
                Me.WriteQueueAdd(New Message(b))
                Me.SendFromQueue()
            Else
                Me.WriteQueueAdd(New Message(b))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Wraps msg in an HTTP 200 response. The Date header uses the "R" format in UTC with invariant
    ''' culture, and Content-Length is taken from Len(msg).
    ''' </summary>
    Private Function StringToBrowserData(msg As String) As String
        msg = "HTTP/1.1 200 OK" & vbCrLf &
            "Access-Control-Allow-Origin: *" & vbCrLf &
            "Cache-Control: private" & vbCrLf &
            "Content-Type: text/html; charset=utf-8" & vbCrLf &
            "Server: OM LS" & vbCrLf &
            "Date: " & DateTime.Now.ToUniversalTime.ToString("R", System.Globalization.DateTimeFormatInfo.InvariantInfo) & vbCrLf &
            "Content-Length: " & Len(msg) & vbCrLf & vbCrLf &
            msg & vbCrLf & vbCrLf

        Return msg
    End Function


    ''' <summary>
    ''' Stops the reconnection window and queues a message made of character code 3, the user name
    ''' and ";".
    ''' </summary>
    Private Sub OnTimeOut()
        StopReconnectionTimer()
        SendMessage(Func.StringToBytes(Convert.ToChar(3) & User_Name & ";"))
    End Sub
    ''' <summary>
    ''' Disabling the timer and setting it to Nothing makes it fire only once. After that,
    ''' Start/StopReconnectionTimer do nothing. A still-registered user is timed out and processed
    ''' as offline; otherwise the object is disposed.
    ''' </summary>
    Private Sub OnReconnectionTimeOut()
        _reconnectionTimer.Enabled = False
        _reconnectionTimer = Nothing
        StopIdleTimer()

        If LSUserCollection.CheckUserExists(User_Id) Then
            OnTimeOut()
            Console.WriteLine("Fire OnReconnectionTimeOut : " & User_Id)
            LSActions.Offline_Process(Me, False)
        Else
            Me.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Stopping before starting resets the countdown, so each call gives a full 30 seconds from
    ''' now.
    ''' </summary>
    Private Sub StartReconnectionTimer()
        If Me._reconnectionTimer IsNot Nothing Then
            Me._reconnectionTimer.Stop()
            Me._reconnectionTimer.Enabled = False
            Me._reconnectionTimer.Enabled = True
            Me._reconnectionTimer.Start()
        End If
    End Sub
    Public Sub StopReconnectionTimer()
        If Me._reconnectionTimer IsNot Nothing Then
            Me._reconnectionTimer.Stop()
            Me._reconnectionTimer.Enabled = False
        End If
    End Sub

    Protected Function WriteQueueCount() As Integer
        SyncLock _lock
            Try
                Return _writeQueue.Count
            Catch ex As Exception
            End Try
        End SyncLock
    End Function
    Protected Sub WriteQueueAdd(m As Message)
        SyncLock _lock
            Try
                _writeQueue.Enqueue(m)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Returns Nothing when the queue is empty. Exceptions are logged, and the function then ends
    ''' without an explicit return value.
    ''' </summary>
    Protected Function WriteQueuePull() As Message
        Dim m As Message

        SyncLock _lock
            Try
                If _writeQueue.Count > 0 Then
                    m = _writeQueue.Dequeue
                    Return m
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Func.AppendFile("*** Error in WriteQueuePull of LSBrowserUser: " & ex.Message)
            End Try
        End SyncLock
    End Function


    ''' <summary>
    ''' Each successful send to the comet connection restarts the reconnection window for a
    ''' registered user. It then continues with the next queued message.
    ''' </summary>
    Private Sub SendBegin(m As Message)
        WebServerListener.Server.SendMessageToComet(MyBase.AccessToken, m.Buffer)

        If LSUserCollection.CheckUserExists(User_Id) Then
            StartReconnectionTimer()
        End If

        Call SendCallBack()
    End Sub

    ''' <summary>
    ''' Together with SendFromQueue and SendBegin, this drains the queue one message per recursive
    ''' call. It stops when the queue is empty or the comet connection disappears.
    ''' </summary>
    Private Sub SendCallBack()

        If Not WebServerListener.Server.CometConnectionExists(MyBase.AccessToken) Then
            Exit Sub
        End If

        Call SendFromQueue()

    End Sub
    Public Sub SendFromQueue()
        Try
            If WebServerListener.Server.CometConnectionExists(MyBase.AccessToken) Then
                'cometConnection existance
                Dim m As Message = WriteQueuePull()
                If m IsNot Nothing Then
                    SendBegin(m)
                End If
            End If
        Catch ex As Exception
            Func.AppendFile("*** Error in SendFromQueue of LSBrowserUser: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Without FilterType "GG", FilterGroups lists excluded group ids. With "GG", it lists the only
    ''' allowed ids. An unknown group counts as id 0. For FilterGroups ",3,7,", type "GG" and group
    ''' id 5, Contains is False and Not True is False, so the group is rejected. An empty
    ''' FilterGroups lets every group through.
    ''' </summary>
    Private Function CheckFilterGroup(groupName As String) As Boolean
        'return false for filtered groups
        Dim myGroup As DTO.Group = gLS.GetGroup(groupName)
        Dim groupId As Long = 0

        'return true on not filtered ones
        Dim result As Boolean
        If FilterType = "GG" Then
            result = True
        End If

        If myGroup IsNot Nothing Then
            groupId = myGroup.GroupID
        End If

        If Not String.IsNullOrEmpty(Me.FilterGroups) AndAlso
             Me.FilterGroups.Contains("," & CStr(groupId) & ",") = Not result Then
            Return False
        End If

        Return True

    End Function
End Class
#End Region
