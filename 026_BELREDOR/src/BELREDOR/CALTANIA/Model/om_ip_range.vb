' Entity for a named IP range value within a company, with a type and user_type, and its per-user
' links held in IPRangeUser.
Namespace BELREDOR.CALTANIA.Model

    Public Class om_ip_range

        Public Property ip_range_id As Long
        Public Property company_id As Long
        Public Property name As String
        Public Property value As String
        Public Property type As String
        Public Property network_id As Long
        Public Property user_type As String
        Public Property updated_date As DateTime

#Region "Apllication"
        ''' <summary>
        ''' Starts as an empty HashSet, so code can add user links to a new instance without a null
        ''' check.
        ''' </summary>
        Public Overridable Property IPRangeUser As ICollection(Of om_ip_range_user) = New HashSet(Of om_ip_range_user)

#End Region

    End Class

End Namespace
