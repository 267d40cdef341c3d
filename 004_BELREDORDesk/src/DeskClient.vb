' Keeps the desk client's one connection to the ticket server and turns the server's JSON messages
' into changes to shared ticket state. Connect picks a host from the semicolon-separated ServerIP
' list, builds a new WinClientSocket and JsonParser, and wires up their events. ServerConnected
' then either validates an app token or calls AuthUser. OnMessageReceived runs the login handshake
' until Authenticated is set, then sends each message to a parser by its type; those parsers
' update TicketCollections, the status counters and the chat-ticket list, and decide whether to
' raise a notification. Connect and Signout both go through CloseConnection, which resets flags,
' collections and background tasks and detaches the socket. Many handlers write through
' ModCommon.DCLIENT rather than Me, so their effects land on whichever instance is stored there.
Imports System.Data
Imports System.Net.Sockets
Public Class DeskClient
#Region "Variables"
    ''' <summary>
    ''' Replaced on every Connect and set to Nothing by CloseConnection. While it is Nothing, Send
    ''' drops outgoing data.
    ''' </summary>
    Private _socket As WinClientSocket
    Public Username As String
    Public Password As String
    Public DisplayName As String
    Public UserID As String
    ''' <summary>
    ''' Starts empty rather than Nothing, so IsContactUser can call Equals before AUTH_SUCCESS sets
    ''' the role.
    ''' </summary>
    Public Role As String = String.Empty
    Public EntityName As String
    Public ProfilePath As String
    Public Signature As String
    Public IsSignature As Boolean
    Public IsImproveReplyForEmail As Boolean
    ''' <summary>
    ''' May hold several entries separated by ";", each either "host" or "host:port". Connect dials
    ''' the entry at _currentIPIndex.
    ''' </summary>
    Public ServerIP As String = "tickets.example"
    ''' <summary>
    ''' Holds the host most recently dialled by Connect. ServerConnected shows it in the "Connected
    ''' to" status text.
    ''' </summary>
    Public CurrentServerIP As String = ServerIP
    ''' <summary>
    ''' Used when a ServerIP entry has no port, or when its port does not parse to a non-zero
    ''' integer.
    ''' </summary>
    Public ServerPort As Integer = 8089
    Public AccessToken As String
    ''' <summary>
    ''' Comes from the registry (TOKEN, or CONTACT_TOKEN as a fallback) or from the server's
    ''' AUTH_SUCCESS and CRTCON replies. AuthUser sends it when no username and password are set.
    ''' </summary>
    Public Token As String
    Public IsAuthenticationFailed As Boolean = False
    Public IsManualLogin As Boolean
    Public Authenticated As Boolean = False
    Public IsGotOperators As Boolean = False
    Public IsGotDepartments As Boolean = False
    Public IsGotProducts As Boolean = False
    Public IsGotCannedResponse As Boolean = False
    Public IsRequestedTicket As Boolean = False
    Public IsGotOL As Boolean = False
    Public IsSignout As Boolean
    Public IsNotAvailable As Boolean
    Public IsAppearOfflineAlways As Boolean
    Public ConnectionStatus As ConnectionState
    Public IsGotTicketList As Boolean
    Public IsGotTicketGount As Boolean
    ''' <summary>
    ''' The *TotalCount fields are adjusted one at a time by ChangeTotalCount. ClearTotalCounts
    ''' zeroes them.
    ''' </summary>
    Public OpenTotalCount As Integer
    Public ProgressTotalCount As Integer
    Public PendingTotalCount As Integer
    Public MentionsTotalCount As Integer
    Public ClosedTotalCount As Integer
    Public SpamTotalCount As Integer
    Public TrashTotalCount As Integer
    Public OpenPageCount As Integer
    Public MentionsPageCount As Integer
    Public ClosedPageCount As Integer
    Public SpamPageCount As Integer
    Public TrashPageCount As Integer
    Public SearchPageCount As Integer = 0
    Public MergeTicketPageCount As Integer
    Public TicketHistoryPageCount As Integer

    Public Event ServerStatusChange(ByVal sender As DeskClient,
                                              ByVal socket As WinClientSocket,
                                              ByVal s As ConnectionState, ByVal details As String)
    Public Event MessageReceived(response As Object)
    Public Event ClientSignout()
    Public Event ClientSigin()
    Public Event ShowList()
    Public Event VisitorOnline(ticketID As String)
    Public Event NewMessageNotification(ticketID As String, val As Boolean)
    Public Event AddFileToMessage(ByVal ticketID As String, ByVal messageID As String, ByVal response As Object)
    ''' <summary>
    ''' Recreated by Connect for each connection. Its PMessage event passes every parsed message to
    ''' OnMessageReceived.
    ''' </summary>
    Private _jParser As JsonParser
    ''' <summary>
    ''' Set by InitTicketNotification on AUTH_SUCCESS. NotificationTicket calls its IsValid to
    ''' decide whether a ticket event should alert the user.
    ''' </summary>
    Public TicketNotification As ITicketNotification
    Public ReadOnly Property IsContactUser As Boolean
        Get
            ' This is an exact, case-sensitive match, so only "C" counts as a contact role.
            Return Role.Equals("C")
        End Get
    End Property
    ''' <summary>
    ''' Holds ticket ids currently marked online. ParseOperatorLogin rebuilds it and
    ''' ParseVisitorDetails edits it. AddChatTicket keeps it free of duplicates.
    ''' </summary>
    Private _chatTickets As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Shared, so NotificationTicket runs one call at a time across every DeskClient instance, not
    ''' just within this one.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()

    ''' <summary>
    ''' Index of the ServerIP entry that last connected, or -1 when none has. Once set, Connect
    ''' dials it in preference to _currentIPIndex.
    ''' </summary>
    Private _successIPIndex As Short = -1
    ''' <summary>
    ''' Index of the next ServerIP entry to dial. OnServerErrorConnecttion advances it after each
    ''' failed attempt.
    ''' </summary>
    Private _currentIPIndex As Short
    Public ReadOnly Property SuccessIPIndex() As Short
        Get
            Return _successIPIndex
        End Get
    End Property
    Public ReadOnly Property CurrentIPIndex() As Short
        Get
            Return _currentIPIndex
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Forgets the remembered working host and restarts from the first entry. Connect calls this
    ''' when the index has run past the end of the list.
    ''' </summary>
    Public Sub RestSuccessIpIndex()
        Try
            _successIPIndex = -1
            _currentIPIndex = 0

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub TokenResetAndConnect()
        Try
            ' Reloads the saved login token before reconnecting. The operator TOKEN takes
            ' priority.
            Dim token As String = DeskActions.GetFromRegistry(RegistryKeyword.TOKEN, String.Empty)

            ' CONTACT_TOKEN is read only when internal ticketing is enabled and no operator token
            ' is saved.
            If ModCommon.IS_ENABLED_INTERNAL_TICKETING_SYSTEM AndAlso String.IsNullOrEmpty(token) Then
                token = DeskActions.GetFromRegistry(RegistryKeyword.CONTACT_TOKEN, String.Empty)
            End If

            Me.Token = token
            Connect()

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Make the TCP connection to the server and actually engage the anonymous handshake
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Connect()
        Try

            ' For example, "a;b:9000" gives two entries: "a" and "b:9000".
            Dim ips = ServerIP.Split(";")
            If ips.Length > 1 Then
                ' Once any host has connected, its index replaces the index advanced by errors, so
                ' retries stay on that host. Example with two entries and no success yet: after
                ' two failures the index is 2, which is past the end, so it is reset to 0.
                If _successIPIndex <> -1 Then
                    _currentIPIndex = _successIPIndex

                End If
                If _currentIPIndex >= ips.Length Then
                    RestSuccessIpIndex()
                End If
            Else
                ' With only one entry there is nothing to rotate, so any index left over from
                ' earlier errors is ignored.
                _currentIPIndex = 0
            End If

            ' "b:9000" gives host "b" and port 9000. "b" alone, or "b:x", leaves destinationPort
            ' at 0, so ServerPort is used instead.
            Dim ipPort = ips(_currentIPIndex).Trim.Split(":")

            Dim destinationIP As String = ipPort(0)
            Dim destinationPort As Integer
            If ipPort.Length > 1 Then
                Integer.TryParse(ipPort(1), destinationPort)
            End If
            If destinationPort = 0 Then
                destinationPort = ServerPort
            End If
            ' The previous socket must be closed and unhooked first; otherwise its late events
            ' would still reach these handlers. This call also clears every ticket, operator and
            ' department collection.
            CloseConnection()

            _socket = New WinClientSocket
            ' Each connection gets a new session id.
            _socket.SessionId = BELREDOR.Common.Func.GetUniqueAlphaNumericID()

            AddHandler _socket.Connected, AddressOf ServerConnected
            AddHandler _socket.Received_Anonymous, AddressOf OnReceived_Anonymous
            AddHandler _socket.Received, AddressOf OnReceived
            AddHandler _socket.ErrorConnection, AddressOf OnServerErrorConnecttion
            AddHandler _socket.Disconnected, AddressOf OnServerDisconnected
            ' Disposing the old parser keeps text left over from the previous connection out of
            ' the new one.
            If _jParser IsNot Nothing Then _jParser.Dispose()
            _jParser = New JsonParser()
            AddHandler _jParser.PMessage, AddressOf OnMessageReceived
            ' Only the Connecting state is set here. The result arrives later through the
            ' Connected or ErrorConnection event.
            ConnectionStatus = ConnectionState.Connecting
            RaiseEvent ServerStatusChange(Me, _socket, ConnectionState.Connecting,
                                      String.Format(ModCommon.ChangeLanguageForText(("Connecting to")) + " {0}...", destinationIP))
            CurrentServerIP = destinationIP
            _socket.Connect(destinationIP, destinationPort)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Closes all networking and events, general tidy
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Signout()
        Try
            ' Tabs are closed before the connection and collections are torn down.
            DeskActions.CloseAllTabs()
            CloseConnection()
            ' This must come after CloseConnection, because CloseConnection resets IsSignout to
            ' False.
            IsSignout = True
            ' Wipes the credentials and the saved TOKEN, so a later TokenResetAndConnect will not
            ' log in again with the old operator token.
            ClearAllValues()
            ' Role is not cleared by ClearAllValues, so this test still uses the role from the
            ' session that just ended.
            If Not ModCommon.DCLIENT.IsContactUser Then
                RaiseEvent ClientSignout()
            End If
            ' Refreshes the alert icon now that the ticket collection has been emptied.
            CheckNewTicketNotification()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Sub
    Public Sub RaiseClientSignin()
        Try
            RaiseEvent ClientSigin()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub RaiseShowList()
        Try
            RaiseEvent ShowList()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the password, both tokens and the identity fields. Username, Role and the saved
    ''' CONTACT_TOKEN are left as they are. Because Password is cleared, AuthUser will not retry a
    ''' username login until a new password is set.
    ''' </summary>
    Private Sub ClearAllValues()
        Try
            AccessToken = String.Empty
            Token = String.Empty
            DisplayName = String.Empty
            UserID = String.Empty
            Password = String.Empty

            IsManualLogin = False
            ClearSelectedTab()
            ModCommon.SEARCH_FIELD = False

            DeskActions.SaveToRegistry(RegistryKeyword.TOKEN, String.Empty)
            ClearPrivateValues()

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub ClearSelectedTab()
        Try
            ' Resets the view to the "O" tab with a count of zero. This runs at sign-out and again
            ' on every AUTH_SUCCESS.
            ModCommon.CURRENT_SELECTED_TAB = "O"
            ModCommon.CURRENT_SELECTED_TAB_COUNT = 0
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
  
    Public Sub ClearPrivateValues()
        Try
            ' Only IsNotAvailable is reset here. The connection flags are handled by
            ' CloseConnection.
            IsNotAvailable = False

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub CloseConnection()
        Try
            ' Every login and data-loaded flag is reset, so the next connection must authenticate
            ' and fetch operators, departments and tickets again.
            Authenticated = False
            IsAuthenticationFailed = False
            IsSignout = False
            IsGotTicketList = False
            IsGotOperators = False
            IsGotTicketGount = False
         
            IsRequestedTicket = False
            IsGotCannedResponse = False
            IsGotDepartments = False
            IsGotProducts = False
            IsGotOL = False

            Signature = String.Empty
            IsSignature = False
            ConnectionStatus = ConnectionState.Closed
            ' Cached tickets, counts and lookup lists are dropped. The chat-ticket list and the IP
            ' indexes are kept.
            ClearTotalCounts()
            TicketCollections.ClearTickets()
            ModCommon.CURRENT_SELECTED_DEPARTMENT = String.Empty
            OperatorCollections.ClearOperators()
            DepartmentCollections.ClearDepartment()
            CannedResponseCollections.ClearCannedResponses()
            TicketRouter.DisposeAll()
            ToDoIntervalTask.Dispose()
            ToDoTask.Dispose()
            ToDoQueueTask.Dispose()

            ' Stops the periodic ping that AUTH_SUCCESS started.
            PingTimer.StopTimer()
            If _socket IsNot Nothing Then
                ' Handlers are removed before the socket is closed. This way a Disconnected event
                ' raised by the close cannot reach OnServerDisconnected, which would start
                ' ReconnectTimer.
                RemoveHandler _socket.Connected, AddressOf ServerConnected
                RemoveHandler _socket.Received_Anonymous, AddressOf OnReceived_Anonymous
                RemoveHandler _socket.Received, AddressOf OnReceived
                RemoveHandler _socket.ErrorConnection, AddressOf OnServerErrorConnecttion
                RemoveHandler _socket.Disconnected, AddressOf OnServerDisconnected
                _socket.CloseConnection()
                _socket = Nothing
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' This is raised when the TCP socket has successfully established a connection with the server
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Protected Sub ServerConnected(ByVal sender As WinClientSocket)
        Try
            ' Reached from the socket's Connected event, which Connect wires up.
            ConnectionStatus = ConnectionState.Open
            RaiseEvent ServerStatusChange(Me, sender, ConnectionState.Open,
                                     String.Format(ModCommon.ChangeLanguageForText(("Connected to")) + " {0}...", CurrentServerIP))
            ' The reconnect loop ends once a connection succeeds.
            ReconnectTimer.EndTimer()
            ' Remembers this host, so later calls to Connect dial it first.
            _successIPIndex = _currentIPIndex
            ' When an app token is configured, it is validated first; OnMessageReceived calls
            ' AuthUser after VALAPP_SUCCESS. Otherwise login starts straight away.
            If Not String.IsNullOrEmpty(ModCommon.APP_TOKEN) Then
                Dim appDetail = New AppTokenValidation()
                appDetail.type = "VALAPP"
                appDetail.code = ModCommon.APP_TOKEN
                Me.Send(appDetail)
            Else
                AuthUser()
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub AuthUser()
        Try
            ' Credentials are tried in this order: username and password, then Token, then
            ' creating a contact from the current user's email.
            Dim objUser As BELREDOR.User.UserFullInfo = BELREDOR.User.UserServices.GetCurrentUserFullDetails()
            If Not String.IsNullOrEmpty(Username) AndAlso Not String.IsNullOrEmpty(Password) Then
                Dim details = New LoginDetails()
                details.type = "AUTH"
                details.username = Username
                details.password = Password
                Send(details)
            ElseIf Not String.IsNullOrEmpty(Token) Then
                ' Under internal ticketing, a user with no email whose Token is the saved contact
                ' token gets no login. The token and CONTACT_TOKEN are cleared and the connection
                ' is closed.
                If ModCommon.IS_ENABLED_INTERNAL_TICKETING_SYSTEM AndAlso String.IsNullOrEmpty(objUser.Email) AndAlso Token = DeskActions.GetFromRegistry(RegistryKeyword.CONTACT_TOKEN, String.Empty) Then
                    Token = String.Empty
                    ClearContactToken()
                    CloseConnection()
                    Exit Sub
                Else
                    ' A token login also sends the current user's email. The server's "Email
                    ' mismatch" error for this request is handled in OnMessageReceived.
                    Dim tokenDetails = New LoginDetailsWithToken() With {.type = "AUTH", .token = Token, .email = objUser.Email}
                    Send(tokenDetails)
                End If
            Else
                ' With no credentials and an email present, a contact is created. The server's
                ' CRTCON reply stores a token and calls AuthUser again.
                If ModCommon.IS_ENABLED_INTERNAL_TICKETING_SYSTEM AndAlso Not String.IsNullOrEmpty(objUser.Email) Then
                    DeskActions.CreateContact()
                Else
                    ' With internal ticketing and no email, the user is told an email is required.
                    ' The connection is closed whether or not that message is shown.
                    If ModCommon.IS_ENABLED_INTERNAL_TICKETING_SYSTEM AndAlso String.IsNullOrEmpty(objUser.Email) Then
                        RaiseEvent ServerStatusChange(Me, _socket, ConnectionState.Broken, ModCommon.ChangeLanguageForText("Email required!"))
                    End If
                    CloseConnection()
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Raised when bytes are received from the server
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="b"></param>
    ''' <remarks></remarks>
    Protected Sub OnReceived_Anonymous(ByVal s As OMConnection, ByVal b() As Byte)
        Try
            ' Both receive handlers decode the bytes and pass the text to the same _jParser. They
            ' differ only in the trace prefix.
            Dim data As String = BELREDOR.Common.Func.BytesToString(b)
            TraceLog.Write(String.Format("DeskA-Received >> {0}", data))
            _jParser.AddMessage(data)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Protected Sub OnReceived(ByVal s As OMConnection, ByVal b() As Byte)
        Try
            ' This is the handler for the socket's Received event. Its data follows the same path
            ' as the anonymous handler.
            Dim data As String = BELREDOR.Common.Func.BytesToString(b)
            TraceLog.Write(String.Format("Desk-Received >> {0}", data))
            _jParser.AddMessage(data)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Protected Sub OnServerErrorConnecttion(ByVal s As Object, ByVal e As EventArgs)
        Try
            ' Moves on to the next ServerIP entry for the next Connect. A remembered working host
            ' still takes priority over this index.
            _currentIPIndex += 1
            Authenticated = False
            ConnectionStatus = ConnectionState.Broken
            Dim details As String = String.Empty
            If e IsNot Nothing Then
                ' Assumes the socket passes SocketAsyncEventArgs. The SocketError name, such as
                ' "ConnectionRefused", becomes the status detail text.
                Dim se = DirectCast(e, System.Net.Sockets.SocketAsyncEventArgs).SocketError()
                details = se.ToString()
            End If
            RaiseEvent ServerStatusChange(Me, s, ConnectionState.Broken, details)
            ' ReconnectTimer drives the retry. ServerConnected stops it once a connection
            ' succeeds.
            ReconnectTimer.StartTimer()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Protected Sub OnServerDisconnected(ByVal s As Object, ByVal e As EventArgs)
        Try

            ' Unlike a connection error, a disconnect does not advance _currentIPIndex, so the
            ' retry dials the same host again.
            Authenticated = False
            ConnectionStatus = ConnectionState.Broken
            Dim details As String = String.Empty
            If e IsNot Nothing Then
                Dim se = DirectCast(e, System.Net.Sockets.SocketAsyncEventArgs).SocketError()
                details = se.ToString()
            End If
            RaiseEvent ServerStatusChange(Me, s, ConnectionState.Broken, details)
            ReconnectTimer.StartTimer()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub OnMessageReceived(ByVal response As Object)
        Try
            ' Before authentication, only handshake messages are acted on. Message types are
            ' upper-cased, so their case does not matter.
            If Not Authenticated Then
                Dim _type = ModCommon.GetVal(response, "type").ToUpper()
                If _type = "VALAPP_SUCCESS" Then
                    AuthUser()
                ElseIf _type = "AUTH_SUCCESS" Then
                    ' Session details are written through ModCommon.DCLIENT, the shared client
                    ' instance.
                    ModCommon.DCLIENT.Authenticated = True
                    ModCommon.DCLIENT.IsManualLogin = False
                    ModCommon.DCLIENT.AccessToken = ModCommon.GetVal(response, "accesstoken")
                    ModCommon.DCLIENT.Token = ModCommon.GetVal(response, "token")
                    ModCommon.DCLIENT.DisplayName = ModCommon.GetVal(response, "username")
                    ModCommon.DCLIENT.UserID = ModCommon.GetVal(response, "user_id")
                    ModCommon.DCLIENT.EntityName = ModCommon.GetVal(response, "entityname")
                    ModCommon.DCLIENT.ProfilePath = ModCommon.GetVal(response, "filepath")
                    ModCommon.DCLIENT.Role = ModCommon.GetVal(response, "role")
                    Signature = ModCommon.GetVal(response, "signature")
                    ModCommon.DCLIENT.ClearSelectedTab()
                    ' Ping, routing and the notification strategy are started only after login,
                    ' and InitTicketNotification runs before the queued messages are replayed.
                    PingTimer.StartTimer()
                    TicketRouter.Init()
                    ' A contact login saves its token under CONTACT_TOKEN and an operator login
                    ' under TOKEN. TokenResetAndConnect reads them back in that order of
                    ' preference.
                    If ModCommon.DCLIENT.IsContactUser Then
                        DeskActions.SaveToRegistry(RegistryKeyword.CONTACT_TOKEN, ModCommon.DCLIENT.Token)
                    Else
                        DeskActions.SaveToRegistry(RegistryKeyword.TOKEN, ModCommon.DCLIENT.Token)
                    End If
                    InitTicketNotification()
                    ' Messages that arrived before authentication were queued under "PRE_AUTH" by
                    ' the final Else below. They are handed over here.
                    ToDoQueueTask.DoTask("PRE_AUTH")
                    If IsAppearOfflineAlways Then
                        DeskActions.SendAppearOffline("A1")
                    End If
                ElseIf _type = "CRTCON" Then
                    ' The new contact's token is read from "token", or from "data" when "token" is
                    ' missing.
                    Token = ModCommon.GetVal(response, "token")
                    If String.IsNullOrEmpty(Token) Then
                        Token = ModCommon.GetVal(response, "data")
                    End If
                    If String.IsNullOrEmpty(Token) Then
                        ' A single space is not null or empty, so the AuthUser call below takes
                        ' the token branch instead of creating another contact.
                        Token = " "
                    End If
                    DeskActions.SaveToRegistry(RegistryKeyword.CONTACT_TOKEN, Token)
                    AuthUser()
                ElseIf _type = "ERROR" Then
                    Dim message = CStr(ModCommon.GetVal(response, "msg"))
                    Dim isAuthIfFailed As Boolean = False

                    ' A retry is allowed only for a token login (no username or password) that
                    ' failed with "Email mismatch". Because Token is cleared first, the retry
                    ' takes AuthUser's contact path: it creates a contact when an email exists,
                    ' and otherwise closes.
                    If String.IsNullOrEmpty(Username) AndAlso String.IsNullOrEmpty(Password) AndAlso Not String.IsNullOrEmpty(Token) AndAlso message = "Email mismatch" Then
                        isAuthIfFailed = True
                    End If

                    ' Every failed login discards both saved tokens, so a reconnect will not send
                    ' them again.
                    Token = String.Empty
                    ModCommon.DCLIENT.IsAuthenticationFailed = True
                    DeskActions.SaveToRegistry(RegistryKeyword.TOKEN, String.Empty)
                    ClearContactToken()
                    If isAuthIfFailed Then
                        AuthUser()
                    Else
                        ModCommon.DCLIENT.CloseConnection()

                    End If
                Else
                    ' Any other message received before login is kept under "PRE_AUTH" until
                    ' AUTH_SUCCESS.
                    ToDoQueueTask.Add("PRE_AUTH", response)
                End If
            Else
                Dim _type = ModCommon.GetVal(response, "type").ToUpper()

                ' After login, each type goes to its own parser. Types not listed here are ignored
                ' by this dispatch but still reach MessageReceived.
                If _type = "GTL" OrElse _type = "GCONTL" Then
                    DeskActions.ParseTicket(response)
                ElseIf _type = "GTC" Then
                    DeskActions.ParseCountTicket(response)
                ElseIf _type = "GOL" Then
                    DeskActions.ParseOperator(response)
                ElseIf _type = "GDL" Then
                    DeskActions.ParseDepartments(response)
                ElseIf _type = "GPL" Then
                    DeskActions.ParseProducts(response)
                ElseIf _type = "GTD" OrElse _type = "GCONTLREP" Then
                    ParseNewTicketDetails(response)
                ElseIf _type = "OL" Then
                    ParseOperatorLogin(response)
                ElseIf _type = "NTN" Then
                    ParseNewTicketNotification(response)
                ElseIf _type = "RTN" Then
                    ProcessReplyTicketNotification(response)
                ElseIf _type = "SNOTS" Then
                    ProcessScreenShareNotification(response)
                ElseIf _type = "ASN" Then
                    ParseAssigneeTicketNotification(response)
                ElseIf _type = "CONS" Then
                    ParseVisitorDetails(response)
                ElseIf _type = "SAVREP" Then
                    ParseSaveRep(response)
                ElseIf _type = "TSN" Then
                    ParseTicketStatusNotification(response)
                ElseIf _type = "GCRL" Then
                    DeskActions.ParseCannedResponse(response)
                ElseIf _type = "PING" Then
                    DeskActions.PongToServer()
                ElseIf _type = "ENDCONN" Then
                    DisconnectConnection()
                ElseIf _type = "SNOTT" Then
                    ProcessScreenShareStop(response)
                End If
            End If
            ' Raised for every message, in both phases, after this client's own handling.
            RaiseEvent MessageReceived(response)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub ClearContactToken()
        Try
            DeskActions.SaveToRegistry(RegistryKeyword.CONTACT_TOKEN, String.Empty)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub ParseOperatorLogin(ByVal response As Object)
        Try
            ' The first "OL" of a connection requests the ticket list and canned responses.
            ' CloseConnection resets IsGotOL, so this happens once per connection.
            If Not ModCommon.DCLIENT.IsGotOL Then
                ModCommon.DCLIENT.IsGotOL = True
                DeskActions.RequestTicket(String.Empty)
                DeskActions.RequestCannedResponse()
            End If
            ModCommon.DCLIENT.IsGotOL = True
            ' The chat list is rebuilt from scratch. If "onlinecids" is missing, it stays empty.
            ClearChatTickets()
            Dim onlinecids = ModCommon.GetVals(response, "onlinecids")
            If onlinecids Is Nothing Then Exit Sub
            For Each id In onlinecids
                ' Only the text before the first "_" is kept; for example, "abc_1" is stored as
                ' "abc".
                AddChatTicket(Split(id.ToString(), "_")(0))
            Next
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub ParseNewTicketNotification(ByVal response As Object)
        Try
            Dim ticketID As String = ModCommon.GetVal(response, "ticketid")
            Dim assigneeID As String = ModCommon.GetVal(response, "assignee")
            ' A notification without a ticket id is ignored.
            If String.IsNullOrEmpty(ticketID) Then Exit Sub
            NotificationTicket(ticketID, assigneeID, response)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ParseAssigneeTicketNotification(ByVal response As Object)
        Try
            Dim ticketID As String = ModCommon.GetVal(response, "ticketid")
            ' The new assignee is read from replydata.from.toid. The cached ticket is updated
            ' before the notification is filtered.
            Dim toid As String = ModCommon.GetVal(ModCommon.GetVals(ModCommon.GetVals(response, "replydata"), "from"), "toid")
            Dim desk As ServerTicket = TicketCollections.GetTicket(ticketID)

            If String.IsNullOrEmpty(ticketID) Then Exit Sub
            If desk IsNot Nothing Then desk.Assignee = toid
            NotificationTicket(ticketID, toid, response)

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub RaiseNewMessageNotification(ticketID As String)
        Try

            ' Stays 0 when there is no desk for the ticket.
            Dim handle As Int64
            If CollectionHelper.CheckDeskExists(ticketID) Then
                Dim desk = CollectionHelper.GetDesk(ticketID)
                If desk IsNot Nothing Then

                    ' No alert is raised for a desk that exists but is not yet created, or has
                    ' been disposed.
                    If Not desk.Created OrElse desk.IsDisposed Then Exit Sub
                    handle = desk.Handle
                End If
            End If
            ' Sets the desk plugin's alert icon and alert, raises NewMessageNotification with
            ' True, then flashes the desk window.
            DeskModule.PLUGIN_HOST.SetAlertIcon(Plugin.PluginNames.OUTPUT_DESK, True, Not TicketCollections.AvailableMyNewTickets, False, False)
            DeskModule.PLUGIN_HOST.AlertNewPluginMessage(ticketID, Plugin.PluginNames.OUTPUT_DESK)
            RaiseNewMessageNotificationOnly(ticketID, True)
            DeskModule.PLUGIN_HOST.FlashWindow(handle)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Lets other code raise NewMessageNotification directly, for example with val False.
    ''' </summary>
    Public Sub RaiseNewMessageNotificationOnly(ticketID As String, val As Boolean)
        Try
            RaiseEvent NewMessageNotification(ticketID, val)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub ProcessReplyTicketNotification(ByVal response As Object)
        Try
            Dim ticketID As String = ModCommon.GetVal(response, "ticketid")
            Dim sender As String = ModCommon.GetVal(response, "sender")
            Dim assigneeID As String = ModCommon.GetVal(response, "assignee")
            Dim replydata = ModCommon.GetVals(response, "replydata")
            Dim oReply As TicketReply
            ' The cached ticket is updated from the reply before any filtering, so the list stays
            ' current even when no alert is shown.
            If replydata IsNot Nothing Then
                oReply = DeskActions.ParseTicketReply(replydata)
                If oReply IsNot Nothing Then
                    UpdateMessageInCollection(ticketID, oReply)
                End If
            End If
            Dim desk = CollectionHelper.GetDesk(ticketID)
            ' When a desk exists but is not created yet, nothing is raised.
            If desk IsNot Nothing AndAlso Not desk.Created Then
                desk = Nothing
                Exit Sub
            End If
            ' A reply whose sender is "O", or one for a ticket whose detail is active in its
            ' focused window, is not announced.
            If sender = "O" OrElse (desk IsNot Nothing AndAlso DeskModule.PLUGIN_HOST.IsActivePluginInDetail(ticketID) AndAlso DeskModule.PLUGIN_HOST.IsActivePluginWindow(desk.Handle)) Then
                Exit Sub
            End If
            If replydata IsNot Nothing AndAlso ToDoTask.CheckTaskExists(ModCommon.GetVal(replydata, "_id")) Then
                Exit Sub
            End If

            NotificationTicket(ticketID, assigneeID, response)

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub ProcessScreenShareNotification(ByVal response As Object)
        Try
            Dim strTicketID As String = ModCommon.GetVal(response, "ticketid")
            Dim replydata = ModCommon.GetVals(response, "replydata")
            Dim assigneeID As String = ModCommon.GetVal(response, "sender")
            ' ParseTicketScreen is called with False here and with True in ProcessScreenShareStop.
            ' Otherwise the two handlers apply the same filters as reply notifications.
            Dim oReply As Object = DeskActions.ParseTicketScreen(response, False)


            If oReply IsNot Nothing Then
                UpdateMessageInCollection(strTicketID, oReply)
            End If
            Dim desk = CollectionHelper.GetDesk(strTicketID)
            If desk IsNot Nothing AndAlso Not desk.Created Then
                desk = Nothing
                Exit Sub
            End If
            ' Here "sender" is compared with "O", as the reply sender is in
            ' ProcessReplyTicketNotification.
            If assigneeID = "O" OrElse (desk IsNot Nothing AndAlso DeskModule.PLUGIN_HOST.IsActivePluginInDetail(strTicketID) AndAlso DeskModule.PLUGIN_HOST.IsActivePluginWindow(desk.Handle)) Then
                Exit Sub
            End If
            If replydata IsNot Nothing AndAlso ToDoTask.CheckTaskExists(ModCommon.GetVal(replydata, "_id")) Then
                Exit Sub
            End If
            ' Screen-share notifications pass an empty assignee id to NotificationTicket.
            NotificationTicket(strTicketID, "", response)

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub ProcessScreenShareStop(ByVal response As Object)
        Try
            Dim strTicketID As String = ModCommon.GetVal(response, "ticketid")
            Dim replydata = ModCommon.GetVals(response, "replydata")
            Dim assigneeID As String = ModCommon.GetVal(response, "sender")
            ' This mirrors ProcessScreenShareNotification for "SNOTT" messages.
            Dim oReply As Object = DeskActions.ParseTicketScreen(response, True)
            If oReply IsNot Nothing Then
                UpdateMessageInCollection(strTicketID, oReply)
            End If
            Dim desk = CollectionHelper.GetDesk(strTicketID)
            If desk IsNot Nothing AndAlso Not desk.Created Then
                desk = Nothing
                Exit Sub
            End If
            If assigneeID = "O" OrElse (desk IsNot Nothing AndAlso DeskModule.PLUGIN_HOST.IsActivePluginInDetail(strTicketID) AndAlso DeskModule.PLUGIN_HOST.IsActivePluginWindow(desk.Handle)) Then
                Exit Sub
            End If
            If replydata IsNot Nothing AndAlso ToDoTask.CheckTaskExists(ModCommon.GetVal(replydata, "_id")) Then
                Exit Sub
            End If
            NotificationTicket(strTicketID, "", response)

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub NotificationTicket(ticketId As String, assigneeID As String, response As Object)
        Try

            ' Runs under the shared lock, so the new-ticket flag, the icon refresh and the invoke
            ' bookkeeping for one event do not interleave with another.
            SyncLock _lock

                ' The ticket is flagged as new and the icon refreshed even when the checks below
                ' suppress the alert.
                TicketCollections.SetIsNewTicket(ticketId, True)

                ModCommon.DCLIENT.CheckNewTicketNotification()
                Dim replydata = ModCommon.GetVals(response, "replydata")
                Dim messageContent As String = ModCommon.GetVal(replydata, "content")
                Dim src As String = ModCommon.GetVal(replydata, "src")
                Dim followers As List(Of String) = DeskActions.GetFollowers(response)
                Dim isMentioned As Boolean = False
                ' A note ("N") written by this user does not alert them.
                If src = "N" AndAlso ModCommon.GetVal(ModCommon.GetVals(replydata, "from"), "id") = ModCommon.DCLIENT.UserID Then Exit Sub
                ' A mention is a case-sensitive substring match on the display name. A mentioned
                ' user is alerted even when the strategy would filter the event out.
                If Not String.IsNullOrEmpty(messageContent) AndAlso Not String.IsNullOrEmpty(DisplayName) AndAlso messageContent.Contains(DisplayName) Then
                    isMentioned = True
                End If
                ' When an event is filtered out for an unknown ticket, its details are still
                ' requested, so the ticket appears in the list.
                If Not TicketNotification.IsValid(ticketId, assigneeID, messageContent, followers) AndAlso Not isMentioned Then
                    If Not TicketCollections.CheckTicketExists(ticketId) Then
                        DeskActions.RequestTicketDetail(ticketId, "")
                    End If
                    Exit Sub
                End If
                If CollectionHelper.CheckDeskExists(ticketId) Then
                    ModCommon.DCLIENT.RaiseNewMessageNotification(ticketId)
                Else
                    Dim invokeKey As String = String.Format("Invoke_{0}", ticketId)
                    If Not ToDoTask.CheckTaskExists(invokeKey) Then
                        ToDoTask.Add(invokeKey, ticketId, "", Nothing)
                        DeskModule.PLUGIN_HOST.PluginBeignInvoke(invokeKey)
                    Else
                        ToDoQueueTask.Add(ticketId, response)
                    End If

                End If

            End SyncLock

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ParseVisitorDetails(ByVal response As Object)
        Try
            Dim visitorID As String = ModCommon.GetVal(response, "visitor_id")
            Dim ticketID As String = ModCommon.GetVal(response, "ticketid")
            ' Any msg other than "Online" removes the ticket from the chat list.
            Dim valIsOnline As String = ModCommon.GetVal(response, "msg").Equals("Online")
            If String.IsNullOrEmpty(ticketID) Then Exit Sub
            If (valIsOnline) Then
                AddChatTicket(ticketID)
            Else
                RemoveChatTicket(ticketID)
            End If
            ' Raised whether the ticket was added or removed.
            RaiseEvent VisitorOnline(ticketID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub RaiseAddFileToMessage(ByVal ticketID As String, ByVal messageID As String, ByVal response As Object)
        Try
            RaiseEvent AddFileToMessage(ticketID, messageID, response)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ParseSaveRep(ByVal response As Object)
        Try
            Dim data = ModCommon.GetVals(response, "data")
            ' The ticket id is read from inside "data", not from the top level of the message.
            Dim ticketId As String = ModCommon.GetVal(data, "ticket_id")
            Dim reply = DeskActions.ParseTicketReply(data)
            ' Nothing is updated if the reply cannot be parsed.
            If reply Is Nothing Then Exit Sub
            UpdateMessageInCollection(ticketId, reply)

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub ParseTicketStatusNotification(ByVal response As Object)
        Try

            Dim ticketID As String = ModCommon.GetVal(response, "ticketid")
            Dim fromStatus As String = ModCommon.GetVal(response, "fromstatus")
            Dim toStatus As String = ModCommon.GetVal(response, "tostatus")
            Dim ticket = TicketCollections.GetTicket(ticketID)
            If ticket IsNot Nothing Then
                ' A change whose fromstatus does not match the cached status is ignored, and the
                ' counts are left alone.
                If ticket.Status <> fromStatus Then Exit Sub
                ticket.Status = toStatus
            End If
            ' Counts move from the old status to the new one. For example, "O" to "C" gives
            ' OpenTotalCount −1 and ClosedTotalCount +1.
            ChangeTotalCount(fromStatus, False)
            ChangeTotalCount(toStatus) ' Increment total count
            If ticket Is Nothing Then
                ' For a ticket that is not cached, a "TSN_<id>" task is recorded.
                ' ParseNewTicketDetails then removes it and skips its own count increment, so the
                ' counts already moved here are not added to again.
                ToDoTask.Add(String.Format("TSN_{0}", ticketID), ticketID, "", Nothing)
                DeskActions.RequestTicketDetail(ticketID, "")
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only cached tickets are changed. UpdatedOn always comes from the reply, the sender fields
    ''' change only when From is set, and the content changes only when the reply text is non-empty.
    ''' </summary>
    Private Sub UpdateMessageInCollection(ByVal ticketId As String, ByVal tReply As TicketReply)
        Try
            Dim ticket As ServerTicket = TicketCollections.GetTicket(ticketId)
            If ticket IsNot Nothing Then
                ticket.UpdatedOn = tReply.PostedOn
                If tReply.From IsNot Nothing Then
                    ' The time difference is recomputed from the reply's PostedOn.
                    ticket.DiffTime = DeskActions.GetDiffTime(tReply.PostedOn)
                    ' A customer reply sets CUpdateOn and clears LastReplied. An operator reply
                    ' records the operator's id as the last replier. Either way the last reply
                    ' takes the sender's name (and its text below), as the list's row shows it.
                    If tReply.From.IsOP = False Then
                        ticket.CUpdateOn = tReply.PostedOn
                        ticket.LastReplied.ID = String.Empty
                    Else
                        ticket.LastReplied.ID = tReply.From.Id
                    End If
                    ticket.LastReplied.Name = tReply.From.Name

                    ticket.From.IsOP = tReply.From.IsOP
                End If

                If Not String.IsNullOrEmpty(tReply.Content) Then
                    ticket.Content = tReply.Content
                    If ticket.LastReplied IsNot Nothing Then ticket.LastReplied.Content = tReply.Content
                End If
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Add count when new ticket added
    ''' </summary>
    Public Sub ChangeTotalCount(ByVal type As String, Optional isIncrease As Boolean = True)
        Try
            ' The change is +1, or −1 when isIncrease is False. For example, ChangeTotalCount("H",
            ' False) lowers PendingTotalCount by one.
            Dim change As Int16 = 1
            If Not isIncrease Then
                change = -1
            End If
            If (ModCommon.DCLIENT.IsContactUser) Then
                ' For contact users, the status is first converted by ToContactTicketType before
                ' matching.
                type = ModCommon.ToContactTicketType(type)
            End If
            ' Unlisted statuses change no counter. MentionsTotalCount is never changed here.
            Select Case type
                Case "H" ' Pending
                    ModCommon.DCLIENT.PendingTotalCount += change
                Case "P" '  Progress
                    ModCommon.DCLIENT.ProgressTotalCount += change
                Case "S" '  Spam
                    ModCommon.DCLIENT.SpamTotalCount += change
                Case "T" ' trash
                    ModCommon.DCLIENT.TrashTotalCount += change
                Case "C" 'Closed
                    ModCommon.DCLIENT.ClosedTotalCount += change
                Case "O"
                    ModCommon.DCLIENT.OpenTotalCount += change

            End Select
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ParseNewTicketDetails(ByVal response As Object)
        Try
            Dim data As Object = ModCommon.GetVals(response, "data")
            If data Is Nothing Then Exit Sub
            ' Only the first element of "data" is used, and its "_id" identifies the ticket.
            data = data(0)
            Dim ticketID As String = ModCommon.GetVal(data, "_id")
            ' A ticket that is already cached is not added or counted a second time.
            If TicketCollections.CheckTicketExists(ticketID) Then Exit Sub

            Dim ticketDetail = DeskActions.ParseTicketDetail(response)
            If ticketDetail Is Nothing Then Exit Sub
            Dim serverTicket = DeskActions.ConvertTicketDetailToList(ticketDetail)
            TicketCollections.AddTicket(serverTicket)
            ' When a task is pending under the ticket's code, an "Invoke_<id>" task is added
            ' (once) and the counts are left unchanged.
            If ToDoTask.CheckTaskExists(serverTicket.TicketCode) Then
                Dim invokeKey As String = String.Format("Invoke_{0}", ticketID)
                If Not ToDoTask.CheckTaskExists(invokeKey) Then
                    ToDoTask.Add(invokeKey, ticketID, serverTicket.TicketCode, response)
                    DeskModule.PLUGIN_HOST.PluginBeignInvoke(invokeKey)
                End If
                Exit Sub
            Else
                ' A ticket fetched for a status change was already counted in
                ' ParseTicketStatusNotification, so its TSN task is removed and no count is added.
                Dim statusUpdateKey As String = String.Format("TSN_{0}", ticketID)
                If ToDoTask.CheckTaskExists(statusUpdateKey) Then
                    ToDoTask.Remove(statusUpdateKey)
                    Exit Sub
                End If
                ' Any other newly arrived ticket adds one to the count for its status.
                ChangeTotalCount(serverTicket.Status)
            End If


        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub ClearTotalCounts()
        ' Zeroes every total and the open, mentions, closed, spam and trash page counts. The
        ' search, merge-ticket and ticket-history page counts are kept.
        OpenTotalCount = 0
        ProgressTotalCount = 0
        PendingTotalCount = 0
        MentionsTotalCount = 0
        ClosedTotalCount = 0
        SpamTotalCount = 0
        TrashTotalCount = 0
        OpenPageCount = 0
        MentionsPageCount = 0
        ClosedPageCount = 0
        SpamPageCount = 0
        TrashPageCount = 0
    End Sub
    Private Sub DisconnectConnection()
        Try
            ' Handles "ENDCONN". Signout closes the socket first, so _socket is Nothing when the
            ' status event below is raised.
            Signout()
            RaiseEvent ServerStatusChange(Me, _socket, ConnectionState.Fetching, ModCommon.ChangeLanguageForText("Signed in from another location!"))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub Send(Of T)(ByVal obj As T)

        Try
            ' Serialises the object to JSON bytes with ToJsonByte, then sends them through the
            ' byte overload.
            Send(ModCommon.ToJsonByte(Of T)(obj))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub Send(ByVal b() As Byte)
        Try
            ' Data sent while there is no connection is dropped without an error.
            If _socket Is Nothing Then Exit Sub
            TraceLog.Write("Desk-Send ", b)
            _socket.Send(b)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#Region "tickets online"
    Private Sub AddChatTicket(ticketID As String)
        Try
            ' Each id is stored once.
            If Not CheckChatTicketExists(ticketID) Then
                _chatTickets.Add(ticketID)
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub RemoveChatTicket(ticketID As String)
        Try
            ' Removing an id that is not in the list does nothing.
            _chatTickets.Remove(ticketID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Function CheckChatTicketExists(ticketID As String) As Boolean
        Try
            Return _chatTickets.Contains(ticketID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
        ' Returns False for an unknown id, and also when the lookup fails.
        Return False
    End Function
    Public Sub ClearChatTickets()
        Try
            If _chatTickets IsNot Nothing Then
                _chatTickets.Clear()
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
    Public Sub CheckNewTicketNotification()
        Try
            ' The icon is set while any new ticket exists and removed otherwise. This keeps it in
            ' step after sign-out and after each notification.
            If TicketCollections.AvailableNewTickets() Then
                DeskModule.PLUGIN_HOST.SetAlertIcon(Plugin.PluginNames.OUTPUT_DESK, True, Not TicketCollections.AvailableMyNewTickets, False, False)
            Else
                DeskModule.PLUGIN_HOST.RemoveAlertIcon(Plugin.PluginNames.OUTPUT_DESK, True)
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub InitTicketNotification()
        Try
            ' The strategy is chosen by the configured code. A missing config or an unknown code
            ' falls back to MyTicketsAndUnassignedNotification.
            Dim con As TicketConfig = TicketConfigHelper.Load()
            If con IsNot Nothing Then
                Select Case con.NotificationType
                    Case "MT"
                        TicketNotification = New MyTicketsNotification()
                    Case "MC"
                        TicketNotification = New MyChatTicketsNotification()
                    Case "CU"
                        TicketNotification = New MyChatTicketsAndUnassignedNotification()
                    Case "AL"
                        TicketNotification = New AllTicketsNotification()
                    Case Else
                        TicketNotification = New MyTicketsAndUnassignedNotification()
                End Select
                Dim isAutoClose As Boolean = con.IsAutoClose
                Dim minutues As String = con.AutoCloseMinutes
                Dim mm As Int16 = isAutoClose
                Int16.TryParse(minutues, mm)
                isAutoClose = mm <> 0
                ' Auto-close receives the configured flag and minutes as they are stored in the
                ' config.
                AutoCloseTickets.Init(con.IsAutoClose, con.AutoCloseMinutes)
                ' Appear-offline, signature and reply-improvement settings are copied from the
                ' config. AUTH_SUCCESS checks IsAppearOfflineAlways right after this call.
                ModCommon.DCLIENT.IsAppearOfflineAlways = con.AppearOfflineAlways
                ModCommon.DCLIENT.IsSignature = con.IsSignature
                ModCommon.DCLIENT.IsImproveReplyForEmail = con.IsImproveReplyForEmail

            Else
                TicketNotification = New MyTicketsAndUnassignedNotification()
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
