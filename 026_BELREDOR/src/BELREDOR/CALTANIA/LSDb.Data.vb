Namespace BELREDOR.CALTANIA
''' <summary>
''' Notes, custom groups, photos, departments and the server's other look-ups, written from the
''' server's callers (024). The notes members hand on to SyncNotes, which is Friend to this
''' assembly.
''' </summary>
Partial Public Class LSDb

#Region "Notes"

    Private ReadOnly Property Notes As SyncNotes
        Get
            Return New SyncNotes(_connectionString)
        End Get
    End Property

    Public Function GetMaxRevision(userID As Long) As Integer
        Return Notes.GetMaxRevision(userID)
    End Function

    Public Function GetMaxRevisionOfSharedNotesByUserID(userID As Long) As Integer
        Return Notes.GetMaxRevisionOfSharedNotesByUserID(userID)
    End Function

    Public Function CheckNotesExist(userID As Long, messageID As String) As Boolean
        Return Notes.CheckNotesExist(userID, messageID)
    End Function

    ''' <summary>A shared note (user 0) takes the company's next shared revision and keeps its users (NotesUserList).</summary>
    Public Function AddNote(note As DTO.Notes) As Integer
        If note.UserID = 0 Then note.Revision = Notes.GetMaxRevisionOfSharedNotes(note.CompanyID) + 1
        AddNote = Notes.AddNote(note)
        If note.UserID = 0 Then SaveNotesUsers(note)
    End Function

    Public Function UpdateNote(userID As Long, note As DTO.Notes, isRemoteServer As Boolean) As Boolean
        If note.UserID = 0 Then note.Revision = Notes.GetMaxRevisionOfSharedNotes(note.CompanyID) + 1
        UpdateNote = Notes.UpdateNote(userID, note)
        If note.UserID = 0 Then SaveNotesUsers(note)
    End Function

    ''' <summary>The note's users as sent: each listed user's row is written, a row of a user no longer listed goes inactive.</summary>
    Private Sub SaveNotesUsers(note As DTO.Notes)
        If note.NotesUserList Is Nothing OrElse note.NoteID = 0 Then Return
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim rows = db.om_notes_user.Where(Function(x) x.note_id = note.NoteID).ToList()
            For Each r In rows
                r.is_active = note.NotesUserList.Any(Function(u) u.UserID = r.user_id AndAlso u.IsActive)
            Next
            For Each u In note.NotesUserList
                Dim r = rows.FirstOrDefault(Function(x) x.user_id = u.UserID)
                If r Is Nothing Then
                    db.AddToom_notes_user(New Model.om_notes_user With {.note_id = note.NoteID, .user_id = u.UserID, .role = u.Role, .is_active = u.IsActive, .is_star = u.IsStar})
                Else
                    r.role = u.Role
                End If
            Next
            db.SaveChanges()
        End Using
    End Sub

    Public Function DeleteNoteByModule(userID As Long, moduleID As Long) As Boolean
        Return Notes.DeleteNoteByModule(userID, moduleID)
    End Function

    Public Function DeleteNoteByModule(userID As Long, moduleID As Long, moduleType As String) As Boolean
        Return Notes.DeleteNoteByModule(userID, moduleID, moduleType)
    End Function

    Public Function GetNoteByModule(userID As Long, moduleType As String, moduleID As Long) As DTO.Notes
        Return Notes.GetNoteByModule(userID, moduleType, moduleID)
    End Function

    Public Function GetNextNotesCreatedTime(type As String, dt As Date) As List(Of DTO.Notes)
        Return Notes.GetNextNotesCreatedTime(type, dt)
    End Function

    Public Function GetNotesListByType(type As String, dt As Date) As List(Of DTO.Notes)
        Return Notes.GetNotesListByType(type, dt)
    End Function

    Public Function GetNotesListByType(userID As Long, type As String, startDate As Date, endDate As Date) As List(Of DTO.Notes)
        Return Notes.GetNotesListByType(userID, type, startDate, endDate)
    End Function

    ''' <summary>
    ''' The user's reminders between the dates.
    ''' </summary>
    Public Function GetReminderList(userID As Long, startDate As Date, endDate As Date) As List(Of DTO.Notes)
        Return Notes.GetNotesListByType(userID, "R", startDate, endDate)
    End Function

    ''' <summary>
    ''' The saved versions of the note of this message, newest first.
    ''' </summary>
    Public Function GetNotesBackup(userID As Long, messageID As String) As List(Of NotesBackup)
        Using db As New Entity.ServerDbContext(_connectionString)
            Return (From b In db.om_notes_backup Join n In db.om_notes On b.note_id Equals n.note_id
                    Where n.message_id = messageID AndAlso (n.user_id = userID OrElse n.NotesUser.Any(Function(nu) nu.user_id = userID AndAlso nu.is_active))
                    Order By b.created_date Descending
                    Select New NotesBackup With {.NoteBackupID = b.note_backup_id, .NoteID = b.note_id, .Title = b.title, .Description = b.description, .MsgFormat = b.msg_format,
                        .CreatedDate = b.created_date, .LastModifiedBy = b.last_modified_by, .BackupInterval = b.backup_interval}).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Stars or unstars the note of this message: the user's own note, or the user's share of it.
    ''' </summary>
    Public Sub UpdateStarNote(userID As Long, messageID As String, isStar As Boolean, isShared As Boolean)
        Using db As New Entity.ServerDbContext(_connectionString)
            If isShared Then
                For Each nu In (From x In db.om_notes_user Join n In db.om_notes On x.note_id Equals n.note_id Where n.message_id = messageID AndAlso x.user_id = userID Select x).ToList()
                    nu.is_star = isStar
                Next
            Else
                For Each n In db.om_notes.Where(Function(x) x.message_id = messageID AndAlso x.user_id = userID).ToList()
                    n.is_star = isStar
                Next
            End If
            db.SaveChanges()
        End Using
    End Sub

