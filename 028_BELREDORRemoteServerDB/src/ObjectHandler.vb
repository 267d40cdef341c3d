''' <summary>
''' Handler signature that passes only the sender, with no further arguments.
''' </summary>
Public Delegate Sub ObjectHandler(sender As Object)
