''' <summary> The mt attribute of a message: 5 routes it to a server plug-in. </summary>
Public Enum eWindowComponent
    Plugin = 5
End Enum
