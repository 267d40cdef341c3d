' Links one user, with display and login names, to an IP range and marks the link active or not.
Namespace BELREDOR.CALTANIA.DTO
    Public Class IPRangeUser

        Public Property IPRangeUserID As Long

        Public Property IPRangeID As Long

        Public Property UserID As Long

        Public Property DisplayName As String

        Public Property UserName As String

        Public Property IsActive As Boolean
    End Class
End Namespace
