Imports System.Reflection
Imports BELREDOR.Plugin
Imports BELREDOR.PluginService
Imports BELREDOR.RemoteServer.DB
Imports BELREDOR.RemoteServer.DB.SQLite
Imports Xunit

''' <summary>
''' 028 as the server finds it (027), and its admin form AddRemoteServer adding, editing and removing a remote server in
''' its store OMRS.db3, read back through a new store object as after a restart.
''' </summary>
Public Class RemoteServerTests
    Private ReadOnly _host As New TestPluginHost

    ''' <summary>A fresh store beside the plug-in, opened as the server opens the plug-in.</summary>
    Public Sub New()
        Call New RDModule().Close()
        IO.File.Delete(Config.GetSQLitePath())
        Call New RDModule().Init(_host, "rs")
    End Sub

    Private Shared Sub Restart(host As IPluginHost)
        Call New RDModule().Close()
        Call New RDModule().Init(host, "rs")
    End Sub

    Private Shared Function Ctl(Of T)(f As Form, name As String) As T
        Return CType(f.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), T)
    End Function

    Private Shared Sub Run(f As Form, method As String, ParamArray args() As Object)
        f.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, args)
        Application.DoEvents()
    End Sub

    Private Shared Function OpenForm(serverID As Long) As AddRemoteServer
        Dim f As New AddRemoteServer(serverID)
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Private Shared Sub Fill(f As Form, ip As String, name As String, key As String)
        Ctl(Of TextBox)(f, "txtRSServerIP").Text = ip
        Ctl(Of TextBox)(f, "txtRSIdentificationName").Text = name
        Ctl(Of TextBox)(f, "txtRSAccessKey").Text = key
    End Sub

    <Fact>
    Public Sub ReadPlugins_FindsTheInterlinkRoles_AndInitOpensItsStore()
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim dll = GetType(RDModule).Assembly.Location
        IO.File.Copy(dll, Path.Combine(dir, Path.GetFileName(dll)))

        Dim p = PluginServices.ReadPlugins(dir).Single()
        Assert.Equal("BELREDOR.RemoteServer.DB.RSInformation", p.IInformationClassName)
        Assert.Equal("BELREDOR.RemoteServer.DB.RDModule", p.IModuleClassName)
        Assert.Equal("BELREDOR.RemoteServer.DB.RSChatModule", p.IChatModuleClassName)
        Assert.Equal("BELREDOR.RemoteServer.DB.AddRemoteServer", p.ConfigurationClassName)
        Assert.IsAssignableFrom(Of Configuration)(PluginServices.CreateInstance(p.AssemblyPath, p.ConfigurationClassName))
        Dim info = CType(PluginServices.CreateInstance(p.AssemblyPath, p.IInformationClassName), IPluginInformation)
        Assert.Equal("Interlink Server", info.Title)
        Assert.NotNull(info.Logo)

        CType(PluginServices.CreateInstance(p.AssemblyPath, p.IModuleClassName), IModule).Init(_host, "rs")
        Dim db = Path.Combine(Path.GetDirectoryName(p.AssemblyPath), "OMRS.db3")
        Assert.True(IO.File.Exists(db))
    End Sub

    <Fact>
    Public Sub AddRemoteServer_Save_StoresTheServerAndItsSharedUser_AndTheyOutliveARestart()
        Dim f = OpenForm(0)
        Fill(f, "127.0.0.1:14221", "Branch B", "key-b")
        Ctl(Of BELREDOR.Common.FlatTextBox)(f, "txtUser").TBox.Tag = 7L
        Ctl(Of BELREDOR.Common.FlatTextBox)(f, "txtUser").TBox.Text = "Ann"
        Run(f, "btnAdd_Click", Nothing, EventArgs.Empty)
        Run(f, "btnRSSave_Click", Nothing, EventArgs.Empty)

        Restart(_host)
        Dim s = New RSServer().GetServers().Single()
        Assert.Equal({"127.0.0.1:14221", "Branch B", "key-b"}, {s.ServerIP, s.IdentificationName, s.AccessKey})
        Assert.True(s.IsOwner)
        Assert.Equal(7L, New RSUser().GetUsers(s.RemoteServerID).Single().OMUserID)
        Assert.Equal($"ReConnectRemoteServer {s.RemoteServerID} key-b  True", _host.Calls.Single())
    End Sub

    ''' <summary>A user picked from the search list is added, then another is typed in full and added: each row shares
    ''' its own user.</summary>
    <Fact>
    Public Sub AddRemoteServer_AUserTypedAfterAPickedOne_IsSharedAsHimself()
        Dim f = OpenForm(0)
        Fill(f, "127.0.0.1:14221", "Branch B", "key-b")
        Dim box = Ctl(Of BELREDOR.Common.FlatTextBox)(f, "txtUser").TBox
        box.Text = "Ann"
        Run(f, "AssignSelectedUser", Ctl(Of DataGridView)(f, "dgvSearchUsers").Item(0, 0))
        Run(f, "btnAdd_Click", Nothing, EventArgs.Empty)
        box.Text = "Bob"
        Run(f, "btnAdd_Click", Nothing, EventArgs.Empty)
        Run(f, "btnRSSave_Click", Nothing, EventArgs.Empty)

        Dim s = New RSServer().GetServers().Single()
        Assert.Equal({7L, 8L}, New RSUser().GetUsers(s.RemoteServerID).Select(Function(u) u.OMUserID).OrderBy(Function(id) id))
    End Sub

    <Fact>
    Public Sub AddRemoteServer_Edit_UpdatesTheStoredServer_AndReconnectsWithTheOldKey()
        Dim id = New RSServer().AddServer(0, "127.0.0.1:14221", "Branch B", "key-b", True, False)
        Dim f = OpenForm(id)
        Assert.Equal("Branch B", Ctl(Of TextBox)(f, "txtRSIdentificationName").Text)
        Fill(f, "127.0.0.1:14221", "Branch C", "key-c")
        Run(f, "btnRSSave_Click", Nothing, EventArgs.Empty)

        Restart(_host)
        Dim s = New RSServer().GetServer(id)
        Assert.Equal({"Branch C", "key-c"}, {s.IdentificationName, s.AccessKey})
        Assert.Equal($"ReConnectRemoteServer {id} key-c key-b True", _host.Calls.Single())
    End Sub

    <Fact>
    Public Sub AddRemoteServer_Remove_DeletesTheServerAndItsUsers_AndTellsTheHost()
        Dim id = New RSServer().AddServer(0, "127.0.0.1:14221", "Branch B", "key-b", True, False)
        Call New RSUser().AddUsers(id, New List(Of RSUserArgs) From {New RSUserArgs With {.OMUserID = 7, .AccessKey = "u7"}})
        Dim f = OpenForm(id)
        Run(f, "DeleteRemoteServer", id)

        Restart(_host)
        Assert.Empty(New RSServer().GetServers())
        Assert.Empty(New RSUser().GetUsers(id))
        Assert.Equal($"DeleteRemoteServer rs {id} key-b", _host.Calls.Single())
    End Sub

    ''' <summary>The refresh icon of a stored server (as in 029's process, where the host only hands the refresh on): the
    ''' icon is enabled again and the grids show the store as it is now.</summary>
    <Fact>
    Public Sub AddRemoteServer_Refresh_ReloadsTheGrids()
        Dim id = New RSServer().AddServer(0, "127.0.0.1:14221", "Branch B", "key-b", True, False)
        Dim f = OpenForm(id)
        Call New RSUser().AddUsers(id, New List(Of RSUserArgs) From {New RSUserArgs With {.OMUserID = 7, .AccessKey = "u7", .IsActive = True}})
        Run(f, "picRefresh_Click", Nothing, EventArgs.Empty)
        Assert.True(Ctl(Of PictureBox)(f, "picRefresh").Enabled)
        Assert.Equal(1, Ctl(Of DataGridView)(f, "dgvUsers").Rows.Count)
    End Sub

    <Fact>
    Public Sub AddRemoteServer_Unshare_TakesTheUserOutOfTheStore()
        Dim id = New RSServer().AddServer(0, "127.0.0.1:14221", "Branch B", "key-b", True, False)
        Call New RSUser().AddUsers(id, New List(Of RSUserArgs) From {New RSUserArgs With {.OMUserID = 7, .AccessKey = "u7", .IsActive = True}})
        Dim f = OpenForm(id)
        Dim grid = Ctl(Of DataGridView)(f, "dgvUsers")
        ' The Delete cell's click, as the grid raises it.
        grid.GetType().GetMethod("OnCellContentClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grid, {New DataGridViewCellEventArgs(grid.Columns("Delete").Index, 0)})
        Run(f, "btnRSSave_Click", Nothing, EventArgs.Empty)
        Assert.Empty(New RSUser().GetUsers(id))
    End Sub

    <Fact>
    Public Sub ChatModule_AnswersTheServerFromTheSharedUsers()
        Dim id = New RSServer().AddServer(0, "127.0.0.1:14221", "Branch B", "key-b", True, False)
        Call New RSUser().AddUsers(id, New List(Of RSUserArgs) From {New RSUserArgs With {.OMUserID = 7, .AccessKey = "u7", .IsActive = True}})
        Dim chat As New RSChatModule
        Assert.Equal({7L}, chat.GetSyncUsers(id))
        Assert.True(chat.ValidateUser(7))
        Assert.False(chat.ValidateUser(8))
        Assert.True(chat.CheckUserExistsByIdentificationName("Branch B", 7))
        Assert.False(chat.CheckUserExistsByIdentificationName("Branch C", 7))
        Assert.False(chat.IsUserConnected(id, 7))
    End Sub
End Class
