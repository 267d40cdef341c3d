''' <summary>
''' Signature for OnSaslStart handlers, which may change the mechanism choice.
''' </summary>
Public Delegate Sub TSaslEventHandler(ByVal sender As Object, ByVal e As TSaslEventArgs)
