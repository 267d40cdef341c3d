''' <summary> Direction of a file transfer seen from this side. </summary>
Public Enum FileType
    Send = 0
    Receive = 1
End Enum
