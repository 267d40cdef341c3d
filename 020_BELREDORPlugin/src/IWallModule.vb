Namespace BELREDOR.Plugin
''' <summary>
''' Contract a wall module implements: initialize against a host, reset, report details.
''' </summary>
Public Interface IWallModule
    Sub Init(pluginHost As IPluginServiceHost, pluginID As String)
    Sub Reset()
    Function GetDetails() As PluginDetails
End Interface

End Namespace
