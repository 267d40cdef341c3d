' Holds one group message row: its key, sender, message_id, group_key, date and body. It also
' carries the om_group_message_user rows that point back to it.
Namespace BELREDOR.CALTANIA.Model
    Public Class om_group_message
        Public Property group_message_id As Long
        Public Property from_id As Nullable(Of Long)
        Public Property message_id As String

        Public Property group_key As String
        Public Property message_date As Nullable(Of DateTime)
        Public Property message As String
        ''' <summary>
        ''' The collection is created empty up front, so code can add recipients right after New
        ''' without a null check.
        ''' </summary>
        Public Overridable Property GroupMessageUser() As ICollection(Of om_group_message_user) = New HashSet(Of om_group_message_user)
    End Class
End Namespace
