''' <summary>
''' Hands each incoming pubsub IQ straight to gCSCon.SendToCS; the user and connection arguments are
''' not used.
''' </summary>
Public Class PubsubHandler


    Public Shared Sub ProcessElement(ByVal u As BELREDOR.OMUser.XUser, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal e As BELREDOR.Packet.protocol.iq.PubsubIq)
        gCSCon.SendToCS(e)
    End Sub

End Class
