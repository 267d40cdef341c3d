''' <summary>
''' Signatures for interval tasks; the Arg variant receives string arguments.
''' </summary>
Public Delegate Sub IntervalTaskDelegate()
Public Delegate Sub IntervalTaskArgDelegate(ByVal args As String())
