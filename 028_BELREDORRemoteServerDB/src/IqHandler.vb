' Handler signature that receives an IQ packet along with its sender.
Imports OM.Packet.protocol.client

Public Delegate Sub IqHandler(sender As Object, iq As IQ)
