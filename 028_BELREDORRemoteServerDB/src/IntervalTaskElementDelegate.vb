''' <summary>
''' Callback signature for an interval task that gets a LocalUser and a client Message.
''' </summary>
Public Delegate Sub IntervalTaskElementDelegate(ByVal U As LocalUser, ByVal ele As BELREDOR.Packet.protocol.client.Message)
