' Contract of read-write properties describing a plugin, including two images and a flag for
' showing its configuration.
Imports System.Drawing

Namespace BELREDOR.Plugin
Public Interface IPluginInformation
    Property Title() As String
    Property TitleWithCaption() As String
    Property Description() As String
    Property URL() As String
    Property Logo() As Image
    Property ChatLogo() As Image
    Property Version() As String
    Property ShowConfig As Boolean
End Interface
End Namespace
