''' <summary>
''' Carries a sync source and remote server id to a thread-pool worker.
''' </summary>
Public Class SyncTasksArgs
    Public Source As String
    Public RemoteServerID As Long
End Class
