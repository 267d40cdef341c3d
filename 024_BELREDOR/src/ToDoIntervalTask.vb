Imports BELREDOR.ValvaTec

Public Class ToDoIntervalTask

    Friend Shared _intervalTasks As New Hashtable

    ''' <summary>
    ''' Does nothing when the delegate is Nothing. Adding an existing key replaces its entry, so the
    ''' countdown restarts at zero. Every successful add starts the timer.
    ''' </summary>
    Public Shared Sub Add(key As String, taskDelegate As IntervalTaskDelegate, interval As Short)
        Try
            If taskDelegate Is Nothing Then
                Return
            Else
                ' To prevent same key will not be set in the hash table
                If _intervalTasks.ContainsKey(key) Then _intervalTasks.Remove(key)

                Dim todointerval As ToDoIntervalTaskDetail = New ToDoIntervalTaskDetail

                todointerval.TaskDelegate = taskDelegate
                todointerval.Interval = interval
                todointerval.Key = key
                _intervalTasks(key) = todointerval

                ToDoTimer.StartTimer()
            End If
        Catch ex As Exception
            AppendLog("ToDoIntervalTask-Add", ex)
        End Try
    End Sub

    ''' <summary>
    ''' On each call, adds 1 to every task's CountDown. A task is removed and invoked once with its
    ''' key when CountDown reaches Interval. For example, a task with Interval 3 runs on the third
    ''' call after it is added, and Interval 0 or 1 runs on the next call. Keys are copied to an
    ''' array first, so removing entries, or a delegate adding new ones, does not disturb the loop.
    ''' </summary>
    Public Shared Sub DoTask()
        Try
            If Not _intervalTasks Is Nothing AndAlso _intervalTasks.Count > 0 Then
                Dim todointerval As ToDoIntervalTaskDetail

                Dim lst As String() = New String(_intervalTasks.Keys.Count - 1) {}

                _intervalTasks.Keys.CopyTo(lst, 0)

                For Each key As String In lst
                    todointerval = _intervalTasks(key)

                    If Not todointerval Is Nothing Then
                        todointerval.CountDown += 1

                        If todointerval.CountDown >= todointerval.Interval Then
                            ' Removed before the delegate runs, so a delegate that re-adds the
                            ' same key keeps its new entry.
                            _intervalTasks.Remove(key)

                            If gTrace Then TraceLog.Write("ToDoIntervalTask-DoTask: " & key)

                            todointerval.TaskDelegate.Invoke(todointerval.Key)
                        End If
                    Else
                        _intervalTasks.Remove(key)
                    End If
                Next key
            Else
                If gTrace Then TraceLog.Write("ToDoIntervalTask-DoTask-StopTimer")

                ' The timer stops only on a call that finds the table empty, which is one tick
                ' after the last task fires.
                ToDoTimer.StopTimer()
            End If
        Catch ex As Exception
            AppendLog("ToDoIntervalTask-DoTask", ex)
        End Try
    End Sub

    Public Shared Function DoTaskCount() As Short
        Try
            If _intervalTasks Is Nothing Then
                Return 0
            Else
                Return _intervalTasks.Count
            End If
        Catch ex As Exception
            AppendLog("ToDoIntervalTask-DoTaskCount", ex)
        End Try
    End Function

    Private Class ToDoIntervalTaskDetail
        Public TaskDelegate As IntervalTaskDelegate
        Public Interval As Short
        Public CountDown As Short
        Public Key As String
    End Class
End Class
