Imports System.Data.Entity
Imports BELREDOR.CALTANIA
Imports MySql.Data.MySqlClient
Imports Xunit

''' <summary>
''' Copying a server database from MySQL (MariaDB from Debian, run here on a private port) into a
''' new SQLite database.
''' </summary>
Public Class MigrateMySQLTests

    Private Shared Function Run(file As String, args As String) As Process
        Return Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
    End Function

    <Fact>
    Public Sub MigrateData_CopiesMySQLRowsIntoSQLite()
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim port = 23000 + New Random().Next(5000)
        Dim init = Run("mariadb-install-db", $"--no-defaults --datadir={dir} --auth-root-authentication-method=normal --skip-test-db")
        init.WaitForExit()
        ' MySql.Data 8.0.31 reads every collation id; MariaDB 10.10+ reports some as NULL unless
        ' old-mode NO_NULL_COLLATION_IDS is set.
        Dim server = Run("mariadbd", $"--no-defaults --datadir={dir} --socket={dir}/s.sock --port={port} --bind-address=127.0.0.1 --user=root --skip-grant-tables --old-mode=NO_NULL_COLLATION_IDS")
        Try
            Dim adminCs = LSDb.MySQLServerConnectionString("127.0.0.1", CStr(port), "", "root", "")
            Dim tries = 0
            While Not LSDb.TestConnection(ServerDatabaseType.MYSQL, adminCs)
                tries += 1
                Assert.True(tries < 60, "MariaDB did not start")
                Threading.Thread.Sleep(500)
            End While
            Using con As New MySqlConnection(adminCs)
                con.Open()
                Call New MySqlCommand("CREATE DATABASE srv", con).ExecuteNonQuery()
            End Using
            Dim mysqlCs = LSDb.MySQLServerConnectionString("127.0.0.1", CStr(port), "srv", "root", "")
            Call New MigrateMySQLData(mysqlCs).CreateTables()
            Using con As New MySqlConnection(mysqlCs)
                con.Open()
                Call New MySqlCommand("INSERT INTO om_company_master (company_name) VALUES ('Acme'); INSERT INTO om_group_master (name, company_id) VALUES ('Sales', 1); " &
                                      "INSERT INTO om_user_master (login_name, display_name, group_id, active) VALUES ('alice', 'Alice', 1, 1); INSERT INTO om_company_user (company_id, user_id) VALUES (1, 1)", con).ExecuteNonQuery()
            End Using

            Dim sqliteCs = LSDb.SQLiteConnectionString(Path.Combine(dir, "copy.db3"))
            MigrateCommon.MigrateData(ServerDatabaseType.MYSQL, ServerDatabaseType.SQLITE, "srv", mysqlCs, sqliteCs, True)

            Database.SetInitializer(Of Entity.ServerDbContext)(New Provider.SQLiteCreateTablesIfNotExist(Of Entity.ServerDbContext))
            Dim copy As New LSDb(sqliteCs)
            Assert.Equal("Acme", copy.GetCompany(1).CompanyName)
            Dim alice = copy.GetUserList(1).Single()
            Assert.Equal("alice", alice.LoginName)
            Assert.Equal("Sales", alice.GroupName)
        Finally
            server.Kill()
            server.WaitForExit()
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
