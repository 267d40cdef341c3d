' Forwards roster get requests through gCSCon.SendToCS, stamped with the sender's Jid and the
' session id, and marks the connection valid; other roster IQ types are ignored.
Imports BELREDOR

Public Class RosterHandler
    Public Shared Sub ProcessElement(u As OMUser.XUser, c As OMSockets.XmppConnection, e As Packet.protocol.iq.RosterIq)
        If e.Type = Packet.protocol.client.IqType.get Then
            e.From = CType(u, MultiUser).Jid
            e.SetAttribute("sid", c.SessionId)
            c.ValidConnection = True
            gCSCon.SendToCS(ValvaTec.Commands.MESSAGE_TYPE.IQROSTER, e)
        End If
    End Sub
End Class
