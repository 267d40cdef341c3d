' Wraps a list of DriveFile records as a single response object.
Namespace BELREDOR.Drive
Public Class DriveFilesResponse
    Public DriveFiles As List(Of DriveFile)
End Class
End Namespace
