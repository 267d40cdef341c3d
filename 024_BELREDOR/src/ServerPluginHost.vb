Imports BELREDOR.Plugin
Imports BELREDOR.ValvaTec.Commands

''' <summary>
''' What the server offers its plug-ins (IPluginHost; written from the calls of the server
''' plug-ins 004, 016, 020 and 028), plus UpdatePluginToAll and RestartWebApiOnly, which 014, 016
''' and 021 call late bound. MainListener hands the one instance to each plug-in's Init, and to the
''' chat and display modules' Init as their IPluginServiceHost (users, plug-in users, group chats, files).
''' </summary>
Public Class ServerPluginHost
    Implements IPluginHost, IPluginServiceHost

    Public Shared ReadOnly Instance As New ServerPluginHost

    ''' <summary>
    ''' The host for the server manager (029), which runs a plug-in's own classes beside the running server: the server's
    ''' database and company, and its address, notification port and the plug-ins' ports as ls.cfg names them (as MainListener.Start).
    ''' </summary>
    Public Shared Sub Open(ls As BELREDOR.CALTANIA.LSDb)
        gLS = ls
        gCOMPANYID = ls.GetFirstCompanyID()
        gLOCALIPADDRESS = ConfigOpt.GetOption("LocalIPAddress", "127.0.0.1")
        LSConfigure.ListenNotificationServerPort = CLng(ConfigOpt.GetOption("ListenNotificationServerPort", "14130"))
        BELREDOR.Plugin.ModCommon.WEB_API_PORT = CLng(ConfigOpt.GetOption("ListenWebAPIServerPort", "14126"))
        BELREDOR.Plugin.ModCommon.WALL_PORT = CLng(ConfigOpt.GetOption("ListenWebServerPort", "14125"))
    End Sub

    Public Event CheckPluginUpdates(pluginVersions As PluginVersionResponse) Implements IPluginHost.CheckPluginUpdates

    Private Shared Function ToUserInfo(users As IEnumerable(Of BELREDOR.CALTANIA.DTO.User)) As UserInfo()
        Return (From u In users Select New UserInfo With {.UserID = u.UserID, .DisplayName = u.DisplayName, .Role = u.Role}).ToArray()
    End Function

    Public Function GetUsers() As UserInfo() Implements IPluginHost.GetUsers
        Return ToUserInfo(gLS.GetUserList(gCOMPANYID))
    End Function

    Public Function GetUsersByRemoteServerID(remoteServerID As Long) As UserInfo() Implements IPluginHost.GetUsersByRemoteServerID, IPluginServiceHost.GetUsersByRemoteServerID
        Return ToUserInfo(gLS.GetUserListByRemoteServerID(remoteServerID))
    End Function

    ''' <summary>The partner's shared users as accounts of the server's company; the signed-in clients read the users again
    ''' (cmd 254 UPDATECLIENT) and drop those no longer shared (DELETEUSER).</summary>
    Public Sub SaveRemoteServerUsers(remoteServerID As Long, remoteUserIDs As Long(), loginNames As String(), displayNames As String(), passwords As String()) Implements IPluginServiceHost.SaveRemoteServerUsers
        Dim before = gLS.GetUserListByRemoteServerID(remoteServerID)
        gLS.SaveRemoteServerUsers(gCOMPANYID, remoteServerID, remoteUserIDs, loginNames, displayNames, passwords)
        CSActions.AssignServerUpdatedDates()
        APICSRouter.Process(ClientProcessType.UpdateClient, gCOMPANYID, "", "")
        For Each u In before.Where(Function(b) Not remoteUserIDs.Contains(b.RemoteUserID.GetValueOrDefault()))
            APICSRouter.Process(ClientProcessType.DeleteUser, gCOMPANYID, String.Format("{0}@ ", u.UserID), "")
        Next
    End Sub

    Public Function GetGroups() As GroupInfo() Implements IPluginHost.GetGroups
        Return (From g In gLS.GetGroupList(gCOMPANYID) Select New GroupInfo With {.GroupID = g.GroupID, .GroupName = g.GroupName}).ToArray()
    End Function

    ''' <summary>A plug-in changed users: the clients read the users again.</summary>
    Public Sub UpdateUsers(users() As UserInfo) Implements IPluginHost.UpdateUsers
        CSActions.AssignServerUpdatedDates()
    End Sub

    Public Function GetCompanyID() As Long Implements IPluginHost.GetCompanyID, IPluginServiceHost.GetCompanyID
        Return gCOMPANYID
    End Function

    Public Function GetServerIP() As String Implements IPluginHost.GetServerIP, IPluginServiceHost.GetServerIP
        Return gLOCALIPADDRESS
    End Function

    Public Function GetServerPublicIP() As String Implements IPluginHost.GetServerPublicIP
        Return ConfigOpt.GetOption("PublicIPAddress", gLOCALIPADDRESS)
    End Function

    ''' <summary>The web port of the plug-ins' Apache bundle (OutputApache.ini).</summary>
    Public Function GetApachePort() As Integer Implements IPluginHost.GetApachePort, IPluginServiceHost.GetApachePort
        Return CInt(Val(New OutputServices().GetApacheSettings()?.WebPort))
    End Function

    Public Function GetNotificationPort() As Integer Implements IPluginHost.GetNotificationPort
        Return CInt(LSConfigure.ListenNotificationServerPort)
    End Function

    Public Function CheckMySQLConnection(serverPort As String, database As String, username As String, password As String) As Boolean Implements IPluginHost.CheckMySQLConnection
        Try
            Dim hostinfos As String() = serverPort.Split(":"c)
            Using con As New MySql.Data.MySqlClient.MySqlConnection(BELREDOR.CALTANIA.LSDb.MySQLServerConnectionString(hostinfos(0), If(hostinfos.Length > 1, hostinfos(1), String.Empty), database, username, password))
                con.Open()
                Return True
            End Using
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("CheckMySQLConnection", ex)
            Return False
        End Try
    End Function

    ''' <summary>Whether the bundle's service (OutputServiceTypes) runs; False where there is no service manager.</summary>
    Public Function CheckOutputServiceRunning(serviceType As String) As Boolean Implements IPluginHost.CheckOutputServiceRunning
        Try
            Using sc As New ServiceProcess.ServiceController(serviceType)
                Return sc.Status = ServiceProcess.ServiceControllerStatus.Running
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Starts a plug-in's module again (or closes it when it is disabled) and tells the users.</summary>
    Public Sub ReConnect(pluginID As String, Optional isEnable As Boolean = True) Implements IPluginHost.ReConnect
        Dim m = PluginAction.GetModule(pluginID)
        If Not isEnable Then
            PluginAction.RemoveModule(pluginID)
        ElseIf m IsNot Nothing Then
            m.Close()
            m.Init(Me, pluginID)
            m.AddHandlers()
        End If
        Dim chat As IChatModule = Nothing
        If PluginAction.ChatModules.TryGetValue(pluginID, chat) Then chat.Reset()
        UpdatePluginToAll(pluginID)
    End Sub

    Public Sub ReConnectRemoteServer(pluginID As String, remoteServerID As Long, newAccessKey As String, oldAccessKey As String, isOwner As Boolean) Implements IPluginHost.ReConnectRemoteServer
        If Not String.IsNullOrEmpty(oldAccessKey) AndAlso oldAccessKey <> newAccessKey Then RSCollection.Remove(oldAccessKey)
        PluginAction.ReconnectRemoteServer(pluginID, CStr(remoteServerID), newAccessKey, isOwner)
        UpdatePluginToAll(pluginID)
    End Sub

    Public Sub SendRemoteServerDetails(pluginID As String, remoteServerID As Long, isOwner As Boolean) Implements IPluginHost.SendRemoteServerDetails
        PluginAction.SendInternalMessage(pluginID, PluginAction.RemoteServerCommand(pluginID, RemoteServerCmd.GetLocalUsers, CStr(remoteServerID), String.Empty, isOwner))
        UpdatePluginToAll(pluginID)
    End Sub

    Public Sub RefreshRemoteServerDetails(pluginID As String, accessKey As String, isOwner As Boolean) Implements IPluginHost.RefreshRemoteServerDetails
        PluginAction.SendInternalMessage(pluginID, PluginAction.RemoteServerCommand(pluginID, RemoteServerCmd.RefreshRemoteServerDetails, accessKey, accessKey, isOwner))
        UpdatePluginToAll(pluginID)
    End Sub

    Public Sub DeleteRemoteServer(pluginID As String, remoteServerID As Long, accessKey As String) Implements IPluginHost.DeleteRemoteServer
        RSCollection.Remove(accessKey)
        PluginAction.SendInternalMessage(pluginID, PluginAction.RemoteServerCommand(pluginID, RemoteServerCmd.RemoveRemoteServer, CStr(remoteServerID), accessKey, False))
        UpdatePluginToAll(pluginID)
    End Sub

    ''' <summary>A plug-in reports a newer version of itself: the administrators are told (command 77).</summary>
    Public Sub RaiseNewVersionAvailable(version As PluginDetailsResponse) Implements IPluginHost.RaiseNewVersionAvailable
        If version Is Nothing Then Exit Sub
        ASActions.SendToCS(XmppPack(MESSAGE_TYPE.NOTIFICATION, CType(77, CAD), String.Format("A^A new version of the plug-in {0} is available.", version.PluginName)))
    End Sub

    ''' <summary>Reads the online plug-in versions and asks every plug-in (CheckPluginUpdates) whether it is behind.</summary>
    Public Sub RaiseNewVersionNotification() Implements IPluginHost.RaiseNewVersionNotification
        Dim company = gLS.GetCompany(gCOMPANYID)
        If company Is Nothing Then Exit Sub
        Dim versions = OnlinePluginVersion.GetPluginVersions(company.CompanyName, company.LinkserverRegistrationID)
        If versions IsNot Nothing Then RaiseEvent CheckPluginUpdates(versions)
    End Sub

    ''' <summary>
    ''' After a plug-in is enabled, disabled or set up: a new plug-in process date makes every client's
    ''' next plug-in request (command 87, CSActions.SendPluginDetails) return the list again.
    ''' </summary>
    Public Sub UpdatePluginToAll(pluginID As String)
        Try
            gLS.SaveSettings(gCOMPANYID, String.Empty, ToStandardDateString(Now), "PluginProcessDate", String.Empty)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("UpdatePluginToAll", ex)
        End Try
    End Sub

#Region "IPluginServiceHost: users"
    Private Shared Function ToUserInfo(u As BELREDOR.CALTANIA.DTO.User) As UserInfo
        If u Is Nothing Then Return Nothing
        Return ToUserInfo({u})(0)
    End Function

    Public Function IsUserOnline(serverUserID As Long) As Boolean Implements IPluginServiceHost.IsUserOnline
        Dim u = TryCast(LSUserCollection.GetUserByID(serverUserID), MultiUser)
        Return u IsNot Nothing AndAlso u.GetConnectionCount() > 0
    End Function

    ''' <summary>The signed-in user's presence show as the plug-ins' status; a user not signed in reads as Disable.</summary>
    Public Function GetUserStatus(serverUserID As Long) As ServerUserStatusType Implements IPluginServiceHost.GetUserStatus
        If Not IsUserOnline(serverUserID) Then Return ServerUserStatusType.Disable
        Select Case CType(LSUserCollection.GetUserByID(serverUserID), MultiUser).UserStatus
            Case ShowType.away : Return ServerUserStatusType.SteppedOut
            Case ShowType.xa : Return ServerUserStatusType.IDLE
            Case ShowType.dnd : Return ServerUserStatusType.Busy
            Case Else : Return ServerUserStatusType.Online
        End Select
    End Function

    Public Function GetUser(username As String) As UserInfo Implements IPluginServiceHost.GetUser
        Return ToUserInfo(gLS.GetUser(username))
    End Function

    Public Function GetUserByID(userID As Long) As UserInfo Implements IPluginServiceHost.GetUserByID
        Return ToUserInfo(gLS.GetUser(userID))
    End Function

    Public Function GetUserID(username As String) As Long Implements IPluginServiceHost.GetUserID
        Return gLS.GetUserID(username)
    End Function

    Public Function GetUserJID(userID As Long) As Jid Implements IPluginServiceHost.GetUserJID
        Return CreateJID(FormatUserKey(gASKEY, userID))
    End Function

    Public Function GetUserJIDByDisplayName(name As String) As Jid Implements IPluginServiceHost.GetUserJIDByDisplayName
        Dim id As Long = gLS.GetUserIDByDisplayName(name)
        Return If(id > 0, GetUserJID(id), Nothing)
    End Function

    Public Function GetUserName(userID As Long) As String Implements IPluginServiceHost.GetUserName
        Return gLS.GetUserName(userID)
    End Function

    Public Function GetUserDisplayname(serverUserID As Long) As String Implements IPluginServiceHost.GetUserDisplayname
        Dim u = gLS.GetUser(serverUserID)
        Return If(u Is Nothing, String.Empty, u.DisplayName)
    End Function

    Public Function GetUsers(userIDs() As String) As UserInfo() Implements IPluginServiceHost.GetUsers
        Return ToUserInfo(gLS.GetUserList(userIDs))
    End Function

    Public Function CheckRemoteServerExists(accessKey As String) As Boolean Implements IPluginServiceHost.CheckRemoteServerExists
        Return RSCollection.CheckRemoteServerExists(accessKey)
    End Function
#End Region

#Region "IPluginServiceHost: sending"
    Public Sub SendElementToUser(pluginID As String, toJid As Jid, ele As Element) Implements IPluginServiceHost.SendElementToUser
        CSConnection.SendtoSingleUser(toJid, ele)
    End Sub

    Public Sub SendMessageToUser(pluginID As String, userID As Long, message As client.Message) Implements IPluginServiceHost.SendMessageToUser
        SendCustomMessage(pluginID, userID, message)
    End Sub

    Public Sub SendCustomMessage(pluginID As String, userID As Long, ele As Element) Implements IPluginServiceHost.SendCustomMessage
        SendElementToUser(pluginID, GetUserJID(userID), ele)
    End Sub

    ''' <summary>A notice from the plug-in to a user (a headline from the sender's name).</summary>
    Public Sub SendAnnouncement(pluginID As String, fromname As String, serverUserID As Long, message As String) Implements IPluginServiceHost.SendAnnouncement
        Dim m As New client.Message(GetUserJID(serverUserID), MessageType.headline, message)
        m.SetAttribute("dname", fromname)
        SendElementToUser(pluginID, m.To, m)
    End Sub

    Public Sub SendFile(userJid As String, path As String, fname As String, flength As Long, companyID As String) Implements IPluginServiceHost.SendFile
        ' As for the server's own files to a user (calendar, notes, logs): from and to the user.
        SendFile(companyID, 0, CreateJID(userJid), CreateJID(userJid), path, fname, flength, String.Empty)
    End Sub

    ''' <summary>The server offers a file it holds to a user or room (SSActions.SendSiIq), as for its own files.</summary>
    Public Sub SendFile(companyID As String, serverID As Long, fromJid As Jid, toJid As Jid, path As String, fname As String, flength As Long, sessionID As String, Optional orgHash As String = "", Optional isChatRoom As Boolean = False, Optional chatroomKey As String = "", Optional deleteFileAfterSent As Boolean = False, Optional isSilent As Boolean = False, Optional pluginID As String = "", Optional mail As String = "", Optional messageID As String = "", Optional customFolder As String = "", Optional isDownloadFile As Boolean = False, Optional isRetryFile As Boolean = False, Optional isRSSingleChat As Boolean = False, Optional isOfflineFile As Boolean = False, Optional remoteServerID As Long = 0, Optional fileDescription As String = "", Optional isDownloadRoomProfile As Boolean = False, Optional isDownloadCalendarFile As Boolean = False, Optional isDriveFile As Boolean = False, Optional driveVersionKey As String = "", Optional driveFromKey As String = "", Optional driveCreatedBy As Long = 0, Optional driveCreatedByName As String = "", Optional driveCreatedByUserName As String = "", Optional isDriveTrashFile As Boolean = False, Optional isDriveVersionFile As Boolean = False, Optional createdTime As String = "") Implements IPluginServiceHost.SendFile
        If flength = 0 AndAlso IO.File.Exists(path) Then flength = New IO.FileInfo(path).Length
        SSActions.SendSiIq(LSUserCollection.GetUser(toJid.Bare), New OfflineFileSIInfo With {.FromJid = fromJid, .ToJid = toJid, .FullPath = path, .Filename = fname, .FileLength = flength,
            .CompanyID = CInt(Val(companyID)), .SessionID = sessionID, .OrginalHash = orgHash, .ChatRoom = isChatRoom, .ChatroomKey = chatroomKey, .IsDeleteFileAfterSent = deleteFileAfterSent,
            .SilentMode = isSilent, .PluginID = pluginID, .Mail = mail, .MessageID = messageID, .CustomFolder = customFolder, .IsDownloadFile = isDownloadFile, .IsRetryFile = isRetryFile,
            .IsRSSingleChat = isRSSingleChat, .IsOfflineFile = isOfflineFile, .RemoteServerID = remoteServerID, .IsRemoteServerFile = remoteServerID > 0, .FileDescription = fileDescription,
            .IsDownloadRoomProfile = isDownloadRoomProfile, .IsDownloadCalendarFile = isDownloadCalendarFile, .IsDriveFile = isDriveFile, .DriveVersionKey = driveVersionKey,
            .DriveFromKey = driveFromKey, .DriveCreatedBy = driveCreatedBy, .DriveCreatedByName = driveCreatedByName, .DriveCreatedByUserName = driveCreatedByUserName,
            .IsDriveTrashFile = isDriveTrashFile, .IsDriveVersionFile = isDriveVersionFile, .CreatedTime = createdTime})
    End Sub

    ''' <summary>The users get a screenshot request (ClientScreenshot) from the plug-in.</summary>
    Public Sub ScreenshotFromClient(pluginID As String, users As Long()) Implements IPluginServiceHost.ScreenshotFromClient
        For Each id In users
            Dim m As New client.Message With {.To = GetUserJID(id), .Type = MessageType.chat}
            m.SetAttribute("cmd", CInt(CAD.ClientScreenshot))
            m.SetAttribute("pluginid", pluginID)
            ClientScreenshot.ProcessClientScreenshot(m)
        Next
    End Sub
#End Region

#Region "IPluginServiceHost: plug-in users"
    ''' <summary>The plug-in users by the plug-in's own key for them (a visitor's chat key, a partner server's user).</summary>
    Private Shared ReadOnly _pluginUsers As New Concurrent.ConcurrentDictionary(Of String, PluginUser)

    ''' <summary>
    ''' A user a plug-in speaks for: signed in here at once, with an in-process connection whose packets
    ''' go to the plug-in (PluginMessageGrabber). A chat key (room/nick) is the user's own address;
    ''' any other key gets a new temporary user key of this server. The same key gives the same user.
    ''' </summary>
    Public Function CreateAndAddPluginUser(pluginID As String, key As String, serverID As Long, serverUserID As Long, Optional displayName As String = "", Optional userName As String = "") As Jid Implements IPluginServiceHost.CreateAndAddPluginUser
        Dim u = _pluginUsers.GetOrAdd(key, Function(k)
                                               Dim pu = If(k.Contains("conference."), New PluginUser(k), New PluginUser())
                                               pu.PluginID = pluginID
                                               pu.ServerUserID = serverUserID
                                               pu.RemoteServerID = serverID
                                               pu.C_Id = CInt(gCOMPANYID)
                                               pu.Display_Name = If(String.IsNullOrEmpty(displayName), pu.Jid.Resource, displayName)
                                               pu.UserName = userName
                                               ' Its connection is kept under its session id (MUser.UserConnections), so the id must be set.
                                               Dim c As New PluginXmppConnection()
                                               c.SessionId = c.CreateSessionId()
                                               pu.setConnection(c)
                                               LSUserCollection.Add(pu.Jid.Bare, pu)
                                               Return pu
                                           End Function)
        Return u.Jid
    End Function

    Public Sub RemovePluginUser(pluginID As String, key As String) Implements IPluginServiceHost.RemovePluginUser
        Dim u As PluginUser = Nothing
        If _pluginUsers.TryRemove(key, u) Then LSUserCollection.Remove(u.Jid.Bare)
    End Sub

    Public Sub RemoveAllPluginUsers(remoteServerID As Long) Implements IPluginServiceHost.RemoveAllPluginUsers
        For Each p In _pluginUsers.Where(Function(kv) kv.Value.RemoteServerID = remoteServerID).ToArray()
            RemovePluginUser(p.Value.PluginID, p.Key)
        Next
    End Sub

    Private Shared Function PluginUserJid(key As String) As Jid
        Dim u As PluginUser = Nothing
        Return If(_pluginUsers.TryGetValue(key, u), u.Jid, CreateJID(key))
    End Function
#End Region

#Region "IPluginServiceHost: group chats"
    ''' <summary>A new room of this server's conference service.</summary>
    Public Function CreateGroupChatKey(pluginID As String) As String Implements IPluginServiceHost.CreateGroupChatKey
        ' A room of this server is named "<server key>_<id>" (MessageHandler keeps only those, GroupServerKey).
        Return String.Format("{0}_{1}@{2}", gASKEY, LSActions.GetUniqueAlphaNumericID(), ServiceDiscoItems.Conference)
    End Function

    ''' <summary>A new room with the plug-in user's nick in it (room/nick).</summary>
    Public Function CreateGroupChatKey(pluginID As String, displayName As String) As String Implements IPluginServiceHost.CreateGroupChatKey
        Return CreateGroupChatKey(pluginID) & "/" & displayName
    End Function

    ''' <summary>The room of a chat session, with the plug-in user's nick (room/nick).</summary>
    Public Function CreateGroupChatKey(pluginID As String, chatSessionID As String, displayName As String) As String Implements IPluginServiceHost.CreateGroupChatKey
        Return String.Format("{0}_{1}@{2}/{3}", gASKEY, chatSessionID, ServiceDiscoItems.Conference, displayName)
    End Function

    Public Sub CreateGroupChat(pluginID As String, groupChatKey As String, serverID As Long, serverUserID As Long, title As String, subject As String, icon As Image, Optional isRSSingleChat As Boolean = False, Optional serverIP As String = "", Optional userName As String = "") Implements IPluginServiceHost.CreateGroupChat
        CreateGroupChat(pluginID, groupChatKey, serverID, serverUserID, title, subject, icon, String.Empty, isRSSingleChat, serverIP, userName)
    End Sub

    ''' <summary>
    ''' The plug-in user (groupChatKey: room/nick) opens the room as its owner with the plug-in's title,
    ''' subject and icon; the server user joins it and hears the message, if one is given.
    ''' </summary>
    Public Sub CreateGroupChat(pluginID As String, groupChatKey As String, serverID As Long, serverUserID As Long, title As String, subject As String, icon As Image, message As String, Optional isRSSingleChat As Boolean = False, Optional serverIP As String = "", Optional userName As String = "") Implements IPluginServiceHost.CreateGroupChat
        Dim owner = CreateAndAddPluginUser(pluginID, groupChatKey, serverID, serverUserID, userName:=userName)
        MUCCollection.Add(gCOMPANYID, New Presence With {.To = CreateJID(groupChatKey)}, owner, pluginID, title, subject, icon, isRSSingleChat:=isRSSingleChat, remoteServerID:=serverID, userName:=userName)
        AddUserInGroupChat(pluginID, groupChatKey, serverID, serverUserID)
        If Not String.IsNullOrEmpty(message) Then SendGroupChatMessage(pluginID, groupChatKey, serverID, serverUserID, New client.Message(Nothing, MessageType.groupchat, message))
    End Sub

    ''' <summary>The plug-in user's message goes to every occupant of its room.</summary>
    Public Sub SendGroupChatMessage(pluginID As String, groupChatKey As String, serverID As Long, serverUserID As Long, message As client.Message) Implements IPluginServiceHost.SendGroupChatMessage
        message.To = CreateJID(groupChatKey.ToBareKey())
        MUC.SendMessageToOccupants(PluginUserJid(groupChatKey), message)
    End Sub

    ''' <summary>Every occupant leaves the room, which closes; the plug-in user goes.</summary>
    Public Sub CloseGroupChat(pluginID As String, groupChatKey As String, serverID As Long, Optional rsDest As String = "") Implements IPluginServiceHost.CloseGroupChat
        LeaveRoom(groupChatKey, Function(m) True)
        MUCCollection.Remove(groupChatKey.ToBareKey())
        RemovePluginUser(pluginID, groupChatKey)
    End Sub

    Private Shared Sub LeaveRoom(groupChatKey As String, who As Func(Of MUCUser, Boolean))
        Dim gc = MUCCollection.GetGroupChat(groupChatKey.ToBareKey())
        If gc Is Nothing Then Return
        For Each m In gc.UserList.Where(who).ToArray()
            MUC.SendExitMessageToOccupants(m.UserJid, New Presence With {.To = m.UserPresence.To, .Type = PresenceType.unavailable})
        Next
    End Sub

    Public Sub RemoveGroupChatUsersExceptMe(pluginID As String, groupChatKey As String, serverUserJid As Jid) Implements IPluginServiceHost.RemoveGroupChatUsersExceptMe
        Dim keep As String = PluginUserJid(groupChatKey).Bare
        LeaveRoom(groupChatKey, Function(m) m.UserKey <> serverUserJid.Bare AndAlso m.UserKey <> keep)
    End Sub

    Public Sub SetSubject(pluginID As String, groupChatKey As String, serverUserID As Long, subject As String) Implements IPluginServiceHost.SetSubject
        Dim gc = MUCCollection.GetGroupChat(groupChatKey.ToBareKey())
        If gc Is Nothing Then Return
        gc.Subject = subject
        SendGroupChatMessage(pluginID, groupChatKey, 0, serverUserID, New client.Message With {.Type = MessageType.groupchat, .Subject = subject})
    End Sub

    Public Function CheckGroupChatExists(pluginID As String, groupChatKey As String) As Boolean Implements IPluginServiceHost.CheckGroupChatExists
        Return MUCCollection.CheckGroupChatExists(groupChatKey.ToBareKey())
    End Function

    Public Function CheckUserExistsInGroupChat(pluginID As String, groupChatKey As String, displayName As String, Optional userName As String = "") As Boolean Implements IPluginServiceHost.CheckUserExistsInGroupChat
        Return MUCCollection.CheckUserExists(groupChatKey.ToBareKey(), displayName, userName)
    End Function

    ''' <summary>A server user (newUserServerUserID, else serverUserID) enters the room under its display name.</summary>
    Public Sub AddUserInGroupChat(pluginID As String, groupChatKey As String, serverID As Long, serverUserID As Long, Optional newUserServerUserID As Long = 0, Optional rsDest As String = "", Optional userName As String = "") Implements IPluginServiceHost.AddUserInGroupChat
        Dim id As Long = If(newUserServerUserID > 0, newUserServerUserID, serverUserID)
        Dim pre As New Presence With {.To = CreateJID(groupChatKey.ToBareKey(), GetUserDisplayname(id))}
        pre.AddChild(New Element("x") With {.Namespace = "http://jabber.org/protocol/muc"})
        MUC.EnterRoom(GetUserJID(id), pre)
    End Sub

    Public Sub InviteServerUserInGroupChat(pluginID As String, groupChatKey As String, serverID As Long, serverUserID As Long, inviteeServerUserID As Long) Implements IPluginServiceHost.InviteServerUserInGroupChat
        AddUserInGroupChat(pluginID, groupChatKey, serverID, serverUserID, inviteeServerUserID)
    End Sub

    ''' <summary>The IDs of the room's server users, joined by ";".</summary>
    Public Function GetGroupChatRootUsers(pluginID As String, groupChatKey As String, serverID As Long, rsDest As String) As String Implements IPluginServiceHost.GetGroupChatRootUsers
        Return MUC.GetAllOccupants(PluginUserJid(groupChatKey), groupChatKey.ToBareKey())
    End Function

    ''' <summary>The occupant of that display name leaves every room of the plug-in.</summary>
    Public Sub ExitInAllGroupChats(pluginID As String, serverID As Long, displayName As String) Implements IPluginServiceHost.ExitInAllGroupChats
        For Each gc In If(MUCCollection.GetGroupChats(), {}).Where(Function(g) g.PluginID = pluginID)
            LeaveRoom(gc.Key, Function(m) m.DisplayName = displayName)
        Next
    End Sub

    Public Function IsRSSingleChatByGroupChatKey(groupChatKey As String) As Boolean Implements IPluginServiceHost.IsRSSingleChatByGroupChatKey
        Return MUC.IsRSSingleChatByKey(groupChatKey.ToBareKey())
    End Function

    ''' <summary>The user hears the presence of each occupant of the room.</summary>
    Public Sub RequestGroupChatUsers(uJid As Jid, gJId As Jid) Implements IPluginServiceHost.RequestGroupChatUsers
        Dim gc = MUCCollection.GetGroupChat(gJId.Bare)
        If gc Is Nothing Then Return
        For Each m In gc.GetUsers()
            SendElementToUser(String.Empty, uJid, New Presence With {.From = m.UserPresence.To, .To = uJid})
        Next
    End Sub
#End Region

#Region "IPluginServiceHost: files"
    Public Sub SaveOfflineFileInfo(companyID As Long, toKey As String, oFileInfo As OfflineFileInfo) Implements IPluginServiceHost.SaveOfflineFileInfo
        SSActions.SaveOfflineFileInfo(companyID, toKey, oFileInfo)
    End Sub

    ''' <summary>Where the company keeps the files its users send (its file log).</summary>
    Public Function GetOnlinePath(companyID As Long, userID As String) As String Implements IPluginServiceHost.GetOnlinePath
        Return IO.Path.Combine(CompanyLogCollection.GetCompanyFileLog(companyID), userID)
    End Function

    Public Function GetOfflinePath() As String Implements IPluginServiceHost.GetOfflinePath
        Return gOFFLINEPATH
    End Function

    Public Function GetTempPath() As String Implements IPluginServiceHost.GetTempPath
        Return gTEMPPATH
    End Function

    Public Function IsSaveFile(companyID As Long) As Object Implements IPluginServiceHost.IsSaveFile
        Return CompanyLogCollection.IsSaveFile(companyID)
    End Function

    Public Sub DeleteFileInfo(fullPath As String) Implements IPluginServiceHost.DeleteFileInfo
        If IO.File.Exists(fullPath) Then IO.File.Delete(fullPath)
    End Sub

    ''' <summary>The users' profile pictures zipped for sending (UserProfileHelper).</summary>
    Public Function MakeUserProfilePathForSend(users As String) As Object Implements IPluginServiceHost.MakeUserProfilePathForSend
        Return UserProfileHelper.MakeZipFile(gCOMPANYID, String.Empty, users)
    End Function
#End Region

    Public Sub RestartWebApiOnly()
        MainListener.RestartWebApiOnly()
    End Sub
End Class
