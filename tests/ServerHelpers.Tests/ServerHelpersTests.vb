Imports System.Data.Entity
Imports System.Drawing
Imports System.IO
Imports BELREDOR.CALTANIA
Imports Xunit

Public Class ServerHelpersTests

    <Fact>
    Public Sub ChatLogTextKeepsLineBreaksAsHtml()
        Assert.Equal("a<br />b<br />c", StringHelper.ReplaceNewlineToBROnly("a" & vbCrLf & "b" & vbLf & "c"))
        ' Html given to the "Only" form keeps its spaces; plain text keeps the width of its runs of spaces.
        Assert.Equal("<div id='s'>x  y</div>", StringHelper.ReplaceNewlineToBROnly("<div id='s'>x  y</div>"))
        Assert.Equal("x&nbsp; y<br />z", StringHelper.ReplaceNewlineToBR("x  y" & vbCrLf & "z"))
    End Sub

    <Fact>
    Public Sub EmotionSymbolsBecomeTheLogStyleSprites()
        Assert.Equal("hi <span class='emotion e_smile'><img class='smile' title='Smile' /></span> (Y",
                     Emotions.ReplaceEmotionSymbolToImage("hi :) (Y"))
    End Sub

    <Fact>
    Public Sub ProfilePhotoIsSavedSmallWithItsAspectRatio()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim src As String = Path.Combine(dir, "p.png")
            Using bmp As New Bitmap(200, 100)
                bmp.Save(src, Imaging.ImageFormat.Png)
            End Using
            Dim small As String = Path.Combine(dir, "Small", "p.jpg")
            ImageHandler.Resize(src, 38, 38, small)
            Using img = Image.FromFile(small)
                Assert.Equal(38, img.Width)
                Assert.Equal(19, img.Height)
            End Using
            Dim w As Integer = 400, h As Integer = 400
            ImageHandler.GetAvgSize(src, w, h)
            Assert.Equal({200, 100}, {w, h})
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub OfflineFilesRespectTheSizeLimitAndEmptyFoldersGo()
        gFileSizeLimit = 0
        Assert.False(Actions.IsExceedFileSizeLimit(Long.MaxValue))
        gFileSizeLimit = 100
        Assert.False(Actions.IsExceedFileSizeLimit(100))
        Assert.True(Actions.IsExceedFileSizeLimit(101))

        Dim root As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "1", "7", "File"))
        Directory.CreateDirectory(Path.Combine(root, "1", "8"))
        File.WriteAllText(Path.Combine(root, "1", "8", "m.csv"), "x")
        gOFFLINEPATH = root
        Try
            Actions.DeleteEmptyOfflineMessagesDirectory()
            Assert.False(Directory.Exists(Path.Combine(root, "1", "7")))
            Assert.True(File.Exists(Path.Combine(root, "1", "8", "m.csv")))
            Assert.True(Directory.Exists(root))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub PastDaysOfStatusHistoryMoveFromTheDatabaseToTheDailyCsv()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim cwd As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = dir
        Try
            Database.SetInitializer(Of Entity.ServerDbContext)(New Provider.SQLiteCreateTablesIfNotExist(Of Entity.ServerDbContext))
            Dim cs As String = MainListener.ConnectionString(ServerDatabaseType.SQLITE)
            Assert.True(LSDb.TestConnection(ServerDatabaseType.SQLITE, cs))
            gLS = New LSDb(cs)
            Dim yesterday As Date = Now.Date.AddDays(-1).AddHours(10)
            gLS.AddUserStatus(New DTO.UserStatus With {.UserID = 5, .Status = "away, busy", .StatusDate = yesterday.ToUniversalTime(), .DeviceID = "d1"})
            gLS.AddUserStatus(New DTO.UserStatus With {.UserID = 5, .Status = "online", .StatusDate = Now.ToUniversalTime()})
            gLS.AddUserStatusFromFile()

            DeleteStatusHelper.DeleteUserStatus()

            Dim archived = ReportActions.ReadStatusHistory(Path.Combine(dir, "StatusHistory", yesterday.ToString("yyyyMMdd") & ".csv"), False, False)
            Assert.Equal(1, archived.Count)
            Assert.Equal("away, busy", archived(0).Status)
            Assert.Equal(yesterday, archived(0).StatusDate.Value)
            ' Today's status stays in the database.
            Dim left = gLS.GetUserStatus(5, Now.Date.AddDays(-3).ToUniversalTime(), Now.AddDays(1).ToUniversalTime())
            Assert.Equal({"online"}, left.Select(Function(s) s.Status).ToArray())
        Finally
            Environment.CurrentDirectory = cwd
        End Try
    End Sub

    <Fact>
    Public Sub SavingATaskWithoutAGroupChatLeavesTheOtherEventsFiles()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim eventFolder As String = Path.Combine(dir, "CalendarFiles", "room7")
        Directory.CreateDirectory(eventFolder)
        File.WriteAllText(Path.Combine(eventFolder, "plan.txt"), "x")
        File.WriteAllText(Path.Combine(eventFolder, "draft.txt"), "x")
        Dim cwd As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = dir
        Try
            ' A task saved with no group chat and no attachments (TaskActions takes a missing key as "").
            CalendarFiles.DeleteAttchments(New BELREDOR.Plugin.TaskInfo With {.GroupChatKey = String.Empty})
            Assert.True(File.Exists(Path.Combine(eventFolder, "plan.txt")))
            ' An event's own temp file still goes, and its attachment stays.
            CalendarFiles.DeleteAttchments(New BELREDOR.Plugin.TaskInfo With {.GroupChatKey = "room7", .TempFile = "draft.txt", .AttachmentFiles = "plan.txt"})
            Assert.Equal({"plan.txt"}, Directory.GetFiles(eventFolder).Select(Function(f) Path.GetFileName(f)).ToArray())
        Finally
            Environment.CurrentDirectory = cwd
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub TheDepartmentListCountsItsDepartments()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim cwd As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = dir
        Try
            Database.SetInitializer(Of Entity.ServerDbContext)(New Provider.SQLiteCreateTablesIfNotExist(Of Entity.ServerDbContext))
            gLS = New LSDb(MainListener.ConnectionString(ServerDatabaseType.SQLITE))
            gLS.AddGroup(New DTO.Group With {.CompanyID = 4, .GroupName = "Sales"})
            gLS.AddGroup(New DTO.Group With {.CompanyID = 4, .GroupName = "Support"})

            Dim page = New DepartmentController().GetDepartments(4)
            Assert.Equal(2L, page.total)
        Finally
            Environment.CurrentDirectory = cwd
        End Try
    End Sub

    <Fact>
    Public Sub PluginXmlIsReadWhateverTheOrderOfItsElements()
        Dim f As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
        File.WriteAllText(f, "<plugin>" & vbLf &
                             "  <version>1.2</version>" & vbLf &
                             "  <name>Polls</name>" & vbLf &
                             "  <client access=""M,U"">" & vbLf &
                             "    <alert-icon>alert.png</alert-icon>" & vbLf &
                             "    <icon>polls.png</icon>" & vbLf &
                             "  </client>" & vbLf &
                             "</plugin>")
        Try
            Dim pr As New PluginXMLReader()
            pr.ReadXMLAttributesfromXMLFile(f)
            ' A plug-in is listed only with its icon.
            Assert.Equal({"Polls", "1.2", "polls.png", "alert.png", "M,U"}, {pr.Name, pr.Version, pr.ClientIcon, pr.ClientAlertIcon, pr.ClientAccess})
        Finally
            File.Delete(f)
        End Try
    End Sub

    <Fact>
    Public Sub DepartmentChatSummaryNextPageGoesOnAfterTheFirstUser()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Database.SetInitializer(Of Entity.ServerDbContext)(New Provider.SQLiteCreateTablesIfNotExist(Of Entity.ServerDbContext))
        Dim cs As String = LSDb.SQLiteConnectionString(Path.Combine(dir, "ls.db3"))
        Assert.True(LSDb.TestConnection(ServerDatabaseType.SQLITE, cs))
        gLS = New LSDb(cs)
        gCOMPANYID = gLS.GetFirstCompanyID()
        Dim sales As Long = gLS.AddGroup(New DTO.Group With {.CompanyID = gCOMPANYID, .GroupName = "Sales"})
        Dim addUser = Function(name As String, role As String) gLS.AddUser(New DTO.User With {.LoginName = name.ToLower(), .DisplayName = name, .Role = role, .GroupId = sales, .CompanyID = gCOMPANYID})
        Dim boss As Long = addUser("Boss", "M"), ann As Long = addUser("Ann", "U"), ben As Long = addUser("Ben", "U")
        ' The company's chat log folder (LP) holds a month's file for each user who chatted.
        gLS.SaveSettings(gCOMPANYID, "LP", Path.Combine(dir, "logs"), String.Empty, String.Empty)
        For Each id As Long In {ann, ben}
            Dim userDir As String = Path.Combine(dir, "logs", CStr(gCOMPANYID), CStr(id))
            Directory.CreateDirectory(userDir)
            File.WriteAllText(Path.Combine(userDir, "202601.csv"), "2026-01-05 10:00:00," & boss & ",S,hello" & vbLf)
        Next

        ' The manager's report of the department, one user a page as the report scrolls.
        Dim page = Function(lastKey As String) As ChatSummaryDetails
                       Dim m As New BELREDOR.Packet.protocol.client.Message With {
                           .Body = WebAPIHelper.SerializeObjectToString(New ChatSummaryDetails With {.Type = "D", .Value = "Sales", .Month = "202601", .TotalVisible = 0, .LastKey = lastKey})}
                       m.SetAttribute("mode", "CHATSUMMARY")
                       ReportActions.Process(New MultiUser With {.User_Id = boss}, New PluginXmppConnection(), m)
                       Return m.Body.ToClassObject(Of ChatSummaryDetails)()
                   End Function
        Dim first As ChatSummaryDetails = page(Nothing)
        Assert.Equal({"Ann"}, first.ChatLogReports.Select(Function(r) r.N).ToArray())
        Assert.False(first.IsDone)
        Dim second As ChatSummaryDetails = page(first.LastKey)
        Assert.Equal({"Ben"}, second.ChatLogReports.Select(Function(r) r.N).ToArray())
    End Sub

    <Fact>
    Public Sub AProfilePhotoRequestWithoutACompanyIdKeepsThePhotoRecords()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim cwd As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = dir
        Try
            Database.SetInitializer(Of Entity.ServerDbContext)(New Provider.SQLiteCreateTablesIfNotExist(Of Entity.ServerDbContext))
            Dim cs As String = MainListener.ConnectionString(ServerDatabaseType.SQLITE)
            Assert.True(LSDb.TestConnection(ServerDatabaseType.SQLITE, cs))
            gLS = New LSDb(cs)
            gCOMPANYID = gLS.GetFirstCompanyID()
            gPROFILEPATH = dir
            gTEMPPATH = Path.Combine(dir, "Temp")
            Dim admin = gLS.GetUserList(0).Single(Function(u) u.LoginName = "admin")
            Dim photos As String = Path.Combine(dir, "Photos", CStr(gCOMPANYID))
            Directory.CreateDirectory(photos)
            File.WriteAllBytes(Path.Combine(photos, "k1.jpg"), {1, 2, 3})
            gLS.AddPhoto(New DTO.Photo With {.UserID = admin.UserID, .PhotoKey = "k1", .PhotoFormat = "Jpeg"})

            ' A client asks for its users' photos without naming a company (no "cid"). No
            ' connection stands behind the request here, so only the answer is not sent.
            Dim m As New BELREDOR.Packet.protocol.client.Message With {
                .From = New BELREDOR.Packet.Jid(admin.UserID & "@server/om"), .Body = CStr(admin.UserID)}
            UserProfileHelper.RequestDownloadUserProfile(Nothing, m)

            Assert.Equal({"k1"}, gLS.GetPhotos({CStr(admin.UserID)}).Select(Function(p) p.PhotoKey).ToArray())
        Finally
            Environment.CurrentDirectory = cwd
        End Try
    End Sub

    <Fact>
    Public Sub ALogDownloadForDatesHoldsTheStartMonthsFileAndLeavesNoCopies()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim cwd As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = dir
        Try
            Database.SetInitializer(Of Entity.ServerDbContext)(New Provider.SQLiteCreateTablesIfNotExist(Of Entity.ServerDbContext))
            Dim cs As String = MainListener.ConnectionString(ServerDatabaseType.SQLITE)
            Assert.True(LSDb.TestConnection(ServerDatabaseType.SQLITE, cs))
            gLS = New LSDb(cs)
            CompanyLogCollection.Init()
            gIStoreLog = New MonthlyStoreLog()
            gTEMPPATH = Path.Combine(dir, "Temp")
            ' User 5's monthly log of March 2024 (no "LP" setting: logs lie in the offline folder).
            gOFFLINEPATH = dir
            Directory.CreateDirectory(Path.Combine(dir, "1", "5"))
            File.WriteAllText(Path.Combine(dir, "1", "5", "202403.csv"), "x")

            Dim zip As String = UploadLogs.MakeZipFile(1, "5", 1, startLogDate:=#3/15/2024#, endLogDate:=#3/20/2024#)

            Using z As New ICSharpCode.SharpZipLib.Zip.ZipFile(zip)
                Assert.NotNull(z.GetEntry("202403.csv"))
            End Using
            Assert.Equal({zip}, Directory.GetFileSystemEntries(gTEMPPATH))
        Finally
            Environment.CurrentDirectory = cwd
        End Try
    End Sub

    ''' <summary>Takes what the contact role sends to an application server.</summary>
    Private Class SentToServer
        Inherits ApplicationServer
        Public ReadOnly Sent As New List(Of String)
        Public Overrides Sub Send(b() As Byte)
            Sent.Add(BELREDOR.ValvaTec.Func.BytesToString(b))
        End Sub
    End Class

    <Fact>
    Public Sub AnOfflineMessageOfSeveralLinesReachesItsUser()
        Dim root As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        gOFFLINEPATH = root
        Try
            Dim server As New SentToServer With {.Key = "as1"}
            Dim m As New BELREDOR.Packet.protocol.client.Message With {.From = New BELREDOR.Packet.Jid("8@as1/om"), .To = New BELREDOR.Packet.Jid("7@as1/om"), .Body = "first line" & vbLf & "second line"}
            ' Kept for user 7 (flag 17), then handed to his server when it asks for his offline messages (cmd 10).
            CSActions.ProcessData(server, 17, "7", 0, m)
            CSActions.ProcessData(server, 0, "7", 10, New BELREDOR.Packet.protocol.client.Message)
            Assert.Contains(server.Sent, Function(s) s.Contains("first line") AndAlso s.Contains("second line"))
            Assert.False(Directory.Exists(Path.Combine(root, "7")))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub
End Class
