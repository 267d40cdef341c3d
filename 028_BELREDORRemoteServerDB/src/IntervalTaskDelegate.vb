''' <summary>
''' Callback signature for an interval task that is identified by a string key.
''' </summary>
Public Delegate Sub IntervalTaskDelegate(ByVal key As String)
