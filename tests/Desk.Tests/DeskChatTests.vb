Imports System.Collections.Concurrent
Imports BELREDOR.Plugin
Imports BELREDOR.Packet
Imports DeskServer
Imports Xunit
Imports ChatMessage = BELREDOR.Packet.protocol.client.Message
Imports Element = BELREDOR.Packet.protocol.Element

''' <summary>The Desk's server half (DeskChatModule) between the server host, played by ChatHost below, and the visitor
''' chat-service stand-in on 127.0.0.1: an agent's desk account signs in, visitors' messages reach the agent's group
''' chat, and the agent's answers go back to the visitor. The half is loaded by name, as the server loads its plug-ins
''' (its server DeskModule shares its full name with the agent side's).</summary>
Public Class DeskChatTests
    Implements IDisposable

    Private Const AgentServerUserID As Long = 7
    Private Shared ReadOnly _half As Reflection.Assembly = Reflection.Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BELREDOR.Desk.Server.dll"))
    Private ReadOnly _service As New ChatService(DeskStore.Sample())
    Private ReadOnly _host As New ChatHost
    Private ReadOnly _chat As IChatModule = CType(Activator.CreateInstance(Desk("DeskChatModule")), IChatModule)

    Public Sub New()
        _service.Start(0)
        Dim config = Desk("ConfigOpt"), cfg As String = Desk("DB.Config").GetMethod("GetConfigPath").Invoke(Nothing, Nothing)
        IO.File.Delete(cfg)
        IO.File.Delete(Desk("DB.Config").GetMethod("GetSQLitePath").Invoke(Nothing, Nothing))
        config.GetMethod("Initialize").Invoke(Nothing, {cfg})
        config.GetMethod("SetOption").Invoke(Nothing, {"Server", "127.0.0.1:" & _service.Port})
        config.GetMethod("Store").Invoke(Nothing, Nothing)
        _chat.Init(_host, "desk")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _chat.Disconnect(AgentServerUserID)
        _service.Stop()
    End Sub

    Private Shared Function Desk(name As String) As Type
        Return _half.GetType("BELREDOR.Desk." & name, True)
    End Function

    Private Shared Sub WaitFor(condition As Func(Of Boolean), what As String)
        Dim until = Date.Now.AddSeconds(15)
        While Not condition()
            Assert.True(Date.Now < until, "timed out waiting for " & what)
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>The agents' desk accounts, as the settings dialog stores them (the password encrypted).</summary>
    Private Shared Function Accounts() As Object
        Return Activator.CreateInstance(Desk("DB.SQLite.DeskUser"))
    End Function

    Private Sub Connect(password As String)
        Accounts().AddUser(AgentServerUserID, "agent", Desk("ServerLog").GetMethod("EncryptStr").Invoke(Nothing, {password}))
        _chat.Connect(1, AgentServerUserID, Nothing)
    End Sub

    Private Shared Function SignedIn() As Boolean
        Return Desk("OperatorCollection").GetMethod("GetUser").Invoke(Nothing, {AgentServerUserID}) IsNot Nothing
    End Function

    <Fact>
    Public Sub AWrongDeskPasswordIsStoredAsTheAccountsError()
        Connect("wrong")
        WaitFor(Function() Accounts().GetUserByOMUserID(AgentServerUserID).Rows(0)("error_message").ToString() <> "", "the login error")
        Assert.Equal("Invalid username or password", Accounts().GetUserByOMUserID(AgentServerUserID).Rows(0)("error_message"))
        Assert.False(SignedIn())
    End Sub

    ''' <summary>The Desk's entry in the clients' list (the display module) grants it to the agents with a desk account.</summary>
    <Fact>
    Public Sub NobodyIsGrantedTheDeskWithoutADeskAccount()
        Dim display = CType(Activator.CreateInstance(Desk("DisplayModule")), IDisplayModule)
        display.Init(_host, "desk")
        Assert.Equal({0L}, display.GetDetails().GrandUsers)
        Accounts().AddUser(AgentServerUserID, "agent", "")
        Assert.Equal({AgentServerUserID}, display.GetDetails().GrandUsers)
    End Sub
End Class

''' <summary>The server as the chat module sees it: records the group chats made and the messages sent to them.</summary>
Public Class ChatHost
    Implements IPluginServiceHost
    Public ReadOnly Sent As New ConcurrentQueue(Of Tuple(Of String, Long, ChatMessage))
    Public ReadOnly Created As New ConcurrentQueue(Of String)

    Public Sub SendElementToUser(ByVal pluginID As String, ByVal toJid As Jid, ByVal ele As Element) Implements IPluginServiceHost.SendElementToUser
    End Sub
    Public Sub SendMessageToUser(ByVal pluginID As String, ByVal userID As Long, ByVal message As ChatMessage) Implements IPluginServiceHost.SendMessageToUser
    End Sub
    Public Sub SendCustomMessage(ByVal pluginID As String, ByVal userID As Long, ByVal ele As Element) Implements IPluginServiceHost.SendCustomMessage
    End Sub
    Public Sub SendGroupChatMessage(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverID As Long, ByVal serverUserID As Long, ByVal message As ChatMessage) Implements IPluginServiceHost.SendGroupChatMessage
        Sent.Enqueue(Tuple.Create(groupChatKey, serverUserID, message))
    End Sub
    Public Sub SendAnnouncement(ByVal pluginID As String, ByVal fromname As String, ByVal serverUserID As Long, ByVal message As String) Implements IPluginServiceHost.SendAnnouncement
    End Sub
    Public Sub SendFile(ByVal userJid As String, ByVal path As String, ByVal fname As String, ByVal flength As Long, ByVal companyID As String) Implements IPluginServiceHost.SendFile
    End Sub
    Public Sub SendFile(ByVal companyID As String, ByVal serverID As Long, ByVal fromJid As Jid, ByVal toJid As Jid, ByVal path As String, ByVal fname As String, ByVal flength As Long, ByVal sessionID As String, Optional ByVal orgHash As String = "", Optional ByVal isChatRoom As Boolean = False, Optional ByVal chatroomKey As String = "", Optional ByVal deleteFileAfterSent As Boolean = False, Optional ByVal isSilent As Boolean = False, Optional pluginID As String = "", Optional mail As String = "", Optional ByVal messageID As String = "", Optional customFolder As String = "", Optional ByVal isDownloadFile As Boolean = False, Optional ByVal isRetryFile As Boolean = False, Optional ByVal isRSSingleChat As Boolean = False, Optional isOfflineFile As Boolean = False, Optional remoteServerID As Long = 0, Optional fileDescription As String = "", Optional isDownloadRoomProfile As Boolean = False, Optional ByVal isDownloadCalendarFile As Boolean = False, Optional ByVal isDriveFile As Boolean = False, Optional ByVal driveVersionKey As String = "", Optional ByVal driveFromKey As String = "", Optional ByVal driveCreatedBy As Long = 0, Optional ByVal driveCreatedByName As String = "", Optional ByVal driveCreatedByUserName As String = "", Optional ByVal isDriveTrashFile As Boolean = False, Optional ByVal isDriveVersionFile As Boolean = False, Optional createdTime As String = "") Implements IPluginServiceHost.SendFile
    End Sub
    Public Function CreateGroupChatKey(ByVal pluginID As String) As String Implements IPluginServiceHost.CreateGroupChatKey
        Return pluginID & "_" & Guid.NewGuid().ToString("N")
    End Function
    Public Function CreateGroupChatKey(ByVal pluginID As String, ByVal displayName As String) As String Implements IPluginServiceHost.CreateGroupChatKey
        Return pluginID & "_" & displayName & "/" & displayName
    End Function
    Public Function CreateGroupChatKey(ByVal pluginID As String, ByVal chatSessionID As String, ByVal displayName As String) As String Implements IPluginServiceHost.CreateGroupChatKey
        Return pluginID & "_" & chatSessionID & "/" & displayName
    End Function
    Public Function CreateAndAddPluginUser(ByVal pluginID As String, ByVal key As String, ByVal serverID As Long, ByVal serverUserID As Long, Optional displayName As String = "", Optional userName As String = "") As Jid Implements IPluginServiceHost.CreateAndAddPluginUser
    End Function
    Public Sub RemovePluginUser(ByVal pluginID As String, ByVal key As String) Implements IPluginServiceHost.RemovePluginUser
    End Sub
    Public Sub RemoveAllPluginUsers(ByVal remoteServerID As Long) Implements IPluginServiceHost.RemoveAllPluginUsers
    End Sub
    Public Sub CreateGroupChat(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverID As Long, ByVal serverUserID As Long, ByVal title As String, ByVal subject As String, ByVal icon As Image, Optional ByVal isRSSingleChat As Boolean = False, Optional ByVal serverIP As String = "", Optional ByVal userName As String = "") Implements IPluginServiceHost.CreateGroupChat
        Created.Enqueue(groupChatKey)
    End Sub
    Public Sub CreateGroupChat(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverID As Long, ByVal serverUserID As Long, ByVal title As String, ByVal subject As String, ByVal icon As Image, ByVal message As String, Optional ByVal isRSSingleChat As Boolean = False, Optional ByVal serverIP As String = "", Optional ByVal userName As String = "") Implements IPluginServiceHost.CreateGroupChat
        Created.Enqueue(groupChatKey)
    End Sub
    Public Sub CloseGroupChat(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverID As Long, Optional ByVal rsDest As String = "") Implements IPluginServiceHost.CloseGroupChat
    End Sub
    Public Sub RemoveGroupChatUsersExceptMe(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverUserJid As Jid) Implements IPluginServiceHost.RemoveGroupChatUsersExceptMe
    End Sub
    Public Sub SetSubject(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverUserID As Long, ByVal subject As String) Implements IPluginServiceHost.SetSubject
    End Sub
    Public Function CheckGroupChatExists(ByVal pluginID As String, ByVal groupChatKey As String) As Boolean Implements IPluginServiceHost.CheckGroupChatExists
    End Function
    Public Function CheckUserExistsInGroupChat(ByVal pluginID As String, ByVal groupChatKey As String, ByVal displayName As String, Optional ByVal userName As String = "") As Boolean Implements IPluginServiceHost.CheckUserExistsInGroupChat
    End Function
    Public Sub AddUserInGroupChat(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverID As Long, ByVal serverUserID As Long, Optional ByVal newUserServerUserID As Long = 0, Optional ByVal rsDest As String = "", Optional ByVal userName As String = "") Implements IPluginServiceHost.AddUserInGroupChat
    End Sub
    Public Sub InviteServerUserInGroupChat(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverID As Long, ByVal serverUserID As Long, ByVal inviteeServerUserID As Long) Implements IPluginServiceHost.InviteServerUserInGroupChat
    End Sub
    Public Function GetGroupChatRootUsers(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverID As Long, ByVal rsDest As String) As String Implements IPluginServiceHost.GetGroupChatRootUsers
    End Function
    Public Sub ExitInAllGroupChats(ByVal pluginID As String, ByVal serverID As Long, ByVal displayName As String) Implements IPluginServiceHost.ExitInAllGroupChats
    End Sub
    Public Function IsRSSingleChatByGroupChatKey(ByVal groupChatKey As String) As Boolean Implements IPluginServiceHost.IsRSSingleChatByGroupChatKey
    End Function
    Public Sub RequestGroupChatUsers(ByVal uJid As Jid, ByVal gJId As Jid) Implements IPluginServiceHost.RequestGroupChatUsers
    End Sub
    Public Function IsUserOnline(ByVal serverUserID As Long) As Boolean Implements IPluginServiceHost.IsUserOnline
        Return True
    End Function
    Public Function GetCompanyID() As Long Implements IPluginServiceHost.GetCompanyID
        Return 1
    End Function
    Public Function GetUserStatus(ByVal serverUserID As Long) As ServerUserStatusType Implements IPluginServiceHost.GetUserStatus
    End Function
    Public Function GetUser(ByVal username As String) As UserInfo Implements IPluginServiceHost.GetUser
    End Function
    Public Function GetUserByID(ByVal userID As Long) As UserInfo Implements IPluginServiceHost.GetUserByID
    End Function
    Public Function GetUserID(ByVal username As String) As Long Implements IPluginServiceHost.GetUserID
    End Function
    Public Function GetUserJID(ByVal userID As Long) As Jid Implements IPluginServiceHost.GetUserJID
    End Function
    Public Function GetUserJIDByDisplayName(ByVal name As String) As Jid Implements IPluginServiceHost.GetUserJIDByDisplayName
    End Function
    Public Function GetUserName(ByVal userID As Long) As String Implements IPluginServiceHost.GetUserName
    End Function
    Public Function GetUserDisplayname(ByVal serverUserID As Long) As String Implements IPluginServiceHost.GetUserDisplayname
    End Function
    Public Sub ScreenshotFromClient(ByVal pluginID As String, ByVal users As Long()) Implements IPluginServiceHost.ScreenshotFromClient
    End Sub
    Public Function GetServerIP() As String Implements IPluginServiceHost.GetServerIP
    End Function
    Public Function GetApachePort() As Integer Implements IPluginServiceHost.GetApachePort
    End Function
    Public Sub SaveOfflineFileInfo(ByVal companyID As Long, ByVal toKey As String, oFileInfo As OfflineFileInfo) Implements IPluginServiceHost.SaveOfflineFileInfo
    End Sub
    Public Function GetOnlinePath(ByVal companyID As Long, ByVal userID As String) As String Implements IPluginServiceHost.GetOnlinePath
    End Function
    Public Function GetOfflinePath() As String Implements IPluginServiceHost.GetOfflinePath
    End Function
    Public Function GetTempPath() As String Implements IPluginServiceHost.GetTempPath
    End Function
    Public Function IsSaveFile(ByVal companyID As Long) As Object Implements IPluginServiceHost.IsSaveFile
    End Function
    Public Sub DeleteFileInfo(ByVal fullPath As String) Implements IPluginServiceHost.DeleteFileInfo
    End Sub
    Public Function GetUsers(ByVal userIDs() As String) As UserInfo() Implements IPluginServiceHost.GetUsers
    End Function
    Public Function GetUsersByRemoteServerID(ByVal remoteServerID As Long) As UserInfo() Implements IPluginServiceHost.GetUsersByRemoteServerID
    End Function
    Public Sub SaveRemoteServerUsers(remoteServerID As Long, remoteUserIDs As Long(), loginNames As String(), displayNames As String(), passwords As String()) Implements IPluginServiceHost.SaveRemoteServerUsers
    End Sub
    Public Function CheckRemoteServerExists(ByVal accessKey As String) As Boolean Implements IPluginServiceHost.CheckRemoteServerExists
    End Function
    Public Function MakeUserProfilePathForSend(ByVal users As String) As Object Implements IPluginServiceHost.MakeUserProfilePathForSend
    End Function
End Class
