' Plain data carriers for sync results and note history. SharedNotesResultArg is what the shared
' sync returns. NotesHistoryResponse and NotesHistoryDetails are filled by Json.NET from the
' noteshistory reply, so their property names must match its JSON fields.
Imports OM.Packet
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB
Imports BELREDOR.User
Imports OM.Operations

Namespace BELREDOR.Plugin

Public Class SharedNotesResultArg
    Public Property Success As Boolean
    Public Property ModifiedNotes As String
End Class

Public Class NotesHistoryResponse
    Public Property notes As List(Of NotesHistoryDetails)
End Class

Public Class NotesHistoryDetails
    Public Property Title As String
    Public Property Description As String
    Public Property CreatedDate As Date
    Public Property LastModifiedBy As Nullable(Of Long)
End Class

Public Class SharedNotesSyncDetails
    Public Property RemoteServerID As Long
    Public Property LocalSharedRevision As Integer
    Public Property DbSharedNotes As List(Of Notes)
    ''' <summary>
    ''' Initialised on construction, so a new SharedNotesSyncDetails never has ResultArg set to
    ''' Nothing.
    ''' </summary>
    Public Property ResultArg As SharedNotesResultArg = New SharedNotesResultArg()
    Public Property DeletedSharedNotesExists As Boolean
End Class

End Namespace
