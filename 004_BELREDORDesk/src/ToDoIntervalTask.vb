' Runs one-shot delayed callbacks keyed by name, counted in ticks of the plugin's shared
' OnToDoTimer event. Add stores a task and attaches DoTask to the event when the table holds its
' first entry. Each tick advances every task's counter, then removes and fires those that have
' reached their interval. Once the table is empty the next tick detaches DoTask, so the timer
' stays subscribed only while work is pending.
Imports BELREDOR.Common

Public Class ToDoIntervalTask

#Region "Class Variables"
    Friend Shared _intervalTasks As New Hashtable

#End Region

#Region "Add Task"
    ''' <summary>
    ''' Re-adding an existing key replaces the task and restarts its count. Interval is in ticks: 3
    ''' fires on the third tick after adding, and 0 or less fires on the first.
    ''' </summary>
    Public Shared Sub Add(key As String, taskDelegate As TodDoTimerDelegate, interval As Int16)
        Try

            If taskDelegate Is Nothing Then
                Exit Sub
            End If

            If _intervalTasks.ContainsKey(key) Then
                _intervalTasks.Remove(key)
            End If

            Dim ToDoTask As New ToDoIntervalTaskDetail()
            ToDoTask.TaskDelegate = taskDelegate
            ToDoTask.Interval = interval
            _intervalTasks(key) = ToDoTask

            ' Removing before adding keeps a single subscription, even when a key is replaced
            ' while it is the only entry.
            If _intervalTasks.Count = 1 Then
                RemoveToDoTimer()
                AddToDoTimer()
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Check Task Exists"
    Public Shared Function CheckTaskExists(key As String) As Boolean
        Try

            Return _intervalTasks.ContainsKey(key)

        Catch ex As Exception
        End Try

        Return False
    End Function

#End Region

#Region "Do Task"
    Public Shared Sub DoTask()

        Try

            If _intervalTasks IsNot Nothing AndAlso _intervalTasks.Count > 0 Then
                Dim mytask As ToDoIntervalTaskDetail
                ' Keys are copied first because entries are removed inside the loop, which would
                ' break enumeration of the Hashtable itself.
                Dim mustdeletekeys = New String(_intervalTasks.Keys.Count - 1) {}
                _intervalTasks.Keys.CopyTo(mustdeletekeys, 0)

                For Each key In mustdeletekeys
                    mytask = CType(_intervalTasks.Item(key), ToDoIntervalTaskDetail)

                    If mytask IsNot Nothing Then
                        mytask.CountDown += 1

                        If mytask.CountDown >= mytask.Interval Then
                            ' The task is removed before invoking, so the delegate may re-add the
                            ' same key to schedule itself again.
                            _intervalTasks.Remove(key)
                            mytask.TaskDelegate.Invoke()
                        End If
                    Else
                        _intervalTasks.Remove(key)
                    End If
                Next
            Else
                RemoveToDoTimer()
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub AddToDoTimer()
        Try

            AddHandler BELREDOR.Plugin.PluginServices.OnToDoTimer, AddressOf DoTask
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub RemoveToDoTimer()
        Try

            RemoveHandler BELREDOR.Plugin.PluginServices.OnToDoTimer, AddressOf DoTask
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Dispose"
    Public Shared Sub Dispose()
        Try

            If _intervalTasks IsNot Nothing Then
                _intervalTasks.Clear()
            End If
            RemoveToDoTimer()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Class"
    Private Class ToDoIntervalTaskDetail
        Public TaskDelegate As TodDoTimerDelegate
        Public Interval As Int16
        Public CountDown As Int16
    End Class

#End Region

End Class
