Imports System.Text
Imports BELREDOR.ValvaTec
Imports BELREDOR.ValvaTec.Commands
Imports BELREDOR.ValvaTec.Constants
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet.protocol.iq
Imports BELREDOR.Packet.protocol.iq.privacy

Public Class MessageHandler

    ''' <summary>
    ''' Dispatches one inbound client message by its stanza type. It handles delete and undo-delete
    ''' markers first, then sends delivery reports, copies to the sender's own sessions, routes the
    ''' message, forwards read, reaction and vote events, and finally logs. Each branch returns as
    ''' soon as its work is done. Any exception is caught and logged, and when the error text names
    ''' a failed 'UnauthUser' cast, the raw stanza is also appended to the file log.
    ''' </summary>
    Public Shared Sub ProcessElement(ByVal u As XUser, ByVal c As XmppConnection, ByVal msg As BELREDOR.Packet.protocol.client.Message)
        ' These flags are set only from an x Event's Reacted or Voted flag. They let a body-less
        ' reaction or vote still reach logging, and they are passed into LogUserMessage.
        Dim isReactedMessage As Boolean, isVoteMessage As Boolean
        Try
            ' TryCast yields Nothing for other user types. mu is used to send to the sender's own
            ' connections and fromUser supplies the sender Jid on the group paths.
            Dim mu As MultiUser = TryCast(u, MultiUser)
            Dim fromUser As MUser = TryCast(u, MUser)
            Select Case msg.Type
                Case MessageType.chat
                    ' Fill From with the sender's Jid when the client left it out, so routing and
                    ' the delivery report, which reverses From and To, have an address.
                    If msg.From Is Nothing AndAlso mu IsNot Nothing Then msg.From = mu.Jid
                    ' A message still carrying "deleted" is treated as a revert. The marker is
                    ' dropped and the message is bounced back on the same connection. With
                    ' "errmsg" processing stops there; otherwise it continues through normal
                    ' routing below.
                    If msg.HasAttribute("deleted") Then 'undo delete - revert
                        msg.RemoveAttribute("deleted")
                        If gTrace Then
                            Dim msgId As String
                            msgId = GetMessageId(msg)
                            TraceLog.Write("MessageHandler-ProcessElement-deleted-Processed: " & u.User_Id & ",MessageID: " & msgId & ",IsMobileClient: " & c.IsMobileClient & ",IsTempConnection: " & c.IsTempConnection)
                        End If
                        c.Send(msg)
                        If msg.HasAttribute("errmsg") Then Exit Sub
                    ElseIf IsDeletedMessage(u, msg) AndAlso u IsNot Nothing AndAlso Not msg.HasAttribute("delprocessed") Then 'deleted message, to update in log server
                        ' The offline copy is removed first. Admin deletions lose the marker, go
                        ' back to the sender's connection and then fall through to normal
                        ' delivery. All other deletions get the session and company id and go only
                        ' to the log server, with nothing delivered to the recipient.
                        ASActions.DeleteOfflineFile(msg)
                        If msg.HasAttribute("admin") Then
                            msg.RemoveAttribute("deleted")
                            c.Send(msg)
                        Else
                            msg.SetAttribute("sessionid", c.SessionId)
                            SetCompanyIDToMessage(u, msg)
                            SendToLogServer(msg)
                            Exit Sub
                        End If
                    End If

                    ' The report goes out before routing. SendDeliveryReport ignores body-less
                    ' messages, so typing and receipt events never produce reports.
                    SendDeliveryReport(u, msg)

                    If mu IsNot Nothing Then
                        ' Copies go to the sender's other sessions unless sender and recipient
                        ' share a user part. In that case SendMessage delivers to that same user
                        ' with the connection excluded.
                        If msg.From.User <> msg.To.User Then mu.Send(c, msg)
                        If c IsNot Nothing Then
                            ' Only real content, or anything without an x Event, refreshes the
                            ' sender's network record, so pure receipts leave it unchanged. The
                            ' first message marks the connection valid.
                            If msg.Body IsNot Nothing OrElse msg.SelectSingleElement(GetType(protocol.x.Event)) Is Nothing Then mu.SetNetworkID(c.NetworkID, c.SessionId, True, False, c.DeviceID, c.IsMobileClient, c.IsTerminalClient)
                            If Not c.ValidConnection Then c.ValidConnection = True
                        End If
                    End If
                    ' Runs before routing so a mobile typing notice carries "mobile"=1 when the
                    ' recipient gets it.
                    CheckTypingFromMobileDevice(c, msg)

                    ' Retried messages skip routing but still go through the event forwarding and
                    ' logging below.
                    If Not msg.HasAttribute("retry") Then SendMessage(u, c, msg)

                    ' Displayed and acknowledge events are copied to the sender's own sessions,
                    ' stamped with the session id and only when mu.RemoteServerID is 0. Unless
                    ' "otr" is present, a clone is sent as a read record, so the "cid" that
                    ' LogReadData adds goes onto the clone and not onto msg.
                    If msg.SelectSingleElement(GetType(protocol.x.Event)) IsNot Nothing Then
                        Dim ev = CType(msg.SelectSingleElement(GetType(protocol.x.Event)), protocol.x.Event)
                        If ev.Displayed OrElse ev.Acknowledge OrElse ev.Acknowledged Then
                            If mu IsNot Nothing Then
                                msg.SetAttribute("sessionid", c.SessionId)
                                If mu.RemoteServerID = 0 Then mu.Send(msg)
                            End If
                            If msg.HasAttribute("otr") Then Exit Sub
                            LogReadData(New LogReadMessage(u, CType(msg.Clone(), protocol.client.Message)))
                        End If
                        ' Reactions and votes are forwarded the same way and set the flags used
                        ' for logging. Any other event without a body ends processing here, since
                        ' LogData would discard it anyway.
                        If ev.Reacted OrElse ev.Voted Then
                            If mu IsNot Nothing Then
                                msg.SetAttribute("sessionid", c.SessionId)
                                If mu.RemoteServerID = 0 Then mu.Send(msg)
                            End If

                            If ev.Reacted Then
                                isReactedMessage = True
                            ElseIf ev.Voted Then
                                isVoteMessage = True
                            End If
                        ElseIf msg.Body Is Nothing Then
                            Exit Sub
                        End If
                    End If

                    ' Buzz messages are never logged. For NOTIFY messages, reactions and votes, an
                    ' OTR value of "1" suppresses logging. Example: a body with NOTIFY and OTR="1"
                    ' exits, while a body with OTR="1" but no NOTIFY is still logged.
                    If msg.Body IsNot Nothing OrElse isReactedMessage OrElse isVoteMessage Then
                        If Not msg.HasAttribute("buzz") Then
                            If msg.HasAttribute(WebAPIConstant.NOTIFY) OrElse isReactedMessage OrElse isVoteMessage Then
                                If msg.HasAttribute(WebAPIConstant.OTR) AndAlso msg.GetAttribute(WebAPIConstant.OTR).Equals("1") Then
                                    Exit Sub
                                End If
                            End If
                            LogData(New LogUserMessage(u, CType(msg.Clone(), protocol.client.Message), CAD.MESSAGE, "", isReactedMessage, isVoteMessage))
                        End If
                    End If
                Case MessageType.normal
                    ' A plug-in's request to the server itself (an mt, no addressee), as 021 sends its events request (cmd 147).
                    If msg.To Is Nothing AndAlso msg.HasAttribute("mt") Then ProcessData(u, c, msg) : Exit Sub
                    ' Normal messages addressed to someone are handled like chat, but without the
                    ' delete handling and without the "retry" check before routing.
                    If msg.From Is Nothing AndAlso mu IsNot Nothing Then msg.From = mu.Jid
                    ' Content ("se" counts as content) is copied to the sender's sessions.
                    ' Event-only messages forward receipts, reactions and votes to the sender's
                    ' sessions. Anything else is treated as typing and may get the mobile flag.
                    If msg.Body IsNot Nothing OrElse msg.HasAttribute("se") Then
                        If mu IsNot Nothing Then
                            mu.Send(c, msg) 'Send to Client(ClientPC), it will be forward to plugin if needed
                            If c IsNot Nothing AndAlso (msg.Body IsNot Nothing OrElse msg.SelectSingleElement(GetType(protocol.x.Event)) Is Nothing) Then
                                mu.SetNetworkID(c.NetworkID, c.SessionId, True, False, c.DeviceID, c.IsMobileClient, c.IsTerminalClient)
                            End If
                        End If
                    ElseIf msg.SelectSingleElement(GetType(protocol.x.Event)) IsNot Nothing Then
                        Dim ev = CType(msg.SelectSingleElement(GetType(protocol.x.Event)), protocol.x.Event)
                        If ev.Displayed OrElse ev.Acknowledge OrElse ev.Acknowledged OrElse ev.Reacted OrElse ev.Voted Then
                            If mu IsNot Nothing Then
                                msg.SetAttribute("sessionid", c.SessionId)
                                If mu.RemoteServerID = 0 Then mu.Send(msg)
                            End If
                        End If
                    Else
                        CheckTypingFromMobileDevice(c, msg)
                    End If

                    ' The delivery report and routing run in all three sub-cases above. Normal
                    ' messages are not logged from this branch.
                    SendDeliveryReport(u, msg)

                    SendMessage(u, c, msg)
                Case MessageType.groupchat
                    ' A groupchat without an addressee is dropped. isChatRoom picks the chat-room
                    ' path over the multi-user-chat path. roomOwner is the server key taken from
                    ' the room's user part, and it is compared with gASKEY to decide between local
                    ' and remote handling.
                    If msg.To Is Nothing Then Exit Sub
                    Dim isChatRoom As Boolean = msg.HasAttribute("chatroom")
                    Dim roomOwner As String = GroupServerKey(msg.To.User)
                    ' Unlike chat, a group revert is bounced only when it carries "errmsg". In
                    ' that case From and To are swapped first so the message returns to its
                    ' sender. Other reverts continue into normal group handling.
                    If msg.HasAttribute("deleted") Then 'undo delete - revert
                        If gTrace Then
                            Dim msgId As String
                            msgId = GetMessageId(msg)
                            TraceLog.Write("MessageHandler-ProcessElement-deleted-gc-Processed: " & u.User_Id & ",MessageID: " & msgId & ",IsMobileClient: " & c.IsMobileClient & ",IsTempConnection: " & c.IsTempConnection)
                        End If
                        msg.RemoveAttribute("deleted")
                        If msg.HasAttribute("errmsg") Then
                            msg.Swap()
                            c.Send(msg)
                            Exit Sub
                        End If
                    ElseIf Not msg.HasAttribute("admin") AndAlso IsDeletedMessage(u, msg) AndAlso u IsNot Nothing AndAlso Not msg.HasAttribute("delprocessed") Then 'deleted message, to update in log server
                        If msg.From Is Nothing AndAlso mu IsNot Nothing Then msg.From = mu.Jid
                        msg.SetAttribute("sessionid", c.SessionId)
                        SetCompanyIDToMessage(u, msg)
                        SendToLogServer(msg)
                        Exit Sub
                    End If

                    ' A body-less event is a read signal. Acknowledgements are logged through
                    ' LogReadData for chat rooms, or through LogGroupReadData for multi-user chat,
                    ' which also adds the member list. Everything else may get the mobile flag and
                    ' refreshes the sender's network record.
                    If msg.Body Is Nothing AndAlso msg.SelectSingleElement(GetType(protocol.x.Event)) IsNot Nothing Then 'Read Signal
                        Dim ev = CType(msg.SelectSingleElement(GetType(protocol.x.Event)), protocol.x.Event)
                        If ev.Acknowledge OrElse ev.Acknowledged Then
                            If isChatRoom Then
                                LogReadData(New LogReadMessage(u, CType(msg.Clone(), protocol.client.Message)))
                            Else
                                LogGroupReadData(New LogReadMessage(u, CType(msg.Clone(), protocol.client.Message)))
                            End If
                        End If
                    Else
                        CheckTypingFromMobileDevice(c, msg)

                        If mu IsNot Nothing AndAlso c IsNot Nothing Then
                            mu.SetNetworkID(c.NetworkID, c.SessionId, True, False, c.DeviceID, c.IsMobileClient, c.IsTerminalClient)
                        End If

                    End If

                    ' A non-numeric "cmd" makes Convert.ToInt32 throw. The outer Catch then logs
                    ' the error and the message goes no further. Voice processing runs in addition
                    ' to the normal flow below.
                    If msg.HasAttribute("cmd") AndAlso Convert.ToInt32(msg.GetAttribute("cmd")) = CAD.STOVOICE Then
                        ASActions.ProcessVoiceMessage(u, c, msg)
                    End If

                    ' On the chat-room path a body stamps the sender id as "fu" and updates the
                    ' sender's last-seen time in the room. A Displayed event updates the reader's
                    ' last-seen time, is copied to the sender's sessions and stops there.
                    If isChatRoom Then
                        If msg.Body IsNot Nothing AndAlso u IsNot Nothing Then
                            msg.SetAttribute("fu", u.User_Id)
                            gLS.UpdateLastSeenDateInRoom(msg.To.Bare, u.User_Id, Now)
                        End If
                        If msg.Body Is Nothing AndAlso msg.SelectSingleElement(GetType(protocol.x.Event)) IsNot Nothing Then
                            Dim ev = CType(msg.SelectSingleElement(GetType(protocol.x.Event)), protocol.x.Event)
                            If ev.Displayed Then
                                If Not String.IsNullOrEmpty(u.Key) Then gLS.UpdateLastSeenDateInRoom(msg.To.Bare, UserID(u.Key), Now)
                                If mu IsNot Nothing Then
                                    mu.Send(c, msg)
                                End If
                                Exit Sub
                            ElseIf ev.Reacted Then
                                isReactedMessage = True
                            ElseIf ev.Voted Then
                                isVoteMessage = True
                            End If
                        End If
                        ' Retried messages are not forwarded again. With "remoteserver" set, a
                        ' clone goes to the plugin user named in To and processing ends without
                        ' logging. Otherwise, in builds with LOGSERVER = 0, a clone goes out on
                        ' gCSCon.
                        If Not msg.HasAttribute("retry") Then
                            If msg.HasAttribute("remoteserver") Then
                                msg.From = mu.Jid
                                ASActions.SendToPluginUser(msg.To, msg.Clone())
                                Exit Sub
#If LOGSERVER = 0 Then
                            Else
                                gCSCon.Send(msg.Clone())
#End If
                            End If
                        End If
                        ' The logging rules match the chat branch. LogData receives msg itself,
                        ' not a clone, so its "cid" and "dest" changes land on this message. This
                        ' path always returns here.
                        If msg.Body IsNot Nothing OrElse isReactedMessage OrElse isVoteMessage Then
                            If Not msg.HasAttribute("buzz") Then
                                If msg.HasAttribute(WebAPIConstant.NOTIFY) OrElse isReactedMessage OrElse isVoteMessage Then
                                    If msg.HasAttribute(WebAPIConstant.OTR) AndAlso msg.GetAttribute(WebAPIConstant.OTR).Equals("1") Then
                                        Exit Sub
                                    End If
                                End If
                                LogData(New LogUserMessage(u, msg, CAD.MESSAGEGROUP, "", isReactedMessage, isVoteMessage))
                            End If
                        End If
                        Exit Sub
                    Else 'MUC XEP-0045
                        ' In multi-user chat, a Displayed event updates last-seen only when
                        ' CheckGroupChatExists is false for the room. It stops here only when mu
                        ' exists. The echo goes to all occupants for rooms that
                        ' IsRSSingleChatByKey accepts, and to the sender's own sessions otherwise.
                        If msg.Body Is Nothing AndAlso msg.SelectSingleElement(GetType(protocol.x.Event)) IsNot Nothing Then
                            Dim ev = CType(msg.SelectSingleElement(GetType(protocol.x.Event)), protocol.x.Event)
                            If ev.Displayed Then
                                If Not MUCCollection.CheckGroupChatExists(msg.To.Bare) Then gLS.UpdateLastSeenDateInRoom(msg.To.Bare, UserID(u.Key), Now)
                                If mu IsNot Nothing Then
                                    If MUC.IsRSSingleChatByKey(msg.To.Bare) Then
                                        MUC.SendMessageToOccupants(fromUser.Jid, msg, c)
                                    Else
                                        mu.Send(c, msg)
                                    End If
                                    Exit Sub
                                End If
                            ElseIf ev.Reacted Then
                                isReactedMessage = True
                            ElseIf ev.Voted Then
                                isVoteMessage = True
                            End If
                        End If
                        ' An RDOTR command is routed as a direct message with the "cmd" attribute
                        ' stripped, and it is logged as a plain MESSAGE, not as group chat.
                        If msg.HasAttribute("cmd") Then
                            Dim cmd As Integer = Convert.ToInt32(msg.GetAttribute("cmd"))
                            If cmd = CAD.RDOTR Then
                                msg.RemoveAttribute("cmd")  'Send without command in group chat message.
                                SendMessage(u, c, msg)
                                LogData(New LogUserMessage(u, msg, CAD.MESSAGE, "", isReactedMessage, isVoteMessage))
                                Exit Sub
                            End If
                        End If
                        ' A room hosted on this server is fanned out to its occupants. It is
                        ' logged as GROUPCHAT unless it is a buzz or carries "stodotask". A room
                        ' hosted elsewhere is forwarded to the owning server with the sender's
                        ' Jid, display name and company id attached.
                        If gASKEY.Equals(roomOwner) Then
                            MUC.SendMessageToOccupants(fromUser.Jid, msg, c)
                            If (msg.Body IsNot Nothing OrElse isReactedMessage OrElse isVoteMessage) AndAlso Not msg.HasAttribute("buzz") AndAlso Not msg.HasAttribute("stodotask") Then
                                msg.From = fromUser.Jid
                                LogData(New LogUserMessage(u, msg, CAD.GROUPCHAT, "", isReactedMessage, isVoteMessage))
                            End If
                        Else 'for private key of pages on other AS.
                            msg.From = fromUser.Jid
                            msg.SetAttribute("fdname", fromUser.Display_Name)
                            msg.SetAttribute("cid", u.C_Id)
                            ASActions.SendToRemote(u, roomOwner, msg)
                        End If
                    End If
                ' Group channels get no delivery report, no deletion handling and no logging.
                ' There is only local fan-out or forwarding to the room's owning server.
                Case MessageType.groupchannel
                    Dim roomOwner As String = GroupServerKey(msg.To.User)
                    If gASKEY.Equals(roomOwner) Then
                        MUC.SendMessageToOccupants(fromUser.Jid, msg, c)
                    Else 'for private key of pages on other AS.
                        msg.From = fromUser.Jid
                        msg.SetAttribute("fdname", fromUser.Display_Name)
                        msg.SetAttribute("cid", u.C_Id)
                        ASActions.SendToRemote(u, roomOwner, msg)
                    End If
                Case MessageType.headline
                    ' A notice to the users in dest (TaskActions/WorkflowActions.SyncPlugin) goes by its mt, as RemoteASConnection reads a headline.
                    If msg.HasAttribute("dest") Then ProcessData(u, c, msg) : Exit Select
                    ' A headline without "dest" is copied to the sender's sessions. Its body is
                    ' forced to an empty string because LogData discards messages whose body is
                    ' Nothing.
                    If mu IsNot Nothing Then mu.Send(c, msg)
                    If msg.Body Is Nothing Then msg.Body = String.Empty
                    LogData(New LogUserMessage(u, CType(msg.Clone(), protocol.client.Message), CAD.MESSAGE, "", False, False))
                Case MessageType.error
                    ' Errors are handled only for MUser senders. An error whose x child holds an
                    ' Invite is re-sent as an invitation; all other errors are dropped.
                    If fromUser Is Nothing Then Exit Sub
                    If msg.SelectSingleElement("x") IsNot Nothing AndAlso msg.SelectSingleElement("x").SelectSingleElement(GetType(BELREDOR.Packet.protocol.iq.Invite)) IsNot Nothing Then
                        MUC.SendInvitation(fromUser.Jid, msg, c)
                    End If
                Case MessageType.data, MessageType.Plugin, MessageType.PluginRequest, MessageType.Event, MessageType.normal_message, MessageType.set, MessageType.S
                    ' The calendar's and the leave plug-in's requests (001, 005) name the plug-in data type in these forms.
                    ProcessData(u, c, msg)
            End Select
        Catch ex As Exception
            AppendLog("*** Error in MH-ProcessElement", ex)
            If ex.Message.Contains("Unable to cast object of type 'UnauthUser'") Then AppendFile(msg.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Handles command and plugin messages. A message without "mt" is treated as a direct message:
    ''' it is routed, and RDOTR and STOVOICE get their own extra steps. A message with "mt" gets
    ''' command-specific handling, then goes to ASActions.ProcessData and is finally logged with its
    ''' cmd and "dest".
    ''' </summary>
    Private Shared Sub ProcessData(ByVal u As XUser, ByVal c As XmppConnection, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim msgType As MESSAGE_TYPE
            Dim dest As String = String.Empty
            Dim body As String = String.Empty
            Dim cmd As CAD
            Dim isVoice As Boolean
            ' The integer is converted to the CAD enum. With no "cmd" attribute, cmd keeps its
            ' default 0.
            If m.HasAttribute("cmd") Then cmd = Convert.ToInt32(m.GetAttribute("cmd"))
            If m.HasAttribute("mt") Then
                ' CUShort throws for values outside 0 to 65535 or for non-numeric text. The Catch
                ' below then logs the error and the message is not processed.
                msgType = CUShort(m.GetAttribute("mt"))
            Else
                ' A reply declining an off-the-record request carries the sender's session id as
                ' "tsid" before it is routed.
                If cmd = CAD.RDOTR Then  'If Reply of OTR Request Declined
                    m.SetAttribute("tsid", c.SessionId)

                End If
                Dim sendUser As MUser = TryCast(u, MUser)
                If sendUser IsNot Nothing Then SendMessage(sendUser, c, m)
                If cmd = CAD.STOVOICE Then ASActions.ProcessVoiceMessageDeclinedUser(u, m)
                Exit Sub
            End If
            If m.HasAttribute("dest") Then dest = m.GetAttribute("dest")
            If m.Body IsNot Nothing Then body = m.Body
            ' STOW is copied to the sender's sessions and continues. APPSHARE is copied and
            ' returns, with no plugin processing or logging. STOVOICE runs voice processing and
            ' sets isVoice for the plugin call.
            Select Case cmd
                Case CAD.STOW
                    Dim mu As MultiUser = TryCast(u, MultiUser)
                    If mu IsNot Nothing Then mu.Send(c, m)
                Case CAD.APPSHARE
                    Dim mu As MultiUser = TryCast(u, MultiUser)
                    If mu IsNot Nothing Then mu.Send(c, m)
                    Exit Sub
                Case CAD.STOVOICE
                    isVoice = True
                    ASActions.ProcessVoiceMessage(u, c, m)
            End Select
            ASActions.ProcessData(u, c, msgType, dest, cmd, m, isVoice)
            ' Logging is skipped only when all three hold: NOTIFY is present, OTR is present and
            ' OTR equals "1". LogData then acts only on the cmd values it lists and ignores the
            ' rest.
            If Not m.HasAttribute(WebAPIConstant.NOTIFY) OrElse Not m.HasAttribute(WebAPIConstant.OTR) OrElse Not m.GetAttribute(WebAPIConstant.OTR).Equals("1") Then
                LogData(New LogUserMessage(u, CType(m.Clone(), protocol.client.Message), cmd, dest, False, False))
            End If
        Catch ex As Exception
            AppendLog("*** Error in MH-ProcessData", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Routes a direct message either to a user on this server or to the server that owns the
    ''' recipient. Local recipients who cannot take it now get an offline copy.
    ''' </summary>
    Private Shared Sub SendMessage(ByVal u As MUser, ByVal c As XmppConnection, ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            If msg.From Is Nothing AndAlso u IsNot Nothing Then msg.From = u.Jid
            ' A message that names a remote server id and a display name but has no To goes
            ' through CreatePluginUserForMissingRemoteUser. To is then checked again.
            If msg.HasAttribute("rsid") AndAlso msg.To Is Nothing AndAlso msg.HasAttribute("dname") Then
                PluginAction.CreatePluginUserForMissingRemoteUser(u, msg)
            End If
            If msg.To Is Nothing Then Exit Sub

            ' The recipient's server key decides the route. A key equal to gASKEY means the
            ' recipient is on this server; any other key is forwarded to that server.
            Dim asKey As String = ServerKey(msg.To.Bare)
            If gASKEY.Equals(asKey) Then
                Dim sendTo = CType(LSUserCollection.GetUser(msg.To.Bare.ToString), MUser)
                Dim targetUser As MultiUser = Nothing
                If sendTo IsNot Nothing Then
                    If sendTo.GetType().Equals(GetType(MultiUser)) Then targetUser = CType(sendTo, MultiUser)
                    ' A message to oneself is sent with the originating connection so that
                    ' connection can be excluded. Messages to others go to all of the recipient's
                    ' sessions.
                    If u IsNot Nothing AndAlso u.User_Id = sendTo.User_Id Then
                        sendTo.Send(c, msg)
                    Else
                        sendTo.Send(msg)
                    End If
                End If

                ' Delivery is done when the recipient is a PluginUser or a MultiUser with at least
                ' one connection. Otherwise an offline copy is stored, including when the
                ' recipient is not found at all.
                If sendTo IsNot Nothing AndAlso sendTo.GetType().Equals(GetType(PluginUser)) Then
                    Exit Sub
                ElseIf targetUser IsNot Nothing AndAlso targetUser.GetConnectionCount("") > 0 Then
                    Exit Sub
                End If
                ASActions.StoreOfflineMessage(u, msg)
                ' A MultiUser with no connections of any kind but a status other than offline is
                ' put through offline processing. It uses the sender connection's network, device
                ' and mobile details, or the recipient's own network id when there is no
                ' connection.
                If targetUser IsNot Nothing AndAlso targetUser.GetAllConnectionCount() = 0 AndAlso targetUser.UserStatus <> ShowType.offline Then
                    If TRACE_LOG Then AppendFile("SendMessage-No-ConnectionCount: " & sendTo.User_Id & "," & sendTo.Display_Name)
                    Dim deviceID As String = String.Empty
                    Dim networkID As Short
                    Dim isMobileClient As Boolean
                    If c IsNot Nothing Then
                        networkID = c.NetworkID
                        deviceID = c.DeviceID
                        isMobileClient = c.IsMobileClient
                    Else
                        networkID = sendTo.NetworkID
                    End If
                    ASActions.Offline_Process(sendTo, False, 0, networkID, isMobileClient, deviceID)
                End If
            Else
                ASActions.SendToRemote(u, asKey, msg)
            End If
        Catch ex As Exception
            AppendLog("*** Error in SendMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Corrections and deletions carry a "replace" element whose "id" points at the original
    ''' message, and that id takes precedence over the stanza's own Id. The result is an empty
    ''' string for a null message or on error.
    ''' </summary>
    Public Shared Function GetMessageId(ByVal msg As BELREDOR.Packet.protocol.client.Message) As String
        Dim msgId As String = String.Empty
        Try
            If msg IsNot Nothing Then
                If msg.SelectSingleElement("replace") IsNot Nothing Then
                    msgId = msg.SelectSingleElement("replace").GetAttribute("id")
                Else
                    msgId = msg.Id
                End If
            End If
        Catch ex As Exception
            AppendLog("GetMessageId", ex)
        End Try
        Return msgId
    End Function

    ''' <summary>
    ''' A deletion is a "replace" element with a null or empty body. It counts only when the target
    ''' id is non-empty and the company log exists with IsSaveLog set. Example: replace id "a1" with
    ''' an empty body and logging on returns True and sets "deleted"=1; with logging off it returns
    ''' False and the message continues as an ordinary edit.
    ''' </summary>
    Public Shared Function IsDeletedMessage(ByVal u As XUser, ByVal msg As BELREDOR.Packet.protocol.client.Message) As Boolean
        Dim rt As Boolean = False
        Try
            If msg IsNot Nothing AndAlso msg.SelectSingleElement("replace") IsNot Nothing AndAlso String.IsNullOrEmpty(msg.Body) Then
                Dim msgId As String
                msgId = GetMessageId(msg)
                If gTrace Then TraceLog.Write("IsDeletedMessage: " & u.User_Id & ",MessageID: " & msgId)
                If Not String.IsNullOrEmpty(msgId) Then
                    Dim company As CompanyLog = CsvLog.GetCompanyLogIfNotCreate(u.C_Id)
                    If company IsNot Nothing AndAlso company.IsSaveLog Then
                        msg.SetAttribute("deleted", 1)
                        rt = True
                    End If
                End If
            End If
        Catch ex As Exception
            AppendLog(ex)
        End Try
        Return rt
    End Function

    ''' <summary>
    ''' Builds a chat message with an x Event marked ServerDelivered and holding the original id, or
    ''' the "replace" id when one exists. Its From and To are reversed so it goes back to the
    ''' sender. "mtable" is copied so the client can match the report. It is sent through the user,
    ''' not a single connection.
    ''' </summary>
    Private Shared Sub SendDeliveryReport(ByVal u As XUser, ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            If msg.Type <> MessageType.chat AndAlso msg.Type <> MessageType.normal Then Exit Sub
            If msg.Body Is Nothing Then Exit Sub
            If u Is Nothing Then Exit Sub
            Dim msgId As String = GetMessageId(msg)
            Dim report As New BELREDOR.Packet.protocol.client.Message()
            report.Type = MessageType.chat
            report.To = msg.From : report.From = msg.To
            report.XEvent = New protocol.x.Event()
            report.XEvent.ServerDelivered = True : report.XEvent.Id = msgId
            If msg.HasAttribute("mtable") Then
                report.SetAttribute("mtable", msg.GetAttribute("mtable"))
            End If
            u.Send(report)
        Catch ex As Exception
            AppendLog("SendDeliveryReport", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The user's company id wins. The message's "cid" is used only when the user is Nothing or has
    ''' 0. When neither yields a number, "cid" is written as 0, and a TryParse failure also leaves
    ''' 0.
    ''' </summary>
    Private Shared Sub SetCompanyIDToMessage(ByVal user As XUser, ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim cid As Integer
            If user IsNot Nothing Then cid = user.C_Id
            If cid = 0 AndAlso msg.HasAttribute("cid") Then Integer.TryParse(msg.GetAttribute("cid"), cid)
            msg.SetAttribute("cid", cid)
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same company id fallback as SetCompanyIDToMessage, then sends the read record to
    ''' the log server connection.
    ''' </summary>
    Public Shared Sub LogReadData(ByVal log As LogReadMessage)
        Try
            Dim cid As Integer
            If log.user IsNot Nothing Then cid = log.user.C_Id
            If cid = 0 AndAlso log.msg.HasAttribute("cid") Then Integer.TryParse(log.msg.GetAttribute("cid"), cid)
            log.msg.SetAttribute("cid", cid)
            gLSCon.Send(log.msg)
        Catch ex As Exception
            AppendLog("LogReadData", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Besides "cid", adds "dest" as the room members' ids, separated by semicolons, without the
    ''' reader's own id. Example: members 5, 7 and 9 with reader 7 give "5;9". When the room is
    ''' unknown or the reader is its only member, no "dest" is set.
    ''' </summary>
    Public Shared Sub LogGroupReadData(ByVal log As LogReadMessage)
        Try
            Dim cid As Integer
            If log.user IsNot Nothing Then cid = log.user.C_Id
            If cid = 0 AndAlso log.msg.HasAttribute("cid") Then Integer.TryParse(log.msg.GetAttribute("cid"), cid)
            log.msg.SetAttribute("cid", cid)

            Dim groupchat As MUCGroupChat = MUCCollection.GetGroupChat(log.msg.To.BareJid.ToString)
            If groupchat IsNot Nothing Then
                Dim users As List(Of MUCUser) = groupchat.UserList
                Dim sb As New StringBuilder
                Dim uid As Long
                For Each mu In users
                    uid = UserID(mu.UserKey)
                    If uid <> log.user.User_Id Then
                        sb.AppendFormat("{0};", uid)
                    End If
                Next
                If sb.Length > 0 Then
                    sb.Remove(sb.Length - 1, 1)
                    log.msg.SetAttribute("dest", sb.ToString)
                End If
            End If

            gLSCon.Send(log.msg)
        Catch ex As Exception
            AppendLog("LogGroupReadData", ex)
        End Try
    End Sub

    Public Shared Sub LogData(ByVal log As LogUserMessage)
        Try
            ' AndAlso binds tighter than OrElse. The message is skipped when it has no body and is
            ' neither a reaction nor a vote, or when it has no To.
            If log.msg.Body Is Nothing AndAlso Not log.IsReactedMessage AndAlso Not log.IsVoteMessage OrElse log.msg.To Is Nothing Then Exit Sub
            Dim mKey As String
            Dim body As String = log.msg.Body
            Dim sender As Long
            Dim receiver As Long
            Dim u As MUser
            Dim s() As String
            Dim srv_key As String
            Dim cid As Integer
            Dim uStatus As Short

            mKey = log.msg.To.Bare.ToString
            receiver = UserID(mKey)
            u = Nothing
            If log.user IsNot Nothing Then
                sender = log.user.User_Id
                cid = log.user.C_Id
            End If
            If cid = 0 AndAlso log.msg.HasAttribute("cid") Then Integer.TryParse(log.msg.GetAttribute("cid"), cid)
            ' The company id falls back from the user, to the message's "cid", to the server-wide
            ' gCOMPANYID.
            If cid = 0 Then cid = CInt(gCOMPANYID)
            Select Case log.cmd
                ' A local recipient who is not found or has no connections marks the log entry
                ' "ur"="1". Remote recipients are never marked.
                Case CAD.MESSAGE, CAD.RDMUC, CAD.SENDTEXTTOMOBILE
                    If Not IsRemoteUser(mKey) Then
                        u = CType(LSUserCollection.GetUser(mKey), MUser)
                        If u Is Nothing OrElse CType(u, MultiUser).GetConnectionCount("") <= 0 Then log.msg.SetAttribute("ur", "1")
                    End If
                    ChatLog(cid, log.msg)
                ' A custom alert reaches the log server only when its local recipient is
                ' connected; otherwise nothing is logged.
                Case CAD.CUSTOM_ALERT
                    If Not IsRemoteUser(mKey) Then
                        u = CType(LSUserCollection.GetUser(mKey), MUser)
                        If u IsNot Nothing AndAlso CType(u, MultiUser).GetConnectionCount("") > 0 Then
                            log.msg.SetAttribute("cid", cid)
                            gLSCon.Send(log.msg)
                        End If
                    End If
                ' Group-room messages get "cid" and a "dest" list of mentioned users who are
                ' offline, then go to the log server.
                Case CAD.MESSAGEGROUP
                    log.msg.SetAttribute("cid", cid)
                    AddOfflineUserInAtNotification(log.msg)
                    gLSCon.Send(log.msg)
                ' Multi-user-chat messages are logged only when the room exists on this server.
                ' Their "dest" lists the occupants together with their online status.
                Case CAD.GROUPCHAT 'XEP-0045 Multi user chat
                    Dim roomKey As String = log.msg.To.BareJid.ToString
                    Dim chatGroup As MUCGroupChat = MUCCollection.GetGroupChat(roomKey)
                    If chatGroup IsNot Nothing Then
                        log.msg.SetAttribute("dest", MUC.GetAllOccupantsWithOnlineStatus(roomKey, sender))
                        ChatLog(cid, log.msg)
                    End If
                ' Builds "cdest" as entries of user id and status. Example: on this server, "dest"
                ' "4;;8" with 4 connected and 8 not gives "4-1;8-0", and empty entries are
                ' skipped. Users on another server always get 1. A non-numeric id makes CLng
                ' throw, and the whole log entry is lost.
                Case CAD.STOW
                    If String.IsNullOrEmpty(log.dest) Then Exit Sub
                    srv_key = log.msg.To.Bare.ToString
                    s = Split(log.dest, ";")
                    Dim dname As String = String.Empty
                    Dim esid As String = String.Empty
                    ' esid narrows the connection count only for one specific dname. For every
                    ' other dname the empty string is passed to GetConnectionCount.
                    If log.msg.HasAttribute("dname") Then
                        dname = log.msg.GetAttribute("dname")
                        If dname = "Output Messenger" Then
                            esid = log.msg.GetAttribute("esid")
                        End If
                    End If
                    Dim sb As New StringBuilder
                    For Each uid In s
                        If Not String.IsNullOrEmpty(uid) Then
                            u = Nothing

                            mKey = FormatUserKey(srv_key, CLng(uid))
                            uStatus = 0
                            If gASKEY.Equals(srv_key) Then
                                u = CType(LSUserCollection.GetUser(mKey), MUser)
                                If u IsNot Nothing AndAlso CType(u, MultiUser).GetConnectionCount(esid) > 0 Then uStatus = 1
                            Else
                                uStatus = 1 'For External Server
                            End If
                            sb.AppendFormat("{0}-{1};", uid, uStatus)
                        End If
                    Next
                    If sb.Length > 0 Then sb.Remove(sb.Length - 1, 1)
                    Dim sUserList As String = sb.ToString
                    log.msg.SetAttribute("cdest", sUserList)
                    ChatLog(cid, log.msg)
            End Select
        Catch ex As Exception
            AppendFile("*** Error in LogData: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the comma-separated ids in "atnotification" and collects those who are unknown, or are
    ''' a MultiUser with no connections, into a semicolon-separated "dest". Example: "3,4" with 3
    ''' offline and 4 unknown gives "3;4". Users of any other type are left out, and an existing
    ''' "dest" is replaced only when at least one id qualifies.
    ''' </summary>
    Private Shared Sub AddOfflineUserInAtNotification(ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            If Not msg.HasAttribute("atnotification") Then Exit Sub
            Dim users As String = msg.GetAttribute("atnotification")
            If String.IsNullOrEmpty(users) Then Exit Sub
            Dim sb As New StringBuilder()
            Dim us() As String = users.Split(",")
            Dim u As MUser = Nothing
            For Each uid In us
                u = CType(LSUserCollection.GetUserByID(CLng(uid)), MUser)
                If u IsNot Nothing Then
                    If u.GetType() = GetType(MultiUser) Then
                        If CType(u, MultiUser).GetConnectionCount("") = 0 Then
                            sb.AppendFormat("{0};", uid)
                        End If
                    End If
                Else
                    sb.AppendFormat("{0};", uid)
                End If
            Next
            If sb.Length > 0 Then
                sb.Remove(sb.Length - 1, 1)
                msg.SetAttribute("dest", sb.ToString)
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marks only body-less messages without an x Event that come from a mobile connection, which
    ''' are typing notices rather than receipts.
    ''' </summary>
    Private Shared Sub CheckTypingFromMobileDevice(ByVal c As XmppConnection, ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            If msg.Body Is Nothing AndAlso c IsNot Nothing AndAlso c.IsMobileClient AndAlso msg.SelectSingleElement(GetType(protocol.x.Event)) Is Nothing Then
                msg.SetAttribute("mobile", 1)
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
End Class
