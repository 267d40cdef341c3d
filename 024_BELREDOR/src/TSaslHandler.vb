Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet.protocol.stream
Imports BELREDOR.Packet.Store
Imports BELREDOR.Packet.protocol.iq
Imports BELREDOR.Packet.protocol.advanced

''' <summary>
''' Drives login after the stream opens: SASL authentication, resource bind, session, server item
''' discovery, then the streamer and byte-stream queries, ending with RaiseOnLogin. An error reply
''' at any IQ step stops the chain without raising login.
''' </summary>
Public Class TSaslHandler
    Dim _xmppClient As TXMPPClient = Nothing
    Dim _mechanism As BELREDOR.Packet.protocol.Mechanism = Nothing

#Region "Events"
    Public Event OnSaslStart As TSaslEventHandler

    Public Event OnSaslEnd As TObjectHandler
#End Region

    Public Sub New(ByVal conn As TXMPPClient)
        _xmppClient = conn
        AddHandler _xmppClient.StreamParser.OnStreamElement, AddressOf OnStreamElement
    End Sub

    ''' <summary>
    ''' Handles each top-level stream element. Exceptions are caught and reported through
    ''' FireOnAuthError, and the connection state stays where it stopped.
    ''' </summary>
    Public Sub OnStreamElement(ByVal sender As Object, ByVal e As Node)
        Try
            'Return If the Secure is on negotation
            If _xmppClient.XmppConnectionState = TConnectionState.Securing OrElse _xmppClient.XmppConnectionState = TConnectionState.StartCompression Then Return

            ' Features start SASL before authentication and resource binding after it. The
            ' Authenticated flag picks the branch.
            If e.[GetType]() = GetType(Features) Then
                Dim streamFeatures As Features = TryCast(e, Features)
                If _xmppClient.Authenticated = False Then
                    Dim saslEvArg As New TSaslEventArgs(streamFeatures.Mechanisms)
                    RaiseEvent OnSaslStart(Me, saslEvArg)
                    ' With Auto on, only PLAIN is chosen. Any other offer, or no mechanism list,
                    ' leaves Mechanism null, and no auth request is sent.
                    If saslEvArg.Auto Then
                        If streamFeatures.Mechanisms IsNot Nothing Then
                            If streamFeatures.Mechanisms.SupportsMechanism(MechanismType.PLAIN) Then
                                saslEvArg.Mechanism = BELREDOR.Packet.protocol.stream.Mechanism.GetMechanismName(MechanismType.PLAIN)
                            Else
                                saslEvArg.Mechanism = Nothing
                            End If
                        Else
                            saslEvArg.Mechanism = Nothing
                        End If
                    End If

                    ' A handler that set Auto to False supplies the name here, and SaslStore must
                    ' know that name.
                    If saslEvArg.Mechanism IsNot Nothing Then
                        _mechanism = SaslStore.GetMechanism(saslEvArg.Mechanism)
                        _mechanism.Username = _xmppClient.Username
                        _mechanism.Password = _xmppClient.Password + vbNullChar + _xmppClient.Password
                        _mechanism.Server = _xmppClient.ServerIP
                        _xmppClient.Send(_mechanism.AuthMessage())
                    End If
                Else
                    ' Binding runs only once per connection, guarded by Binded. The reply goes to
                    ' BindResult through the IQ grabber.
                    If Not _xmppClient.Binded AndAlso _
                     streamFeatures.SupportsBind Then
                        _xmppClient.ChangeXmppConnectionState(TConnectionState.Binding, "")
                        Dim bindiq As New BindIq(client.IqType.[set], _xmppClient.Resource)
                        _xmppClient.TIqGrabber.SendIq(bindiq, AddressOf BindResult, Nothing)
                    End If
                End If
            ElseIf e.[GetType]() = GetType(Challenge) Then
                ' Challenges are ignored unless a mechanism was started and login has not
                ' finished.
                If _mechanism IsNot Nothing AndAlso _
                  Not _xmppClient.Authenticated Then
                    _mechanism.Parse(e)
                End If
            ElseIf e.[GetType]() = GetType(Success) Then
                RaiseEvent OnSaslEnd(sender)
                ' The server may omit Detail, so an empty string is passed to the state change
                ' instead.
                Dim detail As String = CType(e, Element).GetAttribute("Detail")
                If detail Is Nothing Then
                    detail = String.Empty
                End If
                _xmppClient.ChangeXmppConnectionState(TConnectionState.Authenticated, detail)
                _mechanism = Nothing
                ' After this, the next Features element is expected to take the bind branch.
                _xmppClient.Reset()
            ElseIf e.[GetType]() = GetType(SASLFailure) Then
                ' Failure is only reported through FireOnAuthError, and no retry is made.
                _xmppClient.FireOnAuthError(TryCast(e, Element))
            End If
        Catch ex As Exception
            _xmppClient.FireOnAuthError(New Element("failure"))
        End Try
    End Sub

    ''' <summary>
    ''' Binded is set before the session request is sent, so a later Features element does not bind
    ''' again.
    ''' </summary>
    Private Sub BindResult(ByVal sender As Object, ByVal iq As IQ, ByVal data As Object)
        If iq.Type = IqType.result Then
            Dim bindElement As Element = iq.SelectSingleElement(GetType(Bind))
            Dim boundJid As Jid = Nothing
            If bindElement IsNot Nothing Then
                boundJid = (CType(bindElement, Bind)).Jid
            End If
            _xmppClient.ChangeXmppConnectionState(TConnectionState.Binded, boundJid.ToString())
            _xmppClient.Binded = True
            _xmppClient.ChangeXmppConnectionState(TConnectionState.StartSession, "")
            Dim sessioniq As New SessionIq(client.IqType.[set])
            _xmppClient.TIqGrabber.SendIq(sessioniq, AddressOf SessionResult, Nothing)
        ElseIf iq.Type = IqType.[error] Then
        End If
    End Sub

    ''' <summary>
    ''' After the session starts, the server's item list is requested to find the streaming service.
    ''' </summary>
    Private Sub SessionResult(ByVal sender As Object, ByVal iq As IQ, ByVal data As Object)
        If iq.Type = IqType.result Then
            _xmppClient.ChangeXmppConnectionState(TConnectionState.SessionStarted, "")
            _xmppClient.ChangeXmppConnectionState(TConnectionState.RequestDiscoItems, "")
            Dim getdiscoitems As New IQ()
            getdiscoitems.GenerateId()
            getdiscoitems.Type = client.IqType.[get]
            getdiscoitems.[To] = _xmppClient.ServerJId
            getdiscoitems.Query = New Element("query")
            getdiscoitems.Query.Namespace = "http://jabber.org/protocol/disco#items"
            _xmppClient.TIqGrabber.SendIq(getdiscoitems, AddressOf DiscoResult, Nothing)
        ElseIf iq.Type = IqType.[error] Then
        End If
    End Sub

    ''' <summary>
    ''' The first item whose address starts with "streamer." becomes StreamerJID, and later matches
    ''' are ignored.
    ''' </summary>
    Private Sub DiscoResult(ByVal sender As Object, ByVal iq As IQ, ByVal data As Object)
        If iq.Type = IqType.result Then
            _xmppClient.ChangeXmppConnectionState(TConnectionState.ResponseDiscoItems, "")
            Dim items As DiscoItems = TryCast(iq.Query, DiscoItems)
            If items IsNot Nothing Then
                For Each item As DiscoItem In items.GetDiscoItems()
                    If item.Jid.ToString.StartsWith("streamer.") Then
                        _xmppClient.StreamerJID = item.Jid
                        Exit For
                    End If
                Next
            End If
        End If

        ' With no streamer, login completes here, and the streamer and byte-stream steps are
        ' skipped.
        If _xmppClient.StreamerJID Is Nothing Then
            _xmppClient.RaiseOnLogin()
            Return
        End If

        Dim getdiscoinfo As New IQ()
        getdiscoinfo.GenerateId()
        getdiscoinfo.Type = client.IqType.[get]
        getdiscoinfo.To = _xmppClient.StreamerJID
        _xmppClient.ChangeXmppConnectionState(TConnectionState.RequestStreamer, "")
        getdiscoinfo.Query = New Element("query")
        getdiscoinfo.Query.Namespace = "http://jabber.org/protocol/disco#info"
        _xmppClient.TIqGrabber.SendIq(getdiscoinfo, AddressOf StreamerResult, Nothing)
    End Sub

    ''' <summary>
    ''' Byte-stream hosts are requested only when the streamer advertises the bytestreams feature.
    ''' Otherwise login completes now.
    ''' </summary>
    Private Sub StreamerResult(ByVal sender As Object, ByVal iq As IQ, ByVal data As Object)
        If iq.Type = IqType.result Then
            _xmppClient.ChangeXmppConnectionState(TConnectionState.ResponseStreamer, "")

            Dim discoFeatures As DiscoFeature() = TryCast(iq.Query, DiscoInfo).GetFeatures()
            Dim bHasByteSteaming As Boolean = False
            For Each f As DiscoFeature In discoFeatures
                If f.Var = "http://jabber.org/protocol/bytestreams" Then
                    bHasByteSteaming = True
                End If
            Next f

            If bHasByteSteaming Then
                _xmppClient.ChangeXmppConnectionState(TConnectionState.RequestByteStream, "")
                Dim getbytestream As New IQ()
                getbytestream.GenerateId()
                getbytestream.Type = client.IqType.[get]
                getbytestream.To = _xmppClient.StreamerJID
                getbytestream.Query = New Element("query")
                getbytestream.Query.Namespace = "http://jabber.org/protocol/bytestreams"
                _xmppClient.TIqGrabber.SendIq(getbytestream, AddressOf ByteStreamResult, Nothing)
            Else
                _xmppClient.RaiseOnLogin()
            End If
        ElseIf iq.Type = IqType.[error] Then
        End If
    End Sub

    ''' <summary>
    ''' Only the first streamhost is used. An empty host name keeps the previous StreamHost, but the
    ''' port is always taken. Login is raised even when no streamhost is returned.
    ''' </summary>
    Private Sub ByteStreamResult(ByVal sender As Object, ByVal iq As IQ, ByVal data As Object)
        If iq.Type = IqType.result Then
            _xmppClient.ChangeXmppConnectionState(TConnectionState.ResponseByteStream, "")
            If iq.Query.HasTag("streamhost") Then
                Dim host As StreamHost = CType(iq.Query.SelectSingleElement("streamhost"), StreamHost)
                If host IsNot Nothing Then
                    If Not String.IsNullOrEmpty(host.Host) Then
                        _xmppClient.StreamHost = host.Host
                    End If
                    _xmppClient.StreamPort = host.Port
                End If
            End If
            _xmppClient.RaiseOnLogin()
        ElseIf iq.Type = IqType.[error] Then
        End If
    End Sub

End Class
