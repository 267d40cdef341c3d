' Routes plugin response messages to handlers by their tasktype attribute, and queues task
' synchronisation on the thread pool. ProcessMessage keeps only this plugin's messages and reads
' the success and source attributes. Each handler parses the optional rsid attribute as a remote
' id, deserializes the JSON body, updates local data through TaskActions, ReminderActions or
' OTProjectTask, and raises TaskEventHandlers events. The Thread* functions pack the sync
' arguments into a Long or a SyncTasksArgs and run SyncTasks, SyncTasksBySource or
' SyncTasksExceptProjects on a worker thread. Every method catches its exceptions and logs them
' through Func.LogData instead of rethrowing.
Imports Newtonsoft.Json
Imports BELREDOR.Common
Imports OM.Packet
Imports OM.Packet.prop
Imports OM.Packet.protocol.client
Imports BELREDOR.Plugin

Public Class MeetingSyncActions
#Region "Messages"
    Public Shared Sub ProcessMessage(msg As BELREDOR.Packet.protocol.client.Message)
        Try

            ' Responses addressed to other plugins are dropped before any attribute is parsed.
            If msg.GetAttribute("pluginid") <> ModRemind.PLUGIN_ID Then Exit Sub
            Dim task_type As String = msg.GetAttribute("tasktype")
            ' A success attribute that CBool cannot convert throws here, so the catch logs it and
            ' no handler runs.
            Dim success As Boolean = CBool(msg.GetAttribute("success"))
            Dim source As String = msg.GetAttribute("source")

            ' OTMAPUSERS, OTTOOMMAPUSERS, SYNCOT and SIGNOUT are matched with no action, and
            ' unknown task types fall through silently.
            Select Case task_type
                Case "TASK"
                    ProcessTaskResponse(success, source, msg)
                Case "PROJECT"
                    ProcessProjectTaskResponse(success, source, msg)
                Case "DELETEDTASK"
                    ProcessSyncDeleteTask(success, source, msg)
                Case "ADDTASK"
                    ProcessAddTaskResponse(success, msg)
                Case "UPDATETASKSTATUS"
                    ProcessUpdateTaskStatusResponse(success, msg)
                Case "UPDATESORTORDER"
                    ProcessUpdateTaskSortOrderResponse(success, msg)
                Case "DELETETASK"
                    ProcessDeleteTaskResponse(success, msg)
                Case "OTMAPUSERS"
                Case "OTTOOMMAPUSERS"
                Case "SYNCOT"
                Case "SIGNIN"
                    ProcessSignInResponse(success, msg)
                Case "SIGNOUT"
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The pending request is looked up by the response Id and removed at once, so a repeated
    ''' response for the same Id finds nothing and exits. On success the request body becomes the
    ''' PostTaskArg that is passed to the event. On failure the response body becomes the error text
    ''' and data stays Nothing.
    ''' </summary>
    Private Shared Sub ProcessAddTaskResponse(isSuccess As Boolean, msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim org_task As BELREDOR.Packet.protocol.client.Message = ToDoTask.GetTask(msg.Id)
            If org_task Is Nothing Then Exit Sub
            ToDoTask.Remove(msg.Id)
            Dim data As PostTaskArg = Nothing
            Dim ex_msg As String = String.Empty

            If isSuccess Then
                data = JsonConvert.DeserializeObject(Of PostTaskArg)(org_task.Body)
                If data Is Nothing Then Exit Sub
                Dim obj As Object = JsonConvert.DeserializeObject(Of Object)(msg.Body)
                If obj Is Nothing Then Exit Sub
                Dim taskid As String = CStr(TaskActions.GetVal(obj, "task_id"))
                ' The server-assigned task_id overwrites the request's taskid; a non-numeric value
                ' makes TryParse set it to 0.
                If Not String.IsNullOrEmpty(taskid) Then Long.TryParse(taskid, data.taskid)
                Select Case data.source
                    ' Only tasks whose source is empty or "ot" get a locally stored reminder.
                    Case "", "ot"
                        Dim reminder_date As Date = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, data.reminderdate).ToLocalTime
                        ' Dates in 1900 or earlier count as "no reminder", matching the 1900-01-01
                        ' default used when reading sync dates.
                        If reminder_date.Year > 1900 Then

                            Dim rsid As Long = 0
                            ' rsid stays 0 when the attribute is absent or not numeric.
                            If msg.HasAttribute("rsid") Then Long.TryParse(msg.GetAttribute("rsid"), rsid)
                            ReminderActions.SaveReminder(data.taskid, CStr(reminder_date), data.taskname, rsid)
                        End If
                End Select
            Else
                ex_msg = msg.Body
            End If
            ' Raised for both outcomes, but the early exits on Nothing above skip it entirely.
            TaskEventHandlers.RaiseAddResponse(isSuccess, data, ex_msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only successful status changes whose source is empty are handled. The task is re-read from
    ''' OTDB by the numeric message Id and pushed to listeners as a one-item reload list.
    ''' </summary>
    Private Shared Sub ProcessUpdateTaskStatusResponse(isSuccess As Boolean, msg As BELREDOR.Packet.protocol.client.Message)
        Try
            'Check if status was changed successfully
            If Not isSuccess Then Exit Sub
            Dim source As String = msg.GetAttribute("source")
            If source <> "" Then Exit Sub
            Dim data As OTProjectTaskArgs = Nothing
            Dim odb As New OTProjectTask
            Dim taskid As Long = 0
            Long.TryParse(msg.Id, taskid)
            Dim rsid As Long = 0
            If msg.HasAttribute("rsid") Then Long.TryParse(msg.GetAttribute("rsid"), rsid)

            ' A non-numeric Id parses to 0, so no reload happens.
            If taskid > 0 Then
                data = odb.GetProjectTask(ModRemind.OTDB, taskid, source, rsid)
                If data IsNot Nothing Then TaskEventHandlers.RaiseReloadTasks(New List(Of OTProjectTaskArgs) From {data}, False, rsid)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub ProcessUpdateTaskSortOrderResponse(isSuccess As Boolean, msg As BELREDOR.Packet.protocol.client.Message)
        Try

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when the body's success field reads "False". The message field holds the task ids,
    ''' which are rebuilt into the same JSON shape that DELETEDTASK sync data has, so
    ''' ParseDeleteTask can remove them locally with remote id 0.
    ''' </summary>
    Private Shared Sub ProcessDeleteTaskResponse(isSuccess As Boolean, msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim obj As Object = JsonConvert.DeserializeObject(Of Object)(msg.Body)
            If obj Is Nothing Then Exit Sub
            ' CStr of a JSON boolean false yields "False", so this check works whether the field
            ' is a boolean or the string "False".
            If CStr(TaskActions.GetVal(obj, "success")) = "False" Then
                Dim taskid As String = CStr(TaskActions.GetVal(obj, "message"))
                Dim source As String = msg.GetAttribute("source")
                ' For example, message "12,15" with source "ot" builds
                ' {"task_ids":[12,15],"source":"ot"}.
                Dim data As Object = JsonConvert.DeserializeObject(Of Object)("{""task_ids"":[" & taskid & "],""source"":""" & source & """}")
                TaskActions.ParseDeleteTask(ModRemind.PHost, ModRemind.OTDB, data, source, 0)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A body that deserializes to a plain string is taken as a server message and reported as a
    ''' disconnected state. Any other body is stored as projects, and the remaining tasks are then
    ''' synced for the same source and remote id.
    ''' </summary>
    Private Shared Sub ProcessProjectTaskResponse(isSuccess As Boolean, source As String, msg As BELREDOR.Packet.protocol.client.Message)
        Try
            If Not isSuccess Then Exit Sub
            Dim obj As Object = JsonConvert.DeserializeObject(Of Object)(msg.Body)
            If obj Is Nothing Then Exit Sub
            Dim remote_id As Long
            If msg.HasAttribute("rsid") Then Long.TryParse(msg.GetAttribute("rsid"), remote_id)

            If obj.GetType().Equals(GetType(String)) Then
                RaiseConnectionState(BELREDOR.Plugin.PluginConnectionState.Disconnected, obj.ToString)
            Else
                TaskActions.ParseProjects(ModRemind.OTDB, obj, remote_id)
                ' Runs after ParseProjects so that the tasks synced next can rely on their
                ' projects already being stored.
                ModRemind.I_SYNC_TASK.SyncTasksExceptProjects(ModRemind.OTDB, source, remote_id)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The cutoff date for incremental parsing comes from the stored sync setting for this source
    ''' and remote id. When that setting is empty, the newest modified date in the task store is
    ''' used instead. A cutoff year of 1900 or earlier marks a first sync.
    ''' </summary>
    Private Shared Sub ProcessTaskResponse(isSuccess As Boolean, source As String, msg As BELREDOR.Packet.protocol.client.Message)
        Try

            If Not isSuccess Then Exit Sub
            Dim obj As Object = JsonConvert.DeserializeObject(Of Object)(msg.Body)
            If obj Is Nothing Then Exit Sub

            Dim remote_id As Long
            If msg.HasAttribute("rsid") Then Long.TryParse(msg.GetAttribute("rsid"), remote_id)
            Dim key As String = New OTSettings().GetSettingValue(ModRemind.OTDB, ModRemind.GetSyncKey(source, remote_id))

            Dim lastDate As Date
            Dim odb As New OTProjectTask
            Dim firstSync As Boolean
            ' Sentinel date; it survives only if GetLastModifiedDate or the conversion returns an
            ' equally early value, which then flags a first sync.
            lastDate = New Date(1900, 1, 1)

            If Not String.IsNullOrEmpty(key) Then
                lastDate = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, key)
            Else
                lastDate = odb.GetLastModifiedDate(ModRemind.OTDB, source, remote_id)
            End If
            If lastDate.Year <= 1900 Then firstSync = True

            ' If ParseTask throws, the catch skips clearing this status and skips restarting the
            ' scheduler.
            ReminderActions.UpdateSyncStatus("Task Updating...")
            TaskActions.ParseTask(ModRemind.OTDB, obj, firstSync, lastDate, remote_id)
            ReminderActions.UpdateSyncStatus("")
            ' The reminder timer is restarted after new tasks are stored, so it picks them up.
            ReminderScheduler.StartTimer()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies server-reported deletions for the response's source and remote id.
    ''' </summary>
    Private Shared Sub ProcessSyncDeleteTask(isSuccess As Boolean, source As String, msg As BELREDOR.Packet.protocol.client.Message)
        Try
            If Not isSuccess Then Exit Sub
            Dim obj As Object = JsonConvert.DeserializeObject(Of Object)(msg.Body)
            If obj Is Nothing Then Exit Sub

            Dim remote_id As Long
            If msg.HasAttribute("rsid") Then Long.TryParse(msg.GetAttribute("rsid"), remote_id)
            TaskActions.ParseDeleteTask(ModRemind.PHost, ModRemind.OTDB, obj, source, remote_id)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' args(0) and args(1) are passed straight through; an array with fewer than two items throws,
    ''' and the exception is logged.
    ''' </summary>
    Private Shared Sub AddUsersToGroupChat(args As String())
        Try
            ModRemind.PHost.AddUsersToGroupChat(args(0), args(1))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub ProcessSignInResponse(isSuccess As Boolean, msg As BELREDOR.Packet.protocol.client.Message)
        Try

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseConnectionState(cState As BELREDOR.Plugin.PluginConnectionState, message As String)
        Try
            TaskEventHandlers.RaiseChangeServerConnectionState(cState, message)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Returns immediately; the remote id is boxed as the work item state and unboxed with CLng on
    ''' the worker thread.
    ''' </summary>
    Public Shared Function ThreadSyncTasks(Optional ByVal remoteServerID As Long = 0) As Object
        Try
            System.Threading.ThreadPool.QueueUserWorkItem(Sub(obj) SyncTasks(CLng(obj)), remoteServerID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Function ThreadSyncTasksBySource(ByVal source As String, Optional ByVal remoteServerID As Long = 0) As Object
        Try
            ' Nothing is normalised to an empty string so that downstream checks against "" treat
            ' it as the default source.
            If source Is Nothing Then source = String.Empty
            System.Threading.ThreadPool.QueueUserWorkItem(Sub(obj) SyncTasksBySource(CType(obj, SyncTasksArgs)), New SyncTasksArgs With {.Source = source, .RemoteServerID = remoteServerID})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Overload for string argument arrays: args(0) is the source and the optional args(1) is the
    ''' remote id, which is 0 when absent or not numeric. An empty array throws, and the exception
    ''' is logged.
    ''' </summary>
    Public Shared Function ThreadSyncTasksBySource(ByVal args As String()) As Object
        Try
            Dim remoteid As Long
            If args.Count > 1 Then Long.TryParse(args(1), remoteid)
            ThreadSyncTasksBySource(args(0), remoteid)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Function ThreadSyncTasksExceptProjects(ByVal source As String, Optional ByVal remoteServerID As Long = 0) As Object
        Try
            ' Normalised for the same reason as in ThreadSyncTasksBySource.
            If source Is Nothing Then source = String.Empty
            System.Threading.ThreadPool.QueueUserWorkItem(Sub(obj) SyncTasksExceptProjects(CType(obj, SyncTasksArgs)), New SyncTasksArgs With {.Source = source, .RemoteServerID = remoteServerID})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Same argument layout as the string-array ThreadSyncTasksBySource overload.
    ''' </summary>
    Public Shared Function ThreadSyncTasksExceptProjects(ByVal args As String()) As Object
        Try
            Dim remoteid As Long
            If args.Count > 1 Then Long.TryParse(args(1), remoteid)
            ThreadSyncTasksExceptProjects(args(0), remoteid)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Sub SyncTasks(ByVal remoteServerID As Long)
        Try
            ' The handler is attached before the sync starts so that BeforeSyncTasks events raised
            ' during it are received.
            AddHandlers()
            ModRemind.I_SYNC_TASK.SyncTasks(ModRemind.OTDB, remoteServerID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SyncTasksBySource(ByVal args As SyncTasksArgs)
        Try
            AddHandlers()
            ModRemind.I_SYNC_TASK.SyncTasksBySource(ModRemind.OTDB, args.Source, args.RemoteServerID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub AddHandlers()
        Try
            ' Removing first keeps a single subscription no matter how many syncs run; removing a
            ' handler that is not attached has no effect.
            RemoveHandler TaskEventHandlers.BeforeSyncTasks, AddressOf OnBeforeSyncTasks
            AddHandler TaskEventHandlers.BeforeSyncTasks, AddressOf OnBeforeSyncTasks
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The pending interval task for the key is dropped before a sync, so it cannot run alongside
    ''' it.
    ''' </summary>
    Private Shared Sub OnBeforeSyncTasks(ByVal key As String)
        Try
            ToDoIntervalTask.RemoveTask(key)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SyncTasksExceptProjects(ByVal args As SyncTasksArgs)
        Try
            ' Unlike the other two sync entry points, this one does not attach the BeforeSyncTasks
            ' handler.
            ModRemind.I_SYNC_TASK.SyncTasksExceptProjects(ModRemind.OTDB, args.Source, args.RemoteServerID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
