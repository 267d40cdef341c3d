Imports System.Data.Entity
Imports System.Reflection
Imports BELREDOR.CALTANIA
Imports BELREDOR.Plugin
Imports BELREDOR.PluginService
Imports MySql.Data.MySqlClient
Imports Xunit

''' <summary>
''' The server-side plug-ins: 014 (video conference) and 016 (Wall) as the server finds and starts them, 016's
''' deployment against MariaDB and the stand-ins, and 029's client-settings dialog on a server database.
''' </summary>
Public Class ServerPluginTests

    Private Shared Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    <Fact>
    Public Sub ReadPlugins_FindsVideoConferenceAndWall_AndInitGivesThemTheHost()
        Dim dir = NewFolder()
        For Each t In {GetType(VideoConferenceInformation), GetType(BELREDOR.Wall.WallInformation)}
            File.Copy(t.Assembly.Location, Path.Combine(dir, Path.GetFileName(t.Assembly.Location)))
        Next
        Dim found = PluginServices.ReadPlugins(dir)
        Dim vc = found.Single(Function(p) p.IInformationClassName = "VideoConferenceInformation")
        Dim wall = found.Single(Function(p) p.IInformationClassName = "BELREDOR.Wall.WallInformation")
        Assert.Equal("BELREDOR.Wall.WallConfig", wall.ConfigurationClassName)

        Dim host As New TestPluginHost
        For Each p In {vc, wall}
            CType(PluginServices.CreateInstance(p.AssemblyPath, p.IModuleClassName), IModule).Init(host, p.IModuleClassName)
            Dim modCommon = Assembly.LoadFrom(p.AssemblyPath).GetTypes().Single(Function(t) t.Name = "ModCommon")
            Assert.Same(host, modCommon.GetField("PLUGIN_HOST").GetValue(Nothing))
            Assert.Equal(p.IModuleClassName, modCommon.GetField("PLUGIN_ID").GetValue(Nothing))
        Next
    End Sub

    <Fact>
    Public Sub VideoConference_EnableAndDisable_UpdateThePluginForAllUsers()
        Dim host As New TestPluginHost
        Call New MainModule().Init(host, "vc")
        Dim actions As New PluginActions
        actions.EnablePlugin()
        actions.DisablePlugin()
        Assert.Equal({"UpdatePluginToAll vc", "UpdatePluginToAll vc"}, host.Calls.ToArray())
    End Sub

    Private Shared Function Run(file As String, args As String) As Process
        Return Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
    End Function

    <Fact>
    Public Sub Wall_Download_DeploysAgainstMariaDBAndReportsProgress()
        Dim dir = NewFolder()
        ' The bundle's MySQL answers on 14406 (OutputServices.GetMySQLSettings' default); a private MariaDB stands there.
        Call Run("mariadb-install-db", $"--no-defaults --datadir={dir}/db --auth-root-authentication-method=normal --skip-test-db").WaitForExit()
        Dim server = Run("mariadbd", $"--no-defaults --datadir={dir}/db --socket={dir}/s.sock --port=14406 --bind-address=127.0.0.1 --user=root --skip-grant-tables --old-mode=NO_NULL_COLLATION_IDS")
        Dim pluginRoot = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Plugins", "Output")
        Try
            Dim adminCs = LSDb.MySQLServerConnectionString("127.0.0.1", "14406", "", "root", "")
            Dim tries = 0
            While Not LSDb.TestConnection(ServerDatabaseType.MYSQL, adminCs)
                tries += 1
                Assert.True(tries < 60, "MariaDB did not start")
                Threading.Thread.Sleep(500)
            End While
            Using con As New MySqlConnection(adminCs)
                con.Open()
                Call New MySqlCommand("CREATE DATABASE outputwall", con).ExecuteNonQuery()
            End Using
            ' The Windows service control stand-in (stubs/WindowsServiceControl/sc.exe) on the PATH.
            Dim repo = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
            Environment.SetEnvironmentVariable("PATH", Path.Combine(repo, "stubs", "WindowsServiceControl") & ":" & Environment.GetEnvironmentVariable("PATH"))
            Environment.SetEnvironmentVariable("SC_STANDIN_DIR", Path.Combine(dir, "services"))
            ConfigOpt.Initialize(Path.Combine(dir, "ls.cfg"))

            Dim host As New TestPluginHost
            Call New BELREDOR.Wall.WallModule().Init(host, "wall")
            Dim statuses As New Concurrent.ConcurrentQueue(Of String)
            Dim maxProgress As Short
            Dim done As New Threading.ManualResetEvent(False)
            Dim deploy As New BELREDOR.Wall.DownloadModule
            AddHandler deploy.StatusChange, Sub(text) statuses.Enqueue(text)
            AddHandler deploy.SetMaxProgressValue, Sub(v) maxProgress = v
            AddHandler deploy.Completed, Sub() done.Set()
            Using New Stubs.WallVendorDownload.VendorDownloadServer(14190)
                deploy.Download()
                Assert.True(done.WaitOne(60000), "the deployment did not complete")
            End Using

            Assert.Equal({"Downloading Apache Files", "Downloading MySQL Files", "Downloading Output Wall Files", "Update Config File", "Starting Apache Server", "Starting MySQL Server", "Updating Configuration Files"},
                         statuses.Where(Function(s) s.StartsWith("Downloading") OrElse s.StartsWith("Starting") OrElse s.StartsWith("Updat")).Distinct().ToArray())
            Assert.True(maxProgress > 0)
            Assert.True(File.Exists(Path.Combine(dir, "services", OutputServiceTypes.APACHE)))
            Assert.Contains("'localhost:14406'", File.ReadAllText(Path.Combine(pluginRoot, "www", "output", "application", "config", "client.db.php")))
            Assert.Equal("True", ConfigOpt.GetOption("Downloaded", ""))
            Assert.Equal("http://127.0.0.1:14126/output/wall/", ConfigOpt.GetOption("URL", ""))
            Assert.Contains("UpdatePluginToAll wall", host.Calls)
            Using con As New MySqlConnection(LSDb.MySQLServerConnectionString("127.0.0.1", "14406", "outputwall", "root", ""))
                con.Open()
                Assert.Equal("127.0.0.1:14126,127.0.0.1:14126", New MySqlCommand("SELECT domain_url FROM ot_entity_accounts WHERE entity_id = 1", con).ExecuteScalar())
            End Using
        Finally
            server.Kill()
            server.WaitForExit()
            Directory.Delete(dir, True)
            If Directory.Exists(Path.GetDirectoryName(pluginRoot)) Then Directory.Delete(Path.GetDirectoryName(pluginRoot), True)
        End Try
    End Sub

    <Fact>
    Public Sub ClientSettingsDialog_LoadsCompanyFlagsAndSavesAChange()
        Database.SetInitializer(Of Entity.JalriVia)(New Provider.SQLiteCreateTablesIfNotExist(Of Entity.JalriVia))
        Dim cs = LSDb.SQLiteConnectionString(Path.Combine(NewFolder(), "server.db3"))
        Assert.True(LSDb.TestConnection(ServerDatabaseType.SQLITE, cs))
        Dim db As New LSDb(cs)
        db.SaveClientSettings(New DTO.ClientSettings With {.CompanyID = 1, .VoiceChat = False, .VideoChat = True, .Idle = True, .IdleMinutes = 15, .EditDeleteMessage = True})
        ServerManager.Program.gLS = db
        ServerManager.Program.COMPANY_ID = 1

        Using frm As New ServerManager.frmClientSettings
            frm.LoadData()
            frm.Show()
            Assert.False(CType(frm.Controls.Find("chkVoiceChat", True).Single(), CheckBox).Checked)
            ' The stored idle minutes are the drop-down's selection; edit/delete keeps its default (no column stores its minutes).
            Assert.Equal("15", CType(frm.Controls.Find("cboIdle", True).Single(), ComboBox).SelectedValue)
            Assert.Equal("3", CType(frm.Controls.Find("cboEditDelete", True).Single(), ComboBox).SelectedValue)
            CType(frm.Controls.Find("chkVideoChat", True).Single(), CheckBox).Checked = False
            CType(frm.Controls.Find("btnOK", True).Single(), Button).PerformClick()
            Assert.Equal(DialogResult.OK, frm.DialogResult)
        End Using
        Assert.False(db.GetClientSettings(1).VideoChat)
    End Sub
End Class
