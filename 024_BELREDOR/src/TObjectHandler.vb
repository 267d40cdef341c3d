''' <summary>
''' Signature for events that carry only the sender, such as OnSaslEnd.
''' </summary>
Public Delegate Sub TObjectHandler(ByVal sender As Object)
