Imports System.Data.SQLite
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports Xunit

''' <summary>
''' Each test works on new database files in the temp folder, made through the repositories.
''' OMRepository keeps its connection string in a shared field, so these tests run one by one.
''' </summary>
Public Class OMDBTests
    Implements IDisposable

    Private ReadOnly _files As New List(Of String)

    Private Function NewDbPath() As String
        Dim dbPath = Path.Combine(Path.GetTempPath(), "omdb-" & Guid.NewGuid().ToString("N") & ".db")
        _files.AddRange({dbPath, dbPath & "-wal", dbPath & "-shm"})
        Return dbPath
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SQLiteConnection.ClearAllPools()
        _files.ForEach(Sub(f) File.Delete(f))
    End Sub

    Private Shared Function TableNames(dbPath As String) As List(Of String)
        Dim names As New List(Of String)
        Using con As New SQLiteConnection("Data Source=" & dbPath)
            con.Open()
            Using cmd As New SQLiteCommand("SELECT name FROM sqlite_master WHERE type = 'table'", con)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        names.Add(r.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return names
    End Function

    <Fact>
    Public Sub CreatesBothDatabasesFromNothing()
        Dim dbPath = NewDbPath(), logPath = NewDbPath()
        Assert.Equal(0, New OMRepository(dbPath).GetNotesCount())
        Assert.Empty(New OMLogRepository(logPath).GetAllMonthTablesDescendingOrder())

        Dim mainTables = TableNames(dbPath)
        For Each t In {"om_user_master", "om_user_photo", "om_notes", "om_notes_user", "om_reminder", "om_custom_status", "om_escape_message",
                       "om_hide_usergroup", "om_custom_group_new", "om_custom_group_user_new", "om_chatroom", "om_chatroom_user", "om_settings",
                       "om_preset_message", "om_drive_files", "om_ai_chat"}
            Assert.Contains(t, mainTables)
        Next
        Dim logTables = TableNames(logPath)
        For Each t In {"om_groupchat", "om_groupchat_user", "om_offline_message", "om_offline_read_message_ids", "om_starred_messages"}
            Assert.Contains(t, logTables)
        Next
    End Sub

    <Fact>
    Public Sub Reminder_SavedAsSharedNote_ReadUpdatedDeleted()
        Dim repo As New OMRepository(NewDbPath())
        Dim id = repo.AddReminder(7, New Reminder With {.Key = "R1", .Title = "Call", .ReminderTime = #2026-12-15 10:00:00#, .Details = "d", .Users = "5;9"})

        Dim r = repo.GetReminderByMessageID("R1")
        Assert.Equal(id, r.ReminderID)
        Assert.Equal("Call", r.Title)
        Assert.Equal("5;9", r.Users)
        Assert.Equal({"5:R", "7:O", "9:R"}, repo.GetNotesUserList(id).Select(Function(u) u.UserID & ":" & u.Role).OrderBy(Function(s) s))
        Assert.Equal(1, repo.GetReminder(5, #2026-12-15#).Count)
        Assert.Equal(1, repo.GetActiveReminderCount(5))

        Assert.True(repo.UpdateReminder(7, "R1", New Reminder With {.Key = "R1", .Title = "Call back", .ReminderTime = #2026-12-16 09:00:00#, .Users = "9"}))
        r = repo.GetReminder(id)
        Assert.Equal("Call back", r.Title)
        Assert.Equal(#2026-12-16 09:00:00#, r.ReminderTime)
        Assert.Equal({7L, 9L}, repo.GetNotesUserList(id).Select(Function(u) u.UserID).OrderBy(Function(u) u))

        repo.UpdateIsSentInReminder("R1")
        Assert.Equal(0, repo.GetActiveReminderCount(9))

        repo.DeleteReminder(7, "R1")
        Assert.True(repo.GetReminder(id).IsDeleted)
        Assert.Empty(repo.GetReminders(9))
    End Sub

    <Fact>
    Public Sub OldReminderTable_MovedToNotes()
        Dim repo As New OMRepository(NewDbPath())
        repo.ExecuteSqlCommand("INSERT INTO om_reminder (key, title, reminder_time, users) VALUES ('OLD1', 'Old', '2026-12-20 08:00:00', '')")
        repo.MoveReminderToNotes(7)
        Assert.Empty(repo.GetReminders())
        Assert.Equal("Old", repo.GetReminderByMessageID("OLD1").Title)
    End Sub

    <Fact>
    Public Sub Note_WithSharedUsers_ReadUpdatedDeleted()
        Dim repo As New OMRepository(NewDbPath())
        Dim id = repo.AddNote(New Notes With {.Title = "Plan", .Description = "v1", .MessageID = "N1", .UserID = 3, .CreatedDate = Now})
        repo.AddNotesUser(id, New List(Of NotesUser) From {New NotesUser With {.UserID = 5, .Role = "W", .IsActive = True},
                                                          New NotesUser With {.UserID = 6, .Role = "R", .IsActive = True}})

        Assert.Equal("v1", repo.GetNoteByMessageID("N1").Description)
        Assert.Equal(CInt(id), repo.GetNoteidByMessageID("N1"))
        Assert.Equal(0, repo.GetNoteidByMessageID("none"))
        Assert.Equal({"5:W", "6:R"}, repo.GetNotesUserList(id).Select(Function(u) u.UserID & ":" & u.Role).OrderBy(Function(s) s))
        Assert.Equal("W", repo.GetRoleOfNotes(id, 5, ""))
        Assert.Equal("O", repo.GetRoleOfNotes(id, 3, ""))
        Assert.Equal("", repo.GetRoleOfNotes(id, 8, ""))

        Dim note = repo.GetNote(id)
        note.Description = "v2"
        Assert.True(repo.UpdateNote(note))
        repo.AddNotesUser(id, New List(Of NotesUser) From {New NotesUser With {.UserID = 6, .Role = "W", .IsActive = True}})
        Assert.Equal("v2", repo.GetNote(id).Description)
        Assert.Equal({"6:W"}, repo.GetNotesUserList(id).Select(Function(u) u.UserID & ":" & u.Role))

        repo.DeleteNote("N1", 3)
        Assert.True(repo.GetNote(id).IsDeleted)
    End Sub

    <Fact>
    Public Sub NoteByModule_KeepsRemoteServer()
        Dim repo As New OMRepository(NewDbPath())
        repo.AddNote(New Notes With {.Title = "Task", .MessageID = "T1", .UserID = 0, .ModuleType = "TR", .ModuleID = 12, .RemoteServerID = 4, .CreatedDate = Now})
        Assert.Equal(4L, repo.GetNoteByModuleID("TR", 12).RemoteServerID.Value)
    End Sub

    <Fact>
    Public Sub MailLog_InMonthTable_ReadUpdatedDeleted()
        Dim logRepo As New OMLogRepository(NewDbPath())
        logRepo.InsertFileTable("M202612", New UserLog With {.CreatedTime = "2026-12-15T10:00:00", .Type = "S", .IsMail = True, .IsUnread = True, .MessageID = "m1",
                                                             .Subject = "Budget", .Message = "Figures", .FromName = "ann", .ToName = "bob",
                                                             .readusers = "15|U;5|U;", .FilesAttached = "a.txt"})
        logRepo.InsertFileTable("M202612", New UserLog With {.CreatedTime = "2026-12-15T11:00:00", .Type = "R", .IsMail = True, .MessageID = "m2", .Subject = "Other"})

        Assert.Equal({"M202612"}, logRepo.GetAllMonthTablesDescendingOrder().Select(Function(t) t.MonthTableName))
        Dim mail = logRepo.GetMail("M202612", "m1")
        Assert.Equal("Budget", mail.Subject)
        Assert.Equal("2026-12-15T10:00:00", mail.CreatedTime)
        Assert.Equal({"m1"}, logRepo.GetMails("M202612", "S").Select(Function(m) m.MessageID))
        Assert.Equal({"m1"}, logRepo.GetMails("M202612", "S", "budg").Select(Function(m) m.MessageID))
        Assert.Empty(logRepo.GetMails("M202612", "S", "zzz"))

        Assert.True(logRepo.UpdateReadMail("M202612", "m1"))
        Assert.True(logRepo.UpdateReadUserMail("M202612", "m1", 5))
        Assert.True(logRepo.UpdateFileInMail("M202612", "m1", "a.txt;b.txt"))
        mail = logRepo.GetMail("M202612", "m1")
        Assert.False(mail.IsUnread)
        Assert.Equal("15|U;5|R;", mail.readusers)
        Assert.Equal("a.txt;b.txt", mail.FilesAttached)

        Assert.True(logRepo.DeleteMail("M202612", "m1"))
        Assert.Null(logRepo.GetMail("M202612", "m1"))
        Assert.NotNull(logRepo.GetMail("M202612", "m2"))
    End Sub

    <Fact>
    Public Sub CustomGroup_WithUsers_ReadUpdatedDeleted()
        Dim repo As New OMRepository(NewDbPath())
        Dim id = repo.AddCustomGroup(New CustomGroup With {.CustomGroupName = "Team", .ServerCustomGroupID = 3})
        Dim other = repo.AddCustomGroup(New CustomGroup With {.CustomGroupName = "Other", .ServerCustomGroupID = 4})
        repo.AddCusGroupUsers(id, New List(Of CustomGroupUser) From {New CustomGroupUser With {.ServerUserID = 5}, New CustomGroupUser With {.ServerUserID = 9}})
        repo.AddCusGroupUsers(other, New List(Of CustomGroupUser) From {New CustomGroupUser With {.ServerUserID = 7}})

        Assert.Equal({"Team", "Other"}, repo.GetCustomGroups().Select(Function(g) g.CustomGroupName))
        Assert.Equal({5L, 9L}, repo.GetCustomGroupUsers(id).Select(Function(u) u.ServerUserID).OrderBy(Function(u) u))
        Assert.Equal(3, repo.GetCustomGroupUsers().Count)

        repo.AddCusGroupUsers(id, New List(Of CustomGroupUser) From {New CustomGroupUser With {.ServerUserID = 9}, New CustomGroupUser With {.ServerUserID = 11}})
        Assert.Equal({9L, 11L}, repo.GetCustomGroupUsers(id).Select(Function(u) u.ServerUserID).OrderBy(Function(u) u))

        repo.DeleteCustomGroupUsers({CLng(id)})
        repo.DeleteCustomGroup(3)
        Assert.Empty(repo.GetCustomGroupUsers(id))
        Assert.Equal({"Other"}, repo.GetCustomGroups().Select(Function(g) g.CustomGroupName))
    End Sub

    <Fact>
    Public Sub Setting_SavedAndUpdated()
        Dim repo As New OMRepository(NewDbPath())
        repo.SaveSettings(New Settings With {.Type = "theme", .Value = "dark", .BigValue = "dark"})
        repo.SaveSettings(New Settings With {.Type = "theme", .Value = "light", .BigValue = "light"})
        Assert.Equal("light", repo.GetSettingsBigValue("theme"))
        Assert.Equal(1, repo.GetSettingsCount())
    End Sub

    <Fact>
    Public Sub ChatRooms_WithoutNewKey_StoredApart()
        Dim repo As New OMRepository(NewDbPath())
        Dim first = repo.AddChatRoom(New ChatRoom With {.ChatRoomKey = "r1@conference", .ChatRoomName = "One", .UpdatedDate = Now})
        Dim second = repo.AddChatRoom(New ChatRoom With {.ChatRoomKey = "r2@conference", .ChatRoomName = "Two", .UpdatedDate = Now})
        Assert.NotEqual(first, second)
        Assert.Equal({"r1@conference", "r2@conference"}, repo.GetChatRooms().Select(Function(r) r.ChatRoomKey).OrderBy(Function(k) k))
    End Sub

    <Fact>
    Public Sub ChatRoomUsers_TrailingSeparator_MembersStayActive()
        Dim repo As New OMRepository(NewDbPath())
        Dim room = repo.AddChatRoom(New ChatRoom With {.ChatRoomKey = "r1@conference", .ChatRoomName = "One", .UpdatedDate = Now})
        Assert.True(repo.AddChatRoomUsers(room, "5|A;9|U"))
        Assert.True(repo.AddChatRoomUsers(room, "5|A;9|U;"))
        Assert.Equal({"5:A:True", "9:U:True"}, repo.GetChatRoomUsers(room).Select(Function(u) u.ServerUserID & ":" & u.Role & ":" & u.IsActive).OrderBy(Function(s) s))
    End Sub

End Class
