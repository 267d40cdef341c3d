Imports System.Threading
Imports Newtonsoft.Json
Imports BELREDOR.Packet.Protocol
Imports BELREDOR.Packet.protocol.client
Imports MessageType = BELREDOR.Packet.protocol.client.MessageType
Imports BELREDOR.Task.Common
Imports BELREDOR.Task.Managers
Imports BELREDOR.User
Imports BELREDOR.Common.Func

Public Class BuiltInTaskSocketSync
    Implements ITaskSync

    Public Sub Login(ByVal arg As LoginRequestArg) Implements ITaskSync.Login
    End Sub

    Public Sub Logout() Implements ITaskSync.Logout
        Dim syncFinalTaskArg As New SyncFinalTaskArg()
        syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUserID()
        SendTaskMessage("SIGNOUT", JsonConvert.SerializeObject(syncFinalTaskArg))
    End Sub

    Public Function ShowLogin() As Boolean Implements ITaskSync.ShowLogin
        ' Always False, so this sync never asks for a login screen.
        ShowLogin = False
    End Function

    Public Sub AddTask(ByVal userid As Long, ByRef taskid As Long, ByVal source As String, ByVal taskname As String, ByVal startdate As String, ByVal enddate As String, ByVal taskstatusid As Long, ByVal assigneeid As Long, ByVal followers As String, ByVal projectid As Long, ByVal projectname As String, ByVal percentageCompleted As Short, ByVal taskPriority As Short, ByVal description As String, ByVal isClosed As Short, ByRef errorMessage As String, Optional assigneename As String = "") Implements ITaskSync.AddTask

        Try
            Dim ptaskArg As New PostTaskArg

            ' Drops a single trailing comma, so "3,7," becomes "3,7". A second trailing comma
            ' would remain.
            If Not String.IsNullOrEmpty(followers) Then
                If followers.EndsWith(",") Then
                    followers = Left(followers, followers.Length - 1)
                End If
            End If

            ' An empty date becomes the 1900-01-01 marker. IsValidTask and the sync methods treat
            ' any year up to 1900 as "no date".
            If String.IsNullOrEmpty(startdate) Then
                startdate = "1900-01-01"
            End If

            If String.IsNullOrEmpty(enddate) Then
                enddate = "1900-01-01"
            End If

            ptaskArg.userid = userid
            ptaskArg.taskid = taskid
            ptaskArg.taskname = taskname
            ' After ToUniversalTime the marker may fall on 1899-12-31 east of UTC. That is still
            ' not above 1900, so it stays a "no date" value.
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

            ' A positive taskid marks an existing task. Its group chat membership update is queued
            ' on the thread pool before validation and is not awaited, so it runs even if the task
            ' is then rejected.
            If taskid > 0 Then

                Dim addDeleteUserInGroupArg As New AddDeleteUserInGroupArgs
                Dim oTProjectTaskUsers As New DataTier.OTProjectTaskUsers

                addDeleteUserInGroupArg.ProjectTaskUserArg = oTProjectTaskUsers.GetProjectTaskUsers(New Long() {ptaskArg.taskid}, ptaskArg.source)
                addDeleteUserInGroupArg.PTaskArg = ptaskArg

                ThreadPool.QueueUserWorkItem(AddressOf SyncServer.AddDeleteUserInGroupChat, addDeleteUserInGroupArg)

            End If

            ' Invalid tasks are not sent. IsValidTask has already reported the error through the
            ' add response.
            If IsValidTask(ptaskArg) Then
                SendTaskMessage("ADDTASK", JsonConvert.SerializeObject(ptaskArg))
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only when both dates are after 1900 and the start is later than the due date.
    ''' A parse failure is logged and the task still counts as valid.
    ''' </summary>
    Private Function IsValidTask(pTaskArg As PostTaskArg) As Boolean
        Dim result As Boolean = True
        Dim validationMessage As String = String.Empty

        Try
            If Not String.IsNullOrEmpty(pTaskArg.startdate) AndAlso Not String.IsNullOrEmpty(pTaskArg.enddate) Then
                Dim sDate As Date = CDate(pTaskArg.startdate)
                Dim eDate As Date = CDate(pTaskArg.enddate)

                If sDate.Year > 1900 AndAlso eDate.Year > 1900 AndAlso sDate > eDate Then
                    validationMessage = ModCommon.ChangeLanguageForText("Due date should not be lower than Start date")
                    result = False
                End If
            End If


            If result = False AndAlso Not String.IsNullOrEmpty(validationMessage) Then
                EventHandlers.RaiseAddResponse(False, Nothing, validationMessage)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return result
    End Function

    Public Sub UpdateTaskStatus(ByVal pTaskArg As PutTaskStatusArg) Implements ITaskSync.UpdateTaskStatus
        Try
            SendTaskMessage("UPDATETASKSTATUS", JsonConvert.SerializeObject(pTaskArg))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub UpdateTaskSortOrder(ByVal pTaskArg As PutTaskSortOrderArg) Implements ITaskSync.UpdateTaskSortOrder

        Try
            SendTaskMessage("UPDATESORTORDER", JsonConvert.SerializeObject(pTaskArg))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DeleteTask(userID As Long, deleteTasks As String, source As String, ByVal projectID As Long, Optional groupchatKey As String = "") Implements ITaskSync.DeleteTask
        Try
            Dim taskDeleteArg = New TaskDeleteArg()
            taskDeleteArg.userid = userID
            ' Val reads only the leading number, so "12,13" gives 12 and a non-numeric string
            ' gives 0. Only one task id is sent.
            taskDeleteArg.taskid = CLng(Val(deleteTasks))
            taskDeleteArg.source = source
            taskDeleteArg.projectid = projectID
            taskDeleteArg.groupchatKey = groupchatKey
            SendTaskMessage("DELETETASK", JsonConvert.SerializeObject(taskDeleteArg))

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SyncTasks() Implements ITaskSync.SyncTasks
        SyncServer.SyncTasksBySource(String.Empty)
    End Sub

    Public Sub SyncTasksBySource(source As String) Implements ITaskSync.SyncTasksBySource
        Try
            Actions.UpdateSyncStatus(ChangeLanguageForText("Sync") & "...")

            Dim otProject = New DataTier.OTProject()
            Dim otProjectTask = New DataTier.OTProjectTask()

            ' Cancels any pending interval sync for this source, for example "TASKSYNC_" when the
            ' source is empty, before a new request is sent.
            ToDoIntervalTask.RemoveTask(String.Format("TASKSYNC_{0}", source))

            Dim taskLastModifiedDate = otProject.GetLastModifiedDate(source)

            Dim syncTaskArg = New SyncTaskArg With {.TaskLastModifiedDate = taskLastModifiedDate, .Source = source}

            ' Only the project request is sent here. Task and deleted-task requests are sent by
            ' SyncTasksExceptProjects.
            SyncProjectsWithServer(syncTaskArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SyncTasksExceptProjects(source As String) Implements ITaskSync.SyncTasksExceptProjects
        Try
            Actions.UpdateSyncStatus(ChangeLanguageForText("Sync") & "...")

            Dim otSettings As New DataTier.OTSettings
            Dim lastTasksyncValue As String = otSettings.GetSettingValue(ModCommon.GetSyncKey(source))
            Dim taskLastModifiedDate As Date

            Dim otProjectTask As New DataTier.OTProjectTask
            ' A stored sync setting takes precedence. Without one, the newest local task
            ' modification date is used.
            taskLastModifiedDate = #1/1/1900#
            If Not String.IsNullOrEmpty(lastTasksyncValue) Then
                taskLastModifiedDate = CDate(lastTasksyncValue)
            Else
                taskLastModifiedDate = otProjectTask.GetLastModifiedDate(source)
            End If
            Dim syncTaskArg As New SyncTaskArg With {.TaskLastModifiedDate = taskLastModifiedDate, .Source = source}
            ModCommon.I_SYNC_TASK.SyncTasksWithServer(syncTaskArg)
            ModCommon.I_SYNC_TASK.SyncDeleteTasksWithServer(source)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function SyncProjectsWithServer(ByVal sTaskArg As SyncTaskArg) As Boolean Implements ITaskSync.SyncProjectsWithServer
        Try
            If sTaskArg.Source Is Nothing Then
                sTaskArg.Source = String.Empty
            End If

            Dim _syncDate As String = String.Empty

            ' A date in 1900 or earlier is sent as an empty syncdate.
            If sTaskArg.TaskLastModifiedDate.Year > 1900 Then
                _syncDate = StandardDateFormat(sTaskArg.TaskLastModifiedDate.ToUniversalTime)
            End If

            Dim syncFinalTaskArg As New SyncFinalTaskArg()
            syncFinalTaskArg.syncdate = _syncDate
            syncFinalTaskArg.source = sTaskArg.Source
            syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUser().UserId
            SendTaskMessage("PROJECT", JsonConvert.SerializeObject(syncFinalTaskArg))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub SyncTasksWithServer(ByVal sTaskArg As SyncTaskArg) Implements ITaskSync.SyncTasksWithServer
        Try
            ' Does nothing while the plugin host is not authenticated.
            If Not PLUGIN_HOST.IsAuthenticated() Then Return

            If sTaskArg.Source Is Nothing Then
                sTaskArg.Source = String.Empty
            End If

            Dim _syncDate As String = String.Empty

            If sTaskArg.TaskLastModifiedDate.Year > 1900 Then
                _syncDate = StandardDateFormat(CDate(sTaskArg.TaskLastModifiedDate.ToUniversalTime.ToString()))
            End If

            Dim syncFinalTaskArg As New SyncFinalTaskArg()
            syncFinalTaskArg.syncdate = _syncDate
            syncFinalTaskArg.source = sTaskArg.Source
            syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUser().UserId
            SendTaskMessage("TASK", JsonConvert.SerializeObject(syncFinalTaskArg))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function SyncProjectUsersWithServer(ByVal projectID As Long, Optional ByVal source As String = "") As List(Of ProjectUserArg) Implements ITaskSync.SyncProjectUsersWithServer

    End Function

    Public Sub SyncDeleteTasksWithServer(Optional ByVal source As String = "") Implements ITaskSync.SyncDeleteTasksWithServer

        Try
            Dim otSettings As New DataTier.OTSettings
            Dim lastDeletedTasksyncValue As String = otSettings.GetSettingValue(ModCommon.GetDeleteSyncKey(source))

            ' Null values become empty strings, so the JSON carries "" instead of null.
            If lastDeletedTasksyncValue Is Nothing Then lastDeletedTasksyncValue = String.Empty
            If source Is Nothing Then source = String.Empty

            Dim syncFinalTaskArg As New SyncFinalTaskArg()
            syncFinalTaskArg.syncdate = lastDeletedTasksyncValue
            syncFinalTaskArg.source = source
            syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUser().UserId
            SendTaskMessage("DELETEDTASK", JsonConvert.SerializeObject(syncFinalTaskArg))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetOTUsers(gKey As String, otUsers As String) As List(Of Long) Implements ITaskSync.GetOTUsers
        Dim syncFinalTaskArg As New SyncFinalTaskArg()
        syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUserID()
        syncFinalTaskArg.arg1 = otUsers
        SendTaskMessage("OTMAPUSERS", JsonConvert.SerializeObject(syncFinalTaskArg), gKey)

        ' The server's mapping is not awaited. The returned list always holds just the current
        ' user id.
        Return New List(Of Long) From {BELREDOR.User.UserServices.GetCurrentUserID()}
    End Function

    Public Function GetOTOUMUsers(messageID As String, otUsers As String) As List(Of String) Implements ITaskSync.GetOTOUMUsers
        Dim syncFinalTaskArg As New SyncFinalTaskArg()
        syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUserID()
        syncFinalTaskArg.arg1 = otUsers
        ' The caller's messageID becomes the message id, and no gkey is sent.
        SendTaskMessage("OTTOOMMAPUSERS", JsonConvert.SerializeObject(syncFinalTaskArg), , messageID)

        Return New List(Of String)
    End Function

    Public Sub UpdateTokenToServer() Implements ITaskSync.UpdateTokenToServer
        Dim syncFinalTaskArg As New SyncFinalTaskArg()
        syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUserID()
        ' The user id goes in arg1 as a string and the token goes in arg2.
        syncFinalTaskArg.arg1 = CStr(OT_USER_ID)
        syncFinalTaskArg.arg2 = OT_TOKEN
        SendTaskMessage("SIGNIN", JsonConvert.SerializeObject(syncFinalTaskArg))
    End Sub

    Public Sub SendSyncToUsers(projectID As Long, followersList As List(Of Long), source As String, Optional taskType As String = "") Implements ITaskSync.SendSyncToUsers
        Dim syncFinalTaskArg As New SyncFinalTaskArg()
        ' Followers are joined with commas, so {4, 9} gives "4,9" and an empty list gives "".
        Dim followers As String = String.Join(",", followersList)
        syncFinalTaskArg.userid = BELREDOR.User.UserServices.GetCurrentUserID()
        syncFinalTaskArg.followers = followers
        syncFinalTaskArg.source = source
        syncFinalTaskArg.arg1 = taskType
        SendTaskMessage("SYNCOT", JsonConvert.SerializeObject(syncFinalTaskArg))
    End Sub

    ''' <summary>
    ''' Wraps a task action in a plugin message and sends it as the current user. Every task message
    ''' carries the same mt, cmd and pluginid attributes and differs only in tasktype, body and the
    ''' optional gkey.
    ''' </summary>
    Private Shared Sub SendTaskMessage(type As String, content As String, Optional gKey As String = "", Optional ByVal messageID As String = "")
        Try
            Dim message As New Message()
            message.Type = MessageType.PLUGIN
            ' When the caller passes a message id, that id is kept so the reply can be matched to
            ' the caller's own request. Otherwise a fresh unique id is generated.
            If String.IsNullOrEmpty(messageID) Then
                messageID = BELREDOR.Common.Func.GetUniqueAlphaNumericID()
            End If
            message.Id = messageID
            message.SetAttribute("mt", 5I)
            message.SetAttribute("cmd", 118I)
            message.SetAttribute("pluginid", PLUGIN_ID)
            message.SetAttribute("tasktype", type)
            If Not String.IsNullOrEmpty(gKey) Then
                message.SetAttribute("gkey", gKey)
            End If
            message.From = BELREDOR.User.UserServices.GetCurrentUser().JKey
            message.Body = content
            Select Case type
                Case "ADDTASK"
                    ToDoTask.Add(message.Id, message)
            End Select

            BELREDOR.User.UserServices.SendMessage(message)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
