''' <summary>Switches shared by the server libraries.</summary>
Public Module Constants
    ''' <summary>Writes connection traces to the log when True.</summary>
    Public TRACE_LOG As Boolean = False
End Module
