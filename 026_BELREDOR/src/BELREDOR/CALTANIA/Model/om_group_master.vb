' Plain data record for a group, keyed by a Long group_id; its nullable flags and date may be
' Nothing, and nothing validates them.
Namespace BELREDOR.CALTANIA.Model
Public Class om_group_master
    Public Property group_id() As Long
    Public Property name() As String
    Public Property filter_type() As String
    Public Property hideoffline() As Boolean?
    Public Property block_file() As Boolean?
    Public Property company_id() As Long?
    Public Property updated_date() As DateTime?
    Public Property remote_desktop As Boolean?
    Public Property voice_chat As Boolean?
    Public Property video_chat As Boolean?
End Class
End Namespace
