Imports BELREDOR.Drive
Imports BELREDOR.Host
Imports BELREDOR.Packet.protocol
Imports Xunit

''' <summary>The Drive plug-in loaded by the client program's host, with the host's own drive database.</summary>
Public Class DriveTests
    Private Shared Function AppData() As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), BELREDOR.Client.Constants.PRODUCT_FOLDER_NAME)
    End Function

    Friend Shared Function LoadDrive(host As PluginHost) As PluginHost.LoadedPlugin
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        IO.File.Copy(GetType(DriveFilesModule).Assembly.Location, IO.Path.Combine(folder, "BELREDOR.Drive.dll"))
        host.LoadPlugins(folder)
        Return Assert.Single(host.Plugins)
    End Function

    Private Shared Function AddFile(fileName As String) As String
        Dim key = "k" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim db As New BELREDOR.OMDB.OMRepository(IO.Path.Combine(AppData(), "om.db"))
        db.AddDriveFile(New BELREDOR.OMDB.DTO.DriveFiles With {.FileKey = key, .FileName = fileName, .FilePath = "1\" & key & "\" & fileName,
                                                             .ModifiedDate = Now, .VersionKey = "v1", .RoomKey = ""})
        Return key
    End Function

    <Fact>
    Public Sub TheDriveTabOpensTheFilesListOfTheLoadedModule()
        Dim host As New PluginHost
        Dim p = LoadDrive(host)
        Assert.IsType(Of DriveFilesModule)(p.Module)
        host.ChangeDriveListTab()
        Assert.IsType(Of DriveFilesList)(host.GetListForm())
        host.GetListForm().Dispose()
    End Sub

    <Fact>
    Public Sub AVersionKeyAnswerIsAppliedToTheStoredFile()
        Dim host As New PluginHost
        Dim p = LoadDrive(host)
        Dim key = AddFile("report.txt")
        Dim msg As New BELREDOR.Packet.protocol.client.Message With {.Id = key, .Body = "v2"}
        msg.SetAttribute("cmd", CInt(BELREDOR.Common.Commands.CAD.drive_file_latest_version_key))
        msg.SetAttribute("updateonly", "1")
        p.Module.OnReceived(msg)
        Dim db As New BELREDOR.OMDB.OMRepository(IO.Path.Combine(AppData(), "om.db"))
        Assert.Equal("v2", db.GetDriveFileVersionKey(key))
    End Sub

    <Fact>
    Public Sub AChangeToAWatchedFileShowsTheChangedFilesNotification()
        Dim host As New PluginHost
        Dim main As New Form
        main.Show()
        host.MainForm = main
        host.CurrentUser = New BELREDOR.User.UserInfo With {.Name = "me", .UserId = 1}
        Dim p = LoadDrive(host)
        p.Module.Enabled(AppData())
        Dim key = AddFile("notes.txt")
        Dim path = IO.Path.Combine(AppData(), "Temp", "Drive", key & "_notes.txt")
        IO.File.WriteAllText(path, "one")
        ' A change within 5 s of the file's arrival counts as the arrival itself, so the edit comes later.
        Threading.Thread.Sleep(6500)
        ' The notification is modal: a timer running inside its loop sees it and closes it.
        Dim seen As DriveFileNotification = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   seen = Application.OpenForms.OfType(Of DriveFileNotification).FirstOrDefault()
                                   If seen IsNot Nothing Then timer.Stop() : seen.CloseForm()
                               End Sub
        timer.Start()
        IO.File.AppendAllText(path, " two")
        Dim until = Date.Now.AddSeconds(10)
        While seen Is Nothing AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        timer.Stop()
        Assert.NotNull(seen)
        p.Module.Disabled()
        main.Dispose()
    End Sub
End Class
