Public Enum FileType
    Send = 0
    Receive = 1
End Enum
