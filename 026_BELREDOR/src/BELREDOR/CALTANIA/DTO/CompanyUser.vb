' Holds one user's link to one company, with optional custom-group dates and a client settings
' string.
Namespace BELREDOR.CALTANIA.DTO
    Public Class CompanyUser

        Public Property CompanyUserID As Long

        Public Property CompanyID As Long

        Public Property UserID As Long

        ''' <summary>
        ''' Nothing means the date has not been set.
        ''' </summary>
        Public Property CustomGroupUpdatedDate As Nullable(Of Date)

        Public Property CustomGroupRefreshDate As Nullable(Of Date)

        Public Property ClientSetttings As String
    End Class
End Namespace
