Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.User
Imports BELREDOR.ValvaTec.Commands

''' <summary>
''' The host's chat windows (frmChat): one per user and per group chat, opened by the user, by the plug-ins' chat
''' members, and by what arrives: a chat message (an offline one at sign-in included: the server hands it over as
''' mt 1012), a group chat message or the server's invitation to one (cmd 1009), and a call's messages (cmd 1121,
''' key K: R rings, A accepts, C ends), which 006's call toolbar shows.
''' </summary>
Partial Public Class PluginHost
    Private ReadOnly _chats As New Dictionary(Of String, frmChat)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _calls As New Dictionary(Of String, RD.frmVideoIcon)

    ''' <summary>The chat window of a user, by the user's key, address or name; made and shown once.</summary>
    Public Function ChatWindow(key As String) As frmChat
        Dim u = GetUserList().FirstOrDefault(Function(x) x.Key = key OrElse x.JKey?.Bare = key OrElse x.Name = key OrElse x.DisplayName = key)
        Dim userKey = If(u?.Key, If(key.Contains("@"), New Jid(key).User, key))
        Return ShowChat(userKey, New Jid(userKey & "@" & CurrentUser.JKey.Server), If(u?.DisplayName, userKey), False)
    End Function

    ''' <summary>The room of a group chat key (the server's "server_key" form, or the room's address).</summary>
    Private Function RoomJid(groupChatKey As String) As Jid
        Return If(groupChatKey.Contains("@"), New Jid(groupChatKey).BareJid, New Jid(groupChatKey & "@conference." & CurrentUser.JKey.Server))
    End Function

    Public Function GroupChatWindow(groupChatKey As String, title As String) As frmChat
        Dim room = RoomJid(groupChatKey)
        Return ShowChat(room.Bare, room, If(String.IsNullOrEmpty(title), room.User, title), True)
    End Function

    Private Function ShowChat(key As String, toJid As Jid, title As String, isGroupChat As Boolean) As frmChat
        Dim frm As frmChat = Nothing
        If Not _chats.TryGetValue(key, frm) OrElse frm.IsDisposed Then
            frm = New frmChat(Me, key, toJid, title, isGroupChat)
            _chats(key) = frm
        End If
        frm.Show()
        Return frm
    End Function

    ''' <summary>Whether the user of the key is online, by the user list's status (presence).</summary>
    Public Function IsUserOnline(key As String) As Boolean
        Dim u = GetUserList().FirstOrDefault(Function(x) x.Key = key)
        Return u IsNot Nothing AndAlso u.UserStatus <> UserStatus.Offline
    End Function

    ''' <summary>A room message goes to the room, a user's as a chat; for a user not known to be online as the offline
    ''' kind (mt 17) instead, which the server hands to his bound session at once, else keeps and hands over at his
    ''' next sign-in.</summary>
    Public Sub SendChat(frm As frmChat, msg As String)
        If frm.IsGroupChat Then
            ' Sent to the room under this user's name, which the room gives as the sender.
            SendElement(New Message(New Jid(frm.To.User, frm.To.Server, CurrentUser.DisplayName), MessageType.groupchat, msg))
            Return
        End If
        If IsUserOnline(frm.Key) Then SendElement(New Message(frm.To, MessageType.chat, msg)) : Return
        Dim m As New Message With {.Type = MessageType.data, .From = CurrentUser.JKey, .To = frm.To, .Body = msg}
        m.SetAttribute("mt", CInt(CTF.Process_OfflineMessage))
        SendElement(m)
    End Sub

    ''' <summary>From the bind on, as the server sends from then on; a line before the rooms (cmd 44) waits for them.</summary>
    Private Sub Client_OnChatMessage(sender As Object, m As Message) Handles Client.OnMessage
        If Client.Binded AndAlso m.From IsNot Nothing Then OnUiThread(Sub() ShowReceived(m))
    End Sub

    ''' <summary>The lines that came before the rooms (cmd 44), which the server sends after the user list and the lines it
    ''' kept for this user (each with the session's sid): shown when they come, the kept ones first (Nothing from then on).</summary>
    Private _beforeRooms As New List(Of Message)

    ''' <summary>What the chat windows show of a received message.</summary>
    Private Sub ShowReceived(m As Message)
        Dim cmd = m.GetAttribute("cmd")
        If cmd = CInt(CAD.STOVOICE).ToString() Then
            OnCallMessage(m)
        ElseIf cmd = CInt(CAD.AddUsersToMUC).ToString() Then
            GroupChatWindow(m.From.Bare, m.Subject)
        ElseIf String.IsNullOrEmpty(m.Body) OrElse cmd IsNot Nothing Then
            Return
        ElseIf m.Type = MessageType.groupchat Then
            ' The room hands the sender its own message back.
            If m.From.Resource <> CurrentUser.DisplayName Then GroupChatWindow(m.From.Bare, Nothing).AddLine(m.From.Resource, m.Body)
        ElseIf m.Type = MessageType.chat OrElse m.GetAttribute("mt") = CInt(MESSAGE_TYPE.MT_OFFLINE).ToString() Then
            If _beforeRooms IsNot Nothing Then _beforeRooms.Add(m) : Return
            Dim frm = ChatWindow(m.From.User)
            frm.AddLine(frm.Text, m.Body)
        End If
    End Sub

#Region "Calls"
    ''' <summary>A call's message: cmd 1121 with the call's key K and its state (R rings, A accepts, C ends).</summary>
    Public Shared Function CallMessage(toJid As Jid, key As String, state As String) As Message
        Dim m As New Message With {.Type = MessageType.data, .To = toJid}
        m.SetAttribute("mt", CInt(CTF.logger))
        m.SetAttribute("cmd", CInt(CAD.STOVOICE))
        m.SetAttribute("K", key)
        m.SetAttribute(state, "1")
        Return m
    End Function

    ''' <summary>Rings the chat's user; 006's call toolbar shows the call, and its hang-up ends it on both sides.</summary>
    Public Sub StartVoiceCall(frm As frmChat)
        Dim key = Guid.NewGuid().ToString("N")
        CallToolbar(key, frm)
        SendElement(CallMessage(frm.To, key, "R"))
        frm.AddLine(CurrentUser.DisplayName, "voice call")
    End Sub

    Private Function CallToolbar(key As String, frm As frmChat) As RD.frmVideoIcon
        Dim icon As New RD.frmVideoIcon(frm.To.Bare, False, isvoicechat:=True)
        AddHandler icon.VoiceChatCall, Sub()
                                           SendElement(CallMessage(frm.To, key, "A"))
                                           icon.SetVoiceChatButton(False, String.Empty)
                                       End Sub
        AddHandler icon.EndVoiceCall, Sub()
                                          If Not _calls.Remove(key) Then Return
                                          SendElement(CallMessage(frm.To, key, "C"))
                                          frm.AddLine(CurrentUser.DisplayName, "call ended")
                                      End Sub
        _calls(key) = icon
        Return icon
    End Function

    ''' <summary>A ringing call shows the toolbar with its answer button beside the hang-up (decline); an end closes it.</summary>
    Private Sub OnCallMessage(m As Message)
        If m.HasAttribute("V") Then
            OnVideoCallMessage(m)
            Return
        End If
        Dim key = m.GetAttribute("K")
        Dim frm = ChatWindow(m.From.User)
        Dim icon As RD.frmVideoIcon = Nothing
        If m.HasAttribute("R") Then
            CallToolbar(key, frm).SetVoiceChatButton(True, "R")
            frm.AddLine(frm.Text, "voice call")
        ElseIf m.HasAttribute("A") Then
            frm.AddLine(frm.Text, "call accepted")
        ElseIf m.HasAttribute("C") AndAlso _calls.TryGetValue(key, icon) Then
            _calls.Remove(key)
            icon.Close()
            frm.AddLine(frm.Text, "call ended")
        End If
    End Sub
#End Region

#Region "Group chats"
    ''' <summary>Asks the server to put users (ids or "name||address", "," or ";" between them) into the room; each
    ''' gets the request from the room, which opens it under the room's title (the request's subject).</summary>
    Public Sub InviteToGroupChat(groupChatKey As String, users As String)
        Dim body As New Text.StringBuilder
        For Each entry In users.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            If Not entry.Contains("||") Then
                Dim u = GetUserList().FirstOrDefault(Function(x) x.Key = entry)
                entry = String.Format("{0}||{1}@{2}", If(u?.DisplayName, entry), entry, CurrentUser.JKey.Server)
            End If
            body.Append(entry).Append(";"c)
        Next
        Dim m As New Message With {.Type = MessageType.data, .To = RoomJid(groupChatKey), .Body = body.ToString(), .Subject = FindGroupChat(groupChatKey)?.Text}
        m.SetAttribute("mt", CInt(CTF.OtherProcess))
        m.SetAttribute("cmd", CInt(CAD.AddUsersToMUC))
        SendElement(m)
    End Sub

    ''' <summary>Asks the room to take out the user of that room name (an admin request that sets his role to none); the room
    ''' window notes it.</summary>
    Public Sub RemoveFromGroupChat(groupChatKey As String, userName As String)
        Dim item As New protocol.iq.AdminItem With {.Role = protocol.iq.RoomRole.none}
        item.SetAttribute("nick", userName)
        Dim admin As New protocol.iq.Admin
        admin.AddItem(item)
        SendElement(New IQ With {.Type = IqType.set, .To = RoomJid(groupChatKey), .Query = admin})
        FindGroupChat(groupChatKey)?.AddLine(userName, "removed")
    End Sub

    Public Function FindGroupChat(groupChatKey As String) As frmChat
        Dim frm As frmChat = Nothing
        If _chats.TryGetValue(RoomJid(groupChatKey).Bare, frm) AndAlso Not frm.IsDisposed Then Return frm
        Return Nothing
    End Function
#End Region
End Class
