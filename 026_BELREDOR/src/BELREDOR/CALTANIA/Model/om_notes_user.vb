' Links one user to a note with a role, an active flag and a per-user star; Notes points back to
' the note.
Namespace BELREDOR.CALTANIA.Model
Public Class om_notes_user
    Public Property note_user_id As Long
    Public Property note_id As Long
    Public Property user_id As Long
    Public Property role As String
    Public Property is_active As Boolean
    Public Property is_star As Boolean?
    Public Overridable Property Notes As om_notes

End Class
End Namespace
