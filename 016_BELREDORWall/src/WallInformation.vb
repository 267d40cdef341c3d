''' <summary>The Wall plug-in as the server lists it (027 finds it by IPluginInformation).</summary>
Public Class WallInformation
    Implements BELREDOR.Plugin.IPluginInformation

    Public Property Title As String = "Output Wall" Implements BELREDOR.Plugin.IPluginInformation.Title
    Public Property TitleWithCaption As String = "Output Wall" Implements BELREDOR.Plugin.IPluginInformation.TitleWithCaption
    Public Property Description As String = "The company wall, a web application set up with its own Apache and MySQL." Implements BELREDOR.Plugin.IPluginInformation.Description
    Public Property URL As String = ConfigOpt.GetOption("URL", "") Implements BELREDOR.Plugin.IPluginInformation.URL
    Public Property Logo As Image Implements BELREDOR.Plugin.IPluginInformation.Logo
    Public Property ChatLogo As Image Implements BELREDOR.Plugin.IPluginInformation.ChatLogo
    Public Property Version As String Implements BELREDOR.Plugin.IPluginInformation.Version
    Public Property ShowConfig As Boolean = True Implements BELREDOR.Plugin.IPluginInformation.ShowConfig
End Class
