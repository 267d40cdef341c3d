' Holds one escape message string keyed by escapemsg_id, with no logic.
Namespace OMDB.Model
Public Class om_escape_message

    Public Property escapemsg_id As Long
    Public Property escapemsg As String

End Class
End Namespace