#End Region

#Region "Custom groups"

    ''' <summary>
    ''' Saves the user's group under its id, or as a new group; returns its id.
    ''' </summary>
    Public Function AddCustomGroup(group As CustomGroup) As Long
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim id = group.CustomGroupID
            Dim row = db.om_custom_group.FirstOrDefault(Function(g) g.custom_group_id = id)
            If row Is Nothing Then
                row = New Model.om_custom_group
                db.AddToom_custom_group(row)
            End If
            row.custom_group_name = group.CustomGroupName
            row.company_id = group.CompanyID
            row.user_id = group.UserID
            row.is_default = group.IsDefault
            row.updated_date = group.UpdatedDate
            db.SaveChanges()
            StampCustomGroups(db, group.CompanyID, group.UserID, group.UpdatedDate)
            Return row.custom_group_id
        End Using
    End Function

    ''' <summary>
    ''' Records on the user's company link when the user's groups last changed.
    ''' </summary>
    Private Shared Sub StampCustomGroups(db As Entity.ServerDbContext, companyID As Long, userID As Long, updatedDate As Date)
        For Each cu In db.om_company_user.Where(Function(c) c.company_id = companyID AndAlso c.user_id = userID).ToList()
            cu.custom_group_updated_date = updatedDate
        Next
        db.SaveChanges()
    End Sub

    Public Sub UpdateCustomGroupUpdatedDate(companyID As Long, userID As Long, customGroupID As Long, updatedDate As Date)
        Using db As New Entity.ServerDbContext(_connectionString)
            For Each g In db.om_custom_group.Where(Function(x) x.custom_group_id = customGroupID).ToList()
                g.updated_date = updatedDate
            Next
            db.SaveChanges()
            StampCustomGroups(db, companyID, userID, updatedDate)
        End Using
    End Sub

    Public Sub DeleteCustomGroup(companyID As Long, customGroupID As Long, userID As Long)
        Using db As New Entity.ServerDbContext(_connectionString)
            db.om_custom_group_user.RemoveRange(db.om_custom_group_user.Where(Function(u) u.custom_group_id = customGroupID))
            db.om_custom_group.RemoveRange(db.om_custom_group.Where(Function(g) g.custom_group_id = customGroupID AndAlso g.user_id = userID))
            db.SaveChanges()
            StampCustomGroups(db, companyID, userID, Now)
        End Using
    End Sub

    Private Shared Function SameMember(row As Model.om_custom_group_user, member As CustomGroupUser) As Boolean
        Return row.user_id = member.UserID AndAlso If(row.group_name, "") = If(member.GroupName, "") AndAlso If(row.chatroom_key, "") = If(member.ChatroomKey, "")
    End Function

    ''' <summary>
    ''' Makes the group's members these (users, departments, chat rooms).
    ''' </summary>
    Public Sub AddCustomGroupUsers(customGroupID As Long, members As List(Of CustomGroupUser))
        Using db As New Entity.ServerDbContext(_connectionString)
            db.om_custom_group_user.RemoveRange(db.om_custom_group_user.Where(Function(u) u.custom_group_id = customGroupID))
            db.SaveChanges()
        End Using
        UpdateCustomGroupUsers(customGroupID, members)
    End Sub

    ''' <summary>
    ''' Adds the members the group lacks.
    ''' </summary>
    Public Sub UpdateCustomGroupUsers(customGroupID As Long, members As List(Of CustomGroupUser))
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim rows = db.om_custom_group_user.Where(Function(u) u.custom_group_id = customGroupID).ToList()
            For Each m In members.Where(Function(x) Not rows.Any(Function(r) SameMember(r, x)))
                db.AddToom_custom_group_user(New Model.om_custom_group_user With {.custom_group_id = customGroupID, .user_id = m.UserID, .group_name = m.GroupName,
                                             .chatroom_key = m.ChatroomKey, .is_active = m.IsActive})
            Next
            db.SaveChanges()
        End Using
    End Sub

    Public Sub DeleteCustomGroupUsers(customGroupID As Long, members As List(Of CustomGroupUser))
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim rows = db.om_custom_group_user.Where(Function(u) u.custom_group_id = customGroupID).ToList()
            db.om_custom_group_user.RemoveRange(rows.Where(Function(r) members.Any(Function(m) SameMember(r, m))))
            db.SaveChanges()
        End Using
    End Sub

    Public Function GetAllCustomGroups(companyID As Long, userID As Long) As List(Of CustomGroup)
        Return GetCustomGroups(companyID, userID, New Date(1900, 1, 1))
    End Function

    ''' <summary>
    ''' The user's groups changed after the date, with their members.
    ''' </summary>
    Public Function GetCustomGroups(companyID As Long, userID As Long, updatedAfter As Date) As List(Of CustomGroup)
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_custom_group.Where(Function(g) g.company_id = companyID AndAlso g.user_id = userID AndAlso g.updated_date > updatedAfter).ToList().
                Select(Function(g) New CustomGroup With {.CustomGroupID = g.custom_group_id, .CustomGroupName = g.custom_group_name, .CompanyID = g.company_id, .UserID = g.user_id,
                    .UpdatedDate = g.updated_date, .IsDefault = g.is_default,
                    .CustomGroupUsers = db.om_custom_group_user.Where(Function(u) u.custom_group_id = g.custom_group_id).ToList().
                        Select(Function(u) New CustomGroupUser With {.CustomGroupUserID = u.custom_group_user_id, .CustomGroupID = u.custom_group_id, .UserID = u.user_id,
                            .GroupName = If(u.group_name, ""), .ChatroomKey = If(u.chatroom_key, ""), .IsActive = u.is_active}).ToList()}).ToList()
        End Using
    End Function

#End Region

#Region "Photos"

    Private Shared Function ToPhoto(p As Model.om_user_photo) As Photo
        Return New Photo With {.PhotoID = p.photo_id, .UserID = p.user_id, .PhotoKey = p.photo_key, .PhotoFormat = p.photo_format, .UpdatedDate = p.updated_date}
    End Function

    Public Function GetPhoto(userID As Long) As Photo
        Return GetPhotos(New String() {CStr(userID)}).FirstOrDefault()
    End Function

    ''' <summary>
    ''' The photos of these users (ids as text).
    ''' </summary>
    Public Function GetPhotos(userIDs As String()) As Photo()
        Dim ids = userIDs.Where(Function(i) IsNumeric(i)).Select(Function(i) CLng(i)).ToArray()
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_user_photo.Where(Function(p) ids.Contains(p.user_id)).ToList().Select(AddressOf ToPhoto).ToArray()
        End Using
    End Function

    Public Function GetAllPhotos() As Photo()
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_user_photo.ToList().Select(AddressOf ToPhoto).ToArray()
        End Using
    End Function

    Public Sub AddPhotos(photos As List(Of Photo))
        For Each p In photos
            AddPhoto(p)
        Next
    End Sub

    Public Sub DeletePhoto(userID As Long)
        DeleteUsersPhoto({userID})
    End Sub

    Public Sub DeleteUsersPhoto(userIDs As Long())
        Using db As New Entity.ServerDbContext(_connectionString)
            db.om_user_photo.RemoveRange(db.om_user_photo.Where(Function(p) userIDs.Contains(p.user_id)))
            db.SaveChanges()
        End Using
    End Sub

