Imports System.Data.Entity
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.Model

Namespace OMDB
Partial Public Class OMRepository

#Region " cTor "
    ''' <summary>
    ''' Opens the SQLite file at dbPath; the first use of a new file creates its tables.
    ''' </summary>
    Public Sub New(ByVal dbPath As String)
        _connectionString = String.Format("Data Source={0}", dbPath)
        _iReminder = New NotesReminder
        Call (New Provider.InstallService).Initialize()
    End Sub
#End Region

#Region " Chat room helpers "
    Private Function GetChatRoom(ByVal ctx As OMEntities, ByVal roomKey As String) As ChatRoom
        Return GetChatRooms(ctx, {roomKey}).FirstOrDefault
    End Function

    Private Function GetChatRooms(ByVal ctx As OMEntities, ByVal roomKeys() As String) As List(Of ChatRoom)
        Dim chatRooms As List(Of ChatRoom) = ctx.om_chatroom.Where(Function(c) roomKeys.Contains(c.chatroom_key) OrElse roomKeys.Contains(c.chatroom_new_key)).Select(Function(c) New ChatRoom() With {
            .ChatRoomID = c.chatroom_id, .ChatRoomKey = c.chatroom_key, .ChatRoomName = c.chatroom_name,
            .NewChatRoomName = c.chatroom_new_name, .NewChatRoomKey = c.chatroom_new_key, .ChatRoomNotification = c.chatroom_Notification,
            .UpdatedDate = c.updated_date, .LeaveRoom = c.leave_room, .AdminOnlyChat = c.admin_only_chat,
            .LastMessageDate = c.last_message_date, .PhotoKey = c.photo_key, .IsRemoteServer = c.is_remote_server,
            .RemoteServerID = c.remote_server_id, .IsActive = c.is_active, .LastMessageId = c.last_message_id,
            .PinMessage = c.pin_message, .DraftMessage = c.draft_message}).ToList()
        ReplaceChatRoomNullValues(chatRooms)
        Return chatRooms
    End Function

    Private Function GetChatRoomUsers(ByVal ctx As OMEntities, ByVal roomID As Integer) As List(Of ChatRoomUser)
        Return GetChatRoomUsers(ctx, New Long() {roomID})
    End Function

    Private Function GetChatRoomUsers(ByVal ctx As OMEntities, ByVal roomIDs() As Long) As List(Of ChatRoomUser)
        Return (From u In ctx.om_chatroom_user Where roomIDs.Contains(u.chatroom_id)
                Select New ChatRoomUser With {.ChatRoomID = u.chatroom_id, .ChatRoomUserID = u.chatroom_user_id, .ServerUserID = u.server_user_id,
                                              .Role = u.role, .IsActive = u.is_active, .UserDisplayName = u.user_display_name}).ToList()
    End Function

    Public Function GetChatRoomUsersByKey(ByVal roomKey As String) As List(Of ChatRoomUser)
        Try
            Using ctx As New OMEntities(_connectionString)
                Return GetChatRoomUsers(ctx, GetChatRooms(ctx, {roomKey}).Select(Function(c) c.ChatRoomID).ToArray())
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owners ("O") and admins ("A") of the room.
    ''' </summary>
    Public Function GetChatRoomAdminUsersByKey(ByVal roomKey As String) As List(Of ChatRoomUser)
        Dim users = GetChatRoomUsersByKey(roomKey)
        If users Is Nothing Then Return Nothing
        Return users.Where(Function(u) u.Role = "O" OrElse u.Role = "A").ToList()
    End Function
#End Region

