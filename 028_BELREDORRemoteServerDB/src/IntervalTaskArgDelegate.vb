''' <summary>
''' Callback signature for an interval task that takes string arguments.
''' </summary>
Public Delegate Sub IntervalTaskArgDelegate(ByVal args() As String)
