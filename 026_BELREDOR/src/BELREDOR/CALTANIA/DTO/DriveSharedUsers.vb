' Describes one user's share on a drive file, with role, share type, department and whether the
' share is active.
Namespace BELREDOR.CALTANIA.DTO
    Public Class DriveSharedUsers

        Public Property DriveUserID As Long

        Public Property FileID As Long

        Public Property UserID As Long

        Public Property Role As String

        Public Property IsActive As Boolean

        Public Property Type As String

        Public Property Department As String
    End Class
End Namespace
