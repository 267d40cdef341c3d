Imports System.Data.Entity
Imports System.Data.SQLite
Imports System.Reflection
Imports BELREDOR.CALTANIA
Imports Xunit

''' <summary>
''' The server's data layer (026): ls.cfg, the SQLite database with its schema and default data,
''' companies and users, and the licence validators.
''' </summary>
Public Class DataLayerTests

    Private Shared Function NewDatabase(Optional olderTable As String = Nothing) As LSDb
        Database.SetInitializer(Of Entity.ServerDbContext)(New Provider.SQLiteCreateTablesIfNotExist(Of Entity.ServerDbContext))
        Dim cs = LSDb.SQLiteConnectionString(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db3"))
        ' Opening the connection makes the file, which the initializer expects.
        Assert.True(LSDb.TestConnection(ServerDatabaseType.SQLITE, cs))
        If olderTable IsNot Nothing Then
            Using con As New SQLiteConnection(cs)
                con.Open()
                Call New SQLiteCommand(olderTable, con).ExecuteNonQuery()
            End Using
        End If
        Return New LSDb(cs)
    End Function

    <Fact>
    Public Sub ConfigOpt_ReadsShippedLsCfg()
        ConfigOpt.Initialize(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ls.cfg"))
        Assert.Equal("D", ConfigOpt.GetOption("DatabaseType", "M"))
        Assert.Equal("True", ConfigOpt.GetOption("NonSSL", "False"))
        Assert.Equal("127.0.0.1", ConfigOpt.GetOption("LocalIPAddress", ""))
        Assert.Equal("fallback", ConfigOpt.GetOption("NoSuchOption", "fallback"))
        Assert.Equal(Path.Combine(Environment.CurrentDirectory, "DraleZa.db3"), Config.GetSQLitePath())
    End Sub

    <Fact>
    Public Sub NewDatabase_GetsSchemaAndDefaultAdmin()
        Dim db = NewDatabase()
        Dim admin = db.GetUserList(0).Single(Function(u) u.LoginName = "admin")
        Assert.Equal("Administration", admin.GroupName)
        Assert.Equal("A", admin.Role)
        Assert.Equal(2, db.GetGroupsCount())
        Assert.Equal("Default", db.GetCompany(db.GetFirstCompanyID()).CompanyName)
    End Sub

    <Fact>
    Public Sub OlderDatabase_GetsTheColumnsItLacks()
        Dim db = NewDatabase("CREATE TABLE om_settings (setting_id integer PRIMARY KEY AUTOINCREMENT NOT NULL, company_id integer NOT NULL, type nvarchar(10) NULL)")
        Assert.Equal(1, db.GetFirstCompanyID())
        ' Saving a setting twice keeps one row per company and big type.
        db.SaveSettings(1, String.Empty, "2026-01-01", "PluginProcessDate", String.Empty)
        db.SaveSettings(1, String.Empty, "2026-02-02", "PluginProcessDate", String.Empty)
        Assert.Equal("2026-02-02", db.GetSettingsByBigType(1, "PluginProcessDate").Value)
        Assert.Null(db.GetSettings(1, "E1"))
    End Sub

    <Fact>
    Public Sub CreateCompanyAndUser_MakesCompanyDepartmentAndLinkedUser()
        Dim db = NewDatabase()
        Dim create = GetType(LSDb).GetMethod("CreateCompanyAndUser", BindingFlags.NonPublic Or BindingFlags.Instance)
        Assert.True(CBool(create.Invoke(db, New Object() {"alice", "Acme", "Sales", "alice@acme.test"})))
        Assert.True(CBool(create.Invoke(db, New Object() {"bob", "ACME", "sales", "bob@acme.test"})))
        Dim companyID = db.GetUser("alice").CompanyID.Value
        Assert.True(companyID > db.GetFirstCompanyID())
        Dim users = db.GetUserList(companyID)
        Assert.Equal({"alice", "bob"}, users.Select(Function(u) u.LoginName).OrderBy(Function(n) n).ToArray())
        Assert.All(users, Sub(u) Assert.Equal("Sales", u.GroupName))
        Assert.True(db.CheckEmailExists("BOB@acme.test"))
        ' The sync of an existing user counts the email only when another user has it.
        Assert.False(db.CheckEmailExists("BOB", "bob@acme.test"))
        Assert.True(db.CheckEmailExists("alice", "bob@acme.test"))
        ' Sign-in reads the user with the company it belongs to.
        Dim alice = db.GetUser("ALICE")
        Assert.Equal(companyID, alice.CompanyID)
        Assert.Equal("Acme", db.GetCompany(alice.CompanyID.Value).CompanyName)
        ' The same department name again in the same company is refused.
        Assert.Throws(Of Exception)(Function() db.AddGroup(New DTO.Group With {.CompanyID = companyID, .GroupName = "SALES"}))
    End Sub

    <Fact>
    Public Sub AddGroup_KeepsHideOffline()
        Dim db = NewDatabase()
        Dim companyID = db.GetFirstCompanyID()
        db.AddGroup(New DTO.Group With {.CompanyID = companyID, .GroupName = "Night shift", .HideOffline = True})
        Assert.True(db.GetGroups(CInt(companyID)).Single(Function(g) g.GroupName = "Night shift").HideOffline)
    End Sub

    ''' <summary>A copy made where the decimal separator is a comma keeps a user's fractional time zone.</summary>
    <Fact>
    Public Sub MigrateData_KeepsDecimalsUnderACommaCulture()
        Database.SetInitializer(Of Entity.ServerDbContext)(New Provider.SQLiteCreateTablesIfNotExist(Of Entity.ServerDbContext))
        Dim fromCs = LSDb.SQLiteConnectionString(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db3"))
        Assert.True(LSDb.TestConnection(ServerDatabaseType.SQLITE, fromCs))
        Assert.True(New LSDb(fromCs).GetUserID("admin") > 0)
        Using con As New SQLiteConnection(fromCs)
            con.Open()
            Call New SQLiteCommand("UPDATE om_user_master SET time_zone_value = 5.5 WHERE login_name = 'admin'", con).ExecuteNonQuery()
        End Using
        Dim toCs = LSDb.SQLiteConnectionString(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db3"))
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            MigrateCommon.MigrateData(ServerDatabaseType.SQLITE, ServerDatabaseType.SQLITE, "", fromCs, toCs, True)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Using con As New SQLiteConnection(toCs)
            con.Open()
            Assert.Equal(5.5D, CDec(New SQLiteCommand("SELECT time_zone_value FROM om_user_master WHERE login_name = 'admin'", con).ExecuteScalar()))
        End Using
    End Sub

    <Fact>
    Public Sub CalendarDatabase_RecordsDeletedTasksOncePerUser()
        modCommon.OpenCalendarDBConnection(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db3"))
        Dim deleted As New OutputCalendar.OTDeletedTask()
        deleted.AddDeletedTask(New Long() {6, 5}, 7)
        deleted.AddDeletedTask(New Long() {5}, 7)
        Assert.Equal(New Long() {5, 6}, deleted.GetDeletedTasks(7))
        Assert.Empty(deleted.GetDeletedTasks(8))
    End Sub

    <Fact>
    Public Sub KeyValidators_RefuseWithoutAKey()
        For Each kv As ILSKeyValidation In {New OMProKeyValidation(), New OMTrialKeyValidation(), New OMPartialKeyValidation()}
            Assert.False(kv.IsRegistrationValid("Acme", ""))
            Assert.False(kv.IsRegistrationValid("Acme", "NOT-A-REAL-KEY-0000"))
        Next
    End Sub
End Class
