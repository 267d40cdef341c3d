' Carries only the user, role and department of a drive share, a reduced form of DriveSharedUsers.
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.DTO
    Public Class ExportDriveSharedUsers
        Public Property UserID As Long

        Public Property Role As String

        Public Property Department As String


    End Class
End Namespace
