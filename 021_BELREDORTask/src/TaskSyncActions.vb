Imports Newtonsoft.Json
Imports BELREDOR.User

''' <summary>
''' The task plug-in's side of the built-in sync: its sync object (020 TaskActions), and the server's answers to
''' its sync requests (command OTTASK_SYNC, attribute tasktype) stored in the task database.
''' </summary>
Public Class TaskSyncActions
    Public Shared Function GetBuiltInSyncTask() As ITaskSync
        Return TaskActions.GetBuiltInSyncTask(PLUGIN_HOST, PLUGIN_ID)
    End Function

    Public Shared Sub ProcessMessage(msg As client.Message)
        Try
            ' Answers to every plug-in arrive under this command; only this plug-in's are read.
            If msg.GetAttribute("pluginid") <> PLUGIN_ID Then Exit Sub
            Dim success As Boolean = CBool(msg.GetAttribute("success"))
            Dim source As String = msg.GetAttribute("source")
            Dim rsid As Long
            If msg.HasAttribute("rsid") Then Long.TryParse(msg.GetAttribute("rsid"), rsid)
            Select Case msg.GetAttribute("tasktype")
                Case "TASK"
                    If Not success Then Exit Sub
                    Dim lastDate As Date = New OTProjectTask().GetLastModifiedDate(OTDB, source, rsid)
                    Dim key As String = New OTSettings().GetSettingValue(OTDB, TaskActions.GetSyncKey(source, rsid))
                    If Not String.IsNullOrEmpty(key) Then Date.TryParse(key, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, lastDate)
                    Actions.UpdateSyncStatus("Task Updating...")
                    TaskActions.ParseTask(OTDB, JsonConvert.DeserializeObject(Of Object)(msg.Body), lastDate.Year <= 1900, lastDate, rsid)
                    Actions.UpdateSyncStatus("")
                Case "PROJECT"
                    If Not success Then Exit Sub
                    Dim obj As Object = JsonConvert.DeserializeObject(Of Object)(msg.Body)
                    ' A plain string answer is the server's error text.
                    If TypeOf obj Is String Then
                        TaskEventHandlers.RaiseChangeServerConnectionState(PluginConnectionState.Disconnected, CStr(obj))
                    Else
                        TaskActions.ParseProjects(OTDB, obj, rsid)
                        I_SYNC_TASK.SyncTasksExceptProjects(OTDB, source, rsid)
                    End If
                Case "DELETEDTASK"
                    If success Then TaskActions.ParseDeleteTask(PLUGIN_HOST, OTDB, JsonConvert.DeserializeObject(Of Object)(msg.Body), source, rsid)
                Case "ADDTASK"
                    ProcessAddTaskResponse(success, msg)
                Case "UPDATETASKSTATUS"
                    Actions.OnUpdateTaskStatusResponse(msg.Id, success)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The task sent is the pending request's body; the answer brings the server's task id.</summary>
    Private Shared Sub ProcessAddTaskResponse(success As Boolean, msg As client.Message)
        Dim request As client.Message = ToDoTask.GetTask(msg.Id)
        If request Is Nothing Then Exit Sub
        ToDoTask.Remove(msg.Id)
        Dim data As PostTaskArg = Nothing
        If success Then
            data = JsonConvert.DeserializeObject(Of PostTaskArg)(request.Body)
            Dim taskID As String = CStr(TaskActions.GetVal(JsonConvert.DeserializeObject(Of Object)(msg.Body), "task_id"))
            If data IsNot Nothing AndAlso Not String.IsNullOrEmpty(taskID) Then Long.TryParse(taskID, data.taskid)
        End If
        TaskEventHandlers.RaiseAddResponse(success, data, If(success, String.Empty, msg.Body))
    End Sub
End Class

''' <summary>Twice a day, removes from the task database the tasks closed more than 30 days ago.</summary>
Public Class TaskDeleteTimer
    Private Shared _timer As Timers.Timer

    Public Shared Sub StartTimer()
        Try
            If _timer IsNot Nothing Then Exit Sub
            _timer = New Timers.Timer(12 * 60 * 60 * 1000)
            AddHandler _timer.Elapsed, Sub() DeleteClosedTasks()
            _timer.Enabled = True
            DeleteClosedTasks()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub StopTimer()
        If _timer Is Nothing Then Exit Sub
        _timer.Enabled = False
        _timer = Nothing
    End Sub

    Private Shared Sub DeleteClosedTasks()
        Try
            Call New OTProjectTask().DeleteClosedTasks(OTDB, 30)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
