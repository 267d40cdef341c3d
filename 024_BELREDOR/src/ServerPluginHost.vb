Imports BELREDOR.Plugin
Imports BELREDOR.ValvaTec.Commands

''' <summary>
''' What the server offers its plug-ins (IPluginHost; written from the calls of the server
''' plug-ins 004, 016, 020 and 028), plus UpdatePluginToAll and RestartWebApiOnly, which 014, 016
''' and 021 call late bound. MainListener hands the one instance to each plug-in's Init.
''' </summary>
Public Class ServerPluginHost
    Implements IPluginHost

    Public Shared ReadOnly Instance As New ServerPluginHost

    Public Event CheckPluginUpdates(pluginVersions As PluginVersionResponse) Implements IPluginHost.CheckPluginUpdates

    Private Shared Function ToUserInfo(users As IEnumerable(Of BELREDOR.CALTANIA.DTO.User)) As UserInfo()
        Return (From u In users Select New UserInfo With {.UserID = u.UserID, .DisplayName = u.DisplayName, .Role = u.Role}).ToArray()
    End Function

    Public Function GetUsers() As UserInfo() Implements IPluginHost.GetUsers
        Return ToUserInfo(gLS.GetUserList(gCOMPANYID))
    End Function

    Public Function GetUsersByRemoteServerID(remoteServerID As Long) As UserInfo() Implements IPluginHost.GetUsersByRemoteServerID
        Return ToUserInfo(gLS.GetUserListByRemoteServerID(remoteServerID))
    End Function

    Public Function GetGroups() As GroupInfo() Implements IPluginHost.GetGroups
        Return (From g In gLS.GetGroupList(gCOMPANYID) Select New GroupInfo With {.GroupID = g.GroupID, .GroupName = g.GroupName}).ToArray()
    End Function

    ''' <summary>A plug-in changed users: the clients read the users again.</summary>
    Public Sub UpdateUsers(users() As UserInfo) Implements IPluginHost.UpdateUsers
        CSActions.AssignServerUpdatedDates()
    End Sub

    Public Function GetCompanyID() As Long Implements IPluginHost.GetCompanyID
        Return gCOMPANYID
    End Function

    Public Function GetServerIP() As String Implements IPluginHost.GetServerIP
        Return gLOCALIPADDRESS
    End Function

    Public Function GetServerPublicIP() As String Implements IPluginHost.GetServerPublicIP
        Return ConfigOpt.GetOption("PublicIPAddress", gLOCALIPADDRESS)
    End Function

    ''' <summary>The web port of the plug-ins' Apache bundle (OutputApache.ini).</summary>
    Public Function GetApachePort() As Integer Implements IPluginHost.GetApachePort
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
        End If
        Dim chat As IChatModule = Nothing
        If PluginAction.ChatModules.TryGetValue(pluginID, chat) Then chat.Reset()
        UpdatePluginToAll(pluginID)
    End Sub

    Public Sub ReConnectRemoteServer(pluginID As String, remoteServerID As Long, newAccessKey As String, oldAccessKey As String, isOwner As Boolean) Implements IPluginHost.ReConnectRemoteServer
        If Not String.IsNullOrEmpty(oldAccessKey) AndAlso oldAccessKey <> newAccessKey Then RSCollection.Remove(oldAccessKey)
        PluginAction.ReconnectRemoteServer(pluginID, CStr(remoteServerID), newAccessKey, isOwner)
    End Sub

    Public Sub SendRemoteServerDetails(pluginID As String, remoteServerID As Long, isOwner As Boolean) Implements IPluginHost.SendRemoteServerDetails
        PluginAction.SendInternalMessage(pluginID, PluginAction.RemoteServerCommand(pluginID, RemoteServerCmd.SendRemoteServerDetails, CStr(remoteServerID), String.Empty, isOwner))
    End Sub

    Public Sub RefreshRemoteServerDetails(pluginID As String, accessKey As String, isOwner As Boolean) Implements IPluginHost.RefreshRemoteServerDetails
        PluginAction.SendInternalMessage(pluginID, PluginAction.RemoteServerCommand(pluginID, RemoteServerCmd.RefreshRemoteServerDetails, accessKey, accessKey, isOwner))
    End Sub

    Public Sub DeleteRemoteServer(pluginID As String, remoteServerID As Long, accessKey As String) Implements IPluginHost.DeleteRemoteServer
        RSCollection.Remove(accessKey)
        PluginAction.SendInternalMessage(pluginID, PluginAction.RemoteServerCommand(pluginID, RemoteServerCmd.DeleteRemoteServer, CStr(remoteServerID), accessKey, False))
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
            gLS.SaveSettings(gCOMPANYID, "PluginProcessDate", ToStandardDateString(Now), "PluginProcessDate", String.Empty)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("UpdatePluginToAll", ex)
        End Try
    End Sub

    Public Sub RestartWebApiOnly()
        MainListener.RestartWebApiOnly()
    End Sub
End Class
