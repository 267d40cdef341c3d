' Manages note and settings rows through an Entity Framework context that each database method
' opens on _connectionString and disposes before returning. Note cleanup purges soft-deleted notes
' below a per-group revision threshold, and reminder cleanup removes every note whose type is "R".
' Reading notes runs AssingNotes, which projects rows to DTOs and passes them to AssignNotesUser,
' which fills nulls through ReplaceNotesNullValues and builds each note's user list. Settings are
' saved under one process-wide lock so that each type ends up as a single row.
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.Facade
Imports BELREDOR.OMDB.Model


Imports System.Data.Entity
Imports BELREDOR.OMDB.Respository.Views.ViewOutputs
Imports BELREDOR.OMDB.Respository.Views

Namespace OMDB
Partial Public Class OMRepository

    ''' <summary>
    ''' Splits notes into two groups, user_id above zero and user_id zero. For each group it takes
    ''' the highest revision among live notes as a threshold, and deleted notes below it are
    ''' removed. Returns True when neither group has a deleted revision above zero or when rows were
    ''' removed. Returns False when no deleted note fell below a threshold, and also after logging
    ''' an exception, since the Catch leaves the return value at its default.
    ''' </summary>
    Public Function DeleteUnwantedNotes() As Boolean
        Try
            Dim minNotesRevision As Long = 0
            Dim minNotesUserRevision As Long = 0
            Using omEntities As New OMEntities(_connectionString)
                ' DefaultIfEmpty(0) lets Max return 0 for a group with no matching rows instead of
                ' throwing.
                minNotesRevision = (From n In omEntities.om_notes Where n.user_id > 0 AndAlso n.is_deleted = False Select n.revision).DefaultIfEmpty(0).Max()
                Dim deletedNotesRevision As Long = (From n In omEntities.om_notes Where n.user_id > 0 AndAlso n.is_deleted Select n.revision).DefaultIfEmpty(0).Max()
                minNotesUserRevision = (From n In omEntities.om_notes Where n.user_id = 0 AndAlso n.is_deleted = False Select n.revision).DefaultIfEmpty(0).Max()
                Dim deletedNotesUserRevision As Long = (From n In omEntities.om_notes Where n.user_id = 0 And n.is_deleted Select n.revision).DefaultIfEmpty(0).Max()
                ' With no deleted revision above zero in either group there is nothing worth
                ' purging, so this counts as success without a further query.
                If deletedNotesRevision = 0 AndAlso deletedNotesUserRevision = 0 Then
                    Return True
                End If
                ' The filter below uses a strict less-than, so a tie between the newest live and
                ' newest deleted revisions raises the threshold by one to include them. For
                ' example, live max 12 and deleted max 12 give threshold 13 and remove deleted
                ' notes up to 12, while live max 10 and deleted max 12 remove only deleted notes
                ' below 10.
                If minNotesRevision = deletedNotesRevision Then minNotesRevision += 1
                If minNotesUserRevision = deletedNotesUserRevision Then minNotesUserRevision += 1

                ' Each row is tested against its own group's threshold, so the two groups are
                ' purged independently in one query.
                Dim notes As List(Of om_notes) = (From n In omEntities.om_notes Where n.is_deleted AndAlso ((n.revision < minNotesRevision AndAlso n.user_id > 0) OrElse (n.revision < minNotesUserRevision AndAlso n.user_id = 0))).ToList()
                If notes IsNot Nothing AndAlso notes.Count > 0 Then
                    For Each note As om_notes In notes
                        omEntities.om_notes.Remove(note)
                    Next
                    ' All removals are committed in a single SaveChanges call.
                    omEntities.SaveChanges()
                    Return True
                End If
                Return False
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Copies each entity's columns into a Notes DTO and carries the related notesusers rows in
    ''' INotesUser. AssignNotesUser then normalises nulls and builds the user lists. On an exception
    ''' it logs and returns Nothing.
    ''' </summary>
    Private Function AssingNotes(om_notes As IEnumerable(Of om_notes)) As List(Of BELREDOR.OMDB.DTO.Notes)
        Try
            Dim userNotes As List(Of Notes) = (From n In om_notes Select New Notes With {
                                                                 .NoteID = n.note_id,
                                                                    .UserID = n.user_id,
                                                                    .MessageID = n.message_id,
                                                                    .Title = n.title,
                                                                    .Description = n.description,
                                                                    .Revision = n.revision,
                                                                    .IsDeleted = n.is_deleted,
                                                                    .IsStickyNotes = n.is_stickynotes,
                                                                    .IsStar = n.is_star,
                                                                    .IsLockedStickyNotes = n.is_lockedstickynotes,
                                                                    .XLocation = n.xlocation,
                                                                    .YLocation = n.ylocation,
                                                                    .StickyColor = n.stickycolor,
                                                                    .StickyHeight = n.stickyheight,
                                                                    .StickyWidth = n.stickywidth,
                                                                    .LastModifiedBy = n.last_modifiedby,
                                                                    .LastModifiedDate = n.lastmodifieddate,
                                                                    .MsgFormat = n.msg_format,
                                                                    .CreatedDate = n.created_date,
                                                                    .Type = n.type,
                                                                    .Arg1 = n.arg1,
                                                                    .Arg2 = n.arg2,
                                                                    .ModuleType = n.module_type,
                                                                    .ModuleID = n.module_id,
                                                                    .ServerNoteId = n.server_note_id,
                                                                    .SnoozeTime = n.snooze_time,
                                                                    .RemoteServerID = n.remote_server_id,
                                                                    .INotesUser = n.notesusers
                                                                 }).ToList()
            AssignNotesUser(userNotes)
            Return (userNotes)
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs null replacement before building the user list for each note; a Nothing list is
    ''' ignored.
    ''' </summary>
    Private Sub AssignNotesUser(userNotes As List(Of Notes))
        If userNotes IsNot Nothing Then
            For Each note As Notes In userNotes
                ReplaceNotesNullValues(note)
                AssignNotesUser(note)
            Next
        End If
    End Sub

    ''' <summary>
    ''' NotesUserList is only set when INotesUser has at least one row; otherwise it keeps whatever
    ''' value it already had.
    ''' </summary>
    Private Sub AssignNotesUser(note As Notes)
        If note IsNot Nothing AndAlso note.INotesUser IsNot Nothing AndAlso note.INotesUser.Count <> 0 Then
            note.NotesUserList = (From u In note.INotesUser Select New NotesUser With {
                    .NoteUserID = u.note_user_id,
                    .NoteID = u.note_id,
                    .UserID = u.user_id,
                    .Role = u.role,
                    .IsStar = u.is_star,
                    .IsActive = u.is_active,
                    .UserDisplayName = u.user_display_name
                }).ToList()
        End If

    End Sub

    ''' <summary>
    ''' Fills each nullable flag, position, size and text field with False, 0 or an empty string so
    ''' callers can read them without null checks, and gives CreatedDate a fixed early date. Fields
    ''' not listed here, such as Title and Description, are left unchanged. Any exception is
    ''' swallowed without logging.
    ''' </summary>
    Public Sub ReplaceNotesNullValues(note As Notes)
        Try
            If note Is Nothing Then
                Return
            End If
            If note.LastModifiedBy Is Nothing Then
                note.LastModifiedBy = 0
            End If
            If note.IsDeleted Is Nothing Then
                note.IsDeleted = False
            End If
            If note.IsLockedStickyNotes Is Nothing Then
                note.IsLockedStickyNotes = False
            End If
            If note.IsStickyNotes Is Nothing Then
                note.IsStickyNotes = False
            End If
            If note.IsStar Is Nothing Then
                note.IsStar = False
            End If
            If note.XLocation Is Nothing Then
                note.XLocation = 0
            End If
            If note.YLocation Is Nothing Then
                note.YLocation = 0
            End If
            If note.StickyWidth Is Nothing Then
                note.StickyWidth = 0
            End If
            If note.StickyHeight Is Nothing Then
                note.StickyHeight = 0
            End If
            If note.StickyColor Is Nothing Then
                note.StickyColor = String.Empty
            End If
            If note.CreatedDate Is Nothing Then
                note.CreatedDate = #1/1/1900#
            End If
            If note.Type Is Nothing Then
                note.Type = String.Empty
            End If
            If note.Arg1 Is Nothing Then
                note.Arg1 = String.Empty
            End If
            If note.Arg2 Is Nothing Then
                note.Arg2 = String.Empty
            End If
            If note.ModuleType Is Nothing Then
                note.ModuleType = String.Empty
            End If
            If note.ModuleID Is Nothing Then
                note.ModuleID = 0
            End If
            If note.RemoteServerID Is Nothing Then
                note.RemoteServerID = 0
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes every note whose type is "R" and returns True if at least one was removed. Unlike
    ''' the other database methods it has no Try, so database errors reach the caller.
    ''' </summary>
    Public Function DeleteAllReminders() As Boolean
        Using omEntities As New OMEntities(_connectionString)
            Dim notes As List(Of om_notes) = (From n In omEntities.om_notes Where n.type = "R").ToList()
            If notes IsNot Nothing AndAlso notes.Count > 0 Then
                For Each note As om_notes In notes
                    omEntities.om_notes.Remove(note)
                Next
                omEntities.SaveChanges()
                Return True
            End If
            Return False
        End Using
    End Function

    ''' <summary>
    ''' Wraps a type/value pair in a Settings object, with the value cut to its first 100
    ''' characters, and saves it through SaveSettings. BigValue is not set here, and errors are
    ''' logged rather than thrown.
    ''' </summary>
    Public Sub SaveSettingstoDB(type As String, value As String)
        Try
            Dim _Settings As New Settings()
            _Settings.Type = type
            _Settings.Value = Left(value, 100)
            SaveSettings(_Settings)
            _Settings = Nothing
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared across all instances so concurrent saves within this process cannot interleave the
    ''' read, dedupe and write steps and create duplicate rows for a type.
    ''' </summary>
    Private Shared ReadOnly _saveSettingsLock As New Object()
    Public Function SaveSettings(sett As Settings) As Integer
        SyncLock _saveSettingsLock
            Using omEntities As New OMEntities(_connectionString)
                ' Ordering by settings_id makes the lowest id the row that survives. For example,
                ' rows 3, 7 and 9 for one type leave 3 updated and remove 7 and 9, with the
                ' removals committed by the following SaveChanges.
                Dim settingsList As List(Of om_settings) = (From g In omEntities.om_settings Where g.type = sett.Type Order By g.settings_id).ToList()
                Dim _settings As om_settings = settingsList.FirstOrDefault()
                If settingsList.Count > 1 Then
                    For index As Integer = 1 To settingsList.Count - 1 Step 1
                        omEntities.om_settings.Remove(settingsList(index))
                    Next
                End If
                If _settings Is Nothing Then
                    ' A new row takes the caller's SettingsID, and the id held after SaveChanges
                    ' is written back to sett so the caller sees the stored key.
                    _settings = New om_settings() With {
                            .settings_id = sett.SettingsID,
                            .type = sett.Type,
                            .value = Left(sett.Value, 100),
                            .big_value = sett.BigValue
                        }
                    omEntities.AddToom_settings(_settings)
                    omEntities.SaveChanges()
                    sett.SettingsID = _settings.settings_id

                Else
                    _settings.value = Left(sett.Value, 100)
                    _settings.big_value = sett.BigValue
                    ' Marking the entry Modified makes SaveChanges write value and big_value even
                    ' when they are unchanged.
                    omEntities.Entry(_settings).State = EntityState.Modified
                    omEntities.SaveChanges()

                End If
                ' Returns the id of the single remaining row for the type as an Integer.
                Return CInt(_settings.settings_id)
            End Using
        End SyncLock
    End Function


End Class
End Namespace
