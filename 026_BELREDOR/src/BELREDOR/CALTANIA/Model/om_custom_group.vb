' Entity for a custom group owned by a user within a company, with its member rows reachable
' through CustomGroupUsers.
Namespace BELREDOR.CALTANIA.Model

    Public Class om_custom_group

        Public Property custom_group_id As Long
        Public Property custom_group_name As String
        Public Property company_id As Long
        Public Property user_id As Long
        Public Property updated_date As DateTime
        Public Property is_default As Boolean

#Region "Application"
        ''' <summary>
        ''' The collection is not initialised, so it is Nothing on a new instance until EF loads it
        ''' or code assigns it.
        ''' </summary>
        Public Overridable Property CustomGroupUsers As ICollection(Of BELREDOR.CALTANIA.Model.om_custom_group_user)

#End Region

    End Class

End Namespace
