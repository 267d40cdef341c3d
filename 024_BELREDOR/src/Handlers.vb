Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports BELREDOR.Packet.protocol
Imports BELREDOR.ValvaTec

' The element handlers of the client listener that no file held (written from their callers:
' UnauthUser and MultiUser look a handler up by the element's type in HandlerStorage; the contact
' server role, CSActions.ProcessData, answers the elements forwarded to it).

''' <summary>Registers each element type's handler (ASListener.Init runs it once).</summary>
Public Class HandlerFactory
    Public Shared Sub Init()
        HandlerStorage.Register(GetType(client.Stream), AddressOf StreamHandler.ProcessElement)
        HandlerStorage.Register(GetType(stream.StartTls), AddressOf StartTlsHandler.ProcessElement)
        HandlerStorage.Register(GetType(stream.Auth), AddressOf AuthHandler.ProcessElement)
        HandlerStorage.Register(GetType(iq.BindIq), AddressOf BindHandler.ProcessElement)
        HandlerStorage.Register(GetType(iq.SessionIq), AddressOf BindHandler.ProcessSessionElement)
        HandlerStorage.Register(GetType(iq.RosterIq), AddressOf RosterHandler.ProcessElement)
        HandlerStorage.Register(GetType(iq.PubsubIq), AddressOf PubsubHandler.ProcessElement)
        HandlerStorage.Register(GetType(iq.DiscoItemsIq), AddressOf ServiceDiscoItemsHandler.ProcessElement)
        HandlerStorage.Register(GetType(iq.DiscoInfoIq), AddressOf ServiceDiscoInfoHandler.ProcessElement)
        HandlerStorage.Register(GetType(client.IQ), AddressOf IQHandler.ProcessElement)
        HandlerStorage.Register(GetType(advanced.SIIq), AddressOf SIHandler.ProcessElement)
        HandlerStorage.Register(GetType(iq.VcardIq), AddressOf IQHandler.ProcessElement)
        HandlerStorage.Register(GetType(client.Presence), AddressOf PresenceAvailableHandler.ProcessElement)
        HandlerStorage.Register(GetType(client.Message), AddressOf MessageHandler.ProcessElement)
    End Sub
End Class

''' <summary>
''' SASL auth: the contact-server role checks the credentials (CSActions.Login_Process) and answers
''' the session with UserLoginSucceed or UserLoginFail.
''' </summary>
Public Class AuthHandler
    Public Shared Sub ProcessElement(u As XUser, c As XmppConnection, e As stream.Auth)
        Try
            Dim ip As String = c.RemoteEndPoint.Address.ToString
            If Not e.HasAttribute("hostip") Then e.SetAttribute("hostip", ip)
            If Not e.HasAttribute("hostip4") Then e.SetAttribute("hostip4", ip)
            gCSCon.SendToCS(Commands.MESSAGE_TYPE.AUTHFAIL, c.SessionId, e)
        Catch ex As Exception
            Func.AppendFile("AuthHandler", ex)
        End Try
    End Sub
End Class

''' <summary>Resource bind: the connection takes the resource and the contact server learns it.</summary>
Public Class BindHandler
    Public Shared Sub ProcessElement(u As XUser, c As XmppConnection, e As iq.BindIq)
        Try
            Dim mu = CType(u, MultiUser)
            Dim rs As String = If(e.Query Is Nothing OrElse String.IsNullOrEmpty(e.Query.Resource), c.SessionId, e.Query.Resource)
            If e.HasAttribute("sync") Then c.ValidConnection = True
            c.Resource = rs
            c.Jid = New BELREDOR.Packet.Jid(mu.Key & "/" & rs)
            c.Binded = True

            Dim toCS = New iq.BindIq(CType(e, client.IQ))
            toCS.From = c.Jid
            toCS.SetAttribute("sid", c.SessionId)
            gCSCon.SendToCS(toCS)

            CType(e, client.IQ).Query = New iq.Bind(c.Jid)
            c.Send(e.ToResult)
            ' Bound: what is sent to the user from now on (after the bind's answer) reaches this connection too, also
            ' before its client asks for its roster.
            c.ValidConnection = True
        Catch ex As Exception
            Func.AppendFile("BindHandler", ex)
        End Try
    End Sub

    Public Shared Sub ProcessSessionElement(u As XUser, c As XmppConnection, e As iq.SessionIq)
        c.Send(e.ToResult)
    End Sub
End Class

