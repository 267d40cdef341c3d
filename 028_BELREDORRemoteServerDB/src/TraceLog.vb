Imports OM.Packet
Imports BELREDOR.Plugin

Public Class TraceLog
    Public Shared Sub Write(ByVal s As String)
        If TRACE = False Then Return
        DebugLog.Write(s) ' 020's DebugLog has no (text, file name) form; the RS_yyyyMMdd.log file waits on it
    End Sub
    Public Shared Sub Write(ByVal preAppend As String, ByVal b() As Byte)
        If TRACE = False Then Return
        Dim s As String = String.Format("{0}{1}", preAppend, Func.BytesToString(b))
        Write(s)
    End Sub

    Public Shared Sub Write(ByVal preAppend As String, ByVal el As protocol.Element)
        If TRACE = False Then Return
        Dim s As String = String.Format("{0}{1}", preAppend, el.ToString)
        Write(s)
    End Sub

End Class
