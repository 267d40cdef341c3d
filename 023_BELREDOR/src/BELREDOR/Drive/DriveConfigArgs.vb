' A settings record whose DrivePath is written to and read from XML by DriveConfigHelper.
Namespace BELREDOR.Drive
Public Class DriveConfigArgs
    Public DrivePath As String

End Class
End Namespace
