' Supplies the fixed display metadata the host shows for this plugin: title, description, the same
' drive image for both logos, an empty URL, and a flag that a configuration screen is offered.
' Version has no initializer, so it stays Nothing unless set.
Imports BELREDOR.Plugin

Namespace BELREDOR.Drive
Public Class DriveInformation
    Implements IPluginInformation

    Public Property Title As String = String.Format("Output Drive") Implements IPluginInformation.Title

    Public Property TitleWithCaption As String = String.Format("Output Drive") Implements IPluginInformation.TitleWithCaption

    ''' <summary>
    ''' {0} is replaced by vbNewLine, splitting the description into three lines.
    ''' </summary>
    Public Property Description As String = String.Format("Access && Share files within your organization.{0}By uploading files in drive & share as a link, helps to work together on the same version.{0}Private && Chat Room based storage option to control the access.", vbNewLine) Implements IPluginInformation.Description

    Public Property URL As String = String.Empty Implements IPluginInformation.URL

    Public Property Logo As System.Drawing.Image = My.Resources.drive Implements IPluginInformation.Logo
    Public Property ChatLogo As System.Drawing.Image = My.Resources.drive Implements IPluginInformation.ChatLogo
    Public Property Version As String Implements IPluginInformation.Version

    Public Property ShowConfig As Boolean = True Implements IPluginInformation.ShowConfig

End Class
End Namespace
