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
    Public Property TitleWithCaption As String Implements IPluginInformation.TitleWithCaption
    Public Property Version As String Implements IPluginInformation.Version
    Public Property ShowConfig As Boolean Implements IPluginInformation.ShowConfig

    Public Sub New()
        Title = "Output Desk"
        Description = "Integrate Live Chat support in your website"
        URL = "http://www.chatservice.example/index.php/live-chat/"
        Logo = My.Resources.logo
        ChatLogo = My.Resources.logo
    End Sub

End Class
