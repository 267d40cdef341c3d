Imports BELREDOR.Packet.protocol.client

''' <summary>
''' Signature for handlers that receive an IQ stanza along with the object that raised it.
''' </summary>
Public Delegate Sub TIqHandler(ByVal sender As Object, ByVal iq As IQ)
