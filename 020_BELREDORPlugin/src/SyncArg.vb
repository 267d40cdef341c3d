' Bundles a plugin host, plugin ID, database path and remote server ID into one object.
Imports BELREDOR
Imports BELREDOR.DBEngine
Imports BELREDOR.ModelService

Namespace BELREDOR.Plugin
Public Class SyncArg
    Public PluginHost As IPluginHost
    Public PluginID As String
    Public DBPath As String
    ''' <summary>
    ''' Starts at -1 unless a caller assigns another value.
    ''' </summary>
    Public RemoteServerID As Long = -1
End Class
End Namespace