#End Region

#Region "Departments"

    Public Function GetGroup(groupID As Long) As Group
        Return GetGroups(Function(g) g.group_id = groupID)
    End Function

    ''' <summary>
    ''' The department of this name (without case).
    ''' </summary>
    Public Function GetGroup(groupName As String) As Group
        Dim name = groupName.ToLower()
        Return GetGroups(Function(g) g.name.ToLower() = name)
    End Function

    Private Function GetGroups(match As System.Linq.Expressions.Expression(Of Func(Of Model.om_group_master, Boolean))) As Group
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_group_master.Where(match).ToList().Select(Function(g) New Group With {.GroupID = g.group_id, .GroupName = g.name, .FilterType = g.filter_type,
                .CompanyID = g.company_id, .UpdatedDate = g.updated_date}).FirstOrDefault()
        End Using
    End Function

    Public Function GetGroupList(companyID As Long) As List(Of Group)
        Return GetGroups(CInt(companyID))
    End Function

    ''' <summary>
    ''' The ids of the company's departments of these names (lower case).
    ''' </summary>
    Public Function GetGroupIDs(companyID As Long, names As String()) As Long()
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_group_master.Where(Function(g) g.company_id = companyID AndAlso names.Contains(g.name.ToLower())).Select(Function(g) g.group_id).ToArray()
        End Using
    End Function

    ''' <summary>
    ''' A department as the REST API lists it: id, name and the login names of its users.
    ''' </summary>
    Private Function ToExportGroup(db As Entity.ServerDbContext, g As Model.om_group_master) As Object
        Return New With {.id = g.group_id, .name = g.name,
            .users = db.om_user_master.Where(Function(u) u.group_id = g.group_id).Select(Function(u) u.login_name).ToArray()}
    End Function

    Public Function GetExportGroup(companyID As Long, name As String) As Object
        Dim lower = name.ToLower()
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim g = db.om_group_master.FirstOrDefault(Function(x) x.company_id = companyID AndAlso x.name.ToLower() = lower)
            Return If(g Is Nothing, Nothing, ToExportGroup(db, g))
        End Using
    End Function

    Public Function GetExportGroupList(companyID As Long) As Object()
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_group_master.Where(Function(x) x.company_id = companyID).ToList().Select(Function(g) ToExportGroup(db, g)).ToArray()
        End Using
    End Function

#End Region

#Region "Wall"

    Private Shared Function ToWallUser(u As User) As Object
        Return New With {.id = u.UserID, .name = u.DisplayName, .login_name = u.LoginName, .role = u.Role, .department = u.GroupName,
            .photo = If(u.UserPhoto Is Nothing, String.Empty, u.UserPhoto.PhotoKey)}
    End Function

    ''' <summary>
    ''' The company's active users the wall plug-in is for: with restriction type "GG" those of the
    ''' departments listed (comma-separated ids), with "DG" those of the others, else all.
    ''' </summary>
    Public Function GetAllUsersForWall(companyID As Long, restrictionType As String, restrictionGroups As String) As Object()
        Dim users = GetUsers(Function(u) If(u.active, True) AndAlso u.CompanyUser.Any(Function(c) c.company_id = companyID))
        Dim groups = If(restrictionGroups, String.Empty).Split(","c)
        If restrictionType = "GG" OrElse restrictionType = "DG" Then
            users = users.Where(Function(u) groups.Contains(CStr(u.GroupId.GetValueOrDefault())) = (restrictionType = "GG")).ToArray()
        End If
        Return users.Select(AddressOf ToWallUser).ToArray()
    End Function

    Public Function GetUsersForWall(companyID As Long, userIDs As Long()) As Object()
        Return GetUsers(Function(u) userIDs.Contains(u.user_id) AndAlso u.CompanyUser.Any(Function(c) c.company_id = companyID)).Select(AddressOf ToWallUser).ToArray()
    End Function

#End Region

#Region "Other"

    ''' <summary>
    ''' The setting of this type of the (first) company.
    ''' </summary>
    Public Function GetSettings(type As String) As Settings
        Return GetSettings(GetFirstCompanyID(), type)
    End Function

    ''' <summary>
    ''' The company's user of this login name.
    ''' </summary>
    Public Function GetUser(companyID As Long, loginName As String) As User
        Dim name = loginName.ToLower()
        Return GetUsers(Function(u) u.login_name.ToLower() = name AndAlso u.CompanyUser.Any(Function(c) c.company_id = companyID)).FirstOrDefault()
    End Function

    Public Function GetAPIByKey(apiKey As String) As API
        Using db As New Entity.ServerDbContext(_connectionString)
            Return (From a In db.om_api Where a.api_key = apiKey
                    Select New API With {.APIKeyID = a.api_key_id, .CompanyID = a.company_id, .Name = a.name, .APIKey = a.api_key, .Permissions = a.permissions,
                        .Comments = a.comments, .IsDefault = a.is_default, .Template = a.template}).FirstOrDefault()
        End Using
    End Function

    ''' <summary>
    ''' The log-path settings (LP, SP) of all companies.
    ''' </summary>
    Public Function GetAllCompanyLogPath() As List(Of Settings)
        Using db As New Entity.ServerDbContext(_connectionString)
            Return (From s In db.om_settings Where s.type = "LP" OrElse s.type = "SP"
                    Select New Settings With {.SettingId = s.setting_id, .CompanyID = s.company_id, .Type = s.type, .Value = s.value, .BigType = s.big_type, .BigValue = s.big_value}).ToList()
        End Using
    End Function

    Public Function GetClientSettings(companyID As Long) As ClientSettings
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim c = db.om_client_settings.FirstOrDefault(Function(x) x.company_id = companyID)
            If c Is Nothing Then Return New ClientSettings With {.CompanyID = companyID}
            Return New ClientSettings With {.CilentSettingId = c.client_setting_id, .VoiceServerIp = c.voice_server_ip, .Idle = c.idle.GetValueOrDefault(), .IdleMinutes = c.idle_minutes.GetValueOrDefault(),
                .ChangePassword = c.change_password.GetValueOrDefault(), .ChangePhone = c.change_phone.GetValueOrDefault(), .CompanyID = c.company_id.GetValueOrDefault(),
                .RemoteDesktop = c.remote_desktop, .VoiceChat = c.voice_chat, .VideoChat = c.video_chat, .ConfidenticalMessage = c.confidentical_message,
                .DisplayMobileStatusOnline = c.display_mobile_status_online, .ChangeProfilePicture = c.change_profile_picture, .DisableSignout = c.disable_signout,
                .BuzzMessage = c.buzz_message, .PreviousGroupChatMessage = c.prev_gc_message, .ServerLessCommunication = c.server_less_communication,
                .AcknowledgementMessage = c.acknowledgement_message, .DisallowPaste = c.disallow_paste, .CreateChatRoom = c.create_chatroom, .EditDeleteMessage = c.edit_delete_message,
                .HideUserProfile = c.hide_user_profile, .DisplayAllUsersTab = c.display_all_users_tab, .ChatWindowBackground = c.chat_window_background,
                .DisableExit = c.disable_exit, .CreateGroupchat = c.create_groupchat, .RecordVoice = c.record_voice, .LogAndFileStorageInLocal = c.log_and_file_storage_in_local,
                .DonotFileAutoDownload = c.donot_file_auto_download, .EditDeleteMinutes = c.edit_delete_minutes, .DisablePersonalMessage = c.disable_personalmessage}
        End Using
    End Function

    ''' <summary>
    ''' Saves the company's client settings.
    ''' </summary>
    Public Sub SaveClientSettings(cs As ClientSettings)
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim c = db.om_client_settings.FirstOrDefault(Function(x) x.company_id = cs.CompanyID)
            If c Is Nothing Then
                c = New Model.om_client_settings With {.company_id = cs.CompanyID}
                db.AddToom_client_settings(c)
            End If
            c.voice_server_ip = cs.VoiceServerIp : c.idle = cs.Idle : c.idle_minutes = cs.IdleMinutes : c.change_password = cs.ChangePassword
            c.change_phone = cs.ChangePhone : c.remote_desktop = cs.RemoteDesktop : c.voice_chat = cs.VoiceChat : c.video_chat = cs.VideoChat
            c.confidentical_message = cs.ConfidenticalMessage : c.display_mobile_status_online = cs.DisplayMobileStatusOnline
            c.change_profile_picture = cs.ChangeProfilePicture : c.disable_signout = cs.DisableSignout : c.buzz_message = cs.BuzzMessage
            c.prev_gc_message = cs.PreviousGroupChatMessage : c.server_less_communication = cs.ServerLessCommunication
            c.acknowledgement_message = cs.AcknowledgementMessage : c.disallow_paste = cs.DisallowPaste : c.create_chatroom = cs.CreateChatRoom
            c.edit_delete_message = cs.EditDeleteMessage : c.hide_user_profile = cs.HideUserProfile : c.display_all_users_tab = cs.DisplayAllUsersTab
            c.chat_window_background = cs.ChatWindowBackground : c.disable_exit = cs.DisableExit : c.create_groupchat = cs.CreateGroupchat
            c.record_voice = cs.RecordVoice : c.log_and_file_storage_in_local = cs.LogAndFileStorageInLocal : c.donot_file_auto_download = cs.DonotFileAutoDownload
            c.edit_delete_minutes = cs.EditDeleteMinutes : c.disable_personalmessage = cs.DisablePersonalMessage
            db.SaveChanges()
        End Using
    End Sub

    Public Sub ClearAllUsersPersonalMessage()
        Using db As New Entity.ServerDbContext(_connectionString)
            For Each u In db.om_user_master.Where(Function(x) x.personal_message <> "").ToList()
                u.personal_message = String.Empty
            Next
            db.SaveChanges()
        End Using
    End Sub

    Public Function GetIPRangeList(companyID As Long) As IPRange()
        Using db As New Entity.ServerDbContext(_connectionString)
            Return (From r In db.om_ip_range Where r.company_id = companyID
                    Select New IPRange With {.IPRangeID = r.ip_range_id, .CompanyID = r.company_id, .Name = r.name, .Value = r.value, .Type = r.type, .UserType = r.user_type,
                        .NetworkID = r.network_id, .UpdatedDate = r.updated_date}).ToArray()
        End Using
    End Function

    Public Sub AddDriveFile(file As DriveFiles)
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim row As New Model.om_drive_files With {.user_id = file.UserID, .room_key = file.RoomKey, .file_key = file.FileKey, .file_name = file.FileName, .file_path = file.FilePath,
                .sub_folder = file.SubFolder, .folder_level = file.FolderLevel, .modified_by = file.ModifiedBy, .modified_date = file.ModifiedDate, .versions = file.Versions,
                .created_by = file.CreatedBy, .is_shared_all = file.IsSharedAll, .file_size = file.FileSize, .version_key = file.VersionKey}
            db.AddToom_drive_files(row)
            db.SaveChanges()
            file.FileID = row.file_id
        End Using
    End Sub

#End Region

End Class
End Namespace
