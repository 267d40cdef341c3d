' Stores a saved copy of a note's title, description and format, with its creation date.
Namespace BELREDOR.CALTANIA.DTO
    Public Class NotesBackup

        Public Property NoteBackupID As Long

        Public Property NoteID As Long

        Public Property Title As String

        Public Property Description As String

        Public Property MsgFormat As String

        Public Property CreatedDate As Date

        ''' <summary>
        ''' Both nullable fields may be Nothing; BackupInterval carries no unit here.
        ''' </summary>
        Public Property LastModifiedBy As Nullable(Of Long)

        Public Property BackupInterval As Nullable(Of Integer)
    End Class
End Namespace
