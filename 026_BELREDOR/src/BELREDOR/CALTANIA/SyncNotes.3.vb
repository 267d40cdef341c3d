' Reads notes from the server database and shapes them into Notes objects. GetNoteByModule finds
' one user's note tied to a module, GetNextNotesCreatedTime builds a time-ordered list for one day
' with ConvertToTempDate supplying each note's sort time, and GetNotesCount counts live notes of a
' type. Each public method opens its own ServerDbContext from the shared _connectionString and
' disposes it before returning.
Imports BELREDOR.CALTANIA.Model
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.CALTANIA.Entity

Namespace BELREDOR.CALTANIA
Partial Friend Class SyncNotes
    ''' <summary>
    ''' Matches user, module type and module ID together and takes the first row, or Nothing when
    ''' none matches; INotesUser carries only active note-user rows.
    ''' </summary>
    Public Function GetNoteByModule(userID As Long, moduleType As String, moduleID As Long) As Notes
        Using db As New ServerDbContext(_connectionString)
            Dim user_list = GetNotesUserList(db, userID)
            Dim note As Notes = db.om_notes.Where(Function(n) n.user_id = userID AndAlso n.module_type = moduleType AndAlso n.module_id = moduleID).Select(Function(n) New Notes() With {.NoteID = n.note_id,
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
                                                                                                  .INotesUser = n.NotesUser.Where(Function(nu) nu.is_active = True)}).FirstOrDefault()
            ' Runs before db is disposed, and note may be Nothing here when no row matched.
            AssignNotesUser(note, False, Nothing)
            Return note
        End Using
    End Function
    ''' <summary>
    ''' Returns non-deleted notes of the type created at or after dt, plus any whose Arg1 is "1"
    ''' whatever their date, ordered by TempDate; on any error it logs and returns Nothing.
    ''' </summary>
    Public Function GetNextNotesCreatedTime(type As String, dt As Date) As List(Of Notes)
        Try
            ' One minute before the next midnight: for dt at 14:30, MaxDate is 23:59 on that same
            ' day.
            Dim MaxDate = DateAdd(DateInterval.Minute, -1, DateAdd(DateInterval.Day, 1, dt.Date))
            Using db As New ServerDbContext(_connectionString)
                ' ToArray ends the database query so the following Select can call
                ' ConvertToTempDate, a .NET method the LINQ provider cannot turn into SQL; the
                ' later Where then drops notes whose TempDate is past MaxDate unless Arg1 is "1".
                Return db.om_notes.Where(Function(n) n.type = type AndAlso n.is_deleted = False AndAlso (n.created_date >= dt OrElse n.arg1 = "1")).
                             ToArray().
                             Select(Function(n) New Notes() With {.NoteID = n.note_id,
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
                                                                  .TempDate = ConvertToTempDate(n.created_date, dt),
                                                                  .Type = n.type,
                                                                  .Arg1 = n.arg1,
                                                                  .Arg2 = n.arg2,
                                                                  .ModuleType = n.module_type,
                                                                  .ModuleID = n.module_id}).
                             ToList().
                             Where(Function(n) n.TempDate <= MaxDate OrElse n.Arg1 = "1").
                             OrderBy(Function(n) n.TempDate).
                             ToList()
            End Using
        Catch ex As Exception
            ' After logging, the function reaches its end without a Return, so callers receive
            ' Nothing.
            DebugLog.Write(ex)
        End Try
    End Function
    ''' <summary>
    ''' Gives a minute-precision sort time: a null date becomes 1/1/1900 so it sorts first, a date
    ''' after curDate keeps its own day, and any other date keeps only its hour and minute, moved
    ''' onto today's date from Now.
    ''' </summary>
    Private Function ConvertToTempDate(dt As Nullable(Of DateTime), curDate As Date) As DateTime
        Dim temp As New DateTime(1900, 1, 1)
        If dt.HasValue Then
            temp = dt.Value
            If temp > curDate Then
                ' Example: 16:45:30 on curDate's day, with curDate at 14:00, becomes 16:45:00 that
                ' day.
                temp = New DateTime(temp.Year, temp.Month, temp.Day, temp.Hour, temp.Minute, 0)
            Else
                ' Example: 08:15 on an earlier day becomes 08:15 today, so a note with Arg1 "1"
                ' sorts by its time of day; a date exactly equal to curDate also lands here.
                temp = New DateTime(Now.Year, Now.Month, Now.Day, temp.Hour, temp.Minute, 0)
            End If
        End If
        Return temp
    End Function
    Public Function GetNotesCount(type As String) As Long
        Using db As New ServerDbContext(_connectionString)
            ' Same type and deletion filter as GetNextNotesCreatedTime, without its date or Arg1
            ' conditions.
            Return db.om_notes.Where(Function(n) n.type = type AndAlso n.is_deleted = False).Count()
        End Using
    End Function
    ''' <summary>
    ''' Works on the caller's open context and keeps inactive links, since is_active is not checked.
    ''' </summary>
    Private Function GetNotesUserList(db As ServerDbContext, userID As Long) As Long()
        Return db.om_notes_user.Where(Function(u) u.user_id = userID).Select(Function(u) u.note_id).ToArray()
    End Function
End Class
End Namespace
