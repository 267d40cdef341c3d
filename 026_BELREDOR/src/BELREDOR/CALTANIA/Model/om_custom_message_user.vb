' Holds one recipient row for a custom message: the target to_id and an optional undelivered flag.
Namespace BELREDOR.CALTANIA.Model
    Public Class om_custom_message_user
        Public Property custom_message_user_id As Long
        Public Property custom_message_id As Nullable(Of Long)
        Public Property to_id As Nullable(Of Long)
        Public Property is_undelivered As Nullable(Of Boolean)

        ''' <summary>
        ''' This navigation is filled through custom_message_id, and the map marks the link as
        ''' required with cascade delete.
        ''' </summary>
        Public Overridable Property CustomMessage As om_custom_message
    End Class
End Namespace
