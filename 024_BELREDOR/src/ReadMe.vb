' Starts an OWIN self-hosted web server for browser clients, over plain HTTP or, when a stored
' setting asks for it, over HTTPS, and binds a certificate to the HTTPS port through netsh or
' httpcfg. WebListener picks the mode and starts SelfHostStartup, which layers CORS, SignalR hubs,
' static files from the Client folder and a redirecting fallback; for HTTPS it also hands the IP
' and port to NetshServices. NetshServices runs a query, an optional delete and an add command one
' after another, each call chaining the next synchronously through its exit step and the shared
' index and output fields. WebUserCollection keeps a shared, connection-keyed registry of web
' users, and UnauthWebUser turns browser sign-in data into authentication elements.
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports BELREDOR.ValvaTec
Imports BELREDOR.Packet
Imports BELREDOR.Packet.util
Imports BELREDOR.Packet.Protocol
Imports Owin
Imports Microsoft.Owin
Imports Microsoft.Owin.Hosting
Imports Microsoft.Owin.StaticFiles
Imports Microsoft.AspNet.SignalR

''' <summary>
''' Holds the state of one binding run: ExecuteNetShCommand fills the command array and the expected
''' hash and app id, and ProcessNetShCommands walks _NetshCommandIndex from 0 (query) through 1
''' (delete) and 2 (add) to 3 (final check), reading each command's output from _LastNetShResult.
''' </summary>
Public Class NetshServices
    Private _portNo As Integer

    Private _NetshCmdArray() As String
    Private _NetshCommandIndex As Integer = 0
    Private _LastNetShResult As String = String.Empty
    Private _ApplicationID As String = String.Empty
    Private _Hash As String = String.Empty
    ''' <summary>
    ''' Output of the last command run, cleared once the binding is judged good; WebListener.Status
    ''' shows it while ISSSLRunSuccess is False.
    ''' </summary>
    Public ReadOnly Property LastNetShResult
        Get
            Return _LastNetShResult
        End Get
    End Property

    Public Property ISSSLRunSuccess As Boolean = False


    Delegate Sub ProcessStartDelegate(ByVal cmd As Object)

    ''' <summary>
    ''' Resets all run state first, so a second call on the same instance starts again from the
    ''' query step. Any exception is written to the log file and not rethrown, so callers learn of
    ''' failure only through ISSSLRunSuccess and LastNetShResult.
    ''' </summary>
    Public Sub ExecuteNetShCommand(ip As String, ByVal portNo As Integer, ByVal certificateType As String)
        Try
            _portNo = portNo
            _NetshCmdArray = Nothing
            _NetshCommandIndex = 0
            _LastNetShResult = String.Empty
            _ApplicationID = String.Empty
            _Hash = String.Empty

            Dim strcmd As String = String.Empty
            Dim strdel As String = String.Empty
            Dim strquery As String = String.Empty

            Dim Asm As Assembly = System.Reflection.Assembly.GetExecutingAssembly
            ' The app id is a braced GUID string taken from the type of the assembly object; it
            ' must match what CheckNetshResult reads back under Application ID.
            Dim AppID As String = "{" & Asm.GetType.GUID.ToString & "}"

            Dim strIP As String = ip

            ' Major version 5 or lower uses httpcfg syntax, later versions netsh http syntax;
            ' ProcessStart makes the same choice of program, so the two must stay in step. In each
            ' template {0} is the port, {1} the thumbprint and {2} the app id.
            If System.Environment.OSVersion.Version.Major <= 5 Then
                strcmd = "set ssl -i " & strIP & ":{0} -h {1} -g {2}"
                strdel = "delete ssl -i " & strIP & ":{0}"
                strquery = "query ssl -i " & strIP & ":{0}"
            Else
                strcmd = "http add sslcert ipport=" & strIP & ":{0} certhash={1} appid={2}"
                strdel = "http delete sslcert ipport=" & strIP & ":{0}"
                strquery = "http show sslcert ipport=" & strIP & ":{0}"
            End If

            Dim path As String = String.Empty
            Dim pass As String = String.Empty

            Dim folderPath As String = My.Application.Info.DirectoryPath

            Dim lookupCert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing

            ' A thumbprint stored under certificateType is tried first; only when it is blank or
            ' no longer in the LocalMachine My store does the code fall back to importing the
            ' certificate file.
            Dim settings As BELREDOR.CALTANIA.DTO.Settings = gLS.GetSettings(certificateType)
            If Not settings Is Nothing Then
                If settings.Value Is Nothing Then
                    settings.Value = String.Empty
                End If

                Dim originalThumbPrint As String = settings.Value

                If Not String.IsNullOrEmpty(originalThumbPrint.Trim) Then
                    lookupCert = FindCertificate(System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine, System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.X509FindType.FindByThumbprint, originalThumbPrint)
                End If
            End If

            If lookupCert Is Nothing Then
                ' Uses the certificate file named by gCertificateName in the application folder;
                ' ImportCert puts it in the machine store, and the second object is loaded only to
                ' read its thumbprint.
                path = IO.Path.Combine(folderPath, gCertificateName)
                pass = gCertificatePassw

                ImportCert(System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine, System.Security.Cryptography.X509Certificates.StoreName.My, path, pass)

                Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2

                If Not String.IsNullOrEmpty(pass) Then
                    cert = New System.Security.Cryptography.X509Certificates.X509Certificate2(path, pass)
                Else
                    cert = New System.Security.Cryptography.X509Certificates.X509Certificate2(path)
                End If

                ' The thumbprint is saved so the next run finds the certificate in the store
                ' instead of importing it again; the company id comes from the loaded settings or,
                ' when none were found, from gCOMPANYID.
                Dim stg As New BELREDOR.CALTANIA.DTO.Settings
                If settings Is Nothing Then
                    stg.CompanyID = gCOMPANYID
                Else
                    stg.CompanyID = settings.CompanyID
                End If

                Select Case certificateType
                    Case "APISSLCertificate"
                        stg.BigType = "APISSLCertificate"
                    Case Else
                        stg.Type = "ST"
                End Select
                stg.Value = cert.Thumbprint

                gLS.SaveSettings(stg)

                ' Looked up again from the store rather than reusing cert, so the binding is only
                ' made when the import really landed there.
                lookupCert = FindCertificate(System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine, System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.X509FindType.FindByThumbprint, cert.Thumbprint)
            End If

            If lookupCert IsNot Nothing Then
                strquery = String.Format(strquery, portNo)
                ReDim Preserve _NetshCmdArray(0)
                _NetshCmdArray(0) = strquery

                strdel = String.Format(strdel, portNo)
                ReDim Preserve _NetshCmdArray(1)
                _NetshCmdArray(1) = strdel

                strcmd = String.Format(strcmd, portNo, lookupCert.Thumbprint, AppID, True)
                ReDim Preserve _NetshCmdArray(2)
                _NetshCmdArray(2) = strcmd

                _ApplicationID = AppID
                _Hash = lookupCert.Thumbprint

                ' Runs synchronously: each command ends by calling myProcess_Exited, which
                ' advances the index and re-enters ProcessNetShCommands, so this call returns only
                ' after the last command.
                ProcessNetShCommands()
            End If
        Catch ex As Exception
            AppendFile("ExecuteNetShCommand Error=" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Chooses the next command from the index and the previous output. At index 1 the query output
    ''' is checked: text saying the file cannot be found means no binding exists, so the delete is
    ''' skipped by jumping straight to index 2; a binding whose hash and app id already match ends
    ''' the run as a success with no further command; any other binding is deleted before the add.
    ''' </summary>
    Private Sub ProcessNetShCommands()
        If gTrace Then
            TraceLog.Write("ProcessNetShCommands: " & _NetshCommandIndex)
        End If

        Dim QueueCmd As String = String.Empty
        Select Case _NetshCommandIndex
            Case 0
                QueueCmd = _NetshCmdArray(0)
            Case 1
                If Not _LastNetShResult.Contains("The system cannot find the file specified") Then
                    If Not CheckNetshResult(_LastNetShResult) Then
                        QueueCmd = _NetshCmdArray(1)
                    Else
                        ISSSLRunSuccess = True
                    End If
                Else
                    _NetshCommandIndex += 1
                    ProcessNetShCommands()
                End If

            Case 2
                QueueCmd = _NetshCmdArray(2)
        End Select

        ' Past index 2 the add has run; its output counts as a failure only when it carries the
        ' logon-session message, and anything else counts as success.
        If _NetshCommandIndex > 2 Then
            If _LastNetShResult.Contains("A specified logon session does not exist. It may already have been terminated.") Then
                Console.WriteLine("Error Execute SSL=" & _LastNetShResult)
                AppendFile(String.Format("Error Execute SSL-{0}={1}", _portNo, _LastNetShResult))
            Else
                Console.WriteLine("Netsh Command Successfully Added")
                ISSSLRunSuccess = True
            End If

        End If

        ' Clearing the output on success makes WebListener.Status report nothing.
        If ISSSLRunSuccess Then
            _LastNetShResult = String.Empty
        End If

        If Not String.IsNullOrEmpty(QueueCmd) Then
            ProcessStart(QueueCmd)
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when the output has both a Certificate Hash line equal to _Hash and an
    ''' Application ID line equal to _ApplicationID, compared without regard to case; with neither
    ''' line, for example on empty output, it returns False.
    ''' </summary>
    Private Function CheckNetshResult(ByVal result As String) As Boolean
        Dim n_success As Boolean
        ' Multiline keeps each match within one line, and the greedy name group splits at the last
        ' colon, so Certificate Hash : followed by the thumbprint gives the key certificate hash
        ' and the thumbprint as value. Trim removes the padding and the carriage return that
        ' cmd_DataReceived appends.
        Dim regex As New Regex("(?<name>.*):(?<value>.*)", RegexOptions.Multiline Or RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace)

        Dim Matches As MatchCollection = regex.Matches(result)

        Dim b_hash_success As Boolean
        Dim b_appID As Boolean

        For Each m As Match In Matches
            ' Groups counts the whole match plus the two named groups, which are numbered 1 and 2.
            If m.Groups.Count = 3 Then
                Dim key As String = m.Groups(1).Value.Trim.ToLower
                Dim value As String = m.Groups(2).Value.Trim.ToLower
                If key = "certificate hash" And value = _Hash.ToLower Then
                    b_hash_success = True
                End If

                If key = "application id" And value = _ApplicationID.ToLower Then
                    b_appID = True
                End If
            End If
        Next

        If b_hash_success And b_appID Then
            n_success = True
        End If

        Return n_success
    End Function

    ''' <summary>
    ''' Starts the tool with no arguments and types the command into its standard input, then, after
    ''' a fixed two-second pause, types exit so the tool ends.
    ''' </summary>
    Private Sub ProcessStart(ByVal cmd As Object)
        _LastNetShResult = String.Empty

        Dim ProcessInfo As New ProcessStartInfo()
        Dim OSversion As OperatingSystem = Environment.OSVersion

        Dim applicationPath As String = String.Empty
        If OSversion.Version.Major <= 5 Then
            applicationPath = "httpcfg"
        Else
            applicationPath = "netsh"
        End If

        ProcessInfo.FileName = applicationPath

        ' Output is read asynchronously by cmd_DataReceived into _LastNetShResult, which was
        ' emptied above so only this command's text is checked; error lines only go to the
        ' console.
        ProcessInfo.RedirectStandardOutput = True
        ProcessInfo.RedirectStandardError = True
        ProcessInfo.RedirectStandardInput = True
        ProcessInfo.UseShellExecute = False

        ProcessInfo.CreateNoWindow = True
        Dim myProcess As New Process()
        myProcess.StartInfo = ProcessInfo

        AddHandler myProcess.ErrorDataReceived, AddressOf cmd_Error
        AddHandler myProcess.OutputDataReceived, AddressOf cmd_DataReceived
        myProcess.Start()
        myProcess.BeginOutputReadLine()
        myProcess.BeginErrorReadLine()
        myProcess.StandardInput.WriteLine(cmd.ToString())

        Threading.Thread.Sleep(2000)
        myProcess.StandardInput.WriteLine("exit")
        ' WaitForExit also waits for the redirected output to end, so the next step reads all of it.
        myProcess.WaitForExit()
        myProcess.Dispose()
        ' Called directly rather than through the Exited event, so the next step runs on this
        ' thread after the process has finished.
        myProcess_Exited(myProcess, EventArgs.Empty)
    End Sub

    Private Sub myProcess_Exited(sender As Object, e As EventArgs)
        _NetshCommandIndex += 1
        ProcessNetShCommands()
    End Sub


    Private Sub cmd_DataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        ' Each line is appended with a newline; the null line raised at the end of the stream adds
        ' one empty line.
        _LastNetShResult &= e.Data & Environment.NewLine
    End Sub

    Private Sub cmd_Error(sender As Object, e As DataReceivedEventArgs)
        If Not String.IsNullOrEmpty(e.Data) Then
            Console.WriteLine("cmd_Error = " & Convert.ToString(e.Data))
        End If
    End Sub


    Private Sub ImportCert(ByVal location As System.Security.Cryptography.X509Certificates.StoreLocation, ByVal name As System.Security.Cryptography.X509Certificates.StoreName, ByVal fileName As String, ByVal password As String)
        ' MachineKeySet and PersistKeySet store the private key under the machine rather than the
        ' user and keep it after this object is released.
        Dim cert As New System.Security.Cryptography.X509Certificates.X509Certificate2(fileName, password, System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.MachineKeySet Or System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.PersistKeySet)
        Dim store As New System.Security.Cryptography.X509Certificates.X509Store(name, location)
        Try
            store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadWrite)
            store.Add(cert)
        Finally
            Try
                store.Close()
            Catch ex As Exception

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Searches with validOnly False, so expired or untrusted certificates are still returned; the
    ''' first match is used and Nothing means none. Errors on Close are ignored so they cannot
    ''' replace the result or an earlier exception.
    ''' </summary>
    Private Function FindCertificate(ByVal location As System.Security.Cryptography.X509Certificates.StoreLocation, ByVal name As System.Security.Cryptography.X509Certificates.StoreName, ByVal findType As System.Security.Cryptography.X509Certificates.X509FindType, ByVal findValue As String) As System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim store As New System.Security.Cryptography.X509Certificates.X509Store(name, location)
        Try
            store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
            Dim certificates As New System.Security.Cryptography.X509Certificates.X509Certificate2Collection
            certificates = store.Certificates.Find(findType, findValue, False)
            If certificates.Count > 0 Then
                Return certificates.Item(0)
            Else
                Return Nothing
            End If
        Finally
            Try
                store.Close()
            Catch ex As Exception

            End Try
        End Try
    End Function

End Class


''' <summary>
''' Shared registry of web users keyed by SignalR connection id. Init must run before any other
''' member, since _users is Nothing until then; Dispose clears the entries but keeps the dictionary,
''' so Add still works afterwards.
''' </summary>
Public Class WebUserCollection
    Protected Shared _users As SafeDictionary(Of String, WebUserInfo)

    Public Shared Sub Init()
        _users = New SafeDictionary(Of String, WebUserInfo)
    End Sub

    ''' <summary>
    ''' A key already present is ignored, so the first user registered for a connection stays; the
    ''' user's ConnectionID is set to the key only when it is added.
    ''' </summary>
    Public Shared Sub Add(key As String, user As WebUserInfo)
        If _users.ContainsKey(key) = False Then
            user.ConnectionID = key

            _users.Add(key, user)
        End If
    End Sub

    Public Shared Sub Remove(key As String)
        _users.Remove(key)
    End Sub

    Public Shared Function CheckUserExists(key As String) As Boolean
        Return _users.ContainsKey(key)
    End Function

    ''' <summary>
    ''' Returns Nothing when the key is missing, including when it disappears between the check and
    ''' the read, since any exception there is swallowed.
    ''' </summary>
    Public Shared Function GetUser(key As String) As WebUserInfo
        Dim user As WebUserInfo = Nothing

        Try
            If CheckUserExists(key) = True Then
                user = _users(key)
            End If
        Catch ex As Exception
        End Try

        Return user
    End Function

    ''' <summary>
    ''' The caller might needed to update something in the WebUserInfo so I pass the object.
    ''' </summary>
    Public Shared Function GetUsers() As WebUserInfo()
        Return _users.Copy()
    End Function

    Public Shared Function GetUsersCount() As Integer
        Return _users.Count
    End Function

    Public Shared Sub Dispose()
        _users.Clear()
    End Sub
End Class

Public Class WebUserInfo
    Public ConnectionID As String ' this is signalr connection id
    Public UserJid As Jid
    Public IsRememberMe As Boolean

End Class

''' <summary>
''' Builds authentication elements from browser sign-in data for the connection stored in Key.
''' </summary>
Public Class UnauthWebUser
    Inherits UnauthUser

    Public Sub New(k As String)
        MyBase.Key = k
    End Sub

    ''' <summary>
    ''' Wraps the PLAIN auth message in an element, adds the client IP, device id and device info,
    ''' and forwards it to gCSCon tagged with Key.
    ''' </summary>
    Public Overloads Sub Open(username As String, password As String, ip As String, _
                              Optional isRememberMe As Boolean = False, _
                              Optional deviceInfo As String = "", _
                              Optional deviceID As String = "")

        Dim mechPlain As New PlainMechanism

        Dim el As Element

        mechPlain.Username = username
        mechPlain.Password = password
        el = modCommon.DeSerializeElement(mechPlain.AuthMessage)

        el.SetAttribute("hostip", ip)
        el.SetAttribute("hostip4", ip)

        ' Without a device id, one is derived as the SHA-1 of deviceInfo followed by ip, so the
        ' same browser description from the same address always gets the same id.
        If String.IsNullOrEmpty(deviceID) Then
            deviceID = Hash.Sha1Hash(deviceInfo & ip)
        End If
        el.SetAttribute("deviceid", deviceID)
        el.SetAttribute("deviceinfo", deviceInfo)


        ' Remember-me adds both keepmesignedin and notwowayauth; without it neither attribute is
        ' sent.
        If isRememberMe Then
            el.SetAttribute("keepmesignedin", "1")
            el.SetAttribute("notwowayauth", "1")
        End If

        gCSCon.SendToCS(Commands.MESSAGE_TYPE.AUTHFAIL, MyBase.Key, el)

    End Sub

    ''' <summary>
    ''' Password-less variant carrying company, department and email; here the device id hashes
    ''' deviceInfo alone, so it does not change with the IP.
    ''' </summary>
    Public Overloads Sub Open(username As String, company As String, department As String, email As String, ip As String, Optional deviceInfo As String = "")
        Dim mechPlain As New PlainMechanism

        Dim el As Element

        mechPlain.Username = username
        el = modCommon.DeSerializeElement(mechPlain.AuthMessage)

        el.SetAttribute("company", company)
        el.SetAttribute("department", department)
        el.SetAttribute("email", email)

        el.SetAttribute("hostip", ip)
        el.SetAttribute("hostip4", ip)
        el.SetAttribute("deviceid", Hash.Sha1Hash(deviceInfo))
        el.SetAttribute("deviceinfo", deviceInfo)

        gCSCon.SendToCS(Commands.MESSAGE_TYPE.AUTHFAIL, MyBase.Key, el)
    End Sub

    ''' <summary>
    ''' The two-way auth code is UTF-8 encoded and base64 wrapped into a SECURID auth element, then
    ''' handled in-process by AuthHandler instead of being forwarded. Errors are logged, not raised.
    ''' </summary>
    Public Overloads Sub Open(code As String)
        Try
            Dim b64Str As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(code))
            Dim el As New BELREDOR.Packet.Protocol.STREAM.Auth(BELREDOR.Packet.Protocol.STREAM.MechanismType.SECURID, b64Str)

            el.SetAttribute("twowayauthcode", "1")

            AuthHandler.ProcessElement(Me, GetConnection(), el)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try

    End Sub

End Class

Friend Class WebListener
    Implements IListener

    Dim _webApp As IDisposable
    Dim _sslWebApp As IDisposable

    Private _netshServices As NetshServices = Nothing

    ''' <summary>
    ''' Empty when SSL was never attempted or the binding succeeded; otherwise the last netsh or
    ''' httpcfg output.
    ''' </summary>
    Public ReadOnly Property Status As String
        Get
            If _netshServices Is Nothing Then
                Return String.Empty
            Else
                If _netshServices.ISSSLRunSuccess Then
                    Return String.Empty
                Else
                    Return _netshServices.LastNetShResult
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each call starts a fresh registry, dropping any users kept from an earlier call.
    ''' </summary>
    Public Sub Init() Implements IListener.Init
        WebUserCollection.Init()

        StartListen()
    End Sub

    Public Sub StartListen() Implements IListener.StartListen
        Try
            ' Nothing is started unless the BrowserVersion option is on. The US setting decides
            ' the mode: a missing or empty value means plain HTTP, otherwise it is parsed with
            ' CBool, so True or a nonzero number selects HTTPS, and text CBool cannot parse throws
            ' into the catch below, starting neither server.
            If ConfigOpt.GetOption("BrowserVersion", False) Then
                Dim setObj As BELREDOR.CALTANIA.DTO.Settings = gLS.GetSettings("US")

                Dim bUseSSL As Boolean
                If setObj IsNot Nothing Then
                    If Not String.IsNullOrEmpty(setObj.Value) Then
                        bUseSSL = CBool(setObj.Value)
                    End If
                End If

                If bUseSSL Then
                    StartSSLListen()
                Else
                    StartBrowser()
                End If
            End If
        Catch ex As Exception
            AppendFile("*** Error in WebStartListen: " & ex.Message)
            If ex.InnerException IsNot Nothing Then
                AppendFile("*** Error in WebStartListen: " & ex.InnerException.ToString)
            End If
        End Try
    End Sub


    Private Sub StartBrowser()
        Try
            Dim url As String
            url = String.Format("http://*:{0}", LSConfigure.ListenWebServerPort)
            If Not String.IsNullOrEmpty(LSConfigure.ListenWebServerIP) Then
                url = String.Format("http://{0}:{1}", LSConfigure.ListenWebServerIP, LSConfigure.ListenWebServerPort)
            End If

            _webApp = WebApp.Start(Of SelfHostStartup)(url)
            Console.WriteLine("Web Server Started - {0}", url)
        Catch ex As Exception
            AppendFile("*** StartBrowser: " & ex.Message)
        End Try
    End Sub


    Private Sub StartSSLListen()
        Try
            _netshServices = New NetshServices

            If ConfigOpt.GetOption("BrowserVersion", False) Then
                Dim urlSSL As String = String.Format("https://*:{0}", LSConfigure.ListenWebServerSSLPort)
                If Not String.IsNullOrEmpty(LSConfigure.ListenWebServerIP) Then
                    urlSSL = String.Format("https://{0}:{1}", LSConfigure.ListenWebServerIP, LSConfigure.ListenWebServerSSLPort)
                End If

                _sslWebApp = WebApp.Start(Of SelfHostStartup)(urlSSL)
                Console.WriteLine("SSL Web Server Started - {0}", urlSSL)

                Dim strIP As String = "0.0.0.0"
                If Not String.IsNullOrEmpty(LSConfigure.ListenWebServerIP) Then
                    strIP = LSConfigure.ListenWebServerIP.Trim()
                End If

                _netshServices.ExecuteNetShCommand(strIP, CInt(LSConfigure.ListenWebServerSSLPort), "ST")
            End If
        Catch ex As Exception
            AppendFile("*** Error in WebStartSSLListen: " & ex.Message)
            If ex.InnerException IsNot Nothing Then
                AppendFile("*** Error in WebStartSSLListen: " & ex.InnerException.ToString)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Disposing a started app stops its listener; either or both may be Nothing.
    ''' </summary>
    Public Sub StopListen() Implements IListener.StopListen
        Try
            If _webApp IsNot Nothing Then
                _webApp.Dispose()
            End If
            If _sslWebApp IsNot Nothing Then
                _sslWebApp.Dispose()
            End If
        Catch ex As Exception
            AppendFile("WebListener-StopListen", ex)
        End Try
    End Sub
End Class

''' <summary>
''' Pipeline order matters: CORS and SignalR hubs come first, then files from the Client folder
''' beside the assembly served at the site root, and CheckUrlMiddleware last, so it only sees
''' requests the earlier stages did not answer.
''' </summary>
Public Class SelfHostStartup
    'Configure app before it runs
    Public Sub Configuration(ByVal app As Global.Owin.IAppBuilder)

        'Necessary to allow cross domains
        Dim hubConfig As HubConfiguration = New HubConfiguration
        app.UseCors(Microsoft.Owin.Cors.CorsOptions.AllowAll)
        app.MapHubs(hubConfig)

        Dim clientPath = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "Client")

        ' Static configuration.
        Dim requestPath As String = ""

        ' Serve files from client directory
        Dim options As StaticFileOptions = New StaticFileOptions With {
            .RequestPath = New PathString(requestPath),
            .FileSystem = New Microsoft.Owin.FileSystems.PhysicalFileSystem(clientPath)
        }
        app.UseStaticFiles(options)

        app.Use(Of CheckUrlMiddleware)()

    End Sub
