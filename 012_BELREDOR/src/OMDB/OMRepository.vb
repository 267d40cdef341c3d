' Part of a repository class that reads and writes a local database through an Entity Framework
' context created fresh in each call from a shared connection string. Photo, chat room photo and
' preset message work goes straight to that context. Most reminder calls are handed to a shared
' IReminder implementation, which receives this repository as its first argument so it can call
' back into it. Most of those wrappers catch exceptions, log them and return Nothing or a default,
' but some let exceptions reach the caller. Both Shared fields need values before any call reaches
' them.
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.Model
Imports BELREDOR.OMDB.DTO
Imports System.Data
Imports System.Data.Entity

Namespace OMDB
Partial Public Class OMRepository

    ''' <summary>
    ''' Shared across all instances; each method opens its own OMEntities with it inside a Using or
    ''' Finally, so no context or tracked entity survives between calls.
    ''' </summary>
    Private Shared _connectionString As String
    ''' <summary>
    ''' Shared reminder implementation that does the reminder work. If it is Nothing, wrappers
    ''' inside Try log the NullReferenceException and return Nothing, while wrappers without Try
    ''' throw it to the caller.
    ''' </summary>
    Private Shared _iReminder As IReminder
    ''' <summary>
    ''' Removes only the first photo row found for the server user. It returns True whether or not a
    ''' row existed, and query or save errors are not caught.
    ''' </summary>
    Public Function DeletePhoto(ByVal serverUserID As Integer) As Boolean
        Using context As New Entity.OMEntities(_connectionString)
            Dim p = (From g In context.om_user_photo Where g.server_user_id = serverUserID).FirstOrDefault
            If p IsNot Nothing Then
                context.om_user_photo.Remove(p)
                context.SaveChanges()
            End If
        End Using
        Return True
    End Function

    Public Function DeleteChatRoomPhoto(ByVal roomkey As String) As Boolean
        Using context As New Entity.OMEntities(_connectionString)
            ' A room can be found by either its original key or its new key, so callers may pass
            ' either one.
            Dim p = (From g In context.om_chatroom Where g.chatroom_key = roomkey Or g.chatroom_new_key = roomkey).FirstOrDefault
            If p IsNot Nothing Then
                ' Clears the photo reference but keeps the chat room row, unlike DeletePhoto,
                ' which removes its row.
                p.photo_key = ""
                ' Setting the state to Modified marks every property as changed, so the update
                ' writes all columns, not just photo_key.
                context.Entry(p).State = EntityState.Modified
                context.SaveChanges()
            End If
        End Using
        Return True
    End Function

    Private Function GeneratePhotoKey(ByVal userID As Integer) As String
        ' The key is "U", the user ID, then month, day, 12-hour hour, minute and second. For user
        ' 42 at 15:07:09 on 5 March it gives "U420305030709". Because the hour is on a 12-hour
        ' clock and the year is left out, 03:07:09 gives the same key.
        Return String.Format("U{0}{1}", userID, Now().ToString("MMddhhmmss", System.Globalization.CultureInfo.InvariantCulture))
    End Function

#Region "Reminder By AddOn"
    ''' <summary>
    ''' Reads every reminder row for all users, building each DTO inside the query. ToList runs
    ''' before the context is disposed. On error, callers get Nothing rather than an empty list.
    ''' </summary>
    Public Function GetReminders() As List(Of BELREDOR.OMDB.DTO.Reminder)
        Try
            Using context As New Entity.OMEntities(_connectionString)
                Return (From s In context.om_reminder Select New BELREDOR.OMDB.DTO.Reminder With {
                                .ReminderID = s.reminder_id,
                                .Clear = s.clear,
                                .Application = s.application,
                                .Details = s.details,
                                .HostIp = s.hostIp,
                                .Rdate = s.rdate,
                                .Key = s.key,
                                .Title = s.title,
                                .Type = s.type,
                                .IsSent = s.is_sent,
                                .Users = s.users,
                                .Repeat = s.repeat,
                                .Repeat_option = s.repeat_option,
                                .ReminderTime = s.reminder_time}).ToList()
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try

    End Function

    Public Function GetReminders(ByVal userID As Long) As List(Of BELREDOR.OMDB.DTO.Reminder)
        Try
            Return _iReminder.GetReminders(Me, userID)
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function

    Public Function GetReminder(ByVal reminderID As Long) As BELREDOR.OMDB.DTO.Reminder
        Try
            Return _iReminder.GetReminder(Me, reminderID)
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function

    Public Function GetReminderByMessageID(ByVal messageID As String) As BELREDOR.OMDB.DTO.Reminder
        Try
            Return _iReminder.GetReminderByMessageID(Me, messageID)
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function

    Public Function GetReminderByArg1(ByVal arg1 As String) As BELREDOR.OMDB.DTO.Reminder
        Try
            Return _iReminder.GetReminderByArg1(Me, arg1)
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function

    Public Function GetReminderByModuleID(ByVal moduleType As String, ByVal moduleID As Long) As BELREDOR.OMDB.DTO.Reminder
        Try
            Return _iReminder.GetReminderByModuleID(Me, moduleType, moduleID)
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Maps a note into the Reminder shape. Arg1 and Arg2 carry the repeat settings, IsStickyNotes
    ''' is reused as IsSent, and the user list is flattened to text. It is the reverse of
    ''' AssignFromReminderArg.
    ''' </summary>
    Private Function AssignToReminderArg(ByVal n As BELREDOR.OMDB.DTO.Notes) As BELREDOR.OMDB.DTO.Reminder
        If n Is Nothing Then
            Return Nothing
        End If

        Return New BELREDOR.OMDB.DTO.Reminder With {.ReminderID = n.NoteID, .ReminderTime = n.CreatedDate, .Details = n.Description,
                                              .Key = n.MessageID, .Title = n.Title, .Type = n.MsgFormat, .IsSent = n.IsStickyNotes,
                                              .Users = ConvertArrayToString(n.NotesUserList), .Repeat = n.Arg1,
                                              .Repeat_option = n.Arg2, .IsDeleted = n.IsDeleted}
    End Function

    ''' <summary>
    ''' Builds a note of type "R" with Revision -1. UserID gets the caller only when Users is empty;
    ''' otherwise it is 0 and ownership moves into NotesUserList. For example, Users "7;9" with
    ''' userID 3 gives UserID 0 and the list 7 R, 9 R, 3 O. IIf returns Object, hence CLng.
    ''' </summary>
    Private Function AssignFromReminderArg(ByVal userID As Long, ByVal r As BELREDOR.OMDB.DTO.Reminder) As BELREDOR.OMDB.DTO.Notes
        Return New BELREDOR.OMDB.DTO.Notes With {.NoteID = r.ReminderID, .CreatedDate = r.ReminderTime, .Description = r.Details,
                                                                                 .MessageID = r.Key, .Title = r.Title, .MsgFormat = r.Type, .Type = "R", .IsStickyNotes = r.IsSent,
                                                                                 .Revision = -1, .Arg1 = r.Repeat, .Arg2 = r.Repeat_option,
                                                                                 .UserID = CLng(IIf(String.IsNullOrEmpty(r.Users), userID, 0)),
                                                                                 .NotesUserList = Me.ConvertStringToArray(userID, r.Users), .IsDeleted = False}
    End Function

    ''' <summary>
    ''' Owner entries (role "O") are left out, so a round trip drops the owner that
    ''' ConvertStringToArray added. The list 7 R, 9 R, 3 O becomes "7;9". A Nothing list gives an
    ''' empty string.
    ''' </summary>
    Private Function ConvertArrayToString(ByVal notesUserList As List(Of BELREDOR.OMDB.DTO.NotesUser)) As String
        If notesUserList Is Nothing Then
            Return String.Empty
        Else
            Return String.Join(";", (From u In notesUserList Where u.Role <> "O" Select u.UserID).ToArray())
        End If
    End Function

    Private Function ConvertStringToArray(ByVal userID As Long, ByVal users As String) As List(Of BELREDOR.OMDB.DTO.NotesUser)
        If Not String.IsNullOrEmpty(users) Then
            ' Splits on semicolons and keeps only entries whose Val is above zero, so blanks, "0"
            ' and text without leading digits are dropped. Each kept entry becomes a recipient
            ' with role "R".
            Dim userList = (From u In Split(users, ";") Where Val(u) > 0 Select New BELREDOR.OMDB.DTO.NotesUser With {.UserID = CLng(u), .Role = "R", .IsActive = True}).ToList()
            ' The current user is added as owner only if not already listed. If the user appears
            ' in the string, the entry stays a recipient with role "R".
            If (From u In userList Where u.UserID = userID).Count = 0 Then
                userList.Add(New BELREDOR.OMDB.DTO.NotesUser With {.UserID = userID, .Role = "O", .IsActive = True})
            End If
            Return userList
        End If

        ' An empty or Nothing users string gives Nothing, not an empty list, so a note built from
        ' it has no user list.
        Return Nothing
    End Function
