''' <summary>
''' Machine-wide named mutex that serializes Func's log file appends.
''' </summary>
Class LogMutex
    Public Shared mutexFile As System.Threading.Mutex = New Threading.Mutex(False, "LogMutex")
End Class
