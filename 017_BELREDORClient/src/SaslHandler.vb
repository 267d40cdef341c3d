' Drives login on an XMPP stream from stream features through to the login event. The constructor
' subscribes to the stream parser, and OnStreamElement reacts to Features, Challenge, Success and
' SASLFailure. Before authentication it sends an Auth packet; after authentication it sends a bind
' IQ. Later steps are chained through IqGrabber.SendIq callbacks: bind, session, server item
' discovery, streamer discovery and bytestream hosts, ending in RaiseOnLogin. Every request starts
' the client's connection timer, and every reply handler ends it first. A two-way-authentication
' failure pauses the flow until DoAuthenticateCode sends the code.
Imports System.Text
Imports System.Net
Imports System.Collections.Generic
Imports System.Linq
Imports System.DirectoryServices.AccountManagement
Imports System.IdentityModel.Tokens


Imports OM.Packet.protocol.stream
Imports OM.Packet.Store
Imports OM.Packet
Imports OM.Packet.protocol.client

Public Class SaslHandler
    Private _xmppClient As XMPPClient = Nothing

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Only this constructor subscribes to stream elements; an instance built with the
    ''' parameterless one has no client attached.
    ''' </summary>
    Public Sub New(ByVal conn As XMPPClient)
        _xmppClient = conn

        AddHandler _xmppClient.StreamParser.OnStreamElement, New Action(Of Object, Packet.protocol.Node)(AddressOf OnStreamElement)
    End Sub

    ''' <summary>
    ''' Mechanism object from SaslStore for the current attempt. It is set when an Auth is sent,
    ''' cleared on Success, and checked before a Challenge is parsed.
    ''' </summary>
    Private _mechanism As Packet.protocol.Mechanism = Nothing

    Public Event OnSaslStart As SaslEventHandler
    Public Event OnSaslEnd As ObjectHandler

    Public Sub OnStreamElement(ByVal sender As Object, ByVal e As Packet.protocol.Node)
        Try
            ' Stream elements received while in the Securing or StartCompression state are ignored
            ' by this handler.
            If (_xmppClient.XmppConnectionState = ConnectionState.Securing) OrElse (_xmppClient.XmppConnectionState = ConnectionState.StartCompression) Then Return

            ' GetType Is compares exact runtime types, so a subclass of any of these packet types
            ' matches no branch.
            If e.GetType Is GetType(Packet.protocol.stream.Features) Then
                Dim streamFeatures As Features = TryCast(e, Features)
                ' Features received before authentication start SASL; Features received once
                ' Authenticated is True drive resource binding instead.
                If Not _xmppClient.Authenticated Then
                    Dim sasl As New SaslEventArgs(streamFeatures.Mechanisms)
                    ' The SPN comes from the mechanisms element's krbspn attribute and is kept
                    ' only if its host resolves to the server's address. Otherwise it is empty,
                    ' and CustomAuthMessage requests no Kerberos ticket.
                    _xmppClient.KerberosSpn = If(streamFeatures.Mechanisms IsNot Nothing, GetTrustedKerberosSpn(streamFeatures.Mechanisms.GetAttribute("krbspn"), _xmppClient.ServerIP), String.Empty)
                    ' Handlers may inspect the offered mechanisms and, by clearing Auto, choose
                    ' Mechanism themselves.
                    RaiseEvent OnSaslStart(Me, sasl)
                    ' Automatic choice picks CUSTOM_AUTH if the server offers it, else Nothing, in
                    ' which case no Auth is sent from here.
                    If sasl.Auto Then
                        If streamFeatures.Mechanisms IsNot Nothing Then
                            If streamFeatures.Mechanisms.SupportsMechanism(Packet.protocol.stream.MechanismType.CUSTOM_AUTH) Then
                                sasl.Mechanism = Packet.protocol.stream.Mechanism.GetMechanismName(MechanismType.CUSTOM_AUTH)
                            Else
                                sasl.Mechanism = Nothing
                            End If
                        Else
                            sasl.Mechanism = Nothing
                        End If
                    End If
                    If sasl.Mechanism IsNot Nothing Then
                        ' Whatever name was picked, the Auth packets below always carry
                        ' CUSTOM_AUTH; the stored mechanism object receives the credentials and
                        ' any later Challenges.
                        _mechanism = SaslStore.GetMechanism(sasl.Mechanism)
                        Dim usernametouse As String = _xmppClient.Username
                        ' The flag is reset first so it does not carry over from an earlier login.
                        ' Example: Username 'bob/remotelogout' becomes 'bob', and the flag later
                        ' adds remotelogout=1 to the bind request.
                        _xmppClient.IsRemoteLogout = False
                        If usernametouse.Contains("/remotelogout") Then
                            usernametouse = usernametouse.Replace("/remotelogout", "").Trim
                            _xmppClient.IsRemoteLogout = True
                        End If

                        _mechanism.Username = usernametouse
                        _mechanism.Password = _xmppClient.Password
                        _mechanism.Server = _xmppClient.ServerIP
                        _xmppClient.StartConnectionTimer(1)
                        ' Peer clients identify with their JID, display name and group name
                        ' instead of credentials.
                        If (_xmppClient.IsPeerClient) Then
                            _xmppClient.Send(New Auth(MechanismType.CUSTOM_AUTH, CustomAuthMessage).ToString)
                        Else
                            ' The public CustomAuthMessage packs the credentials and sets IsADSSO
                            ' when the AD name branch is used.
                            Dim authPacket As New Auth(MechanismType.CUSTOM_AUTH, CustomAuthMessage(usernametouse, _xmppClient.Password, _xmppClient.AccessKey, _xmppClient.ADName))
                            If IsCustomClient() Then
                                Dim strBuilder As New StringBuilder
                                ' The os attribute reads 'win^' followed by the application's
                                ' version string.
                                strBuilder.Append("win")
                                strBuilder.Append("^")
                                strBuilder.Append(My.Application.Info.Version.ToString)
                                authPacket.SetAttribute("os", strBuilder.ToString())
                            End If
                            ' The optional attributes below are added only when the matching
                            ' client setting is present.
                            If Not _xmppClient.NeedTwoWayAuthentication Then
                                authPacket.SetAttribute("notwowayauth", "1")
                            End If
                            If Not String.IsNullOrEmpty(_xmppClient.DeviceID) Then
                                authPacket.SetAttribute("deviceid", _xmppClient.DeviceID)
                            End If
                            If Not String.IsNullOrEmpty(_xmppClient.DeviceInfo) Then
                                authPacket.SetAttribute("deviceinfo", _xmppClient.DeviceInfo)
                            End If
                            If _xmppClient.IsTerminalClient Then
                                authPacket.SetAttribute("tclient", "1")
                            End If
                            If _xmppClient.IsKeepMeSignedIn Then
                                authPacket.SetAttribute("keepmesignedin", 1)
                            End If
                            ' sso=1 marks the same case in which CustomAuthMessage sends the AD
                            ' name, plus any Kerberos ticket, in place of a password.
                            If String.IsNullOrEmpty(_xmppClient.Password) AndAlso String.IsNullOrEmpty(_xmppClient.AccessKey) AndAlso Not String.IsNullOrEmpty(_xmppClient.ADName) Then
                                authPacket.SetAttribute("sso", 1)
                            End If
                            _xmppClient.Send(authPacket)
                        End If
                    End If
                Else
                    If Not _xmppClient.Binded Then
                        ' Binding needs the server to offer bind. Features without bind but with
                        ' mechanisms close the connection; Features with neither are left alone.
                        If streamFeatures.SupportsBind Then
                            _xmppClient.ChangeXmppConnectionState(ConnectionState.Binding)
                            _xmppClient.StartConnectionTimer(1)
                            Dim bindIq As New BindIq(IqType.set, _xmppClient.Resource)
                            If _xmppClient.IsRemoteLogout Then
                                ' The attribute name is 'remotelogout', which is the marker text
                                ' without its slash.
                                bindIq.SetAttribute("/remotelogout".Replace("/", ""), "1")
                            End If
                            ' The reply goes to BindResult, which continues the login chain.
                            _xmppClient.IqGrabber.SendIq(bindIq, AddressOf BindResult, Nothing)
                        Else
                            If streamFeatures.Mechanisms IsNot Nothing Then
                                AppendFile("f.SupportsBind Not coming: " & _xmppClient.Authenticated & ", Binded: " & _xmppClient.Binded)
                                _xmppClient.CloseConnection()
                            End If
                        End If
                    End If
                End If
            ElseIf e.GetType Is GetType(Challenge) Then
                ' Challenges are passed on only while an attempt is in progress and not yet
                ' authenticated.
                If _mechanism IsNot Nothing AndAlso Not _xmppClient.Authenticated Then
                    _mechanism.Parse(e)
                End If
            ElseIf e.GetType Is GetType(Success) Then
                Dim response As String
                ' Success ends the timer started when Auth was sent and signals OnSaslEnd before
                ' the state changes.
                _xmppClient.EndConnectionTimer()
                RaiseEvent OnSaslEnd(sender)
                ' The optional Detail attribute goes with the Authenticated state change; a
                ' missing one is passed as an empty string.
                response = CType(e, Packet.protocol.Element).GetAttribute("Detail")
                If response Is Nothing Then
                    response = String.Empty
                End If
                _xmppClient.ChangeXmppConnectionState(ConnectionState.Authenticated, response)
                ' Clearing the mechanism makes any later Challenge ignored until a new Auth is
                ' sent.
                _mechanism = Nothing
                _xmppClient.Reset()
            ElseIf e.GetType Is GetType(SASLFailure) Then
                Dim sf As SASLFailure = TryCast(e, SASLFailure)
                ' Only Not_Authorized with the exact text 'Required Two Way Authentication' is
                ' special. It starts a timer, enters AuthenticateCode with arg1 as detail, and
                ' returns without an auth error to await DoAuthenticateCode. All other failures
                ' reach FireOnAuthError.
                Select Case sf.Condition
                    Case SASLFailureType.Not_Authorized
                        If sf.Value = "Required Two Way Authentication" Then
                            _xmppClient.StartConnectionTimer(4)
                            _xmppClient.ChangeXmppConnectionState(ConnectionState.AuthenticateCode, sf.GetAttribute("arg1"))
                            Return
                        End If
                    Case Else
                End Select
                _xmppClient.FireOnAuthError(TryCast(e, Packet.protocol.Element))
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the SASL payload as NUL, username, NUL, secret, encoded as UTF-8 then Base64. The
    ''' secret is the password, else the access key, else the AD name with an optional Kerberos
    ''' ticket; with all three empty nothing follows the second NUL. Returns Nothing if building
    ''' fails.
    ''' </summary>
    Public Function CustomAuthMessage(ByVal username As String, ByVal passw As String, ByVal accessKey As String, ByVal adName As String, Optional ByVal isTemp As Boolean = False, Optional ByVal tempDeviceID As String = "", Optional ByVal kerberosSpn As String = "") As String
        Try
            Dim ss As String
            ' For the live login (isTemp False), the stored KerberosSpn replaces the argument and
            ' IsADSSO is reset. Temporary payloads leave the client's flags alone and use the
            ' given SPN.
            If Not isTemp Then
                _xmppClient.IsADSSO = False
                kerberosSpn = _xmppClient.KerberosSpn
            End If
            Dim mess As New StringBuilder

            mess.Append(ControlChars.NullChar)
            mess.Append(username)
            mess.Append(ControlChars.NullChar)
            If Not String.IsNullOrEmpty(passw) Then
                mess.Append(passw)
            ElseIf Not String.IsNullOrEmpty(accessKey) Then
                mess.Append(accessKey)
            ElseIf Not String.IsNullOrEmpty(adName) Then
                mess.Append(AddKerberosTicket(adName, kerberosSpn))
                ' In temporary payloads the AD branch appends NUL and '1' as an extra field.
                If isTemp Then
                    mess.Append(ControlChars.NullChar)
                    mess.Append(1)
                Else
                    _xmppClient.IsADSSO = True
                End If
            End If
            ' Temporary payloads end with NUL and the device ID, with one more NUL when adName is
            ' empty. Example: bob, password pw, device d1 gives NUL bob NUL pw NUL NUL d1. AD name
            ' ad with no password or key gives NUL bob NUL ad NUL 1 NUL d1.
            If isTemp Then
                If String.IsNullOrEmpty(adName) Then
                    mess.Append(ControlChars.NullChar)
                End If
                mess.Append(ControlChars.NullChar)
                mess.Append(tempDeviceID)
            End If
            Dim b() As Byte = Encoding.UTF8.GetBytes(mess.ToString())
            ss = Convert.ToBase64String(b, 0, b.Length)
            Return ss
        Catch ex As Exception
            AppendFile(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the AD name alone when there is no SPN or the ticket request fails. Otherwise it
    ''' appends '^KRB5:' and the Base64 Kerberos request for that SPN, giving 'ad^KRB5:' followed by
    ''' the encoded request.
    ''' </summary>
    Private Shared Function AddKerberosTicket(ByVal adName As String, ByVal kerberosSpn As String) As String
        If (String.IsNullOrEmpty(kerberosSpn)) Then
            Return adName
        Else
            Try
                Dim kerberos As New KerberosRequestorSecurityToken(kerberosSpn)
                Return String.Concat(adName, "^KRB5:", Convert.ToBase64String(kerberos.GetRequest()))
            Catch ex As Exception
                AppendFile("Kerberos ticket for " & kerberosSpn, ex)
            End Try
        End If
        Return adName
    End Function

    ''' <summary>
    ''' Returns the SPN only if the host named in it resolves to at least one address the server
    ''' address also resolves to. A mismatch, lookup failure or SPN without a slash gives an empty
    ''' string.
    ''' </summary>
    Private Shared Function GetTrustedKerberosSpn(ByVal spn As String, ByVal serverAddress As String) As String
        Try
            If String.IsNullOrEmpty(spn) OrElse String.IsNullOrEmpty(serverAddress) Then Return String.Empty
            Dim spnComponents As String() = spn.Split("/"c)
            If spnComponents.Length < 2 Then Return String.Empty
            ' Example: 'svc/host1:5222' splits into 'svc' and 'host1:5222', and the host is
            ' 'host1'.
            Dim serverDNSName As String = spnComponents(1).Split(":"c)(0)

            ' Brackets are trimmed so an IPv6 literal such as [::1] can be resolved.
            Dim serverIPAddresses = New List(Of IPAddress)(Dns.GetHostAddresses(serverAddress.Trim("["c, "]"c)))
            ' When the server address is loopback, this machine's own addresses are added, so an
            ' SPN naming the local host still matches.
            If serverIPAddresses.Any(Function(a) IPAddress.IsLoopback(a)) Then
                serverIPAddresses.AddRange(Dns.GetHostAddresses(Dns.GetHostName()))
            End If

            Dim dnsNameIPAddresses As IPAddress() = Dns.GetHostAddresses(serverDNSName)
            If dnsNameIPAddresses.Any(Function(a) serverIPAddresses.Contains(a)) Then
                Return spn
            End If
            AppendFile(String.Format("AD SSO: server Kerberos name {0} does not match server address {1}", spn, serverAddress))
        Catch ex As Exception
            AppendFile("GetTrustedKerberosSpn", ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Peer-client payload: NUL, full JID, NUL, display name, NUL, group name, as UTF-8 Base64.
    ''' Returns Nothing on failure.
    ''' </summary>
    Private Function CustomAuthMessage() As String
        Try
            Dim ss As String
            Dim mess As New StringBuilder

            mess.Append(ControlChars.NullChar)
            mess.Append(_xmppClient.MyJid.ToString)
            mess.Append(ControlChars.NullChar)
            mess.Append(_xmppClient.Displayname)
            mess.Append(ControlChars.NullChar)
            mess.Append(_xmppClient.Groupname)
            Dim b() As Byte = Encoding.UTF8.GetBytes(mess.ToString)
            ss = Convert.ToBase64String(b, 0, b.Length)
            Return ss
        Catch ex As Exception
            AppendFile(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Only a result reply continues the chain; an error or other type just ends the timer.
    ''' </summary>
    Private Sub BindResult(ByVal sender As Object, ByVal iq As IQ, ByVal data As Object)
        _xmppClient.EndConnectionTimer()
        Select Case iq.Type
            Case IqType.result

                Dim eBind As Packet.protocol.Element = iq.SelectSingleElement(GetType(Packet.protocol.iq.Bind))
                Dim boundJid As Packet.Jid = Nothing
                If eBind IsNot Nothing Then
                    boundJid = TryCast(eBind, Packet.protocol.iq.Bind).Jid
                End If
                ' MyJid becomes the JID the server assigned, replacing any earlier value.
                _xmppClient.MyJid = boundJid
                _xmppClient.ChangeXmppConnectionState(ConnectionState.Binded, boundJid.ToString)
                _xmppClient.Binded = True

                ' SessionID is cleared each time, then taken from the IQ's sid attribute when
                ' present; a null value becomes empty.
                _xmppClient.SessionID = String.Empty
                If (iq.HasAttribute("sid")) Then
                    _xmppClient.SessionID = iq.GetAttribute("sid")
                    If _xmppClient.SessionID Is Nothing Then
                        _xmppClient.SessionID = String.Empty
                    End If
                End If

                ' Next step is a session IQ whose reply goes to SessionResult.
                _xmppClient.ChangeXmppConnectionState(ConnectionState.StartSession)
                Dim sessionIq As New Packet.protocol.iq.SessionIq(IqType.set)
                _xmppClient.StartConnectionTimer(1)
                _xmppClient.IqGrabber.SendIq(sessionIq, AddressOf SessionResult, Nothing)

            Case IqType.error

            Case Else

        End Select
    End Sub

    Private Sub SessionResult(ByVal sender As Object, ByVal iq As IQ, ByVal data As Object)
        Dim discoIq As IQ

        _xmppClient.EndConnectionTimer()
        Select Case iq.Type
            Case IqType.result
                ' Two state changes in a row: session started, then a service discovery items
                ' query to the server JID, answered in DiscoResult.
                _xmppClient.ChangeXmppConnectionState(ConnectionState.SessionStarted)
                _xmppClient.ChangeXmppConnectionState(ConnectionState.RequestDiscoItems)
                discoIq = New IQ
                discoIq.GenerateId()
                discoIq.Type = IqType.get
                discoIq.To = _xmppClient.ServerJId
                discoIq.Query = New Packet.protocol.Element("query") With {.Namespace = "http://jabber.org/protocol/disco#items"}
                _xmppClient.StartConnectionTimer(1)
                _xmppClient.IqGrabber.SendIq(discoIq, AddressOf DiscoResult, Nothing)
            Case IqType.error

            Case Else

        End Select
    End Sub

    Private Sub DiscoResult(ByVal sender As Object, ByVal iq As IQ, ByVal data As Object)
        Dim discoIq As IQ
        Dim di As Packet.protocol.iq.DiscoItems
        Dim discoItems As Packet.protocol.iq.DiscoItem()
        Dim ndx As Integer

        _xmppClient.EndConnectionTimer()
        Select Case iq.Type
            Case IqType.result
                _xmppClient.ChangeXmppConnectionState(ConnectionState.ResponseDiscoItems)
                di = TryCast(iq.Query, Packet.protocol.iq.DiscoItems)
                If (di IsNot Nothing) Then
                    discoItems = di.GetDiscoItems()
                    For ndx = 0 To discoItems.Length - 1
                        ' Only the first item whose JID starts with 'streamer.' is stored as
                        ' StreamerJID.
                        If discoItems(ndx).Jid.ToString().StartsWith("streamer.") Then
                            _xmppClient.StreamerJID = discoItems(ndx).Jid
                            Exit For
                        End If
                    Next
                End If
            Case IqType.error

            Case Else

        End Select
        ' This runs for every reply type. Without a StreamerJID the login completes here;
        ' otherwise a discovery info query goes to the streamer and StreamerResult continues. An
        ' error reply therefore still reaches one of these branches, using any StreamerJID set
        ' earlier.
        If (_xmppClient.StreamerJID Is Nothing) Then
            _xmppClient.RaiseOnLogin()
        Else
            discoIq = New IQ
            discoIq.GenerateId()
            discoIq.Type = IqType.get
            discoIq.To = _xmppClient.StreamerJID
            _xmppClient.ChangeXmppConnectionState(ConnectionState.RequestStreamer)
            discoIq.Query = New Packet.protocol.Element("query") With {.Namespace = "http://jabber.org/protocol/disco#info"}
            _xmppClient.StartConnectionTimer(1)
            _xmppClient.IqGrabber.SendIq(discoIq, AddressOf StreamerResult, Nothing)
        End If
    End Sub

    Private Sub StreamerResult(ByVal sender As Object, ByVal iq As IQ, ByVal data As Object)
        Dim discoIq As IQ
        Dim di As Packet.protocol.iq.DiscoInfo
        Dim features As Packet.protocol.iq.DiscoFeature()
        Dim supportByteStream As Boolean

        _xmppClient.EndConnectionTimer()
        Select Case iq.Type
            Case IqType.result
                _xmppClient.ChangeXmppConnectionState(ConnectionState.ResponseStreamer)
                di = TryCast(iq.Query, Packet.protocol.iq.DiscoInfo)
                features = di.GetFeatures()
                For Each df As Packet.protocol.iq.DiscoFeature In features
                    ' Bytestream support is found by a feature var equal to the bytestreams
                    ' namespace. Only then is the streamer asked for its hosts; otherwise login
                    ' completes now.
                    If df.Var = "http://jabber.org/protocol/bytestreams" Then
                        supportByteStream = True
                    End If
                Next
                If supportByteStream Then
                    _xmppClient.ChangeXmppConnectionState(ConnectionState.RequestByteStream)
                    discoIq = New IQ
                    discoIq.GenerateId()
                    discoIq.Type = IqType.get
                    discoIq.To = _xmppClient.StreamerJID
                    discoIq.Query = New Packet.protocol.Element("query") With {.Namespace = "http://jabber.org/protocol/bytestreams"}
                    _xmppClient.StartConnectionTimer(1)
                    _xmppClient.IqGrabber.SendIq(discoIq, AddressOf ByteStreamResult, Nothing)
                Else
                    _xmppClient.RaiseOnLogin()
                End If
            Case IqType.error

            Case Else

        End Select
    End Sub

    Private Sub ByteStreamResult(ByVal sender As Object, ByVal iq As IQ, ByVal data As Object)
        Dim stream As Packet.protocol.advanced.StreamHost
        Dim streams As Packet.protocol.ElementList
        Dim count As Int16
        Dim ndx As Int16

        _xmppClient.EndConnectionTimer()
        Select Case iq.Type
            Case IqType.result
                _xmppClient.ChangeXmppConnectionState(ConnectionState.ResponseByteStream)
                ' Both SSL flags start False so values from an earlier login do not persist.
                _xmppClient.IsSSLStreamFile = False
                _xmppClient.IsFullSSLStreamFile = False
                If iq.Query.HasTag("streamhost") Then
                    streams = iq.Query.SelectElements("streamhost")
                    count = CShort(streams.Count)
                    ndx = 0
                    ' Each entry overwrites StreamPort, and StreamHost when its host is non-empty.
                    ' The loop stops at the first entry marked ssl2 or ssl, so settings come from
                    ' that entry or else the last one. Example: hosts A, B marked ssl, then C
                    ' gives B's port with IsSSLStreamFile True and IsFullSSLStreamFile False.
                    While ndx < count
                        stream = CType(streams(ndx), Packet.protocol.advanced.StreamHost)
                        If stream IsNot Nothing Then
                            If Not String.IsNullOrEmpty(stream.Host) Then
                                _xmppClient.StreamHost = stream.Host
                            End If
                            _xmppClient.StreamPort = stream.Port
                            ' ssl2 sets both flags and is checked before ssl, so an entry carrying
                            ' both counts as full SSL.
                            If stream.HasAttribute("ssl2") Then
                                _xmppClient.IsSSLStreamFile = True
                                _xmppClient.IsFullSSLStreamFile = True
                                Exit While
                            End If
                            If stream.HasAttribute("ssl") Then
                                _xmppClient.IsSSLStreamFile = True
                                Exit While
                            End If
                        End If
                        ndx += CType(1, Int16)
                    End While
                End If
                _xmppClient.RaiseOnLogin()
            Case Packet.protocol.client.IqType.error
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Answers an AuthenticateCode prompt with a second CUSTOM_AUTH Auth. Its payload is the code
    ''' as Base64 UTF-8, and its twowayauthcode attribute is 1.
    ''' </summary>
    Public Sub DoAuthenticateCode(code As String)
        Try
            Dim b() As Byte = Encoding.UTF8.GetBytes(code)
            Dim codeStr As String = Convert.ToBase64String(b, 0, b.Length)
            Dim a As New Auth(MechanismType.CUSTOM_AUTH, codeStr)
            a.SetAttribute("twowayauthcode", "1")
            _xmppClient.Send(a)
        Catch ex As Exception

        End Try
    End Sub

End Class
