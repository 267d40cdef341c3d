Imports System.Collections.Concurrent
Imports BELREDOR.CALTANIA
Imports BELREDOR.Drive
Imports BELREDOR.Host
Imports Xunit
Imports PMessage = BELREDOR.Packet.protocol.client.Message
Imports PIQ = BELREDOR.Packet.protocol.client.IQ

''' <summary>
''' The Drive plug-in in the client program's host, signed in to the server program (ServerProcess): the drive's
''' requests (023 Actions) answered by the server's drive actions (024 DriveFileActions) from its database and drive folder.
''' </summary>
Public Class DriveServerTests
    Implements IClassFixture(Of ServerProcess), IDisposable

    Private ReadOnly _server As ServerProcess
    Private ReadOnly _host As New PluginHost
    Private ReadOnly _answers As New BlockingCollection(Of BELREDOR.Packet.protocol.Element)
    Private Shared ReadOnly _db As ServerDatabase = ServerDatabase.Open()
    Private ReadOnly _driveRoot As String
    Private ReadOnly _me As String

    Public Sub New(server As ServerProcess)
        _server = server
        ' The server keeps the drive under Drive\<its first company at start> beside the program: none in a fresh database.
        _driveRoot = Path.Combine(server.Folder, "Drive", "0")
        Dim user = _db.CompanyUser(server.Folder, "dana", "DriveCo")
        DriveTests.LoadDrive(_host)
        AddHandler DriveFilesEventHandlers.MessageReceived, AddressOf OnAnswer
        AddHandler DriveFilesEventHandlers.IQReceived, AddressOf OnAnswer
        Assert.Null(_host.SignIn("127.0.0.1", 14120, user, "dana-pw"))
        _me = BELREDOR.User.UserServices.GetCurrentUser().JKey.Bare
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler DriveFilesEventHandlers.MessageReceived, AddressOf OnAnswer
        RemoveHandler DriveFilesEventHandlers.IQReceived, AddressOf OnAnswer
        _host.SignOff()
    End Sub

    Private Sub OnAnswer(e As BELREDOR.Packet.protocol.Element)
        If e.HasAttribute("cmd") OrElse e.HasAttribute("drivefile") Then _answers.Add(e)
    End Sub

    Private Function Answer(Of T As BELREDOR.Packet.protocol.Element)(cmd As Integer) As T
        Dim e As BELREDOR.Packet.protocol.Element = Nothing
        Do
            Assert.True(_answers.TryTake(e, 30000), "the server did not answer command " & cmd)
        Loop Until TypeOf e Is T AndAlso (cmd = 0 OrElse e.GetAttribute("cmd") = CStr(cmd))
        Return CType(e, T)
    End Function

    ''' <summary>A file kept in the user's server drive: its stored copy and one database row per version.</summary>
    Private Function StoredFile(name As String, ParamArray versions() As String) As String
        Dim userID = CLng(_me.Split("@"c)(0))
        Dim key = "k" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim filePath = String.Join("\", userID, key, name)
        Directory.CreateDirectory(Path.Combine(_driveRoot, CStr(userID), key))
        IO.File.WriteAllText(Path.Combine(_driveRoot, CStr(userID), key, name), "drive file")
        For i = 0 To versions.Length - 1
            _db.AddDriveFile(_server.Folder, userID, key, name, filePath, Now.AddMinutes(i - versions.Length), versions(i))
        Next
        Return key
    End Function

    <Fact>
    Public Sub AFileUploadedFromTheDriveTabIsKeptByTheServer()
        _host.ChangeDriveListTab()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".txt")
        IO.File.WriteAllText(path, New String("u"c, 10000))
        Call New FileWorker(CType(_host.GetListForm(), DriveFilesList)).UploadAllFiles(New BELREDOR.Packet.Jid(_me), {path}, "")
        ' Once sent, the file's latest version key is asked (FileWorker): the server has kept it by then.
        Dim key = Answer(Of PMessage)(131).Id
        Assert.Equal(IO.Path.GetFileName(path), _db.DriveFileName(_server.Folder, key))
        _host.GetListForm().Dispose()
    End Sub

    <Fact>
    Public Sub TheDriveListListsAFileOfTheServersDrive()
        Dim key = StoredFile("plan.txt", "v1")
        Actions.SendDriveFileRequest(userKey:=_me)
        Dim list = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DriveFilesResponse)(Answer(Of PMessage)(125).Body)
        Assert.Equal("plan.txt", Assert.Single(list.DriveFiles, Function(f) f.FileKey = key).FileName)
    End Sub

    <Fact>
    Public Sub ADeletedFileGoesToTheTrashAndIsRestored()
        Dim key = StoredFile("old.txt", "v1")
        Actions.SendDeleteDriveFileRequest(key, userKey:=_me)
        Answer(Of PMessage)(127)
        Assert.Null(_db.DriveFileName(_server.Folder, key))
        Actions.SendDriveTrashFileRequest(New BELREDOR.Packet.Jid(_me))
        Dim trash = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DriveFilesResponse)(Answer(Of PMessage)(132).Body)
        Assert.Equal("old.txt", Assert.Single(trash.DriveFiles, Function(f) f.FileKey = key).FileName)
        Actions.ActionExistingfile("restore", String.Join("\", _me.Split("@"c)(0), key, "old.txt"), isTrash:=True, yearMonth:=Now.ToString("yyyy-MM"))
        Assert.False(Answer(Of PMessage)(124).HasAttribute("err"))
        Assert.Equal("old.txt", _db.DriveFileName(_server.Folder, key))
    End Sub

    <Fact>
    Public Sub TheVersionsOfAFileAreListed()
        Dim key = StoredFile("draft.txt", "v1", "v2")
        Actions.SendDriveFileVersionsRequest(key, userKey:=_me)
        Dim versions = Answer(Of PMessage)(128)
        Assert.Equal("draft.txt", versions.GetAttribute("fname"))
        Assert.Equal(2, versions.Body.Split({"||"}, StringSplitOptions.None).Length)
    End Sub

    <Fact>
    Public Sub ADownloadAsksTheLatestVersionAndTheFileArrivesInTheClientsDriveFolder()
        Dim key = StoredFile("sheet.txt", "v1", "v2")
        _host.ChangeDriveListTab()
        Dim list = _host.GetListForm()
        list.Show()
        Actions.RequestDriveFileVersionKey(key, New BELREDOR.Packet.Jid(_me), "x\" & key & "\sheet.txt", "v1", True)
        Assert.Equal("v2", Answer(Of PMessage)(131).Body)
        Actions.SendDownloadFileRequest(key, "x\" & key & "\sheet.txt")
        Assert.Equal(key, Answer(Of PIQ)(0).GetAttribute("orghash"))
        ' The host's 018 transfer takes the offer; the list's FileWorker moves the file into the drive's folder.
        Dim arrived = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), BELREDOR.Client.Constants.PRODUCT_FOLDER_NAME, "Temp", "Drive", key & "_sheet.txt")
        Dim until = Now.AddSeconds(30)
        While Not IO.File.Exists(arrived) AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        list.Dispose()
        Assert.Equal("drive file", IO.File.ReadAllText(arrived))
    End Sub

    <Fact>
    Public Sub AFileMovedInTheListIsKeptInItsNewFolderByTheServer()
        Dim key = StoredFile("memo.txt", "v1")
        _host.ChangeDriveListTab()
        Dim list = CType(_host.GetListForm(), DriveFilesList)
        ' The row picked for the move (the page's menu sets it; Mono's WebBrowser has no page), then the folder opened.
        GetType(DriveFilesList).GetField("_fileKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(list, key)
        list.ToJID = New BELREDOR.Packet.Jid(_me)
        list.OpenSubFolder("Plans")
        Call New DriveFileScriptHelper(list).MoveFile()
        Assert.False(Answer(Of PMessage)(124).HasAttribute("err"))
        Assert.Equal("Plans", _db.DriveFileFolder(_server.Folder, key))
        list.Dispose()
    End Sub
End Class

''' <summary>
''' The server's database as the tests set it up and read it, in an AppDomain of its own: its EF configuration (026) and
''' the client's (012, which the other tests of this process open) cannot share one.
''' </summary>
Public Class ServerDatabase
    Inherits MarshalByRefObject

    Public Shared Function Open() As ServerDatabase
        Dim domain = AppDomain.CreateDomain("server-db", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Return CType(domain.CreateInstanceAndUnwrap(GetType(ServerDatabase).Assembly.FullName, GetType(ServerDatabase).FullName), ServerDatabase)
    End Function

    Private Shared Function Db(serverFolder As String) As LSDb
        Return New LSDb(LSDb.SQLiteConnectionString(Path.Combine(serverFolder, "DraleZa.db3")))
    End Function

    Public Function CompanyUser(serverFolder As String, name As String, company As String) As String
        Return ServerProcess.CompanyUser(serverFolder, name, company)
    End Function

    Public Sub AddDriveFile(serverFolder As String, userID As Long, key As String, name As String, filePath As String, modified As Date, versionKey As String)
        Db(serverFolder).AddDriveFile(New DTO.DriveFiles With {.UserID = userID, .RoomKey = "", .FileKey = key, .FileName = name, .FilePath = filePath, .SubFolder = "",
                                      .ModifiedBy = userID, .CreatedBy = userID, .ModifiedDate = modified, .VersionKey = versionKey, .FileSize = 10})
    End Sub

    Public Function DriveFileName(serverFolder As String, key As String) As String
        Return Db(serverFolder).GetDriveFile(key)?.FileName
    End Function

    Public Function DriveFileFolder(serverFolder As String, key As String) As String
        Return Db(serverFolder).GetDriveFile(key)?.SubFolder
    End Function
End Class
