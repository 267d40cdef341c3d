' Reads note records from the server database for one connection string. Each public method opens
' its own ServerDbContext in a Using block, runs its query and disposes the context before
' returning, so no context is shared between calls. The access check merges notes a user owns with
' notes listed for that user by GetNotesUserList, and the single-note lookup projects an entity
' row into a Notes object before AssignNotesUser fills it further.
Imports System.Data.Entity
Imports System.DirectoryServices.AccountManagement
Imports System.Transactions
Imports Newtonsoft.Json
Imports BELREDOR.CALTANIA.Model
Imports BELREDOR.CALTANIA.Entity
Imports BELREDOR.CALTANIA.DTO

Namespace BELREDOR.CALTANIA
    Partial Friend Class SyncNotes
        ''' <summary>
        ''' Set once by the constructor and used to open a fresh context in every method.
        ''' </summary>
        Private _connectionString As String
        Private ReadOnly _updatePointsLock As Object = New Object()

        Public Sub New(ByVal connectionString As String)
            _connectionString = connectionString
        End Sub

        Public Function CheckNotesExist(ByVal userid As Long, ByVal messageid As String) As Boolean
            Using model As New ServerDbContext(_connectionString)
                Dim notesIDs = GetNotesUserList(model, userid)
                ' Union merges the owned-note query with the shared-note query and removes rows
                ' found by both, so a note that is owned and also listed is counted once; only
                ' whether the count passes zero matters to the caller.
                Dim entry = model.om_notes.Where(Function(n) n.user_id = userid And n.message_id = messageid).Union(model.om_notes.Where(Function(n) notesIDs.Contains(n.note_id) And n.message_id = messageid)).Count
                Return entry > 0 'Return true if the user has access to the notes
            End Using
        End Function

        Public Function GetNote(ByVal noteID As Long) As Notes
            Using model As New ServerDbContext(_connectionString)
                ' The projection copies the columns into Notes and keeps only NotesUser rows whose
                ' is_active is True; FirstOrDefault gives Nothing when no note has this ID.
                Dim objNotes As Notes = model.om_notes.Where(Function(n) n.note_id = noteID).Select(Function(n) New Notes With {
                                                                                           .NoteID = n.note_id,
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
                ' Runs while the context is still open, after the projection has already run, and
                ' receives objNotes even when it is Nothing.
                AssignNotesUser(objNotes, False, Nothing)
                Return objNotes
            End Using
        End Function

    End Class
End Namespace
