Namespace BELREDOR.Plugin
''' <summary>Error log of the plug-in library, beside its assembly (built in both contract assemblies; 027 calls it).</summary>
Public NotInheritable Class DebugLog
    Private Shared ReadOnly _lock As New Object

    Public Shared Sub Write(s As String)
        Try
            Dim logPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(DebugLog).Assembly.Location), "BELREDOR.Plugin.log")
            SyncLock _lock
                IO.File.AppendAllText(logPath, String.Format("{0}:{1}{2}", Now(), s, Environment.NewLine))
            End SyncLock
        Catch
        End Try
    End Sub

    Public Shared Sub Write(ex As Exception)
        Write("", ex)
    End Sub

    Public Shared Sub Write(title As String, ex As Exception)
        If ex Is Nothing Then Return
        Write(String.Format("{0}: {1}{2}{3}", title, ex.Message, vbCrLf, ex.StackTrace))
    End Sub
End Class
End Namespace
