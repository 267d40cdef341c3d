Public Enum FileType
    Send = 0
    Receive = 1
    ' The event-file worker (001) names a received transfer so.
    PSF = Receive
End Enum