#End Region

    Public Function GetReminder(ByVal userID As Long, ByVal startDate As Date, ByVal endDate As Date) As List(Of BELREDOR.OMDB.DTO.Reminder)
        Try
            Return _iReminder.GetReminder(Me, userID, startDate, endDate)
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function

    Public Function GetReminder(ByVal userID As Long, ByVal dt As Date) As List(Of BELREDOR.OMDB.DTO.Reminder)
        Try
            ' Passes the same date as both start and end of the range.
            Return GetReminder(userID, dt, dt)
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function

    Public Function GetOfflineReminder(ByVal userID As Long) As List(Of BELREDOR.OMDB.DTO.Reminder)
        Try
            Return _iReminder.GetOfflineReminder(Me, userID)
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function

    Public Function GetReminderforDate(ByVal userID As Long, ByVal key As String) As BELREDOR.OMDB.DTO.Reminder
        Try
            Return _iReminder.GetReminderforDate(Me, userID, key)
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function

    Public Function GetReminderforValue(ByVal userID As Long, ByVal key As String) As BELREDOR.OMDB.DTO.Reminder
        Try
            Return _iReminder.GetReminderforValue(Me, userID, key)
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try

    End Function

    Public Function GetActiveReminderCount(ByVal userID As Long) As Long
        ' Unlike most reminder wrappers, this has no Try, so implementation errors reach the
        ' caller.
        Return _iReminder.GetActiveReminderCount(Me, userID)
    End Function

    Public Function AddReminder(ByVal userID As Long, ByVal remind As BELREDOR.OMDB.DTO.Reminder) As Long
        Try
            Return _iReminder.AddReminder(Me, userID, remind)
        Catch ex As Exception
            ' After logging, the function ends without a Return, so the caller receives 0.
            DebugLog.LogData(ex)
        End Try
    End Function

    Public Function UpdateIsSentInReminder(ByVal [key] As String) As Boolean
        ' The update wrappers and ClearAllReminderSnoozeTimes have no Try, so their failures
        ' propagate.
        Return _iReminder.UpdateIsSentInReminder(Me, [key])
    End Function

    Public Function UpdateDateInReminder(ByVal [key] As String, ByVal newkey As String) As Boolean
        Return _iReminder.UpdateDateInReminder(Me, [key], newkey)
    End Function

    Public Function UpdateReminder(ByVal userID As Long, ByVal [key] As String, ByVal remind As BELREDOR.OMDB.DTO.Reminder) As Boolean
        Return _iReminder.UpdateReminder(Me, userID, [key], remind)
    End Function

    Public Function UpdateReminderSnoozeTime(ByVal [key] As String, ByVal snoozeTime As Date) As Boolean
        Return _iReminder.UpdateReminderSnoozeTime(Me, [key], snoozeTime)
    End Function

    Public Function UpdateReminderSnoozeTime(ByVal [keys] As String(), ByVal snoozeTime As Date) As Boolean
        ' Array overload that hands every key to the implementation in one call with a single
        ' snooze time.
        Return _iReminder.UpdateReminderSnoozeTime(Me, [keys], snoozeTime)
    End Function

    Public Sub ClearAllReminderSnoozeTimes()
        _iReminder.ClearAllReminderSnoozeTimes(Me)
    End Sub

    Public Sub DeleteOldReminder(ByVal userID As Long, ByVal dt As Date)
        Try
            _iReminder.DeleteOldReminder(Me, userID, dt)
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub

    Public Sub DeleteReminder(ByVal userID As Long, ByVal [key] As String, Optional ByVal reminderID As Long = 0)
        Try
            _iReminder.DeleteReminder(Me, userID, [key], reminderID)
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub

    Public Sub DeleteReminderByModuleID(ByVal userID As Long, ByVal moduleType As String, ByVal moduleID As Long)
        Try
            _iReminder.DeleteReminderByModuleID(Me, userID, moduleType, moduleID)
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub

    Public Sub DeleteReminderByArg1(ByVal userID As Long, ByVal arg1 As String)
        Try
            _iReminder.DeleteReminderByArg1(Me, userID, arg1)
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This overload removes every reminder for every user with raw SQL. The keyed overload above
    ''' deletes selectively through the implementation.
    ''' </summary>
    Public Sub DeleteReminder()
        Try
            Dim sql As String = "DELETE FROM om_reminder"

            Me.ExecuteSqlCommand(sql)
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub

    Public Sub MoveReminderToNotes(ByVal curUserID As Long)
        Try
            _iReminder.MoveReminderToNotes(Me, curUserID)
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub

