' Written from its callers (RSChatModule, PluginActions): the links to partner servers and the users' sessions on them.
Imports BELREDOR.Plugin
Imports BELREDOR.RemoteServer.DB.SQLite

Public Class RActions
    Private Const DEFAULT_PORT As Integer = 14121

    Public Shared Sub ConnectRemoteServers(isReconnect As Boolean)
        For Each r In New RSServer().GetServers()
            If isReconnect OrElse RemoteServerConnectionCollection.GetRemoteServerConnection(r.RemoteServerID) Is Nothing Then ConnectRemoteServer(r)
        Next
    End Sub

    ''' <summary>
    ''' The links as the store now holds them (changed beside the running server, in 029's settings): a deleted partner's link
    ''' drops, a new, changed or broken one connects again, and the others get our shared users and are asked for theirs.
    ''' </summary>
    Public Shared Sub SyncRemoteServers()
        Dim servers = New RSServer().GetServers()
        For Each c In RemoteServerConnectionCollection.GetRemoteServerConnections().Where(Function(x) Not servers.Any(Function(r) r.RemoteServerID = x.ServerID))
            RemoteServerConnectionCollection.DeleteRemoteServer(c.ServerID)
        Next
        For Each r In servers
            Dim c = RemoteServerConnectionCollection.GetRemoteServerConnection(r.RemoteServerID)
            If c Is Nothing OrElse Not c.Authenticated OrElse c.ServerIP <> r.ServerIP OrElse c.ServerUser.RemoteIdentificationName <> r.IdentificationName OrElse c.ServerUser.RemoteAccessKey <> r.AccessKey Then
                ConnectRemoteServer(r)
            Else
                SendLocalUsers(c.ServerUser, RemoteServerCmd.SyncLocalUsers, False)
                SendLocalUsers(c.ServerUser, RemoteServerCmd.RemoteServerDetails, False)
            End If
        Next
    End Sub

    ''' <summary>Signs this server in to a partner ("RS"); a failure is kept as the server's error message.</summary>
    Public Shared Sub ConnectRemoteServer(r As RSServerArgs)
        Dim su As New ServerUser With {.ServerID = r.RemoteServerID}
        su.Attach(NewClient(r.ServerIP, "RS", r))
        su.ExClient.Username = GetMyIdentificationName()
        su.ExClient.Password = ACCESS_KEY
        AddHandler su.ExClient.ServerStatusChange,
            Sub(s, state, details)
                If state = ConnectionState.Authenticated Then
                    Call New RSServer().UpdateErrorMessage(r.RemoteServerID, "")
                    SendLocalUsers(su, RemoteServerCmd.SyncLocalUsers, False)
                    SendLocalUsers(su, RemoteServerCmd.RemoteServerDetails, False)
                ElseIf state = ConnectionState.ConnectionFailed Then
                    Call New RSServer().UpdateErrorMessage(r.RemoteServerID, details)
                End If
            End Sub
        RemoteServerConnectionCollection.Add(New RemoteServerConnection With {.ServerID = r.RemoteServerID, .ServerIP = r.ServerIP, .ServerUser = su})
        su.ExClient.Connect()
    End Sub

    ''' <summary>A user shared with partner servers signs in there ("RSU") with the key stored for the share.</summary>
    Public Shared Sub Connect(companyID As Long, serverUserID As Long, serverUserJid As Jid)
        For Each c In RemoteServerConnectionCollection.GetRemoteServerConnections()
            Dim share = New RSUser().GetUsers(c.ServerID).FirstOrDefault(Function(u) u.OMUserID = serverUserID AndAlso u.IsActive)
            If share IsNot Nothing Then Connect(c, share, companyID, serverUserJid)
        Next
    End Sub

    ''' <summary>The partner's users came (as it answers our details request, after it took ours): the signed-in users shared
    ''' with it that have no signed-in session there get one, as at their sign-in (a partner or a share taken while they are
    ''' signed in, or a session that signed in before the partner had their accounts).</summary>
    Private Shared Sub ConnectSignedInUsers(serverID As Long)
        Dim c = RemoteServerConnectionCollection.GetRemoteServerConnection(serverID)
        If c Is Nothing Then Return
        For Each share In New RSUser().GetUsers(serverID).Where(Function(u) u.IsActive AndAlso Not If(RemoteServerConnectionCollection.GetUser(serverID, u.OMUserID)?.isConnected, False) AndAlso PLUGIN_SERVICE_HOST.IsUserOnline(u.OMUserID))
            Connect(c, share, PLUGIN_SERVICE_HOST.GetCompanyID(), PLUGIN_SERVICE_HOST.GetUserJID(share.OMUserID))
        Next
    End Sub

    Private Shared Sub Connect(c As RemoteServerConnection, share As RSUserArgs, companyID As Long, serverUserJid As Jid)
        Dim serverUserID = share.OMUserID
        Disconnect(c.ServerID, serverUserID, False)
        Dim r = New RSServer().GetServer(c.ServerID)
        Dim lu As New LocalUser With {.ServerID = c.ServerID, .ServerUserID = serverUserID, .CID = companyID, .ServerUserJid = serverUserJid,
                                      .RemoteDisplayName = PLUGIN_SERVICE_HOST.GetUserDisplayname(serverUserID)}
        lu.Attach(NewClient(c.ServerIP, "RSU", r))
        lu.ExClient.Username = CStr(serverUserID)
        lu.ExClient.Password = share.AccessKey
        c.Users.Add(serverUserID, lu)
        lu.ExClient.Connect()
    End Sub

    Public Shared Sub Disconnect(serverID As Long, serverUserID As Long, isLogout As Boolean)
        Dim u = RemoteServerConnectionCollection.GetUser(serverID, serverUserID)
        If u Is Nothing Then Return
        RemoteServerConnectionCollection.GetRemoteServerConnection(serverID).Users.Remove(serverUserID)
        u.Close()
    End Sub

    Public Shared Function CreateGroupChatKey(U As LocalUser, remoteServerUserID As Long, fromBare As String) As String
        Return PLUGIN_SERVICE_HOST.CreateGroupChatKey(PLUGIN_ID, $"{U.ServerID}_{remoteServerUserID}_{fromBare}", U.RemoteDisplayName)
    End Function

    ''' <summary>A partner asks for our details: our name and key go back with our shared users; over a new link where ours to
    ''' it is down (it sends them once signed in).</summary>
    Public Shared Sub ProcessRemoteServerDetails(msg As protocol.client.Message)
        Dim r = New RSServer().GetServerByAccessKey(msg.Id)
        If r Is Nothing Then Return
        Dim c = RemoteServerConnectionCollection.GetRemoteServerConnection(r.RemoteServerID)
        If c Is Nothing OrElse Not c.Authenticated Then ConnectRemoteServer(r) Else SendLocalUsers(c.ServerUser, RemoteServerCmd.SyncLocalUsers, msg.HasAttribute("saveonly"))
    End Sub

    ''' <summary>
    ''' The partner's shared users ("id|display name|login name|share key" separated by ";") become its user list here,
    ''' and accounts of this server that their sign-in from the partner (RSU: the id and the share key) finds.
    ''' </summary>
    Public Shared Sub ProcessRSDetailsResponse(serverID As Long, body As String)
        Dim users As New List(Of RemoteUser)
        Dim keys As New List(Of String)
        For Each item In Split(If(body, ""), ";").Where(Function(s) s.Length > 0)
            Dim f = Split(item, "|")
            users.Add(New RemoteUser With {.RemoteServerUserID = Val(f(0)), .DisplayName = f(1), .LoginName = f(2)})
            keys.Add(If(f.Length > 3, f(3), ""))
        Next
        RemoteServerCollection.SetRemoteUsers(serverID, users)
        PLUGIN_SERVICE_HOST.SaveRemoteServerUsers(serverID, users.Select(Function(u) u.RemoteServerUserID).ToArray(), users.Select(Function(u) CStr(u.RemoteServerUserID)).ToArray(),
                                                  users.Select(Function(u) u.DisplayName).ToArray(), keys.ToArray())
        Call New RSServer().UpdateIsNew(serverID, True)
        ConnectSignedInUsers(serverID)
        RaiseRefreshServer()
    End Sub

    Public Shared Sub SendLocalUsers(su As ServerUser, cmd As RemoteServerCmd, saveOnly As Boolean)
        If su Is Nothing Then Return
        Dim msg As New protocol.client.Message With {.Type = MessageType.custom, .Id = ACCESS_KEY, .Body = LocalUsersText(su.ServerID)}
        msg.SetAttribute("cmd", CInt(Commands.CAD.RemoteServerActions))
        msg.SetAttribute("rscmd", CInt(cmd))
        msg.SetAttribute("pluginid", PLUGIN_ID)
        If saveOnly Then msg.SetAttribute("saveonly", 1)
        su.Send(msg)
    End Sub

    Public Shared Sub SendLocalUsersReturn(serverID As Long, cmd As RemoteServerCmd, saveOnly As Boolean)
        Dim c = RemoteServerConnectionCollection.GetRemoteServerConnection(serverID)
        If c IsNot Nothing Then SendLocalUsers(c.ServerUser, cmd, saveOnly)
    End Sub

    Private Shared Function LocalUsersText(serverID As Long) As String
        Return String.Join(";", New RSUser().GetUsers(serverID).Where(Function(u) u.IsActive).Select(
            Function(u) $"{u.OMUserID}|{PLUGIN_SERVICE_HOST.GetUserDisplayname(u.OMUserID)}|{PLUGIN_SERVICE_HOST.GetUserName(u.OMUserID)}|{u.AccessKey}"))
    End Function

    ''' <summary>A client for the partner at "host[:port]".</summary>
    Private Shared Function NewClient(serverIP As String, loginType As String, r As RSServerArgs) As XMPPClient
        Dim ser = serverIP.Split(":"c)
        Return New XMPPClient With {.ServerIPs = serverIP, .ServerIP = ser(0), .ServerPort = If(ser.Length > 1, CInt(ser(1)), DEFAULT_PORT), .LoginType = loginType,
                                    .RemoteIdentificationName = r?.IdentificationName, .RemoteAccessKey = r?.AccessKey}
    End Function
End Class
