Imports BELREDOR.Packet.protocol.client

''' <summary>
''' Same shape as TIqHandler: a sender object and an IQ stanza.
''' </summary>
Public Delegate Sub TPacketHandler(ByVal sender As Object, ByVal iq As IQ)
