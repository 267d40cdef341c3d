' Entity tying a user to an om_ip_range through ip_range_id, with an is_active flag and an IPRange
' navigation back to that range.
Namespace BELREDOR.CALTANIA.Model

    Public Class om_ip_range_user

        Public Property ip_range_user_id As Long
        Public Property ip_range_id As Long
        Public Property user_id As Long
        Public Property is_active As Boolean

#Region "Application"
        Public Overridable Property IPRange As om_ip_range
#End Region

    End Class

End Namespace
