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
    Implements IClassFixture(Of DriveServer), IDisposable

    Private ReadOnly _server As DriveServer
    Private ReadOnly _host As New PluginHost
    Private ReadOnly _answers As New BlockingCollection(Of BELREDOR.Packet.protocol.Element)
    Private Shared ReadOnly _db As ServerDatabase = ServerDatabase.Open()
    Private ReadOnly _driveRoot As String
    Private ReadOnly _me As String
    Private ReadOnly _erin As Long

    Public Sub New(server As DriveServer)
        _server = server
        Dim user = _db.CompanyUser(server.Folder, "dana", "DriveCo")
        _erin = CLng(_db.UserID(server.Folder, _db.CompanyUser(server.Folder, "erin", "DriveCo")))
        ' erin is dana's favourite: the roster holds favourites.
        _db.AddFavourite(server.Folder, _db.UserID(server.Folder, "dana"), _erin)
        ' The server keeps the drive in the folder its plug-in's drive.cfg names, under the company.
        _driveRoot = Path.Combine(server.DriveFolder, CStr(_db.FirstCompanyID(server.Folder)))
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
        Assert.True(IO.File.Exists(IO.Path.Combine({_driveRoot}.Concat(_db.DriveFilePath(_server.Folder, key).Split("\"c)).ToArray())))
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
        Assert.NotNull(Assert.Single(trash.DriveFiles, Function(f) f.FileKey = key).IsSharedAll)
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
        ' Each version names its modifier by id, which the client looks up.
        Assert.Equal(_me.Split("@"c)(0), versions.Body.Split({"||"}, StringSplitOptions.None)(0).Split({"<<"}, StringSplitOptions.None)(2))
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

    <Fact>
    Public Sub TheTrashLinkAllowShareAndMoveSendTheirRequestsWithoutAPage()
        Dim key = StoredFile("open.txt", "v1")
        _host.ChangeDriveListTab()
        Dim list = CType(_host.GetListForm(), DriveFilesList)
        Call New DriveFileScriptHelper(list).TrashFiles()
        Answer(Of PMessage)(132)
        GetType(DriveFilesList).GetField("_fileKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(list, key)
        For Each m In {"mnuAllowShare_Click", "mnuMoveFile_Click"}
            GetType(DriveFilesList).GetMethod(m, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, {Nothing, EventArgs.Empty})
        Next
        Assert.False(Answer(Of PMessage)(129).HasAttribute("err"))
        Answer(Of PMessage)(130)
        list.Dispose()
    End Sub

    Private Function ListedFiles(Optional folder As String = "") As List(Of DriveFile)
        Actions.SendDriveFileRequest(userKey:=_me, subFolder:=folder)
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of DriveFilesResponse)(Answer(Of PMessage)(125).Body).DriveFiles
    End Function

    <Fact>
    Public Sub AFolderCreatedInTheListIsKeptAndListedAsAFolder()
        _host.ChangeDriveListTab()
        Dim list = CType(_host.GetListForm(), DriveFilesList)
        Call New DriveFileScriptHelper(list).CreateFolder("Docs")
        Assert.False(Answer(Of PMessage)(124).HasAttribute("err"))
        ' The client draws a folder as a row with no name and the folder's path.
        Assert.Single(ListedFiles(), Function(f) String.IsNullOrEmpty(f.FileName) AndAlso f.SubFolder = "Docs")
        list.Dispose()
    End Sub

    <Fact>
    Public Sub ARenamedFileIsRenamedOnTheServer()
        Dim key = StoredFile("draft.txt", "v1")
        _host.ChangeDriveListTab()
        Dim list = CType(_host.GetListForm(), DriveFilesList)
        list.Show()
        Call New DriveFileScriptHelper(list).RenameFile(key, "final.txt", "0", "")
        Assert.False(Answer(Of PMessage)(124).HasAttribute("err"))
        list.Dispose()
        Assert.Equal("final.txt", _db.DriveFileName(_server.Folder, key))
        Assert.True(IO.File.Exists(IO.Path.Combine({_driveRoot}.Concat(_db.DriveFilePath(_server.Folder, key).Split("\"c)).ToArray())))
    End Sub

    <Fact>
    Public Sub ARenamedFolderTakesItsFilesAlong()
        _host.ChangeDriveListTab()
        Dim list = CType(_host.GetListForm(), DriveFilesList)
        list.Show()
        ' The list asks for its files when it opens: that answer is not the one read below.
        Answer(Of PMessage)(125)
        Dim script As New DriveFileScriptHelper(list)
        script.CreateFolder("Trip")
        Answer(Of PMessage)(124)
        Dim key = StoredFile("route.txt", "v1")
        _db.MoveDriveFile(_server.Folder, key, "Trip")
        script.RenameFile("trip", "Journey", "1", "Trip")
        Assert.False(Answer(Of PMessage)(124).HasAttribute("err"))
        list.Dispose()
        Assert.Equal("Journey", _db.DriveFileFolder(_server.Folder, key))
        Assert.Single(ListedFiles(), Function(f) String.IsNullOrEmpty(f.FileName) AndAlso f.SubFolder = "Journey")
    End Sub

    <Fact>
    Public Sub TheShareWindowShowsTheUsersAFileIsSharedWithAndTheirRoles()
        Dim key = StoredFile("budget.txt", "v1")
        Dim users = New List(Of SharedUser) From {New SharedUser With {.UserID = _erin, .Role = "W", .Department = ""}}
        Actions.SendDriveAddSharedUsers(0, key, Newtonsoft.Json.JsonConvert.SerializeObject(users), _me)
        Assert.Equal(1, Newtonsoft.Json.JsonConvert.DeserializeObject(Of DriveFile)(Answer(Of PMessage)(124).Body).SharedUserCount)
        ' The window offers the signed-in user's contacts (the roster) and asks for the list when it opens.
        Dim until = Now.AddSeconds(30)
        While Not BELREDOR.User.UserServices.GetUserList().Any(Function(u) u.UserId = _erin) AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        Dim window As New DriveSharedUsers(0, key, _me)
        window.Show()
        Dim grid = CType(window.Controls.Find("dgvSharedUsers", True)(0), DataGridView)
        until = Now.AddSeconds(30)

        While grid.RowCount = 0 AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        Dim role = If(grid.RowCount = 0, Nothing, grid.Rows(0).Cells("Role").Value)


        window.Dispose()
        Assert.Equal("W", role)
    End Sub

    <Fact>
    Public Sub AFileSharedWithTheUserIsListedInSharedWithMeAndOffered()
        Dim key = "k" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Directory.CreateDirectory(Path.Combine(_driveRoot, CStr(_erin), key))
        IO.File.WriteAllText(Path.Combine(_driveRoot, CStr(_erin), key, "menu.txt"), "erin's file")
        _db.AddDriveFile(_server.Folder, _erin, key, "menu.txt", String.Join("\", _erin, key, "menu.txt"), Now, "v1")
        _db.ShareDriveFile(_server.Folder, key, _erin, CLng(_me.Split("@"c)(0)), "R")
        Actions.SendDriveFileRequest(userKey:="-1@" & _me.Split("@"c)(1))
        Dim sharedFiles = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DriveFilesResponse)(Answer(Of PMessage)(125).Body)
        Assert.Equal("R", Assert.Single(sharedFiles.DriveFiles, Function(f) f.FileKey = key).Role)
        Actions.SendDownloadFileRequest(key, _erin & "\" & key & "\menu.txt")
        Assert.Equal(key, Answer(Of PIQ)(0).GetAttribute("orghash"))
    End Sub

    <Fact>
    Public Sub TheListsOwnDownloadKeepsTheDownloadedFilesLocalRow()
        Assert.Equal("table.txt", LocalRowAfter("mnuDownload_Click"))
    End Sub

    <Fact>
    Public Sub ADownloadKeepsItsLocalRowWhileTheProgramsWindowIsBusyAsItsOfferComes()
        Assert.Equal("table.txt", LocalRowAfter("mnuDownload_Click", busy:=True))
    End Sub

    <Fact>
    Public Sub AFileOpenedFromTheListIsRecordedAlsoWhenNoProgramOpensIt()
        ' Process.Start throws here (no program opens .txt): the row is kept all the same, so the watcher sees an edit.
        Assert.Equal("table.txt", LocalRowAfter("mnuOpen_Click"))
    End Sub

    <Fact>
    Public Sub ADownloadsSaveAsBoxOffersTheFilesOwnNameAndSavesItsBytes()
        Dim target = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim offered As String = Nothing
        ' The box's file name field is the one it gives the focus to; Enter saves.
        LocalRowAfter("mnuDownload_Click", saveBox:=Sub(box)
                                                        offered = box.ActiveControl.Text
                                                        box.ActiveControl.Text = target
                                                        box.AcceptButton.PerformClick()
                                                    End Sub)
        Assert.Equal("table.txt", offered)
        Assert.Equal("drive file", IO.File.ReadAllText(target))
    End Sub

    ''' <summary>The list's Open or Download on a stored file: the file's local row once it has arrived (and a download's Save As
    ''' box answered by saveBox, closed where none is given).</summary>
    Private Function LocalRowAfter(menu As String, Optional busy As Boolean = False, Optional saveBox As Action(Of Form) = Nothing) As String
        Dim key = StoredFile("table.txt", "v1")
        _host.ChangeDriveListTab()
        Dim list = CType(_host.GetListForm(), DriveFilesList)
        list.Show()
        If busy Then
            ' The list is the program's window, and a slow handler keeps it busy for 0.5 s as the file's offer comes.
            _host.MainForm = list
            AddHandler _host.Client.StreamElement, Sub(s, n) If TypeOf n Is PIQ AndAlso CType(n, PIQ).HasAttribute("drivefile") Then list.BeginInvoke(Sub() Threading.Thread.Sleep(500))
        End If
        ' The row picked (the page's menu sets it; Mono's WebBrowser has no page); the download asks where to save a copy: a timer in its loop answers it.
        GetType(DriveFilesList).GetField("_filePath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(list, String.Join("\", _me.Split("@"c)(0), key, "table.txt"))
        If saveBox Is Nothing Then saveBox = Sub(box) box.Close()
        Dim boxes = 0
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each f In Application.OpenForms.OfType(Of Form)().Where(Function(x) x.Modal).ToList()
                                       If boxes = 0 Then saveBox(f) Else f.Close()
                                       boxes += 1
                                   Next
                               End Sub
        timer.Start()
        GetType(DriveFilesList).GetMethod(menu, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, {Nothing, EventArgs.Empty})
        Dim local As New BELREDOR.OMDB.OMRepository(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), BELREDOR.Client.Constants.PRODUCT_FOLDER_NAME, "om.db"))
        Dim until = Now.AddSeconds(30)
        ' The page (absent here) would keep the UI thread busy: the file's offer is taken as soon as it comes.
        While (local.GetDriveFileByFileKeyOnly(key) Is Nothing OrElse (menu = "mnuDownload_Click" AndAlso boxes = 0)) AndAlso Now < until
            Application.DoEvents()
        End While
        timer.Stop()
        list.Dispose()
        Return local.GetDriveFileByFileKeyOnly(key)?.FileName
    End Function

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

    Public Function DriveFilePath(serverFolder As String, key As String) As String
        Return Db(serverFolder).GetDriveFile(key)?.FilePath
    End Function

    Public Sub MoveDriveFile(serverFolder As String, key As String, folder As String)
        Db(serverFolder).MoveDriveFile(key, folder)
    End Sub

    Public Sub ShareDriveFile(serverFolder As String, key As String, owner As Long, userID As Long, role As String)
        Db(serverFolder).AddDriveSharedUsers(key, {New DTO.DriveSharedUsers With {.UserID = userID, .Role = role, .Department = ""}}, owner)
    End Sub

    Public Sub AddFavourite(serverFolder As String, userID As Long, favouriteID As Long)
        Db(serverFolder).AddUserFavorite(userID, favouriteID)
    End Sub

    Public Function UserID(serverFolder As String, name As String) As Long
        Return Db(serverFolder).GetUser(name).UserID
    End Function

    Public Function FirstCompanyID(serverFolder As String) As Long
        Return Db(serverFolder).GetFirstCompanyID()
    End Function
End Class

''' <summary>The server program with its drive's folder named in the drive plug-in's drive.cfg (beside it in Plugins).</summary>
Public Class DriveServer
    Inherits ServerProcess

    Public ReadOnly Property DriveFolder As String
        Get
            Return Path.Combine(Folder, "DriveFiles")
        End Get
    End Property

    Public Sub New()
        MyBase.New(Sub(folder) IO.File.WriteAllText(Path.Combine(folder, "Plugins", "drive.cfg"), "<DriveConfigArgs><DrivePath>" & Path.Combine(folder, "DriveFiles") & "</DrivePath></DriveConfigArgs>"))
    End Sub

End Class

