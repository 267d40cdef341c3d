' Turns outgoing chat, group-chat, file-transfer, contact, voice and command packets addressed to
' a user into caret-delimited notification strings and queues them for that user's mobile device,
' instead of writing to a socket. Elements reach FormatAndSend through the Send overloads. Queued
' messages go out through the abstract SendPushMessage and MessageTimerElapsed members, which
' subclasses implement. While messages are pending, the connection subscribes to the shared
' PushNotificationMessageTimer event, and it unsubscribes when the queue is cleared or the pacing
' strategy in _messageElapsedTime reports that the interval is up. A separate daily timer checks
' the age of the mobile key and, once it is old enough, sends an unregister command through
' ASActions.
Imports System.Timers
Imports BELREDOR.OMSockets
Imports System.Net
Imports BELREDOR.ValvaTec
Imports BELREDOR.ValvaTec.Commands
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet.protocol.x
Imports BELREDOR.Packet.protocol.advanced
Imports BELREDOR.OMUser
Imports BELREDOR.OMLS

#Region " PushNotificationConnection "
Public MustInherit Class PushNotificationConnection
    Inherits XmppConnection

#Region "Vars"
    ''' <summary>
    ''' Daily key-validation timer; StartTimer and StopTimer treat Nothing as "not running", so this
    ''' field doubles as the running flag.
    ''' </summary>
    Private _validateKeyTimer As System.Timers.Timer
    ''' <summary>
    ''' When the mobile key was last updated; TimerElapsed compares Now against it to decide whether
    ''' to unregister the key.
    ''' </summary>
    Private _mobileKeyUpdatedDate As Date

    ''' <summary>
    ''' Pending notifications for this device. CloseConnection sets it to Nothing, and AddMessage
    ''' and RemoveMessage check for that and do nothing afterwards.
    ''' </summary>
    Protected _messageList As New List(Of PushNotificationArg)
    ''' <summary>
    ''' Counter handed to the pacing strategy's ValidMessageTime; ResetInterval sets it back to 0
    ''' whenever the queue is emptied.
    ''' </summary>
    Protected _messageInterval As Short
    ''' <summary>
    ''' Set by UpdateMessageDelieverd; when RemoveMessage empties the queue while this is True, an
    ''' empty push with count 0 is sent and the flag is reset.
    ''' </summary>
    Public IsMessageDelivered As Boolean

    ''' <summary>
    ''' Lowercased room identifiers whose group messages are not pushed; nothing here creates the
    ''' list, so it must be assigned before the room helpers can find or add anything.
    ''' </summary>
    Public ExcludedChatrooms As List(Of String)

    ''' <summary>
    ''' Pacing strategy: custom when a global custom interval is configured, otherwise switched per
    ''' message between default and no-connection pacing in SendPushMessage.
    ''' </summary>
    Private _messageElapsedTime As IMessageElapsedTime
#End Region

#Region "Constant Function/Sub"
    ''' <summary>
    ''' FormatAndSend and ProcessVoiceMessage call this directly with count -1 for immediate
    ''' notifications; RemoveMessage calls it with an empty message and count 0.
    ''' </summary>
    Public MustOverride Sub SendPushMessage(ByVal message As String, ByVal count As Integer, Optional ByVal additionalMessage As String = "", Optional ByVal isVoiceMessage As Boolean = False)
    ''' <summary>
    ''' Attached to the shared PushNotificationMessageTimer event by AddTimerHandler while messages
    ''' are queued.
    ''' </summary>
    Public MustOverride Sub MessageTimerElapsed()
    ''' <summary>
    ''' Its result is the text stored in the queue; ProcessVoiceMessage also passes voice payloads
    ''' through it before sending.
    ''' </summary>
    Public MustOverride Function ConvertMessage(ByVal fromName As String, ByVal fromKey As String, ByVal message As String, ByVal messageID As String) As String
    Public MustOverride Function GetAdditionalVoiceMessage(ByVal message As String, ByVal voiceKey As String) As String
    Public MustOverride Function AdditionalConvertMessage(ByVal fromName As String, ByVal fromKey As String, ByVal message As String, ByVal messageID As String) As String
#End Region

