' Holds a plugin's ID, its title and its physical path.
Namespace BELREDOR.CALTANIA.DTO
Public Class Plugins
    Public Property PluginID As Long
    Public Property Title As String
    Public Property PhysicalPath As String
End Class
End Namespace
