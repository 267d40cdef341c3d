''' <summary>
''' Callback signature that reports an exception together with the object that raised it.
''' </summary>
Public Delegate Sub ErrorHandler(ByVal sender As Object, ByVal ex As Exception)
