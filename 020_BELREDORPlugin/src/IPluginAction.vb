' Contract with two parameterless calls that switch a plugin on or off.
Namespace BELREDOR.Plugin
Public Interface IPluginAction
    Sub EnablePlugin()
    Sub DisablePlugin()
End Interface
End Namespace