''' <summary>Any other IQ of a signed-in user goes to the contact-server role with its session id.</summary>
Public Class IQHandler
    Public Shared Sub ProcessElement(u As XUser, c As XmppConnection, e As client.IQ)
        Try
            ' The file-transfer relay's stream host (the switching-server role), and the stream hosts of a drive file the
            ' server takes, are answered here.
            If e.HasTo AndAlso e.To.Bare.ToLower() = ServiceDiscoItems.Streamer AndAlso TypeOf e.Query Is advanced.ByteStream Then
                SSActions.SendStreamHost(c, e)
                Return
            End If
            Dim driveStreamHost = DriveFileActions.AnswerDriveFileStreamHosts(e)
            If driveStreamHost IsNot Nothing Then
                c.Send(driveStreamHost)
                Return
            End If
            e.From = If(c.Jid, CType(u, MultiUser).Jid)
            ' A one-to-one or group-file transfer's stream hosts, the stream host used and a decline or cancel (filekey) go through the
            ' switching-server role to the other side, as its offer and accept do (SIHandler); a room's go to the contact role.
            If e.HasTo AndAlso Not e.To.Server.StartsWith("conference.") AndAlso (TypeOf e.Query Is advanced.ByteStream OrElse e.HasAttribute("filekey")) Then
                gSSCon.SendToSS(e)
                Return
            End If
            e.SetAttribute("sid", c.SessionId)
            gCSCon.SendToCS(e)
        Catch ex As Exception
            Func.AppendFile("IQHandler", ex)
        End Try
    End Sub
End Class

''' <summary>Presence of a signed-in user: the contact-server role tells its contacts.</summary>
Public Class PresenceAvailableHandler
    Public Shared Sub ProcessElement(u As XUser, c As XmppConnection, e As client.Presence)
        Try
            e.From = If(c.Jid, CType(u, MultiUser).Jid)
            e.SetAttribute("sid", c.SessionId)
            gCSCon.SendToCS(e)
            CType(u, MultiUser).RaiseStatusChange(e)
        Catch ex As Exception
            Func.AppendFile("PresenceAvailableHandler", ex)
        End Try
    End Sub
End Class

''' <summary>The names of this server's chat-room and file-relay services.</summary>
Public Class ServiceDiscoItems
    Public Shared Property Conference As String
    Public Shared Property Streamer As String

    Public Shared Sub Init()
        Conference = String.Format("conference.{0}", gLOCALIPADDRESS)
        Streamer = String.Format("streamer.{0}", gLOCALIPADDRESS)
    End Sub
End Class

''' <summary>The identities and features each service reports (built once by Init).</summary>
Public Class ServiceDiscoInfoElements
    Public Shared Conference As Element()
    Public Shared Streamer As Element()
    Public Shared Server As Element()

    Public Shared Sub Init()
        Conference = Build({"conference", "text", Nothing}, "vcard-temp", "http://jabber.org/protocol/muc", "http://jabber.org/protocol/disco#items", "http://jabber.org/protocol/disco#info")
        Streamer = Build({"proxy", "bytestreams", "File Transfer Relay"}, "http://jabber.org/protocol/bytestreams")
        Server = Build({"server", "im", Nothing}, "urn:xmpp:time", "jabber:iq:roster", "jabber:iq:version", "jabber:iq:last", "urn:ietf:params:xml:ns:xmpp-session",
                       "urn:ietf:params:xml:ns:xmpp-bind", "urn:ietf:params:xml:ns:xmpp-sasl#c2s", "urn:ietf:params:xml:ns:xmpp-sasl", "urn:ietf:params:xml:ns:xmpp-stanzas",
                       "urn:ietf:params:xml:ns:xmpp-streams", "msgoffline", "vcard-temp", "http://jabber.org/protocol/disco#items", "http://jabber.org/protocol/disco#info", "jabber:client")
    End Sub

    ''' <summary>identity = {category, type, name}, then one feature per var.</summary>
    Private Shared Function Build(identity As String(), ParamArray vars As String()) As Element()
        Dim l As New List(Of Element)
        Dim id As New Element("identity")
        id.SetAttribute("category", identity(0))
        id.SetAttribute("type", identity(1))
        If identity(2) IsNot Nothing Then id.SetAttribute("name", identity(2))
        l.Add(id)
        For Each v In vars
            Dim f As New Element("feature")
            f.SetAttribute("var", v)
            l.Add(f)
        Next
        Return l.ToArray
    End Function
End Class

Public Class ServiceDiscoItemsHandler
    Public Shared Sub ProcessElement(u As XUser, c As XmppConnection, e As iq.DiscoItemsIq)
        e.Swap()
        e.Type = client.IqType.result
        For Each item In {({ServiceDiscoItems.Conference, "Chatroom Service"}), ({ServiceDiscoItems.Streamer, "File Transfer Relay"})}
            Dim x As New Element("item")
            x.SetAttribute("jid", item(0))
            x.SetAttribute("name", item(1))
            e.Query.AddChild(x)
        Next
        c.Send(e)
    End Sub
End Class

Public Class ServiceDiscoInfoHandler
    Public Shared Sub ProcessElement(u As XUser, c As XmppConnection, e As iq.DiscoInfoIq)
        Dim toStr As String = If(e.HasTo, e.To.Bare.ToString().ToLower(), String.Empty)
        If toStr.Contains("@") Then Return
        Dim elements = If(toStr = ServiceDiscoItems.Conference, ServiceDiscoInfoElements.Conference,
                          If(toStr = ServiceDiscoItems.Streamer, ServiceDiscoInfoElements.Streamer, ServiceDiscoInfoElements.Server))
        For Each el In elements
            e.Query.AddChild(DeSerializeElement(el.ToString()))
        Next
        c.Send(e.ToResult)
    End Sub
End Class
