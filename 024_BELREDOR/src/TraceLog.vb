''' <summary>
''' The server's trace (written from its callers): when gTrace is on, each line goes to the day's
''' trace file in the log folder.
''' </summary>
Public Class TraceLog
    Public Shared Sub Write(ByVal s As String)
        BELREDOR.ValvaTec.Func.AppendFile(s, "Trace_" & Now.ToString("yyyyMMdd") & ".log")
    End Sub
End Class
