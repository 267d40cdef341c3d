''' <summary>
''' Callback that receives a single string key when it is invoked.
''' </summary>
Public Delegate Sub IntervalTaskDelegate(key As String)
