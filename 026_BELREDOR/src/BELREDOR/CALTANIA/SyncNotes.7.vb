' Persists notes to the om_notes table through ServerDbContext, and every public method opens its
' own context from _connectionString. AddNote maps the incoming note onto a new row, saves it, and
' hands the generated id back. The two UpdateNote overloads find an existing row, by type and
' message id or by note id. They call KeepBackup before overwriting it, so the previous title and
' text land in om_notes_backup. Trashing and deleting stamp a revision one past the company's
' highest shared revision, which the GetMaxRevision lookups supply from a separate context.
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.CALTANIA.Entity
Imports BELREDOR.CALTANIA.Model


Namespace BELREDOR.CALTANIA
Partial Class SyncNotes

    Public Function AddNote(ByVal note As Notes) As Integer
        Using dbEntities As New ServerDbContext(_connectionString)
            ' A missing created date becomes 1 Jan 1900, and the default is also left on the
            ' caller's note. The ToString/CDate round trip uses the current culture and the
            ' default format, which drops fractions of a second, so 10:15:30.750 is stored as
            ' 10:15:30.
            If Not note.CreatedDate.HasValue Then
                note.CreatedDate = #01/01/1900#
            End If
            Dim createddate As String = note.CreatedDate.ToString
            ' The modification time comes from the server clock, not from the note, and note_id is
            ' left unset for the database to generate.
            Dim om_note As om_notes = New om_notes With {.title = note.Title, .is_deleted = note.IsDeleted, .is_star = note.IsStar, .last_modifiedby = note.LastModifiedBy, .lastmodifieddate = Now, .revision = note.Revision, .user_id = note.UserID, .company_id = note.CompanyID,
            .message_id = note.MessageID, .msg_format = note.MsgFormat, .description = note.Description,
                .created_date = CDate(createddate), .type = note.Type, .arg1 = note.Arg1, .arg2 = note.Arg2, .module_type = note.ModuleType, .module_id = note.ModuleID}
            dbEntities.AddToom_notes(om_note)
            dbEntities.SaveChanges()
            ' SaveChanges fills note_id with the generated key, and it is copied back onto the
            ' caller's note as well as returned.
            note.NoteID = om_note.note_id
            Return om_note.note_id
        End Using

    End Function


    Public Function UpdateNote(ByVal userId As Long, ByVal note As Notes) As Boolean
        Try
            Using dbEntities As New ServerDbContext(_connectionString)
                ' A row matches when its type equals the incoming type, or when the stored type is
                ' null and the incoming one is null or empty. For example, Type "" finds a row
                ' whose type is Nothing, while Type "x" finds only rows typed "x". Only the first
                ' match is updated.
                Dim dbNote = dbEntities.om_notes.Where(Function(n) ((n.type = note.Type) OrElse (n.type Is Nothing AndAlso String.IsNullOrEmpty(note.Type))) AndAlso (n.message_id = note.MessageID)).FirstOrDefault
                If Not dbNote Is Nothing Then
                    ' This must run before the fields are copied, because KeepBackup compares the
                    ' row's current title and description with the note's. Once they are
                    ' overwritten they always match, and no history row would be written.
                    KeepBackup(dbEntities, dbNote, note)
                    If Not note.CreatedDate.HasValue Then
                        note.CreatedDate = #01/01/1900#
                    End If
                    Dim createddate As String = note.CreatedDate.ToString
                    dbNote.title = note.Title
                    dbNote.description = note.Description
                    dbNote.msg_format = note.MsgFormat
                    dbNote.last_modifiedby = note.LastModifiedBy
                    dbNote.lastmodifieddate = Now
                    dbNote.revision = note.Revision
                    dbNote.is_deleted = note.IsDeleted
                    dbNote.is_star = note.IsStar
                    ' Besides the fields the other overload copies, this one rewrites message_id
                    ' with the value it matched on. Neither overload changes company_id or type.
                    dbNote.message_id = note.MessageID
                    dbNote.user_id = note.UserID
                    dbNote.created_date = CDate(createddate)
                    dbNote.arg1 = note.Arg1
                    dbNote.arg2 = note.Arg2
                    dbNote.module_type = note.ModuleType
                    dbNote.module_id = note.ModuleID
                    note.NoteID = dbNote.note_id
                    ' Marking the entity Modified makes the save write every mapped column, not
                    ' only the ones whose values changed.
                    dbEntities.Entry(dbNote).State = System.Data.Entity.EntityState.Modified
                    dbEntities.SaveChanges()
                    Return True
                End If
            End Using
        Catch ex As Exception
            ' Any failure, including one from SaveChanges, is logged, and the method falls through
            ' to False, the same result as when no row matches.
            DebugLog.Write(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' This overload has no handler, so database errors reach the caller, and it returns False only
    ''' when no row has the note's id.
    ''' </summary>
    Public Function UpdateNote(ByVal note As Notes) As Boolean
        Using dbEntities As New ServerDbContext(_connectionString)
            Dim dbNote = dbEntities.om_notes.Where(Function(n) n.note_id = note.NoteID).FirstOrDefault
            If Not dbNote Is Nothing Then
                KeepBackup(dbEntities, dbNote, note)
                If Not note.CreatedDate.HasValue Then
                    note.CreatedDate = #01/01/1900#
                End If
                Dim createddate As String = note.CreatedDate.ToString
                dbNote.title = note.Title
                dbNote.description = note.Description
                dbNote.last_modifiedby = note.LastModifiedBy
                dbNote.lastmodifieddate = Now
                dbNote.revision = note.Revision
                dbNote.is_deleted = note.IsDeleted
                dbNote.is_star = note.IsStar
                dbNote.user_id = note.UserID
                dbNote.msg_format = note.MsgFormat
                dbNote.user_id = note.UserID
                dbNote.created_date = CDate(createddate)
                dbNote.arg1 = note.Arg1
                dbNote.arg2 = note.Arg2
                dbNote.module_type = note.ModuleType
                dbNote.module_id = note.ModuleID
                note.NoteID = dbNote.note_id
                dbEntities.Entry(dbNote).State = System.Data.Entity.EntityState.Modified
                dbEntities.SaveChanges()
                Return True
            End If
        End Using
        Return False
    End Function

    ''' <summary>The note as it stands goes to its history (om_notes_backup) before its title or text is overwritten.</summary>
    Private Shared Sub KeepBackup(dbEntities As ServerDbContext, dbNote As om_notes, note As Notes)
        ' The backup is skipped only when both title and description are unchanged, so a change to
        ' msg_format alone leaves no history row.
        If dbNote.title = note.Title AndAlso dbNote.description = note.Description Then Return
        ' The history row is dated with the replaced version's last modification time, or now when
        ' that is null, and a null title is stored as an empty string.
        dbEntities.AddToom_notes_backup(New om_notes_backup With {.note_id = dbNote.note_id, .title = If(dbNote.title, ""), .description = dbNote.description,
            .msg_format = dbNote.msg_format, .created_date = If(dbNote.lastmodifieddate, Now), .last_modified_by = dbNote.last_modifiedby})
    End Sub

    ''' <summary>
    ''' Trashing blanks the title, description and format of each listed note instead of removing
    ''' rows, and leaves is_deleted untouched. Ids with no row are ignored.
    ''' </summary>
    Public Function UpdateTrashNotes(ByVal companyID As Long, ByVal userID As Long, ByVal notesIDs() As Long) As Boolean
        Using dbEntities As New ServerDbContext(_connectionString)
            ' Computed once, so every trashed note gets the same revision: one past the company's
            ' highest shared revision. That lookup uses its own context and returns -1 when the
            ' company has no shared notes, making the revision 0.
            Dim maxRev As Long = GetMaxRevisionOfSharedNotes(companyID) + 1
            ' An empty id array matches no rows, so the loop does nothing and SaveChanges has
            ' nothing to write, yet True is still returned.
            Dim dbNotes = dbEntities.om_notes.Where(Function(n) notesIDs.Contains(n.note_id)).ToList
            If Not dbNotes Is Nothing Then
                For Each dbNote As om_notes In dbNotes
                    dbNote.title = String.Empty
                    dbNote.description = String.Empty
                    dbNote.msg_format = String.Empty
                    dbNote.last_modifiedby = userID
                    dbNote.lastmodifieddate = Now
                    dbNote.revision = maxRev
                    dbEntities.Entry(dbNote).State = System.Data.Entity.EntityState.Modified
                Next
                ' All the blanked notes are written by this single SaveChanges call.
                dbEntities.SaveChanges()
                Return True
            End If
        End Using
        Return False
    End Function

    Public Function GetMaxRevision(ByVal userid As Long) As Integer
        Dim max As Integer = -1
        Try
            Using dbEntities As New ServerDbContext(_connectionString)
                ' Returns -1 when the user has no notes; database errors propagate to the caller.
                max = dbEntities.om_notes.Where(Function(n) n.user_id = userid).Select(Function(n) n.revision()).Max
                Return max
            End Using
        Catch ex As InvalidOperationException
            ' Max over no rows throws InvalidOperationException, and since max was never
            ' reassigned, the -1 set above is what comes back.
            Return max
        End Try
    End Function

    Public Function GetMaxRevisionOfSharedNotesByUserID(ByVal userid As Long) As Integer
        Dim max As Integer = -1
        Try
            Using dbEntities As New ServerDbContext(_connectionString)
                Dim users = GetNotesUserList(dbEntities, userid)
                ' Shared notes are those stored with user_id 0. Returns -1 when the user has none;
                ' database errors propagate to the caller.
                max = dbEntities.om_notes.Where(Function(n) users.Contains(n.note_id) AndAlso n.user_id = 0).Select(Function(n) n.revision()).Max
                Return max
            End Using
        Catch ex As InvalidOperationException
            Return max
        End Try
    End Function

    Public Function GetMaxRevisionOfSharedNotes(ByVal companydID As Long) As Integer
        Dim max As Integer = -1
        Try
            Using dbEntities As New ServerDbContext(_connectionString)
                ' Shared notes are those stored with user_id 0. Returns -1 when the company has
                ' none; database errors propagate to the caller.
                max = dbEntities.om_notes.Where(Function(n) n.company_id = companydID AndAlso n.user_id = 0).Select(Function(n) n.revision()).Max
                Return max
            End Using
        Catch ex As InvalidOperationException
            Return max
        End Try
    End Function

    ''' <summary>
    ''' Sets or clears the is_deleted flag rather than removing the row, so passing False restores a
    ''' note. The result is True both when the note was updated and when no note had that id.
    ''' </summary>
    Public Function DeleteNoteByNoteID(ByVal companyID As Long, ByVal noteID As Long, ByVal userId As Long, ByVal isDeleted As Boolean) As Boolean
        Using dbEntities As New ServerDbContext(_connectionString)
            Dim note = dbEntities.om_notes.Where(Function(n) n.note_id = noteID).FirstOrDefault
            If Not note Is Nothing Then
                note.last_modifiedby = userId
                note.lastmodifieddate = Now
                note.is_deleted = isDeleted
                ' The lookup runs in its own context and sees only committed rows, so this note's
                ' pending change does not count toward the maximum.
                note.revision = GetMaxRevisionOfSharedNotes(companyID) + 1
                dbEntities.SaveChanges()
            End If
            Return True
        End Using
    End Function


End Class
End Namespace