End Class

''' <summary>
''' Terminal fallback: it never calls the next middleware.
''' </summary>
Public Class CheckUrlMiddleware
    Inherits OwinMiddleware

    Public Sub New([next] As OwinMiddleware)
        MyBase.New([next])
    End Sub


    ''' <summary>
    ''' A path containing /admin gets a 302 to /admin/index.html on the same scheme and host; one
    ''' containing /ombro, or the bare root, goes to /ombro/index.html. For example /admin/users is
    ''' redirected to /admin/index.html, while /other keeps its own URL and gets 404. URLs already
    ''' ending in /index.html get no status or body set here.
    ''' </summary>
    Public Overrides Async Function Invoke(context As IOwinContext) As System.Threading.Tasks.Task
        Dim uriValue = context.Request.Uri
        Console.WriteLine(uriValue.ToString)
        If Not uriValue.ToString.ToLower.EndsWith("/index.html") Then
            Dim url As String = uriValue.ToString
            Dim currentPage = uriValue.AbsolutePath.ToLower
            If currentPage.Contains("/admin") Then
                url = String.Format("{0}://{1}/admin/index.html", uriValue.Scheme, uriValue.Authority)
            ElseIf currentPage.Contains("/ombro") OrElse currentPage = "/" Then
                url = String.Format("{0}://{1}/ombro/index.html", uriValue.Scheme, uriValue.Authority)
            End If
            ' A rebuilt URL equal to the request means neither rule matched, so a 404 is sent
            ' instead of a redirect to the same address.
            If url = uriValue.ToString Then
                context.Response.StatusCode = 404
            Else
                context.Response.StatusCode = 302
                context.Response.Headers.Set("Location", url)
            End If
        End If
    End Function
End Class
