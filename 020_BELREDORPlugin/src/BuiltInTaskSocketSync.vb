' Sends task and project sync requests to the server as plug-in chat messages. Each public
' ITaskSync member fills an argument object, serializes it to JSON with Json.NET and passes it to
' SendTaskMessage along with a task type such as ADDTASK, TASK or DELETEDTASK. SendTaskMessage
' wraps that JSON in a PLUGIN message, raises a before-send event and sends it through
' UserServices. No member waits for a reply, so the members that return lists return fixed values.
' Incremental syncs take their starting date from local project or task data or a stored setting,
' and any year of 1900 or earlier means no date.
Imports System.Threading
Imports Newtonsoft.Json
Imports BELREDOR.Packet.Protocol
Imports BELREDOR.Packet.protocol.client
Imports MessageType = BELREDOR.Packet.protocol.client.MessageType
Imports BELREDOR.User

Namespace BELREDOR.Plugin
''' <summary>The built-in task sync over chat messages to the server (mt=5, cmd=118, tasktype ...). The answers are read by the
''' task plug-in (021 TaskSyncActions.ProcessMessage).</summary>
Public Class BuiltInTaskSocketSync
    Implements ITaskSync

    ''' <summary>
    ''' Supplies translated UI text and the authentication check, and is handed to the group-chat
    ''' worker that AddTask queues.
    ''' </summary>
    Public Property PluginHost As IPluginHost Implements ITaskSync.PluginHost

    ''' <summary>
    ''' Sent as the pluginid attribute of every message and passed to the before-send event, so it
    ''' must be set before any sync call.
    ''' </summary>
    Public Property PluginID As String Implements ITaskSync.PluginID

    Public Property OTUrl As String Implements ITaskSync.OTUrl

    Public Property OTToken As String Implements ITaskSync.OTToken

    Public Property OTUserID As Long Implements ITaskSync.OTUserID

    Public Sub Login(ByVal arg As LoginRequestArg) Implements ITaskSync.Login
    End Sub

    Public Sub Logout() Implements ITaskSync.Logout
        Dim syncFinalTaskArg As New SyncFinalTaskArg()
        syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUserID()
        SendTaskMessage("SIGNOUT", JsonConvert.SerializeObject(syncFinalTaskArg))
    End Sub

    ''' <summary>
    ''' Always returns False.
    ''' </summary>
    Public Function ShowLogin() As Boolean Implements ITaskSync.ShowLogin
        ShowLogin = False
    End Function

    ''' <summary>
    ''' Builds a PostTaskArg from the parameters and sends it as ADDTASK. For an existing task it
    ''' first queues a background group-chat membership update. Errors are logged and swallowed, so
    ''' taskid and errorMessage are never changed here even though they are ByRef.
    ''' </summary>
    Public Sub AddTask(OTDB As OTDatabase, userid As Long, ByRef taskid As Long, source As String, taskname As String, startdate As String, enddate As String,
                       taskstatusid As Long, assigneeid As Long, followers As String, projectid As Long, projectname As String, percentageCompleted As Short,
                       taskPriority As Short, description As String, isClosed As Short, ByRef errorMessage As String, Optional assigneename As String = "", Optional groupchatkey As String = "",
                       Optional attachmentfiles As String = "", Optional repeat As String = "", Optional duration As Long = 0,
                       Optional reminderdate As String = "", Optional duplicategroupchatkey As String = "", Optional remoteServerID As Long = 0, Optional createdBy As Long = 0, Optional notifyMsg As String = "", Optional notes As String = "") Implements ITaskSync.AddTask

        Try
            Dim ptaskArg As New PostTaskArg

            ' Drops one trailing comma, so "4,9," becomes "4,9"; a doubled trailing comma keeps
            ' one.
            If Not String.IsNullOrEmpty(followers) Then
                If followers.EndsWith(",") Then
                    followers = Left(followers, followers.Length - 1)
                End If
            End If

            ' Missing dates become 1900-01-01 so that CDate below does not fail on an empty
            ' string. IsValidTask later skips the date comparison for any year of 1900 or earlier.
            If String.IsNullOrEmpty(startdate) Then
                startdate = "1900-01-01"
            End If

            If String.IsNullOrEmpty(enddate) Then
                enddate = "1900-01-01"
            End If

            ptaskArg.userid = userid
            ptaskArg.taskid = taskid
            ptaskArg.taskname = taskname
            ' Local dates are converted to UTC before formatting. In a zone east of UTC,
            ' 1900-01-01 00:00 becomes 1899-12-31, which still counts as no date.
            ptaskArg.startdate = StandardDateFormat(CDate(startdate).ToUniversalTime)
            ptaskArg.enddate = StandardDateFormat(CDate(enddate).ToUniversalTime)
            ptaskArg.taskstatusid = taskstatusid
            ptaskArg.assigneeid = assigneeid
            ptaskArg.followers = followers
            ptaskArg.projectid = projectid
            ptaskArg.projectname = projectname
            ptaskArg.percentagecomplete = percentageCompleted
            ptaskArg.taskpriority = taskPriority
            ptaskArg.description = description
            ptaskArg.isclosed = isClosed
            ptaskArg.source = source
            ptaskArg.assigneename = assigneename
            ptaskArg.groupchatkey = groupchatkey
            ptaskArg.repeat = repeat
            ptaskArg.duration = duration
            ptaskArg.reminderdate = reminderdate
            ptaskArg.notifymsg = notifyMsg
            ptaskArg.notes = notes
            ptaskArg.createdby = createdBy

            ' The membership update runs on a thread-pool thread at the same time as the ADDTASK
            ' send below, so the two can finish in either order. It is queued before validation
            ' and therefore also runs when IsValidTask rejects the task.
            If taskid > 0 Then

                Dim addDeleteUserInGroupArg As New AddDeleteUserInGroupArgs
                Dim oTProjectTaskUsers As New OTProjectTaskUsers

                ' The existing users of this one task are read from the local database before
                ' queueing, so the worker gets the state as it was before this change.
                addDeleteUserInGroupArg.ProjectTaskUserArg = oTProjectTaskUsers.GetProjectTaskUsers(OTDB, New Long() {ptaskArg.taskid}, ptaskArg.source, remoteServerID)
                addDeleteUserInGroupArg.PTaskArg = ptaskArg
                addDeleteUserInGroupArg.ProjectID = projectid
                addDeleteUserInGroupArg.OTDB = OTDB
                addDeleteUserInGroupArg.PluginHost = Me.PluginHost
                addDeleteUserInGroupArg.ISyncTask = Me

                ThreadPool.QueueUserWorkItem(AddressOf TaskActions.AddDeleteUserInGroupChat, addDeleteUserInGroupArg)

            End If

            If IsValidTask(ptaskArg) Then
                SendTaskMessage("ADDTASK", JsonConvert.SerializeObject(ptaskArg))
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only when both dates are real (after 1900) and the start is later than the due
    ''' date. In that case it raises a failed add response with a translated message instead of
    ''' sending. If parsing throws, the error is logged and the result stays True.
    ''' </summary>
    Private Function IsValidTask(pTaskArg As PostTaskArg) As Boolean
        Dim result As Boolean = True
        Dim validationMessage As String = String.Empty

        Try
            If Not String.IsNullOrEmpty(pTaskArg.startdate) AndAlso Not String.IsNullOrEmpty(pTaskArg.enddate) Then
                ' These strings come from StandardDateFormat, so CDate must be able to read that
                ' format back.
                Dim sDate As Date = CDate(pTaskArg.startdate)
                Dim eDate As Date = CDate(pTaskArg.enddate)

                If sDate.Year > 1900 AndAlso eDate.Year > 1900 AndAlso sDate > eDate Then
                    validationMessage = PluginHost.ConvertTextLanguage("Due date should not be lower than Start date")
                    result = False
                End If
            End If


            If result = False AndAlso Not String.IsNullOrEmpty(validationMessage) Then
                TaskEventHandlers.RaiseAddResponse(False, Nothing, validationMessage)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return result
    End Function

    Public Sub UpdateTaskStatus(OTDB As OTDatabase, pTaskArg As PutTaskStatusArg, Optional remoteServerID As Long = 0) Implements ITaskSync.UpdateTaskStatus
        Try
            SendTaskMessage("UPDATETASKSTATUS", JsonConvert.SerializeObject(pTaskArg))

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub UpdateTaskSortOrder(pTaskArg As PutTaskSortOrderArg, Optional remoteServerID As Long = 0) Implements ITaskSync.UpdateTaskSortOrder

        Try
            SendTaskMessage("UPDATESORTORDER", JsonConvert.SerializeObject(pTaskArg))

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub DeleteTask(OTDB As OTDatabase, userID As Long, deleteTasks As String, source As String, projectID As Long, Optional groupchatKey As String = "", Optional remoteServerID As Long = 0) Implements ITaskSync.DeleteTask
        Try
            Dim taskDeleteArg = New TaskDeleteArg()
            taskDeleteArg.userid = userID
            ' Val reads only the leading number, so "12,15" gives 12 and an empty string gives 0.
            ' Only one task id is sent.
            taskDeleteArg.taskid = CLng(Val(deleteTasks))
            taskDeleteArg.source = source
            taskDeleteArg.projectid = projectID
            taskDeleteArg.groupchatKey = groupchatKey
            SendTaskMessage("DELETETASK", JsonConvert.SerializeObject(taskDeleteArg))

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes an empty source, so the sync covers all sources.
    ''' </summary>
    Public Sub SyncTasks(OTDB As OTDatabase, Optional remoteServerID As Long = 0) Implements ITaskSync.SyncTasks
        SyncTasksBySource(OTDB, String.Empty, remoteServerID)
    End Sub

    ''' <summary>
    ''' Only the PROJECT request is sent from here. Its date is the latest modification found in
    ''' local project data for this source and server.
    ''' </summary>
    Public Sub SyncTasksBySource(OTDB As OTDatabase, source As String, Optional remoteServerID As Long = 0) Implements ITaskSync.SyncTasksBySource
        Try
            RaiseUpdateSyncStatus(PluginHost.ConvertTextLanguage("Sync") & "...")

            Dim otProject = New OTProject()

            ' Cancels any pending interval sync for this source and server, for example "TASKSYNC__0"
            ' when the source is empty, before a new request is sent.
            RaiseBeforeSyncTasks(String.Format("TASKSYNC_{0}_{1}", source, remoteServerID))

            Dim taskLastModifiedDate = otProject.GetLastModifiedDate(OTDB, source, remoteServerID)

            Dim syncTaskArg = New SyncTaskArg With {.TaskLastModifiedDate = taskLastModifiedDate, .Source = source, .OTDB = OTDB, .RemoteServerID = remoteServerID}

            SyncProjectsWithServer(syncTaskArg, remoteServerID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub SyncTasksExceptProjects(OTDB As OTDatabase, source As String, Optional remoteServerID As Long = 0) Implements ITaskSync.SyncTasksExceptProjects
        Try
            RaiseUpdateSyncStatus(PluginHost.ConvertTextLanguage("Sync") & "...")

            Dim otSettings As New OTSettings
            ' A stored sync date takes priority. Only when none is stored is the latest local task
            ' modification date used instead.
            Dim lastTasksyncValue As String = otSettings.GetSettingValue(OTDB, GetSyncKey(source, remoteServerID))
            Dim taskLastModifiedDate As Date

            Dim otProjectTask As New OTProjectTask
            ' Both branches below overwrite this value, so it takes effect only if neither assigns
            ' it.
            taskLastModifiedDate = #1/1/1900#
            If Not String.IsNullOrEmpty(lastTasksyncValue) Then
                taskLastModifiedDate = CDate(lastTasksyncValue)
            Else
                taskLastModifiedDate = otProjectTask.GetLastModifiedDate(OTDB, source, remoteServerID)
            End If
            Dim syncTaskArg As New SyncTaskArg With {.TaskLastModifiedDate = taskLastModifiedDate, .Source = source, .OTDB = OTDB, .RemoteServerID = remoteServerID}
            ' Sends TASK, then DELETEDTASK. Both are fire-and-forget, so the server may answer in
            ' either order.
            SyncTasksWithServer(syncTaskArg, remoteServerID)
            SyncDeleteTasksWithServer(OTDB, source, remoteServerID)

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True once the message is handed to SendTaskMessage. If building the message throws,
    ''' the error is logged and the function ends without a Return, giving the Boolean default
    ''' False.
    ''' </summary>
    Public Function SyncProjectsWithServer(sTaskArg As SyncTaskArg, Optional remoteServerID As Long = 0) As Boolean Implements ITaskSync.SyncProjectsWithServer
        Try
            If sTaskArg.Source Is Nothing Then
                sTaskArg.Source = String.Empty
            End If

            Dim _syncDate As String = String.Empty

            ' A year of 1900 or earlier is sent as an empty syncdate rather than a formatted date.
            If sTaskArg.TaskLastModifiedDate.Year > 1900 Then
                _syncDate = StandardDateFormat(sTaskArg.TaskLastModifiedDate.ToUniversalTime)
            End If

            Dim syncFinalTaskArg As New SyncFinalTaskArg()
            syncFinalTaskArg.syncdate = _syncDate
            syncFinalTaskArg.source = sTaskArg.Source
            syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUser().UserId
            SendTaskMessage("PROJECT", JsonConvert.SerializeObject(syncFinalTaskArg))
            Return True

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    Public Sub SyncTasksWithServer(sTaskArg As SyncTaskArg, Optional remoteServerID As Long = 0) Implements ITaskSync.SyncTasksWithServer
        Try
            ' Sends nothing when the host is not authenticated, and the caller is not told.
            If Not PluginHost.IsAuthenticated() Then Return

            If sTaskArg.Source Is Nothing Then
                sTaskArg.Source = String.Empty
            End If

            Dim _syncDate As String = String.Empty

            If sTaskArg.TaskLastModifiedDate.Year > 1900 Then
                ' The round trip through ToString and CDate uses the current culture and drops
                ' fractional seconds, so 10:15:30.750 is sent as 10:15:30.
                _syncDate = StandardDateFormat(CDate(sTaskArg.TaskLastModifiedDate.ToUniversalTime.ToString()))
            End If

            Dim syncFinalTaskArg As New SyncFinalTaskArg()
            syncFinalTaskArg.syncdate = _syncDate
            syncFinalTaskArg.source = sTaskArg.Source
            syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUser().UserId
            SendTaskMessage("TASK", JsonConvert.SerializeObject(syncFinalTaskArg))

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Has no body, so it returns Nothing.
    ''' </summary>
    Public Function SyncProjectUsersWithServer(ByVal projectID As Long, Optional ByVal source As String = "") As List(Of ProjectUserArg) Implements ITaskSync.SyncProjectUsersWithServer

    End Function

    Public Sub SyncDeleteTasksWithServer(OTDB As OTDatabase, Optional source As String = "", Optional remoteServerID As Long = 0) Implements ITaskSync.SyncDeleteTasksWithServer

        Try
            Dim otSettings As New OTSettings
            ' The stored deletion sync value is sent exactly as stored, without date parsing or
            ' UTC conversion. A missing value is sent as an empty string.
            Dim lastDeletedTasksyncValue As String = otSettings.GetSettingValue(OTDB, GetDeleteSyncKey(source, remoteServerID))

            If lastDeletedTasksyncValue Is Nothing Then lastDeletedTasksyncValue = String.Empty
            If source Is Nothing Then source = String.Empty

            Dim syncFinalTaskArg As New SyncFinalTaskArg()
            syncFinalTaskArg.syncdate = lastDeletedTasksyncValue
            syncFinalTaskArg.source = source
            syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUser().UserId
            SendTaskMessage("DELETEDTASK", JsonConvert.SerializeObject(syncFinalTaskArg))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the users to be mapped with gkey set to gKey. It returns at once with a list holding
    ''' only the current user's id, not the server's answer.
    ''' </summary>
    Public Function GetOTUsers(gKey As String, otUsers As String) As List(Of Long) Implements ITaskSync.GetOTUsers
        Dim syncFinalTaskArg As New SyncFinalTaskArg()
        syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUserID()
        syncFinalTaskArg.arg1 = otUsers
        SendTaskMessage("OTMAPUSERS", JsonConvert.SerializeObject(syncFinalTaskArg), gKey)

        Return New List(Of Long) From {BELREDOR.User.UserServices.GetCurrentUserID()}
    End Function

    ''' <summary>
    ''' Uses the given messageID as the message Id instead of a generated one, and returns an empty
    ''' list without waiting for the server.
    ''' </summary>
    Public Function GetOTOUMUsers(messageID As String, otUsers As String) As List(Of String) Implements ITaskSync.GetOTOUMUsers
        Dim syncFinalTaskArg As New SyncFinalTaskArg()
        syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUserID()
        syncFinalTaskArg.arg1 = otUsers
        SendTaskMessage("OTTOOMMAPUSERS", JsonConvert.SerializeObject(syncFinalTaskArg), , messageID)

        Return New List(Of String)
    End Function

    ''' <summary>
    ''' The id travels as text in arg1 and the token in arg2 of a SIGNIN message.
    ''' </summary>
    Public Sub UpdateTokenToServer(OT_USER_ID As Long, OT_TOKEN As String) Implements ITaskSync.UpdateTokenToServer
        Dim syncFinalTaskArg As New SyncFinalTaskArg()
        syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUserID()
        syncFinalTaskArg.arg1 = CStr(OT_USER_ID)
        syncFinalTaskArg.arg2 = OT_TOKEN
        SendTaskMessage("SIGNIN", JsonConvert.SerializeObject(syncFinalTaskArg))
    End Sub

    ''' <summary>
    ''' Joins the ids with commas, so {3, 7} becomes "3,7". There is no Try here, so an exception
    ''' from String.Join, for example on a Nothing list, reaches the caller.
    ''' </summary>
    Public Sub SendSyncToUsers(projectID As Long, followersList As List(Of Long), source As String, Optional taskType As String = "") Implements ITaskSync.SendSyncToUsers
        Dim syncFinalTaskArg As New SyncFinalTaskArg()
        Dim followers As String = String.Join(",", followersList)
        syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUserID()
        syncFinalTaskArg.followers = followers
        syncFinalTaskArg.source = source
        syncFinalTaskArg.arg1 = taskType
        SendTaskMessage("SYNCOT", JsonConvert.SerializeObject(syncFinalTaskArg))
    End Sub

    ''' <summary>
    ''' Shared sender for every request. An empty messageID gets a new unique id, and gkey is added
    ''' only when given. All failures are logged and swallowed, so callers cannot tell whether a
    ''' message was sent.
    ''' </summary>
    Private Sub SendTaskMessage(type As String, content As String, Optional gKey As String = "", Optional ByVal messageID As String = "")
        Try
            Dim message As New Message()
            message.Type = MessageType.PLUGIN
            If String.IsNullOrEmpty(messageID) Then
                messageID = Func.GetUniqueAlphaNumericID()
            End If
            message.Id = messageID
            message.SetAttribute("mt", 5I)
            message.SetAttribute("cmd", CAD.SyncTask)
            message.SetAttribute("pluginid", PluginID)
            message.SetAttribute("tasktype", type)
            If Not String.IsNullOrEmpty(gKey) Then
                message.SetAttribute("gkey", gKey)
            End If
            ' Sets the sender to the current user's JKey; the body is the JSON built by the
            ' caller.
            message.From = BELREDOR.User.UserServices.GetCurrentUser().JKey
            message.Body = content
            ' The plug-ins keep the ADDTASK request to match its answer (021 Actions/001 ReminderActions.OnBeforeSendMessage).
            RaiseBeforeTaskSendMessage(PluginID, type, message)

            BELREDOR.User.UserServices.SendMessage(message)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

End Class
End Namespace
