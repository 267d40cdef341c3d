''' <summary> Trace of the traffic of a plug-in's own connection, one file a day in the log folder. </summary>
Public Class TraceLog
    Public Shared Sub Write(ByVal s As String)
        Func.LogData(s, "Trace_" & Now.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & ".log")
    End Sub
    Public Shared Sub Write(ByVal preAppend As String, ByVal b As Byte())
        Write(String.Format("{0}{1}", preAppend, Func.BytesToString(b)))
    End Sub
End Class
