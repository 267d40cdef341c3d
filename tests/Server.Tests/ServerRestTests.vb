Imports System.Net
Imports BELREDOR.CALTANIA
Imports BELREDOR.Client
Imports Xunit

''' <summary>
''' The running server (ServerProcess) answering a REST controller over its Web API listener (ls.cfg: 127.0.0.1:14126)
''' and a roster IQ from its database.
''' </summary>
Public Class ServerRestTests
    Implements IClassFixture(Of ServerProcess)

    Private ReadOnly _server As ServerProcess
    Private ReadOnly _run As ServerRunTests

    Public Sub New(server As ServerProcess)
        _server = server
        _run = New ServerRunTests(server)
    End Sub

    Private Function Db() As LSDb
        Return New LSDb(LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3")))
    End Function

    ''' <summary>GET on the Web API with an API-Key header; the body, retried while the listener is still starting.</summary>
    Private Shared Function GetApi(path As String, apiKey As String) As String
        Dim until = Date.Now.AddSeconds(60)
        Do
            Try
                Using web As New WebClient()
                    web.Headers("API-Key") = apiKey
                    Return web.DownloadString("http://localhost:14126/" & path)
                End Using
            Catch ex As WebException When Date.Now < until AndAlso ex.Response Is Nothing
                Threading.Thread.Sleep(1000)
            End Try
        Loop
    End Function

    <Fact>
    Public Sub TheDepartmentsControllerAnswersARegisteredApiKey()
        Dim user = _run.CompanyUser("dee")
        ' An API of dee's company, registered the way the data layer adds rows (ServerDbContext.AddToom_api).
        Using ctx As New Entity.ServerDbContext(LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3")))
            ctx.AddToom_api(New Model.om_api With {.company_id = Db().GetUser(user).CompanyID, .name = "crm", .api_key = "key-dee"})
            ctx.SaveChanges()
        End Using
        Dim body = GetApi("api/departments/Sales", "key-dee")
        Assert.Contains("""name"":""Sales""", body)
        Assert.Contains("""dee""", body)
        ' An unknown key is turned away by APITokenInspector before any controller runs.
        Dim refused = Assert.Throws(Of WebException)(Function() GetApi("api/departments/Sales", "no-such-key"))
        Using reader As New StreamReader(refused.Response.GetResponseStream())
            Assert.Contains("Invalid API Key", reader.ReadToEnd())
        End Using
    End Sub

    Private Shared Function SendApi(path As String, method As String, body As String, apiKey As String) As String
        Using web As New WebClient()
            web.Headers("API-Key") = apiKey
            web.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Return web.UploadString("http://localhost:14126/" & path, method, body)
        End Using
    End Function

    ''' <summary>api/users (UsersController) adds a user to the key's company, who signs in; then changes and deletes him.</summary>
    <Fact>
    Public Sub TheUsersControllerAddsChangesAndDeletesAUser()
        Using ctx As New Entity.ServerDbContext(LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3")))
            ctx.AddToom_api(New Model.om_api With {.company_id = Db().GetUser(_run.CompanyUser("gil", "Delta")).CompanyID, .name = "hr", .api_key = "key-gil"})
            ctx.SaveChanges()
        End Using
        Assert.Contains("""gil""", GetApi("api/departments", "key-gil"))
        Assert.Contains("""Success""", SendApi("api/users", "POST", "username=hal&password=hal-pw&displayname=Hal&department=Sales", "key-gil"))
        ServerRunTests.SignIn("hal", "hal-pw").Close()
        SendApi("api/users/hal", "PUT", "displayname=Hal+Hart", "key-gil")
        Assert.Equal({"Hal Hart", "Sales"}, {Db().GetUser("hal").DisplayName, Db().GetGroupName(Db().GetUser("hal").GroupId)})
        Assert.Contains("""Success""", SendApi("api/users/hal", "DELETE", "", "key-gil"))
        Assert.Null(Db().GetUser("hal"))
    End Sub

    <Fact>
    Public Sub TheRosterComesFromTheDatabase()
        Dim colleague = _run.CompanyUser("eve")
        Dim user = _run.CompanyUser("fay")
        ' The roster holds the user's favourites (om_user_favorite).
        Dim eve = Db().GetUser(colleague)
        Db().AddUserFavorite(Db().GetUser(user).UserID, eve.UserID)
        Dim client = ServerRunTests.SignIn(user, "fay-pw")
        Dim roster As BELREDOR.Packet.protocol.client.IQ = Nothing
        Dim done As New Threading.ManualResetEventSlim()
        AddHandler client.OnRoster, Sub(s, iq)
                                        roster = iq
                                        done.Set()
                                    End Sub
        client.RequestRoster()
        Assert.True(done.Wait(30000), "no roster answer")
        Assert.Contains(String.Format("<item name=""eve"" subscription=""both"" jid=""{0}@", eve.UserID), roster.ToString())
        client.Close()
    End Sub
End Class
