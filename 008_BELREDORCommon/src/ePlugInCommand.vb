''' <summary> The cmd attribute of a plug-in message (eWindowComponent.Plugin). </summary>
Public Enum ePlugInCommand
    GetModuleInfo = 1
End Enum
