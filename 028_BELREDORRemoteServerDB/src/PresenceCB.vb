' Callback signature that receives a Presence packet, its sender and an extra data object.
Imports OM.Packet.protocol.client

Public Delegate Sub PresenceCB(sender As Object, pres As Presence, data As Object)
