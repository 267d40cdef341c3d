Namespace BELREDOR.CALTANIA
''' <summary>
''' The notes reads of the server's notes steps (024 NotesActions, NotesHelper), handed on to SyncNotes.
''' </summary>
Partial Public Class LSDb
    ''' <summary>The user's own or shared note with this message id, with its active users.</summary>
    Public Function GetNote(userID As Long, messageID As String) As DTO.Notes
        Return New SyncNotes(_connectionString).GetNote(userID, messageID)
    End Function

    Public Function GetNotesList(userID As Long) As List(Of DTO.Notes)
        Return New SyncNotes(_connectionString).GetNotesList(userID)
    End Function

    Public Function GetNotesGreaterThanRevision(userID As Long, revision As Integer) As List(Of DTO.Notes)
        Return New SyncNotes(_connectionString).GetNotesGreaterThanRevision(userID, revision)
    End Function

    Public Function GetSharedNotesGreaterThanRevision(userID As Long, revision As Integer, Optional isRemoteServer As Boolean = False) As List(Of DTO.Notes)
        Return New SyncNotes(_connectionString).GetSharedNotesGreaterThanRevision(userID, revision, isRemoteServer)
    End Function

    Public Function GetSharedNotesListByUserID(userID As Long, Optional isRemoteServer As Boolean = False) As List(Of DTO.Notes)
        Return New SyncNotes(_connectionString).GetSharedNotesListByUserID(userID, isRemoteServer)
    End Function

    Public Function GetDeletedShareNotes(userID As Long) As List(Of String)
        Return New SyncNotes(_connectionString).GetDeletedShareNotes(userID)
    End Function
End Class
End Namespace
