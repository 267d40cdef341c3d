Imports System.Data.Entity
Imports BELREDOR.CALTANIA
Imports BELREDOR.OMLS.OMClientSockets
Imports BELREDOR.ValvaTec

''' <summary>
''' Starts and stops the server (written from its callers: main, ASListener, ASActions, CSActions,
''' DailyTimer and OboClient). Start reads the settings from ls.cfg and the database, sets the
''' licence flags through the key validators, loads the server plug-ins and starts the listeners
''' that ls.cfg turns on.
''' </summary>
Public Class MainListener
    Private Shared _connectionString As String
    Private Shared _listeners As New List(Of IListener)
    Private Shared _noOperationTimer As Timers.Timer

    Public Shared Sub Start()
        Try
            Dim root As String = Environment.CurrentDirectory
            gLOCALIPADDRESS = ConfigOpt.GetOption("LocalIPAddress", "127.0.0.1")
            _connectionString = ConnectionString(ConfigOpt.GetOption("DatabaseType", ServerDatabaseType.SQLITE))
            If ConfigOpt.GetOption("DatabaseType", ServerDatabaseType.SQLITE) = ServerDatabaseType.SQLITE Then
                Database.SetInitializer(Of Entity.ServerDbContext)(New Provider.SQLiteCreateTablesIfNotExist(Of Entity.ServerDbContext))
            End If
            gLS = New LSDb(_connectionString)
            ' The task, leave and workflow database (026 OutputCalendar) beside the Plugins folder, whose task plug-in copy it starts from.
            OpenCalendarDBConnection(IO.Path.Combine(root, "OutputTask.db3"))

            gCOMPANYID = gLS.GetFirstCompanyID()
            Dim company = gLS.GetCompany(gCOMPANYID)
            If company IsNot Nothing Then
                gCOMPANYNAME = company.CompanyName
                gTAG = company.CompanyCode
            End If

            gOFFLINEPATH = IO.Path.Combine(root, "OfflineMessages")
            gPROFILEPATH = IO.Path.Combine(root, "Client", "Profile")
            gCLIENTUPDATEPATH = IO.Path.Combine(root, "Client", "Update")
            gTEMPPATH = IO.Path.Combine(root, "Temp")
            gPLUGINPATH = IO.Path.Combine(root, "Plugins")
            gPLUGINPHYSICALPATH = gPLUGINPATH
            gDRIVEPATH = IO.Path.Combine(root, "Drive")
            gCOMMON_APPLICATION_DATA = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "BELREDOR")
            For Each folder In {gOFFLINEPATH, gPROFILEPATH, gCLIENTUPDATEPATH, gPLUGINPATH, gDRIVEPATH, gCOMMON_APPLICATION_DATA}
                IO.Directory.CreateDirectory(folder)
            Next
            ' The delayed status and last-login lines a stop left in Temp/ are stored before it is emptied.
            DbDelayExecution.TimerElapsed()
            RecreateTempDir()

            gCertificateName = ConfigOpt.GetOption("Certificate", "")
            gCertificatePassw = modSettingEnc.DecryptStr(ConfigOpt.GetOption("CertificatePassw", ""), "BELREDOR")
            gSSL = Not String.IsNullOrEmpty(gCertificateName)

            LSConfigure.ListenApplicationServerPort = CLng(ConfigOpt.GetOption("ListenApplicationServerPort", "14121"))
            LSConfigure.ListenContactServerPort = CLng(ConfigOpt.GetOption("ListenContactServerPort", "14122"))
            LSConfigure.ListenSwitchingServerPort = CLng(ConfigOpt.GetOption("ListenSwitchingServerPort", "14124"))
            LSConfigure.ListenFullSSLApplicationServerPort = CLng(ConfigOpt.GetOption("ListenFullSSLApplicationServerPort", "14140"))
            LSConfigure.ListenSwitchingSSLServerPort = CLng(ConfigOpt.GetOption("ListenSwitchingSSLServerPort", "14141"))
            LSConfigure.ListenSwitchingFullSSLServerPort = CLng(ConfigOpt.GetOption("ListenSwitchingFullSSLServerPort", "14142"))
            LSConfigure.ListenWebServerIP = ConfigOpt.GetOption("ListenWebServerIP", gLOCALIPADDRESS)
            LSConfigure.ListenWebServerPort = CLng(ConfigOpt.GetOption("ListenWebServerPort", "14125"))
            LSConfigure.ListenWebAPIServerPort = CLng(ConfigOpt.GetOption("ListenWebAPIServerPort", "14126"))
            LSConfigure.ListenLogServerPort = CLng(ConfigOpt.GetOption("ListenLogServerPort", "14128"))
            LSConfigure.ListenUDPServerPort = CInt(ConfigOpt.GetOption("ListenUDPServerPort", "14129"))
            LSConfigure.ListenNotificationServerPort = CLng(ConfigOpt.GetOption("ListenNotificationServerPort", "14130"))
            ' The plug-ins' ports (020 ModCommon): the Web API the Wall's pages call, and the Wall's own web server.
            BELREDOR.Plugin.ModCommon.WEB_API_PORT = LSConfigure.ListenWebAPIServerPort
            BELREDOR.Plugin.ModCommon.WALL_PORT = LSConfigure.ListenWebServerPort

            ' The flags the login gate (CompanyCollection.Add) and the daily timer read.
            CheckVersionLicense()

            LoadPlugins(gPLUGINPATH)
            ' The drive keeps its files in the folder its plug-in's settings (drive.cfg) name, if any: its details' URL.
            Dim drive = PluginAction.GetPluginDetails(PluginAction.GetPluginID("BELREDOR.Drive.Server"))
            If drive IsNot Nothing AndAlso Not String.IsNullOrEmpty(drive.URL) Then gDRIVEPATH = drive.URL
            Plugin.Init()

            ' The chat-log store (one file a month unless daily), the companies' log paths and the IP ranges.
            gIStoreLog = If(gDailyChatLog, CType(New DailyStoreLog(), IStoreLog), New MonthlyStoreLog())
            CompanyLogCollection.Init()
            IPRangeHelper.Init(True)

            ' The contact-server role and the file relay come first: the client listener connects
            ' to them (in-process when ls.cfg names no outside server) before it accepts clients.
            BELREDOR.OMSockets.AnonymousConnections.Init()
            ' The caches and collections the roles use, which nothing else starts.
            CatchFile.Init()
            LASCollection.Init()
            PushUserCollection.Init()
            ThirdUserServerCollection.Init()
            ToDoTask.Init()
            _listeners = New List(Of IListener) From {New CSListener(), New SSListener(), New ASListener(), New UDPListener(), New WebListener(), New WebAPIListener(), New NSListener()}
            For Each l In _listeners
                l.Init()
            Next

            DbDelayExecution.Init()
            OfflineMessageCron.Init()
            DailyTimer.Init()
            ToDoPlugin.Init()
            DelayTimer.Init()
        Catch ex As Exception
            Func.AppendFile("MainListener-Start", ex)
        End Try
    End Sub

    ''' <summary>The plug-in process date (ServerPluginHost.UpdatePluginToAll) the plug-ins' list was loaded at.</summary>
    Public Shared PluginProcessDate As String

    ''' <summary>
    ''' Lists the server plug-ins in the Plugins folder and starts each one's module (IModule.Init)
    ''' with the server's host, and its chat module (IChatModule.Init) with the host as its service host.
    ''' Loaded again (a new plug-in process date), a running module goes on, a running chat module takes the change made beside
    ''' the server (Reset, as ReConnect's), and one the server manager disabled closes.
    ''' </summary>
    Public Shared Sub LoadPlugins(pluginPath As String)
        PluginProcessDate = gLS?.GetSettingsByBigType(gCOMPANYID, "PluginProcessDate")?.Value
        Dim plugins As New BELREDOR.Plugin.PluginList()
        For Each p In BELREDOR.PluginService.PluginServices.ReadPlugins(pluginPath)
            Dim pluginID = PluginAction.GetPluginID(IO.Path.GetFileNameWithoutExtension(p.AssemblyPath))
            If gLS?.GetSettingsByBigType(gCOMPANYID, pluginID)?.Value = "D" Then
                PluginAction.RemoveModule(pluginID)
                Continue For
            End If
            Dim info = TryCast(BELREDOR.PluginService.PluginServices.CreateInstance(p.AssemblyPath, p.IInformationClassName), BELREDOR.Plugin.IPluginInformation)
            Dim details As BELREDOR.Plugin.PluginDetails = Nothing
            ' A display module (IDisplayModule) gets the service host and gives the plug-in's entry in the clients' list (granted users ...).
            Dim display = TryCast(BELREDOR.PluginService.PluginServices.CreateInstance(p.AssemblyPath, p.IDisplayModuleClassName), BELREDOR.Plugin.IDisplayModule)
            If display IsNot Nothing Then display.Init(ServerPluginHost.Instance, pluginID)
            If info IsNot Nothing Then
                details = If(display?.GetDetails(), New BELREDOR.Plugin.PluginDetails With {.Name = info.Title, .URL = info.URL})
                ' The Wall's allowed groups, which its settings (WallConfig) keep in ls.cfg and WallController reads from its entry.
                If details.Name = "Output Wall" Then
                    details.RestrictionType = ConfigOpt.GetOption("RestrictionType", "")
                    details.RestrctionGroups = ConfigOpt.GetOption("RestrictionGroups", "")
                End If
                plugins.Plugins.Add(details)
            End If
            Dim iModule = TryCast(BELREDOR.PluginService.PluginServices.CreateInstance(p.AssemblyPath, If(PluginAction.GetModule(pluginID) Is Nothing, p.IModuleClassName, Nothing)), BELREDOR.Plugin.IModule)
            If iModule IsNot Nothing Then PluginAction.AddModule(p.AssemblyPath, iModule, details)
            Dim chat = TryCast(BELREDOR.PluginService.PluginServices.CreateInstance(p.AssemblyPath, If(PluginAction.IsChatPluginEnabled(pluginID), Nothing, p.IChatModuleClassName)), BELREDOR.Plugin.IChatModule)
            If chat IsNot Nothing Then
                PluginAction.AddChatModule(p.AssemblyPath, chat)
            ElseIf PluginAction.ChatModules.TryGetValue(pluginID, chat) Then
                chat.Reset()
            End If
        Next
        gOutputPlugins = plugins
    End Sub

    ''' <summary>Starts the Web API listener again (a plug-in changed what it serves).</summary>
    Public Shared Sub RestartWebApiOnly()
        For Each l In _listeners.OfType(Of WebAPIListener)()
            l.StopListen()
            l.Init()
        Next
    End Sub

    Friend Shared Function ConnectionString(dbType As String) As String
        Select Case dbType
            Case ServerDatabaseType.MYSQL
                Dim hostinfos As String() = ConfigOpt.GetOption("MySQLConnection", "").Split(":"c)
                Return LSDb.MySQLServerConnectionString(hostinfos(0), If(hostinfos.Length > 1, hostinfos(1), String.Empty), ConfigOpt.GetOption("MySQLDatabase", ""), ConfigOpt.GetOption("MySQLUsername", ""), modSettingEnc.DecryptStr(ConfigOpt.GetOption("MySQLPassw", ""), "BELREDOR"))
            Case ServerDatabaseType.SQL_SERVER
                Return LSDb.SqlServerConnectionString(ConfigOpt.GetOption("SQLConnection", ""), ConfigOpt.GetOption("Database", ""), ConfigOpt.GetOption("Username", ""), modSettingEnc.DecryptStr(ConfigOpt.GetOption("Passw", ""), "BELREDOR"))
            Case Else
                Return LSDb.SQLiteConnectionString(Config.GetSQLitePath())
        End Select
    End Function

    ''' <summary>
    ''' Stops every listener (the client listener also closes its server connections) and the
    ''' timers Start began.
    ''' </summary>
    Public Shared Sub EndListen()
        Try
            For Each l In _listeners
                l.StopListen()
            Next
            _listeners.Clear()
            DailyTimer.DailyTimerStop()
            StopNoOperationTimer()
        Catch ex As Exception
            Func.AppendFile("MainListener-EndListen", ex)
        End Try
    End Sub

    Public Shared Sub Reset()
        EndListen()
        ConfigOpt.Reload()
        Start()
    End Sub

    ''' <summary>
    ''' Marks every user the server holds as online as offline.
    ''' </summary>
    Public Shared Sub UpdateUserToOffline()
        Try
            For Each onlineID In gOnlineUser.GetOnlineUserIDs()
                gOnlineUser.UpdateOnline(onlineID, String.Empty, False)
            Next
        Catch ex As Exception
            Func.AppendFile("UpdateUserToOffline", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the company's registration key through the validator its prefix names (as
    ''' CompanyCollection.Add does) and sets the licence flags. No key, or a key the validator
    ''' refuses, counts as an expired trial: the server then allows the 3 default users.
    ''' </summary>
    Public Shared Function CheckVersionLicense() As Boolean
        Try
            Dim company = gLS.GetCompany(gCOMPANYID)
            Dim regID As String = If(company Is Nothing, String.Empty, company.LinkserverRegistrationID)
            gIsTrailVersion = True
            gIsPartialVersion = False
            gIsExpired = True
            gLicenseRemainingDays = 0
            If String.IsNullOrEmpty(regID) Then Return False

            Dim kv As ILSKeyValidation
            If regID.StartsWith("TRIAL") Then
                kv = New OMTrialKeyValidation
            ElseIf regID.StartsWith("OUMP") Then
                kv = New OMNewAnnualKeyValidation(company.CompanyName)
            ElseIf regID.StartsWith("OMP") Then
                kv = New OMPartialKeyValidation
                gIsPartialVersion = True
            Else
                kv = New OMProKeyValidation
            End If
            gIsTrailVersion = TypeOf kv Is OMTrialKeyValidation
            If Not kv.IsRegistrationValid(company.CompanyName, regID) Then Return False
            gIsExpired = kv.CheckExpired(regID)
            gLicenseRemainingDays = kv.RemainingDays
            Return Not gIsExpired
        Catch ex As Exception
            Func.AppendFile("CheckVersionLicense", ex)
            Return False
        End Try
    End Function

    Public Shared Sub RecreateTempDir()
        Try
            If IO.Directory.Exists(gTEMPPATH) Then IO.Directory.Delete(gTEMPPATH, True)
            IO.Directory.CreateDirectory(gTEMPPATH)
        Catch ex As Exception
            Func.AppendFile("RecreateTempDir", ex)
        End Try
    End Sub

    Public Shared Sub ThreadDeleteUnwantedNotes()
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              gLS.DeleteUnwantedNotes()
                                          Catch ex As Exception
                                              Func.AppendFile("DeleteUnwantedNotes", ex)
                                          End Try
                                      End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' Pings the Obo server every minute while its connection lasts.
    ''' </summary>
    Public Shared Sub StartNoOperationTimer()
        StopNoOperationTimer()
        _noOperationTimer = New Timers.Timer(60000) With {.AutoReset = True}
        AddHandler _noOperationTimer.Elapsed, Sub()
                                                  If gOboCon IsNot Nothing Then gOboCon.SendPingMessage()
                                              End Sub
        _noOperationTimer.Start()
    End Sub

    Private Shared Sub StopNoOperationTimer()
        If _noOperationTimer Is Nothing Then Return
        _noOperationTimer.Stop()
        _noOperationTimer.Dispose()
        _noOperationTimer = Nothing
    End Sub
End Class
