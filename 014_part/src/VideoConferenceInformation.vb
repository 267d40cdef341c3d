''' <summary>
''' Supplies the fixed metadata a plugin host reads through the IPluginInformation interface:
''' titles, a description, logos, a version and a configuration flag, each a settable property with
''' its own default.
''' </summary>
Public Class VideoConferenceInformation
    Implements BELREDOR.Plugin.IPluginInformation

    Public Property Title As String = "Video Conference Integration" Implements BELREDOR.Plugin.IPluginInformation.Title
    Public Property TitleWithCaption As String = "Video Conference Integration" Implements BELREDOR.Plugin.IPluginInformation.TitleWithCaption
    ''' <summary>
    ''' The vbCrLf joins split the description into three lines wherever it is shown.
    ''' </summary>
    Public Property Description As String = "Integrate other external Video conferencing service application, " & vbCrLf & "so that you can instantly start meetings or join calls without leaving your chat window. " & vbCrLf & "On enabling, you can access in your client chat tool bar." Implements BELREDOR.Plugin.IPluginInformation.Description
    Public Property URL As String = "" Implements BELREDOR.Plugin.IPluginInformation.URL
    Public Property Logo As Image = My.Resources.video_conference_36 Implements BELREDOR.Plugin.IPluginInformation.Logo
    ''' <summary>
    ''' Both logos start from the same embedded resource image, but they can be reassigned
    ''' independently.
    ''' </summary>
    Public Property ChatLogo As Image = My.Resources.video_conference_36 Implements BELREDOR.Plugin.IPluginInformation.ChatLogo
    ''' <summary>
    ''' Version has no initializer, so it stays Nothing until something assigns it.
    ''' </summary>
    Public Property Version As String Implements BELREDOR.Plugin.IPluginInformation.Version
    Public Property ShowConfig As Boolean = True Implements BELREDOR.Plugin.IPluginInformation.ShowConfig
End Class
