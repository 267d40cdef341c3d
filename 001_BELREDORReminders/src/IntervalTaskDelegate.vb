''' <summary>
''' Callback signatures for interval tasks: one takes no arguments, one takes a string array.
''' </summary>
Public Delegate Sub IntervalTaskDelegate()
Public Delegate Sub IntervalTaskArgDelegate(args() As String)
