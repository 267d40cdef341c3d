' Links one note to one user with a role and an active flag; notes refers to the parent om_notes,
' whose notesusers collection holds such links.
Namespace OMDB.Model
Public Class om_notes_user
    Public Property note_user_id As Long
    Public Property note_id As Long
    Public Property user_id As Long
    Public Property role As String
    Public Property is_active As Boolean
    Public Property user_display_name As String

    Public Overridable Property notes As om_notes

    Public Property is_star As Nullable(Of Boolean)

End Class
End Namespace
