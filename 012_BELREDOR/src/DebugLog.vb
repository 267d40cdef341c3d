''' <summary>
''' Error log of the local database layer: one line per entry in BELREDOR.OMDB.log beside this
''' assembly. Logging never throws to the caller.
''' </summary>
Friend NotInheritable Class DebugLog
    Public Shared Sub LogData(ex As Exception)
        LogData("", ex)
    End Sub

    Public Shared Sub LogData(title As String, ex As Exception)
        Try
            If ex Is Nothing Then Return
            SyncLock GetType(DebugLog)
                IO.File.AppendAllText(IO.Path.Combine(AssemblyFolder, "BELREDOR.OMDB.log"), String.Format("{0} {1}: {2}{3}", Now.ToString("s"), title, ex, vbCrLf))
            End SyncLock
        Catch
        End Try
    End Sub

    Friend Shared ReadOnly Property AssemblyFolder As String
        Get
            Return IO.Path.GetDirectoryName(GetType(DebugLog).Assembly.Location)
        End Get
    End Property
End Class

''' <summary>
''' The sync message file beside this assembly; it is dropped when a new log database is created.
''' </summary>
Friend NotInheritable Class SyncMessageLog
    Public Shared Sub DeleteFile()
        Dim path As String = IO.Path.Combine(DebugLog.AssemblyFolder, "SyncMessage.log")
        If IO.File.Exists(path) Then IO.File.Delete(path)
    End Sub
End Class
