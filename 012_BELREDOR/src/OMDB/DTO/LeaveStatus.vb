' Leave request states, numbered explicitly from 0 (pending) through 3 (cancel request).
Namespace OMDB.DTO

Public Enum LeaveStatus
    PENDING = 0
    APPROVED = 1
    DENIED = 2
    CANCEL_REQUEST = 3
End Enum

End Namespace
