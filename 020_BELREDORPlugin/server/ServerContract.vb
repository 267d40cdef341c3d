Namespace BELREDOR.Plugin
''' <summary>Server form of the module contract, found by 027's PluginServices.ReadPlugins.</summary>
Public Interface IModule
    Sub Init(pluginHost As IPluginHost, pluginID As String)
    Sub Close()
    Sub AddHandlers()
End Interface

''' <summary>What the server (024) offers its plug-ins.</summary>
Public Interface IPluginHost
    Event CheckPluginUpdates(pluginVersions As PluginVersionResponse)
    Function GetUsers() As UserInfo()
    Function GetUsersByRemoteServerID(remoteServerID As Long) As UserInfo()
    Function GetGroups() As GroupInfo()
    Sub UpdateUsers(users As UserInfo())
    Function GetCompanyID() As Long
    Function GetServerIP() As String
    Function GetServerPublicIP() As String
    Function GetApachePort() As Integer
    Function GetNotificationPort() As Integer
    Function CheckMySQLConnection(serverPort As String, database As String, username As String, password As String) As Boolean
    Function CheckOutputServiceRunning(serviceType As String) As Boolean
    Sub ReConnect(pluginID As String, Optional isEnable As Boolean = True)
    Sub ReConnectRemoteServer(pluginID As String, remoteServerID As Long, newAccessKey As String, oldAccessKey As String, isOwner As Boolean)
    Sub SendRemoteServerDetails(pluginID As String, remoteServerID As Long, isOwner As Boolean)
    Sub RefreshRemoteServerDetails(pluginID As String, accessKey As String, isOwner As Boolean)
    Sub DeleteRemoteServer(pluginID As String, remoteServerID As Long, accessKey As String)
    Sub RaiseNewVersionAvailable(version As PluginDetailsResponse)
    Sub RaiseNewVersionNotification()
End Interface

''' <summary>A plug-in's chat side: the server routes plug-in users' packets to it (newer form, as 028 implements it).</summary>
Public Interface IChatModule
    Sub Init(pluginHost As IPluginServiceHost, pluginID As String)
    Sub OnReceived(pluginID As String, groupChatKey As String, serverUserID As Long, parentServerUserID As Long, serverID As Long, ele As Packet.protocol.Element)
    Sub OnInternalReceived(e As Packet.protocol.Element)
    Function ValidateUser(serverUserID As Long) As Boolean
    Function CheckUserExistsByIdentificationName(identificationName As String, omUserID As Long) As Boolean
    Sub Connect(companyID As Long, serverUserID As Long, serverUserJid As Jid)
    Sub Disconnect(serverUserID As Long)
    Sub UserStatusChange(serverUserID As Long, e As Packet.protocol.client.Presence)
    Sub Reset()
    Function GetIdentificationName() As String
    Function GetRemoteServerDetails() As RemoteServerDetails
    Function GetSyncUsers(serverID As Long) As Long()
    Function IsUserConnected(serverID As Long, userID As Long) As Boolean
End Interface

Public Interface IDisplayModule
    Sub Init(pluginHost As IPluginServiceHost, pluginID As String)
    Sub Reset()
    Function GetDetails() As PluginDetails
End Interface

Public Interface IConfigModule
    Sub EnablePlugin()
    Sub DisablePlugin()
    Sub OpenConfig()
    Event OnEnablePlugin(sender As Object)
    Event OnDisablePlugin(sender As Object)
End Interface

''' <summary>Base form of a plug-in's settings dialog; 027 looks for classes whose BaseType is exactly this.</summary>
Public Class Configuration
    Inherits Form
End Class

''' <summary>A plug-in as the server lists it to clients.</summary>
Public Class PluginDetails
    Public Property Name As String
    Public Property URL As String
    Public Property MoreDetails As String
    Public Property GrandUsers As Long()
    Public Property IsAppearOffline As Boolean
    Public Property RestrctionGroups As String
    Public Property RestrictionType As String
    Public Property NotificationCountURL As String
    Public Property IsOnPremises As Boolean
End Class

Public Class PluginList
    Public Property Plugins As New List(Of PluginDetails)
End Class

''' <summary>The online plug-in version list (OnlinePluginVersion.GetPluginVersions).</summary>
Public Class PluginVersionResponse
    Public Property Plugins As List(Of PluginResponse)
End Class

Public Class PluginResponse
    Public Property PluginName As String
    Public Property PluginDetails As PluginVersionDetails
End Class

Public Class PluginVersionDetails
    Public Property Version As String
    Public Property DownloadPath As String
End Class

''' <summary>A plug-in's answer to IPluginHost.CheckPluginUpdates.</summary>
Public Class PluginDetailsResponse
    Public Property PluginName As String
    Public Property AssemblyPath As String
    Public Property IsNewVersion As String
End Class

Public Class UserInfo
    Public Property UserID As Long
    Public Property DisplayName As String
    ''' <summary>"M" manager, "A" admin, else user.</summary>
    Public Property Role As String
End Class

Public Class GroupInfo
    Public Property GroupID As Long
    Public Property GroupName As String
End Class
End Namespace