#Region "PresetMessages"

    ''' <summary>
    ''' Looks the row up by its current text. It returns True after saving. When no row matches, the
    ''' function ends without a Return and yields False.
    ''' </summary>
    Public Function UpdatePresetMessage(ByVal premsg As String, ByVal shortcutkey As String, ByVal instant As String) As Boolean
        Using context As New OMEntities(_connectionString)
            Dim p = (From u In context.om_preset_message Where u.presetmsg = premsg).FirstOrDefault

            If p IsNot Nothing Then
                ' Text is cut to 200 characters, the same limit AddPresetMsg applies.
                p.presetmsg = Left(premsg, 200)
                p.shortcut = shortcutkey
                p.instantsend = instant
                context.Entry(p).State = EntityState.Modified
                context.SaveChanges()
                Return True
            End If
        End Using
    End Function

    Public Function DeletePresetMessages() As Boolean
        Try
            ' Format with no placeholders returns the statement unchanged. Errors are swallowed
            ' without logging and reported only as False.
            Dim sql = String.Format("delete from om_preset_message")
            ExecuteSqlCommand(sql)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetPresetMessages() As List(Of BELREDOR.OMDB.DTO.PresetMessage)
        Try
            Using context As New Entity.OMEntities(_connectionString)
                ' Unlike the reminder readers, errors here are not logged; callers only see
                ' Nothing.
                Return (From s In context.om_preset_message
                        Select New BELREDOR.OMDB.DTO.PresetMessage With {.PresetMsgID = s.presetmsg_id,
                               .PresetMsg = s.presetmsg,
                                .ShortcutKey = s.shortcut,
                               .InstantSend = s.instantsend}).ToList()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function GetPresetMsg(ByVal skey As String) As BELREDOR.OMDB.DTO.PresetMessage
        Dim currentPresetMessage As BELREDOR.OMDB.DTO.PresetMessage
        Using context As New Entity.OMEntities(_connectionString)
            ' Returns the first preset whose shortcut equals skey, or Nothing if none does. Query
            ' errors are not caught.
            currentPresetMessage = (From n In context.om_preset_message Where n.shortcut = skey
                                    Select New BELREDOR.OMDB.DTO.PresetMessage With {.PresetMsgID = n.presetmsg_id,
                                       .PresetMsg = n.presetmsg,
                                        .ShortcutKey = n.shortcut,
                                       .InstantSend = n.instantsend}).FirstOrDefault()
        End Using

        Return currentPresetMessage
    End Function

    Public Sub AddPresetMsg(ByVal Preset As BELREDOR.OMDB.DTO.PresetMessage)
        ' Disposal in Finally does the same job as a Using block, so the context is released even
        ' when the save throws.
        Dim context As New OMEntities(_connectionString)
        Try
            ' The ID comes from the DTO as given, and the text is capped at 200 characters before
            ' the insert.
            Dim presetmsg As New om_preset_message With {.presetmsg_id = Preset.PresetMsgID,
                                               .presetmsg = Left(Preset.PresetMsg, 200),
                                                .shortcut = Preset.ShortcutKey,
                                               .instantsend = Preset.InstantSend}
            context.AddToom_preset_message(presetmsg)
            context.SaveChanges()
        Finally
            If context IsNot Nothing Then
                DirectCast(context, IDisposable).Dispose()
            End If
        End Try
    End Sub

#End Region

End Class
End Namespace
