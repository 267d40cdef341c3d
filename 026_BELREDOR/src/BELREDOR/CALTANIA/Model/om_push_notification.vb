' Holds one user's register keys, operating system and online flag, with User pointing to
' om_user_master.
Namespace BELREDOR.CALTANIA.Model
Public Class om_push_notification

    Public Property push_notification_id As Long

    Public Property user_id As Long

    Public Property register_key As String

    Public Property operating_system As String

    ''' <summary>
    ''' Unlike the other dates here, updated_date is not nullable, so an unset value is
    ''' Date.MinValue, not Nothing.
    ''' </summary>
    Public Property updated_date As Date

    Public Property is_online As Boolean

    Public Property voice_register_key As String

    Public Overridable Property User As om_user_master
End Class
End Namespace
