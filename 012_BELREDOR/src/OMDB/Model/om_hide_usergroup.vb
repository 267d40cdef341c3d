' Pairs a user_id with a groupname under filter_id, with no logic.
Namespace OMDB.Model
Public Class om_hide_usergroup

    Public Property filter_id As Long
    Public Property user_id As Long
    Public Property groupname As String

End Class
End Namespace
