' Runs the application server's startup. It connects to the contact server first, and only after
' that connection reports success does it open the switching and log server connections and the
' plain, SSL and full-SSL client listeners. Each outbound connection is either a direct variant,
' chosen when its config option is empty and whose IsDirectConnection skips all retry and ping
' timers, or a non-direct variant that reports status changes to a handler here. Failed or dropped
' non-direct connections are retried by one-shot timers; the switching and log servers back off
' from 1 s to 60 s. A recurring five-minute timer pings every non-direct server. The connections
' live in globals (gCSCon, gSSCon, gLSCon, gOboCon), which StopListen clears so that a later start
' builds them anew.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Threading
Imports BELREDOR.ValvaTec
Imports BELREDOR.ValvaTec.Constants
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports BELREDOR.OMLS
Imports BELREDOR.ValvaTec.AbsFactories
Imports System.Timers
Imports BELREDOR.CALTANIA
Imports BELREDOR.Packet
Imports System.Linq
Imports BELREDOR.IOSPushNotification
Imports BELREDOR.VelneLix
Imports BELREDOR.Plugin
Imports BELREDOR.PluginService
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports System.Net.Sockets

Public Class ASListener
    Implements IListener

    ''' <summary>
    ''' One-shot 60 s retry timer for the contact server; it is Nothing whenever no retry is
    ''' pending.
    ''' </summary>
    Private _csTimer As System.Timers.Timer
    ''' <summary>
    ''' Recurring five-minute keepalive; its tick pings the contact server and also drives the
    ''' switching, log and Obo server pings.
    ''' </summary>
    Private _csNoOperationTimer As System.Timers.Timer
    ''' <summary>
    ''' Last contact server status text, set by ContactServer_StatusChange and echoed to the
    ''' console.
    ''' </summary>
    Private _CSStatus As String = String.Empty
    Private _ssTimer As System.Timers.Timer
    Private _ssNoOperationTimer As System.Timers.Timer
    Private _SSStatus As String = String.Empty
    ''' <summary>
    ''' Backoff step for switching server retries: SSTimerStart reads it to pick the delay, and
    ''' SUCCESS resets it to 0.
    ''' </summary>
    Private _ssTimerCount As Int16 = 0
    Private _lsTimer As System.Timers.Timer
    Private _lsNoOperationTimer As System.Timers.Timer
    Private _LSStatus As String = String.Empty
    ''' <summary>
    ''' Backoff step for log server retries, kept apart from the switching server's so the two back
    ''' off independently.
    ''' </summary>
    Private _lsTimerCount As Int16 = 0

    Private _listener As Listener
    Private _sslListener As Listener
    Private _fullSSLListener As Listener
    ''' <summary>
    ''' Becomes "Running" once the SSL listener starts, or "Error:" plus the message when the plain
    ''' or SSL listener fails to start.
    ''' </summary>
    Public LStatus As String = String.Empty

    ''' <summary>
    ''' Collections and factories are initialized before any connection is opened. After that, the
    ''' contact server's status handler drives the rest of startup. An exception logs and skips the
    ''' remaining steps.
    ''' </summary>
    Public Sub Init() Implements IListener.Init
        Try
            UnauthUserCollection.Init()
            MUCCollection.Init()

            HandlerFactory.Init()
            ServiceDiscoItems.Init()
            ServiceDiscoInfoElements.Init()

            RemoteASCollection.Init()
            ' ConnectToContactServer catches its own errors, so the Obo connection is still
            ' attempted when the contact server fails.
            ConnectToContactServer()
            OboActions.ConnectToOboServer()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try

    End Sub

    ''' <summary>
    ''' An empty ContactServer option selects the direct connection; any other value selects
    ''' CSConnection. The handler is attached before Connect so status changes raised during Connect
    ''' are received. If construction or Connect throws, the 60 s retry is armed. When gCSCon is
    ''' still Nothing, that retry rebuilds the connection.
    ''' </summary>
    Public Sub ConnectToContactServer()
        Try
            If String.IsNullOrEmpty(ConfigOpt.GetOption("ContactServer", "")) Then
                gCSCon = New DirectCSConnection()
            Else
                gCSCon = New CSConnection()
            End If
            AddHandler gCSCon.ContactServer_StatusChange, AddressOf ContactServer_StatusChange
            gCSCon.Connect()
        Catch ex As Exception
            Func.AppendFile("ConnectToContactServer", ex)
            CSTimerStart()
        End Try
    End Sub

    Private Sub ContactServer_StatusChange(ByVal s As ConnectionStatus, ByVal details As String)

        Try
            ' Normalizing to an empty string means AUTHENTICATION_FAILED stores "" rather than
            ' Nothing in _CSStatus.
            If String.IsNullOrEmpty(details) Then
                details = String.Empty
            End If

            Select Case s
                Case ConnectionStatus.CONNECTING
                    _CSStatus = "Connecting"
                Case ConnectionStatus.CONNECTED
                    _CSStatus = "Validating"
                ' SUCCESS starts everything else. ConnectToSwithcingServer and ConnectToLogServer
                ' return early when their connection exists, and each Start*Listen returns early
                ' when its listener is running, so a repeated SUCCESS after reconnecting does not
                ' open those twice.
                Case ConnectionStatus.SUCCESS
                    _CSStatus = "Connected"
                    CSTimerStop()
                    ConnectToSwithcingServer()
                    ConnectToLogServer()
                    ' The plain listener starts only when NonSSL parses as True. Text that CBool
                    ' cannot parse throws, and the outer Catch logs it, skipping the SSL listeners
                    ' and every later step.
                    If CBool(ConfigOpt.GetOption("NonSSL", "False")) = True Then
                        StartListen()
                    End If

                    StartSSLListen()
                    StartFullSSLListen()
                    ASActions.MobileUserDefaultLogin()
                    LicenseKeyValidationInterval.SendExpireNotification()
                    ' The update server's answer (a web request, up to its 100 s timeout) is not waited for: the server's
                    ' start goes on to its other listeners, the Web API among them.
                    Threading.ThreadPool.QueueUserWorkItem(Sub() NewVersionNotification.CheckVersions())
                    ' Registers SendMissingWorkflowNotifications under a fixed key with an
                    ' interval argument of 60.
                    ToDoIntervalTask.Add("SENDMISSINGWORKFLOWNOTIFICATIONS", AddressOf ToDoPlugin.SendMissingWorkflowNotifications, 60)

                Case ConnectionStatus.AUTHENTICATION_FAILED
                    _CSStatus = details
                ' A failed connect arms the 60 s retry and removes the link servers from
                ' RemoteASCollection.
                Case ConnectionStatus.CONNECTION_FAILED
                    _CSStatus = "Err: Unable to Connect"
                    Func.AppendFile("CS Connection Failed: " & details)
                    CSTimerStart()
                    RemoteASCollection.RemoveLinkservers()
                ' A disconnect does not arm the retry timer here; it restarts the whole listener
                ' set through ResetAllListeners.
                Case ConnectionStatus.DISCONNECTED
                    _CSStatus = "Disconnected"
                    Func.AppendFile("CS Connection Disconnected: " & details)
                    ResetAllListeners()
            End Select

            Console.WriteLine("Contact Server Status:" & _CSStatus)
        Catch ex As Exception
            Func.AppendFile("ContactServer_StatusChange: " & ex.Message)

            If ex.StackTrace IsNot Nothing Then
                Func.AppendFile(ex.StackTrace.ToString())
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Direct connections never retry. Any pending timer is dropped first so only one retry is
    ''' outstanding. With AutoReset False the timer fires once, and CSTimerElapsed then discards it.
    ''' Errors are swallowed.
    ''' </summary>
    Private Sub CSTimerStart()
        Try
            If gCSCon IsNot Nothing AndAlso gCSCon.IsDirectConnection Then Return
            CSTimerStop()

            _csTimer = New System.Timers.Timer

            _csTimer.Enabled = True
            _csTimer.AutoReset = False
            _csTimer.Interval = 60000
            AddHandler _csTimer.Elapsed, AddressOf CSTimerElapsed
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when no retry is pending; otherwise stops the timer and releases it.
    ''' </summary>
    Private Sub CSTimerStop()
        Try
            If Not _csTimer Is Nothing Then
                _csTimer.Stop()
                _csTimer.Enabled = False
                _csTimer = Nothing
            End If
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread when the one-shot timer fires. The timer is discarded first, so
    ''' a failing Connect can arm a fresh one through CONNECTION_FAILED.
    ''' </summary>
    Private Sub CSTimerElapsed()
        Try
            CSTimerStop()
            If Not gCSCon Is Nothing Then
                gCSCon.Connect()
            Else
                ' gCSCon is Nothing when building it failed, so a fresh connection and handler are built.
                ConnectToContactServer()
            End If
        Catch ex As Exception
            Func.AppendFile("CSTimerElapsed: " & ex.Message)
        End Try

    End Sub

    Private Sub CSStopNoOperationTimer()
        Try
            If Not _csNoOperationTimer Is Nothing Then
                _csNoOperationTimer.Stop()
                _csNoOperationTimer.Enabled = False
                _csNoOperationTimer = Nothing
                Console.WriteLine("CS No Operation Stopped: " & Now())
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Called on each SSL listener start; the old keepalive is stopped first so only one runs. No
    ''' timer is created when all three connections are direct and there is no Obo connection, since
    ''' nothing needs pinging. If any of the three globals is Nothing, the check throws and the
    ''' Catch leaves no timer. 300000 ms is five minutes.
    ''' </summary>
    Public Sub CSNoOperationTimerStart()
        Try
            CSStopNoOperationTimer()
            If gCSCon.IsDirectConnection AndAlso gSSCon.IsDirectConnection AndAlso gLSCon.IsDirectConnection AndAlso gOboCon Is Nothing Then Return
            _csNoOperationTimer = New System.Timers.Timer

            _csNoOperationTimer.Enabled = True
            _csNoOperationTimer.AutoReset = True
            _csNoOperationTimer.Interval = 300000
            Console.WriteLine("CS No Operation Start: " & Now())
            AddHandler _csNoOperationTimer.Elapsed, AddressOf CSNoOperationTimerElapsed
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The contact server is pinged only while gCSCONNECTED is set and the link is non-direct. The
    ''' switching and log server pings run by calling their own tick handlers, so this single timer
    ''' keeps every link alive. AutoReset keeps it firing after a swallowed error.
    ''' </summary>
    Private Sub CSNoOperationTimerElapsed()
        Try
            If gCSCONNECTED AndAlso Not gCSCon.IsDirectConnection Then
                gCSCon.SendToCS(MESSAGE_TYPE.ALERT, CAD.PING_MAIN)
            End If

            If (gSSCon.IsDirectConnection) Then
            Else
                SSNoOperationTimerElapsed()
            End If

            If (gLSCon.IsDirectConnection) Then
            Else
                LSNoOperationTimerElapsed()
            End If
            If gOboCon IsNot Nothing Then
                gOboCon.SendPingMessage()
            End If
        Catch

        End Try
    End Sub

