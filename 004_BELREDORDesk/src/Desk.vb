Imports BELREDOR.Plugin

''' <summary>
''' DeskInformation is what the host reads to list the plugin; Logo and ChatLogo both use the same
''' resource image.
''' </summary>
Public Class DeskInformation
    Implements IPluginInformation

    Public Property Title As String Implements IPluginInformation.Title
    Public Property Description As String Implements IPluginInformation.Description
    Public Property URL As String Implements IPluginInformation.URL
    Public Property Logo As Image Implements IPluginInformation.Logo
    Public Property ChatLogo As Image Implements IPluginInformation.ChatLogo

    Public Sub New()
        Title = "Output Desk"
        Description = "Integrate Live Chat support in your website"
        URL = "http://www.chatservice.example/index.php/live-chat/"
        Logo = My.Resources.logo
        ChatLogo = My.Resources.logo
    End Sub

End Class

Public Class DeskModule
    Implements IModule

    ''' <summary>
    ''' Host and plugin ID are stored before startup runs; any startup exception is logged and never
    ''' reaches the host.
    ''' </summary>
    Public Sub Init(pluginHost As IPluginHost, pluginID As String) Implements IModule.Init
        Try
            PLUGIN_HOST = pluginHost
            PLUGIN_ID = pluginID
            ModCommon.Init()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Close only clears the shared database reference.
    ''' </summary>
    Public Sub Close() Implements IModule.Close
        If Not DDB Is Nothing Then
            DDB = Nothing
        End If
    End Sub

End Class
