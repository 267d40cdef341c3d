' Holds one API key record: its name, key string, permission text, comments, template, and an
' optional company id and default flag.
Namespace BELREDOR.CALTANIA.Model
Public Class om_api
    Public Property api_key_id As Long
    Public Property company_id As Long?
    Public Property name As String
    Public Property api_key As String
    Public Property permissions As String
    Public Property comments As String
    Public Property is_default As Boolean?
    Public Property template As String

End Class
End Namespace
