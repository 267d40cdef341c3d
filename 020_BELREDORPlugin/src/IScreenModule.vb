' Contract whose Init receives the service host and plugin ID; its getters return a path and two
' times as Strings.
Namespace BELREDOR.Plugin
Public Interface IScreenModule
    Sub Init(ByVal pluginHost As IPluginServiceHost, ByVal pluginID As String)
    Sub Reset()
    Function GetScreenPath() As String
    Function GetLastScreenTime() As String
    Function GetPreviousScreenTime() As String
End Interface
End Namespace
