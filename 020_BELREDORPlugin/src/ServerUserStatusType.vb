' User status values from 0 to 6; Online is 0 and therefore the default.
Namespace BELREDOR.Plugin
Public Enum ServerUserStatusType
    Online = 0
    IDLE = 1
    SteppedOut = 2
    Lunch = 3
    Meeting = 4
    Busy = 5
    Disable = 6
End Enum
End Namespace
