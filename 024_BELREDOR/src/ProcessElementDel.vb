' Declares a callback signature that takes a user, its connection and one element.
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports BELREDOR.Packet.protocol

Public Delegate Sub ProcessElement(u As XUser, c As XmppConnection, e As Element)