#Region "Public Sub New"
    Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Builds a socketless connection already marked valid, authenticated and temporary, so the
    ''' rest of the server can route a user's traffic to it like a live session.
    ''' </summary>
    Sub New(ByVal displayName As String, ByVal jid As Jid, ByVal os As String, ByVal key As String, ByVal updatedDate As Date, Optional ByVal voiceKey As String = "")
        MyBase.DisplayName = displayName
        MyBase.Jid = jid

        MyBase.ValidConnection = True
        MyBase.Authenticated = True

        MyBase.Version = os
        MyBase.MobileKey = key
        MyBase.MobileVoiceKey = voiceKey
        _mobileKeyUpdatedDate = updatedDate

        MyBase.IsTempConnection = True

        ' A positive global interval fixes the custom strategy for the connection's lifetime, and
        ' SendPushMessage then never swaps it.
        If gCustomPushNotificationInterval > 0 Then
            _messageElapsedTime = New CustomMessageElapsedTime
        Else
            _messageElapsedTime = New DefaultMessageElapsedTime
        End If
    End Sub
#End Region

#Region "Public Close Connection"
    ''' <summary>
    ''' Empties and releases the queue, then unsubscribes from the shared timer, so later AddMessage
    ''' calls are dropped; errors are logged, not raised.
    ''' </summary>
    Public Overrides Sub CloseConnection()
        Try
            If _messageList IsNot Nothing Then
                _messageList.Clear()
                _messageList = Nothing
            End If

            StopMessageTimer()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
#End Region

#Region "Public is Connected"
    Public Overrides Function isConnected() As Boolean

    End Function

#End Region

#Region "Public Remote EndPoint"
    Public Overrides Function RemoteEndPoint() As IPEndPoint

    End Function


#End Region

#Region "Public Send"

#Region "Send String"
    ''' <summary>
    ''' Strings are parsed into elements so that raw XML follows the same notification path as
    ''' element sends.
    ''' </summary>
    Public Overrides Sub Send(ByVal s As String)
        'Convert to Element
        Send(DeSerializeElement(s))
    End Sub
#End Region

#Region "Send byte Array"

    Public Overrides Sub Send(ByVal b() As Byte)

    End Sub

#End Region

#Region "Send Message"
    Public Overrides Sub Send(ByVal m As BELREDOR.ValvaTec.Message)

    End Sub
#End Region

#Region "Send Element"

    ''' <summary>
    ''' Every element sent to this connection ends up in FormatAndSend; exceptions are logged so a
    ''' bad packet cannot break the caller's send loop.
    ''' </summary>
    Public Overrides Sub Send(ByVal e As BELREDOR.Packet.protocol.Element)
        Try
            FormatAndSend(e)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues one notification and makes sure the shared timer will deliver it. Without a custom
    ''' interval, pacing depends on the user's desktop presence: default pacing while a desktop
    ''' connection is available, no-connection pacing otherwise. If the user is not found, the
    ''' current strategy is kept.
    ''' </summary>
    Public Sub SendPushMessage(registrationID As String, fromName As String, fromKey As String, ByVal message As String, ByVal messageID As String)
        Try
            If gCustomPushNotificationInterval = 0 Then 'set default
                'check available desktop
                Dim us As MultiUser = LSUserCollection.GetUser(Me.Jid.Bare)
                If us IsNot Nothing Then
                    If us.AvailableDesktopConnection Then 'set default
                        ' The strategy is replaced only when its type changes, so an existing
                        ' instance and any state it holds carries over between messages of the
                        ' same kind.
                        If Not _messageElapsedTime.GetType.Equals(GetType(DefaultMessageElapsedTime)) Then
                            _messageElapsedTime = New DefaultMessageElapsedTime
                        End If
                    Else
                        If Not _messageElapsedTime.GetType.Equals(GetType(NoConnectionMessageElapsedTime)) Then
                            _messageElapsedTime = New NoConnectionMessageElapsedTime
                        End If
                    End If
                End If
            End If
            ' AddMessage ignores a non-empty ID that is already queued, so an edit whose replace
            ' id points at a still-queued message adds nothing.
            AddMessage(messageID, ConvertMessage(fromName, fromKey, message, messageID), AdditionalConvertMessage(fromName, fromKey, message, messageID))
            StartMessageTimer()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

#End Region

