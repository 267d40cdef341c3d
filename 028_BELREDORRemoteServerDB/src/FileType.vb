''' <summary>
''' Distinguishes the two directions a file can take: sending or receiving.
''' </summary>
Public Enum FileType
    Send
    [Receive]
End Enum
