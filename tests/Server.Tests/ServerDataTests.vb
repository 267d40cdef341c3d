Imports System.Data.Entity
Imports BELREDOR.CALTANIA
Imports Xunit

''' <summary>
''' The data-layer members the server (024) calls: sign-in, offline messages, chat rooms.
''' </summary>
Public Class ServerDataTests

    Private Shared Function NewDatabase() As LSDb
        Database.SetInitializer(Of Entity.ServerDbContext)(New Provider.SQLiteCreateTablesIfNotExist(Of Entity.ServerDbContext))
        Dim cs = LSDb.SQLiteConnectionString(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db3"))
        Assert.True(LSDb.TestConnection(ServerDatabaseType.SQLITE, cs))
        Return New LSDb(cs)
    End Function

    Private Shared Function SignIn(db As LSDb, loginName As String, password As String) As DTO.User
        Return db.GetValidateUser(loginName, password, "as1", "", "", False, "", "", "", True, 0, True, False, 0, "", False, False)
    End Function

    <Fact>
    Public Sub GetValidateUser_AcceptsOnlyTheRightPassword()
        Dim db = NewDatabase()
        ' The default admin, as the database initializer makes it.
        Assert.Equal("admin", SignIn(db, "ADMIN", "admin").LoginName)
        Assert.Null(SignIn(db, "admin", "wrong"))
        ' A changed password replaces the old one.
        db.UpdatePassword(db.GetUserID("admin"), "s3cret")
        Assert.NotNull(SignIn(db, "admin", "s3cret"))
        Assert.Null(SignIn(db, "admin", "admin"))
    End Sub

    <Fact>
    Public Sub OfflineMessage_IsHandedOutOnce()
        Dim db = NewDatabase()
        db.AddOfflineMessage(New DTO.OfflineMessage With {.FromID = 1, .ToID = 2, .Message = "<message>hi</message>"})
        Dim msgs = db.GetOfflineMessage(2, False)
        Assert.Equal("<message>hi</message>", msgs.Single().Message)
        Assert.Empty(db.GetOfflineMessage(2, False))
    End Sub

    <Fact>
    Public Sub ChatRoom_KeepsTheListedUsers()
        Dim db = NewDatabase()
        Dim room = db.AddChatRoom(New DTO.ChatRoom With {.CompanyID = 1, .RoomName = "Team", .RoomKey = "team@conference", .UpdatedDate = Now})
        db.AddChatRoomUser(room.ChatRoomID, "1|1@as1|O|1;2|2@as1|M;")
        Assert.True(db.CheckChatRoom("other@conference", "TEAM"))
        ' A new list replaces the room's users.
        db.AddChatRoomUser(room.ChatRoomID, "1|1@as1|O;3|3@as1|A")
        Dim users = db.GetChatRoomByRoomKey("team@conference").ChatRoomUserList
        Assert.Equal({"1:O", "3:A"}, users.Select(Function(u) $"{u.UserID}:{u.Role}").OrderBy(Function(s) s).ToArray())
        Assert.Equal({"team@conference"}, db.GetChatRoomsByUserID(3).Select(Function(r) r.RoomKey).ToArray())
    End Sub

    ''' <summary>A task's start and due reminders (TS, TD) go when the task drops them; the user's reminders of his
    ''' other tasks, and his own reminder (TR) of this one, stay.</summary>
    <Fact>
    Public Sub DeleteNoteByModule_TakesOnlyTheTasksStartAndDueNotes()
        Dim db = NewDatabase()
        Dim userID = db.GetUserID("admin")
        Assert.Equal(-1, db.GetMaxRevision(userID))
        For Each n In {("TS", 7L), ("TD", 7L), ("TR", 7L), ("TD", 8L)}
            db.AddNote(New DTO.Notes With {.UserID = userID, .CompanyID = db.GetFirstCompanyID(), .MessageID = Guid.NewGuid().ToString(), .Title = "Plan",
                                           .Type = "R", .CreatedDate = Now.AddDays(1), .ModuleType = n.Item1, .ModuleID = n.Item2, .Revision = 1})
        Next
        Assert.True(db.DeleteNoteByModule(userID, 7))
        Assert.True(db.GetNoteByModule(userID, "TS", 7).IsDeleted)
        Assert.True(db.GetNoteByModule(userID, "TD", 7).IsDeleted)
        Assert.False(db.GetNoteByModule(userID, "TR", 7).IsDeleted)
        Assert.False(db.GetNoteByModule(userID, "TD", 8).IsDeleted)
    End Sub
End Class
