' Plain record of a server id, app code, action string and update date; unset Long and Date fields
' read as zero and Date.MinValue.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.ComponentModel.DataAnnotations

Namespace BELREDOR.CALTANIA.Model
Public Class om_sync
    Public Property sync_id As Long
    Public Property server_id As Long
    Public Property updated_date As Date
    Public Property app_code As String
    Public Property action As String
End Class
End Namespace
