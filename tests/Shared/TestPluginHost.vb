Imports BELREDOR.Plugin

''' <summary>The server's side of the plug-in contract, as the tests need it: two users, and a record of what the plug-ins ask of it.</summary>
Public Class TestPluginHost
    Implements IPluginHost

    Public ReadOnly Calls As New Concurrent.ConcurrentQueue(Of String)

    ''' <summary>What 014 and 016 call late bound (ModCommon.UpdatePluginToAll).</summary>
    Public Sub UpdatePluginToAll(pluginID As String)
        Calls.Enqueue("UpdatePluginToAll " & pluginID)
    End Sub

    Public Sub RestartWebApiOnly()
        Calls.Enqueue("RestartWebApiOnly")
    End Sub

    Public Event CheckPluginUpdates(pluginVersions As PluginVersionResponse) Implements IPluginHost.CheckPluginUpdates
    Public Function GetUsers() As UserInfo() Implements IPluginHost.GetUsers
        Return {New UserInfo With {.UserID = 7, .DisplayName = "Ann"}, New UserInfo With {.UserID = 8, .DisplayName = "Bob"}}
    End Function
    Public Function GetUsersByRemoteServerID(remoteServerID As Long) As UserInfo() Implements IPluginHost.GetUsersByRemoteServerID
        Return {}
    End Function
    Public Function GetGroups() As GroupInfo() Implements IPluginHost.GetGroups
        Return {}
    End Function
    Public Sub UpdateUsers(users() As UserInfo) Implements IPluginHost.UpdateUsers
    End Sub
    Public Function GetCompanyID() As Long Implements IPluginHost.GetCompanyID
        Return 1
    End Function
    Public Function GetServerIP() As String Implements IPluginHost.GetServerIP
        Return "127.0.0.1"
    End Function
    Public Function GetServerPublicIP() As String Implements IPluginHost.GetServerPublicIP
        Return "127.0.0.1"
    End Function
    Public Function GetApachePort() As Integer Implements IPluginHost.GetApachePort
        Return 14126
    End Function
    Public Function GetNotificationPort() As Integer Implements IPluginHost.GetNotificationPort
        Return 14127
    End Function
    Public Function CheckMySQLConnection(serverPort As String, database As String, username As String, password As String) As Boolean Implements IPluginHost.CheckMySQLConnection
        Return False
    End Function
    Public Function CheckOutputServiceRunning(serviceType As String) As Boolean Implements IPluginHost.CheckOutputServiceRunning
        Return False
    End Function
    Public Sub ReConnect(pluginID As String, Optional isEnable As Boolean = True) Implements IPluginHost.ReConnect
    End Sub
    Public Sub ReConnectRemoteServer(pluginID As String, remoteServerID As Long, newAccessKey As String, oldAccessKey As String, isOwner As Boolean) Implements IPluginHost.ReConnectRemoteServer
        Calls.Enqueue($"ReConnectRemoteServer {remoteServerID} {newAccessKey} {oldAccessKey} {isOwner}")
    End Sub
    Public Sub SendRemoteServerDetails(pluginID As String, remoteServerID As Long, isOwner As Boolean) Implements IPluginHost.SendRemoteServerDetails
        Calls.Enqueue($"SendRemoteServerDetails {remoteServerID}")
    End Sub
    Public Sub RefreshRemoteServerDetails(pluginID As String, accessKey As String, isOwner As Boolean) Implements IPluginHost.RefreshRemoteServerDetails
    End Sub
    Public Sub DeleteRemoteServer(pluginID As String, remoteServerID As Long, accessKey As String) Implements IPluginHost.DeleteRemoteServer
        Calls.Enqueue($"DeleteRemoteServer {pluginID} {remoteServerID} {accessKey}")
    End Sub
    Public Sub RaiseNewVersionAvailable(version As PluginDetailsResponse) Implements IPluginHost.RaiseNewVersionAvailable
    End Sub
    Public Sub RaiseNewVersionNotification() Implements IPluginHost.RaiseNewVersionNotification
    End Sub
End Class
