''' <summary>
''' Callback signature for any Sub taking three strings and returning nothing.
''' </summary>
Public Delegate Sub OutputProcessTaskDelegate(ByVal arg1 As String, ByVal arg2 As String, ByVal arg3 As String)
