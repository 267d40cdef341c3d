Namespace BELREDOR.Packet
''' <summary>A plug-in's list window as the client program's plug-in bar shows it (020's List implements it).</summary>
Public Interface IPlugin
    Property PluginName As String
    Property ToolTipText As String
    Property Icon As Image
    Property DarkIcon As Image
    Property SelectedIcon As Image
    Property AlertIcon As Image
    Property AlertDarkIcon As Image
    Property SelectedAlertIcon As Image
    Property Host As IPluginHost
    ''' <summary>The client's data folder, under which the list form keeps its files.</summary>
    Property RootPath As String
End Interface

''' <summary>The client program as a plug-in list window sees it: the list forms call the client host's members.</summary>
Public Interface IPluginHost
    Inherits BELREDOR.Plugin.IPluginHost
End Interface
End Namespace
