Imports BELREDOR.Common
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet.protocol.advanced
Imports BELREDOR.Packet.protocol.iq.si
Imports BELREDOR.Packet.protocol.Extensions
Imports BELREDOR.PeerServer.PeerUserCollection
Imports BELREDOR.PeerServer.MUCCollection
''' <summary>
''' Shared helpers for multi-user chat rooms. They look up room and occupant state through
''' MUCCollection and deliver rewritten presences, messages and IQs to users found through
''' PeerUserCollection.
''' </summary>
Friend Class MUC
    Public Const CONFERENCE As String = "conference."
    Private Shared ReadOnly _lock As Object = New Object

    ''' <summary>
    ''' Enters the room with no connection, so the presences sent back to the new occupant carry no
    ''' "sid" attribute.
    ''' </summary>
    Public Shared Sub EnterRoom(uJid As Jid, pre As Presence)
        Try
            EnterRoom(uJid, Nothing, pre, "", "", "")
        Catch ex As Exception
            LogData("*** Error in EnterRoom", ex)
        End Try
    End Sub
    Public Shared Sub EnterRoom(uJid As Jid, c As XmppConnection, pre As Presence)
        Try
            EnterRoom(uJid, c, pre, "", "", "")
        Catch ex As Exception
            LogData("*** Error in EnterRoom", ex)
        End Try
    End Sub
	Public Shared Sub EnterRoom(uJid As Jid, c As XmppConnection, pre As Presence, pluginID As String, title As String, subject As String)
        Try
            Dim invite As Presence = New Presence
            Dim x_Element As Element = New Element("x")
            Dim admin_item As New protocol.iq.AdminItem
            Dim super As String = String.Empty

            Dim gKey As String = (CType(pre, XElement)).To.BareJid.ToString
            ' Computed before MUCCollection.Add runs, so it reports whether the room existed
            ' before this user joined rather than after.
            Dim isNew As Boolean = Not CheckGroupChatExists(gKey)
            Dim uKey As String = ModCommon.UserID(uJid.Bare)
            Dim currentUser As User = GetUser(uKey)

			' The user is registered first. Both notification helpers then filter this user out of
			' the occupant list by bare JID, so the user is neither told about themselves as an
			' existing occupant nor sent the broadcast copy.
			MUCCollection.Add(pre, uJid, pluginID, title, subject)
            SendExistingOccupantsToNewOccupant(uJid, c, pre)
            SendNewOccupantToExsitingOccupant(uJid, pre, c)
            ' Only the user who causes the room to be created gets the invitation to their other
            ' devices. Only that user can get the add-groupchat request, and only when the
            ' presence has a "recent" attribute.
            If isNew Then
                InviteOtherDeviceUser(uJid, gKey, c)
                If (CType(pre, Element)).HasAttribute("recent") Then
                    'save shared groupchat
                    SendAddGroupChatRequest(uJid, (CType(pre, XElement)).To, c)
                End If
            End If
        Catch ex As Exception
            LogData("*** Error in EnterRoom", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a muc#user invitation from the room's bare JID to the user's own JID, through the user
    ''' object rather than the connection. The message reaches whatever sessions that object
    ''' delivers to, not just the one that joined.
    ''' </summary>
    Private Shared Sub InviteOtherDeviceUser(uJid As Jid, key As String, c As XmppConnection)
        Try
            Dim user As User = GetUser(ModCommon.UserID(uJid.Bare))
            If user Is Nothing Then Return
            Dim inviteMsg As Message = New Message
            Dim groupJid As Jid = New Jid(key)
            CType(inviteMsg, XElement).From = groupJid
            CType(inviteMsg, XElement).To = uJid
            Dim mucElement As Element = New Element("x") With {.Namespace = "http://jabber.org/protocol/muc#user"}

            Dim invite As protocol.iq.Invite = New protocol.iq.Invite() With {.To = uJid, .Reason = String.Empty}
            mucElement.AddChild(invite)
            inviteMsg.AddChild(mucElement)
            user.Send(inviteMsg)
        Catch ex As Exception
            LogData("*** Error in InviteCurrentUserOfOtherDevice", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the newcomer one presence per existing occupant. Each is built from that occupant's
    ''' stored join presence, so the nick shown is the one each occupant joined with.
    ''' </summary>
    Private Shared Sub SendExistingOccupantsToNewOccupant(uJid As Jid, c As XmppConnection, pre As Presence)
        Try
            Dim gc As MUCGroupChat = GetGroupChat(CType(pre, XElement).To.BareJid.ToString)
            If gc IsNot Nothing Then
                Dim newUserKey As String = uJid.Bare.ToString
                ' Occupants are matched by bare JID, so another session of the newcomer's own
                ' account is also excluded.
                Dim exsitingUsers As MUCUser() = gc.GetUsers().Where(Function(u) u.UserKey <> newUserKey).ToArray
                Dim newUser As XUser = CType(GetUser(uJid.User), XUser)
                If newUser Is Nothing Then Return
                For Each mUser As MUCUser In exsitingUsers
                    Try
                        ' The stored presence is cloned because From, To and the x element are
                        ' rewritten below. Changing the stored object would alter the occupant's
                        ' saved join presence.
                        Dim mPre As Presence = CType(CType(mUser.UserPresence, Element).Clone, Presence)
                        ' The occupant's stored presence was addressed to room/nick, so using its
                        ' To as From makes the presence appear to come from that occupant's room
                        ' JID.
                        CType(mPre, XElement).From = CType(mUser.UserPresence, XElement).To
                        CType(mPre, XElement).To = uJid
                        ' The stored presence is assumed to contain an x element. If one lacks it,
                        ' the namespace assignment throws, and the empty catch skips only that
                        ' occupant.
                        Dim x As Element = CType(mPre, Element).SelectSingleElement("x")
                        x.Namespace = "http://jabber.org/protocol/muc#user"
                        Dim admin_item As New protocol.iq.AdminItem
                        admin_item.Affiliation = protocol.iq.RoomAffiliation.member
                        admin_item.Role = protocol.iq.RoomRole.participant
                        x.AddChild(admin_item)
                        If c IsNot Nothing Then CType(mPre, Element).SetAttribute("sid", c.SessionId)
                        newUser.Send(mPre)
                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
            LogData("*** Error in SendExistingOccupantsToNewOccupant", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Broadcasts the newcomer's join presence to everyone else, then sends the same presence back
    ''' to the newcomer with a self-presence status.
    ''' </summary>
    Private Shared Sub SendNewOccupantToExsitingOccupant(uJid As Jid, pre As Presence, c As XmppConnection)
        Dim newUserJid As Jid = uJid
        Try
            Dim gc As MUCGroupChat = GetGroupChat(CType(pre, XElement).To.BareJid.ToString)

            If gc IsNot Nothing Then
                ' Reduced to the bare JID so that the final self-presence goes to the account
                ' rather than to the resource that joined.
                newUserJid = newUserJid.BareJid
                Dim newUser As XUser = CType(GetUser(newUserJid.User), XUser)
                Dim exsitingUsers As MUCUser() = gc.GetUsers().Where(Function(u) u.UserKey <> newUserJid.Bare.ToString).ToArray
                ' A single clone is shared by every recipient. Only its To changes inside the
                ' loop, so each recipient gets the same item children.
                Dim invite As Presence = CType(CType(pre, Element).Clone, Presence)
                ' The original presence was addressed to room/nick, so this From shows the
                ' newcomer under their nick.
                CType(invite, XElement).From = CType(pre, XElement).To
                Dim x As Element = CType(invite, Element).SelectSingleElement("x")
                x.Namespace = "http://jabber.org/protocol/muc#user"
                Dim admin_item As New protocol.iq.AdminItem
                admin_item.Affiliation = protocol.iq.RoomAffiliation.member
                admin_item.Role = protocol.iq.RoomRole.participant
                x.AddChild(admin_item)
                For Each eUser As MUCUser In exsitingUsers
                    Try
                        Dim eXUser As XUser = CType(GetUser(eUser.UserJid.User), XUser)
                        If eXUser IsNot Nothing Then
                            CType(invite, XElement).To = eUser.UserJid
                            eXUser.Send(invite)
                        End If

                    Catch ex As Exception
                    End Try
                Next
                ' The SelfPresence status is added to the same x after the broadcast loop. This
                ' ordering keeps the status off the copies other occupants received. Moving the
                ' AddChild above the loop would send it to everyone.
                If newUser IsNot Nothing Then
                    CType(invite, XElement).To = newUserJid
                    Dim newItem As New protocol.iq.Status
                    newItem.Code = protocol.iq.RoomStatus.SelfPresence
                    x.AddChild(newItem)
                    If c IsNot Nothing Then CType(invite, Element).SetAttribute("sid", c.SessionId)
                    newUser.Send(CType(invite, Element))
                End If
            End If
        Catch ex As Exception
            LogData("*** Error in SendNewOccupantToExsitingOccupant", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Overload without a connection. It only matters when the room is missing and an add-groupchat
    ''' request must be sent.
    ''' </summary>
    Public Shared Sub SendMessageToOccupants(uJid As Jid, msg As Message)
        SendMessageToOccupants(uJid, msg, Nothing)
    End Sub

    Public Shared Sub SendMessageToOccupants(uJid As Jid, msg As Message, c As XmppConnection)
        Try
            Dim muckey = CType(msg, XElement).To.BareJid.ToString
            Dim gc As MUCGroupChat = GetGroupChat(muckey)
            If gc IsNot Nothing Then
                ' The room's secure flag always follows the type of the most recent message, so
                ' one plain message after a secure one clears it again.
                If msg.Type = MessageType.secure_chat Then
                    If gc.IsSecureChat = False Then
                        gc.IsSecureChat = True
                    End If
                Else
                    If gc.IsSecureChat Then
                        gc.IsSecureChat = False
                    End If
                End If

                If gc.UserList Is Nothing Then Console.WriteLine("gc.UserList is nothing")
                Dim userList As MUCUser() = gc.UserList.ToArray
                Dim sender_userKey As String = uJid.Bare.ToString
                ' Null when the sender is not an occupant. In that case the message can only be
                ' routed on, or the sender redirected, below.
                Dim sendingMucUser As MUCUser = gc.UserList.Where(Function(u) u.UserKey = sender_userKey).FirstOrDefault
                Dim sender_Name As String = String.Empty
                Dim sender_user As User = Nothing
                If CheckUserExists(ModCommon.UserID(sender_userKey)) Then
                    sender_user = GetUser(ModCommon.UserID(sender_userKey))
                    sender_Name = sender_user.Display_Name
                End If
                ' A peer user who sends a message with a body to a room they are not in gets an
                ' add-groupchat request instead of a broadcast, and nothing is delivered to the
                ' room.
                If sendingMucUser Is Nothing AndAlso sender_user IsNot Nothing AndAlso
                    sender_user.GetType().Equals(GetType(PeerUser)) AndAlso msg.Body IsNot Nothing Then
                    SendAddGroupChatRequest(uJid, (CType(msg, XElement)).To, msg, c)
                    Return
                End If

                ' Chat state notifications such as typing skip the sender. Ordinary messages go to
                ' every occupant, including the sender, who receives an echo.
                If msg.Chatstate <> chatstates.Chatstate.None Then
                    userList = gc.UserList.Where(Function(u) u.UserKey <> sender_userKey).ToArray
                End If
                ' The message is cloned so that the copy's To can be changed for each occupant
                ' while the original stays available for storage below.
                Dim updatedMsg As Message = CType(CType(msg, Element).Clone(), Message)
                If CType(updatedMsg, XElement).To Is Nothing OrElse Not CType(updatedMsg, XElement).To.HasResource Then
                    If sendingMucUser Is Nothing Then Return
                    CType(updatedMsg, XElement).From = CType(sendingMucUser.UserPresence, XElement).To
                Else
                    CType(updatedMsg, XElement).From = CType(updatedMsg, XElement).To
                End If


                For Each mUser As MUCUser In userList
                    Try
                        Dim u As XUser = CType(GetUser(ModCommon.UserID(mUser.UserKey)), XUser)
                        ' An occupant with no user object gets a new peer user, with its nick as
                        ' the display name. Only if that also yields nothing is the occupant
                        ' dropped from the room.
                        If u Is Nothing Then
                            u = PeerUserCollection.Add(mUser.UserJid.User, mUser.UserJid.Bare, CType(mUser.UserPresence, XElement).To.Resource)
                        End If
                        If u IsNot Nothing Then
                            CType(updatedMsg, XElement).To = mUser.UserJid
                            If u.GetType().Equals(GetType(PeerUser)) Then
                                u.Send(CType(updatedMsg, Element))
                            Else
                                u.Send(CType(updatedMsg, Element))
                            End If
                        Else
                            MUCCollection.RemoveUser(muckey, mUser.UserKey)
                        End If
                    Catch ex As Exception
                    End Try
                Next

                Dim updatedElement As Element = CType(updatedMsg, Element).SelectSingleElement("replace")
                Dim IsEmpty As Boolean
                ' Marks an edit, meaning a "replace" element with no body, so it is still stored
                ' even though the body is empty.
                If updatedElement IsNot Nothing AndAlso String.IsNullOrEmpty(msg.Body) Then
                    IsEmpty = True
                End If

                ' AndAlso binds tighter than OrElse. Nothing is stored when the body is empty and
                ' the message is not an edit, or when the message is secure. For example, a plain
                ' text message is stored, a bodiless typing notification is not, and a secure
                ' message never is.
                If String.IsNullOrEmpty(msg.Body) AndAlso Not IsEmpty OrElse msg.Type = MessageType.secure_chat Then
                Else
                    ' The original message, not the broadcast copy, is stored. It carries the
                    ' sender's real JID as From and the sender's room JID as To.
                    CType(msg, XElement).From = uJid
                    CType(msg, XElement).To = CType(updatedMsg, XElement).From
                    gc.AddMessage(CType(CType(msg, Element).Clone, Message))
                End If

            Else
                ' With no room, a message with a body makes the sender get an add-groupchat
                ' request.
                If msg.Body Is Nothing Then Return
                SendAddGroupChatRequest(uJid, (CType(msg, XElement)).To, msg, c)
            End If
        Catch ex As Exception
            LogData("*** Error in SendMessageToOccupants", ex)
        End Try
    End Sub

    Public Shared Sub SendAddGroupChatRequest(uJid As Jid, gJId As Jid, msg As Message, c As XmppConnection)
        Try
            Dim pUser As PeerUser = CType(GetUser(ModCommon.UserID(uJid.Bare)), PeerUser)
            If pUser Is Nothing Then Return
            ' The request is sent from room-bare-JID/display-name, so the recipient sees the room
            ' under the requester's own display name.
            gJId = ModCommon.CreateJID(gJId.Bare, pUser.Display_Name)
            AddUserToMUC(pUser, gJId, c, msg)
            SendAddGroupChatRequest(uJid, gJId, c)

        Catch ex As Exception
            LogData("*** Error in SendAddGroupchatRequest", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a groupchat_request message with cmd set to 80. It is sent over the given connection
    ''' when there is one, and otherwise through the user's object, which is skipped if the user is
    ''' unknown.
    ''' </summary>
    Public Shared Sub SendAddGroupChatRequest(uJid As Jid, gJId As Jid, c As XmppConnection)
        Try
            Dim groupMsg As Message = New Message() With {.Type = MessageType.groupchat_request}
            CType(groupMsg, XElement).To = uJid
            CType(groupMsg, XElement).From = gJId
            CType(groupMsg, Element).SetAttribute("cmd", 80)
            If c IsNot Nothing Then
                c.Send(groupMsg)
            Else
                Dim u As User = GetUser(ModCommon.UserID(uJid.Bare))
                If u IsNot Nothing Then u.Send(groupMsg)
            End If
        Catch ex As Exception
            LogData("*** Error in SendAddGroupchatRequest", ex)
        End Try
    End Sub

    Private Shared Sub AddUserToMUC(fUser As PeerUser, gJId As Jid, c As XmppConnection, msg As Message)
    End Sub

    Public Shared Sub AddUsersToMUC(fUser As PeerUser, m As Message)
    End Sub

    Public Shared Sub AddMessage(groupchatKey As String, msg As Message)
        Try
            Dim gc As MUCGroupChat = GetGroupChat(groupchatKey)
            If gc IsNot Nothing Then
                gc.AddMessage(msg)
            End If
        Catch ex As Exception
            LogData("*** Error in AddMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tells every other occupant that the user left, sends the user a self-presence copy, and then
    ''' removes the user from the room. Nothing is sent when the room or the occupant is missing.
    ''' </summary>
    Public Shared Sub SendExitMessageToOccupants(uJid As Jid, pre As Presence)
        Try
            If uJid Is Nothing Then Return
            Dim muckey = CType(pre, XElement).To.BareJid.ToString
            Dim gc As MUCGroupChat = GetGroupChat(muckey)
            ' From is set on the incoming presence before cloning, so the clone carries it too. It
            ' is then overwritten with the room JID once the occupant is found.
            CType(pre, XElement).From = uJid
            Dim updatedPre As Presence = CType(CType(pre, Element).Clone, Presence)
            Dim x As Element = New Element("x")
            x.Namespace = "http://jabber.org/protocol/muc#user"
            Dim item As New protocol.iq.AdminItem
            item.Affiliation = protocol.iq.RoomAffiliation.member
            item.Role = protocol.iq.RoomRole.none
            ' The item carries the leaving user's real JID, so recipients can tell which account
            ' left and not just which nick.
            item.Jid = uJid
            x.AddChild(item)
            updatedPre.AddChild(x)
            If gc IsNot Nothing Then
                Dim userKey As String = uJid.Bare.ToString
                Dim userList As MUCUser() = gc.UserList.Where(Function(u) u.UserKey <> userKey).ToArray
                Dim sendingMucUser As MUCUser = gc.UserList.Where(Function(u) u.UserKey = userKey).FirstOrDefault
                If sendingMucUser Is Nothing Then Return
                Dim sender_user As XUser = CType(GetUser(ModCommon.UserID(userKey)), XUser)
                CType(updatedPre, XElement).From = CType(sendingMucUser.UserPresence, XElement).To
                For Each mUser As MUCUser In userList
                    Try
                        Dim u As XUser = CType(GetUser(ModCommon.UserID(mUser.UserKey)), XUser)
                        If u Is Nothing Then Continue For
                        CType(updatedPre, XElement).To = mUser.UserJid
                        u.Send(CType(updatedPre, Element))
                    Catch
                    End Try
                Next
                ' Like the join broadcast, the self-presence status is added only after the other
                ' occupants have been served, so only the leaving user gets it.
                CType(updatedPre, XElement).To = uJid
                Dim newItem As New protocol.iq.Status
                newItem.Code = protocol.iq.RoomStatus.SelfPresence
                x.AddChild(newItem)
                If sender_user IsNot Nothing Then
                    sender_user.Send(CType(updatedPre, Element))
                End If

                ' Removal comes last because the occupant's stored presence supplies the From used
                ' above.
                MUCCollection.RemoveUser(muckey, userKey)
            End If

        Catch ex As Exception
            LogData("*** Error in SendExitMessageToOccupants", ex)
        End Try
    End Sub

    Public Shared Sub SendInvitation(uJid As Jid, msg As Message)
        SendInvitation(uJid, msg, Nothing)
    End Sub

    ''' <summary>
    ''' Relays an invitation. The outer message is readdressed from the room to the invitee, and the
    ''' invite element now names the inviter instead of the invitee.
    ''' </summary>
    Public Shared Sub SendInvitation(uJid As Jid, msg As Message, c As XmppConnection)
        Try
            Dim from_jid As Jid = CType(msg, XElement).From
            Dim gJId As Jid = CType(msg, XElement).To
            Dim gc As MUCGroupChat = GetGroupChat(gJId.Bare)

            Dim user As PeerUser = CType(GetUser(ModCommon.UserID(uJid.Bare)), PeerUser)
            ' The invite is read from the first x child. A message without an x or an invite
            ' throws here, and only the log entry results.
            Dim invite As protocol.iq.Invite = CType(CType(msg, Element).SelectSingleElement("x").SelectSingleElement(GetType(protocol.iq.Invite)), protocol.iq.Invite)
            Dim to_Jid As Jid = invite.To
            Dim to_User As String = invite.To.Bare.ToString
            CType(msg, XElement).From = gJId
            CType(msg, XElement).To = to_Jid
            invite.From = uJid
            ' The invitee's JID now lives only on the outer message's To, so the duplicate on the
            ' invite element is dropped.
            CType(invite, Element).RemoveAttribute("to")
            Dim recUser As XUser = CType(GetUser(ModCommon.UserID(to_User)), XUser)
            ' When the room does not exist yet and the inviter is a peer user, the inviter gets an
            ' add-groupchat request. No message is attached, so the three-argument overload's path
            ' runs after AddUserToMUC.
            If gc Is Nothing AndAlso user IsNot Nothing Then
                SendAddGroupChatRequest(uJid, gJId, Nothing, c)
            End If
            If recUser IsNot Nothing Then
                recUser.Send(CType(msg, Element))
            End If
            Return
        Catch ex As Exception
            LogData("*** Error in SendInvitation", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registers the invitee as a peer user and makes them join as room/displayName with a plain
    ''' muc x element, as if they had sent that presence. An empty display name aborts the
    ''' auto-invite.
    ''' </summary>
    Private Shared Sub OfflineUserAutoInvite(companyID As Long, groupKey As String, toJID As Jid, displayName As String)
        Try
            If String.IsNullOrEmpty(displayName) Then Return
            PeerUserCollection.Add(toJID.User, toJID.Bare, displayName)
            Dim AutoInvitePresence As Presence = New Presence()

            Dim grJid As New Jid(groupKey)
            grJid.Resource = displayName
            CType(AutoInvitePresence, XElement).To = grJid
            Dim x As Element = New Element("x")
            x.Namespace = "http://jabber.org/protocol/muc"
            AutoInvitePresence.AddChild(x)
            EnterRoom(toJID, AutoInvitePresence)
        Catch ex As Exception
            LogData("*** Error in OfflineUserAutoInvite", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Kicks the occupant whose nick matches the "nick" attribute of the IQ's item. The kicked user
    ''' is told first, then the requester gets an IQ result, then the rest of the room is told, and
    ''' finally the occupant is removed.
    ''' </summary>
    Public Shared Sub RemoveOccupant(uJid As Jid, iq As client.IQ)
        Dim newUser As Presence
        Dim senderNick As MUCUser
        Dim kickUser As MUCUser
        Try
            Dim muckey = CType(iq, XElement).To.BareJid.ToString
            Dim gc As MUCGroupChat = GetGroupChat(muckey)
            If gc Is Nothing Then Return
            Dim x As Element = New Element("x")
            Dim item As New protocol.iq.AdminItem
            Dim senderKey As String = uJid.Bare.ToString
            senderNick = gc.UserList.Where(Function(u) u.UserKey = senderKey).FirstOrDefault
            kickUser = gc.UserList.Where(Function(u) (CType(u.UserPresence, XElement).To.Resource = iq.Query.SelectSingleElement("item").GetAttribute("nick"))).FirstOrDefault
            If kickUser Is Nothing Then Return
            Dim userList As MUCUser() = gc.UserList.Where(Function(u) u.UserKey <> kickUser.UserKey).ToArray
            Dim sender As XUser = CType(GetUser(ModCommon.UserID(senderKey)), XUser)
            Dim targetUser As XUser = CType(GetUser(ModCommon.UserID(kickUser.UserKey)), XUser)
            newUser = New client.Presence
            CType(newUser, XElement).From = CType(kickUser.UserPresence, XElement).To
            ' Addressed to the kicked user's bare key, not to a specific resource.
            CType(newUser, XElement).To = New Jid(kickUser.UserKey)
            newUser.Type = PresenceType.unavailable
            item.Jid = CType(newUser, XElement).To
            item.Affiliation = protocol.iq.RoomAffiliation.none
            item.Role = protocol.iq.RoomRole.none

            item.Actor = New protocol.iq.RoomActor
            item.Actor.Jid = uJid
            x.Namespace = "http://jabber.org/protocol/muc#user"
            x.AddChild(item)
            ' This status code is added to the same x that every later recipient gets.
            Dim selfItem As New protocol.iq.Status With {.Code = 307}
            x.AddChild(selfItem)
            newUser.AddChild(x)
            If targetUser IsNot Nothing Then targetUser.Send(CType(newUser, Element))


            Dim iqResult As client.IQ = New client.IQ()
            iqResult.Id = iq.Id
            CType(iqResult, XElement).From = CType(iq, XElement).To.BareJid
            CType(iqResult, XElement).To = uJid
            iqResult.Type = IqType.result
            sender.Send(CType(iqResult, Element))

            ' Only the other occupants see this "leave" attribute, because it is set after the
            ' kicked user's copy went out. It depends on whether the room holds any stored
            ' messages.
            If gc.MessageCount = 0 Then CType(newUser, Element).SetAttribute("leave", "1")
            ' Removes the actor before the broadcast, so the other occupants are not told who
            ' performed the kick. Only the kicked user's copy named the actor.
            item.Actor = Nothing
            item.Reason = Nothing

            ' This list excludes only the kicked user, so the requester also receives the
            ' unavailable presence.
            For Each mUser As MUCUser In userList
                Try
                    targetUser = CType(GetUser(ModCommon.UserID(mUser.UserKey)), XUser)
                    If targetUser Is Nothing Then Continue For
                    CType(newUser, XElement).To = New Jid(mUser.UserKey)
                    targetUser.Send(CType(newUser, Element))
                Catch
                End Try
            Next
            MUCCollection.RemoveUser(muckey, kickUser.UserKey)

        Catch ex As Exception
            LogData("*** Error in RemoveOccupant", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the other occupants' user IDs joined by ";", for example "a;b" for two others. The
    ''' result is an empty string when the room is missing, has no one else, or the lookup fails.
    ''' </summary>
    Public Shared Function GetAllOccupants(uJid As Jid, key As String) As String
        Dim occupantsList As System.Text.StringBuilder = New System.Text.StringBuilder()
        Try
            Dim gc As MUCGroupChat = GetGroupChat(key)
            If gc IsNot Nothing Then
                Dim userKey As String = uJid.Bare.ToString
                Dim userList As MUCUser() = gc.UserList.Where(Function(u) u.UserKey <> userKey).ToArray
                For Each user As MUCUser In userList
                    occupantsList.AppendFormat("{0};", ModCommon.UserID(user.UserKey))
                Next
                ' Drops the trailing separator written after the last ID.
                If occupantsList.Length > 0 Then occupantsList.Remove(occupantsList.Length - 1, 1)
            End If
        Catch ex As Exception
            LogData("*** Error in GetAllOccupants", ex)
        End Try
        Return occupantsList.ToString
    End Function

    ''' <summary>
    ''' A missing room or nick makes the chain throw, and the method logs and returns "".
    ''' SingleOrDefault also throws when two occupants share the nick.
    ''' </summary>
    Public Shared Function GetUserKeyFromMUC(groupKey As Jid) As String
        Try
            Return GetGroupChat(groupKey.Bare).UserList.Where(Function(g) (CType(g.UserPresence, XElement).To.Resource = groupKey.Resource)).SingleOrDefault.UserKey
        Catch ex As Exception
            LogData("*** Error in GetUserKeyFromMUC", ex)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Finds an occupant by the nick in the resource of groupKey. It returns Nothing when the room
    ''' or nick is missing, and also when SingleOrDefault throws because of a duplicate.
    ''' </summary>
    Public Shared Function GetUserFromMUC(groupKey As Jid) As MUCUser
        Try
            Dim gc As MUCGroupChat = GetGroupChat(groupKey.Bare)
            If gc Is Nothing Then Return Nothing
            Return gc.UserList.Where(Function(g) (CType(g.UserPresence, XElement).To.Resource = groupKey.Resource)).SingleOrDefault
        Catch ex As Exception
            LogData("*** Error in GetUserFromMUC", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same as above, but matched on the bare-JID user key instead of the nick.
    ''' </summary>
    Public Shared Function GetUserFromMUC(groupKey As Jid, userKey As String) As MUCUser
        Try
            Dim gc As MUCGroupChat = GetGroupChat(groupKey.Bare)
            If gc Is Nothing Then Return Nothing
            Return gc.UserList.Where(Function(g) (g.UserKey = userKey)).SingleOrDefault
        Catch ex As Exception
            LogData("*** Error in GetUserFromMUC2", ex)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' For each room that still lists the user, fakes an unavailable presence to the user's room
    ''' JID. SendExitMessageToOccupants then announces the departure and removes the user. One
    ''' failing room does not stop the rest.
    ''' </summary>
    Public Shared Sub RemoveUserFromMUC(uJID As Jid)
        Try
            If uJID Is Nothing Then Return
            Dim gcs As MUCGroupChat() = GetGroupChats()
            Dim usr As String = uJID.Bare
            For Each gc As MUCGroupChat In gcs
                Try
                    Dim mUser As MUCUser = gc.UserList.Where(Function(u) u.UserKey = usr).FirstOrDefault
                    If mUser IsNot Nothing Then
                        Dim p As client.Presence = New client.Presence()
                        CType(p, XElement).To = CType(mUser.UserPresence, XElement).To
                        p.Type = PresenceType.unavailable
                        SendExitMessageToOccupants(uJID, p)
                    End If
                Catch ex As Exception
                    LogData("*** Error in RemoveUserFromMUC-Inner", ex)
                End Try
            Next
        Catch ex As Exception
            LogData("*** Error in RemoveUserFromMUC", ex)
        End Try

    End Sub


    ''' <summary>
    ''' Returns the keys of every room listing the user, joined by ",". The result is "" when there
    ''' are no rooms or no matches, and Nothing when an exception occurs.
    ''' </summary>
    Public Shared Function GetAllGroupchatKeysForUser(uJid As Jid) As String
        Try
            Dim gcs As MUCGroupChat() = GetGroupChats()
            Dim usr As String = uJid.Bare
            Dim groupKeys As System.Text.StringBuilder = New System.Text.StringBuilder()
            If gcs Is Nothing OrElse gcs.Count = 0 Then Return ""
            For Each gc As MUCGroupChat In gcs
                If gc.UserList.Where(Function(u) u.UserKey = usr).Count > 0 Then
                    groupKeys.AppendFormat("{0},", gc.Key)
                End If
            Next
            If groupKeys.Length > 0 Then groupKeys.Remove(groupKeys.Length - 1, 1)
            Return groupKeys.ToString

        Catch ex As Exception
            LogData("*** Error in RemoveUserFromMUC", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Restarts the room's message timer and rewrites the IQ's To to the sender. It then adds a
    ''' "dest" attribute listing each other occupant's key with an "|F" or "|O" suffix and hands the
    ''' IQ to SSActions.ProcessData.
    ''' </summary>
    Public Shared Sub SendFileRequestToSS(uJid As Jid, e As client.IQ)
        Try
            Dim gc As MUCGroupChat = MUCCollection.GetGroupChat(CType(e, XElement).To.BareJid.ToString)
            If gc IsNot Nothing Then
                gc.ResetMessageTimer()
                CType(e, XElement).To = uJid
                Dim sender_userKey As String = uJid.Bare.ToString
                Dim userList As MUCUser() = gc.UserList.Where(Function(u) u.UserKey <> sender_userKey).ToArray
                Dim destinations As New Text.StringBuilder
                For Each mUser As MUCUser In userList
                    Try
                        Dim u As XUser = CType(GetUser(ModCommon.UserID(mUser.UserKey)), XUser)
                        ' An occupant who needed a peer user created here is tagged "|F", and one
                        ' already known is tagged "|O". For example, "a@host|O;b@host|F".
                        If u Is Nothing Then
                            u = PeerUserCollection.Add(mUser.UserJid.User, mUser.UserJid.Bare, CType(mUser.UserPresence, XElement).To.Resource)
                            destinations.AppendFormat("{0}|F;", mUser.UserKey)
                        Else
                            destinations.AppendFormat("{0}|O;", mUser.UserKey)
                        End If
                    Catch ex As Exception
                    End Try
                Next
                ' Nothing is forwarded when the sender is the only occupant.
                If destinations.Length > 0 Then
                    destinations.Remove(destinations.Length - 1, 1)
                    CType(e, Element).SetAttribute("dest", destinations.ToString)
                    SSActions.ProcessData(Nothing, CType(e, Element))
                End If
            End If
        Catch ex As Exception
            LogData("*** Error in SendFileRequestToSS", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Relays the IQ to each other occupant with From set to the sender's room JID. A sender who is
    ''' not an occupant relays nothing.
    ''' </summary>
    Public Shared Sub SendStreamHostsToOccupants(uJid As Jid, iq As client.IQ)
        Try
            Dim gc As MUCGroupChat = MUCCollection.GetGroupChat(CType(iq, XElement).To.BareJid.ToString)

            If gc IsNot Nothing Then
                Dim sender_userKey As String = uJid.Bare.ToString
                Dim userList As MUCUser() = gc.UserList.Where(Function(u) u.UserKey <> sender_userKey).ToArray
                Dim sendingMucUser As MUCUser = gc.UserList.Where(Function(u) u.UserKey = sender_userKey).FirstOrDefault
                If sendingMucUser Is Nothing Then Return
                CType(iq, XElement).From = CType(sendingMucUser.UserPresence, XElement).To
                Dim mUser As XUser
                For Each muser_ As MUCUser In userList
                    Try
                        mUser = CType(GetUser(ModCommon.UserID(muser_.UserKey)), XUser)
                        If mUser Is Nothing Then Continue For
                        CType(iq, XElement).To = muser_.UserJid
                        mUser.Send(CType(iq, Element))
                    Catch ex As Exception

                    End Try
                Next
            End If

        Catch ex As Exception
            LogData("*** Error in SendStreamHostsToOccupants", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The room is taken from the IQ's From rather than its To. The IQ is forwarded unchanged
    ''' except for To, which is set to each other occupant in turn.
    ''' </summary>
    Public Shared Sub SendCancelFileToOccupants(uJid As Jid, iq As client.IQ)
        Try
            Dim gc As MUCGroupChat = MUCCollection.GetGroupChat(CType(iq, XElement).From.Bare)

            If gc IsNot Nothing Then
                Dim sender_userKey As String = uJid.Bare.ToString
                Dim userList As MUCUser() = gc.UserList.Where(Function(u) u.UserKey <> sender_userKey).ToArray
                Dim mUser As XUser
                For Each muser_ As MUCUser In userList
                    Try
                        mUser = CType(GetUser(ModCommon.UserID(muser_.UserKey)), XUser)
                        If mUser Is Nothing Then Continue For
                        CType(iq, XElement).To = muser_.UserJid
                        mUser.Send(CType(iq, Element))
                    Catch
                    End Try
                Next
            End If

        Catch ex As Exception
            LogData("*** Error in SendCancelFileToOccupants", ex)
        End Try
    End Sub


End Class
