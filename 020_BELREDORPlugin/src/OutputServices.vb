Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports OM.Packet
Imports Newtonsoft.Json
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Net.NetworkInformation
Imports System.Configuration

Namespace BELREDOR.Plugin
Public Class OutputServices
    ''' <summary>
    ''' Service definition table: a row per service, indexed by ServiceType (0 Apache, 1 MySQL, 2
    ''' OBO), and a column per ServiceCategory value. The bounds (2, 8) give 3 rows by 9 columns.
    ''' Each Init method fills its own row before InstallOutputService or an uninstall reads it.
    ''' Cells an Init leaves unset stay Nothing.
    ''' </summary>
    Dim _services(2, 8) As String
    Private _proccessPHP As String = "outputmessenger_php.exe"
    Private _mysqlProcess As String = "outputmessenger_mysqld.exe"
    Private _phpExe As String
    Private _urlBase As String
    Private _webPort As String
    Private _sqlPort As String
    Private _oboPort As String
    Private _address As String = "localhost"
    Private _localDBUsername As String
    Private _localDBPassword As String
    Private _localDBName As String
    Private _pathApache As String
    Private _pathMySQL As String
    Private _pathPHP As String
    Private _pathLog As String
    Private _pathConf As String
    Private _pathMySQLData As String
    Private _pathWebRoot As String
    Private _pathResource As String
    Private _pathBackup As String
    Private _srvany As String
    Private _logFile As String
    Private _hlogFile As String
    ''' <summary>
    ''' Every download, ini file, generated config and batch file is resolved under this folder
    ''' beside the running executable.
    ''' </summary>
    Private _rootPath As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Plugins\Output")
    Private _profilePath As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "client\Profile\Photos")
    Dim _oboPath As String
    Dim _oboDownloadOutput As String
    ''' <summary>
    ''' Column indices into _services. InstallOutputService reads cells by these names, except the
    ''' FailureBatchFile column, which it reads as the literal 7.
    ''' </summary>
    Enum ServiceCategory
        ServiceName
        DisplayName
        Description
        ExePath
        Arguments
        SuccessMessage
        ServiceStopMessage
        FailureBatchFile
        Enabled
    End Enum
    ''' <summary>
    ''' Row indices into _services. The public Start and Stop methods use the matching literal 0, 1
    ''' or 2.
    ''' </summary>
    Enum ServiceType
        Apache = 0
        MySQL
        OBO
    End Enum
    ''' <summary>
    ''' When no URI is configured, the built-in URI is used with a timestamp query appended, so each
    ''' request has a distinct URL. A configured URI is requested exactly as given.
    ''' </summary>
    Public Sub DownloadApacheFile()
        Dim downloadPath As String = ConfigurationManager.AppSettings("OutputMessengerApacheUri")
        Dim queryString As String = String.Empty
        If String.IsNullOrEmpty(downloadPath) Then
            downloadPath = OUTPUT_MESSENGER_APACHE_URI
            queryString = String.Format("?t={0}", Now.ToLocalTime().ToString)
        End If
        DownloadAndExtractFile(downloadPath, "", queryString)
    End Sub
    Public Sub DownloadMySQLFile()
        Dim downloadPath As String = ConfigurationManager.AppSettings("OutputMessengerMySQLUri")
        Dim queryString As String = String.Empty
        If String.IsNullOrEmpty(downloadPath) Then
            downloadPath = OUTPUT_MESSENGER_MYSQL_URI
            queryString = String.Format("?t={0}", Now.ToLocalTime().ToString)
        End If
        DownloadAndExtractFile(downloadPath, "", queryString)
    End Sub
    ''' <summary>
    ''' The archive is saved to a Temp folder under ProgramData, named by the last segment of
    ''' downloadPath. The query string is added only to the request URL, never to the saved file
    ''' name.
    ''' </summary>
    Public Sub DownloadAndExtractFile(downloadPath As String, Optional subFolder As String = "", Optional queryString As String = "")
        Dim appFile As String = downloadPath
        Dim tempFolderPath As String = Path.Combine(Path.Combine(KnownFolders.GetPath(KnownFolder.ProgramData), "Output Messenger Server"), "Temp")
        If Not Directory.Exists(tempFolderPath) Then
            Directory.CreateDirectory(tempFolderPath)
        End If
        Dim destPath As String = Path.Combine(tempFolderPath, Path.GetFileName(appFile))
        ' Any earlier copy is removed first, so the existence check after the download reflects
        ' this download only.
        If File.Exists(destPath) Then
            File.Delete(destPath)
        End If
        Dim client As New System.Net.WebClient()
        client.DownloadFile(String.Format("{0}{1}", appFile, queryString), destPath)

        If File.Exists(destPath) Then
            ' With the default empty subFolder, Path.Combine yields _rootPath itself, so the
            ' archive unpacks straight into the plugin root.
            Dim extractPath As String = Path.Combine(_rootPath, subFolder)
            If Not Directory.Exists(extractPath) Then
                Directory.CreateDirectory(extractPath)
            End If
            Dim vFastZip = New FastZip
            ' The empty file and directory filters extract every entry. Overwrite.Always replaces
            ' existing files without asking, and the final True restores the entry timestamps.
            vFastZip.ExtractZip(destPath, extractPath, FastZip.Overwrite.Always, Nothing, String.Empty, String.Empty, True)
        End If
    End Sub

    ''' <summary>
    ''' Every path is resolved under _rootPath from the PATHCONFIG section of OutputApache.ini,
    ''' falling back to the built-in folder names. Log, conf, resource and backup get a trailing
    ''' backslash so callers can append file names directly. On any exception the error is logged
    ''' and the function returns Nothing.
    ''' </summary>
    Public Function GetApacheSettings() As ApacheAttributes
        Try
            Dim att As New ApacheAttributes
            Dim settings As New IniFile(Path.Combine(_rootPath, "OutputApache.ini"))
            att.WebPort = settings.Read("WebPort", "SETTINGS", WALL_PORT)
            att.PathApache = Path.Combine(_rootPath, settings.Read("Apache", "PATHCONFIG", "apache2"))
            att.PathPHP = Path.Combine(_rootPath, settings.Read("PHP", "PATHCONFIG", "php"))
            att.PathLog = Path.Combine(_rootPath, settings.Read("Log", "PATHCONFIG", "log") + "\")
            att.PathConf = Path.Combine(_rootPath, settings.Read("def_conf", "PATHCONFIG", "settings") + "\")
            att.PathWebRoot = Path.Combine(_rootPath, settings.Read("WebRoot", "PATHCONFIG", "www"))
            att.PathResource = Path.Combine(_rootPath, settings.Read("Resource", "PATHCONFIG", "res") + "\")
            att.PathBackup = Path.Combine(_rootPath, settings.Read("Backup", "PATHCONFIG", "backup") + "\")
            att.SrvAny = Path.Combine(_rootPath, settings.Read("srvany", "PATHCONFIG", "srvany.exe"))
            att.Address = "localhost"
            Return att
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Copies the settings into the instance fields that ParseConfig, InstallOutputService and
    ''' BackupDB read. If GetApacheSettings returned Nothing, the first member access throws, the
    ''' error is logged, and the fields keep their earlier values.
    ''' </summary>
    Private Sub ReadApacheSettings()
        Try
            Dim att As ApacheAttributes = Me.GetApacheSettings()
            _webPort = att.WebPort
            _pathApache = att.PathApache
            _pathPHP = att.PathPHP
            _pathLog = att.PathLog
            _pathConf = att.PathConf
            _pathWebRoot = att.PathWebRoot
            _pathResource = att.PathResource
            _pathBackup = att.PathBackup
            _srvany = att.SrvAny
            _address = att.Address
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Must run before any Apache row of _services is read. It loads settings, builds the URL and
    ''' PHP executable path, fills row 0, and then writes the live config files from their
    ''' templates.
    ''' </summary>
    Private Sub ApacheInit()
        ReadApacheSettings()
        _urlBase = String.Format("http://{0}:{1}", _address, _webPort)
        _phpExe = Path.Combine(_pathPHP, _proccessPHP)
        _services(0, 0) = OutputServiceTypes.APACHE
        _services(0, 1) = "Output Messenger - Apache"
        _services(0, 2) = "Apache/2.4.9 (Win32) PHP/5.5.12"
        _services(0, 3) = _pathApache & "\bin\outputmessenger_httpd.exe"
        ' The leading space matters: InstallOutputService appends this text straight after the
        ' quoted executable path.
        _services(0, 4) = " -k runservice"
        _services(0, 5) = "Output Messenger Httpd Service installed Successfully."
        _services(0, 6) = "Stopping Apache..."

        ' Templates in the settings folder are expanded into the locations the Apache and PHP
        ' binaries read, so port or path changes in the ini take effect on each start.
        ParseConfig(Path.Combine(_pathConf, "httpd.conf"), Path.Combine(_pathApache, "conf\httpd.conf"))
        ParseConfig(Path.Combine(_pathConf, "php.ini"), Path.Combine(_pathPHP, "php.ini"))
    End Sub
    Public Sub StartApacheServer()
        Try
            ApacheInit()
            InstallOutputService(0)
        Catch ex As Exception
            MsgBox(ex.Message)
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns early when the host reports the service is not running. Otherwise ApacheInit
    ''' rebuilds row 0 so that the service name passed to UninstallService is set.
    ''' </summary>
    Public Sub StopApacheService(pluginHost As IPluginHost)
        Try
            If Not pluginHost.CheckOutputServiceRunning(OutputServiceTypes.APACHE) Then
                Exit Sub
            End If
            ApacheInit()
            Application.DoEvents()
            Service.UninstallService(_services(0, 0))
            Application.DoEvents()
        Catch ex As Exception
            MsgBox(ex.Message)
            DebugLog.Write(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Overwrites _address and _pathConf as well, which ReadApacheSettings also sets. Both are
    ''' filled with the same defaults unless the two ini files disagree.
    ''' </summary>
    Private Sub ReadMySQLSettings()
        Try
            Dim sql As MySQLAttributes = Me.GetMySQLSettings()
            _sqlPort = sql.SqlPort
            _localDBUsername = sql.LocalDBUsername
            _localDBPassword = sql.LocalDBPassword
            _localDBName = sql.LocalDBName
            _pathMySQL = sql.PathMySQL
            _pathMySQLData = sql.PathMySQLData
            _address = sql.Address
            _pathConf = sql.PathConf
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Works like GetApacheSettings, but reads OutputMysql.ini. The password falls back to an empty
    ''' string, and the function returns Nothing on any exception.
    ''' </summary>
    Public Function GetMySQLSettings() As MySQLAttributes
        Try
            Dim sql As New MySQLAttributes
            Dim settings As New IniFile(Path.Combine(_rootPath, "OutputMysql.ini"))
            sql.SqlPort = settings.Read("SQLPort", "SETTINGS", "14406")
            sql.LocalDBUsername = settings.Read("DBUsername", "DBCONFIG", "root")
            sql.LocalDBPassword = settings.Read("DBPassword", "DBCONFIG", "")
            sql.LocalDBName = settings.Read("DBName", "DBCONFIG", "outputwall")
            sql.PathConf = Path.Combine(_rootPath, settings.Read("def_conf", "PATHCONFIG", "settings") + "\")
            sql.PathMySQL = Path.Combine(_rootPath, settings.Read("MySQL", "PATHCONFIG", "mysql"))
            sql.PathMySQLData = Path.Combine(_rootPath, settings.Read("MySQL_data", "PATHCONFIG", "mysql_data"))
            sql.Address = "localhost"
            Return sql
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function
    ''' <summary>
    ''' Fills row 1. The arguments tell mysqld which defaults file to use and pass the service name,
    ''' producing e.g. "--defaults-file=&lt;mysql&gt;\my.ini" "OutputMessengerMySQL". Row 1 is the
    ''' only row that sets the FailureBatchFile column, pointing it at mysqlfail.bat in the root.
    ''' </summary>
    Private Sub MySQLInit()
        ReadMySQLSettings()
        Dim defaultConfig As String = Path.Combine(_pathMySQL, "my.ini")
        _services(1, 0) = OutputServiceTypes.MySQL
        _services(1, 1) = "Output Messenger - MySQL"
        _services(1, 2) = "Output Messenger - MySQL"
        _services(1, 3) = _pathMySQL & "\bin\" & _mysqlProcess
        _services(1, 4) = String.Format(" ""--defaults-file={0}"" ""{1}""", defaultConfig, OutputServiceTypes.MySQL)
        _services(1, 5) = "Output Messenger MySQL Service installed Successfully."
        _services(1, 6) = "Stopping MySQL..."
        _services(1, 7) = """" & Path.Combine(_rootPath, "mysqlfail.bat") & """"
        ' my.ini is expanded from its template on each init, so {sql_port} and {mysql_data} follow
        ' the current ini values.
        ParseConfig(Path.Combine(_pathConf, "my.ini"), defaultConfig)
    End Sub
    Public Sub StartMySQLServer()
        Try
            MySQLInit()
            InstallOutputService(1)
        Catch ex As Exception
            MsgBox(ex.Message)
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The order is required: the dump in BackupDB needs the server still running, the shutdown
    ''' then stops mysqld cleanly, and only after that is the service removed.
    ''' </summary>
    Public Sub StopMySQLService(pluginHost As IPluginHost)
        Try
            If Not pluginHost.CheckOutputServiceRunning(OutputServiceTypes.MySQL) Then
                Exit Sub
            End If
            MySQLInit()
            Application.DoEvents()
            BackupDB()
            ShutdownMYSQL()
            Service.UninstallService(_services(1, 0))
            Application.DoEvents()
        Catch ex As Exception
            MsgBox(ex.Message)
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Writes two batch files plus a client option file that carries the password; both batch files
    ''' pass that option file via --defaults-extra-file. The option file is kept, because the batch
    ''' files run later and read it then.
    ''' </summary>
    Private Sub CreateBatchFile()
        Try
            Dim optionsName As String = Path.Combine(_rootPath, "mysqlclient.cnf")
            ModCommon.WriteMySqlOptionFile(optionsName, _localDBPassword)
            ' Placeholders {0} to {3} are the MySQL folder, port, user and option file. The result
            ' is a one-line mysqladmin shutdown command.
            Dim SB As String = String.Format("""{0}\bin\mysqladmin.exe"" --defaults-extra-file=""{3}"" --port={1} --user={2} shutdown", _pathMySQL, _sqlPort, _localDBUsername, optionsName)
            ModCommon.WriteFile(Path.Combine(_rootPath, "mysqlshutdown.bat"), SB)

            ' The recovery script deletes the two ib_logfile files from the data folder, starts
            ' the service again by name, and runs mysqlcheck on the database, redirecting the
            ' check output to mysqlfail.log.
            Dim DB As String = "DEL /F """ & Path.Combine(_pathMySQLData, "ib_logfile0") & """" & vbNewLine
            DB = DB + "DEL /F """ & Path.Combine(_pathMySQLData, "ib_logfile1") & """" & vbNewLine
            DB = DB + "net start " + _services(1, 0) & vbNewLine
            DB = DB + String.Format("""{0}\bin\mysqlcheck.exe"" --defaults-extra-file=""{3}"" --port={1} --user={2} {4} > {5}", _pathMySQL, _sqlPort, _localDBUsername, optionsName, _localDBName, """" & Path.Combine(_rootPath, "mysqlfail.log") & """")
            ModCommon.WriteFile(Path.Combine(_rootPath, "mysqlfail.bat"), DB)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The batch file is generated only when absent, so an existing mysqlshutdown.bat keeps
    ''' whatever port and user it was first written with. WaitForExit blocks until mysqladmin
    ''' returns, which lets the caller uninstall the service only after shutdown.
    ''' </summary>
    Private Sub ShutdownMYSQL()
        Try
            Dim batchFile As String = Path.Combine(_rootPath, "mysqlshutdown.bat")
            If Not File.Exists(batchFile) Then
                CreateBatchFile()
            End If
            Using proc = New Process()
                Dim procStartInfo = New ProcessStartInfo()
                procStartInfo.WindowStyle = ProcessWindowStyle.Hidden
                procStartInfo.FileName = batchFile
                proc.StartInfo = procStartInfo
                proc.Start()
                proc.WaitForExit()
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Private Sub SetOboPath()
        Try
            ' The folder is a sibling of the plugin root: for <exe>\Plugins\Output, it resolves to
            ' <exe>\Plugins\Obo.
            _oboPath = Path.Combine(Path.GetDirectoryName(_rootPath), "Obo")
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Recomputes the path and re-reads the port from settings.yaml on every call, so values in the
    ''' returned object reflect the file at that moment.
    ''' </summary>
    Public Function GetOboSettings() As OboAttributes
        Try
            ReadOboSettings()
            Dim obo As OboAttributes = New OboAttributes()
            obo.OboPath = _oboPath
            obo.OboPort = Me._oboPort
            Return obo
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function
    ''' <summary>
    ''' ReadFile reads settings.yaml from the OBO folder. If that read throws, the error is logged
    ''' and _oboPort keeps its previous value.
    ''' </summary>
    Private Sub ReadOboSettings()
        Try
            SetOboPath()
            Dim fileData As String = ReadFile(Path.Combine(_oboPath, "settings.yaml"))
            Me._oboPort = GetOboPort(fileData)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Row 2 has no Arguments cell. VB concatenation treats the Nothing as empty, so the service
    ''' command line is just the quoted oboservice.exe path.
    ''' </summary>
    Private Sub OboInit()
        Try
            ReadOboSettings()
            _services(2, 0) = OutputServiceTypes.OBO
            _services(2, 1) = "Output Messenger - OBO"
            _services(2, 2) = "Output Messenger - OBO"
            _services(2, 3) = Path.Combine(_oboPath, "oboservice.exe")
            _services(2, 5) = "Output Messenger Obo Service installed Successfully."
            _services(2, 6) = "Stopping Obo Service..."
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Takes the text between the first "port:" (case-insensitive, at any position, even within a
    ''' longer key) and the last single quote on that line. For example, "port: ' 8000 '" gives
    ''' "8000". An unquoted value such as "port: 8000" does not match and yields an empty string.
    ''' </summary>
    Private Function GetOboPort(template As String) As String
        Try
            Dim match = Regex.Match(template, "port:\s*'(?<port>.*)?'", RegexOptions.IgnoreCase)
            Dim port = String.Empty
            If match.Success Then
                port = match.Groups("port").Value.Trim()
            End If
            Return port
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function
    ''' <summary>
    ''' Runs OboInit before InstallOutputService(2), so the install reads a freshly filled row 2.
    ''' </summary>
    Public Sub StartOboServer()
        Try
            OboInit()
            InstallOutputService(2)
        Catch ex As Exception
            MsgBox(ex.Message)
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors StopApacheService for row 2: it returns early unless the host reports the OBO
    ''' service running.
    ''' </summary>
    Public Sub StopOboService(pluginHost As IPluginHost)
        Try
            If Not pluginHost.CheckOutputServiceRunning(OutputServiceTypes.OBO) Then
                Exit Sub
            End If
            OboInit()
            Application.DoEvents()
            Service.UninstallService(_services(2, 0))
            Application.DoEvents()
        Catch ex As Exception
            MsgBox(ex.Message)
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The generated script exits with code 1 when "python --version" fails. Otherwise it runs pip
    ''' against requirements.txt in the OBO folder, appending pip's output and the final exit code
    ''' to debug.log there.
    ''' </summary>
    Private Sub CreateOboRequirementFile(requirementBatchFile As String)
        Dim URSB As StringBuilder = New StringBuilder()
        With URSB
            .Append("@echo off").Append(vbNewLine)
            .Append("REM Step 1: Check if Python is installed").Append(vbNewLine)
            .Append("python --version >nul 2>&1").Append(vbNewLine)
            .Append("IF %ERRORLEVEL% NEQ 0 (").Append(vbNewLine)
            .Append("   echo Python is not installed. Please install Python.").Append(vbNewLine)
            .Append("   exit /b 1").Append(vbNewLine)
            .Append(")").Append(vbNewLine).Append(vbNewLine)

            .Append("REM Step 2: Install dependencies").Append(vbNewLine)
            .Append(String.Format("pip install -r ""{0}\requirements.txt""  >> ""{1}\debug.log"" 2>&1", _oboPath, _oboPath)).Append(vbNewLine)
            .Append(String.Format("echo Script finished with exit code %errorlevel% >> ""{0}\debug.log""", _oboPath)).Append(vbNewLine)
            .Append("exit /b %ERRORLEVEL%").Append(vbNewLine)
        End With
        ModCommon.WriteFile(requirementBatchFile, URSB.ToString())
    End Sub
    ''' <summary>
    ''' The batch file is regenerated on every call, then run through cmd.exe with no window. It
    ''' returns True unless the process exit code is exactly 1; that case throws.
    ''' </summary>
    Public Function RunOboRequirementFile() As Boolean
        SetOboPath()
        Dim requirementBatchFile As String = Path.Combine(_oboPath, "oborequirements.bat")
        CreateOboRequirementFile(requirementBatchFile)

        Me._oboDownloadOutput = String.Empty
        Using proc = New Process()
            Dim procStartInfo = New ProcessStartInfo()
            procStartInfo.FileName = "cmd.exe"
            procStartInfo.Arguments = String.Format("/C ""{0}""", requirementBatchFile)
            ' Redirect output and error streams
            procStartInfo.RedirectStandardOutput = True
            procStartInfo.RedirectStandardError = True

            ' Disable shell execute and keep the command prompt window from appearing
            procStartInfo.UseShellExecute = False
            procStartInfo.CreateNoWindow = True
            proc.StartInfo = procStartInfo
            proc.Start()
            ' Read outputs synchronously
            Dim output As String = proc.StandardOutput.ReadToEnd()
            Dim errorOutput As String = proc.StandardError.ReadToEnd()

            proc.WaitForExit()

            ' Because the script sends pip's output to debug.log, the captured text is usually
            ' just the missing-Python message. When nothing was captured, the exception points the
            ' user to debug.log instead.
            If proc.ExitCode = 1 Then
                If Not String.IsNullOrEmpty(output) OrElse Not String.IsNullOrEmpty(errorOutput) Then
                    Throw New Exception(IIf(Not String.IsNullOrEmpty(output), output, errorOutput))

                End If
                Throw New Exception(String.Format("Dependency installation failed. See ""{0}"".", Path.Combine(_oboPath, "debug.log")))
            End If
        End Using
        Return True
    End Function
    ''' <summary>
    ''' Install Output services (Apache, MySQL or OBO)
    ''' </summary>
    Public Sub InstallOutputService(serviceIndx As Integer)
        ' Does nothing when the executable is missing, which is logged, or when the service is
        ' already running. After a successful install, Apache adds its bin and PHP folders to the
        ' machine PATH, and MySQL adds its bin folder and takes an initial backup. Any exception
        ' shows a message box and removes the service again.
        Try
            ' ExePath is already rooted under _rootPath, so Path.Combine returns it unchanged
            ' rather than joining it to the executable folder.
            Dim servicePath = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), _services(serviceIndx, ServiceCategory.ExePath))
            If Not File.Exists(servicePath) Then
                DebugLog.Write(String.Format("{0} file not exists!", _services(serviceIndx, ServiceCategory.ExePath)))
                Exit Sub
            End If

            If Service.CheckServiceRunning(_services(serviceIndx, ServiceCategory.ServiceName)) = True Then
                Exit Sub
            End If
            DebugLog.Write("InstallOutputService: " + _services(serviceIndx, ServiceCategory.DisplayName))
            ' The command line is the quoted executable path followed directly by the Arguments
            ' cell, e.g. "<apache>\bin\outputmessenger_httpd.exe" -k runservice. Column 7 is only
            ' set for MySQL, so the other services pass Nothing.
            If (Service.InstallService(_services(serviceIndx, ServiceCategory.ServiceName), _services(serviceIndx, ServiceCategory.DisplayName), _services(serviceIndx, ServiceCategory.Description), """" & servicePath & """" & _services(serviceIndx, ServiceCategory.Arguments), _services(serviceIndx, 7))) Then
                Select Case serviceIndx
                    Case 0
                        AddToEnvPath(Path.Combine(_pathApache, "bin\"))
                        AddToEnvPath(_pathPHP + "\")
                    Case 1
                        AddToEnvPath(Path.Combine(_pathMySQL, "bin\"))
                        BackupDB()
                End Select
                Application.DoEvents()
            Else
                DebugLog.Write("InstallOutputService is not running: " & _services(serviceIndx, ServiceCategory.DisplayName))
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Service.UninstallService(_services(serviceIndx, ServiceCategory.ServiceName))
        End Try
    End Sub
    ''' <summary>
    ''' Substitutes placeholders in a template and writes the result to outFile. The values come
    ''' from whatever fields the Init methods have loaded on this instance, so a MySQL-only init
    ''' leaves port and web root fields from any earlier Apache init, or unset. A read or write
    ''' failure is only logged, and the target file stays as it was.
    ''' </summary>
    Private Sub ParseConfig(inFile As String, outFile As String)
        Try
            Dim fileData As String = ModCommon.ReadFile(inFile)
            fileData = Replace(fileData, "{path}", ModCommon.ConvertPath(_rootPath))
            fileData = Replace(fileData, "{rootdir}", ModCommon.ConvertPath(_pathWebRoot))
            fileData = Replace(fileData, "{httpd_port}", _webPort)
            fileData = Replace(fileData, "{sql_port}", _sqlPort)
            fileData = Replace(fileData, "{mysql_data}", ModCommon.ConvertPath(_pathMySQLData))
            fileData = Replace(fileData, "{vir_path}", ModCommon.ConvertPath(_profilePath))
            ModCommon.WriteFile(outFile, fileData)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Appends a folder to the machine-wide PATH in HKLM, once per entry. For "C:\a;C:\b" and
    ''' "C:\b", the check compares ";C:\a;C:\b;" against ";C:\b;", finds it, and leaves PATH
    ''' unchanged. "C:\b\" would count as a different entry.
    ''' </summary>
    Private Sub AddToEnvPath(ByVal dirPath As String)
        Try
            Dim keyName As String = "SYSTEM\CurrentControlSet\Control\Session Manager\Environment"
            Dim valueName As String = "PATH"
            Using envKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyName, True)
                ' Reading without expansion keeps entries such as %SystemRoot% literal, and
                ' writing back as ExpandString preserves them as references.
                Dim curPath As String = CStr(envKey.GetValue(valueName, "", Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames))
                If Not String.Format(";{0};", curPath).Contains(String.Format(";{0};", dirPath)) Then
                    curPath = String.Format("{0};{1}", curPath, dirPath)
                    envKey.SetValue(valueName, curPath, Microsoft.Win32.RegistryValueKind.ExpandString)
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a timestamped .sql dump (yyyy-MM-dd-HH-mm-ss-fff in the name) into the backup folder.
    ''' MySQLInit never sets _pathBackup, so it falls back to the Apache ini value, whose trailing
    ''' backslash lets the file name be appended directly.
    ''' </summary>
    Private Sub BackupDB()
        Try
            Dim dt As DateTime = Now
            If String.IsNullOrEmpty(_pathBackup) Then
                _pathBackup = Me.GetApacheSettings().PathBackup
            End If
            Dim backupFile As String = _pathBackup & "outputtime-backup-" & Now.ToString("yyyy\-MM\-dd\-HH\-mm\-ss\-fff") & ".sql"
            Dim optionsName As String = Path.Combine(_rootPath, "mysqldump.cnf")
            ModCommon.WriteMySqlOptionFile(optionsName, _localDBPassword)
            Using proc = New Process()
                Dim procStartInfo = New ProcessStartInfo()
                procStartInfo.WindowStyle = ProcessWindowStyle.Hidden
                procStartInfo.FileName = Path.Combine(_pathMySQL, "bin\mysqldump.exe")
                ' The password reaches mysqldump only through the option file named by
                ' --defaults-extra-file. That argument and --result-file are quoted so folder
                ' paths with spaces survive.
                procStartInfo.Arguments = String.Format("""--defaults-extra-file={2}"" --port={0} --user={1} {3} ""--result-file={4}""", _sqlPort, _localDBUsername, optionsName, _localDBName, backupFile)
                proc.StartInfo = procStartInfo
                proc.Start()
                proc.WaitForExit()
                ' The option file holding the password is removed as soon as the dump process
                ' exits.
                File.Delete(optionsName)

            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
End Class
''' <summary>
''' Holds the values GetApacheSettings resolves from OutputApache.ini. The folder paths are absolute
''' under the plugin root.
''' </summary>
Public Class ApacheAttributes
    Public WebPort As String
    Public PathApache As String
    Public PathPHP As String
    Public PathLog As String
    Public PathConf As String
    Public PathWebRoot As String
    Public PathResource As String
    Public PathBackup As String
    Public SrvAny As String
    Public Address As String
End Class
''' <summary>
''' Holds the values GetMySQLSettings resolves from OutputMysql.ini, including the local database
''' credentials passed to the MySQL client tools.
''' </summary>
Public Class MySQLAttributes
    Public SqlPort As String
    Public LocalDBUsername As String
    Public LocalDBPassword As String
    Public LocalDBName As String
    Public PathMySQL As String
    Public PathMySQLData As String
    Public Address As String
    Public PathConf As String
End Class
''' <summary>
''' Returned by GetOboSettings. The port is empty when settings.yaml has no quoted port entry.
''' </summary>
Public Class OboAttributes
    Public OboPort As String
    Public OboPath As String
End Class
''' <summary>
''' The first three constants are the Windows service names stored in column 0 of _services and
''' passed to the host's running-service check.
''' </summary>
Public Class OutputServiceTypes
    Public Const APACHE As String = "OutputMessengerApache"
    Public Const MySQL As String = "OutputMessengerMySQL"
    Public Const OBO As String = "OutputMessengerOBO"
    Public Const Output_APACHE As String = "Output Apache"
    Public Const Output_MySQL As String = "Output MySQL"
    Public Const Output_OBO As String = "Output OBO"
End Class

''' <summary>
''' It provides methods for working with the Windows Registry.
''' </summary>
Public Class RegistryHelper

    ''' <summary>
    ''' Get the value associated with the specified name, in the specified registry key.
    ''' </summary>
    ''' <param name="key">the key of registry</param>
    ''' <param name="name">the name of registry</param>
    Public Shared Function GetValue(ByVal key As String, ByVal name As String)
        ' The key is opened read-only under HKLM. A missing key makes registryKey Nothing, and the
        ' resulting exception is swallowed.
        Try
            Using registryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key)
                Return registryKey.GetValue(name)
            End Using
        Catch ex As Exception
            ' Nothing is returned if any exception is caught.
        End Try
    End Function

    ''' <summary>
    ''' Write an entry in the registry
    ''' </summary>
    ''' <param name="key">the key of registry</param>
    ''' <param name="name">the name of registry</param>
    ''' <param name="value">the value of registry</param>
    Public Shared Function SetValue(ByVal key As String, ByVal name As String, ByVal value As Object)
        ' Writes under HKLM, creating the key when it is absent. A failure, such as lacking write
        ' access, is logged, and the function returns Nothing either way.
        Try
            ' Open the registry key for writing.
            Dim registryKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, True)

            ' If the registry key does not exist then attempt to create the key.
            If registryKey Is Nothing Then
                ' CreateSubKey opens the key for writing, so the SetValue call below works on a
                ' newly created key too.
                registryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(key)
            End If

            ' Attempt to set the name value.
            registryKey.SetValue(name, value)

            ' Close the registry key.
            registryKey.Close()
        Catch ex As Exception
            DebugLog.Write("RegistryHelper-SetValue", ex)
        End Try
    End Function
End Class
End Namespace
