' These methods change existing rows of the om_notes table. Each call opens its own OMEntities
' context on _connectionString, looks rows up by message id or note id, edits fields and saves
' before the context is disposed. The snooze methods only touch rows whose type is "R". Functions
' report whether a row was found. UpdateStarNotes, ClearAllNotesSnoozeTimes and the two-argument
' UpdateStickyNotes log exceptions through DebugLog instead of throwing.
Imports System.Data.Entity
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.Model
Imports System.Web


Imports System.Data.Common
Imports System.Data.Linq
Imports System.Data.SqlClient

Namespace OMDB
Partial Public Class OMRepository


    ''' <summary>
    ''' ReplaceNotesNullValues runs on the caller's object before any field is copied into the row.
    ''' </summary>
    Public Function UpdateNote(ByVal note As Notes) As Boolean
        ReplaceNotesNullValues(note)

        Using db As OMEntities = New OMEntities(_connectionString)
            ' A row qualifies by MessageID when that is non-empty, or by NoteID when it is above
            ' zero. For example, MessageID "" with NoteID 5 matches only note_id 5. With both
            ' unset, nothing matches and False is returned.
            Dim n As om_notes = (From notes In db.om_notes Where (String.IsNullOrEmpty(note.MessageID) = False AndAlso (notes.message_id = note.MessageID)) OrElse (note.NoteID > 0 AndAlso notes.note_id = note.NoteID)).FirstOrDefault()
            If n IsNot Nothing Then
                ' Left caps the stored title at 200 characters, so a 250-character title keeps its
                ' first 200. Shorter titles pass through whole.
                n.title = Left(note.Title, 200)
                n.description = note.Description
                n.last_modifiedby = note.LastModifiedBy
                n.lastmodifieddate = note.LastModifiedDate
                n.revision = note.Revision
                n.is_deleted = note.IsDeleted
                n.message_id = note.MessageID
                n.user_id = note.UserID
                n.created_date = note.CreatedDate
                n.msg_format = note.MsgFormat
                n.arg1 = note.Arg1
                n.arg2 = note.Arg2
                n.module_type = note.ModuleType
                n.module_id = note.ModuleID
                n.is_star = note.IsStar
                db.Entry(n).State = EntityState.Modified
                ' Writes the row's id back into the caller's object, so a note found by MessageID
                ' comes back with its NoteID.
                note.NoteID = n.note_id
                db.SaveChanges()
                Return True
            End If
            Return False

        End Using
    End Function

    ''' <summary>
    ''' Edits only the first note with this message id. Its revision is set to -1, as
    ''' UpdateNotesCreatedTime does.
    ''' </summary>
    Public Function UpdateStickyNotesMessage(ByVal notekey As String, ByVal msgg As String) As Boolean
        Using db As OMEntities = New OMEntities(_connectionString)
            Dim note As om_notes = (From u In db.om_notes Where u.message_id = notekey).FirstOrDefault()
            If note IsNot Nothing Then
                note.description = msgg
                note.revision = -1
                db.Entry(note).State = System.Data.Entity.EntityState.Modified
                db.SaveChanges()
                Return True
            End If
            Return False
        End Using

    End Function

    ''' <summary>
    ''' When no row matches, SaveChanges still runs with nothing to write. Errors are logged and
    ''' swallowed, so the caller gets no signal of failure.
    ''' </summary>
    Public Sub UpdateStarNotes(ByVal noteID As Integer, ByVal isStar As Boolean)
        Try
            Using db As OMEntities = New OMEntities(_connectionString)
                Dim notes As om_notes = (From g In db.om_notes Where g.note_id = CType(noteID, Long)).FirstOrDefault()

                If notes IsNot Nothing Then
                    notes.is_star = isStar
                End If
                ' No Entry state is set here. The is_star change is picked up by the context's
                ' change tracking because the row was loaded by this same context.
                db.SaveChanges()
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the given revision as is, unlike the setters that force -1.
    ''' </summary>
    Public Function UpdateNoteRevision(ByVal noteID As Long, ByVal revisionID As Long) As Boolean
        Using db As OMEntities = New OMEntities(_connectionString)
            Dim note As om_notes = (From n In db.om_notes Where n.note_id = noteID).FirstOrDefault()
            If note IsNot Nothing Then
                note.revision = revisionID
                db.Entry(note).State = System.Data.Entity.EntityState.Modified
                db.SaveChanges()
                Return True
            End If
            Return False
        End Using
    End Function

    Public Function UpdateNotesSnoozeTime(ByVal messageID As String, ByVal snoozeTime As DateTime) As Boolean

        Using db As OMEntities = New OMEntities(_connectionString)
            ' A note with this message id but another type is ignored, and False is returned.
            Dim note As om_notes = (From n In db.om_notes Where (n.type = "R" AndAlso n.message_id = messageID)).FirstOrDefault()
            If note IsNot Nothing Then
                note.snooze_time = snoozeTime
                db.Entry(note).State = System.Data.Entity.EntityState.Modified
                db.SaveChanges()
                Return True
            End If
            Return False
        End Using

    End Function

    Public Function UpdateNotesSnoozeTime(ByVal messageIDs As String(), ByVal snoozeTime As DateTime) As Boolean

        Using db As OMEntities = New OMEntities(_connectionString)
            ' Contains becomes a set test in the query. An empty array matches nothing and the
            ' method returns False. All matched rows are saved together by the single SaveChanges.
            Dim notes As List(Of om_notes) = (From n In db.om_notes Where (n.type = "R" AndAlso messageIDs.Contains(n.message_id))).ToList()
            If notes IsNot Nothing AndAlso notes.Count > 0 Then

                For Each note In notes
                    note.snooze_time = snoozeTime
                    db.Entry(note).State = System.Data.Entity.EntityState.Modified
                Next
                db.SaveChanges()
                Return True
            End If
            Return False
        End Using
    End Function

    Public Sub ClearAllNotesSnoozeTimes()
        Try
            ' Resets every snooze later than the current time, as formatted by
            ' Common.ConvertFullDate, to 1900-01-01. Snoozes already in the past are left as they
            ' are.
            Dim query As String = String.Format("update om_notes set snooze_time='1900-01-01' where snooze_time > '{0}'", Common.ConvertFullDate(Now))
            ExecuteSqlCommand(query)
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Sets position, size and lock state of the first note with this message id.
    ''' </summary>
    Public Function UpdateStickyNotes(ByVal notekey As String, ByVal issticky As Boolean, ByVal x As Integer, ByVal y As Integer, ByVal swidth As Integer, ByVal sheight As Integer, ByVal scolor As String, ByVal islockedsticky As Boolean) As Boolean
        Using db As OMEntities = New OMEntities(_connectionString)
            Dim note As om_notes = (From u In db.om_notes Where u.message_id = notekey).FirstOrDefault()
            If note IsNot Nothing Then
                With note
                    .is_stickynotes = issticky
                    .is_lockedstickynotes = islockedsticky
                    .xlocation = x
                    .ylocation = y
                    .stickywidth = swidth
                    .stickyheight = sheight
                    ' An empty scolor keeps the note's existing colour.
                    If Not scolor.Equals("") Then
                        .stickycolor = scolor
                    End If
                End With
                db.Entry(note).State = System.Data.Entity.EntityState.Modified
                db.SaveChanges()
                Return True
            End If
            Return False
        End Using
    End Function

    Public Sub UpdateStickyNotes(ByVal messageID As String, ByVal isSticky As Boolean)
        Try
            Using db As OMEntities = New OMEntities(_connectionString)
                ' Unlike the eight-argument overload, every row sharing the message id is updated,
                ' not just the first.
                Dim notes As om_notes() = (From n In db.om_notes Where (n.message_id = messageID)).ToArray()
                If notes IsNot Nothing AndAlso notes.Count > 0 Then
                    For Each note In notes
                        note.is_stickynotes = isSticky
                        db.Entry(note).State = System.Data.Entity.EntityState.Modified
                    Next
                    db.SaveChanges()
                End If
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try


    End Sub


    ''' <summary>
    ''' Returns nothing and has no Catch, so database errors reach the caller, and a missing note
    ''' passes silently.
    ''' </summary>
    Public Sub UpdateNotesCreatedTime(ByVal messageID As String, ByVal createdTime As DateTime)

        Using db As OMEntities = New OMEntities(_connectionString)
            Dim note As om_notes = (From n In db.om_notes Where (n.message_id = messageID)).FirstOrDefault()
            If note IsNot Nothing Then
                note.created_date = createdTime
                note.revision = -1 'update during next sync cycle
                db.Entry(note).State = System.Data.Entity.EntityState.Modified
                db.SaveChanges()
            End If
        End Using

    End Sub


End Class
End Namespace
