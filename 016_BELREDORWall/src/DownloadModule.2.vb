Imports System.IO
Imports System.Threading
Imports BELREDOR.Plugin

Partial Public Class DownloadModule
    Implements BELREDOR.Plugin.IDownloadModule

    ''' <summary>
    ''' Base folder for everything this class touches: the extracted server binaries, the www tree
    ''' with the PHP config files, and the temporary SQL, option and batch files. It is the
    ''' Plugins\Output folder beside the running executable, so moving the host program moves all of
    ''' these with it.
    ''' </summary>
    Private _rootPath As String = Path.Combine(Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath), "Plugins\Output")

    ''' <summary>
    ''' True once a URL option has been stored, and SetWallUrl writes that option at the end of the
    ''' six-argument Init. A missing or empty option gives False because res keeps its default
    ''' value.
    ''' </summary>
    Public Function NeedApache() As Boolean Implements Plugin.IDownloadModule.NeedApache
        Dim res As Boolean
        Dim url As String = ConfigOpt.GetOption("URL", "")

        If Not String.IsNullOrEmpty(url) Then
            res = True
        Else
        End If

        Return res
    End Function

    ''' <summary>
    ''' True only when the service type option equals "D". The option defaults to "D" when absent,
    ''' so a fresh configuration needs the database server, and any other stored value turns this
    ''' off.
    ''' </summary>
    Public Function NeedMySQL() As Boolean Implements Plugin.IDownloadModule.NeedMySQL
        Dim res As Boolean
        Dim dType As String = GetMySQLServiceType()

        If dType = "D" Then
            res = True
        Else
        End If

        Return res
    End Function

    Public Function NeedObo() As Boolean Implements Plugin.IDownloadModule.NeedObo
        Return False
    End Function

    ''' <summary>
    ''' Wraps the shared check so that a failure inside it is logged and reported as not downloaded
    ''' instead of reaching the host.
    ''' </summary>
    Public Function IsDownloaded() As Boolean Implements IDownloadModule.IsDownloaded
        Dim res As Boolean

        Try
            res = ModCommon.IsWallDownloaded()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' The stored option comes back as a string and is turned into a Boolean by VB's implicit
    ''' conversion, so "True" and "False" both work. A value that cannot be converted throws, is
    ''' logged, and leaves the result False. SetConfigOpt resets this option after an update.
    ''' </summary>
    Public Function NewVersionAvailable() As Boolean Implements IDownloadModule.NewVersionAvailable
        Dim res As Boolean

        Try
            res = ConfigOpt.GetOption("VersionAvailable", "False")
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Returns the text stored alongside VersionAvailable; SetConfigOpt clears it to empty once an
    ''' update has run.
    ''' </summary>
    Public Function NewVersionMessage() As String Implements IDownloadModule.NewVersionMessage
        Dim res As String

        Try
            res = ConfigOpt.GetOption("NewVersionMessage", String.Empty)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Uses the same string-to-Boolean conversion as NewVersionAvailable; SetNeedtoExecuteDb is the
    ''' writer of this option.
    ''' </summary>
    Public Function NeedExecuteDB() As Boolean Implements Plugin.IDownloadModule.NeedExecuteDB
        Dim res As Boolean

        Try
            res = ConfigOpt.GetOption("NeedExecuteDB", "False")
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' The value is a semicolon-separated list of archive locations, which the update methods split
    ''' and process entry by entry. SetConfigOpt clears it after the update.
    ''' </summary>
    Public Function GetDownloadsPath() As String Implements Plugin.IDownloadModule.GetDownloadsPath
        Dim res As String

        Try
            res = ConfigOpt.GetOption("DownloadPath", String.Empty)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Returns at once, because the install runs on a pool thread. Results arrive only through the
    ''' StatusChange, progress, ErrorMessage and Completed events, so callers must wait for
    ''' Completed or ErrorMessage rather than for this call.
    ''' </summary>
    Public Sub Download() Implements Plugin.IDownloadModule.Download
        Try
            ThreadPool.QueueUserWorkItem(AddressOf ThreadDownload)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the first install in one pass: it downloads the three archives in turn, marks the
    ''' plugin downloaded and runs Init(True), counting progress on the shared _progressValue
    ''' counter.
    ''' </summary>
    Private Sub ThreadDownload2()
        Try
            Dim apacheUri As String = System.Configuration.ConfigurationManager.AppSettings("OutputMessengerWall")
            Dim instance As New OutputServices
            Dim ctr As Short
            Dim currentVersionQs As String = String.Empty

            ' The timestamp query string is added only when the wall address comes from the
            ' built-in default, so a configured address is requested exactly as written.
            If String.IsNullOrEmpty(apacheUri) Then
                apacheUri = ModCommon.OUTPUT_MESSENGER_WALL

                currentVersionQs = String.Format("?t={0}", DateAndTime.Now.ToLocalTime.ToString)
            End If

            RaiseMinProgressValue(0)
            _progressValue = 0
            ' Seven steps in all: three downloads, plus the four RaiseProgressValue calls that
            ' Init(True) makes when it starts the services and then updates the database config,
            ' runs the SQL and sets the wall URL.
            ctr = 7
            RaiseMaxProgressValue(ctr)

            RaiseStatusChange("Downloading Apache Files")

            instance.DownloadApacheFile()

            RaiseProgressValue()

            RaiseStatusChange("Downloading MySQL Files")

            instance.DownloadMySQLFile()

            RaiseProgressValue()

            RaiseStatusChange("Downloading Output Wall Files")

            instance.DownloadAndExtractFile(apacheUri, "www", currentVersionQs)

            RaiseProgressValue()

            '----------------------------------------

            ConfigOpt.Reload()

            ' Every writer in this class calls Reload, then SetOption, then Store, so each change
            ' starts from a fresh Reload of the options before it is saved.
            ConfigOpt.SetOption("Downloaded", "True")

            ConfigOpt.Store()

            Init(True)

            RaiseStatusChange(String.Empty)
            ' Forces the bar to the end, however many steps actually raised progress.
            _progressValue = ctr

            RaiseProgressValue()

            ModCommon.UpdatePluginToAll()
        Catch ex As Exception
            RaiseErrorMessage(ex.Message)

            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the first install as a queue of tasks and hands it to DoTask. DoTask runs the first
    ''' task, and the rest follow as each task calls DoTask again, either directly or from a
    ''' download completion handler. The chain ends with the Completed event when the queue is
    ''' empty.
    ''' </summary>
    Private Sub ThreadDownload()
        Try
            Dim currentVersionQs As String = String.Empty
            Dim apacheUri As String

            ' The queue is a field shared with ThreadUpdateNow, so it is emptied first to drop any
            ' tasks left over from an earlier run.
            _queue.Clear()

            apacheUri = System.Configuration.ConfigurationManager.AppSettings("OutputMessengerWall")

            ' Decided once, from the wall setting only, and then reused as the query string for
            ' all three archive downloads below. apacheUri itself is reassigned before each
            ' download.
            If String.IsNullOrEmpty(apacheUri) Then
                currentVersionQs = String.Format("?t={0}", DateAndTime.Now.ToLocalTime.ToString)
            End If

            '------------------------------------------------
            RaiseStatusChange("Checking the Presence of Visual C++ Redistributable in Your System")

            Dim task As OutputProcessTask

            'VC++2008
            Dim prodCode = BELREDOR.Plugin.ModCommon.VCREDIST(0, 1)

            ' Each runtime redistributable is queued only when its product code, at index 1 of its
            ' VCREDIST row, is missing from the Windows Installer product list. Index 0 is the
            ' fallback download address, used when no app setting overrides it.
            If Not CheckProductInstalledOrNot(prodCode) Then
                apacheUri = System.Configuration.ConfigurationManager.AppSettings("VCREDIST2008_URL")
                If String.IsNullOrEmpty(apacheUri) Then
                    apacheUri = BELREDOR.Plugin.ModCommon.VCREDIST(0, 0)
                End If

                ' Arg2 (index 2 of the row) and Arg3 are handed to DownloadHelper as its arguments
                ' and status text. On completion, OnVCCDownloadCompleted passes the helper's two
                ' extra values to DeployApplication, which uses them as the installer command line
                ' and as the status shown while the installer runs.
                _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Downloading Visual C++ 2008 Redistributable", .OutputTask = AddressOf VPPDownloadFile, .Arg1 = apacheUri, .Arg2 = BELREDOR.Plugin.ModCommon.VCREDIST(0, 2), .Arg3 = "Installing Visual C++ 2008 Redistributable"})
            End If

            'VC++2010
            prodCode = BELREDOR.Plugin.ModCommon.VCREDIST(1, 1)

            ' Row 1 of the table gets the same installed-product check and the same app-setting
            ' fallback.
            If Not CheckProductInstalledOrNot(prodCode) Then
                apacheUri = System.Configuration.ConfigurationManager.AppSettings("VCREDIST2010_URL")
                If String.IsNullOrEmpty(apacheUri) Then
                    apacheUri = BELREDOR.Plugin.ModCommon.VCREDIST(1, 0)
                End If

                _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Downloading Visual C++ 2010 Redistributable", .OutputTask = AddressOf VPPDownloadFile, .Arg1 = apacheUri, .Arg2 = BELREDOR.Plugin.ModCommon.VCREDIST(1, 2), .Arg3 = "Installing Visual C++ 2010 Redistributable"})
            End If

            'VC++2012
            prodCode = BELREDOR.Plugin.ModCommon.VCREDIST(2, 1)

            ' Row 2 of the table is handled like rows 0 and 1, and is queued after them.
            If Not CheckProductInstalledOrNot(prodCode) Then
                apacheUri = System.Configuration.ConfigurationManager.AppSettings("VCREDIST2012_URL")
                If String.IsNullOrEmpty(apacheUri) Then
                    apacheUri = BELREDOR.Plugin.ModCommon.VCREDIST(2, 0)
                End If

                _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Downloading Visual C++ 2012 Redistributable", .OutputTask = AddressOf VPPDownloadFile, .Arg1 = apacheUri, .Arg2 = BELREDOR.Plugin.ModCommon.VCREDIST(2, 2), .Arg3 = "Installing Visual C++ 2012 Redistributable"})
            End If

            '------------------------------------------------

            apacheUri = System.Configuration.ConfigurationManager.AppSettings("OutputMessengerApacheUri")
            If String.IsNullOrEmpty(apacheUri) Then
                apacheUri = BELREDOR.Plugin.ModCommon.OUTPUT_MESSENGER_APACHE_URI
            End If

            _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Downloading Apache Files", .OutputTask = AddressOf DownloadFile, .Arg1 = apacheUri, .Arg2 = String.Empty, .Arg3 = currentVersionQs})

            '-------------------------------------------------

            apacheUri = System.Configuration.ConfigurationManager.AppSettings("OutputMessengerMySQLUri")
            If String.IsNullOrEmpty(apacheUri) Then
                apacheUri = BELREDOR.Plugin.ModCommon.OUTPUT_MESSENGER_MYSQL_URI
            End If

            _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Downloading MySQL Files", .OutputTask = AddressOf DownloadFile, .Arg1 = apacheUri, .Arg2 = String.Empty, .Arg3 = currentVersionQs})

            '-------------------------------------------------

            apacheUri = System.Configuration.ConfigurationManager.AppSettings("OutputMessengerWall")

            ' The wall archive is extracted into the www subfolder. UpdateDbConfig,
            ' UpdateWallConfig, UpdateApplicationConfig and ExecuteSQL all read files under
            ' _rootPath\www\output, so these paths must stay in step.
            If String.IsNullOrEmpty(apacheUri) Then
                apacheUri = ModCommon.OUTPUT_MESSENGER_WALL
            End If

            _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Downloading Output Wall Files", .OutputTask = AddressOf DownloadFile, .Arg1 = apacheUri, .Arg2 = "www", .Arg3 = currentVersionQs})

            '-------------------------------------------------

            _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Update Config File", .OutputTask = AddressOf SetDownloadConfigOpt})

            ' The servers are started as separate tasks after the Downloaded flag is stored.
            ' InitWall then calls Init(False), so the servers are not started a second time.
            _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Starting Apache Server", .OutputTask = AddressOf StartService, .Arg1 = "Apache"})

            _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Starting MySQL Server", .OutputTask = AddressOf StartService, .Arg1 = "MySQL"})

            _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Updating Configuration Files", .OutputTask = AddressOf InitWall})

            ' Starts the chain. Any exception thrown synchronously by the tasks run from here
            ' lands in the Catch below and is reported through ErrorMessage.
            DoTask()
        Catch ex As Exception
            RaiseErrorMessage(ex.Message)

            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same fire-and-forget pattern as Download, running ThreadUpdateNow on a pool thread.
    ''' </summary>
    Public Sub UpdateNow() Implements Plugin.IDownloadModule.UpdateNow
        Try
            ThreadPool.QueueUserWorkItem(AddressOf ThreadUpdateNow)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the update in one pass: it stops the servers whose archives are listed, downloads every
    ''' listed archive, clears the update options, restarts those servers and reconfigures with
    ''' Init(False).
    ''' </summary>
    Private Sub ThreadUpdateNow2()
        Try
            ConfigOpt.Reload()


            Dim instance As New OutputServices
            Dim downloadPath As String = GetDownloadsPath()
            ' An empty option yields one empty entry, which falls through to the Else branch below
            ' and is treated like a wall archive.
            Dim paths As String() = downloadPath.Split(";")
            Dim statusDlMessage As String
            Dim maxCnt As Short
            Dim newVer As String = String.Empty


            ' This first pass only sizes the progress bar, since each server archive later costs
            ' one stop step and one start step.
            For Each path As String In paths
                If path.Contains("OutputMessengerApache.zip") Then
                    maxCnt += 2
                ElseIf path.Contains("OutputMessengerMysql.zip") Then
                    maxCnt += 2
                End If
            Next

            RaiseMinProgressValue(0)
            _progressValue = 0
            ' Example: a list with one server archive and one wall archive gets 2 from the first
            ' pass, so the maximum is 2 + 2 + 3 + 2 = 9. The 3 matches the three progress steps
            ' that Init(False) raises.
            maxCnt = paths.Length + 2 + 3 + maxCnt
            RaiseMaxProgressValue(maxCnt)

            ' Each listed server is stopped in a pass of its own, before any archive is extracted.
            For Each path As String In paths
                If path.Contains("OutputMessengerApache.zip") Then
                    RaiseStatusChange("Stopping Apache Server")

                    instance.StopApacheService(ModCommon.PLUGIN_HOST)

                    RaiseProgressValue()
                ElseIf path.Contains("OutputMessengerMysql.zip") Then
                    RaiseStatusChange("Stopping MySQL Server")

                    instance.StopMySQLService(ModCommon.PLUGIN_HOST)

                    RaiseProgressValue()
                End If
            Next

            For Each path As String In paths
                Dim subFolder As String = String.Empty

                ' Reset for every entry, so a timestamp from the previous entry is not reused.
                newVer = String.Empty

                If path.Contains("OutputMessengerApache.zip") Then
                    statusDlMessage = "Downloading Apache Files"

                    ' The timestamp query string is added only when the entry equals the built-in
                    ' address; a custom address is fetched unchanged.
                    If path = BELREDOR.Plugin.ModCommon.OUTPUT_MESSENGER_APACHE_URI Then
                        newVer = String.Format("?t={0}", DateAndTime.Now.ToLocalTime.ToString)
                    End If
                ElseIf path.Contains("OutputMessengerMysql.zip") Then
                    statusDlMessage = "Downloading MySQL Files"

                    If path = BELREDOR.Plugin.ModCommon.OUTPUT_MESSENGER_MYSQL_URI Then
                        newVer = String.Format("?t={0}", DateAndTime.Now.ToLocalTime.ToString)
                    End If
                Else
                    statusDlMessage = "Downloading Output Wall Files"
                    subFolder = "www"

                    If path = ModCommon.OUTPUT_MESSENGER_WALL Then
                        newVer = String.Format("?t={0}", DateAndTime.Now.ToLocalTime.ToString)
                    End If
                End If

                RaiseStatusChange(statusDlMessage)
                instance.DownloadAndExtractFile(path, subFolder, newVer)

                RaiseProgressValue()
            Next

            ' Clearing these three options makes NewVersionAvailable report False and empties the
            ' list that this loop has just processed.
            ConfigOpt.SetOption("VersionAvailable", False)
            ConfigOpt.SetOption("NewVersionMessage", String.Empty)
            ConfigOpt.SetOption("DownloadPath", String.Empty)

            ConfigOpt.Store()

            ' Only the servers stopped above are started again; an update that lists only the wall
            ' archive leaves both servers untouched.
            For Each path As String In paths
                If path.Contains("OutputMessengerApache.zip") Then
                    RaiseStatusChange("Starting Apache Server")
                    instance.StartApacheServer()
                    RaiseProgressValue()
                ElseIf path.Contains("OutputMessengerMysql.zip") Then
                    RaiseStatusChange("Starting MySQL Server")
                    instance.StartMySQLServer()
                    RaiseProgressValue()
                End If
            Next

            '------------------------------------------

            Init(False)

            RaiseStatusChange(String.Empty)
            ' Forces the bar to its maximum.
            _progressValue = maxCnt

            RaiseProgressValue()

            ModCommon.UpdatePluginToAll()
        Catch ex As Exception
            RaiseErrorMessage(ex.Message)

            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the update as a queue of tasks. For the list "a/OutputMessengerMysql.zip;b/wall.zip"
    ''' the queue becomes: stop the database server, download the database archive, download the
    ''' wall archive into www, clear the update options, start the database server, then InitWall.
    ''' </summary>
    Private Sub ThreadUpdateNow()
        Try
            Dim instance As New OutputServices
            Dim downloadPath As String = GetDownloadsPath()
            Dim paths As String() = downloadPath.Split(";")
            Dim statusDlMessage As String
            Dim subFolder As String
            Dim currentVersionQs As String = String.Empty

            ' Shared with ThreadDownload, and cleared so that only this update's tasks run.
            _queue.Clear()

            For Each path As String In paths
                If path.Contains("OutputMessengerApache.zip") Then
                    _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Stopping Apache Server", .OutputTask = AddressOf StopService, .Arg1 = "Apache"})
                ElseIf path.Contains("OutputMessengerMysql.zip") Then
                    _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Stopping MySQL Server", .OutputTask = AddressOf StopService, .Arg1 = "MySQL"})
                End If
            Next

            For Each path As String In paths
                ' Both values are reused across iterations, so they are reset for each entry.
                ' Without the reset, a wall entry's www subfolder or a timestamp would carry over
                ' into the next entry.
                subFolder = String.Empty
                currentVersionQs = String.Empty

                If path.Contains("OutputMessengerApache.zip") Then
                    statusDlMessage = "Downloading Apache Files"

                    If path = BELREDOR.Plugin.ModCommon.OUTPUT_MESSENGER_APACHE_URI Then
                        currentVersionQs = String.Format("?t={0}", DateAndTime.Now.ToLocalTime.ToString)
                    End If
                ElseIf path.Contains("OutputMessengerMysql.zip") Then
                    statusDlMessage = "Downloading MySQL Files"

                    If path = BELREDOR.Plugin.ModCommon.OUTPUT_MESSENGER_MYSQL_URI Then
                        currentVersionQs = String.Format("?t={0}", DateAndTime.Now.ToLocalTime.ToString)
                    End If
                Else
                    statusDlMessage = "Downloading Output Wall Files"
                    subFolder = "www"

                    If path = ModCommon.OUTPUT_MESSENGER_WALL Then
                        currentVersionQs = String.Format("?t={0}", DateAndTime.Now.ToLocalTime.ToString)
                    End If
                End If


                ' DownloadFile gets the path, the subfolder and the query string, and the next
                ' task starts only from OnDownloadCompleted.
                _queue.Enqueue(New OutputProcessTask With {.StatusMessage = statusDlMessage, .OutputTask = AddressOf DownloadFile, .Arg1 = path, .Arg2 = subFolder, .Arg3 = currentVersionQs})
            Next

            ' Placed after every download task, so the update options are cleared only once the
            ' chain has got past all the downloads.
            _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Update Config File", .OutputTask = AddressOf SetConfigOpt})

            For Each path As String In paths
                If path.Contains("OutputMessengerApache.zip") Then
                    _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Starting Apache Server", .OutputTask = AddressOf StartService, .Arg1 = "Apache"})
                ElseIf path.Contains("OutputMessengerMysql.zip") Then
                    _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Starting MySQL Server", .OutputTask = AddressOf StartService, .Arg1 = "MySQL"})
                End If
            Next

            ' Init(False) inside InitWall skips starting the services, because the StartService
            ' tasks above have already done so.
            _queue.Enqueue(New OutputProcessTask With {.StatusMessage = "Updating Configuration Files", .OutputTask = AddressOf InitWall})

            DoTask()
        Catch ex As Exception
            RaiseErrorMessage(ex.Message)

            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pool-thread wrapper for ThreadEnablePlugin; its results come back only through events.
    ''' </summary>
    Public Sub EnablePlugin() Implements Plugin.IDownloadModule.EnablePlugin
        Try
            ThreadPool.QueueUserWorkItem(AddressOf ThreadEnablePlugin)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When the plugin is not downloaded, enabling does nothing but raise Completed. When it is
    ''' downloaded and no URL is stored, the full Init(True) runs, which also stores the URL through
    ''' SetWallUrl; otherwise only the servers are started. The web API restart follows in both
    ''' downloaded cases.
    ''' </summary>
    Private Sub ThreadEnablePlugin()
        Try
            Dim url As String = ConfigOpt.GetOption("URL", "")

            If IsDownloaded() Then
                If String.IsNullOrEmpty(url) Then
                    Init(True)
                Else
                    StartServices()
                End If

                RaiseStatusChange(String.Empty)
                ModCommon.UpdatePluginToAll()
                ModCommon.RestartWebApiOnly()
            End If

            RaiseCompleted()
        Catch ex As Exception
            RaiseErrorMessage(ex.Message)

            DebugLog.Write(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Pool-thread wrapper for ThreadDisablePlugin.
    ''' </summary>
    Public Sub DisablePlugin() Implements Plugin.IDownloadModule.DisablePlugin
        Try
            ThreadPool.QueueUserWorkItem(AddressOf ThreadDisablePlugin)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stops both servers without any condition, then refreshes the plugin state and raises
    ''' Completed. StopServices logs its own errors, so Completed is still raised if stopping fails.
    ''' </summary>
    Private Sub ThreadDisablePlugin()
        Try
            StopServices()

            RaiseStatusChange(String.Empty)
            ModCommon.UpdatePluginToAll()
            RaiseCompleted()
        Catch ex As Exception
            RaiseErrorMessage(ex.Message)

            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the database connection details from the settings returned by OutputServices and
    ''' passes them to the six-argument overload. When no settings are returned, nothing is
    ''' configured and no progress is raised.
    ''' </summary>
    Public Sub Init(Optional needStartService As Boolean = True) Implements Plugin.IDownloadModule.Init

        Dim server As String = String.Empty
        Dim port As String = String.Empty
        Dim database As String = String.Empty
        Dim username As String = String.Empty
        Dim pasw As String = String.Empty

        Dim instance As New OutputServices
        Dim setts As MySQLAttributes = instance.GetMySQLSettings

        If Not setts Is Nothing Then
            server = setts.Address
            port = setts.SqlPort
            database = setts.LocalDBName
            username = setts.LocalDBUsername
            pasw = setts.LocalDBPassword

            Init(server, port, database, username, pasw, needStartService)
        End If
    End Sub

    ''' <summary>
    ''' Order matters: the servers are started and given a one-second pause before the config files
    ''' are rewritten and db.sql is run. The call raises three progress steps, or four with
    ''' needStartService, and the progress maxima of the one-pass flows count on those numbers.
    ''' </summary>
    Public Sub Init(server As String, port As String, database As String, username As String, passw As String, Optional needStartService As Boolean = True) Implements BELREDOR.Plugin.IDownloadModule.Init
        If needStartService Then
            StartServices()

            RaiseProgressValue()

            Thread.Sleep(1000)
        End If

        RaiseStatusChange("Updating Configuration Files")

        UpdateDbConfig(server, port, database, username, passw)

        RaiseProgressValue()

        ExecuteSQL(server, port, database, username, passw)

        RaiseProgressValue()

        SetWallUrl()

        RaiseProgressValue()
    End Sub

    ''' <summary>
    ''' A missing option defaults to "D", which makes NeedMySQL return True and makes StartServices
    ''' start the database server.
    ''' </summary>
    Private Function GetMySQLServiceType() As String
        Return ConfigOpt.GetOption("MySQLServiceType", "D")
    End Function

    ''' <summary>
    ''' The web server is always started. The database server is started for type "D" and actively
    ''' stopped for any other type. Errors are logged and swallowed, so Init carries on to the
    ''' config steps even if a server failed to start.
    ''' </summary>
    Public Sub StartServices() Implements BELREDOR.Plugin.IDownloadModule.StartServices
        Try
            Dim instance As New OutputServices

            RaiseStatusChange("Starting Apache Server")
            instance.StartApacheServer()

            If GetMySQLServiceType() = "D" Then
                RaiseStatusChange("Starting MySQL Server")
                instance.StartMySQLServer()
            Else
                instance.StopMySQLService(ModCommon.PLUGIN_HOST)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each stop raises one progress step. A failure in the first stop skips the second one and is
    ''' only logged.
    ''' </summary>
    Private Sub StopServices()
        Try
            Dim instance As New OutputServices

            RaiseStatusChange("Stopping Apache Server")
            instance.StopApacheService(ModCommon.PLUGIN_HOST)
            RaiseProgressValue()

            RaiseStatusChange("Stopping MySQL Server")
            instance.StopMySQLService(ModCommon.PLUGIN_HOST)
            RaiseProgressValue()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the four connection values in client.db.php by replacing the named regex group in
    ''' each assignment. The host is stored as server:port, so "localhost" and "3306" give
    ''' 'localhost:3306'. The wall config, application config and web API URL updates follow.
    ''' </summary>
    Public Sub UpdateDbConfig(server As String, port As String, database As String, username As String, passw As String) Implements IDownloadModule.UpdateDbConfig
        Try
            Dim fname As String = Path.Combine(_rootPath, "www\output\application\config\client.db.php")

            Dim sContent As String = BELREDOR.Plugin.ModCommon.ReadFile(fname)

            sContent = ModCommon.ReplaceRegexGroup(sContent, "\['hostname'\]\s*=\s*'(?<server>.*?)';", "server", String.Format("{0}:{1}", server, port))
            sContent = ModCommon.ReplaceRegexGroup(sContent, "\['database'\]\s*=\s*'(?<database>.*?)';", "database", database)
            sContent = ModCommon.ReplaceRegexGroup(sContent, "\['username'\]\s*=\s*'(?<username>.*?)';", "username", username)
            ' The password is escaped for a single-quoted PHP string. Backslashes are doubled
            ' first, so the backslash added before each quote is not doubled again: a'b\ becomes
            ' a\'b\\.
            sContent = ModCommon.ReplaceRegexGroup(sContent, "\['password'\]\s*=\s*'(?<pasw>.*?)';", "pasw", passw.Replace("\", "\\").Replace("'", "\'"))

            BELREDOR.Plugin.ModCommon.WriteFile(fname, sContent)

            ' These three follow-up updates sit in the same Try, so any exception above skips them
            ' as well.
            UpdateWallConfig()

            UpdateApplicationConfig()

            ModCommon.UpdateWebApiUrl()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub UpdateWallConfig() Implements IDownloadModule.UpdateWallConfig
        Try
            Dim fname As String = Path.Combine(_rootPath, "www\output\wall\config.php")

            Dim sContent As String = BELREDOR.Plugin.ModCommon.ReadFile(fname)

            Dim webSocketUrl As String = String.Format("ws://' . $urlParts['host'] . ':{0}/", ModCommon.PLUGIN_HOST.GetNotificationPort)
            ' Not wrapped in quotes, so the stored value concatenates $host_url with the port and
            ' path. With port 80 and company ID 5 the line reads $prof_url = $host_url .
            ' ':80/profimg/5/';.
            Dim profileUrl As String = String.Format("$host_url . ':{0}/profimg/{1}/'", ModCommon.PLUGIN_HOST.GetApachePort, ModCommon.PLUGIN_HOST.GetCompanyID)

            sContent = ModCommon.ReplaceRegexGroup(sContent, "\$wall_type\s*=\s*'(?<val>.*?)';", "val", "OM")
            ' These patterns take any expression up to the next semicolon, quoted or not, so they
            ' still match values that were already rewritten as PHP concatenations.
            sContent = ModCommon.ReplaceRegexGroup(sContent, "\$sock_url\s*=\s*(?<url>.*?);", "url", String.Format("'{0}'", webSocketUrl))
            sContent = ModCommon.ReplaceRegexGroup(sContent, "\$isWebSocket\s*=\s*(?<val>.*?);", "val", "true")
            sContent = ModCommon.ReplaceRegexGroup(sContent, "\$prof_url\s*=\s*(?<url>.*?);", "url", profileUrl)

            BELREDOR.Plugin.ModCommon.WriteFile(fname, sContent)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Changes only the wall_type value in client.php, setting it to the same value written to the
    ''' wall config.
    ''' </summary>
    Public Sub UpdateApplicationConfig() Implements IDownloadModule.UpdateApplicationConfig
        Try
            Dim fname As String = Path.Combine(_rootPath, "www\output\application\config\client.php")

            Dim sContent As String = BELREDOR.Plugin.ModCommon.ReadFile(fname)

            sContent = ModCommon.ReplaceRegexGroup(sContent, "\$config\['wall_type'\]\s*=\s*'(?<val>.*?)';", "val", "OM")

            BELREDOR.Plugin.ModCommon.WriteFile(fname, sContent)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs three database steps in order. First the db.sql script runs, then the Wall_database
    ''' controller is requested over HTTP when its file exists, and finally the entity's domain_url
    ''' gets a one-line update. The settings lookup and the final write and delete are not inside a
    ''' Try, so their exceptions reach the caller.
    ''' </summary>
    Public Sub ExecuteSQL(server As String, port As String, database As String, username As String, passw As String) Implements IDownloadModule.ExecuteSQL
        Dim instance As New OutputServices
        Dim setts As ApacheAttributes = instance.GetApacheSettings
        Dim dt As Date = Now
        Dim userFileName As String = Path.Combine(_rootPath, "www\output\db.sql")
        Dim settingsWall = Path.Combine(_rootPath, "www\output\application\controllers\Wall_database.php")
        Dim settingsWallUpdateFilename = Path.Combine(_rootPath, "www\output\updatedb.sql")
        ' The domain list holds the local and public server addresses, each with the web port, so
        ' addresses A and B with port 80 give 'A:80,B:80'. Only entity_id 1 is updated.
        Dim sContent As String = String.Format("update ot_entity_accounts set domain_url='{0}:{1},{2}:{1}' where entity_id=1;", ModCommon.PLUGIN_HOST.GetServerIP, setts.WebPort, ModCommon.PLUGIN_HOST.GetServerPublicIP)

        ExecuteSQL(server, port, database, username, passw, userFileName)

        If File.Exists(settingsWall) Then
            ' Removing the /wall/ segment turns the wall address into the application base, where
            ' Wall_database is requested. The response is only echoed to the console, and a failed
            ' request is logged without stopping the final update.
            Dim url = String.Format("{0}/Wall_database", ModCommon.GetWallUrl().Replace("/wall/", "/"))

            Try
                Using wClient As New System.Net.WebClient
                    Dim response As String = wClient.DownloadString(url)
                    Console.WriteLine(response)
                End Using
            Catch ex As Exception
                DebugLog.Write(ex)
            End Try
        End If

        ' SQL reaches the database here only as a file fed to the client, so the statement is
        ' written to a temporary file that is deleted afterwards.
        BELREDOR.Plugin.ModCommon.WriteFile(settingsWallUpdateFilename, sContent)

        ExecuteSQL(server, port, database, username, passw, settingsWallUpdateFilename)

        File.Delete(settingsWallUpdateFilename)
    End Sub

    ''' <summary>
    ''' Runs one SQL file through the bundled command-line client, feeding the file to it by
    ''' redirection. The password goes into a temporary option file passed with
    ''' --defaults-extra-file, so it does not appear in the batch command line. Both temporary files
    ''' are deleted once the process has exited.
    ''' </summary>
    Private Sub ExecuteSQL(server As String, port As String, database As String, username As String, passw As String, filename As String)
        Try
            Dim mySqlBin As String = Path.Combine(_rootPath, "mysql\bin\mysql.exe")
            Dim optionsName As String = Path.Combine(_rootPath, "mysqldb.cnf")
            ' Example line: "...\mysql.exe" --defaults-extra-file="...\mysqldb.cnf" -h localhost
            ' --port=3306 -u root wall < "...\db.sql". The placeholders {0} to {6} are not in
            ' argument order, so keep the indices aligned when editing.
            Dim redirectingString As String = String.Format("""{6}"" --defaults-extra-file=""{3}"" -h {0} --port={1} -u {2} {4} < ""{5}""", server, port, username, optionsName, database, filename, mySqlBin)
            Dim batName As String = Path.Combine(_rootPath, "mysqldb.bat")

            ' A batch file left from an interrupted run is removed before the new one is written.
            If File.Exists(batName) Then
                File.Delete(batName)
            End If

            BELREDOR.Plugin.ModCommon.WriteMySqlOptionFile(optionsName, passw)
            BELREDOR.Plugin.ModCommon.WriteFile(batName, redirectingString)

            ' ProcessFile waits for the process to exit and logs its own errors, so the deletes
            ' below run once the files have been written.
            ProcessFile(batName)

            File.Delete(batName)
            File.Delete(optionsName)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the file and blocks until it exits, which lets callers delete their temporary files
    ''' right afterwards. From OS major version 6 onward it requests the runas verb, and the window
    ''' is hidden.
    ''' </summary>
    Private Sub ProcessFile(filename As String)
        Try
            Using myProcess As New Process()
            Dim startInfo As New ProcessStartInfo()

            If Not Environment.OSVersion.Version.Major < 6 Then
                startInfo.Verb = "runas"
            End If

            startInfo.WindowStyle = ProcessWindowStyle.Hidden
            startInfo.FileName = filename
            ' Mono: a .bat runs nowhere here; sh runs its command line, with / for \ and the bundled tool (its .exe,
            ' unzipped without an execute bit) as a script.
            If Environment.OSVersion.Platform = PlatformID.Unix Then startInfo.FileName = "/bin/sh" : startInfo.Arguments = "-c ""eval sh $(tr '\134' / < \""$0\"")"" """ & filename.Replace("\", "/") & """" : startInfo.UseShellExecute = False

            myProcess.StartInfo = startInfo

            myProcess.Start()

            myProcess.WaitForExit()
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub myProcess_Exited(sender As Object, e As EventArgs)
        DebugLog.Write("myProcess_Exited")
    End Sub

    ''' <summary>
    ''' The &amp; operator treats a Nothing Data value, as sent when the stream ends, as empty text.
    ''' </summary>
    Private Sub cmd_DataReceived(sender As Object, e As DataReceivedEventArgs)
        DebugLog.Write("ExecuteSQL-cmd_Error = " & Convert.ToString(e.Data))
    End Sub

    Private Sub cmd_Error(sender As Object, e As DataReceivedEventArgs)
        DebugLog.Write("ExecuteSQL-cmd_Error = " & Convert.ToString(e.Data))
    End Sub
End Class
