''' <summary>
''' Two leave kinds with explicit values 1 and 2, which leaves zero unnamed.
''' </summary>
Public Enum LeaveDuration
    PERMISSION = 1
    Leave = 2
End Enum
