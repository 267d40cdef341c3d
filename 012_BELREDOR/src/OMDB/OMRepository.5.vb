' Reads, inserts and updates note rows through an OMEntities context. Each public method opens its
' own context on _connectionString and disposes it before returning. Queries are turned into DTO
' lists by AssingNotes. GetNotesList first collects the note ids shared with the user, using
' GetActiveNotesUserList on the same context. The read methods log any exception through DebugLog
' and return Nothing or False, while the write methods let exceptions propagate. Every write
' passes each DTO through ReplaceNotesNullValues before copying its fields.
Imports BELREDOR.OMDB.Entity

Namespace OMDB
Partial Public Class OMRepository
#Region "Notes Methods"
    ''' <summary>
    ''' Gets the notes userlist based on the userid provided
    ''' </summary>
    ''' <param name="userID">User ID as Long</param>
    ''' <returns>Array of Notes User List</returns>
    Private Function GetActiveNotesUserList(ByVal db As OMEntities, ByVal userID As Long, Optional ByVal displayName As String = "") As Long()
        ' A row matches when it is active and either its user_id is positive and equals userID, or
        ' its display name is non-empty and equals displayName. For example, userID 0 with
        ' displayName "" matches no row, so the result is an empty array.
        Return db.om_notes_user _
            .Where(Function(u) (u.user_id > 0 AndAlso u.user_id = userID OrElse (String.IsNullOrEmpty(u.user_display_name) = False AndAlso u.user_display_name = displayName)) AndAlso u.is_active = True) _
            .Select(Function(u) u.note_id) _
            .ToArray()
    End Function
    Public Function GetAllNotes(ByVal noteMessageIDs As String()) As List(Of DTO.Notes)
        Try
            Using db As New OMEntities(_connectionString)
                ' The id array becomes an IN filter on message_id. Unlike
                ' GetAllNotesByServerNoteID, deleted rows are not excluded here.
                Return AssingNotes(db.om_notes _
                                   .Where(Function(n) noteMessageIDs.Contains(n.message_id)))
            End Using
        Catch ex As Exception
            ' Any failure returns Nothing rather than an empty list, so callers must check for
            ' Nothing.
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function


    Public Function GetAllNotesByServerNoteID(ByVal serverNotesId As Long()) As List(Of DTO.Notes)
        Try
            Using db As New OMEntities(_connectionString)
                ' Only rows not flagged as deleted are returned, matched on server_note_id.
                Return AssingNotes(db.om_notes _
                                   .Where(Function(n) n.is_deleted = False AndAlso serverNotesId.Contains(n.server_note_id)))
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Gets the Notes List by userid
    ''' </summary>
    ''' <param name="userID">User ID as Long</param>
    ''' <returns>List of Notes DTO</returns>
    Public Function GetNotesList(ByVal userID As Long, Optional ByVal type As String = "", Optional ByVal displayName As String = "") As List(Of DTO.Notes)
        Try
            Using db As New OMEntities(_connectionString)
                ' The shared ids are read into an array first so the query below can use them in a
                ' Contains filter.
                Dim noteIds As Long() = GetActiveNotesUserList(db, userID, displayName)
                ' The default type "" also matches rows whose type is null, while any other type
                ' needs an exact match. A note qualifies if it is shared with the user or owned by
                ' a positive userID, and it is not deleted.
                Return AssingNotes(db.om_notes _
                                   .Where(Function(n) (n.type = type OrElse (type = "" AndAlso n.type Is Nothing)) AndAlso (noteIds.Contains(n.note_id) OrElse (n.user_id > 0 AndAlso n.user_id = userID)) AndAlso n.is_deleted = False))
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Checks if the Notes is already present in the database
    ''' </summary>
    ''' <param name="messageid">Message ID Unique key for notes as String</param>
    ''' <returns>True if exist else false</returns>
    Public Function CheckNotesExist(ByVal messageid As String) As Boolean
        Dim isExists As Boolean = False
        Try
            Using db As New OMEntities(_connectionString)
                ' If the query throws, isExists stays False, so a failure reads as "does not
                ' exist".
                isExists = (From u As Model.om_notes In db.om_notes
                           Where u.message_id = messageid
                           Select u).Count > 0
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
        Return isExists
    End Function
    ''' <summary>
    ''' Adds the Notes List to database
    ''' </summary>
    ''' <param name="notesList">Notes List as List of Notes</param>
    Public Sub AddNotes(ByVal notesList As List(Of DTO.Notes))
        ' An empty list returns at once without opening a context. A Nothing list throws at Count.
        If notesList.Count <> 0 Then
            Using db As New OMEntities(_connectionString)
                For Each note As DTO.Notes In notesList
                    ' Nulls are replaced before Left and the field copy read these values.
                    ReplaceNotesNullValues(note)
                    Dim insertNote As New Model.om_notes With {
                         .note_id = note.NoteID,
                         .title = Left(note.Title, 200),
                         .is_deleted = note.IsDeleted,
                         .last_modifiedby = note.LastModifiedBy,
                         .lastmodifieddate = note.LastModifiedDate,
                         .revision = note.Revision,
                         .user_id = note.UserID,
                         .xlocation = note.XLocation,
                         .ylocation = note.YLocation,
                         .stickywidth = note.StickyWidth,
                         .stickyheight = note.StickyHeight,
                         .stickycolor = note.StickyColor,
                         .is_stickynotes = note.IsStickyNotes,
                         .is_star = note.IsStar,
                         .is_lockedstickynotes = note.IsLockedStickyNotes,
                         .message_id = note.MessageID,
                         .msg_format = note.MsgFormat,
                         .description = note.Description,
                         .created_date = note.CreatedDate,
                         .type = note.Type,
                         .arg1 = note.Arg1,
                         .arg2 = note.Arg2,
                         .server_note_id = note.ServerNoteId,
                         .module_type = note.ModuleType,
                         .module_id = note.ModuleID,
                         .remote_server_id = note.RemoteServerID
                    }
                    ' Rows are only queued here. Nothing reaches the database until the single
                    ' SaveChanges below, which Entity Framework runs as one transaction, so one
                    ' bad note fails the whole batch.
                    db.AddToom_notes(insertNote)
                Next
                db.SaveChanges()
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Updates the Notes List Provided to Database
    ''' </summary>
    ''' <param name="notesList">Notes List as List of Notes</param>
    Public Sub UpdateNotes(ByVal notesList As List(Of DTO.Notes))
        If notesList.Count <> 0 Then
            Using db As New OMEntities(_connectionString)
                ' Automatic change detection is turned off so that editing many tracked entities
                ' does not rescan the context each time. Changed rows are marked Modified
                ' explicitly, and DetectChanges runs once before saving.
                db.Configuration.AutoDetectChangesEnabled = False
                ' Every note row is loaded and keyed by message_id. ToDictionary throws if two
                ' rows share a message_id.
                Dim localNotes As Dictionary(Of String, Model.om_notes) = db.om_notes.ToDictionary(Function(n) n.message_id)
                Dim lNote As Model.om_notes = Nothing
                For Each note As DTO.Notes In notesList
                    ReplaceNotesNullValues(note)
                    lNote = Nothing
                    ' A DTO whose MessageID has no stored row is skipped. It is neither inserted
                    ' nor reported.
                    localNotes.TryGetValue(note.MessageID, lNote)
                    If lNote IsNot Nothing Then
                        ' Only these columns are refreshed. Position, size, color, the sticky
                        ' flags, type, server_note_id and remote_server_id keep their stored
                        ' values.
                        lNote.title = Left(note.Title, 200)
                        lNote.description = note.Description
                        lNote.last_modifiedby = note.LastModifiedBy
                        lNote.lastmodifieddate = note.LastModifiedDate
                        lNote.revision = note.Revision
                        lNote.is_deleted = note.IsDeleted
                        lNote.is_star = note.IsStar
                        lNote.message_id = note.MessageID
                        lNote.user_id = note.UserID
                        lNote.created_date = note.CreatedDate
                        lNote.msg_format = note.MsgFormat
                        lNote.arg1 = note.Arg1
                        lNote.arg2 = note.Arg2
                        lNote.module_type = note.ModuleType
                        lNote.module_id = note.ModuleID
                        db.Entry(lNote).State = System.Data.Entity.EntityState.Modified
                        ' The stored note_id is written back to the DTO so the caller can see
                        ' which row was updated.
                        note.NoteID = lNote.note_id
                    End If
                Next
                db.ChangeTracker.DetectChanges()
                db.SaveChanges()
                ' This line runs only if SaveChanges succeeds. On an exception the setting is not
                ' restored, but the context is disposed anyway.
                db.Configuration.AutoDetectChangesEnabled = True
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Adds Note To Database
    ''' </summary>
    ''' <param name="note">Notes as DTO Notes</param>
    ''' <returns>Notes ID as Integer</returns>
    Public Function AddNote(ByVal note As DTO.Notes) As Integer
        ' There is no try block here, so database errors reach the caller. Nulls are replaced on
        ' the caller's DTO itself.
        ReplaceNotesNullValues(note)
        Using db As New OMEntities(_connectionString)
            Dim insertNote As New Model.om_notes With {
                 .note_id = note.NoteID,
                 .title = Left(note.Title, 200),
                 .is_deleted = note.IsDeleted,
                 .last_modifiedby = note.LastModifiedBy,
                 .lastmodifieddate = note.LastModifiedDate,
                 .revision = note.Revision,
                 .user_id = note.UserID,
                 .xlocation = note.XLocation,
                 .ylocation = note.YLocation,
                 .stickywidth = note.StickyWidth,
                 .stickyheight = note.StickyHeight,
                 .stickycolor = note.StickyColor,
                 .is_stickynotes = note.IsStickyNotes,
                 .is_star = note.IsStar,
                 .is_lockedstickynotes = note.IsLockedStickyNotes,
                 .message_id = note.MessageID,
                 .msg_format = note.MsgFormat,
                 .description = note.Description,
                 .created_date = note.CreatedDate,
                 .type = note.Type,
                 .arg1 = note.Arg1,
                 .arg2 = note.Arg2,
                 .module_type = note.ModuleType,
                 .module_id = note.ModuleID,
                 .remote_server_id = note.RemoteServerID
            }
            ' server_note_id is not set, so the new row keeps the entity's default for that
            ' column.
            db.AddToom_notes(insertNote)
            db.SaveChanges()
            ' After SaveChanges the entity's note_id holds the saved value. It is copied back to
            ' the DTO and also returned.
            note.NoteID = insertNote.note_id
            Return insertNote.note_id
        End Using
    End Function
#End Region
End Class
End Namespace
