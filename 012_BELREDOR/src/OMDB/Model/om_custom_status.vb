' Holds one custom status record as four plain auto-properties with no validation.
Namespace OMDB.Model
Public Class om_custom_status

    Public Property cusstatus_id As Long
    Public Property status As String
    Public Property replymsg As String
    Public Property chatwindow As String

End Class
End Namespace