#Region "FormatAndSend"
    ''' <summary>
    ''' Payloads take the form code^sid^body, with codes 1 for chat, 2 for group chat, 4 for files,
    ''' 5 for contact requests, 7 for twitter requests and 8 for deletion acknowledgements; code 6
    ''' (voice) is built in ProcessVoiceMessage. For example, a chat with id abc and body hi becomes
    ''' 1^abc^hi.
    ''' </summary>
    Public Sub FormatAndSend(ByVal e As Element)
        Try
            Dim name As String
            Dim message As String

            Dim sid As String = String.Empty


            Select Case e.GetType
                Case GetType(BELREDOR.Packet.protocol.client.Message)
                    Dim msg As BELREDOR.Packet.protocol.client.Message = CType(e, BELREDOR.Packet.protocol.client.Message)
                    ' Check Replace attribute in msg
                    Dim body As String = msg.Body


                    ' For chat and group chat, sid is the replace child's id attribute when
                    ' present, so an edit refers to the original message; otherwise it is the
                    ' packet's own id.
                    Select Case msg.Type
                        Case MessageType.chat, MessageType.groupchat
                            If CType(msg, Element).SelectSingleElement("replace") IsNot Nothing Then
                                sid = CType(msg, Element).SelectSingleElement("replace").GetAttribute("id")
                            Else
                                sid = msg.Id
                            End If
                            If CType(msg, Element).SelectSingleElement(GetType(x.Event)) IsNot Nothing Then
                                Dim eve As x.Event = CType(CType(msg, Element).SelectSingleElement(GetType(x.Event)), x.Event)
                                ' A displayed event means the message was seen, so the queue is
                                ' emptied through RemoveMessage, which clears every entry
                                ' regardless of the id, and no notification is made.
                                If eve.Displayed Then
                                    RemoveMessage(eve.Id)
                                    Exit Sub
                                End If
                            End If
                            If sid Is Nothing Then
                                sid = String.Empty
                            End If
                            If body Is Nothing Then
                                body = String.Empty
                            End If
                    End Select

                    ' A rid attribute marks a reply whose body is JSON; only its readable text is
                    ' pushed.
                    If CType(msg, Element).HasAttribute("rid") Then
                        body = GetChildReplyMessage(body)
                    End If

                    Select Case msg.Type
                        Case MessageType.normal
                        Case MessageType.chat 'Send Normal Message to Mobile
                            ' A chat whose sender has this connection's own user part is the
                            ' user's own traffic, which shows they are active elsewhere; pending
                            ' notifications are cleared unless the packet carries an event, and
                            ' nothing is pushed.
                            If CType(msg, XElement).From.User = Me.Jid.User Then
                                If CType(msg, Element).SelectSingleElement(GetType(x.Event)) Is Nothing Then
                                    RemoveMessage(String.Empty)
                                End If

                                Exit Sub
                            End If
                            ' This checks the packet's original body, not the normalized copy, so
                            ' bodiless chats are dropped here.
                            If msg.Body Is Nothing Then Exit Sub

                            ' The sender must be a known user; their display name becomes the
                            ' notification title.
                            Dim user As MultiUser = CType(LSUserCollection.GetUser(CType(msg, XElement).From.Bare.ToString), MultiUser)

                            If user Is Nothing Then Exit Sub

                            ' notification
                            name = user.Display_Name
                            message = 1 & "^" & sid & "^" & body
                            SendPushMessage(MobileKey, name, CType(msg, XElement).From.Bare, message, sid)
                        Case MessageType.groupchat 'Send Groupchat message to Mobile

                            ' A group message whose resource equals this user's display name is
                            ' the user's own echo, handled like the chat case above.
                            If CType(msg, XElement).From IsNot Nothing AndAlso CType(msg, XElement).From.Resource IsNot Nothing AndAlso CType(msg, XElement).From.Resource = Me.DisplayName Then
                                If CType(msg, Element).SelectSingleElement(GetType(x.Event)) Is Nothing Then
                                    RemoveMessage(String.Empty)
                                End If

                                Exit Sub : End If

                            ' A command attribute routes voice-hash messages to
                            ' ProcessVoiceMessage; other commands fall through to normal group
                            ' handling. A non-numeric value throws, and the outer handler logs it
                            ' and drops the packet.
                            If CType(msg, Element).HasAttribute("cmd") Then
                                Dim cmd As CAD = Convert.ToInt32(CType(msg, Element).GetAttribute("cmd"))

                                Select Case cmd
                                    Case CAD.MessageHashValueForIphone
                                        ProcessVoiceMessage(msg)
                                        Exit Sub
                                    Case Else

                                End Select
                            End If

                            If msg.Body Is Nothing Then Exit Sub

                            ' Chat-room messages skip ones whose numeric fu sender id equals this
                            ' user. When rname is non-empty, the exclusion check uses the sender's
                            ' bare JID, and the title becomes "room - resource".
                            If CType(msg, Element).HasAttribute("chatroom") Then
                                Dim fromUserid As Long
                                Dim roomname As String = String.Empty

                                If CType(msg, Element).HasAttribute("fu") Then
                                    Long.TryParse(CType(msg, Element).GetAttribute("fu"), fromUserid)
                                    If fromUserid = Me.Jid.User Then Exit Sub
                                End If
                                If CType(msg, Element).HasAttribute("rname") Then
                                    roomname = CType(msg, Element).GetAttribute("rname")
                                End If

                                If Not String.IsNullOrEmpty(roomname) Then
                                    If Not IsValidRoom(CType(msg, XElement).From.Bare) Then Exit Sub
                                End If

                                message = 2 & "^" & sid & "^" & body
                                SendPushMessage(MobileKey, String.Format("{0} - {1}", roomname, CType(msg, XElement).From.Resource), CType(msg, XElement).From.ToString, message, sid)
                            Else
                                message = 2 & "^" & sid & "^" & body
                                SendPushMessage(MobileKey, CType(msg, XElement).From.Resource, CType(msg, XElement).From.ToString, message, sid)
                            End If
                        ' Error-type messages carry server commands in the cmd attribute; each
                        ' branch builds its own payload code.
                        Case MessageType.error
                            Select Case Convert.ToInt32(CType(msg, Element).GetAttribute("cmd"))
                                Case CAD.ContactRequest
                                    ' Contact requests are pushed only when the mail attribute is
                                    ' A and a sender is present.
                                    If CType(msg, Element).GetAttribute("mail") = "A" AndAlso CType(msg, XElement).From IsNot Nothing Then
                                        Dim fromUser As MultiUser = CType(LSUserCollection.GetUser(CType(msg, XElement).From.Bare.ToString), MultiUser)
                                        sid = msg.Id
                                        name = fromUser.Display_Name
                                        message = 5 & "^" & sid & "^" & body
                                        SendPushMessage(MobileKey, name, CType(msg, XElement).From.Bare, message, sid)
                                    End If
                                    Exit Sub
                                Case CAD.MessageHashValueForIphone
                                    ProcessVoiceMessage(msg)
                                Case CAD.TwitterRequest
                                    Dim fromUser As MultiUser = CType(LSUserCollection.GetUser(CType(msg, XElement).From.Bare.ToString), MultiUser)
                                    If fromUser Is Nothing Then Exit Sub
                                    sid = msg.Id
                                    name = fromUser.Display_Name
                                    message = 7 & "^" & sid & "^" & body
                                    SendPushMessage(MobileKey, name, CType(msg, XElement).From.Bare, message, sid)
                                ' A delete acknowledgement clears the queue and then sends 8^id
                                ' immediately with count -1, bypassing the queue and the timer.
                                Case CAD.AfterSendMessage
                                    'cmd return "<cmd type="4" mid="dbf8a339-f33b-4d92-b798-90cfcc2a521b" cmd="117" />" if it send to offline users
                                    RemoveMessage(msg.Id)
                                    message = 8 & "^" & msg.Id

                                    SendPushMessage(message, -1, message, False)
                            End Select
                    End Select
            End Select

            ' File offers arrive as IQ packets with an SI child; a packet with no file is ignored.
            If e.GetType Is GetType(BELREDOR.Packet.protocol.client.IQ) OrElse e.GetType Is GetType(BELREDOR.Packet.protocol.advanced.SIIq) Then
                Dim iqPacket As BELREDOR.Packet.protocol.client.IQ = CType(e, BELREDOR.Packet.protocol.client.IQ)

                If e.SelectSingleElement(GetType(SI)) IsNot Nothing Then
                    Dim siElement As SI = TryCast(e.SelectSingleElement(GetType(SI)), SI)
                    If siElement.File Is Nothing Then Exit Sub

                    Dim fromu As MUser = Nothing

                    ' How the sender is looked up depends on where the offer came from: group-file
                    ' or chatroom offers treat the resource as a user id, conference offers treat
                    ' it as a user name, and direct offers use the bare JID. Offers from this user
                    ' or an unknown user are skipped.
                    If e.HasAttribute("chatroom") OrElse CType(iqPacket, XElement).From.Server.Contains("groupfile.") Then
                        fromu = LSUserCollection.GetUser(CType(iqPacket, XElement).From.Resource)
                    ElseIf CType(iqPacket, XElement).From.Server.Contains("conference.") Then
                        fromu = LSUserCollection.GetUserByName(CType(iqPacket, XElement).From.Resource)
                    Else
                        fromu = CType(LSUserCollection.GetUser(CType(iqPacket, XElement).From.Bare.ToString), MUser)
                    End If

                    If fromu Is Nothing OrElse fromu.User_Id = Me.Jid.User Then Exit Sub

                    sid = e.GetAttribute("hash")
                    name = fromu.Display_Name
                    ' The file hash serves as sid and the body is empty, for example 4^hash^.
                    message = 4 & "^" & sid & "^"
                    SendPushMessage(MobileKey, name, CType(iqPacket, XElement).From.ToString, message, sid)
                End If
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Voice notes are sent at once rather than queued: 6^code is converted, then pushed with count
    ''' -1 and the voice flag. Messages without the R attribute are ignored. The name comes from the
    ''' user record, or from the resource for conference senders.
    ''' </summary>
    Private Sub ProcessVoiceMessage(ByVal msg As client.Message)
        Try
            If Not CType(msg, Element).HasAttribute(ConstMessageHashValueForIphoneAttributeR) Then Exit Sub
            Dim message As String
            Dim sid As String = String.Empty
            Dim name As String
            Dim umsg As MultiUser = CType(LSUserCollection.GetUser(CType(msg, XElement).From.Bare.ToString), MultiUser)
            Dim code_str As String = CType(msg, Element).GetAttribute(ConstMessageHashValueForIphoneAttributeK)

            sid = msg.Id
            If umsg IsNot Nothing Then
                name = umsg.Display_Name
            ElseIf CType(msg, XElement).From.Server.Contains("conference.") Then
                name = CType(msg, XElement).From.Resource
            End If
            message = 6 & "^" & code_str

            message = ConvertMessage(name, CType(msg, XElement).From.Bare, message, sid)
            SendPushMessage(message, -1, GetAdditionalVoiceMessage(message, code_str), True)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
#End Region

#Region "Public Validate"

#Region "Start Key"
    ''' <summary>
    ''' Does nothing if the timer already exists, so repeated calls never stack handlers; the
    ''' Elapsed handler runs on a timer thread.
    ''' </summary>
    Public Sub StartTimer()
        Try
            If _validateKeyTimer Is Nothing = False Then Exit Sub
            _validateKeyTimer = New System.Timers.Timer

            With _validateKeyTimer
                .Enabled = True
                ' 24 * 60 * 60000 = 86,400,000 milliseconds.
                .Interval = 24 * 60 * 60000 ' Equal to a day
                AddHandler .Elapsed, Sub()
                                         TimerElapsed()
                                     End Sub
            End With
        Catch ex As Exception
            AppendLog("PushNotificationConnection-StartTimer", ex)
        End Try
    End Sub
#End Region

#Region "Stop Key"
    Public Sub StopTimer()
        Try
            If _validateKeyTimer Is Nothing Then Exit Sub

            With _validateKeyTimer
                .Stop()
                .Enabled = False
            End With
            _validateKeyTimer = Nothing
        Catch ex As Exception
            AppendLog("PushNotificationConnection-StopTimer", ex)
        End Try
    End Sub
#End Region

#Region "TimerElapsed"
    ''' <summary>
    ''' Handles the event that triggers after an amount of time has elapsed.
    ''' </summary>
    Public Sub TimerElapsed()
        Try
            ' TimeSpan.Days counts whole days, so a key updated 3 days and 23 hours ago gives 3
            ' and nothing happens; at 4 days the check passes. The timer is stopped first, so
            ' validation runs once.
            If (Now - _mobileKeyUpdatedDate).Days > 3 Then
                StopTimer()

                'Create extension connection for test validate
                Dim u As MultiUser = CType(LSUserCollection.GetUser(Me.Jid.Bare), MultiUser)

                If u IsNot Nothing Then
                    'Validate push id , clear the key immediately if invalid
                    Dim msg As New client.Message
                    msg.Type = MessageType.error
                    msg.From = Me.Jid
                    msg.SetAttribute("os", Me.Version)
                    msg.SetAttribute("cmd", CAD.MessageUnRegisterKey)
                    msg.SetAttribute("mt", 5)

                    msg.SetAttribute("clear", "1")
                    msg.SetAttribute("pushconn", "1")

                    msg.Body = Me.MobileKey

                    ' create extend connection- 
                    ASActions.ProcessData(u, Me, 5, "", CAD.MessageUnRegisterKey, msg, False)
                End If
            End If
        Catch ex As Exception
            AppendLog("PushNotificationConnection-TimerElapsed", ex)
        End Try
    End Sub
