Namespace BELREDOR.CALTANIA.DTO
    ''' <summary>
    ''' Has no DataContract attribute, and every property defaults to Nothing or zero except
    ''' ErrorMessage, which starts empty so it can be appended to or tested without a null check.
    ''' </summary>
    Public Class ClusterUser
        Public Property ClusterUserID As Integer
        Public Property LinkserverID As Integer
        Public Property UserID As Integer
        Public Property CreatedDate As Nullable(Of Date)
        Public Property Name As String
        Public Property DisplayName As String
        Public Property LoginName As String
        Public Property Password As String
        Public Property MobilePhone As String
        Public Property Gender As String
        Public Property GroupID As Nullable(Of Integer)
        Public Property GroupName As String
        Public Property Email As String
        ''' <summary>
        ''' ClusterUser, IsMemberUser and IsAccept are Nullable, so Nothing can mean unset, apart
        ''' from False.
        ''' </summary>
        Public Property ClusterUser As Nullable(Of Boolean)
        Public Property ErrorMessage As String = String.Empty
        Public Property IsMemberUser As Nullable(Of Boolean)
        Public Property IsAccept As Nullable(Of Boolean)
    End Class
End Namespace
