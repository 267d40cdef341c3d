' Defines a named IP range value for a company and network, with its users held as public DTOs and
' as assembly-internal model rows.
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.DTO
    Public Class IPRange

        Public Property IPRangeID As Long

        Public Property CompanyID As Long

        Public Property Name As String = String.Empty

        Public Property Value As String = String.Empty

        ''' <summary>
        ''' Type and UserType are plain strings; nothing here limits them to the codes in
        ''' IPRangeType and IPRangeUserType.
        ''' </summary>
        Public Property Type As String = String.Empty

        Public Property UserType As String = String.Empty

        Public Property NetworkID As Long

        Public Property UpdatedDate As Date

        Public Property IPRangeUserList As List(Of IPRangeUser)

        Friend Property IIPRangeUser As IEnumerable(Of om_ip_range_user)
    End Class
End Namespace
