' One-letter codes for the drive mode: "D" for the default personal drive, "C" for a chat room.
Namespace BELREDOR.Drive
Public Class DriveFileModes
    Public Const [DEFAULT] As String = "D"
    Public Const CHATROOM As String = "C"
End Class
End Namespace
