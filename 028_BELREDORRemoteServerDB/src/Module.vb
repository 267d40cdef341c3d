' Connects this plugin to its host. Init stores the host and plugin ID in shared fields that every
' other call here passes back to the host, so Init must run before AddHandlers, enable/disable or
' the shared helpers. Enabling and disabling ask the host to reconnect with a matching flag. The
' shared helpers forward remote-server reconnect, detail and refresh requests to the host. Update
' checks, whether polled through the notification interface or pushed by the host event, report
' RSServer.CheckNewServerAvailable. Each entry point logs exceptions instead of letting them reach
' the host.
Imports BELREDOR.Plugin
Imports BELREDOR.RemoteServer.DB.SQLite

Public Class PluginActions
    Implements IPluginAction
    Public Sub EnablePlugin() Implements IPluginAction.EnablePlugin
        Try
            ReConnect(True)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub DisablePlugin() Implements IPluginAction.DisablePlugin
        Try
            ReConnect(False)
            ' ReConnect catches its own exceptions, so ThirdUserFileCollection is still cleared
            ' when reconnecting fails.
            ThirdUserFileCollection.ClearAll()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub ReConnect(isEnable As Boolean)
        Try
            PLUGIN_HOST.ReConnect(PLUGIN_ID, isEnable)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub ReConnectRemoteServer(remoteServerID As Long, newAccessKey As String, oldAccessKey As String,
                                            isOwner As Boolean)
        Try
            ' Needs PLUGIN_HOST set by RDModule.Init; if it is still Nothing, the call throws and
            ' the exception is only logged.
            PLUGIN_HOST.ReConnectRemoteServer(PLUGIN_ID, remoteServerID, newAccessKey, oldAccessKey, isOwner)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub SendRemoteServerDetails(remoteServerID As Long, isOwner As Boolean)
        Try
            PLUGIN_HOST.SendRemoteServerDetails(PLUGIN_ID, remoteServerID, isOwner)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RefreshRemoteServerDetails(accessKey As String, isOwner As Boolean)
        Try
            PLUGIN_HOST.RefreshRemoteServerDetails(PLUGIN_ID, accessKey, isOwner)
            ' The refresh event is raised only if the host call returns normally; a throw jumps
            ' straight to the catch.
            RaiseRefreshServer()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
End Class

Public Class NotificationModule
    Implements INotificationModule

    Public Function NewVersionAvailable() As Boolean Implements INotificationModule.NewVersionAvailable
        Try
            ' The refresh event is raised before the version check, so listeners are notified even
            ' if the check throws.
            RaiseRefreshServer()
            Dim server As New RSServer()
            ' If anything above throws, the catch ends without a Return, so the function yields
            ' False, the Boolean default.
            Return server.CheckNewServerAvailable()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    Public Function NewVersionMessage() As String Implements INotificationModule.NewVersionMessage
        Try

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function
End Class

Public Class RSInformation
    Implements IPluginInformation

    Public Property Title As String = "Interlink Server" Implements IPluginInformation.Title
    Public Property TitleWithCaption As String = "Interlink Server" Implements IPluginInformation.TitleWithCaption

    Public Property Description As String =
            "Bridge multiple Output Messenger chat servers to share users and messages between them" _
            Implements IPluginInformation.Description

    Public Property URL As String = "https://support.chatvendor.example/interlink-server/" Implements IPluginInformation.URL

    Public Property Logo As Drawing.Image = My.Resources.server_36 Implements IPluginInformation.Logo
    Public Property ChatLogo As Drawing.Image = My.Resources.server_36 Implements IPluginInformation.ChatLogo
    Public Property Version As String Implements IPluginInformation.Version
    Public Property ShowConfig As Boolean = True Implements IPluginInformation.ShowConfig
End Class

Public Class RDModule
    Implements IModule
    Public Sub Init(pluginHost As IPluginHost, pluginID As String) Implements IModule.Init
        Try
            ' These are stored before ModCommon.Init, so they stay set even if that call throws.
            PLUGIN_HOST = pluginHost
            PLUGIN_ID = pluginID

            ModCommon.Init()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub Close() Implements IModule.Close
        If DDB IsNot Nothing Then
            DDB = Nothing
        End If
    End Sub

    Public Sub AddHandlers() Implements IModule.AddHandlers
        ' This method has no catch, so a PLUGIN_HOST left unset by Init raises an exception to the
        ' caller.
        AddHandler PLUGIN_HOST.CheckPluginUpdates, AddressOf OnCheckPluginUpdates
    End Sub

    Private Sub OnCheckPluginUpdates(pluginVersions As PluginVersionResponse)
        Try
            Dim version As New PluginDetailsResponse
            version.PluginName = "OM.RemoteServer"
            version.AssemblyPath = Reflection.Assembly.GetExecutingAssembly().Location
            Dim server As New RSServer()
            ' IsNewVersion holds text, so CStr turns the Boolean into "True" or "False".
            version.IsNewVersion = CStr(server.CheckNewServerAvailable())
            PLUGIN_HOST.RaiseNewVersionAvailable(version)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
End Class
