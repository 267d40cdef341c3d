' Written from its callers (RSChatModule): what a local user sends to a partner server goes out on the user's session there.
Imports BELREDOR.Plugin

Public Class SActions
    ''' <summary>The user's packet leaves as from the user's partner-side JID, without the local routing attributes.</summary>
    Private Shared Sub Relay(U As LocalUser, el As protocol.XElement)
        If U Is Nothing Then Return
        el.From = U.MyJid
        el.RemoveAttribute("rsid")
        el.RemoveAttribute("from")
        el.SetAttribute("remoteserver", 1)
        U.Send(el)
    End Sub

    ''' <summary>The local plug-in user's key is the partner user's bare JID (LocalUser.Deliver).</summary>
    Public Shared Sub MessageToRemoteUser(U As LocalUser, msg As protocol.client.Message)
        If msg.To IsNot Nothing AndAlso msg.To.User.Contains("@") Then msg.To = New Jid(msg.To.User)
        Dim partner As String = Nothing
        If msg.To IsNot Nothing AndAlso LocalUser.PartnerJids.TryGetValue(msg.To.Bare, partner) Then msg.To = New Jid(partner)
        Relay(U, msg)
    End Sub

    ''' <summary>To carries the partner user's ID; the address is on the partner server.</summary>
    Public Shared Sub MessageToRemoteUserByID(U As LocalUser, msg As protocol.client.Message)
        msg.To = New Jid(msg.To.User, U.MyJid.Server, Nothing)
        Relay(U, msg)
    End Sub

    Public Shared Sub SendMessage(U As LocalUser, msg As protocol.client.Message)
        Relay(U, msg)
    End Sub

    Public Shared Sub SendMUCMessage(U As LocalUser, msg As protocol.client.Message)
        Relay(U, msg)
    End Sub

    ''' <summary>A room's file message goes on to the partner; a file the server kept for a plug-in user or a partner user's
    ''' account (PluginUserFile, the stored path in Body) is sent to the partner user it stands for.</summary>
    Public Shared Sub SendFile(U As LocalUser, groupChatKey As String, msg As protocol.client.Message)
        Dim partner As String = Nothing
        If String.IsNullOrEmpty(groupChatKey) AndAlso (LocalUser.PartnerJids.TryGetValue(msg.To.Bare, partner) OrElse PartnerAccount(U, msg.To, partner)) Then
            Call New FileTransfer().Init(U, Nothing, New Jid(partner), msg.Body, messageID:=msg.GetAttribute("messageid"))
            Return
        End If
        If Not String.IsNullOrEmpty(groupChatKey) Then msg.SetAttribute("chatroom", groupChatKey)
        Relay(U, msg)
    End Sub

    ''' <summary>A partner user's account here (of the user's link): its login name is his id on the partner.</summary>
    Private Shared Function PartnerAccount(U As LocalUser, account As Jid, ByRef partner As String) As Boolean
        If Not PLUGIN_SERVICE_HOST.GetUsersByRemoteServerID(U.ServerID).Any(Function(a) a.UserID = UserID(account)) Then Return False
        partner = PLUGIN_SERVICE_HOST.GetUserName(UserID(account)) & "@" & U.MyJid.Server
        Return True
    End Function

    Public Shared Sub CreateGroupChatInRemoteServer(U As LocalUser, pres As protocol.client.Presence)
        Relay(U, pres)
    End Sub

    Public Shared Sub CreateGroupChatInRemoteServerByUsers(U As LocalUser, remoteU As RemoteUser, groupChatKey As String, msg As protocol.client.Message)
        If remoteU Is Nothing Then Return
        msg.To = New Jid(CStr(remoteU.RemoteServerUserID), U.MyJid.Server, Nothing)
        msg.SetAttribute("chatroom", groupChatKey)
        Relay(U, msg)
    End Sub

    Public Shared Sub SendMUCThirdUserRemoveMessage(U As LocalUser, pres As protocol.client.Presence)
        Relay(U, pres)
    End Sub

    ''' <summary>A profile request goes to the partner the user's rsid names.</summary>
    Public Shared Sub SendProfileAsFile(msg As protocol.client.Message)
        Dim rsid As Long
        Long.TryParse(msg.GetAttribute("rsid"), rsid)
        Relay(RemoteServerConnectionCollection.GetUser(rsid, UserID(msg.From)), msg)
    End Sub

    ''' <summary>The user signed in elsewhere: the user's sessions on the partner servers end.</summary>
    Public Shared Sub ProcessUserLoggedInAnotherDevice(msg As protocol.client.Message)
        For Each c In RemoteServerConnectionCollection.GetRemoteServerConnections()
            RActions.Disconnect(c.ServerID, UserID(msg.From), False)
        Next
    End Sub
End Class
