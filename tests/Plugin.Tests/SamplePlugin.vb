Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Plugin

' A small server plug-in in this test assembly: one class per role that 027's PluginServices.ReadPlugins looks for.
Namespace SamplePlugin
    Public Class SampleInformation
        Implements IPluginInformation
        Public Property Title As String Implements IPluginInformation.Title
        Public Property TitleWithCaption As String Implements IPluginInformation.TitleWithCaption
        Public Property Description As String Implements IPluginInformation.Description
        Public Property URL As String Implements IPluginInformation.URL
        Public Property Logo As Image Implements IPluginInformation.Logo
        Public Property ChatLogo As Image Implements IPluginInformation.ChatLogo
        Public Property Version As String Implements IPluginInformation.Version
        Public Property ShowConfig As Boolean Implements IPluginInformation.ShowConfig
    End Class

    Public Class SampleModule
        Implements IModule
        Public Sub Init(pluginHost As IPluginHost, pluginID As String) Implements IModule.Init
        End Sub
        Public Sub Close() Implements IModule.Close
        End Sub
        Public Sub AddHandlers() Implements IModule.AddHandlers
        End Sub
    End Class

    Public Class SampleConfig
        Inherits Configuration
    End Class

    Public Class SampleChatModule
        Implements IChatModule
        Public Shared LastReceived As String

        Public Sub OnReceived(pluginID As String, groupChatKey As String, serverUserID As Long, parentServerUserID As Long, serverID As Long, ele As Element) Implements IChatModule.OnReceived
            LastReceived = String.Join("|", pluginID, groupChatKey, serverUserID, parentServerUserID, serverID)
        End Sub
        Public Sub Init(pluginHost As IPluginServiceHost, pluginID As String) Implements IChatModule.Init
        End Sub
        Public Sub OnInternalReceived(e As Element) Implements IChatModule.OnInternalReceived
        End Sub
        Public Function ValidateUser(serverUserID As Long) As Boolean Implements IChatModule.ValidateUser
            Return True
        End Function
        Public Function CheckUserExistsByIdentificationName(identificationName As String, omUserID As Long) As Boolean Implements IChatModule.CheckUserExistsByIdentificationName
            Return False
        End Function
        Public Sub Connect(companyID As Long, serverUserID As Long, serverUserJid As Jid) Implements IChatModule.Connect
        End Sub
        Public Sub Disconnect(serverUserID As Long) Implements IChatModule.Disconnect
        End Sub
        Public Sub UserStatusChange(serverUserID As Long, e As client.Presence) Implements IChatModule.UserStatusChange
        End Sub
        Public Sub Reset() Implements IChatModule.Reset
        End Sub
        Public Function GetIdentificationName() As String Implements IChatModule.GetIdentificationName
            Return ""
        End Function
        Public Function GetRemoteServerDetails() As RemoteServerDetails Implements IChatModule.GetRemoteServerDetails
            Return Nothing
        End Function
        Public Function GetSyncUsers(serverID As Long) As Long() Implements IChatModule.GetSyncUsers
            Return New Long() {}
        End Function
        Public Function IsUserConnected(serverID As Long, userID As Long) As Boolean Implements IChatModule.IsUserConnected
            Return False
        End Function
        ' Same name, other parameters: GetMethod binds only the first public method of that name.
        Public Sub OnText(msg As String)
        End Sub
    End Class
End Namespace
