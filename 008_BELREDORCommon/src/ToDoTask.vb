' The plug-ins' pending requests (001 calendar, 021 task): what was sent, kept under its message id
' (or another key) until the answer arrives.

Public NotInheritable Class ToDoTask
    Private Shared ReadOnly _tasks As New Dictionary(Of String, Object)

    ''' <summary>Adding an existing key replaces what it holds.</summary>
    Public Shared Sub Add(key As String, task As Object)
        SyncLock _tasks
            _tasks(key) = task
        End SyncLock
    End Sub

    Public Shared Function CheckTaskExists(key As String) As Boolean
        SyncLock _tasks
            Return key IsNot Nothing AndAlso _tasks.ContainsKey(key)
        End SyncLock
    End Function

    ''' <summary>What the key holds (a request message, a list of tasks ...), or Nothing.</summary>
    Public Shared Function GetTask(key As String) As Object
        SyncLock _tasks
            Dim task As Object = Nothing
            If key IsNot Nothing Then _tasks.TryGetValue(key, task)
            Return task
        End SyncLock
    End Function

    Public Shared Function GetTaskList(key As String) As Object
        Return GetTask(key)
    End Function

    Public Shared Sub Remove(key As String)
        SyncLock _tasks
            If key IsNot Nothing Then _tasks.Remove(key)
        End SyncLock
    End Sub

    Public Shared Sub Dispose()
        SyncLock _tasks
            _tasks.Clear()
        End SyncLock
    End Sub
End Class
