Imports System.Text
Imports BELREDOR
Imports BELREDOR.ValvaTec.Func
Imports BELREDOR.ValvaTec.Commands
Imports BELREDOR.CALTANIA
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet.protocol.x
Imports BELREDOR.Packet.protocol.iq
Imports BELREDOR.Packet

Public Class ChatRoom
    ''' <summary>
    ''' CHAT_ROOM is the attribute that CheckChatRoom and GetExitChatRoomMessage set to "1" on
    ''' outgoing presences. CHAT_ROOM_NAME is the attribute that CheckChatRoom reads the requested
    ''' room name from.
    ''' </summary>
    Public Const CHAT_ROOM = "chatroom"
    Public Const CHAT_ROOM_NAME = "chatroomname"
#Region "Chat Room"
    ''' <summary>
    ''' Answers a room-entry presence. The reply goes back to the sender, comes from the room's bare
    ''' JID, and carries a MUC x element. It either holds an error, or an owner/moderator item with
    ''' a self-presence status. A presence with no chatroomname attribute gets no reply at all.
    ''' </summary>
    Public Shared Sub CheckChatRoom(user As OMUser.User, pre As Presence)
        Try
            Dim RoomName As String = String.Empty
            Dim res As Presence = New Presence
            Dim roomsName As String = pre.GetAttribute(ChatRoom.CHAT_ROOM_NAME)
            Dim xElem As Element = New Element("x") With {
               .Namespace = "http://jabber.org/protocol/muc"
           }

            If String.IsNullOrEmpty(roomsName) Then
                Return
            End If
            res.Id = pre.Id
            res.From = pre.To.BareJid
            res.To = pre.From
            res.SetAttribute(ChatRoom.CHAT_ROOM, "1")
            res.AddChild(xElem)

            ' A true result is treated as a name clash. The reply gets an error of type cancel
            ' with a conflict child, and the x element stays empty of item and status. Otherwise
            ' the x element is filled after it has already been added to the reply.
            If gLS.CheckChatRoom(pre.To.Bare, roomsName) Then
                Dim el As Element = New Element("error")
                el.SetAttribute("type", "cancel")
                el.AddChild(New Element("conflict"))
                res.AddChild(el)
            Else
                Dim item As AdminItem = New AdminItem()
                item.Affiliation = RoomAffiliation.owner
                item.Role = RoomRole.Moderator
                xElem.AddChild(item)
                Dim statusItem As Status = New Status()
                statusItem.Code = RoomStatus.SelfPresence
                xElem.AddChild(statusItem)
            End If

            ' The request's sid attribute is echoed onto the reply before it is sent. If anything
            ' above throws, the catch only logs and no reply is sent.
            res.SetAttribute("sid", pre.GetAttribute("sid"))
            user.Send(res)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The message body is the room key. The form is built with no requester ID (0) and without
    ''' remote formatting, so the notify attribute only appears if a listed user has ID 0. If the
    ''' room is not found, MakeChatRoomForm returns Nothing, setting From throws, and the catch logs
    ''' it, so nothing is sent.
    ''' </summary>
    Public Shared Sub UpdateChatRoomToAll(u As OMUser.User, m As Message)
        Try
            Dim roomKey As String = m.Body
            Dim roomUsers As List(Of DTO.ChatRoomUser) = gLS.GetChatRoomUser(roomKey)
            Dim formIQ As client.IQ = MakeChatRoomForm(roomKey)

            formIQ.From = CreateJID(roomKey)
            'Create exit room message for removed user

            If Not String.IsNullOrEmpty(m.GetAttribute("dest")) Then
                SendExitRoomMessageToRemovedUsers(u, m)
            End If

            ' This uses the private overload that takes the user list, so no rname attribute is
            ' stamped on the form. fromUserID 0 means no room user is skipped.
            SendMessageToAll(roomKey, 0, formIQ, roomUsers)
        Catch ex As Exception
            AppendFile("UpdateChatRoomToAll", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one unavailable presence from the room's JID and hands it, with the comma-separated
    ''' keys from dest, to the string overload of SendMessageToAll. That overload groups the keys by
    ''' server and sends one packet per server.
    ''' </summary>
    Private Shared Sub SendExitRoomMessageToRemovedUsers(u As OMUser.User, m As Message)

        Try
            Dim roomKey As String = m.Body
            Dim removedUsers As String = m.GetAttribute("dest")
            Dim exitRoomMsg As Presence

            exitRoomMsg = GetExitChatRoomMessage(CreateJID(roomKey))
            SendMessageToAll(roomKey, exitRoomMsg, removedUsers)

        Catch ex As Exception
            AppendFile("DeleteChatRoom", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sends exit presences to the dest users, then, only if a cid attribute is present, sends a
    ''' DELETE_ROOM info message back through the same user connection. The message carries the room
    ''' key in dest and the company ID in cid.
    ''' </summary>
    Public Shared Sub DeleteChatRoom(u As OMUser.User, m As Message)
        Try

            Dim roomKey As String = m.Body

            SendExitRoomMessageToRemovedUsers(u, m)
            'Send to application service
            If m.HasAttribute("cid") Then
                Dim cid As Long
                ' A cid that does not parse as a Long leaves cid at 0, and 0 is still forwarded.
                Long.TryParse(m.GetAttribute("cid"), cid)
                Dim delMSg As New Message()
                delMSg.Type = MessageType.info
                delMSg.SetAttribute("mt", CInt(MESSAGE_TYPE.CHAT_ROOM))
                delMSg.SetAttribute("cmd", CInt(CHAT_ROOM_COMMAND.DELETE_ROOM))
                delMSg.SetAttribute("dest", roomKey)
                delMSg.SetAttribute("cid", cid)

                u.Send(delMSg)
            End If

        Catch ex As Exception
            AppendFile("DeleteChatRoom", ex)
        End Try
    End Sub

#Region "Chat Room For IQ"
    ''' <summary>
    ''' Replies to a request for a room's configuration form. The room key is the bare JID of the
    ''' IQ's To. The reply reuses the request's Id and swaps From and To. When the room is missing,
    ''' or building the form fails, no reply is sent.
    ''' </summary>
    Public Shared Sub SendRequestChatRoomForm(u As OMUser.User, iq As client.IQ)
        Try
            If String.IsNullOrEmpty(iq.To.Bare) Then
                Return
            End If
            Dim roomKey As String = iq.To.Bare
            ' The mere presence of remoteserver switches MakeChatRoomForm to the
            ' "key||display||login" value format, and the flag is echoed on the reply.
            Dim isRemoteServer As Boolean = iq.HasAttribute("remoteserver")
            Dim requesterID As Long

            ' With no From, requesterID stays 0, so normally no user's notify setting is found and
            ' the form has no notify attribute.
            If (iq.From IsNot Nothing) Then
                ' User is a string converted implicitly to Long. A non-numeric user part throws
                ' here, the catch logs it, and no reply is sent.
                requesterID = iq.From.User
            End If

            Dim frm As client.IQ = MakeChatRoomForm(roomKey, requesterID, isRemoteServer)

            If frm Is Nothing Then
                Return
            End If
            frm.Id = iq.Id
            frm.From = iq.To
            frm.To = iq.From
            frm.SetAttribute("sid", iq.GetAttribute("sid"))
            If isRemoteServer Then
                frm.SetAttribute("remoteserver", 1)
            End If

            u.Send(frm)
        Catch ex As Exception
            AppendLog("*** Error in SendRequestChatRoomForm", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the room and builds a muc#owner IQ of type get. Room settings go into attributes: dt,
    ''' leaveroom, adminonlychat, pkey and pinmsg. An x-data form holds FORM_TYPE, the room name,
    ''' and three list fields for roles O, A and M. userID only selects whose IsNotify becomes the
    ''' notify attribute. The function returns Nothing for a missing room, and also after any caught
    ''' exception.
    ''' </summary>
    Private Shared Function MakeChatRoomForm(roomKey As String, Optional userID As Long = 0, Optional isRemoteServer As Boolean = False) As client.IQ
        Try
            Dim room As DTO.ChatRoom = gLS.GetChatRoomByRoomKey(roomKey)

            If room Is Nothing Then Return Nothing


            Dim iq As New client.IQ()
            Dim dtm As Date
            Dim frm As Data
            Dim formField As Field
            Dim isNotify As Nullable(Of Boolean)

            ' Unset flags are filled in on the loaded room object: LeaveRoom defaults to True and
            ' AdminOnlyChat to False. This keeps CBit from receiving an empty Nullable.
            If Not room.LeaveRoom.HasValue Then
                room.LeaveRoom = True
            End If

            If Not room.AdminOnlyChat.HasValue Then
                room.AdminOnlyChat = False
            End If

            iq.Type = IqType.get
            ' UpdatedDate.Value throws when the room has no date. The catch then makes the whole
            ' function return Nothing.
            dtm = room.UpdatedDate.Value
            iq.SetAttribute("dt", UTCFormatDate(dtm))
            iq.SetAttribute("leaveroom", CBit(room.LeaveRoom))
            iq.SetAttribute("adminonlychat", CBit(room.AdminOnlyChat))
            iq.SetAttribute("pkey", room.PhotoKey)
            iq.SetAttribute("pinmsg", room.PinMessage)

            iq.Query = New Element("query")
            iq.Query.Namespace = "http://jabber.org/protocol/muc#owner"
            frm = New Data()
            frm.Type = XDataFormType.Form

            formField = New Field()
            formField.Var = "FORM_TYPE"
            formField.AddValue("http://jabber.org/protocol/muc#roomconfig")
            frm.AddField(formField)

            formField = New Field()
            formField.Var = "muc#roomconfig_roomname"
            formField.AddValue(room.RoomName)
            frm.AddField(formField)

            formField = New Field()
            formField.Var = "muc#roomconfig_roomowners"

            ' Each role loop gives a user with an empty UserKey one from FormatUserKey with an
            ' empty server part, and writes it back onto the DTO. In remote mode a value looks
            ' like "K||D||L" for key K, display name D and login L; otherwise it is just K.
            For Each u As DTO.ChatRoomUser In room.ChatRoomUserList
                ' Role is compared exactly and case-sensitively. A user whose role is not O, A or
                ' M appears in none of the three fields.
                If u.Role.Equals("O") Then

                    If String.IsNullOrEmpty(u.UserKey) Then
                        u.UserKey = FormatUserKey("", u.UserID)
                    End If

                    ' isNotify comes from the last matching entry across all three loops. It stays
                    ' Nothing when the requester is not in any list.
                    If userID = u.UserID Then
                        isNotify = u.IsNotify
                    End If


                    If isRemoteServer Then
                        formField.AddValue($"{u.UserKey}||{u.UserDisplayName}||{u.UserLoginName}")
                    Else
                        formField.AddValue(u.UserKey)
                    End If

                End If
            Next
            frm.AddField(formField)
            formField = New Field()
            formField.Var = "muc#roomconfig_roomadmins"

            For Each u As DTO.ChatRoomUser In room.ChatRoomUserList
                If u.Role.Equals("A") Then
                    If String.IsNullOrEmpty(u.UserKey) Then
                        u.UserKey = FormatUserKey("", u.UserID)
                    End If

                    If userID = u.UserID Then
                        isNotify = u.IsNotify
                    End If


                    If isRemoteServer Then
                        formField.AddValue($"{u.UserKey}||{u.UserDisplayName}||{u.UserLoginName}")
                    Else
                        formField.AddValue(u.UserKey)
                    End If

                End If
            Next
            frm.AddField(formField)
            formField = New Field()
            formField.Var = "muc#roomconfig_roommembers"

            For Each u As DTO.ChatRoomUser In room.ChatRoomUserList
                If u.Role.Equals("M") Then

                    If String.IsNullOrEmpty(u.UserKey) Then
                        u.UserKey = FormatUserKey("", u.UserID)
                    End If

                    If userID = u.UserID Then
                        isNotify = u.IsNotify
                    End If

                    If isRemoteServer Then
                        formField.AddValue($"{u.UserKey}||{u.UserDisplayName}||{u.UserLoginName}")
                    Else
                        formField.AddValue(u.UserKey)
                    End If

                End If
            Next
            frm.AddField(formField)
            ' The notify attribute is written only when the requester was found among the room's
            ' users.
            If isNotify IsNot Nothing Then
                iq.SetAttribute("notify", CBit(isNotify))
            End If

            If isRemoteServer Then
                iq.SetAttribute("remoteserver", 1)
            End If
            iq.Query.AddChild(frm)

            Return iq
        Catch ex As Exception
            AppendLog("MakeChatRoomForm", ex)
        End Try
    End Function

    ''' <summary>
    ''' Saves a submitted room form, then tells everyone affected. The order is: read the flags;
    ''' build the ID list and member records from the three role fields; send exit presences to
    ''' users dropped from the room; store the room, photo key and member records; send a result to
    ''' the sender; then rebroadcast the submitted IQ to the other members.
    ''' </summary>
    Public Shared Sub SaveCharRoomForm(u As OMUser.User, iq As client.IQ)
        Try
            Dim xElem As Element = iq.Query.SelectSingleElement("x")
            Dim roomName As String = String.Empty
            Dim formField As x.Field
            Dim sid As String = iq.GetAttribute("sid")
            Dim roomOwners As New StringBuilder
            Dim userOfRoom As New StringBuilder
            ' A non-numeric cid throws here, which aborts the whole save and sends no result
            ' reply.
            Dim companyID As Long = CLng(iq.GetAttribute("cid"))
            Dim updatedDateString As String = iq.GetAttribute("dt")
            Dim updatedDate As Date
            Dim currentUserID As Long
            Dim roomKey As String
            ' notify and adminonlychat count as true only when exactly "1". leaveRoom stays
            ' Nothing unless its attribute is present.
            Dim isNotify As Boolean = True
            Dim adminOnlyChat As Boolean = False
            Dim leaveRoom As Nullable(Of Boolean)

            If iq.From IsNot Nothing Then
                currentUserID = iq.From.User
            End If

            If (iq.HasAttribute("notify")) Then
                isNotify = iq.GetAttribute("notify").Equals("1")
            End If

            If (iq.HasAttribute("adminonlychat")) Then
                adminOnlyChat = iq.GetAttribute("adminonlychat").Equals("1")
            End If

            If (iq.HasAttribute("leaveroom")) Then
                leaveRoom = CBitToBoolean(iq.GetAttribute("leaveroom"))
            End If

            ' sid is kept in a local for the result reply, but removed from the IQ itself because
            ' that same IQ is rebroadcast later.
            iq.RemoveAttribute("sid")
            updatedDate = UTCFormatDate(updatedDateString)

            ' A date whose year is Date.MinValue's or 1900 is replaced with the local Now(). For
            ' example, a dt that yields 1900-01-01 is stored as the current time.
            If updatedDate.Year = Date.MinValue.Year OrElse updatedDate.Year = 1900 Then
                updatedDate = Now()
            End If

            ' Only children whose exact type is x.Field are read, and only x.Value children within
            ' the role lists. userOfRoom collects "id," for each entry. roomOwners collects
            ' "id|value|role;", with "|" plus CBit(isNotify) added only for the sender's own
            ' entry. For example, sender 5 as owner and user 7 as member give "5|v5|O|b;7|v7|M"
            ' and "5,7" after trimming.
            For Each n As Node In xElem.ChildNodes
                If n.GetType().Equals(GetType(x.Field)) Then
                    formField = CType(n, x.Field)
                    Select Case formField.Var
                        Case "muc#roomconfig_roomname"
                            roomName = formField.FieldValue
                        Case "muc#roomconfig_roomowners"
                            For Each nx As Node In formField.ChildNodes
                                If nx.GetType().Equals(GetType(x.Value)) Then
                                    Dim userIDTemp As Long = UserID(nx.Value)
                                    userOfRoom.AppendFormat("{0},", userIDTemp)
                                    roomOwners.AppendFormat("{0}|{1}|{2}", userIDTemp, nx.Value, "O")

                                    If currentUserID = userIDTemp Then
                                        roomOwners.AppendFormat("|{0}", CBit(isNotify))
                                    End If
                                    roomOwners.Append(";")
                                End If
                            Next
                        Case "muc#roomconfig_roomadmins"
                            For Each nx As Node In formField.ChildNodes
                                If nx.GetType().Equals(GetType(x.Value)) Then
                                    Dim userIDTemp As Long = UserID(nx.Value)
                                    userOfRoom.AppendFormat("{0},", userIDTemp)
                                    roomOwners.AppendFormat("{0}|{1}|{2}", userIDTemp, nx.Value, "A")

                                    If currentUserID = userIDTemp Then
                                        roomOwners.AppendFormat("|{0}", CBit(isNotify))
                                    End If
                                    roomOwners.Append(";")
                                End If
                            Next
                        Case "muc#roomconfig_roommembers"

                            For Each nx As Node In formField.ChildNodes
                                If nx.GetType().Equals(GetType(x.Value)) Then
                                    Dim userIDTemp As Long = UserID(nx.Value)
                                    userOfRoom.AppendFormat("{0},", userIDTemp)
                                    roomOwners.AppendFormat("{0}|{1}|{2}", userIDTemp, nx.Value, "M")

                                    If currentUserID = userIDTemp Then
                                        roomOwners.AppendFormat("|{0}", CBit(isNotify))
                                    End If
                                    roomOwners.Append(";")
                                End If
                            Next
                    End Select
                End If
            Next

            ' Drops the trailing ";" and ","; both strings stay empty when the form listed nobody.
            If roomOwners.Length > 0 Then roomOwners.Remove(roomOwners.Length - 1, 1)
            If userOfRoom.Length > 0 Then userOfRoom.Remove(userOfRoom.Length - 1, 1)

            roomKey = iq.To.Bare
            ' This runs before the room is stored, so the user list read inside still holds the
            ' old members that are compared against the new ID list.
            RemoveRemainingUser(roomKey, userOfRoom.ToString)


            ' The room returned by AddChatRoom supplies the default photo key and the ChatRoomID
            ' used for the member records.
            Dim newChatRoom As DTO.ChatRoom = gLS.AddChatRoom(New DTO.ChatRoom() With {
                                                              .CompanyID = companyID,
                                                              .RoomName = roomName,
                                                              .RoomKey = roomKey,
                                                              .AdminOnlyChat = adminOnlyChat,
                                                              .UpdatedDate = updatedDate,
                                                              .LeaveRoom = leaveRoom
                                                          })
            Dim photoKey As String = newChatRoom.PhotoKey

            ' With a pkey attribute, the key is stored (a Nothing becomes empty). An empty key
            ' means the photo was removed, so the profile is deleted under the key the returned
            ' room held before this update. Without pkey, the existing key is kept.
            If iq.HasAttribute("pkey") Then
                photoKey = iq.GetAttribute("pkey")

                If photoKey Is Nothing Then photoKey = String.Empty

                gLS.UpdateChatRoomPhotoKey(roomKey, photoKey)

                If String.IsNullOrEmpty(photoKey) Then
                    ChatRoomProfileHelper.DeleteUserProfile(companyID, roomKey, newChatRoom.PhotoKey)
                End If

            End If
            ' pkey is written onto the IQ in every case so that members receiving the rebroadcast
            ' see the room's current key.
            iq.SetAttribute("pkey", photoKey)
            gLS.AddChatRoomUser(newChatRoom.ChatRoomID, roomOwners.ToString)

            ' The sender gets an empty result with its own Id and sid. This happens before the
            ' rebroadcast, and regardless of whether other members are reached.
            Dim respone As New client.IQ()
            respone.Id = iq.Id
            respone.From = iq.To
            respone.To = iq.From
            respone.Type = IqType.result
            respone.SetAttribute("sid", sid)
            u.Send(respone)

            ' notify only describes the sender's own entry, so it is stripped before the IQ goes
            ' to other members. newFrm refers to the same object, not a copy.
            iq.RemoveAttribute("notify")
            Dim newFrm As client.IQ = iq

            SendChatRoomFormToAll(newFrm, roomOwners.ToString)
        Catch ex As Exception
            AppendLog("*** Error in SaveCharRoomForm", ex)
        End Try
    End Sub

    ''' <summary>
    ''' users holds comma-separated user IDs. Each stored room user whose ID text is not among them
    ''' gets an unavailable presence from room/their key, addressed to their key, and sent to their
    ''' application server. An empty users string splits into one empty entry, so every stored user
    ''' is treated as removed.
    ''' </summary>
    Private Shared Sub RemoveRemainingUser(roomKey As String, users As String)
        ' This read is outside the Try, so a failure here propagates to SaveCharRoomForm's catch
        ' and aborts the save. A Nothing list, or a user with a null UserID, throws inside the
        ' loop, is logged, and stops the remaining exits.
        Dim rooms As List(Of DTO.ChatRoomUser) = gLS.GetChatRoomUser(roomKey)
        Dim userList As String() = users.ToString.Split(",")

        Try
            For Each u As DTO.ChatRoomUser In rooms
                If Not userList.Contains(CStr(u.UserID.Value)) Then
                    Dim pre As Presence = ChatRoom.GetExitChatRoomMessage(CreateJID(roomKey, u.UserKey))
                    pre.To = CreateJID(u.UserKey)

                    Dim sKey As String = ServerKey(u.UserKey)

                    ' Users whose server is not currently registered get no exit presence.
                    If ASCollection.CheckApplicationServerExists(sKey) Then
                        ASCollection.GetApplicationServer(sKey).Send(XmppPack(MESSAGE_TYPE.CHAT_ROOM, pre))
                    End If
                End If
            Next
        Catch ex As Exception
            AppendFile("RemoveRemainingUser", ex)
        End Try


    End Sub

    ''' <summary>
    ''' users has the SaveCharRoomForm format "id|key|role[|notify]" separated by ";". The sender's
    ''' own entry is skipped, and the rest are grouped by server key into nested Collections that
    ''' drop duplicate keys. For each server, one copy of the IQ then goes out with From set to the
    ''' room, To set to the server, and dest set to the ";"-joined user IDs.
    ''' </summary>
    Private Shared Sub SendChatRoomFormToAll(iq As client.IQ, users As String)
        Try
            Dim userList As String() = users.ToString.Split(";")
            Dim serversList As New Collection
            Dim serverList As Collection
            Dim strAr As String()
            Dim userJid, srvKey As String

            'Split users to get all servers key
            For Each u As String In userList
                strAr = u.Split("|")
                ' The sender is compared as text against the ID part. An empty users string gives
                ' a single "" entry, and strAr(1) then throws, so nothing is sent.
                If iq.From.User <> strAr(0) Then
                    userJid = strAr(1)
                    srvKey = ServerKey(userJid)
                    If Not serversList.Contains(srvKey) Then

                        serverList = New Collection()
                        ' VB Collection keys are case-insensitive, and Add with an existing key
                        ' throws, hence the Contains checks before each Add.
                        serverList.Add(userJid, userJid)
                        serversList.Add(serverList, srvKey)

                    Else
                        If (serversList(ServerKey(userJid)).Contains(userJid) = False) Then
                            serversList(ServerKey(userJid)).Add(userJid, userJid)
                        End If
                    End If
                End If
            Next
            ' From becomes the room JID only after grouping, because grouping compared entries
            ' against the sender's user part.
            iq.From = iq.To
            Dim sbKeyList As New StringBuilder()
            For Each serverList In serversList
                sbKeyList = New StringBuilder()
                If serverList.Count > 0 Then
                    ' Collections are 1-based, so item 1 is the group's first user key, used to
                    ' get back the server key. The same IQ is rewritten and sent for each server
                    ' without Clone.
                    srvKey = ServerKey(serverList(1).ToString)

                    For Each u As String In serverList
                        sbKeyList.AppendFormat("{0};", UserID(u))
                    Next

                    If sbKeyList.Length > 0 Then
                        sbKeyList.Remove(sbKeyList.Length - 1, 1)
                        iq.SetAttribute("dest", sbKeyList.ToString)
                        iq.To = New BELREDOR.Packet.Jid(srvKey)

                        If ASCollection.CheckApplicationServerExists(srvKey) Then
                            ASCollection.GetApplicationServer(srvKey).Send(XmppPack(MESSAGE_TYPE.CHAT_ROOM, iq))
                        End If

                    End If
                End If
            Next

        Catch ex As Exception
            AppendLog("*** Error in SendChatRoomFormToAll", ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' A pinned message's body is stored as the room's pin, which MakeChatRoomForm later reports as
    ''' pinmsg. The message is re-sent from the room with fromUserID 0, so the sender receives it
    ''' too.
    ''' </summary>
    Public Shared Sub SendChatRoomMessage(m As Message, Optional isPinMessage As Boolean = False)

        Try
            If isPinMessage Then gLS.UpdateChatRoomPinMessage(m.To.Bare, m.Body)
            m.From = m.To
            SendMessageToAll(m.To.Bare, 0, m)

        Catch ex As Exception
            AppendLog("*** Error in SendChatRoomMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the room's users and stamps rname from the first user's RoomName, then delegates. When
    ''' the list is Nothing, no rname is set and the delegate's loop throws and logs.
    ''' </summary>
    Public Shared Sub SendMessageToAll(roomKey As String, fromUserID As Long, ele As Element)
        Try
            Dim roomUsers As List(Of DTO.ChatRoomUser) = gLS.GetChatRoomUser(roomKey)
            Dim roomName As String = String.Empty

            If roomUsers IsNot Nothing AndAlso roomUsers.Count > 0 Then
                roomName = roomUsers(0).RoomName
                ele.SetAttribute("rname", roomName)
            End If
            SendMessageToAll(roomKey, fromUserID, ele, roomUsers)
        Catch ex As Exception
            AppendLog("*** Error in SendMessageToAll", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every room user except fromUserID is grouped by the server key of their UserKey, with
    ''' duplicate keys dropped. The grouped users are then sent one packet per server.
    ''' </summary>
    Private Shared Sub SendMessageToAll(roomKey As String, fromUserID As Long, ele As Element, roomUsers As List(Of DTO.ChatRoomUser))
        Try
            Dim serversList As New Collection
            Dim serverList As Collection
            Dim userJid, srvKey As String

            For Each x As DTO.ChatRoomUser In roomUsers
                If Not (fromUserID = x.UserID) Then

                    userJid = x.UserKey

                    srvKey = ServerKey(userJid)
                    If Not serversList.Contains(srvKey) Then

                        serverList = New Collection()
                        serverList.Add(userJid, userJid)
                        serversList.Add(serverList, srvKey)

                    Else
                        If serversList(ServerKey(userJid)).Contains(userJid) = False Then
                            serversList(ServerKey(userJid)).Add(userJid, userJid)
                        End If
                    End If
                End If
            Next

            SendMessageToAll(serversList, ele)

        Catch ex As Exception
            AppendLog("*** Error in SendMessageToAll", ex)
        End Try
    End Sub

    ''' <summary>
    ''' users here is a comma-separated list of user keys, not IDs, grouped the same way by server
    ''' key.
    ''' </summary>
    Private Shared Sub SendMessageToAll(roomKey As String, ele As Element, users As String)
        Try
            Dim serversList As New Collection
            Dim serverList As Collection
            Dim userJid, srvKey As String
            Dim userList As String() = users.Split(",")

            For Each x As String In userList
                userJid = x

                srvKey = ServerKey(userJid)
                If Not serversList.Contains(srvKey) Then

                    serverList = New Collection()
                    serverList.Add(userJid, userJid)
                    serversList.Add(serverList, srvKey)

                Else
                    If serversList(ServerKey(userJid)).Contains(userJid) = False Then
                        serversList(ServerKey(userJid)).Add(userJid, userJid)
                    End If
                End If
            Next

            SendMessageToAll(serversList, ele)

        Catch ex As Exception
            AppendLog("*** Error in SendMessageToAll2", ex)
        End Try
    End Sub

    ''' <summary>
    ''' For each server group, dest becomes the ";"-joined user IDs and To becomes the server JID,
    ''' then a clone is packed and sent. For example, keys k1 and k2 on one server give dest
    ''' "ID(k1);ID(k2)". The passed element keeps the last group's dest and To afterwards.
    ''' </summary>
    Private Shared Sub SendMessageToAll(serversList As Collection, ele As Element)
        Try
            Dim serverList As Collection
            Dim srvKey As String
            Dim sbKeyList As New StringBuilder()

            For Each serverList In serversList
                sbKeyList = New StringBuilder()
                If serverList.Count > 0 Then
                    srvKey = ServerKey(serverList(1).ToString)
                    For Each u As String In serverList
                        sbKeyList.AppendFormat("{0};", UserID(u))
                    Next

                    If sbKeyList.Length > 0 Then
                        sbKeyList.Remove(sbKeyList.Length - 1, 1)
                        ele.SetAttribute("dest", sbKeyList.ToString)

                        ' The Select matches exact runtime types only. For any other element type,
                        ' To keeps its previous value.
                        Select Case ele.GetType()
                            Case GetType(Presence)
                                CType(ele, Presence).To = New BELREDOR.Packet.Jid(srvKey)
                            Case GetType(Message)
                                CType(ele, Message).To = New BELREDOR.Packet.Jid(srvKey)
                            Case GetType(client.IQ)
                                CType(ele, client.IQ).To = New BELREDOR.Packet.Jid(srvKey)
                        End Select

                        'call function to send to application server.
                        If ASCollection.CheckApplicationServerExists(srvKey) Then
                            ASCollection.GetApplicationServer(srvKey).Send(XmppPack(MESSAGE_TYPE.CHAT_ROOM, ele.Clone))
                        End If

                    End If
                End If
            Next

        Catch ex As Exception
            AppendLog("*** Error in SendMessageToAll3", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the sender from the room. Only if the delete succeeds and users remain are those
    ''' remaining users sent an unavailable presence from room/&lt;leaver's user part&gt;. The
    ''' leaver itself is no longer in the list. CInt overflows on IDs above Integer range, and the
    ''' catch only logs.
    ''' </summary>
    Public Shared Sub ExitFromChatRoom(u As OMUser.User, pres As Presence)
        Try

            Dim roomKey As String = pres.To.Bare
            Dim memberID As Integer = CInt(pres.From.User)

            If gLS.DeleteChatRoomUser(roomKey, memberID) Then

                Dim roomUsers As List(Of DTO.ChatRoomUser) = gLS.GetChatRoomUser(roomKey)

                If roomUsers Is Nothing OrElse roomUsers.Count = 0 Then
                    Return
                End If

                Dim rsp As Presence = GetExitChatRoomMessage(CreateJID(pres.To.Bare, pres.From.User))

                SendMessageToAll(roomKey, 0, rsp, roomUsers)


            End If
        Catch ex As Exception
            AppendLog("*** Error in DeleteChatRoom", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Builds an unavailable presence marked chatroom="1", from removedJID, with a muc#user item
    ''' whose affiliation and role are none. To is left unset for callers to fill in. On an
    ''' exception the function returns Nothing.
    ''' </summary>
    Private Shared Function GetExitChatRoomMessage(removedJID As Jid) As Presence
        Try


            Dim Pre As New Presence()
            Dim x As Element

            Pre.SetAttribute(CHAT_ROOM, "1")
            Pre.From = removedJID
            Pre.Type = PresenceType.unavailable

            x = New Element("x")
            x.Namespace = "http://jabber.org/protocol/muc#user"
            Dim item As AdminItem = New AdminItem()
            item.Affiliation = RoomAffiliation.none
            item.Role = RoomRole.none
            x.AddChild(item)
            Pre.AddChild(x)

            Return Pre

        Catch ex As Exception
            AppendLog("*** Error in GetExitChatRoomMessage", ex)
        End Try
    End Function

    ''' <summary>
    ''' Produces "id|value|role;" for each x.Value child, keeping the trailing ";". Unlike
    ''' SaveCharRoomForm, it adds no notify part. After an exception, whatever was built so far is
    ''' returned.
    ''' </summary>
    Private Shared Function GetValueChildNodes(ndList As NodeList, role As String) As String
        Dim userList As New Text.StringBuilder
        Try

            For Each n As Node In ndList
                If n.GetType().Equals(GetType(x.Value)) Then
                    userList.AppendFormat("{0}|{1}|{2};", UserID(n.Value), n.Value, role)
                End If
            Next

        Catch ex As Exception
            AppendLog("*** Error in GetValueChildNodes", ex)
        End Try
        Return userList.ToString
    End Function

    ''' <summary>
    ''' Body "1" turns notifications on for the sending member and anything else turns them off. The
    ''' member ID comes from From.User through implicit Long conversion.
    ''' </summary>
    Public Shared Sub UpateChatroomNotification(msg As Message)
        Try
            Dim roomKey As String = msg.To.Bare
            Dim memberID As Long = msg.From.User
            Dim notify As Boolean = msg.Body.Equals("1")

            gLS.UpdateChatRoomUserNotify(roomKey, memberID, notify)

        Catch ex As Exception
            AppendFile("UpateChatroomNotification", ex)
        End Try
    End Sub

#End Region

#Region "FILE - Methods"

    ''' <summary>
    ''' Forwards a file request back through the same connection with dest set to the other room
    ''' members and their online flags. Nothing is sent when the room has no users or the dest list
    ''' comes back empty or Nothing.
    ''' </summary>
    Public Shared Sub SendFileRequestToSS(u As OMUser.User, e As client.IQ)
        Try
            Dim roomKey As String = e.To.Bare
            Dim roomUsers As List(Of DTO.ChatRoomUser) = gLS.GetChatRoomUserWithStatus(roomKey)

            If roomUsers Is Nothing OrElse roomUsers.Count = 0 Then
                Return
            End If

            ' The sender's resource is treated as its user key, both for excluding it and for
            ' picking the server key.
            Dim dest As String = GetChatRoomUsersWithStatus(roomKey, e.From.Resource)

            If Not String.IsNullOrEmpty(dest) Then
                e.SetAttribute("dest", dest)
                u.Send(e)
            End If

        Catch ex As Exception
            AppendLog("*** Error in CS-SendFileRequestToSS", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Has no declared return type, so it returns Object. The result is "key|F" for members whose
    ''' status is "F" or "mobile" and "key|O" for all others, joined by ";". For example, k1 on
    ''' mobile and k2 offline give "k1|F;k2|O". After a logged exception it returns Nothing, which
    ''' the caller's IsNullOrEmpty check skips.
    ''' </summary>
    Public Shared Function GetChatRoomUsersWithStatus(roomKey As String, uKey As String)
        Try

            Dim srvKey As String = ServerKey(uKey)

            ' The Where runs before the null check below, so a Nothing result throws here and is
            ' logged. After ToList the list itself is never Nothing.
            Dim ulist As List(Of DTO.ChatRoomUser) = gLS.GetChatRoomUserWithStatus(roomKey).Where(Function(ru As DTO.ChatRoomUser) ru.UserKey <> uKey).ToList
            Dim sb As New StringBuilder()

            Dim userKey As String
            Dim userStatus As String
            Dim isOnline As Boolean


            Dim OMUsers As MultiUser() = LSUserCollection.GetMultiUsers()
            Dim onlineUser As MultiUser

            If ulist IsNot Nothing AndAlso ulist.Count > 0 Then


                For Each user As DTO.ChatRoomUser In ulist
                    userKey = user.UserKey

                    If String.IsNullOrEmpty(userKey) Then
                        ' Members without a stored key get one built from the requester's server
                        ' key and their user ID.
                        userKey = FormatUserKey(srvKey, user.UserID)
                    End If

                    ' The online user may be Nothing when the member is not connected.
                    ' GetOnlineUserStatus also receives the stored UserStatus.
                    onlineUser = OMUsers.Where(Function(ou As MultiUser) ou.User_Id = user.UserID).FirstOrDefault
                    userStatus = gOnlineUser.GetOnlineUserStatus(onlineUser, user.UserStatus)

                    If userStatus = "F" OrElse userStatus = "mobile" Then
                        isOnline = True
                    Else
                        isOnline = False
                    End If

                    sb.AppendFormat("{0}|{1};", userKey, IIf(isOnline, "F", "O"))

                Next

                If sb.Length > 0 Then sb.Remove(sb.Length - 1, 1)
            End If

            Return sb.ToString

        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Function

    ''' <summary>
    ''' The From JID is room/&lt;sender key&gt;. The bare part picks the room, and the resource
    ''' gives the sender ID, which is then skipped when sending.
    ''' </summary>
    Public Shared Sub SendStreamHostsToOccupants(e As client.IQ)
        Try

            SendMessageToAll(e.From.Bare, UserID(e.From.Resource), e)

        Catch ex As Exception
            AppendLog("*** Error in CS-SendStreamHostsToOccupants", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends to the same recipients as SendStreamHostsToOccupants: every room member except the
    ''' sender taken from the From resource.
    ''' </summary>
    Public Shared Sub SendCancelFileToOccupants(e As client.IQ)
        Try

            SendMessageToAll(e.From.Bare, UserID(e.From.Resource), e)

        Catch ex As Exception
            AppendLog("*** Error in CS-SendCancelFileToOccupants", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records a drive file with the hash as FileKey and ModifiedDate set to local Now(). createdBy
    ''' 0 falls back to modifiedBy. Failures are only logged; the caller is not told.
    ''' </summary>
    Public Shared Sub SaveFileToDb(userID As Long, hash As String, fileName As String, filePath As String, Optional modifiedBy As Long = 0, Optional roomKey As String = "", Optional subFolder As String = "", Optional folderLevel As Long = 0, Optional fileSize As Long = 0, Optional createdBy As Long = 0)
        Try

            If createdBy = 0 Then createdBy = modifiedBy

            gLS.AddDriveFile(New DTO.DriveFiles With {
                .UserID = userID,
                .RoomKey = roomKey,
                .FileKey = hash,
                .FileName = fileName,
                .FilePath = filePath,
                .SubFolder = subFolder,
                .FolderLevel = folderLevel,
                .ModifiedBy = modifiedBy,
                .ModifiedDate = Now(),
                .CreatedBy = createdBy,
                .FileSize = fileSize
            })

        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

#End Region


End Class
