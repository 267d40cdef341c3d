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

    ''' <summary>The server manager (029) in the server's folder downloads and sets up the Wall (its IDownloadModule) through
    ''' the stand-ins, into MariaDB as the Wall's database user of OutputMysql.ini, whose password has a dollar sign and
    ''' quotes, and stamps the change for the server.</summary>
    <Fact>
    Public Sub ServerManager_DownloadsTheWall_DeploysAgainstMariaDB()
        Dim dir = NewFolder(), password = "O'Sun$hine""7"
        ' The bundle's MySQL answers on 14406 (OutputServices.GetMySQLSettings' default); a private MariaDB stands there.
        Call Run("mariadb-install-db", $"--no-defaults --datadir={dir}/db --auth-root-authentication-method=normal --skip-test-db").WaitForExit()
        Dim server = Run("mariadbd", $"--no-defaults --datadir={dir}/db --socket={dir}/s.sock --port=14406 --bind-address=127.0.0.1 --user=root --old-mode=NO_NULL_COLLATION_IDS")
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
                Dim create As New MySqlCommand("CREATE DATABASE outputwall; CREATE USER wall@localhost IDENTIFIED BY @p; GRANT ALL ON outputwall.* TO wall@localhost", con)
                create.Parameters.AddWithValue("@p", password)
                create.ExecuteNonQuery()
            End Using
            ' The Windows service control stand-in (stubs/WindowsServiceControl/sc.exe) on the PATH.
            Dim repo = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
            Environment.SetEnvironmentVariable("PATH", Path.Combine(repo, "stubs", "WindowsServiceControl") & ":" & Environment.GetEnvironmentVariable("PATH"))
            Environment.SetEnvironmentVariable("SC_STANDIN_DIR", Path.Combine(dir, "services"))

            Using serverProgram As New ServerProcess(Sub(f)
                                                         Directory.CreateDirectory(Path.Combine(f, "Plugins", "Output"))
                                                         File.WriteAllText(Path.Combine(f, "Plugins", "Output", "OutputMysql.ini"), "[DBCONFIG]" & vbCrLf & "DBUsername=wall" & vbCrLf & "DBPassword=" & password & vbCrLf)
                                                     End Sub), downloads As New Stubs.WallVendorDownload.VendorDownloadServer(14190)
                serverProgram.RunServerManager("plugins")
                ' The package addresses (this project's App.config) point 029 at the stand-in download server.
                Dim cfg = Path.Combine(serverProgram.Folder, "BELREDOR.ServerManager.exe.config")
                File.WriteAllText(cfg, File.ReadAllText(cfg).Replace("</configuration>", "<appSettings>" & String.Concat(System.Configuration.ConfigurationManager.AppSettings.AllKeys.Select(
                    Function(k) $"<add key=""{k}"" value=""{System.Configuration.ConfigurationManager.AppSettings(k)}"" />")) & "</appSettings></configuration>"))

                Dim lines = serverProgram.RunServerManager("plugins", "Output Wall", "download")

                Assert.Equal({"Downloading Apache Files", "Downloading MySQL Files", "Downloading Output Wall Files", "Update Config File", "Starting Apache Server", "Starting MySQL Server", "Updating Configuration Files"},
                             lines.Where(Function(s) s.StartsWith("Downloading") OrElse s.StartsWith("Starting") OrElse s.StartsWith("Updat")).Distinct().ToArray())
                Assert.Contains("Output Wall: download done", lines)
                Assert.True(File.Exists(Path.Combine(dir, "services", OutputServiceTypes.APACHE)))
                Dim dbConfig = File.ReadAllText(Path.Combine(serverProgram.Folder, "Plugins", "Output", "www", "output", "application", "config", "client.db.php"))
                Assert.Contains("'localhost:14406'", dbConfig)
                Assert.Contains("['password'] = 'O\'Sun$hine""7';", dbConfig)
                ' The Wall's pages call the server's Web API (ls.cfg's ListenWebAPIServerPort); the Wall itself is on the web server port.
                Assert.Contains("'http://127.0.0.1:14126/'", File.ReadAllText(Path.Combine(serverProgram.Folder, "Plugins", "Output", "www", "output", "application", "config", "client.php")))
                ConfigOpt.Initialize(Path.Combine(serverProgram.Folder, "ls.cfg"))
                Assert.Equal("True", ConfigOpt.GetOption("Downloaded", ""))
                Assert.Equal("http://127.0.0.1:14125/output/wall/", ConfigOpt.GetOption("URL", ""))
                Dim serverDb As New LSDb(LSDb.SQLiteConnectionString(Path.Combine(serverProgram.Folder, "DraleZa.db3")))
                Assert.NotNull(serverDb.GetSettingsByBigType(serverDb.GetFirstCompanyID(), "PluginProcessDate"))
            End Using
            Using con As New MySqlConnection(LSDb.MySQLServerConnectionString("127.0.0.1", "14406", "outputwall", "wall", password))
                con.Open()
                Assert.Equal("127.0.0.1:14125,127.0.0.1:14125", New MySqlCommand("SELECT domain_url FROM ot_entity_accounts WHERE entity_id = 1", con).ExecuteScalar())
            End Using
        Finally
            server.Kill()
            server.WaitForExit()
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>029's start in the server's folder opens a plug-in's settings (its configuration class) with the server's
    ''' host; once loaded (ready: under Mono the form shows before its Load), save plays the user who saves them.</summary>
    Private Shared Sub Settings(serverProgram As ServerProcess, title As String, ready As Func(Of Form, Boolean), save As Action(Of Form))
        Environment.CurrentDirectory = serverProgram.Folder
        ' 029 runs its dialog on this thread (one UI thread in the process: Mono's WinForms takes no second one); a timer on
        ' its message loop fills and saves the dialog once it is ready, or closes it after a minute.
        Dim saved As Boolean = False, until = Date.Now.AddSeconds(60)
        Using t As New Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   Dim form = Application.OpenForms.OfType(Of Configuration)().FirstOrDefault()
                                   ' A configuration class that cannot be made leaves 029's message loop without a form.
                                   If form Is Nothing AndAlso Date.Now > until Then t.Stop() : Application.ExitThread()
                                   If form Is Nothing OrElse Not form.Visible Then Return
                                   If ready(form) Then
                                       t.Stop() : saved = True : save(form)
                                   ElseIf Date.Now > until Then
                                       t.Stop() : form.Close()
                                   End If
                               End Sub
            t.Start()
            ServerManager.Program.Main({"plugins", title, "settings"})
        End Using
        Assert.True(saved, title)
    End Sub

    <Fact>
    Public Sub ServerManager_OpensAndSavesTheWallsAndTheInterlinksSettings()
        ' The Wall set up on its built-in MySQL (no restart of its services on save).
        Using serverProgram As New ServerProcess(Sub(f)
                                                     ConfigOpt.Initialize(Path.Combine(f, "ls.cfg"))
                                                     ConfigOpt.SetOption("MySQLServiceType", "D")
                                                     ConfigOpt.Store()
                                                 End Sub)
            ServerProcess.CompanyUser(serverProgram.Folder, "ann")
            Settings(serverProgram, "Output Wall", Function(f) CType(f.Controls.Find("lstUsers", True).Single(), ListView).Items.Count > 0, Sub(f)
                                                       CType(f.Controls.Find("optDeniedGroup", True).Single(), RadioButton).Checked = True
                                                       CType(f.Controls.Find("lstUsers", True).Single(), ListView).Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = "Sales").Checked = True
                                                       CType(f.Controls.Find("btnSave", True).Single(), Button).PerformClick()
                                                   End Sub)
            Settings(serverProgram, "Interlink Server", Function(f) CType(f.Controls.Find("dgvUsers", True).Single(), DataGridView).DataSource IsNot Nothing, Sub(f)
                                                            f.Controls.Find("txtRSServerIP", True).Single().Text = "127.0.0.1:14221"
                                                            f.Controls.Find("txtRSIdentificationName", True).Single().Text = "Branch B"
                                                            f.Controls.Find("txtRSAccessKey", True).Single().Text = "key-b"
                                                            CType(f.Controls.Find("btnRSSave", True).Single(), Button).PerformClick()
                                                        End Sub)

            ConfigOpt.Initialize(Path.Combine(serverProgram.Folder, "ls.cfg"))
            Dim db As New LSDb(LSDb.SQLiteConnectionString(Path.Combine(serverProgram.Folder, "DraleZa.db3")))
            Assert.Equal("DG", ConfigOpt.GetOption("RestrictionType", ""))
            Assert.Equal(CStr(db.GetGroup(CInt(db.GetFirstCompanyID()), "Sales").GroupID), ConfigOpt.GetOption("RestrictionGroups", ""))
            Assert.NotNull(db.GetSettingsByBigType(db.GetFirstCompanyID(), "PluginProcessDate"))
            ' 028 keeps its servers beside its DLL: in this process, the copy loaded first (another test may have loaded one).
            Dim rs = AppDomain.CurrentDomain.GetAssemblies().First(Function(a) a.GetName().Name = "BELREDOR.RemoteServer").Location
            Using c As New Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(Path.GetDirectoryName(rs), "OMRS.db3"))
                c.Open()
                Assert.Equal("Branch B", New Data.SQLite.SQLiteCommand("SELECT identification_name FROM om_remoteserver WHERE server_ip = '127.0.0.1:14221'", c).ExecuteScalar())
            End Using
        End Using
    End Sub

    ''' <summary>The Desk's settings (DeskConfiguration) store an agent's desk account and the chat service beside the half.</summary>
    <Fact>
    Public Sub ServerManager_OpensTheDesksSettings_StoresAnAgentsDeskAccount()
        Using serverProgram As New ServerProcess()
            Dim ann = New LSDb(LSDb.SQLiteConnectionString(Path.Combine(serverProgram.Folder, "DraleZa.db3"))).GetUser(ServerProcess.CompanyUser(serverProgram.Folder, "ann")).UserID
            Settings(serverProgram, "Output Desk", Function(f) f.Controls.Find("dgvUsers", True).OfType(Of DataGridView)().Any(Function(g) g.RowCount > 0), Sub(f)
                                                       Dim row = CType(f.Controls.Find("dgvUsers", True).Single(), DataGridView).Rows(0)
                                                       row.Cells("ServerUserID").Value = ann : row.Cells("Username").Value = "agent" : row.Cells("Password").Value = "secret"
                                                       CType(f.Controls.Find("rdoSelfHosted", True).Single(), RadioButton).Checked = True
                                                       f.Controls.Find("txtSelfHostUrl", True).Single().Text = "127.0.0.1:8088"
                                                       CType(f.Controls.Find("btnSave", True).Single(), Button).PerformClick()
                                                   End Sub)
            ' The half keeps both beside its DLL: in this process, the copy loaded first.
            Dim half = Path.GetDirectoryName(AppDomain.CurrentDomain.GetAssemblies().First(Function(a) a.GetName().Name = "BELREDOR.Desk.Server").Location)
            Using c As New Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(half, "desk.db3"))
                c.Open()
                Assert.Equal("agent", New Data.SQLite.SQLiteCommand("SELECT username FROM om_desk_user WHERE om_user_id = " & ann, c).ExecuteScalar())
            End Using
            Assert.Contains("<OptionValue>127.0.0.1:8088</OptionValue>", File.ReadAllText(Path.Combine(half, "desk.cfg")))
        End Using
    End Sub

    <Fact>
    Public Sub ClientSettingsDialog_LoadsCompanyFlagsAndSavesAChange()
        Database.SetInitializer(Of Entity.ServerDbContext)(New Provider.SQLiteCreateTablesIfNotExist(Of Entity.ServerDbContext))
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
            ' The stored idle minutes are the drop-down's selection; edit/delete keeps its default (none stored).
            Assert.Equal("15", CType(frm.Controls.Find("cboIdle", True).Single(), ComboBox).SelectedValue)
            Assert.Equal("3", CType(frm.Controls.Find("cboEditDelete", True).Single(), ComboBox).SelectedValue)
            CType(frm.Controls.Find("chkVideoChat", True).Single(), CheckBox).Checked = False
            CType(frm.Controls.Find("btnOK", True).Single(), Button).PerformClick()
            Assert.Equal(DialogResult.OK, frm.DialogResult)
        End Using
        Assert.False(db.GetClientSettings(1).VideoChat)
    End Sub
End Class
