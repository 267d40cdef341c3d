' Describes a named custom group for a company and user, carrying its members both as public DTOs
' and as model rows.
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.DTO
    Public Class CustomGroup

        Public Property CustomGroupID As Long

        Public Property CustomGroupName As String = String.Empty

        Public Property CompanyID As Long

        Public Property UserID As Long

        Public Property UpdatedDate As Date

        Public Property IsDefault As Boolean

        Public Property CustomGroupUsers As List(Of CustomGroupUser)

        ''' <summary>
        ''' Friend scope keeps these model rows inside the assembly, out of the public shape.
        ''' </summary>
        Friend Property ICustomGroupUsers As IEnumerable(Of om_custom_group_user)

    End Class
End Namespace