#Region "AppServer"

    ''' <summary>
    ''' Plain (non-TLS) listener on all IPv6 addresses, port 14120, with no reset callback and no
    ''' certificate; returns early if already running.
    ''' </summary>
    Private Sub StartListen() Implements IListener.StartListen
        Try
            If _listener IsNot Nothing Then
                Return
            End If
            _listener = New XmppListener
            _listener.StartListen(New System.Net.IPEndPoint(System.Net.IPAddress.IPv6Any, 14120), AddressOf ASActions.ProcessAnonymousData, Nothing, False, False, Nothing, SslProtocols.Default, Nothing, False)
        Catch ex As Exception
            LStatus = "Error:" & ex.Message
            Console.WriteLine("AS Error:" & ex.Message)
            ' A failure here stops only this plain listener.
            Try
                ' _listener is Nothing when the constructor itself threw; the inner Catch absorbs
                ' the resulting exception.
                _listener.EndListen()
            Catch
            End Try
            _listener = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Full shutdown in this order: plain listener, logged-in users disposed and marked offline,
    ''' both SSL listeners, all retry timers, then each connection. Each status handler is removed
    ''' before CloseConnection so that closing cannot trigger a reconnect or a ResetAllListeners.
    ''' The globals are set to Nothing because the ConnectTo methods return early while they are
    ''' set.
    ''' </summary>
    Public Sub StopListen() Implements IListener.StopListen
        Try
            If _listener IsNot Nothing Then
                _listener.EndListen()
                _listener = Nothing
            End If
            If TRACE_LOG Then
                Func.AppendFile("ASListener-StopListen")

            End If

            LSUserCollection.Dispose()

            MainListener.UpdateUserToOffline()

            StopSSLListen()
            StopFullSSLListen()
            CSTimerStop()
            StopSSTimer()
            StopLSTimer()

            If Not gCSCon Is Nothing Then
                RemoveHandler gCSCon.ContactServer_StatusChange, AddressOf ContactServer_StatusChange
                gCSCon.CloseConnection()
                CSStopNoOperationTimer()
                gCSCon = Nothing
            End If

            If Not gSSCon Is Nothing Then
                RemoveHandler gSSCon.SwithcingServer_StatusChange, AddressOf SwitchingServer_StatusChange
                gSSCon.CloseConnection()
                SSStopNoOperationTimer()
                gSSCon = Nothing
            End If

            If Not gLSCon Is Nothing Then
                RemoveHandler gLSCon.LogServer_StatusChange, AddressOf LogServer_StatusChange
                gLSCon.CloseConnection()
                LSStopNoOperationTimer()
                gLSCon = Nothing
            End If
        Catch ex As Exception
            Func.AppendFile("ASListener-StopListen", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs only when gSSL is set. Listens on all IPv4 addresses at
    ''' LSConfigure.ListenApplicationServerPort and passes ResetAllListeners as a callback. Success
    ''' marks LStatus Running and starts the keepalive. Failure records the error and clears the
    ''' partial listener so a later call can retry.
    ''' </summary>
    Private Sub StartSSLListen()
        Try
            If Not gSSL Then
                Exit Sub
            End If

            If _sslListener IsNot Nothing Then
                Return
            End If
            ' The allowed TLS versions come from GetTLSProtocols; the full-SSL listener uses the
            ' same set.
            Dim FullSSLProtocols As SslProtocols = GetTLSProtocols()
            _sslListener = New XmppListener
            _sslListener.StartListen(New System.Net.IPEndPoint(System.Net.IPAddress.Any, LSConfigure.ListenApplicationServerPort), AddressOf ASActions.ProcessAnonymousData, Nothing, False, True, AddressOf ResetAllListeners, FullSSLProtocols, Nothing, False)
            LStatus = "Running"
            CSNoOperationTimerStart()
        Catch ex As Exception
            LStatus = "Error:" & ex.Message
            Console.WriteLine("AS SSL Error:" & ex.Message)
            StopSSLListen()
        End Try
    End Sub

    Public Sub StopSSLListen()
        Try
            If _sslListener Is Nothing Then
                Exit Sub
            End If
            _sslListener.EndListen()
            _sslListener = Nothing

        Catch ex As Exception
            Func.AppendFile("StopSSLListen", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Restarts the listener set through MainListener, ending it before starting it again. Reached
    ''' on a contact server disconnect and through the callback given to the SSL listener. Errors
    ''' are only logged.
    ''' </summary>
    Public Sub ResetAllListeners()
        Try
            Func.AppendFile("ResetAllListeners")
            MainListener.EndListen()
            MainListener.Start()
        Catch ex As Exception
            Func.AppendFile("ResetAllListeners", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same gSSL and already-running guards as the SSL listener. The server certificate is loaded
    ''' from gCertificateName with its password on each start. A missing file or a wrong password
    ''' throws before the listener exists. Unlike the SSL path, a failure leaves LStatus unchanged.
    ''' </summary>
    Private Sub StartFullSSLListen()
        Try
            If Not gSSL Then
                Exit Sub
            End If

            If Not _fullSSLListener Is Nothing Then
                Return
            End If
            Dim FullSSLProtocols As SslProtocols = GetTLSProtocols()
            Dim serverCertificate As X509Certificate2 = New X509Certificate2(gCertificateName, gCertificatePassw)
            _fullSSLListener = New XmppListener
            _fullSSLListener.StartListen(New System.Net.IPEndPoint(System.Net.IPAddress.Any, LSConfigure.ListenFullSSLApplicationServerPort), AddressOf ASActions.ProcessAnonymousData, Nothing, False, True, Nothing, FullSSLProtocols, serverCertificate, True)
        Catch ex As Exception
            Console.WriteLine("AS Full SSL Error:" & ex.Message)
            StopFullSSLListen()
        End Try
    End Sub

    Public Sub StopFullSSLListen()
        Try
            If _fullSSLListener Is Nothing Then
                Exit Sub
            End If
            _fullSSLListener.EndListen()
            _fullSSLListener = Nothing

        Catch ex As Exception
            Func.AppendFile("StopFullSSLListen", ex)
        End Try

    End Sub

#End Region

#Region "Switching Server"

    ''' <summary>
    ''' Returns when a switching server connection already exists. An empty SwitchingServer option
    ''' selects the direct connection. A throw from construction or Connect starts the backoff
    ''' retry.
    ''' </summary>
    Public Sub ConnectToSwithcingServer()
        Try
            If Not gSSCon Is Nothing Then Return
            If String.IsNullOrEmpty(ConfigOpt.GetOption("SwitchingServer", "")) Then
                gSSCon = New DirectSSConnection()
            Else
                gSSCon = New SSConnection()
            End If
            AddHandler gSSCon.SwithcingServer_StatusChange, AddressOf SwitchingServer_StatusChange
            gSSCon.Connect()
        Catch ex As Exception
            Func.AppendFile("ConnectToSwithcingServer", ex)
            SSTimerStart()
        End Try

    End Sub

    ''' <summary>
    ''' Any keepalive is stopped on every status change. SUCCESS resets the backoff and stops the
    ''' retry timer. DISCONNECTED arms a retry only when the status has no "Err" (InStr returns 0
    ''' when the text is absent). Example: CONNECTION_FAILED stores "Err: Unable to Connect" and
    ''' arms a timer, so a DISCONNECTED that follows leaves the status and arms nothing more.
    ''' Details from AUTHENTICATION_FAILED that contain "Err" also suppress the retry.
    ''' </summary>
    Private Sub SwitchingServer_StatusChange(ByVal s As ConnectionStatus, ByVal details As String)
        Try
            SSStopNoOperationTimer()
            Select Case s
                Case ConnectionStatus.CONNECTING
                    _SSStatus = "Connecting"
                Case ConnectionStatus.CONNECTED
                    _SSStatus = "Validating"
                Case ConnectionStatus.SUCCESS
                    _ssTimerCount = 0
                    _SSStatus = "Connected"
                    If Not _ssTimer Is Nothing Then
                        _ssTimer.Stop()
                        _ssTimer.Enabled = False
                    End If
                Case ConnectionStatus.AUTHENTICATION_FAILED
                    _SSStatus = details
                Case ConnectionStatus.CONNECTION_FAILED
                    _SSStatus = "Err: Unable to Connect"
                    SSTimerStart()
                Case ConnectionStatus.DISCONNECTED
                    If InStr(_SSStatus, "Err") = 0 Then
                        _SSStatus = "Disconnected"
                        SSTimerStart()
                    End If

            End Select

            Console.WriteLine("********* Switching Server Status:" & _SSStatus)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Picks the delay from the current step, then advances it. Trace from 0: steps 0-10 wait 1 s
    ''' (eleven tries), steps 11-15 wait 5 s, steps 16-20 wait 15 s, and every later try waits 60 s.
    ''' </summary>
    Private Sub SSTimerStart()
        Try
            If gSSCon IsNot Nothing AndAlso gSSCon.IsDirectConnection Then Return
            StopSSTimer()

            Dim intTimeout As Long

            Select Case _ssTimerCount
                Case 0 To 10
                    intTimeout = 1000
                Case 11 To 15
                    intTimeout = 5000
                Case 16 To 20
                    intTimeout = 15000
                Case Else
                    intTimeout = 60000
                    ' The step is clamped to 21 and then incremented to 22, so each later call
                    ' lands in Case Else again and the Int16 never overflows.
                    _ssTimerCount = 21
            End Select
            _ssTimerCount += 1
            _ssTimer = New Timers.Timer

            _ssTimer.Enabled = True
            _ssTimer.AutoReset = False
            _ssTimer.Interval = intTimeout
            AddHandler _ssTimer.Elapsed, AddressOf SSTimerElapsed
            Console.WriteLine(String.Format("********* {0} SS Timer Enabled!", Now()))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub StopSSTimer()
        Try
            If Not _ssTimer Is Nothing Then
                _ssTimer.Stop()
                _ssTimer.Enabled = False
                _ssTimer = Nothing
            End If
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An authenticated connection needs nothing. Otherwise the same object is disposed, closed and
    ''' reconnected, and its status handler stays attached. With no connection object at all, a new
    ''' one is built.
    ''' </summary>
    Private Sub SSTimerElapsed()
        Try
            StopSSTimer()
            If Not gSSCon Is Nothing Then
                If (Not gSSCon.GetConnection() Is Nothing) AndAlso gSSCon.GetConnection.Authenticated Then Return
                gSSCon.Dispose()
                gSSCon.CloseConnection()
                gSSCon.Connect()
            Else
                ConnectToSwithcingServer()
            End If


        Catch ex As Exception
            AppendLog("*** Error in SSTimerElapsed", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets both backoffs so later retries start at 1 s again, then runs both retry ticks
    ''' immediately instead of waiting for a timer.
    ''' </summary>
    Public Sub ReStartConnections()
        Try
            _ssTimerCount = 0
            _lsTimerCount = 0
            SSTimerElapsed()
            LSTimerElapsed()
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Private Sub SSStopNoOperationTimer()
        Try
            If Not _ssNoOperationTimer Is Nothing Then
                _ssNoOperationTimer.Stop()
                _ssNoOperationTimer.Enabled = False
                Console.WriteLine("SS No Operation Stopped: " & Now())
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Five-minute keepalive dedicated to the switching server; direct connections skip it, and an
    ''' older timer is stopped first.
    ''' </summary>
    Private Sub SSNoOperationTimerStart()
        Try
            If gSSCon.IsDirectConnection Then Return
            SSStopNoOperationTimer()
            _ssNoOperationTimer = New Timers.Timer
            _ssNoOperationTimer.Enabled = True
            _ssNoOperationTimer.AutoReset = True
            _ssNoOperationTimer.Interval = 300000

            Console.WriteLine("SS No Operation Start: " & Now())
            AddHandler _ssNoOperationTimer.Elapsed, AddressOf SSNoOperationTimerElapsed
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sends an ALERT PING_MAIN to the switching server. Also called on each contact server
    ''' keepalive tick; errors are swallowed.
    ''' </summary>
    Private Sub SSNoOperationTimerElapsed()
        Try
            If gSSCon.IsDirectConnection Then Return
            gSSCon.SendToSS(MESSAGE_TYPE.ALERT, CAD.PING_MAIN)
        Catch
        End Try
    End Sub

#End Region

#Region "Log Server"

    ''' <summary>
    ''' Mirrors ConnectToSwithcingServer for the log server: it returns early when the connection
    ''' exists, the empty LogServer option selects the direct connection, and a throw starts the
    ''' backoff retry.
    ''' </summary>
    Public Sub ConnectToLogServer()
        Try
            If Not gLSCon Is Nothing Then Return
            Console.WriteLine(String.Format("********* {0} LS Connect from ConnectToLogServer", Now()))

            If String.IsNullOrEmpty(ConfigOpt.GetOption("LogServer", "")) Then
                gLSCon = New DirectLSConnection()
            Else
                gLSCon = New LSConnection()
            End If
            AddHandler gLSCon.LogServer_StatusChange, AddressOf LogServer_StatusChange
            gLSCon.Connect()
        Catch ex As Exception
            Func.AppendFile("ConnectToLogServer", ex)
            LSTimerStart()
        End Try

    End Sub

    ''' <summary>
    ''' Same state rules as the switching server handler: every change stops the keepalive, SUCCESS
    ''' resets the backoff, and DISCONNECTED retries only when the status has no "Err".
    ''' </summary>
    Private Sub LogServer_StatusChange(ByVal s As ConnectionStatus, ByVal details As String)
        Try

            LSStopNoOperationTimer()

            Select Case s
                Case ConnectionStatus.CONNECTING
                    _LSStatus = "Connecting"
                Case ConnectionStatus.CONNECTED
                    _LSStatus = "Validating"
                Case ConnectionStatus.SUCCESS
                    _lsTimerCount = 0
                    _LSStatus = "Connected"
                    StopLSTimer()
                Case ConnectionStatus.AUTHENTICATION_FAILED
                    _LSStatus = details
                Case ConnectionStatus.CONNECTION_FAILED
                    _LSStatus = "Err: Unable to Connect"
                    LSTimerStart()
                Case ConnectionStatus.DISCONNECTED
                    If InStr(_LSStatus, "Err") = 0 Then
                        _LSStatus = "Disconnected"
                        LSTimerStart()
                    End If
            End Select
            Console.WriteLine("********* Log Server Status:" & _LSStatus)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same 1 s, 5 s, 15 s, 60 s backoff as the switching server, with the step clamped the same
    ''' way.
    ''' </summary>
    Private Sub LSTimerStart()
        Try
            If gLSCon IsNot Nothing AndAlso gLSCon.IsDirectConnection Then Return
            StopLSTimer()
            Dim intTimeout As Long
            Select Case _lsTimerCount
                Case 0 To 10
                    intTimeout = 1000
                Case 11 To 15
                    intTimeout = 5000
                Case 16 To 20
                    intTimeout = 15000
                Case Else
                    intTimeout = 60000
                    _lsTimerCount = 21
            End Select
            _lsTimerCount += 1

            _lsTimer = New Timers.Timer

            _lsTimer.Enabled = True
            _lsTimer.AutoReset = False
            _lsTimer.Interval = intTimeout
            AddHandler _lsTimer.Elapsed, AddressOf LSTimerElapsed
            Console.WriteLine(String.Format("********* {0} LS Timer Enabled!", Now()))
        Catch ex As Exception

        End Try

    End Sub

    Private Sub StopLSTimer()
        Try
            If Not _lsTimer Is Nothing Then
                _lsTimer.Stop()
                _lsTimer.Enabled = False
                _lsTimer = Nothing
            End If
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves an authenticated connection alone. Otherwise it disposes, closes and reconnects the
    ''' same object, or builds a new one when gLSCon is Nothing.
    ''' </summary>
    Private Sub LSTimerElapsed()
        Try
            StopLSTimer()
            If Not gLSCon Is Nothing Then
                If (Not gLSCon.GetConnection() Is Nothing) AndAlso gLSCon.GetConnection.Authenticated Then Return
                gLSCon.Dispose()
                gLSCon.CloseConnection()
                gLSCon.Connect()
            Else
                ConnectToLogServer()
            End If

        Catch ex As Exception
            AppendLog("*** Error in LSTimerElapsed", ex)
        End Try

    End Sub

    Private Sub LSStopNoOperationTimer()
        Try
            If Not _lsNoOperationTimer Is Nothing Then
                _lsNoOperationTimer.Stop()
                _lsNoOperationTimer.Enabled = False
                _lsNoOperationTimer = Nothing
                Console.WriteLine("LS No Operation Stopped: " & Now())
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Five-minute keepalive dedicated to the log server; direct connections skip it.
    ''' </summary>
    Private Sub LSNoOperationTimerStart()
        Try
            If gLSCon.IsDirectConnection Then Return
            LSStopNoOperationTimer()
            _lsNoOperationTimer = New Timers.Timer

            _lsNoOperationTimer.Enabled = True
            _lsNoOperationTimer.AutoReset = True
            _lsNoOperationTimer.Interval = 300000

            Console.WriteLine("LS No Operation Start: " & Now())
            AddHandler _lsNoOperationTimer.Elapsed, AddressOf LSNoOperationTimerElapsed
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sends an ALERT PING_MAIN to the log server. Also driven by the contact server keepalive
    ''' tick; errors are swallowed.
    ''' </summary>
    Private Sub LSNoOperationTimerElapsed()
        Try
            If gLSCon.IsDirectConnection Then Return
            gLSCon.SendToLS(MESSAGE_TYPE.ALERT, CAD.PING_MAIN)
        Catch
        End Try
    End Sub

#End Region

End Class
