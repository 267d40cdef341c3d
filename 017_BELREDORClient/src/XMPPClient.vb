Imports System.DirectoryServices.AccountManagement
Imports System.Net.Sockets
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.stream
Imports System.Timers

Public Class XMPPClient
    Inherits XMPPConnection

    Private _show As ShowType = -1
    Private _priority As Integer = 5
    Dim _saslHandler As SaslHandler
    Private _successIPIndex As Int16 = -1
    Private _status As String
    Private _userStatus As ShowType

#Region " Event "

    Public Delegate Sub RosterHandler(ByVal sender As Object, ByVal item As BELREDOR.Packet.protocol.RosterItem)

    Public Event ServerStatusChange(sender As Object, s As ConnectionState, details As String)
    Public Event StreamStart(sender As Object, e As BELREDOR.Packet.protocol.Node)
    Public Event StreamEnd(sender As Object, e As BELREDOR.Packet.protocol.Node)
    Public Event StreamElement(sender As Object, e As BELREDOR.Packet.protocol.Node)
    Public Event OnLogin As ObjectHandler
    Public Event OnAuthError As XmppElementHandler
    Public Event OnSaslStart As SaslEventHandler
    Public Event OnSaslEnd As ObjectHandler
    Public Event OnIq As IqHandler
    Public Event OnRoster(ByVal sender As Object, ByVal e As BELREDOR.Packet.protocol.client.IQ)
    Public Event OnRosterStart As ObjectHandler
    Public Event OnRosterItem As RosterHandler
    Public Event OnRosterEnd As ObjectHandler
    Public Event OnMessage As MessageHandler
    Public Event OnPresence As PresenceHandler
    Public Event OnFeatures(ByVal sender As XMPPClient, feat As BELREDOR.Packet.protocol.stream.Features)
    Public Event OnError As XmppElementHandler
    ''' <summary>
    ''' This event is fired when stream:error is received
    ''' </summary>
    ''' <remarks></remarks>
    Public Event OnStreamError As XmppElementHandler

#End Region

