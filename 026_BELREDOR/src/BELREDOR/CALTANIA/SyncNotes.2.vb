' Looks up one note for a user by message ID in the server database, drawing from notes the user
' owns and notes whose IDs appear in the list from GetNotesUserList, and returns it as a DTO.
Imports System.Data.Entity
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.CALTANIA.Model
Imports Newtonsoft.Json
Imports BELREDOR.CALTANIA.SyncNotesSqlQueries
Imports System.Transactions
Imports BELREDOR.CALTANIA.Entity
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports BELREDOR.CALTANIA.SyncTasksSqlQueries
Namespace BELREDOR.CALTANIA
Partial Class SyncNotes
#Region "Notes"

    ''' <summary>
    ''' Returns Nothing when neither source has a note with this message ID.
    ''' </summary>
    Public Function GetNote(userid As Long, msgID As String) As DTO.Notes
        Using db = New Entity.ServerDbContext(_connectionString)
            ' The note IDs are gathered first so the query below can test membership with
            ' Contains.
            Dim notesUserList = Me.GetNotesUserList(db, userid)
            ' Union merges owned and listed notes so a note in both appears once. Only active
            ' NotesUser rows go into INotesUser, and FirstOrDefault keeps a single match.
            Dim note = (From n In db.om_notes Where n.user_id = userid _
                        And n.message_id = msgID).Union(From n In db.om_notes Where notesUserList.Contains(n.note_id) _
                        And n.message_id = msgID).Select(Function(n) New DTO.Notes With {.NoteID = n.note_id,
                            .Title = n.title,
                            .Revision = n.revision,
                            .IsDeleted = n.is_deleted,
                            .IsStar = n.is_star,
                            .MessageID = n.message_id,
                            .UserID = n.user_id,
                            .CompanyID = n.company_id,
                            .LastModifiedBy = n.last_modifiedby,
                            .LastModifiedDate = n.lastmodifieddate,
                            .Description = n.description,
                            .MsgFormat = n.msg_format,
                            .CreatedDate = n.created_date,
                            .Type = n.type,
                            .Arg1 = n.arg1,
                            .Arg2 = n.arg2,
                            .ModuleType = n.module_type,
                            .ModuleID = n.module_id,
                            .INotesUser = n.NotesUser.Where(Function(nu) nu.is_active = True)
                        }).FirstOrDefault
            ' Runs even when note is Nothing, and before the context is disposed.
            Me.AssignNotesUser(note, False, Nothing)
            Return note
        End Using
    End Function

#End Region

End Class
End Namespace
