' Handler signature for SASL events that carries SaslEventArgs and the sender.
Imports OM.Packet

Public Delegate Sub SaslEventHandler(sender As Object, args As SaslEventArgs)
