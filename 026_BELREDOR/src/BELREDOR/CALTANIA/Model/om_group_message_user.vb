' Holds one recipient row for a group message, identified by to_id.
Namespace BELREDOR.CALTANIA.Model
    Public Class om_group_message_user
        Public Property group_message_user_id As Long
        Public Property group_message_id As Nullable(Of Long)
        Public Property to_id As Nullable(Of Long)

        ''' <summary>
        ''' This navigation is resolved through group_message_id and is required by the mapping.
        ''' </summary>
        Public Overridable Property GroupMessage As om_group_message
    End Class
End Namespace
