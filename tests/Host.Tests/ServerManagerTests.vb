Imports BELREDOR.Host
Imports Xunit

''' <summary>The server manager (029) beside the running server program, and a signed-in client program's plug-in list.</summary>
Public Class ServerManagerTests

    ''' <summary>029 lists the server's plug-ins with their actions, disables one and enables it again: a signed-in user's
    ''' information screen (the server's plug-in list, asked again) shows each change, and the Wall's allowed groups.</summary>
    <Fact>
    Public Sub ServerManagerDisablesAndEnablesAPlugin_ASignedInUsersListShowsIt()
        Using directory As New DirectoryProcess(), server As New ServerProcess()
            Assert.Contains("Video Conference Integration: enable disable", server.RunServerManager("plugins"))
            Assert.Contains("Output Wall: settings enable disable download", server.RunServerManager("plugins"))
            Dim dan As New PluginHost
            ' dan signs in for the first time through the directory, which makes him a user of the server's first company.
            Assert.Null(dan.SignIn("127.0.0.1", 14120, "dan", "dan-secret"))
            Try
                Dim vc As Func(Of Boolean) = Function() dan.GetPluginInformation().Any(Function(l) l.StartsWith("Video Conference Integration (server)"))
                Assert.True(vc())
                ' The Wall allowed to another group only, as its settings keep it in ls.cfg: the next list has it no more.
                Dim cfg = Path.Combine(server.Folder, "ls.cfg")
                IO.File.WriteAllText(cfg, IO.File.ReadAllText(cfg).Replace("</ConfigOpt>", "<ConfigValues Name=""RestrictionType"" Value=""GG"" /><ConfigValues Name=""RestrictionGroups"" Value=""0"" /></ConfigOpt>"))
                Assert.Contains("Video Conference Integration: disable done", server.RunServerManager("plugins", "Video Conference Integration", "disable"))
                Assert.False(vc())
                Assert.DoesNotContain(dan.GetPluginInformation(), Function(l) l.StartsWith("Output Wall (server)"))
                Assert.Contains(dan.GetPluginInformation(), Function(l) l.StartsWith("Interlink Server (server)"))
                Assert.Contains("Video Conference Integration: enable done", server.RunServerManager("plugins", "Video Conference Integration", "enable"))
                Assert.True(vc())
            Finally
                dan.SignOff()
            End Try
        End Using
    End Sub

    ''' <summary>029's client settings saved as its dialog saves them (group chat off, edit/delete 10 minutes) read back so,
    ''' and a user's next sign-in has group chat off.</summary>
    <Fact>
    Public Sub ClientSettingsSavedBy029_ReadBackAndReachTheNextSignIn()
        Using directory As New DirectoryProcess(), server As New ServerProcess()
            Assert.Equal("False 10", SavedAs029(server.Folder, AddressOf SaveAs029))
            Dim dan As New PluginHost
            Assert.Null(dan.SignIn("127.0.0.1", 14120, "dan", "dan-secret"))
            Try
                Assert.False(dan.IsCreateGroupchatEnabled())
            Finally
                dan.SignOff()
            End Try
        End Using
    End Sub

    ''' <summary>029's "log and file storage in local" off and "do not auto download files" on, saved as its dialog saves them:
    ''' a user's next sign-in hands both to 018's settings, and the server answers his roster request with nofiledownload.</summary>
    <Fact>
    Public Sub FileSwitchesSavedBy029_ReachThe018SettingsAndTheRosterOfTheNextSignIn()
        Using directory As New DirectoryProcess(), server As New ServerProcess()
            SavedAs029(server.Folder, AddressOf SaveFileSwitchesAs029)
            Dim dan As New PluginHost
            Dim rooms As New Concurrent.BlockingCollection(Of BELREDOR.Packet.protocol.Element)
            AddHandler dan.Client.StreamElement, Sub(s, e) If TypeOf e Is BELREDOR.Packet.protocol.Element AndAlso CType(e, BELREDOR.Packet.protocol.Element).GetAttribute("cmd") = "44" Then rooms.Add(CType(e, BELREDOR.Packet.protocol.Element))
            Assert.Null(dan.SignIn("127.0.0.1", 14120, "dan", "dan-secret"))
            Try
                Assert.False(BELREDOR.File.ModCommon.ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL)
                Assert.True(BELREDOR.File.ModCommon.IS_DONOT_FILE_AUTO_DOWNLOAD)
                Dim answer As BELREDOR.Packet.protocol.Element = Nothing
                Assert.True(rooms.TryTake(answer, 30000))
                Assert.Equal("1", answer.GetAttribute("nofiledownload"))
            Finally
                dan.SignOff()
            End Try
        End Using
    End Sub

    ''' <summary>Runs save with the server's data layer (026) in an AppDomain of its own, as ServerProcess.CompanyUsersApart
    ''' runs it, on the server's database in folder; returns what save read back ("read").</summary>
    Private Shared Function SavedAs029(folder As String, save As CrossAppDomainDelegate) As Object
        Dim first As New System.Data.Entity.DbModelBuilder()
        Dim d = AppDomain.CreateDomain("029", Nothing, AppDomain.CurrentDomain.SetupInformation)
        d.SetData("folder", folder)
        d.DoCallBack(save)
        Dim read = d.GetData("read")
        AppDomain.Unload(d)
        Return read
    End Function

    ''' <summary>The server's database in the folder SavedAs029 hands to this AppDomain.</summary>
    Private Shared Function Db029() As BELREDOR.CALTANIA.LSDb
        Return New BELREDOR.CALTANIA.LSDb(BELREDOR.CALTANIA.LSDb.SQLiteConnectionString(Path.Combine(CStr(AppDomain.CurrentDomain.GetData("folder")), "DraleZa.db3")))
    End Function

    Private Shared Sub SaveFileSwitchesAs029()
        Dim db = Db029()
        db.SaveClientSettings(New BELREDOR.CALTANIA.DTO.ClientSettings With {.CompanyID = db.GetFirstCompanyID(), .LogAndFileStorageInLocal = False, .DonotFileAutoDownload = True})
    End Sub

    Private Shared Sub SaveAs029()
        Dim db = Db029()
        Dim id = db.GetFirstCompanyID()
        db.SaveClientSettings(New BELREDOR.CALTANIA.DTO.ClientSettings With {.CompanyID = id, .CreateGroupchat = False, .EditDeleteMinutes = 10})
        Dim cs = db.GetClientSettings(id)
        AppDomain.CurrentDomain.SetData("read", cs.CreateGroupchat & " " & cs.EditDeleteMinutes)
    End Sub
End Class
