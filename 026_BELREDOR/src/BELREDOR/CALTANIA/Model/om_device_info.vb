' Entity recording one device per row for a user: its access key, the previous key with its expiry
' date, login timestamps and an attempt count. is_mobile is nullable, so it may be unknown.
Namespace BELREDOR.CALTANIA.Model

    Public Class om_device_info

        Public Property device_info_id As Long
        Public Property user_id As Long

        Public Property device_id As String
        Public Property access_key As String
        Public Property device_info As String
        Public Property created_date As DateTime
        Public Property last_login_date As DateTime
        Public Property login_attempt_count As Long
        Public Property old_accesskey As String
        Public Property old_accesskey_expiry_date As DateTime
        Public Property is_mobile As System.Nullable(Of Boolean)

    End Class

End Namespace
