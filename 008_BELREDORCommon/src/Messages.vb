''' <summary> The mt attribute of messages that a plug-in's server part handles (Drive: 023). </summary>
Public Enum Messages
    Drive = 5
End Enum
