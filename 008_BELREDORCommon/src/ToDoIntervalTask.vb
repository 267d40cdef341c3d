' The plug-ins' delayed work (001 calendar, 021 task): a task runs once, on the plug-in timer's tick
' (PluginServices.OnToDoTimer, one a second) that reaches its interval.

Public Delegate Sub IntervalTaskDelegate()
Public Delegate Sub IntervalTaskArgDelegate(args As String())

Public NotInheritable Class ToDoIntervalTask
    Private Shared ReadOnly _tasks As New Dictionary(Of String, TaskDetail)
    Private Shared _timerHooked As Boolean

    Private Class TaskDetail
        Public Run As Action
        Public Interval As Short
        Public CountDown As Short
    End Class

    ''' <summary>Adding an existing key replaces its task and starts its count again.</summary>
    Public Shared Sub Add(key As String, taskDelegate As IntervalTaskDelegate, interval As Short)
        If taskDelegate Is Nothing Then Return
        AddTask(key, Sub() taskDelegate.Invoke(), interval)
    End Sub

    ''' <summary>The task gets args as texts (a server id passed as a number becomes its text).</summary>
    Public Shared Sub Add(key As String, taskDelegate As IntervalTaskArgDelegate, interval As Short, ParamArray args As Object())
        If taskDelegate Is Nothing Then Return
        Dim texts As String() = args.Select(Function(a) CStr(a)).ToArray()
        AddTask(key, Sub() taskDelegate.Invoke(texts), interval)
    End Sub

    Private Shared Sub AddTask(key As String, run As Action, interval As Short)
        SyncLock _tasks
            _tasks(key) = New TaskDetail With {.Run = run, .Interval = interval}
            If Not _timerHooked Then
                AddHandler BELREDOR.Plugin.PluginServices.OnToDoTimer, AddressOf DoTask
                _timerHooked = True
            End If
        End SyncLock
    End Sub

    Public Shared Function CheckTaskExists(key As String) As Boolean
        SyncLock _tasks
            Return key IsNot Nothing AndAlso _tasks.ContainsKey(key)
        End SyncLock
    End Function

    Public Shared Sub RemoveTask(key As String)
        SyncLock _tasks
            If key IsNot Nothing Then _tasks.Remove(key)
        End SyncLock
    End Sub

    ''' <summary>One tick: each task counts it; a task whose count reaches its interval is removed, then run.</summary>
    Public Shared Sub DoTask()
        Dim due As New List(Of TaskDetail)
        SyncLock _tasks
            For Each key In _tasks.Keys.ToList()
                Dim t = _tasks(key)
                t.CountDown += 1S
                If t.CountDown >= t.Interval Then
                    _tasks.Remove(key)
                    due.Add(t)
                End If
            Next
        End SyncLock
        For Each t In due
            Try
                t.Run()
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        Next
    End Sub

    Public Shared Sub Dispose()
        SyncLock _tasks
            _tasks.Clear()
            If _timerHooked Then
                RemoveHandler BELREDOR.Plugin.PluginServices.OnToDoTimer, AddressOf DoTask
                _timerHooked = False
            End If
        End SyncLock
    End Sub
End Class
