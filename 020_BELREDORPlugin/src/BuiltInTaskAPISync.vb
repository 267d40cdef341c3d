' Keeps tasks and projects in the local OTDatabase in step with the server's /oapi/outputtask
' endpoint, whose address comes from PluginHost. Each operation builds a URL with a type parameter
' and the current user's id, makes a blocking HttpClient call, and parses the JSON reply into a
' late-bound object read through GetVal. The reply then either changes local data through
' ParseProjects, ParseTask, ParseDeleteTask or DeleteProjectTask, or is passed on to listeners
' through the Raise helpers. A full sync runs in a fixed order: SyncTasksBySource syncs projects
' first, and only if that succeeds does SyncTasksExceptProjects fetch changed tasks and then
' deleted tasks. Adding a task is handed to the ThreadPool, so its outcome arrives later as an
' add-response event rather than as a return value.
Imports System.Net.Http.Headers
Imports System.Threading
Imports Newtonsoft.Json
Imports BELREDOR

Namespace BELREDOR.Plugin
Public Class BuiltInTaskAPISync
    Implements ITaskSync

    ''' <summary>
    ''' Of the properties below, the methods in this class read only PluginHost, which supplies the
    ''' server address and the authentication check.
    ''' </summary>
    Public Property PluginHost As IPluginHost Implements ITaskSync.PluginHost

    Public Property PluginID As String Implements ITaskSync.PluginID

    Public Property OTUrl As String Implements ITaskSync.OTUrl

    Public Property OTToken As String Implements ITaskSync.OTToken

    Public Property OTUserID As Long Implements ITaskSync.OTUserID

    ''' <summary>
    ''' Left empty; the type=signin request to the server is sent by UpdateTokenToServer instead.
    ''' </summary>
    Public Sub Login(arg As LoginRequestArg) Implements ITaskSync.Login
        ''Not implemented
    End Sub

    ''' <summary>
    ''' Sends a type=signout GET for the current user. Any success status code raises the signout
    ''' event, whatever the body's "success" field holds.
    ''' </summary>
    Public Sub Logout() Implements ITaskSync.Logout
        Try
            '' Send logout message to server
            Dim requestUrl As String = String.Format("{0}/oapi/outputtask", PluginHost.GetServerIpPort())
            Using client = New Net.Http.HttpClient()
                requestUrl = String.Format("{0}?type=signout&userid={1}",
                                           requestUrl, User.UserServices.GetCurrentUser().UserId)
                ' Result blocks the calling thread until the reply arrives; every request in this
                ' class waits the same way.
                Dim response As Net.Http.HttpResponseMessage = client.GetAsync(requestUrl).Result
                If response.IsSuccessStatusCode Then
                    Dim jsonStr As String = (response.Content.ReadAsStringAsync().Result)
                    Dim jsonObj = JsonConvert.DeserializeObject(Of Object)(jsonStr)
                    Dim responseStatus As String = GetVal(jsonObj, "success")
                    '' Raise event to update the connection status
                    RaiseOTSignout()
                End If
            End Using
        Catch ex As Exception
            ' Network and JSON errors are logged and swallowed, and no signout event is raised on
            ' this path.
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Function ShowLogin() As Boolean Implements ITaskSync.ShowLogin
        Return False
    End Function

    ''' <summary>
    ''' Copies the arguments into a PostTaskArg and queues the server call, so it returns before the
    ''' server answers. Neither ByRef argument is written here; the server's task id and any message
    ''' reach listeners later through RaiseAddResponse.
    ''' </summary>
    Public Sub AddTask(OTDB As OTDatabase, userid As Long, ByRef taskid As Long, source As String, taskname As String, startdate As String, enddate As String,
                       taskstatusid As Long, assigneeid As Long, followers As String, projectid As Long, projectname As String, percentageCompleted As Short,
                       taskPriority As Short, description As String, isClosed As Short, ByRef errorMessage As String, Optional assigneename As String = "", Optional groupchatkey As String = "",
                       Optional attachmentfiles As String = "", Optional repeat As String = "", Optional duration As Long = 0,
                       Optional reminderdate As String = "", Optional duplicategroupchatkey As String = "", Optional remoteServerID As Long = 0, Optional createdBy As Long = 0, Optional notifyMsg As String = "", Optional notes As String = "") Implements ITaskSync.AddTask
        Try
            Dim pTaskArg As New PostTaskArg
            ' Removes one trailing comma, so "12,15," is sent as "12,15". Only a single comma is
            ' stripped: "12,," becomes "12,".
            If Not String.IsNullOrEmpty(followers) AndAlso followers.EndsWith(",") Then
                followers = Left(followers, followers.Length - 1)
            End If
            pTaskArg.userid = userid
            pTaskArg.taskid = taskid
            pTaskArg.taskname = taskname
            pTaskArg.startdate = startdate
            pTaskArg.enddate = enddate
            pTaskArg.taskstatusid = taskstatusid
            pTaskArg.assigneeid = assigneeid
            pTaskArg.followers = followers
            pTaskArg.projectid = projectid
            pTaskArg.projectname = projectname
            pTaskArg.percentagecomplete = percentageCompleted
            pTaskArg.taskpriority = taskPriority
            pTaskArg.description = description
            pTaskArg.isclosed = isClosed
            pTaskArg.source = source
            pTaskArg.assigneename = assigneename
            pTaskArg.groupchatkey = groupchatkey
            pTaskArg.repeat = repeat
            pTaskArg.duration = duration
            pTaskArg.reminderdate = reminderdate
            pTaskArg.notifymsg = notifyMsg
            pTaskArg.notes = notes

            ' A positive id means the task already exists, so its group chat membership is updated
            ' from the task's current users. New tasks, which come in with id 0, skip this step.
            If (taskid > 0) Then
                Dim adduserArg As New AddDeleteUserInGroupArgs
                Dim pUser As New OTProjectTaskUsers
                ' Looks up the users of just this one task, for the given source and remote server
                ' 0.
                adduserArg.ProjectTaskUserArg = pUser.GetProjectTaskUsers(OTDB, New Long() {pTaskArg.taskid}, pTaskArg.source, 0)
                adduserArg.PTaskArg = pTaskArg
                adduserArg.ProjectID = projectid
                adduserArg.OTDB = OTDB
                adduserArg.PluginHost = Me.PluginHost
                ' Both queued work items share the same pTaskArg instance, and the background
                ' AddTask writes the server's id into it.
                adduserArg.ISyncTask = Me
                '' We want to add the users to group chat without waiting for the task to be added.
                ThreadPool.QueueUserWorkItem(AddressOf TaskActions.AddDeleteUserInGroupChat, adduserArg)
            End If

            '' Call AddTask method from background thread.
            ThreadPool.QueueUserWorkItem(AddressOf AddTask, pTaskArg)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' POSTs the task as JSON. Success means the reply has a non-empty task_id, which is parsed
    ''' back into pTaskArg.taskid so listeners see the server's id. Example: {"task_id":"57"} gives
    ''' taskid 57 and success; {"message":"Denied"} gives failure with status "Denied". A task_id
    ''' that fails TryParse sets taskid to 0 but still counts as success. The outcome is reported
    ''' only through RaiseAddResponse.
    ''' </summary>
    Public Function AddTask(ByVal pTaskArg As PostTaskArg) As Boolean
        Dim isRaised As Boolean = False
        Try
            Dim requestUrl As String = String.Format("{0}/oapi/outputtask", PluginHost.GetServerIpPort())
            Dim isSuccess As Boolean
            Dim responseStatus As String = String.Empty

            Using client = New Net.Http.HttpClient()
                Dim json As String = JsonConvert.SerializeObject(pTaskArg)
                Dim stringContent As New Net.Http.StringContent(json, System.Text.Encoding.UTF8, "application/json")
                Dim response As Net.Http.HttpResponseMessage = client.PostAsync(requestUrl, stringContent).Result
                ' A non-success status code leaves isSuccess False and responseStatus empty, so
                ' listeners get a failure with no message.
                If response.IsSuccessStatusCode Then
                    Dim jsonStr As String = (response.Content.ReadAsStringAsync().Result)
                    Dim jsonObj = JsonConvert.DeserializeObject(Of Object)(jsonStr)
                    ' An empty body deserializes to Nothing. This path returns without raising the
                    ' add-response event.
                    If (jsonObj Is Nothing) Then
                        Return False
                    End If
                    Dim taskid As String = GetVal(jsonObj, "task_id")
                    If (Not String.IsNullOrEmpty(taskid)) Then
                        Long.TryParse(taskid, pTaskArg.taskid)
                        isSuccess = True
                    Else
                        responseStatus = GetVal(jsonObj, "message")
                    End If
                End If
            End Using

            '' Raise event
            isRaised = True
            RaiseAddResponse(isSuccess, pTaskArg, responseStatus)
        Catch ex As Exception
            DebugLog.Write(ex)
            ' Guarantees that an error before the event (network, JSON) still tells listeners the
            ' add failed.
            If Not isRaised Then
                RaiseAddResponse(False, pTaskArg, String.Empty)
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' PUTs the whole status argument as JSON. The reply's success field is read, but no local
    ''' change or event follows from it in this method.
    ''' </summary>
    Public Sub UpdateTaskStatus(OTDB As OTDatabase, pTaskArg As PutTaskStatusArg, Optional remoteServerID As Long = 0) Implements ITaskSync.UpdateTaskStatus
        Try
            Dim requestUrl As String = String.Format("{0}/oapi/outputtask", PluginHost.GetServerIpPort())

            Using client = New Net.Http.HttpClient()
                Dim json As String = JsonConvert.SerializeObject(pTaskArg)
                Dim stringContent As New Net.Http.StringContent(json, System.Text.Encoding.UTF8, "application/json")
                Dim response As Net.Http.HttpResponseMessage = client.PutAsync(requestUrl, stringContent).Result
                If response.IsSuccessStatusCode Then
                    Dim jsonStr As String = (response.Content.ReadAsStringAsync().Result)
                    Dim jsonObj = JsonConvert.DeserializeObject(Of Object)(jsonStr)
                    If (jsonObj Is Nothing) Then
                        Return
                    End If
                    Dim responseStatus As String = GetVal(jsonObj, "success")
                    ' GetVal can give Nothing; turning it into an empty string keeps ToLower from
                    ' throwing.
                    If (String.IsNullOrEmpty(responseStatus)) Then
                        responseStatus = String.Empty
                    End If
                    If (responseStatus.ToLower() = "true") Then

                    End If
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub UpdateTaskSortOrder(pTaskArg As PutTaskSortOrderArg, Optional remoteServerID As Long = 0) Implements ITaskSync.UpdateTaskSortOrder
        Try
            Dim requestUrl As String = String.Format("{0}/oapi/outputtask", PluginHost.GetServerIpPort())
            ' Starts with "&" so it can be appended after source. Example:
            ' "...?type=updatesortorder&userid=5&source=X&arg1=3&taskid=9&projectid=2".
            Dim param As String = String.Format("&arg1={0}&taskid={1}&projectid={2}", pTaskArg.arg1, pTaskArg.taskid, pTaskArg.projectid)
            Using client = New Net.Http.HttpClient()
                requestUrl = String.Format("{0}?type=updatesortorder&userid={1}&source={2}{3}",
                                           requestUrl, User.UserServices.GetCurrentUser().UserId, pTaskArg.source, param)
                Dim response As Net.Http.HttpResponseMessage = client.GetAsync(requestUrl).Result
                If response.IsSuccessStatusCode Then
                    Dim jsonStr As String = (response.Content.ReadAsStringAsync().Result)
                    Dim jsonObj = JsonConvert.DeserializeObject(Of Object)(jsonStr)
                    If (jsonObj Is Nothing) Then
                        Return
                    End If
                    Dim responseStatus As String = GetVal(jsonObj, "success")
                    If (String.IsNullOrEmpty(responseStatus)) Then
                        responseStatus = String.Empty
                    End If
                    If (responseStatus.ToLower() = "true") Then

                    End If
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the server to delete the tasks. Local rows are removed only after the server answers
    ''' success "true" (case-insensitive); on any other reply local data is left unchanged.
    ''' </summary>
    Public Sub DeleteTask(OTDB As OTDatabase, userID As Long, deleteTasks As String, source As String, projectID As Long, Optional groupchatKey As String = "", Optional remoteServerID As Long = 0) Implements ITaskSync.DeleteTask
        Try
            Dim requestUrl As String = String.Format("{0}/oapi/outputtask?userid={1}&taskids={2}&source={3}&projectid={4}&groupchatKey={5}",
                                                     PluginHost.GetServerIpPort(), userID, deleteTasks, source, projectID, groupchatKey)
            Using client = New Net.Http.HttpClient()
                Dim response As Net.Http.HttpResponseMessage = client.DeleteAsync(requestUrl).Result
                If response.IsSuccessStatusCode Then
                    Dim jsonStr As String = (response.Content.ReadAsStringAsync().Result)
                    Dim jsonObj = JsonConvert.DeserializeObject(Of Object)(jsonStr)
                    If (jsonObj Is Nothing) Then
                        Return
                    End If
                    Dim responseStatus As String = GetVal(jsonObj, "success")
                    If (String.IsNullOrEmpty(responseStatus)) Then
                        responseStatus = String.Empty
                    End If
                    ' deleteTasks must hold only comma-separated numbers: "4,7" gives {4,7}. An
                    ' empty or non-numeric entry makes CLng throw into the Catch, which leaves the
                    ' local rows in place.
                    If (responseStatus.ToLower() = "true") Then
                        ''Call the DeleteProjectTask
                        Dim ptID As Long() = (From t In deleteTasks.Split(","c) Select CLng(t)).ToArray()
                        Dim pTask As New OTProjectTask
                        ' The before and after events bracket the local delete, so listeners can
                        ' act while the rows still exist and again once they are gone.
                        RaiseBeforeDeletedTasks(ptID, source, 0)
                        pTask.DeleteProjectTask(OTDB, ptID, source, 0)
                        RaiseDeletedTasks(ptID, source, 0)
                    End If
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub SyncTasks(OTDB As OTDatabase, Optional remoteServerID As Long = 0) Implements ITaskSync.SyncTasks
        Try
            ' Passes an empty source through the same project-then-task sequence.
            SyncTasksBySource(OTDB, "", remoteServerID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub SyncTasksBySource(OTDB As OTDatabase, source As String, Optional remoteServerID As Long = 0) Implements ITaskSync.SyncTasksBySource
        Try
            ' Sets the status text, then raises the before-sync event with a key built from source
            ' and server id, e.g. source "abc" and id 0 give "TASKSYNC_abc_0".
            RaiseUpdateSyncStatus("Sync...")
            Dim pProject As New OTProject
            RaiseBeforeSyncTasks($"TASKSYNC_{source}_{remoteServerID}")
            ' Projects are fetched only for changes since the newest local project date, always
            ' looked up for remote server 0.
            Dim projectLastSyncDate As DateTime = pProject.GetLastModifiedDate(OTDB, source, 0)
            ' Task sync runs only if project sync returns True. An invalid token, an empty reply
            ' or an exception all return False and stop here.
            If (Not SyncProjectsWithServer(New SyncTaskArg With {.TaskLastModifiedDate = projectLastSyncDate, .Source = source, .OTDB = OTDB}, remoteServerID)) Then
                Return
            End If
            SyncTasksExceptProjects(OTDB, source, remoteServerID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub SyncTasksExceptProjects(OTDB As OTDatabase, source As String, Optional remoteServerID As Long = 0) Implements ITaskSync.SyncTasksExceptProjects
        Try
            RaiseUpdateSyncStatus("Sync...")
            Dim pTask As New OTProjectTask
            ' The last task sync time comes from a stored setting. When that setting is empty, the
            ' newest local task date is used instead.
            Dim lastSyncDate As String = (New OTSettings).GetSettingValue(OTDB, GetSyncKey(source, remoteServerID))
            ' The 1900 default matters because the Year > 1900 checks later treat it as never
            ' synced and request every record.
            Dim lastSyncDateTime As DateTime = #1/1/1900#
            If (Not String.IsNullOrEmpty(lastSyncDate)) Then
                lastSyncDateTime = ConvertDateString(lastSyncDate)
            Else
                lastSyncDateTime = pTask.GetLastModifiedDate(OTDB, source, remoteServerID)
            End If
            ' The arg's RemoteServerID is not set here, so SyncTasksWithServer falls back to the
            ' remoteServerID parameter when that is non-zero.
            SyncTasksWithServer(New SyncTaskArg With {.TaskLastModifiedDate = lastSyncDateTime, .Source = source, .OTDB = OTDB}, remoteServerID)
            SyncDeleteTasksWithServer(OTDB, source, remoteServerID)
            ' The status is cleared only when both steps finish; an exception leaves "Sync..."
            ' displayed.
            RaiseUpdateSyncStatus("")
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True on success and also on a non-success status code, since isSuccess starts True.
    ''' It returns False only for an invalid-token string, an empty reply, or an exception, where
    ''' the Catch falls through to the default value.
    ''' </summary>
    Public Function SyncProjectsWithServer(sTaskArg As SyncTaskArg, Optional remoteServerID As Long = 0) As Boolean Implements ITaskSync.SyncProjectsWithServer
        Try
            Dim requestUrl As String = String.Format("{0}/oapi/outputtask", PluginHost.GetServerIpPort())
            Dim param As String = String.Empty
            Dim isSuccess As Boolean = True
            ' Dates in 1900 or earlier send no syncdate, so the server returns all projects.
            If sTaskArg.TaskLastModifiedDate.Year > 1900 Then
                param = String.Format("&syncdate={0}", UTCFormatDate(sTaskArg.TaskLastModifiedDate))
            End If
            Using client = New Net.Http.HttpClient()
                requestUrl = String.Format("{0}?type=project&userid={1}&source={2}{3}",
                                           requestUrl, User.UserServices.GetCurrentUser().UserId, sTaskArg.Source, param)
                Dim response As Net.Http.HttpResponseMessage = client.GetAsync(requestUrl).Result
                If response.IsSuccessStatusCode Then
                    Dim jsonStr As String = (response.Content.ReadAsStringAsync().Result)
                    Dim jsonObj = JsonConvert.DeserializeObject(Of Object)(jsonStr)
                    If jsonObj IsNot Nothing Then
                        ' A reply that deserializes to a bare JSON string is treated as an
                        ' invalid-token notice, and its text is passed to the connection-state
                        ' event.
                        If jsonObj.GetType().Equals(GetType(String)) Then ''invalid token then return string
                            RaiseChangeServerConnectionState(PluginConnectionState.InvalidToken, jsonObj.ToString())
                            isSuccess = False
                        Else
                            ParseProjects(sTaskArg.OTDB, jsonObj, 0)
                        End If
                    Else
                        isSuccess = False
                    End If
                End If
            End Using
            Return isSuccess
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    Public Sub SyncTasksWithServer(sTaskArg As SyncTaskArg, Optional remoteServerID As Long = 0) Implements ITaskSync.SyncTasksWithServer
        Try
            ' Nothing is requested until the host reports an authenticated session.
            If (Not PluginHost.IsAuthenticated()) Then
                Return
            End If
            Dim requestUrl As String = String.Format("{0}/oapi/outputtask", PluginHost.GetServerIpPort())
            Dim param As String = String.Empty
            Dim getAllRecords As Boolean = False
            ' Example: a date of 2023 adds "&syncdate=" plus its UTC form and fetches only
            ' changes. The 1900 default omits the parameter and sets getAllRecords so ParseTask
            ' handles a full result set.
            If sTaskArg.TaskLastModifiedDate.Year > 1900 Then
                param = String.Format("&syncdate={0}", UTCFormatDate(sTaskArg.TaskLastModifiedDate))
            Else
                ''when offline records inserted into local table(synced=0) , get all rows from external table
                getAllRecords = True
            End If
            Using client = New Net.Http.HttpClient()
                requestUrl = String.Format("{0}?type=task&userid={1}&source={2}{3}",
                                           requestUrl, User.UserServices.GetCurrentUser().UserId, sTaskArg.Source, param)
                Dim response As Net.Http.HttpResponseMessage = client.GetAsync(requestUrl).Result
                If response.IsSuccessStatusCode Then
                    Dim jsonStr As String = (response.Content.ReadAsStringAsync().Result)
                    Dim jsonObj = JsonConvert.DeserializeObject(Of Object)(jsonStr)
                    RaiseUpdateSyncStatus("Task Updating...")
                    ' Uses remoteServerID when it is non-zero; otherwise it uses the id carried in
                    ' the argument.
                    ParseTask(sTaskArg.OTDB, jsonObj, getAllRecords, sTaskArg.TaskLastModifiedDate, If(remoteServerID <> 0, remoteServerID, sTaskArg.RemoteServerID))
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Function SyncProjectUsersWithServer(projectID As Long, Optional source As String = "") As List(Of ProjectUserArg) Implements ITaskSync.SyncProjectUsersWithServer
        Return Nothing
    End Function

    Public Sub SyncDeleteTasksWithServer(OTDB As OTDatabase, Optional source As String = "", Optional remoteServerID As Long = 0) Implements ITaskSync.SyncDeleteTasksWithServer
        Try
            Dim requestUrl As String = String.Format("{0}/oapi/outputtask", PluginHost.GetServerIpPort())
            Dim param As String = String.Empty
            ' The delete sync time is always stored under server id 0. When it is missing, an
            ' empty syncdate= is sent.
            Dim lastDeleteSyncDate As String = (New OTSettings).GetSettingValue(OTDB, GetDeleteSyncKey(source, 0))
            If lastDeleteSyncDate Is Nothing Then : lastDeleteSyncDate = String.Empty : End If
            Using client = New Net.Http.HttpClient()
                requestUrl = String.Format("{0}?type=deletedtask&userid={1}&syncdate={2}&source={3}",
                                           requestUrl, User.UserServices.GetCurrentUser().UserId, lastDeleteSyncDate, source)
                Dim response As Net.Http.HttpResponseMessage = client.GetAsync(requestUrl).Result
                If response.IsSuccessStatusCode Then
                    Dim jsonStr As String = (response.Content.ReadAsStringAsync().Result)
                    Dim jsonObj = JsonConvert.DeserializeObject(Of Object)(jsonStr)
                    ' Hands the deleted-task list to ParseDeleteTask, which applies it to the
                    ' local database for this source.
                    ParseDeleteTask(PluginHost, OTDB, jsonObj, source, 0)
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends otUsers as arg1 with type=otmapusers and converts the reply through ProcessOTUsers. A
    ''' non-success status or an exception returns Nothing.
    ''' </summary>
    Public Function GetOTUsers(gKey As String, otUsers As String) As List(Of Long) Implements ITaskSync.GetOTUsers
        Try
            Dim requestUrl As String = String.Format("{0}/oapi/outputtask", PluginHost.GetServerIpPort())
            Dim param As String = String.Empty
            param = String.Format("&arg1={0}", otUsers)
            Using client = New Net.Http.HttpClient()
                requestUrl = String.Format("{0}?type=otmapusers&userid={1}{2}", requestUrl, User.UserServices.GetCurrentUser().UserId, param)
                Dim response As Net.Http.HttpResponseMessage = client.GetAsync(requestUrl).Result
                If response.IsSuccessStatusCode Then
                    Dim jsonStr As String = (response.Content.ReadAsStringAsync().Result)
                    Dim jsonObj = JsonConvert.DeserializeObject(Of Object)(jsonStr)
                    Return ProcessOTUsers(jsonObj)
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as GetOTUsers, using type=ottoommapusers and ProcessOTOMUsers. A non-success
    ''' status or an exception returns Nothing.
    ''' </summary>
    Public Function GetOTOUMUsers(messageID As String, otUsers As String) As List(Of String) Implements ITaskSync.GetOTOUMUsers
        Try
            Dim requestUrl As String = String.Format("{0}/oapi/outputtask", PluginHost.GetServerIpPort())
            Dim param As String = String.Empty
            param = String.Format("&arg1={0}", otUsers)
            Using client = New Net.Http.HttpClient()
                requestUrl = String.Format("{0}?type=ottoommapusers&userid={1}{2}", requestUrl, User.UserServices.GetCurrentUser().UserId, param)
                Dim response As Net.Http.HttpResponseMessage = client.GetAsync(requestUrl).Result
                If response.IsSuccessStatusCode Then
                    Dim jsonStr As String = (response.Content.ReadAsStringAsync().Result)
                    Dim jsonObj = JsonConvert.DeserializeObject(Of Object)(jsonStr)
                    Return ProcessOTOMUsers(jsonObj)
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Registers the OT user id (arg1) and token (arg2) for the current user through a type=signin
    ''' GET.
    ''' </summary>
    Public Sub UpdateTokenToServer(OT_USER_ID As Long, OT_TOKEN As String) Implements ITaskSync.UpdateTokenToServer
        Try
            Dim requestUrl As String = String.Format("{0}/oapi/outputtask", PluginHost.GetServerIpPort())
            Dim result As Boolean = False
            Using client = New Net.Http.HttpClient()
                requestUrl = String.Format("{0}?type=signin&userid={1}&arg1={2}&arg2={3}",
                requestUrl, User.UserServices.GetCurrentUser().UserId, OT_USER_ID, OT_TOKEN)
                Dim response As Net.Http.HttpResponseMessage = client.GetAsync(requestUrl).Result
                If response.IsSuccessStatusCode Then
                    Dim jsonStr As String = (response.Content.ReadAsStringAsync().Result)
                    Dim jsonObj = JsonConvert.DeserializeObject(Of Object)(jsonStr)
                    Dim responseStatus As String = GetVal(jsonObj, "success")
                    ' This comparison is case-sensitive, unlike the ToLower checks elsewhere. If
                    ' GetVal gives Nothing, the call throws and the error is logged.
                    result = responseStatus.Equals("true")
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the server to notify followers for a source. Only the status code is checked; the body
    ''' is not read.
    ''' </summary>
    Public Sub SendSyncToUsers(projectID As Long, followersList As List(Of Long), source As String, Optional taskType As String = "") Implements ITaskSync.SendSyncToUsers
        Try
            ' An empty source sends nothing.
            If String.IsNullOrEmpty(source) Then : Return : End If
            ' Joins the ids into the query string, e.g. {3, 8} becomes "3,8". An empty list gives
            ' "followers=".
            Dim followers = String.Join(Of Long)(",", followersList)
            Dim requestUrl As String = String.Format("{0}/oapi/outputtask", PluginHost.GetServerIpPort())
            Dim isSuccess As Boolean = False
            Using client = New Net.Http.HttpClient()
                requestUrl = String.Format("{0}?type=syncot&userid={1}&followers={2}&source={3}",
                requestUrl, User.UserServices.GetCurrentUser().UserId, followers, source)
                Dim response As Net.Http.HttpResponseMessage = client.GetAsync(requestUrl).Result
                If (response.IsSuccessStatusCode) Then
                    isSuccess = True
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
End Class
End Namespace