#End Region

#End Region

#Region "MessageTimer"

    ''' <summary>
    ''' CheckUser on the mobile key stops a second subscription, so repeated StartMessageTimer calls
    ''' add at most one handler per key.
    ''' </summary>
    Private Sub AddTimerHandler()
        Try
            If PushNotificationMessageTimer.CheckUser(Me.MobileKey) = True Then Exit Sub
            AddHandler PushNotificationMessageTimer.MessageTimerElapsedEvent, AddressOf MessageTimerElapsed
            PushNotificationMessageTimer.AddUser(Me.MobileKey, Me.Jid.User)
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Removing a handler that is not attached has no effect, so this can run on an already stopped
    ''' connection.
    ''' </summary>
    Private Sub RemoveTimerHandler()
        Try
            RemoveHandler PushNotificationMessageTimer.MessageTimerElapsedEvent, AddressOf MessageTimerElapsed
            PushNotificationMessageTimer.RemoveUser(Me.MobileKey, Me.Jid.User)
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Public entry used after queuing a message; see AddTimerHandler.
    ''' </summary>
    Public Sub StartMessageTimer()
        Try
            AddTimerHandler()
        Catch ex As Exception
            AppendLog("PushNotificationConnection-StartTimer", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Called when the queue is cleared or the connection closes.
    ''' </summary>
    Public Sub StopMessageTimer()
        Try
            RemoveTimerHandler()
        Catch ex As Exception
            AppendLog("PushNotificationConnection-StopTimer", ex)
        End Try
    End Sub