#Region " Custom group users "
    ''' <summary>
    ''' Members of one custom group, or of all groups when customGroupID is 0.
    ''' </summary>
    Public Function GetCustomGroupUsers(Optional ByVal customGroupID As Integer = 0) As List(Of CustomGroupUser)
        Try
            Using context As New OMEntities(_connectionString)
                Return (From cgu In context.om_custom_group_user_new
                        Where customGroupID = 0 OrElse cgu.custom_group_id = customGroupID
                        Select New CustomGroupUser With {.CustomGroupID = cgu.custom_group_id, .CustomGroupUserID = cgu.custom_group_user_id,
                                                         .GroupName = cgu.group_name, .ServerUserID = cgu.server_user_id,
                                                         .ChatroomKey = cgu.chatroom_key, .IsActive = cgu.is_active}).ToList()
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function
#End Region

#Region " Notes users "
    Public Function GetNotesUserList(ByVal noteID As Long) As List(Of NotesUser)
        Try
            Using db As New OMEntities(_connectionString)
                Return (From u In db.om_notes_user Where u.note_id = noteID
                        Select New NotesUser With {.NoteUserID = u.note_user_id, .NoteID = u.note_id, .UserID = u.user_id, .Role = u.role,
                                                   .IsStar = u.is_star, .IsActive = u.is_active, .UserDisplayName = u.user_display_name}).ToList()
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The user's role on the note: the role of their active share row, "O" when the note is
    ''' their own, else an empty string.
    ''' </summary>
    Public Function GetRoleOfNotes(ByVal noteID As Long, ByVal userID As Long, Optional ByVal displayName As String = "") As String
        Try
            Using db As New OMEntities(_connectionString)
                Dim noteRole As String = (From u In db.om_notes_user
                                      Where u.note_id = noteID AndAlso u.is_active = True AndAlso (u.user_id > 0 AndAlso u.user_id = userID OrElse (String.IsNullOrEmpty(u.user_display_name) = False AndAlso u.user_display_name = displayName))
                                      Select u.role).FirstOrDefault()
                If String.IsNullOrEmpty(noteRole) AndAlso db.om_notes.Any(Function(n) n.note_id = noteID AndAlso n.user_id > 0 AndAlso n.user_id = userID) Then noteRole = "O"
                Return If(noteRole, String.Empty)
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Shared reminders (notes of type "R" kept for their user list) that have lost every user row
    ''' get the current user back as owner.
    ''' </summary>
    Public Sub AddMissingSharedReminderUsers(ByVal curUserID As Long)
        Try
            Using db As New OMEntities(_connectionString)
                Dim noteIDs = (From n In db.om_notes Where n.type = "R" AndAlso n.user_id = 0 AndAlso Not n.notesusers.Any() Select n.note_id).ToList()
                For Each noteID In noteIDs
                    db.AddToom_notes_user(New om_notes_user With {.note_id = noteID, .user_id = curUserID, .role = "O", .is_active = True, .is_star = False})
                Next
                db.SaveChanges()
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub
#End Region

#Region " IReminder "
    ''' <summary>
    ''' Reminders are kept as notes of type "R" (see AssignFromReminderArg); the old om_reminder
    ''' table is only read to move its rows over.
    ''' </summary>
    Private Class NotesReminder
        Implements IReminder

        Private Shared Function Reminders(ByVal omdb As OMRepository, ByVal userID As Long) As List(Of Reminder)
            Return omdb.GetNotesList(userID, "R").Select(Function(n) ToReminder(omdb, n)).ToList()
        End Function

        ''' <summary>The reminder a note of type "R" keeps, with the snooze time that UpdateReminderSnoozeTime stores on the note.</summary>
        Private Shared Function ToReminder(ByVal omdb As OMRepository, ByVal n As Notes) As Reminder
            If n Is Nothing OrElse n.Type <> "R" Then Return Nothing
            Dim r As Reminder = omdb.AssignToReminderArg(n)
            r.SnoozeTime = n.SnoozeTime
            Return r
        End Function

        Public Function GetReminders(omdb As OMRepository, userID As Long) As List(Of Reminder) Implements IReminder.GetReminders
            Return Reminders(omdb, userID)
        End Function

        Public Function GetReminder(omdb As OMRepository, reminderID As Long) As Reminder Implements IReminder.GetReminder
            Return ToReminder(omdb, omdb.GetNote(reminderID))
        End Function

        Public Function GetReminder(omdb As OMRepository, userID As Long, dt As Date) As List(Of Reminder) Implements IReminder.GetReminder
            Return GetReminder(omdb, userID, dt, dt)
        End Function

        Public Function GetReminder(omdb As OMRepository, userID As Long, startDate As Date, endDate As Date) As List(Of Reminder) Implements IReminder.GetReminder
            Return Reminders(omdb, userID).Where(Function(r) r.ReminderTime.Date >= startDate.Date AndAlso r.ReminderTime.Date <= endDate.Date).ToList()
        End Function

        Public Function GetReminderByMessageID(omdb As OMRepository, messageID As String) As Reminder Implements IReminder.GetReminderByMessageID
            Return ToReminder(omdb, omdb.GetNoteByMessageID(messageID))
        End Function

        Public Function GetReminderByArg1(omdb As OMRepository, arg1 As String) As Reminder Implements IReminder.GetReminderByArg1
            Return ToReminder(omdb, omdb.GetNoteByArg1(arg1))
        End Function

        Public Function GetReminderByModuleID(omdb As OMRepository, moduleType As String, moduleID As Long) As Reminder Implements IReminder.GetReminderByModuleID
            Return ToReminder(omdb, omdb.GetNoteByModuleID(moduleType, moduleID))
        End Function

        ''' <summary>
        ''' Reminders whose time has come but that were never shown.
        ''' </summary>
        Public Function GetOfflineReminder(omdb As OMRepository, userID As Long) As List(Of Reminder) Implements IReminder.GetOfflineReminder
            Return Reminders(omdb, userID).Where(Function(r) r.IsSent = False AndAlso r.ReminderTime <= Now).ToList()
        End Function

        Public Function GetReminderforDate(omdb As OMRepository, userID As Long, key As String) As Reminder Implements IReminder.GetReminderforDate
            Return Reminders(omdb, userID).FirstOrDefault(Function(r) r.Key = key)
        End Function

        Public Function GetReminderforValue(omdb As OMRepository, userID As Long, key As String) As Reminder Implements IReminder.GetReminderforValue
            Return Reminders(omdb, userID).FirstOrDefault(Function(r) r.Title = key)
        End Function

        Public Function GetActiveReminderCount(omdb As OMRepository, userID As Long) As Long Implements IReminder.GetActiveReminderCount
            Return Reminders(omdb, userID).LongCount(Function(r) r.IsSent = False)
        End Function

        Public Function AddReminder(omdb As OMRepository, userID As Long, remind As Reminder) As Long Implements IReminder.AddReminder
            Dim note As Notes = omdb.AssignFromReminderArg(userID, remind)
            Dim noteID As Long = omdb.AddNote(note)
            If note.NotesUserList IsNot Nothing Then omdb.AddNotesUser(noteID, note.NotesUserList)
            Return noteID
        End Function

        Public Function UpdateIsSentInReminder(omdb As OMRepository, key As String) As Boolean Implements IReminder.UpdateIsSentInReminder
            omdb.UpdateStickyNotes(key, True)
            Return True
        End Function

        Public Function UpdateDateInReminder(omdb As OMRepository, key As String, newkey As String) As Boolean Implements IReminder.UpdateDateInReminder
            Dim note As Notes = omdb.GetNoteByMessageID(key)
            If note Is Nothing Then Return False
            note.MessageID = newkey
            Return omdb.UpdateNote(note)
        End Function

        ''' <summary>
        ''' The reminder stored under key takes the values of remind and its user list.
        ''' </summary>
        Public Function UpdateReminder(omdb As OMRepository, userID As Long, key As String, remind As Reminder) As Boolean Implements IReminder.UpdateReminder
            Dim stored As Notes = omdb.GetNoteByMessageID(key)
            If stored Is Nothing Then Return False
            Dim note As Notes = omdb.AssignFromReminderArg(userID, remind)
            note.NoteID = stored.NoteID
            note.ModuleType = stored.ModuleType
            note.ModuleID = stored.ModuleID
            If Not omdb.UpdateNote(note) Then Return False
            Return omdb.AddNotesUser(note.NoteID, note.NotesUserList)
        End Function

        Public Function UpdateReminderSnoozeTime(omdb As OMRepository, key As String, snoozeTime As Date) As Boolean Implements IReminder.UpdateReminderSnoozeTime
            Return omdb.UpdateNotesSnoozeTime(key, snoozeTime)
        End Function

        Public Function UpdateReminderSnoozeTime(omdb As OMRepository, messageIDs() As String, snoozeTime As Date) As Boolean Implements IReminder.UpdateReminderSnoozeTime
            Return omdb.UpdateNotesSnoozeTime(messageIDs, snoozeTime)
        End Function

        Public Sub ClearAllReminderSnoozeTimes(omdb As OMRepository) Implements IReminder.ClearAllReminderSnoozeTimes
            omdb.ClearAllNotesSnoozeTimes()
        End Sub

        ''' <summary>
        ''' Drops rows of the old om_reminder table dated before dt, ahead of MoveReminderToNotes.
        ''' </summary>
        Public Sub DeleteOldReminder(omdb As OMRepository, userID As Long, dt As Date) Implements IReminder.DeleteOldReminder
            Using db As New OMEntities(_connectionString)
                db.Database.ExecuteSqlCommand("DELETE FROM om_reminder WHERE reminder_time < @p0", dt)
            End Using
        End Sub

        Public Sub DeleteReminder(omdb As OMRepository, userID As Long, key As String, reminderID As Long) Implements IReminder.DeleteReminder
            omdb.DeleteNote(key, CInt(userID), reminderID)
        End Sub

        Public Sub DeleteReminderByModuleID(omdb As OMRepository, userID As Long, moduleType As String, moduleID As Long) Implements IReminder.DeleteReminderByModuleID
            omdb.DeleteNoteByModuleID(userID, moduleType, moduleID)
        End Sub

        Public Sub DeleteReminderByArg1(omdb As OMRepository, userID As Long, arg1 As String) Implements IReminder.DeleteReminderByArg1
            omdb.DeleteNote(String.Empty, CInt(userID), 0, arg1)
        End Sub

        ''' <summary>
        ''' Copies each om_reminder row not yet among the notes into a reminder note, then empties
        ''' om_reminder.
        ''' </summary>
        Public Sub MoveReminderToNotes(omdb As OMRepository, curUserID As Long) Implements IReminder.MoveReminderToNotes
            Dim oldReminders = omdb.GetReminders()
            If oldReminders Is Nothing OrElse oldReminders.Count = 0 Then Return
            For Each r In oldReminders
                r.ReminderID = 0
                If omdb.GetNoteByMessageID(r.Key) Is Nothing Then AddReminder(omdb, curUserID, r)
            Next
            omdb.DeleteReminder()
        End Sub
    End Class
#End Region

End Class
End Namespace