#Region "Properties"

    Public Property ServerIPs As String

    Public Property StreamParser As PacketStream

    Public Property XmppConnectionState As ConnectionState

    Public Property Authenticated As Boolean
    ''' <summary>
    ''' Fully Qualified Jid
    ''' </summary>
    ''' <remarks></remarks>
    Public Property MyJid As Jid
    Public Property UserId As Integer
    Public Property UserKey As String
    Public Property Displayname As String
    Public Property Groupname As String
    Public Property Username As String
    Public Property Password As String
    Public Property Role As String
    Public Property IsAdmin As Boolean
    Public Property IsManager As Boolean
    Public Property IsAuthCodeError As Boolean
    Public Property SessionID As String
    Public Property IsWinAuth As Boolean
    Public Property LoggedInTime As DateTime
    Public Property DeviceID As String
    Public Property AccessKey As String
    Public Property DeviceInfo As String
    Public Property ADName As String
    Public Property IsADSSO As Boolean
    Public Property IsKeepMeSignedIn As Boolean
    Public Property PersonalMessage As String
    ''' <summary>
    ''' The server's Kerberos name (krbspn) once it is trusted, for single sign-on tickets.
    ''' </summary>
    Public Property KerberosSpn As String

    Public Property Resource As String = "om"
    Public Property ServerJId As Jid
    Public Property Binded As Boolean
    Public Property EnableCapabilities As Boolean
    Public Property StreamerJID As Jid
    Public Property StreamHost As String
    Public Property StreamPort As Long
    Public Property IsSSLStreamFile As Boolean
    Public Property IsFullSSLStreamFile As Boolean
    Public Property IsActive As Boolean
    Public Property ReceivedPresense As Boolean
    Public Property ManualConnect As Boolean
    Public Property IsRosterEnd As Boolean
    Public Property IsTestConnection As Boolean
    Public Property IsTempConnection As Boolean
    Public Property TempMessage As String
    Public Property IsPeerClient As Boolean
    Public Property NeedTwoWayAuthentication As Boolean
    Public Property UserUpdatedDate As String
    Public Property GroupUpdatedDate As String
    Public Property RefreshDate As String
    Public Property IsFullRefresh As Boolean
    Public Property IsRefreshRoster As Boolean
    Public Property IsDebug As Boolean
    Public Property NetworkID As Short
    Public Property IsSystemLocked As Boolean
    Public Property IsRemoteLogout As Boolean
    Public Property IsUsersLoaded As Boolean
    Public Property UsersCount As Integer
    Public Property AuthDetails As String
    Public Property IsDonotFileAutoDownload As Boolean = False
    Public Property IsTerminalClient As Boolean
    Public Property IsReconnection As Boolean
    ''' <summary>
    ''' Is this connection will receive the user's list as file due to big amount of list data
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsUsersAsFile As Boolean
    Public Property IqGrabber As IqGrabber
    Public Property PresenceGrabber As PresenceGrabber

    ''' <summary>
    ''' Unknown, empty or Nothing names make Enum.Parse throw, which leaves UserStatus as -1 while
    ''' Status keeps the raw text. Parsing is case-sensitive and also accepts numeric strings.
    ''' </summary>
    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            Try
                _status = value
                _userStatus = CType([Enum].Parse(GetType(ShowType), value), ShowType)
            Catch ex As Exception
                _userStatus = -1
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Setting this keeps Status in step as the enum name.
    ''' </summary>
    Public Property UserStatus As ShowType
        Get
            Return _userStatus
        End Get
        Set(value As ShowType)
            _userStatus = value
            _status = value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Boxed Int16 that stays -1 until a server has connected.
    ''' </summary>
    Public ReadOnly Property SuccessIPIndex As Object
        Get
            Return _successIPIndex
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Construction errors are logged, not thrown, so a failed constructor can leave StreamParser
    ''' or the grabbers as Nothing.
    ''' </summary>
    Sub New()
        IqGrabber = Nothing
        PresenceGrabber = Nothing
        Try
            Me.IqGrabber = New IqGrabber(Me)
            Me.PresenceGrabber = New PresenceGrabber(Me)
            CreateStreamParser()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Private _connectionTimer As Timer

    Private _currentIPIndex As Int16

    ''' <summary>
    ''' The state is stored before the event fires, so handlers read the new XmppConnectionState.
    ''' </summary>
    Friend Sub ChangeXmppConnectionState(ByVal state As ConnectionState, Optional ByVal details As String = "")
        Try
            Me.XmppConnectionState = state
            RaiseEvent ServerStatusChange(Me, state, details)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Overrides Function Connect() As Boolean
        Try

            Me.Connect(_currentIPIndex)

        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    Public Sub ResetSuccessIpIndex()
        Try
            _successIPIndex = -1
            _currentIPIndex = 0
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the server address from the semicolon-separated ServerIPs list and splits it into
    ''' ServerIP and ServerPort. Once a server has connected, its index is reused; ManualConnect
    ''' always starts again from the first entry.
    ''' </summary>
    Private Overloads Function Connect(ipIndex As Int16) As Boolean
        Try

            Dim arr() As String = ServerIPs.Split(";")
            If ManualConnect Then Me.ResetSuccessIpIndex()
            If arr.Length > 1 Then
                If _successIPIndex <> -1 Then _currentIPIndex = _successIPIndex
                ' An index past the last entry wraps back to the first address, so repeated
                ' failures cycle through the list.
                If _currentIPIndex >= arr.Length Then Me.ResetSuccessIpIndex()
            Else
                ' Single Server IP Address
                _currentIPIndex = 0
            End If

            Dim serverIPAddress() As String = arr(_currentIPIndex).Trim.Split(":")

            Me.ServerIP = serverIPAddress(0)
            Me.ServerPort = 14121

            ' Here we are consider cases where the ip-address is just IP address or IPv6 address using port
            ' Caution: Actual IPv6 address is splited using : . so Port can be valid if it is integer

            If serverIPAddress.Length = 2 Then
                ' No Unbracketed IPv6 sent

                Me.ServerPort = serverIPAddress(1)
            ElseIf serverIPAddress.Length > 2 Then
                ' It will come only in the case of Unbracketed IPv6 address

                If arr(_currentIPIndex).Contains("]") Then
                    ' Only IP used port number to identify IP address and given port must be last part of the string
                    Me.ServerPort = serverIPAddress(serverIPAddress.Length - 1)
                    ' "[fe80::1]:5222" splits into four parts, so the port is 5222 and the host is
                    ' rejoined as "[fe80::1]". A bare "fe80::1" has no "]" and is kept whole with
                    ' the default port.
                    Me.ServerIP = String.Join(":", serverIPAddress, 0, serverIPAddress.Length - 1)
                Else
                    ' This is the last case where the user give actual IPv6 address and Port has to be assign manually
                    Me.ServerIP = arr(_currentIPIndex).Trim
                End If
            End If

            Me.Connect(Me.ServerIP, Me.ServerPort)

        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    Public Overloads Function Connect(ByVal ip As String, ByVal port As Long) As Boolean
        Try
            Me.EndConnectionTimer()
            Dim isBindingAddrChanged As Boolean = False

            ' Any earlier connection is closed and its session cleared before the per-connection
            ' flags below are reset.
            If Me._userConnection IsNot Nothing Then
                Me._userConnection.CloseConnection()
                Me.CleanupSession()
            End If
            Me.IsAuthCodeError = False
            Me.IsRosterEnd = False
            Me.IsRefreshRoster = False
            Me.IsUsersLoaded = False
            Me.IsUsersAsFile = False
            Me.StreamHost = String.Empty
            Me.StreamPort = 0
            Me.StreamerJID = Nothing
            Constants.IS_FULL_SSL = True


            ' With Windows authentication, the user name always comes from the current Windows
            ' principal, overriding any value set before.
            If Me.IsWinAuth Then Me.Username = UserPrincipal.Current.Name
            Me.ServerJId = New Jid(ip)
            Me.ChangeXmppConnectionState(ConnectionState.Connecting, String.Format("Connecting to {0}...", ip))

            If Not MyBase.Connect(ip, port) Then
                ' Move to the next address only while no server has ever succeeded. After a
                ' success, retries stay on the address that worked.
                If Me._successIPIndex = -1 AndAlso Not isBindingAddrChanged Then _currentIPIndex += 1
                Me.ChangeXmppConnectionState(ConnectionState.ConnectionFailed, "")
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    Protected Overrides Sub ServerConnected(sender As Object)
        Try
            ' Records the working index so later reconnects go straight back to this address.
            _successIPIndex = _currentIPIndex
            ' A test connection only proves the server is reachable: it reports Connected, then
            ' closes without sending a stream header.
            If Me.IsTestConnection Then
                Me.ChangeXmppConnectionState(ConnectionState.Connected, "")
                If Me._userConnection IsNot Nothing Then Me._userConnection.CloseConnection()
            Else
                If Me._userConnection Is Nothing Then
                    Func.AppendFile("ServerConnected-_userConnection is nothing" &
                                    "-IP: " & Me.ServerIP &
                                    ", Port: " & Me.ServerPort &
                                    ", ServerIPs: " & Me.ServerIPs &
                                    ", IsTestConnection: " & Me.IsTestConnection)
                    Me.ChangeXmppConnectionState(ConnectionState.ConnectionFailed, "")
                    Return
                End If
                Me._userConnection.Authenticated = True
                Me.IsActive = True
                Me.ChangeXmppConnectionState(ConnectionState.Connected, "")
                Me.SendStreamHeader()
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Function HasConnection() As Boolean
        Return Me._userConnection IsNot Nothing
    End Function

    ''' <summary>
    ''' Bytes are dropped when there is no connection, and send errors are swallowed without
    ''' logging.
    ''' </summary>
    Public Overrides Sub Send(b() As Byte)
        Try
            If Me._userConnection IsNot Nothing Then
                Me._userConnection.Send(b)
            End If
        Catch ex As Exception
        End Try
    End Sub


    Public Overloads Sub Send(s As String)
        Try
            Me.Send(Func.StringToBytes(s))
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Overloads Sub Send(el As BELREDOR.Packet.protocol.Element)
        Try
            If Me.IsDebug Then Func.DebugLog(Me.IsDebug, String.Format("Send >> {0}", el.ToString))
            Me.Send(el.ToString)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Protected Overrides Sub OnReceived_Anonymous(s As OMConnection, b() As Byte)
        ' reserved for future.....
    End Sub

    ''' <summary>
    ''' When no server has succeeded yet and untried addresses remain, try the next one and return
    ''' without reporting failure. Otherwise fall through and report ConnectionFailed.
    ''' </summary>
    Protected Overrides Sub OnServerErrorConnecttion(s As Object, e As System.EventArgs)
        Try
            CleanupSession()
            If Me._successIPIndex = -1 Then
                _currentIPIndex += 1  ' move to next ip address
                Dim arr() As String = ServerIPs.Split(";")
                If arr.Length > 1 AndAlso Me._currentIPIndex < arr.Length Then
                    Me.Connect()
                    Return
                End If
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try

        ' This line is outside the Try, and e is expected to be a SocketAsyncEventArgs, whose
        ' SocketError becomes the failure detail.
        Me.ChangeXmppConnectionState(ConnectionState.ConnectionFailed, CType(e, SocketAsyncEventArgs).SocketError.ToString)
    End Sub


    ''' <summary>
    ''' Read Data From User Connection Object
    ''' </summary>
    ''' <param name="b"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnReceived(s As OMConnection, b() As Byte)
        Try
            StreamParser.Push(b, 0, b.Length)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Protected Overrides Sub onDisconnected(s As OMConnection, e As EventArgs)
        Try


            Me.CleanupSession()
            Me.ChangeXmppConnectionState(ConnectionState.Disconnected, "")
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Resets per-session flags and buffers. The parser is cleared, not replaced, so the handlers
    ''' wired in CreateStreamParser stay attached.
    ''' </summary>
    Private Sub CleanupSession()
        Try
            Me.IsRefreshRoster = False
            Me.ReceivedPresense = False

            ' An auth-code error is cleared only when the session had authenticated, so an error
            ' from a failed sign-in survives the cleanup.
            If Me.Authenticated Then Me.IsAuthCodeError = False
            Me.Authenticated = False
            Me.Binded = False
            Me.IsUsersLoaded = False

            If Me.StreamParser IsNot Nothing Then
                Me.StreamParser.Clear()
            End If
            If IqGrabber IsNot Nothing Then IqGrabber.Clear()
            If PresenceGrabber IsNot Nothing Then PresenceGrabber.Clear()

            ' Runs last, after the parser and grabbers have been cleared.
            Me.Dispose()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends only the closing stream tag. The socket stays open until the server ends the stream or
    ''' CloseConnection runs.
    ''' </summary>
    Public Sub Close()
        Try
            Me.Send("</stream:stream>")
            Me.EndConnectionTimer()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disconnected is reported only for an authenticated session. An unauthenticated one just has
    ''' its socket closed.
    ''' </summary>
    Public Overloads Sub CloseConnection()
        Try
            Me.EndConnectionTimer()
            If Me.Authenticated Then
                Me.Authenticated = False
                Me.IsAuthCodeError = False
                Me.onDisconnected(Nothing, Nothing)
            End If
            If Me._userConnection IsNot Nothing Then
                Me._userConnection.CloseConnection()
            End If
        Catch ex As Exception
            Func.AppendFile("CloseConnection", ex)
        End Try
    End Sub

    ''' <summary>
    ''' OnLogin handlers run before the roster is requested. The user list is asked for as a file
    ''' only when the file server port is open.
    ''' </summary>
    Friend Sub RaiseOnLogin()
        Try

            RaiseEvent OnLogin(Me)
            IsUsersAsFile = Func.IsFileServerPortOpen(Me)
            Me.RequestRoster(IsUsersAsFile)

        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Sub RequestRoster(Optional isUsersAsFile As Boolean = False)
        Try
            StartConnectionTimer(5)
            Dim roster As New BELREDOR.Packet.protocol.iq.RosterIq
            roster.Type = IqType.Get
            roster.SetAttribute("userupdateddate", Me.UserUpdatedDate)
            roster.SetAttribute("groupupdateddate", Me.GroupUpdatedDate)
            roster.SetAttribute("refreshdate", Me.RefreshDate)

            ' 1 means the response will come to minified else will come to fully featured
            roster.SetAttribute("minify", "1")
            roster.SetAttribute("syncpersonalmessage", "1") ' set to true to sync personal message

            If isUsersAsFile Then roster.SetAttribute("usersasfile", "1")
            If IsDonotFileAutoDownload Then roster.SetAttribute("nofiledownload", "1")
            ' UsersCount is sent at most once: it is zeroed after being attached, and a value of 0
            ' is never sent.
            If Me.UsersCount > 0 Then roster.SetAttribute("userscount", Me.UsersCount)
            Me.UsersCount = 0
            Me.Send(roster)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the load flags and starts no timeout. The reply carries manualrefresh, which
    ''' OnRosterIQ uses to skip the follow-up request.
    ''' </summary>
    Public Sub RefreshRoster()
        Try
            Me.IsRefreshRoster = True
            Me.IsRosterEnd = False
            Me.ReceivedPresense = False
            Me.IsUsersLoaded = False
            Dim roster As New BELREDOR.Packet.protocol.iq.RosterIq
            roster.Type() = IqType.Get
            roster.SetAttribute("manualrefresh", "1")

            ' 1 means the response will come to minified else will come to fully featured
            roster.SetAttribute("minify", "1")
            Me.Send(roster)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a new stream on the same connection: leftover parser state is discarded before the
    ''' header goes out.
    ''' </summary>
    Friend Sub Reset()
        Try
            System.Console.WriteLine("Reset")
            Me.StreamParser.Clear()
            Me.SendStreamHeader()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Friend Sub FireOnAuthError(e As BELREDOR.Packet.protocol.Element)
        RaiseEvent OnAuthError(Me, e)
    End Sub


    Private Sub InitSaslHandler()
        Try
            If Me.IsTempConnection Then Return
            If _saslHandler Is Nothing Then
                _saslHandler = New SaslHandler(Me)
                AddHandler _saslHandler.OnSaslStart, AddressOf SaslHandler_OnSaslStart
                AddHandler _saslHandler.OnSaslEnd, AddressOf SaslHandler_OnSaslEnd
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub


    Private Sub SaslHandler_OnSaslStart(sender As Object, args As SaslEventArgs)
        Try
            RaiseEvent OnSaslStart(Me, args)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' OnSaslEnd is raised before Authenticated is set, so its handlers still see Authenticated as
    ''' False.
    ''' </summary>
    Private Sub SaslHandler_OnSaslEnd(sender As Object)
        Try
            RaiseEvent OnSaslEnd(Me)
            Me.Authenticated = True
            Me.IsAuthCodeError = False
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Private Sub OnRosterIQ(iq As BELREDOR.Packet.protocol.client.IQ)
        Try

            EndConnectionTimer()
            RaiseEvent OnRoster(Me, iq)
            ' Manual refresh replies stop here. Only a normal roster Result goes on to
            ' RequestPersonalInfo.
            If iq.HasAttribute("manualrefresh") Then
                Return
            End If
            If iq.Type = BELREDOR.Packet.protocol.client.IqType.Result Then
                Me.RequestPersonalInfo()
            End If

        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Sub SendMyPresence()
        Try

            Dim p As New BELREDOR.Packet.protocol.client.Presence
            p.Priority = Me._priority
            Me.Send(p)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Private Sub RequestPersonalInfo()
        Try
            Dim personal As New VcardIq
            personal.Type = IqType.Get
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Private Sub CreateStreamParser()
        StreamParser = New PacketStream
        AddHandler StreamParser.OnStreamStart, AddressOf streamParser_OnStreamStart
        AddHandler StreamParser.OnStreamEnd, AddressOf streamParser_OnStreamEnd
        AddHandler StreamParser.OnStreamElement, AddressOf streamParser_OnStreamElement
    End Sub

    Private Sub streamParser_OnStreamStart(sender As Object, e As BELREDOR.Packet.protocol.Node)
        Try
            RaiseEvent StreamStart(sender, e)
            ' The SASL handler is created on the first stream start before authentication and then
            ' reused. Later streams after sign-in do not touch it.
            If Not Me.Authenticated Then
                    InitSaslHandler()
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try


    End Sub

    Private Sub streamParser_OnStreamEnd(sender As Object, e As BELREDOR.Packet.protocol.Node)
        Try
            RaiseEvent StreamEnd(sender, e)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Private Sub streamParser_OnStreamElement(sender As Object, e As BELREDOR.Packet.protocol.Node)
        Try

            RaiseEvent StreamElement(sender, e)
            If Me.IsDebug Then Func.DebugLog(Me.IsDebug, String.Format("Recv << {0}", e.ToString))
            ' Matches the exact runtime type, so a subclass of these packet types falls through
            ' every case.
            Select Case e.GetType()
                Case GetType(BELREDOR.Packet.protocol.client.IQ)
                    ' OnIq fires for every IQ, before any roster or disco handling below.
                    RaiseEvent OnIq(Me, TryCast(e, BELREDOR.Packet.protocol.client.IQ))
                    Dim iq = TryCast(e, BELREDOR.Packet.protocol.client.IQ)
                    If iq IsNot Nothing AndAlso iq.Query IsNot Nothing Then
                        If TypeOf iq.Query Is BELREDOR.Packet.protocol.iq.Roster Then
                            OnRosterIQ(iq)
                        ElseIf TypeOf iq.Query Is BELREDOR.Packet.protocol.iq.DiscoInfo Then
                            ' Only disco#info requests of type Get are answered, and the reply is
                            ' built from the same IQ.
                            If iq.Type = BELREDOR.Packet.protocol.client.IqType.Get Then
                                Me.SendFeatures(iq)
                            End If
                        End If
                    End If

                Case GetType(BELREDOR.Packet.protocol.client.Message)
                    RaiseEvent OnMessage(Me, TryCast(e, BELREDOR.Packet.protocol.client.Message))

                Case GetType(BELREDOR.Packet.protocol.client.Presence)
                    RaiseEvent OnPresence(Me, TryCast(e, BELREDOR.Packet.protocol.client.Presence))

                Case GetType(BELREDOR.Packet.protocol.stream.Features)
                    EndConnectionTimer()
                    ' Temp connections only report the server features and then close, and they
                    ' never negotiate TLS.
                    If Me.IsTempConnection Then
                        ' temp connection do not need to involved in tls
                        RaiseEvent OnFeatures(Me, TryCast(e, BELREDOR.Packet.protocol.stream.Features))
                        Me.CloseConnection()
                    Else
                        ' start tls here
                        Dim feat = TryCast(e, BELREDOR.Packet.protocol.stream.Features)
                        ' TLS is requested only when the server offers both registration and
                        ' StartTLS. Otherwise nothing is sent and the timer is already stopped, so
                        ' the connection just stays open.
                        If feat.SupportsRegistration AndAlso feat.SupportsStartTls Then
                            ' begin secure
                            Me.ChangeXmppConnectionState(ConnectionState.Securing, "")
                            Me.StartConnectionTimer()
                            Me.Send(New BELREDOR.Packet.protocol.stream.StartTls)

                        End If
                    End If


                ' TLS Authentication
                Case GetType(BELREDOR.Packet.protocol.stream.Proceed)
                    ' Order matters. TLS is started on the socket first, then the parser is
                    ' cleared because a fresh stream begins over the secured link, and the new
                    ' header is sent encrypted.
                    EndConnectionTimer()
                    CType(Me._userConnection, ClientSocket).StartTLS()
                    Me.StreamParser.Clear()
                    Me.SendStreamHeader()
                    Me.ChangeXmppConnectionState(ConnectionState.Authenticating, "")

                Case GetType(BELREDOR.Packet.protocol.Error)
                    RaiseEvent OnStreamError(Me, TryCast(e, BELREDOR.Packet.protocol.Element))

                Case GetType(BELREDOR.Packet.protocol.stream.SASLFailure)
                    RaiseEvent OnAuthError(Me, e)

            End Select

        Catch ex As Exception
            Func.AppendFile("streamParser_OnStreamElement", ex)
        End Try
    End Sub

    Private Sub SendStreamHeader()
        Try
            Dim stream As New BELREDOR.Packet.protocol.client.Stream With {.Prefix = "stream"}
            stream.DefaultNamespace = "jabber:client"
            stream.To = Me.ServerJId
            With stream
                If Me.IsTempConnection Then
                    If Not String.IsNullOrEmpty(Me.TempMessage) Then
                        .SetAttribute("tempmsg", Me.TempMessage)
                    End If
                End If
            End With

            Me.StartConnectionTimer()
            Me.Send(stream)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub


    Private Sub SendFeatures(iq As BELREDOR.Packet.protocol.client.IQ)
        ' <iq type='result' id='disco1' from='foo/pda'>
        Try

            ' Reuses the incoming IQ with its addresses swapped, so the reply keeps the request's
            ' id.
            iq.Swap()
            iq.Type = BELREDOR.Packet.protocol.client.IqType.Result
            iq.Query.AddChild(New BELREDOR.Packet.protocol.iq.DiscoIdentity With {.Namespace = Nothing, .Category = "client", .Type = "pc"})
            iq.Query.AddChild(New BELREDOR.Packet.protocol.iq.DiscoFeature With {.Namespace = Nothing, .Var = "http://jabber.org/protocol/bytestreams"})
            iq.Query.AddChild(New BELREDOR.Packet.protocol.iq.DiscoFeature With {.Namespace = Nothing, .Var = "http://jabber.org/protocol/si"})
            iq.Query.AddChild(New BELREDOR.Packet.protocol.iq.DiscoFeature With {.Namespace = Nothing, .Var = "http://jabber.org/protocol/si/profile/file-transfer"})
            iq.Query.AddChild(New BELREDOR.Packet.protocol.iq.DiscoFeature With {.Namespace = Nothing, .Var = "http://jabber.org/protocol/disco#info"})
            iq.Query.AddChild(New BELREDOR.Packet.protocol.iq.DiscoFeature With {.Namespace = Nothing, .Var = "http://jabber.org/protocol/rosterx"})
            iq.Query.AddChild(New BELREDOR.Packet.protocol.iq.DiscoFeature With {.Namespace = Nothing, .Var = "http://jabber.org/protocol/muc"})
            iq.Query.AddChild(New BELREDOR.Packet.protocol.iq.DiscoFeature With {.Namespace = Nothing, .Var = "http://jabber.org/protocol/chatstates"})
            iq.Query.AddChild(New BELREDOR.Packet.protocol.iq.DiscoFeature With {.Namespace = Nothing, .Var = "urn:xmpp:receipts"})
            iq.Query.AddChild(New BELREDOR.Packet.protocol.iq.DiscoFeature With {.Namespace = Nothing, .Var = "urn:xmpp:message-correct:0"})
            Me.Send(iq)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub


    ''' <summary>
    ''' One-shot timeout: if the expected reply does not arrive in time, the connection is closed.
    ''' The interval is 60000 ms per minute, so RequestRoster's 5 gives 300000 ms. Temp connections
    ''' never get a timer.
    ''' </summary>
    Public Sub StartConnectionTimer(Optional ByVal mins As Integer = 1)
        Try
            ' Stops any running timer first, so at most one timeout is pending. The handshake
            ' chains them: header starts it, Features stops it, StartTLS starts it, Proceed stops
            ' it and the new header starts it again.
            Me.EndConnectionTimer()
            If Me.IsTempConnection Then Return
            _connectionTimer = New Timer
            _connectionTimer.Enabled = True
            _connectionTimer.Interval = (60000 * mins)
            ' Fires once; ConnectionTimerElapsed does not re-arm it.
            _connectionTimer.AutoReset = False
            AddHandler _connectionTimer.Elapsed, AddressOf Me.ConnectionTimerElapsed

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Dropping the reference after disabling lets StartConnectionTimer create a fresh timer each
    ''' time. Calling this with no timer running does nothing.
    ''' </summary>
    Public Sub EndConnectionTimer()
        Try

            If _connectionTimer Is Nothing Then Return
            _connectionTimer.Enabled = False
            _connectionTimer = Nothing


        Catch ex As Exception
        End Try
    End Sub

    Private Sub ConnectionTimerElapsed()
        Try
            Me.EndConnectionTimer()
            Me.CloseConnection()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Needs a SASL handler created by an earlier stream start. Without one, the call fails
    ''' silently.
    ''' </summary>
    Public Sub SuccessAuthenticateCode(code As String)
        Try
            _saslHandler.DoAuthenticateCode(code)
        Catch ex As Exception
        End Try
    End Sub
End Class
