' Handler signature that receives a Presence packet along with its sender.
Imports OM.Packet.protocol.client

Public Delegate Sub PresenceHandler(sender As Object, pres As Presence)
