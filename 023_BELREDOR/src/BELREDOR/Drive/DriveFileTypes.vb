' One-letter codes for the file views: own files, all files, and files shared to me.
Namespace BELREDOR.Drive
Public Class DriveFileTypes
    Public Const My As String = "M"
    Public Const All As String = "A"
    Public Const SharedToMe As String = "S"
End Class
End Namespace
