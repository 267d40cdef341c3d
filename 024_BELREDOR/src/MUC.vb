Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet.protocol.iq

''' <summary>
''' The server's multi-user chat (XEP-0045 rooms held in MUCCollection): entering and leaving rooms, room
''' messages to every occupant, invitations, kicks, and the room side of file transfers. Written from its
''' callers after the peer server's MUC (009), over this server's users (LSUserCollection, keyed by bare JID).
''' </summary>
Public Class MUC
    Private Const MUC_USER As String = "http://jabber.org/protocol/muc#user"

    Private Shared Sub Deliver(userKey As String, el As Element)
        Dim u = LSUserCollection.GetUser(userKey)
        If u IsNot Nothing Then u.Send(el)
    End Sub

    Private Shared Function MemberX(role As RoomRole, Optional jid As Jid = Nothing) As Element
        Dim x As New Element("x") With {.Namespace = MUC_USER}
        x.AddChild(New AdminItem With {.Affiliation = RoomAffiliation.member, .Role = role, .Jid = jid})
        Return x
    End Function

    Public Shared Sub EnterRoom(uJid As Jid, pre As Presence)
        EnterRoom(uJid, Nothing, pre)
    End Sub

    ''' <summary>The user joins (the room is made on the first presence); occupants and newcomer learn of each other.</summary>
    Public Shared Sub EnterRoom(uJid As Jid, c As XmppConnection, pre As Presence)
        Try
            Dim u = LSUserCollection.GetUser(uJid.Bare)
            Dim gc = MUCCollection.Add(If(u Is Nothing, gCOMPANYID, u.C_Id), pre, uJid.BareJid)
            Dim newKey As String = uJid.Bare
            For Each m In gc.GetUsers().Where(Function(o) o.UserKey <> newKey)
                Dim toNew As New Presence With {.From = m.UserPresence.To, .To = uJid}
                toNew.AddChild(MemberX(RoomRole.participant))
                If c IsNot Nothing Then toNew.SetAttribute("sid", c.SessionId)
                Deliver(newKey, toNew)
                Dim toOld As New Presence With {.From = pre.To, .To = m.UserJid}
                toOld.AddChild(MemberX(RoomRole.participant))
                Deliver(m.UserKey, toOld)
            Next
            Dim self As New Presence With {.From = pre.To, .To = uJid.BareJid}
            Dim x = MemberX(RoomRole.participant)
            x.AddChild(New Status With {.Code = RoomStatus.SelfPresence})
            self.AddChild(x)
            If c IsNot Nothing Then self.SetAttribute("sid", c.SessionId)
            Deliver(newKey, self)
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile("*** Error in EnterRoom", ex)
        End Try
    End Sub

    ''' <summary>Makes the room with its owner in it, telling no one.</summary>
    Public Shared Sub CreateRoomOnly(owner As MultiUser, pre As Presence)
        MUCCollection.Add(owner.C_Id, pre, owner.Jid.BareJid, String.Empty, String.Empty, String.Empty, Nothing, True)
    End Sub

    ''' <summary>
    ''' Puts the users the message lists ("name||jid;...") into its room (made with the sender as owner if
    ''' new) and sends each of them the message, from the room, so their clients open it.
    ''' </summary>
    Public Shared Sub InviteUsersToMUC(host As BELREDOR.OMUser.User, c As XmppConnection, m As Message)
        Try
            Dim roomJid As Jid = m.To
            If Not MUCCollection.CheckGroupChatExists(roomJid.Bare) AndAlso TypeOf host Is MultiUser Then
                Dim ownerPre As New Presence With {.To = roomJid}
                ownerPre.AddChild(New Element("x") With {.Namespace = "http://jabber.org/protocol/muc"})
                CreateRoomOnly(CType(host, MultiUser), ownerPre)
            End If
            For Each entry In If(m.Body, "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim parts = entry.Split({"||"}, StringSplitOptions.None)
                If parts.Length < 2 Then Continue For
                Dim userJid As Jid = CreateJID(parts(1))
                Dim pre As New Presence With {.To = CreateJID(roomJid.Bare, parts(0))}
                pre.AddChild(New Element("x") With {.Namespace = "http://jabber.org/protocol/muc"})
                MUCCollection.Add(host.C_Id, pre, userJid.BareJid)
                Dim invite = CType(m.Clone(), Message)
                invite.From = roomJid
                invite.To = userJid
                Deliver(userJid.Bare, invite)
            Next
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile("*** Error in InviteUsersToMUC", ex)
        End Try
    End Sub

    ''' <summary>A user's request to add others to a room: as InviteUsersToMUC, and its own connection hears the answer.</summary>
    Public Shared Sub AddUsersToMUC(user As BELREDOR.OMUser.User, c As XmppConnection, m As Message)
        InviteUsersToMUC(user, c, m)
        If c IsNot Nothing Then c.Send(m)
    End Sub

    Public Shared Sub SendMessageToOccupants(uJid As Jid, msg As Message)
        SendMessageToOccupants(uJid, msg, Nothing)
    End Sub

    ''' <summary>A room message goes to every occupant from the sender's room nick; a text message is kept in the room.</summary>
    Public Shared Sub SendMessageToOccupants(uJid As Jid, msg As Message, c As XmppConnection)
        Try
            Dim gc = MUCCollection.GetGroupChat(msg.To.Bare)
            If gc Is Nothing Then Return
            gc.IsSecureChat = (msg.Type = MessageType.secure_chat)
            Dim senderKey As String = uJid.Bare
            Dim sender = gc.UserList.FirstOrDefault(Function(u) u.UserKey = senderKey)
            Dim targets = gc.UserList.ToArray()
            If msg.Chatstate.ToString() <> "None" Then targets = targets.Where(Function(u) u.UserKey <> senderKey).ToArray()
            Dim out = CType(msg.Clone(), Message)
            out.From = If(msg.To.Resource Is Nothing AndAlso sender IsNot Nothing, sender.UserPresence.To, msg.To)
            For Each m In targets
                out.To = m.UserJid
                Deliver(m.UserKey, out)
            Next
            If Not String.IsNullOrEmpty(msg.Body) AndAlso msg.Type <> MessageType.secure_chat Then
                Dim kept = CType(msg.Clone(), Message)
                kept.From = uJid
                kept.To = out.From
                gc.AddMessage(kept)
            End If
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile("*** Error in SendMessageToOccupants", ex)
        End Try
    End Sub

    ''' <summary>The user leaves the room: the others and the user itself get its unavailable presence.</summary>
    Public Shared Sub SendExitMessageToOccupants(uJid As Jid, pre As Presence)
        Try
            If uJid Is Nothing Then Return
            Dim roomKey As String = pre.To.Bare
            Dim gc = MUCCollection.GetGroupChat(roomKey)
            If gc Is Nothing Then Return
            Dim userKey As String = uJid.Bare
            Dim leaving = gc.UserList.FirstOrDefault(Function(u) u.UserKey = userKey)
            If leaving Is Nothing Then Return
            Dim out = CType(pre.Clone(), Presence)
            out.From = leaving.UserPresence.To
            Dim x = MemberX(RoomRole.none, uJid)
            out.AddChild(x)
            For Each m In gc.UserList.Where(Function(u) u.UserKey <> userKey).ToArray()
                out.To = m.UserJid
                Deliver(m.UserKey, out)
            Next
            x.AddChild(New Status With {.Code = RoomStatus.SelfPresence})
            out.To = uJid
            Deliver(userKey, out)
            MUCCollection.RemoveUser(roomKey, userKey)
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile("*** Error in SendExitMessageToOccupants", ex)
        End Try
    End Sub

    Public Shared Sub SendInvitation(uJid As Jid, msg As Message)
        SendInvitation(uJid, msg, Nothing)
    End Sub

    ''' <summary>An invitation (x/invite) goes from the room to the invited user.</summary>
    Public Shared Sub SendInvitation(uJid As Jid, msg As Message, c As XmppConnection)
        Try
            Dim invite = CType(msg.SelectSingleElement("x").SelectSingleElement(GetType(Invite)), Invite)
            Dim toJid As Jid = invite.To
            msg.From = msg.To
            msg.To = toJid
            invite.From = uJid
            invite.RemoveAttribute("to")
            Deliver(toJid.Bare, msg)
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile("*** Error in SendInvitation", ex)
        End Try
    End Sub

    ''' <summary>An occupant removes another (by nick): the kicked user, the others and the asker are told.</summary>
    Public Shared Sub RemoveOccupant(uJid As Jid, q As IQ)
        Try
            Dim roomKey As String = q.To.Bare
            Dim gc = MUCCollection.GetGroupChat(roomKey)
            If gc Is Nothing Then Return
            Dim nick As String = q.Query.SelectSingleElement("item").GetAttribute("nick")
            Dim kicked = gc.UserList.FirstOrDefault(Function(u) u.UserPresence.To.Resource = nick)
            If kicked Is Nothing Then Return
            Dim gone As New Presence With {.From = kicked.UserPresence.To, .To = New Jid(kicked.UserKey), .Type = PresenceType.unavailable}
            Dim x As New Element("x") With {.Namespace = MUC_USER}
            x.AddChild(New AdminItem With {.Jid = gone.To, .Affiliation = RoomAffiliation.none, .Role = RoomRole.none, .Actor = New RoomActor With {.Jid = uJid}})
            x.AddChild(New Status With {.Code = 307})
            gone.AddChild(x)
            Deliver(kicked.UserKey, gone)
            Deliver(uJid.Bare, New IQ With {.Id = q.Id, .From = q.To.BareJid, .To = uJid, .Type = IqType.result})
            If gc.MessageCount = 0 Then gone.SetAttribute("leave", "1")
            For Each m In gc.UserList.Where(Function(u) u.UserKey <> kicked.UserKey).ToArray()
                gone.To = New Jid(m.UserKey)
                Deliver(m.UserKey, gone)
            Next
            MUCCollection.RemoveUser(roomKey, kicked.UserKey)
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile("*** Error in RemoveOccupant", ex)
        End Try
    End Sub

    ''' <summary>The user IDs of the room's occupants but the given user, joined by ";".</summary>
    Public Shared Function GetAllOccupants(uJid As Jid, key As String) As String
        Dim gc = MUCCollection.GetGroupChat(key)
        If gc Is Nothing Then Return String.Empty
        Return String.Join(";", gc.UserList.Where(Function(u) u.UserKey <> uJid.Bare).Select(Function(u) UserID(u.UserKey)))
    End Function

    ''' <summary>The occupants but the sender, each marked online (O) or offline (F): "key|O;key|F".</summary>
    Public Shared Function GetAllOccupantsWithOnlineStatus(roomKey As String, senderID As Long) As String
        Dim gc = MUCCollection.GetGroupChat(roomKey)
        If gc Is Nothing Then Return String.Empty
        Return String.Join(";", gc.UserList.Where(Function(u) UserID(u.UserKey) <> senderID).Select(
            Function(u) u.UserKey & If(TypeOf LSUserCollection.GetUser(u.UserKey) Is MultiUser AndAlso CType(LSUserCollection.GetUser(u.UserKey), MultiUser).GetConnectionCount() > 0, "|O", "|F")))
    End Function

    ''' <summary>The real JID of the occupant a room JID (room/nick) names.</summary>
    Public Shared Function GetUserKeyFromMUC(groupKey As Jid) As Jid
        Dim m = GetUserFromMUC(groupKey)
        Return If(m Is Nothing, Nothing, m.UserJid)
    End Function

    Public Shared Function GetUserFromMUC(groupKey As Jid) As MUCUser
        Dim gc = MUCCollection.GetGroupChat(groupKey.Bare)
        If gc Is Nothing Then Return Nothing
        Return gc.UserList.FirstOrDefault(Function(g) g.UserPresence.To.Resource = groupKey.Resource)
    End Function

    Public Shared Function GetUserFromMUC(groupKey As Jid, userKey As String, userName As String) As MUCUser
        Dim gc = MUCCollection.GetGroupChat(groupKey.Bare)
        If gc Is Nothing Then Return Nothing
        Return gc.UserList.FirstOrDefault(Function(g) g.UserKey = userKey AndAlso (String.IsNullOrEmpty(userName) OrElse g.UserName = userName))
    End Function

    Public Shared Function IsRSSingleChatByKey(key As String) As Boolean
        Dim gc = MUCCollection.GetGroupChat(key)
        Return gc IsNot Nothing AndAlso gc.IsRSSingleChat
    End Function

    ''' <summary>The user leaves every room it is in.</summary>
    Public Shared Sub RemoveUserFromMUC(uJid As Jid)
        RemoveUserFromRooms(uJid, MUCCollection.GetGroupChats())
    End Sub

    ''' <summary>The user leaves the remote-server single chats only.</summary>
    Public Shared Sub RemoveUserFromRSSingleChatMUCOnly(uJid As Jid)
        RemoveUserFromRooms(uJid, MUCCollection.GetGroupChats().Where(Function(g) g.IsRSSingleChat).ToArray())
    End Sub

    Private Shared Sub RemoveUserFromRooms(uJid As Jid, rooms As MUCGroupChat())
        If uJid Is Nothing OrElse rooms Is Nothing Then Return
        For Each gc In rooms
            Dim m = gc.UserList.FirstOrDefault(Function(u) u.UserKey = uJid.Bare)
            If m IsNot Nothing Then SendExitMessageToOccupants(uJid, New Presence With {.To = m.UserPresence.To, .Type = PresenceType.unavailable})
        Next
    End Sub

    ''' <summary>The given users (by ID) leave the room.</summary>
    Public Shared Sub RemoveUserFromMUC(roomKey As String, userIDs As Long())
        Dim gc = MUCCollection.GetGroupChat(roomKey)
        If gc Is Nothing Then Return
        For Each m In gc.UserList.Where(Function(u) userIDs.Contains(UserID(u.UserKey))).ToArray()
            SendExitMessageToOccupants(m.UserJid, New Presence With {.To = m.UserPresence.To, .Type = PresenceType.unavailable})
        Next
    End Sub

    ''' <summary>The room keys the user is in, joined by ",".</summary>
    Public Shared Function GetAllGroupchatKeysForUser(uJid As Jid) As String
        Dim rooms = MUCCollection.GetGroupChats()
        If rooms Is Nothing Then Return String.Empty
        Return String.Join(",", rooms.Where(Function(g) g.UserList.Any(Function(u) u.UserKey = uJid.Bare)).Select(Function(g) g.Key))
    End Function

    ''' <summary>A file offered to a room goes to the switching server with every other occupant as destination (key|O online, key|F offline).</summary>
    Public Shared Sub SendFileRequestToSS(uJid As Jid, e As IQ)
        Try
            Dim gc = MUCCollection.GetGroupChat(e.To.Bare)
            If gc Is Nothing Then Return
            gc.ResetMessageTimer()
            Dim dest As String = GetAllOccupantsWithOnlineStatus(gc.Key, UserID(uJid.Bare))
            If String.IsNullOrEmpty(dest) Then Return
            e.To = uJid
            e.SetAttribute("dest", dest)
            gSSCon.SendToSS(e)
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile("*** Error in SendFileRequestToSS", ex)
        End Try
    End Sub

    ''' <summary>The stream hosts of a room file go to every other occupant, from the sender's room nick.</summary>
    Public Shared Sub SendStreamHostsToOccupants(uJid As Jid, q As IQ)
        SendToOtherOccupants(uJid, q, MUCCollection.GetGroupChat(q.To.Bare), True)
    End Sub

    ''' <summary>A cancelled room file is told to every other occupant.</summary>
    Public Shared Sub SendCancelFileToOccupants(uJid As Jid, q As IQ)
        SendToOtherOccupants(uJid, q, MUCCollection.GetGroupChat(q.From.Bare), False)
    End Sub

    Private Shared Sub SendToOtherOccupants(uJid As Jid, q As IQ, gc As MUCGroupChat, fromNick As Boolean)
        Try
            If gc Is Nothing Then Return
            Dim senderKey As String = uJid.Bare
            Dim sender = gc.UserList.FirstOrDefault(Function(u) u.UserKey = senderKey)
            If fromNick AndAlso sender IsNot Nothing Then q.From = sender.UserPresence.To
            For Each m In gc.UserList.Where(Function(u) u.UserKey <> senderKey).ToArray()
                q.To = m.UserJid
                Deliver(m.UserKey, q)
            Next
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile("*** Error in MUC-SendToOtherOccupants", ex)
        End Try
    End Sub
End Class
