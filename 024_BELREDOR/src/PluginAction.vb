Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports BELREDOR.OMUser
Imports BELREDOR.OMSockets
Imports BELREDOR.Plugin
Imports BELREDOR.ValvaTec.Commands

''' <summary>
''' The server's side of its plug-ins (written from its callers): the plug-ins MainListener loads
''' (module and details by plug-in ID), the chat modules that serve plug-in and remote users, the
''' follower lists of tasks resolved into user IDs, and the files the file API sends.
''' </summary>
Public Class PluginAction
    Private Shared ReadOnly _modules As New Concurrent.ConcurrentDictionary(Of String, IModule)
    Private Shared ReadOnly _details As New Concurrent.ConcurrentDictionary(Of String, PluginDetails)
    ''' <summary>The chat modules (IChatModule) by plug-in ID; they are Init'ed with an IPluginServiceHost.</summary>
    Public Shared ReadOnly ChatModules As New Concurrent.ConcurrentDictionary(Of String, IChatModule)

#Region "Plug-ins"
    Public Shared Function GetPluginID(pluginName As String) As String
        Return modCommon.GetPluginID(pluginName)
    End Function

    ''' <summary>
    ''' Starts a plug-in found in the Plugins folder: its ID is made from its assembly name, and its
    ''' module gets the server's host.
    ''' </summary>
    Public Shared Function AddModule(assemblyPath As String, iModule As IModule, details As PluginDetails) As String
        Dim pluginID As String = GetPluginID(IO.Path.GetFileNameWithoutExtension(assemblyPath))
        iModule.Init(ServerPluginHost.Instance, pluginID)
        iModule.AddHandlers()
        _modules(pluginID) = iModule
        If details IsNot Nothing Then _details(pluginID) = details
        Return pluginID
    End Function

    ''' <summary>
    ''' Starts a plug-in's chat module with the server as its service host; what the plug-in's users
    ''' receive reaches its OnReceived (PluginMessageGrabber).
    ''' </summary>
    Public Shared Sub AddChatModule(assemblyPath As String, chat As IChatModule)
        Dim pluginID As String = GetPluginID(IO.Path.GetFileNameWithoutExtension(assemblyPath))
        chat.Init(ServerPluginHost.Instance, pluginID)
        ChatModules(pluginID) = chat
        PluginMessageGrabber.Add(pluginID, BELREDOR.PluginService.PluginServices.GetMethod(chat, "OnReceived"))
    End Sub

    Public Shared Function GetModule(pluginID As String) As IModule
        Dim m As IModule = Nothing
        _modules.TryGetValue(pluginID, m)
        Return m
    End Function

    ''' <summary>Closes a plug-in's module and takes it out of the enabled plug-ins.</summary>
    Public Shared Sub RemoveModule(pluginID As String)
        Dim m As IModule = Nothing
        If _modules.TryRemove(pluginID, m) Then m.Close()
    End Sub

    Public Shared Function IsPluginEnabled(pluginID As String) As Boolean
        Return _modules.ContainsKey(pluginID) OrElse ChatModules.ContainsKey(pluginID)
    End Function

    Public Shared Function IsChatPluginEnabled(pluginID As String) As Boolean
        Return ChatModules.ContainsKey(pluginID)
    End Function

    Public Shared Function GetPluginDetails(pluginID As String) As PluginDetails
        Dim d As PluginDetails = Nothing
        _details.TryGetValue(pluginID, d)
        Return d
    End Function

    ''' <summary>Answers a client's request for the video conference plug-in's settings.</summary>
    Public Shared Sub ProcessThirdPartyVideoConference(u As User, c As XmppConnection, m As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim d = GetPluginDetails(GetPluginID("BELREDOR.VideoConference"))
            m.Body = If(d Is Nothing, String.Empty, d.MoreDetails)
            m.Swap()
            c.Send(m)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("ProcessThirdPartyVideoConference", ex)
        End Try
    End Sub
#End Region

#Region "Chat modules"
    Private Shared Function GetChatModule(pluginID As String) As IChatModule
        Dim m As IChatModule = Nothing
        If Not String.IsNullOrEmpty(pluginID) Then ChatModules.TryGetValue(pluginID, m)
        Return m
    End Function

    ''' <summary>Hands an element to the chat module its "pluginid" names, or to every chat module.</summary>
    Public Shared Sub SendInternalMessage(e As BELREDOR.Packet.protocol.Element)
        If e.HasAttribute("pluginid") Then
            SendInternalMessage(e.GetAttribute("pluginid"), e)
        Else
            For Each m In ChatModules.Values
                m.OnInternalReceived(e)
            Next
        End If
    End Sub

    Public Shared Sub SendInternalMessage(pluginID As String, e As BELREDOR.Packet.protocol.Element)
        Dim m = GetChatModule(pluginID)
        If m IsNot Nothing Then m.OnInternalReceived(e)
    End Sub

    ''' <summary>Hands an element to the chat modules the user is linked to.</summary>
    Public Shared Sub SendInternalMessageForLinkedUser(userID As Long, e As BELREDOR.Packet.protocol.Element)
        For Each m In ChatModules.Values
            If m.ValidateUser(userID) Then m.OnInternalReceived(e)
        Next
    End Sub

    Public Shared Function IsUserLinkedToPlugin(userID As Long) As Boolean
        Return ChatModules.Values.Any(Function(m) m.ValidateUser(userID))
    End Function

    ''' <summary>Tells every chat module that a user has signed in (state: the MultiUser).</summary>
    Public Shared Sub ConnectUserIntoPlugins(state As Object)
        Try
            Dim u = CType(state, MUser)
            For Each m In ChatModules.Values
                m.Connect(u.C_Id, u.User_Id, u.Jid)
            Next
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("ConnectUserIntoPlugins", ex)
        End Try
    End Sub

    ''' <summary>A user's new presence reaches every chat module (MultiUser.StatusChange).</summary>
    Public Shared Sub UserStatusChangeIntoPlugins(u As MultiUser, userID As Long, e As BELREDOR.Packet.protocol.client.Presence)
        For Each m In ChatModules.Values
            m.UserStatusChange(userID, e)
        Next
    End Sub

    ''' <summary>A user has signed out: every chat module lets the user go (MultiUser.Logout).</summary>
    Public Shared Sub DisconnectUserFromPlugins(u As MultiUser, userID As Long)
        For Each m In ChatModules.Values
            m.Disconnect(userID)
        Next
    End Sub

    Public Shared Function CheckUserExistsByIdenticationName(pluginID As String, identificationName As String, userID As Long) As Boolean
        Dim m = GetChatModule(pluginID)
        Return m IsNot Nothing AndAlso m.CheckUserExistsByIdentificationName(identificationName, userID)
    End Function

    Public Shared Function GetRemoteServerDetails(pluginID As String) As RemoteServerDetails
        Dim m = GetChatModule(pluginID)
        Return If(m Is Nothing, New RemoteServerDetails, m.GetRemoteServerDetails())
    End Function

    Public Shared Function GetSyncUsers(pluginID As String, serverID As Long) As Long()
        Dim m = GetChatModule(pluginID)
        Return If(m Is Nothing, New Long() {}, m.GetSyncUsers(serverID))
    End Function

    ''' <summary>A remote server counts as there while the remote-server plug-in is on and the server is connected.</summary>
    Public Shared Function IsRemoteServerExists(pluginID As String, remotePluginID As String, hostID As String) As Boolean
        Return IsChatPluginEnabled(pluginID) AndAlso RSCollection.GetRemoteServerByID(Val(hostID)) IsNot Nothing
    End Function

    ''' <summary>Asks the remote-server plug-in to connect the remote server again.</summary>
    Public Shared Sub ReconnectRemoteServer(pluginID As String, remoteServerID As String, accessKey As String, isOwner As Boolean)
        SendInternalMessage(pluginID, RemoteServerCommand(pluginID, RemoteServerCmd.CheckRSExists, remoteServerID, accessKey, isOwner))
    End Sub

    Friend Shared Function RemoteServerCommand(pluginID As String, cmd As RemoteServerCmd, id As String, body As String, isOwner As Boolean) As BELREDOR.Packet.protocol.client.Message
        Dim m As New BELREDOR.Packet.protocol.client.Message With {.Id = id, .Body = body}
        m.SetAttribute("cmd", CInt(CAD.rscmd))
        m.SetAttribute("rscmd", CInt(cmd))
        m.SetAttribute("pluginid", pluginID)
        If isOwner Then m.SetAttribute("owner", 1)
        Return m
    End Function

    ''' <summary>
    ''' A remote user's element with no plug-in user here yet goes to the remote-server plug-in,
    ''' which makes the plug-in user (IPluginServiceHost.CreateAndAddPluginUser) and sends it on.
    ''' </summary>
    Public Shared Sub CreatePluginUserForMissingRemoteUser(u As MUser, e As BELREDOR.Packet.protocol.Element)
        Dim rsPluginID As String = RSActions.GetRSPluginID()
        e.SetAttribute("pluginid", rsPluginID)
        SendInternalMessage(rsPluginID, e)
    End Sub
#End Region

#Region "Followers"
    ''' <summary>
    ''' Resolves follower entries into user IDs: "id" or "id||" is a user, "key||C" the members of a
    ''' chat room (by key, else by name) and "name||D" the users of a department.
    ''' </summary>
    Public Shared Function ConvertFollowersToUsers(pluginID As String, userID As Long, followers As String()) As List(Of Long)
        Dim users As New List(Of Long)
        If followers Is Nothing Then Return users
        For Each f In followers
            If String.IsNullOrEmpty(f) Then Continue For
            Dim parts = Split(f, "||")
            Dim kind As String = If(parts.Length > 1, parts(1), String.Empty)
            Select Case kind
                Case "C"
                    Dim keys As String() = {parts(0)}
                    If gLS.GetChatRoomByRoomKey(parts(0)) Is Nothing Then keys = gLS.GetChatRoomKeysByName(keys)
                    users.AddRange(gLS.GetChatRoomUsers(keys))
                Case "D"
                    users.AddRange(gLS.GetUsersID(gCOMPANYID, {parts(0)}))
                Case Else
                    Dim id As Long
                    If Long.TryParse(parts(0), id) AndAlso id > 0 Then users.Add(id)
            End Select
        Next
        Return users.Distinct().ToList()
    End Function

    ''' <summary>"taskID||entry,entry" items with their entries resolved into user IDs.</summary>
    Public Shared Function ConvertFollowersToUsersWithTaskID(pluginID As String, userID As Long, taskFollowers As String()) As List(Of String)
        Return (From t In taskFollowers
                Let p = Split(t, "||", 2)
                Select p(0) & "||" & String.Join(",", ConvertFollowersToUsers(pluginID, userID, If(p.Length > 1, Split(p(1), ","), New String() {})))).ToList()
    End Function
#End Region

#Region "Files"
    Private Shared Function FindFile(userID As Long, key As String, messageID As String, fileName As String, fileDate As String) As String
        Dim fullPath As String = String.Empty
        If SSActions.CheckDownloadFileExists(gCOMPANYID, key, ConvertDateString(fileDate), messageID, fileName, String.Empty, fullPath) Then Return fullPath
        Return String.Empty
    End Function

    Public Shared Function CheckFileExists(userID As Long, key As String, messageID As String, fileName As String, fileDate As String) As Boolean
        Return FindFile(userID, key, messageID, fileName, fileDate).Length > 0
    End Function

    Public Shared Function SendFile(userID As Long, key As String, messageID As String, fileName As String, fileDate As String) As HttpResponseMessage
        Return FileResponse(FindFile(userID, key, messageID, fileName, fileDate), fileName)
    End Function

    ''' <summary>A calendar file is read from CalendarFiles\key; any other from the chat file store.</summary>
    Public Shared Function SendCalendarFile(userID As Long, key As String, messageID As String, fileName As String, fileDate As String, isCalendar As Boolean) As HttpResponseMessage
        If Not isCalendar Then Return SendFile(userID, key, messageID, fileName, fileDate)
        Dim fullPath = IO.Path.Combine(Environment.CurrentDirectory, "CalendarFiles", key, fileName)
        Return FileResponse(If(IO.File.Exists(fullPath), fullPath, String.Empty), fileName)
    End Function

    Private Shared Function FileResponse(fullPath As String, fileName As String) As HttpResponseMessage
        If String.IsNullOrEmpty(fullPath) Then Return WebAPIHelper.ResponseResult(New WebApiResponse With {.message = "File does not exists!"})
        Dim message As New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New ByteArrayContent(IO.File.ReadAllBytes(fullPath))}
        message.Content.Headers.ContentDisposition = New ContentDispositionHeaderValue("attachment") With {.FileName = fileName}
        message.Content.Headers.ContentType = New MediaTypeHeaderValue("application/octet-stream")
        Return message
    End Function
#End Region
End Class
