' Entity placing a user in an om_custom_group through custom_group_id, with an is_active flag and
' a chatroom key.
Namespace BELREDOR.CALTANIA.Model

    Public Class om_custom_group_user

        Public Property custom_group_user_id As Long
        Public Property custom_group_id As Long
        Public Property user_id As Long
        Public Property group_name As String
        Public Property chatroom_key As String
        Public Property is_active As Boolean

#Region "Application"

        ''' <summary>
        ''' Overridable so EF can substitute a lazy-loading proxy that fetches the owning group.
        ''' </summary>
        Public Overridable Property CustomGroup As BELREDOR.CALTANIA.Model.om_custom_group

#End Region



    End Class

End Namespace
