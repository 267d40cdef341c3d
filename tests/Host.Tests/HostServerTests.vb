Imports System.Threading
Imports BELREDOR.Host
Imports BELREDOR.User
Imports Xunit

''' <summary>The server program (ServerProcess) with the Desk granted to its first company user only: the Desk's server
''' half maps that user (id 2; the default admin is 1) to a desk account in its desk.db3.</summary>
Public Class DeskGrantedServer
    Inherits ServerProcess

    Public Sub New()
        MyBase.New(AddressOf GrantDeskToFirstUser)
        CompanyUsersApart(Folder, "ann", "ben", "cid")
    End Sub

    Private Shared Sub GrantDeskToFirstUser(folder As String)
        Using c As New System.Data.SQLite.SQLiteConnection("Data Source=" & IO.Path.Combine(folder, "Plugins", "desk.db3"))
            c.Open()
            Using cmd = c.CreateCommand()
                cmd.CommandText = "CREATE TABLE om_desk_user (om_user_id Integer NULL, username nvarchar(100) NULL, password nvarchar(100) NULL, error_message NTEXT NULL, last_message_date DATETIME);" &
                                  "INSERT INTO om_desk_user (om_user_id, username, password) VALUES (2, 'agent', '')"
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class

''' <summary>Client hosts signed in to the server program as users of one company (none of them another's favourite).</summary>
Public Class HostServerTests
    Implements IClassFixture(Of DeskGrantedServer), IDisposable

    Private ReadOnly _hosts As New List(Of PluginHost)

    Public Sub New(server As DeskGrantedServer)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _hosts.ForEach(Sub(h) h.SignOff())
    End Sub

    Private Function SignedIn(name As String, ParamArray pluginNames As String()) As PluginHost
        Dim host As New PluginHost
        For Each p In pluginNames
            host.AddPlugin(New PluginHost.LoadedPlugin With {.Names = {p}, .Module = New RecordingModule})
        Next
        Assert.Null(host.SignIn("127.0.0.1", 14120, name, name & "-pw"))
        _hosts.Add(host)
        Return host
    End Function

    <Fact>
    Public Sub EachUserRunsOnlyThePluginsTheServerGrantsHim()
        Dim ann = SignedIn("ann", Plugin.PluginNames.OUTPUT_DESK, Plugin.PluginNames.MAIL)
        Dim ben = SignedIn("ben", Plugin.PluginNames.OUTPUT_DESK, Plugin.PluginNames.MAIL)
        Assert.Equal({"OutputDesk", "Mail"}, ann.Plugins.Select(Function(p) p.Name))
        Assert.True(CType(ann.Plugins(0).Module, RecordingModule).SignedIn)
        Assert.Equal({"Mail"}, ben.Plugins.Select(Function(p) p.Name))
    End Sub

    <Fact>
    Public Sub EachUserListsTheCompanyWithFullAddressesAndSeesAnotherSignInAndOut()
        Dim ann = SignedIn("ann")
        Assert.True(SpinWait.SpinUntil(Function() ann.GetUserList().Count = 2, 30000), "the company's users")
        Dim ben = ann.GetUserList().Single(Function(u) u.DisplayName = "ben")
        Assert.Equal("Sales", ben.Groupname)
        Assert.Equal(ann.CurrentUser.JKey.Server, ben.JKey.Server)
        Assert.False(String.IsNullOrWhiteSpace(ben.JKey.Server))
        Assert.Equal(UserStatus.Offline, ben.UserStatus)

        ' ben signs in after a refused attempt.
        Dim benHost As New PluginHost
        Assert.NotNull(benHost.SignIn("127.0.0.1", 14120, "ben", "wrong"))
        Assert.Null(benHost.SignIn("127.0.0.1", 14120, "ben", "ben-pw"))
        Assert.True(SpinWait.SpinUntil(Function() ann.GetUser(ben.UserId).UserStatus = UserStatus.Online, 30000), "ben's sign-in")
        ' ben sees ann, who was signed in before him, online (the roster's statuses).
        Assert.True(SpinWait.SpinUntil(Function() If(benHost.GetUser(ann.CurrentUser.UserId)?.UserStatus, UserStatus.None) = UserStatus.Online, 30000), "ann's status")
        ' His closing stream tag reaches the server before his connection closes: he is signed out at once.
        benHost.SignOff()
        Assert.True(SpinWait.SpinUntil(Function() ann.GetUser(ben.UserId).UserStatus = UserStatus.Offline, 5000), "ben's sign-out")
    End Sub
End Class

''' <summary>The server program with the directory it asks.</summary>
Public Class FirstSignInTests
    ''' <summary>A user whom the directory sign-in makes reaches the list of a user signed in (the server's UPDATEUSER notice).</summary>
    <Fact>
    Public Sub AUserTheDirectorySignInMakesJoinsTheListOfOthers()
        Using directory As New DirectoryProcess(), server As New ServerProcess()
            ServerProcess.CompanyUsersApart(server.Folder, "ann")
            Dim ann As New PluginHost, eva As New PluginHost
            Assert.Null(ann.SignIn("127.0.0.1", 14120, "ann", "ann-pw"))
            Assert.Null(eva.SignIn("127.0.0.1", 14120, "eva", "eva-secret"))
            Try
                Assert.True(SpinWait.SpinUntil(Function() ann.IsUserOnline(eva.CurrentUser.Key), 10000), "eva is not listed online")
                Assert.Equal(eva.CurrentUser.DisplayName, ann.GetUser(eva.CurrentUser.UserId).DisplayName)
            Finally
                ann.SignOff()
                eva.SignOff()
            End Try
        End Using
    End Sub
End Class