#Region "Private Pause Timer"
    ''' <summary>
    ''' Same effect as StopMessageTimer; IsValidMessageElapsedTime uses it once the strategy reports
    ''' the interval is up.
    ''' </summary>
    Private Sub PauseMessageTimer()
        Try
            RemoveTimerHandler()
        Catch ex As Exception
            AppendLog("PushNotificationConnection-PauseMessageTimer", ex)
        End Try
    End Sub
#End Region
#Region "Private Resume Timer"
    ''' <summary>
    ''' Re-subscribes through AddTimerHandler with the same duplicate guard.
    ''' </summary>
    Private Sub ResumeMessageTimer()
        Try
            AddTimerHandler()
        Catch ex As Exception
            AppendLog("PushNotificationConnection-PauseMessageTimer", ex)
        End Try
    End Sub
#End Region

#End Region

#Region "Check Valid Room To Send Push Notificaiton"

    ''' <summary>
    ''' True means pushes are allowed; any failure is treated as allowed.
    ''' </summary>
    Private Function IsValidRoom(ByVal roomname As String) As Boolean
        Dim ret As Boolean = True
        Try
            ret = Not CheckRoomExists(roomname)
        Catch ex As Exception
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Comparison is on the lowercased name; returns False if the list is missing or the lookup
    ''' throws.
    ''' </summary>
    Public Function CheckRoomExists(ByVal roomname As String) As Boolean
        Dim ret As Boolean
        Try
            ret = ExcludedChatrooms.Contains(roomname.ToLower)
        Catch ex As Exception
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Lowercases before removing, matching how AddRoom stores names.
    ''' </summary>
    Public Sub RemoveRoom(ByVal roomname As String)
        Try
            ExcludedChatrooms.Remove(roomname.ToLower)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the list free of case-insensitive duplicates, for example Room and room are stored
    ''' once as room.
    ''' </summary>
    Public Sub AddRoom(ByVal roomname As String)
        Try
            If CheckRoomExists(roomname) Then
                Exit Sub
            End If
            ExcludedChatrooms.Add(roomname.ToLower)
        Catch ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Null or empty IDs skip the duplicate check, so two queued messages with empty sid are both
    ''' kept.
    ''' </summary>
    Public Sub AddMessage(ByVal messageID As String, ByVal message As String, ByVal additionalMessage As String)
        Try
            If _messageList Is Nothing Then Exit Sub
            If Not String.IsNullOrEmpty(messageID) Then
                If CheckMessageExists(messageID) Then Exit Sub
            End If

            _messageList.Add(New PushNotificationArg With {
                             .MessageID = messageID,
                             .Message = message,
                             .AdditionalMessage = additionalMessage})
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The given ID only has to be non-Nothing (String.Empty works); the whole queue is cleared,
    ''' the interval reset, and the shared timer detached through ClearMessage.
    ''' </summary>
    Public Sub RemoveMessage(ByVal messageID As String)
        Try
            If _messageList Is Nothing OrElse _messageList.Count = 0 OrElse messageID Is Nothing Then Exit Sub
            _messageList.Clear()
            ResetInterval()

            If _messageList.Count = 0 Then
                ClearMessage()

                ' The empty push is sent once per delivered flag, because the flag is reset before
                ' sending.
                If IsMessageDelivered Then
                    IsMessageDelivered = False
                    SendPushMessage("", 0)
                End If
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the lookup throws, for example on a released queue.
    ''' </summary>
    Public Function CheckMessageExists(ByVal messageID As String) As Boolean

        Try
            Return (From arg As PushNotificationArg In _messageList Where arg.MessageID = messageID).Count > 0
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' True when any queued entry has empty message text.
    ''' </summary>
    Public Function CheckMessageDelivered() As Boolean
        Try
            Return (From arg As PushNotificationArg In _messageList Where String.IsNullOrEmpty(arg.Message)).Count > 0
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Count is narrowed to Short.
    ''' </summary>
    Public Function MessageCount() As Short
        Return _messageList.Count
    End Function

    Public Sub ClearMessage()
        Try
            If _messageList IsNot Nothing Then _messageList.Clear()
            StopMessageTimer()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Sub ResetInterval()
        _messageInterval = 0
    End Sub

    ''' <summary>
    ''' The strategy judges the current interval; when it is satisfied the timer is detached until
    ''' the next AddMessage restarts it. Returns False if an error occurs.
    ''' </summary>
    Public Function IsValidMessageElapsedTime() As Boolean
        Try
            Dim ret As Boolean = _messageElapsedTime.ValidMessageTime(_messageInterval)
            If ret Then PauseMessageTimer()

            Return ret
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the JSON Message field, falling back to the first UsersMessages entry; with Message
    ''' null in the sample shape, Test Para 1 is returned. Any parse failure returns the input
    ''' unchanged.
    ''' </summary>
    Public Shared Function GetChildReplyMessage(ByVal msg As String)
        Try
            ' {"PhotoLogSource":false,"MessageUserId":141527982693225,"Message":null,"TaggedUsers":null,"UsersMessages":[{"UserId":154316209700023824,"Message":"Test Para 1"},{"UserId":154817590070050629,"Message":"Test Para 2"}]}
            Dim ret As String = msg

            Try
                Dim jsonMessage As JsonMessage = JsonToObject(Of JsonMessage)(msg.ToString)
                If jsonMessage IsNot Nothing Then
                    ret = jsonMessage.Message

                    If String.IsNullOrEmpty(ret) Then
                        ret = jsonMessage.UsersMessages(0).Message
                    End If
                End If
            Catch ex As Exception

            End Try

            Return ret
        Catch ex As Exception
            AppendLog("GetChildReplyMessage", ex)
        End Try
    End Function

    ''' <summary>
    ''' Marks that a notification reached the device, which RemoveMessage later uses.
    ''' </summary>
    Public Sub UpdateMessageDelieverd()
        Try
            IsMessageDelivered = True
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub
End Class
#End Region
