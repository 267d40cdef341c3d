Imports BELREDOR.CALTANIA

''' <summary>
''' The bodies of the server's notes steps (NotesActions, TaskActions): the client's SynchronizeNotes request
''' (020's form, over the server's notes) and the replies. Json.NET matches the names without case.
''' </summary>
Public Class SynchronizeNotes
    Public Property revision As Integer
    Public Property userid As Long
    Public Property notes As List(Of DTO.Notes)
    Public Property deletednotes As List(Of String)
End Class

Public Class NotesRevisionResponse
    Public Property Revision As Integer
End Class

Public Class NotesResponse
    Inherits NotesRevisionResponse
    Public Property Notes As List(Of DTO.Notes)
    Public Property DeletedNotes As List(Of String)
End Class

Public Class NotesBothResponse
    Public Property Revision As Integer
    Public Property Notes As List(Of DTO.Notes)
    Public Property SharedRevision As Integer
    Public Property SharedNotes As List(Of DTO.Notes)
End Class

Public Class NotesHistoryResponse
    Public Property Notes As List(Of DTO.NotesBackup)
End Class
