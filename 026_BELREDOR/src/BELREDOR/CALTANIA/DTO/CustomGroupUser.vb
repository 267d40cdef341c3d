' Records one user's entry in a custom group, with a group name and chat room key.
Namespace BELREDOR.CALTANIA.DTO
    Public Class CustomGroupUser

        Public Property CustomGroupUserID As Long

        Public Property CustomGroupID As Long

        Public Property UserID As Long

        ''' <summary>
        ''' Both strings start empty rather than Nothing.
        ''' </summary>
        Public Property GroupName As String = String.Empty

        Public Property ChatroomKey As String = String.Empty

        Public Property IsActive As Boolean

    End Class
End Namespace
