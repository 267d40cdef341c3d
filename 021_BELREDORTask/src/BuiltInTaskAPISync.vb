' Implements the task-sync contract by calling a single HTTP endpoint, /oapi/outputtask on the
' plugin host, and picking the operation by HTTP verb and a "type" query value. Each call creates
' its own HttpClient, blocks on .Result, deserializes the JSON reply as a loose object and reads
' fields through GetVal, then passes results to SyncServer, Actions or EventHandlers. A source
' sync runs projects first and, only if that reports success, tasks and then deleted tasks. Each
' stage sends its last-modified date as syncdate only when that date's year is after 1900. Methods
' that make requests catch and log their exceptions instead of throwing, so callers learn the
' outcome only from return values or raised events.
Imports System.Threading
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Text
Imports BELREDOR.User
Imports BELREDOR.Common

''' <summary>
''' Holds no fields: the host address, current user and stored sync dates are read from shared
''' modules and settings at the moment each method runs.
''' </summary>
Public Class BuiltInTaskAPISync
    Implements ITaskSync

    ''' <summary>
    ''' Empty body: the argument is ignored and no request is sent.
    ''' </summary>
    Public Sub Login(arg As LoginRequestArg) Implements ITaskSync.Login
    End Sub
    Public Sub Logout() Implements ITaskSync.Logout
        Try
            ' Sign-out is a GET with type=signout and the current user id. Any success status
            ' leads to Actions.OTSignout, whatever value the "success" field holds.
            Dim requestUri As String = String.Format("{0}/oapi/outputtask", PLUGIN_HOST.GetServerIpPort())
            Using client As New HttpClient()
                requestUri = String.Format("{0}?type=signout&userid={1}", requestUri, UserServices.GetCurrentUser().UserId)
                Dim response As HttpResponseMessage = client.GetAsync(requestUri).Result
                If response.IsSuccessStatusCode Then
                    Dim dataObjects = JsonConvert.DeserializeObject(Of Object)(response.Content.ReadAsStringAsync().Result)
                    Dim result As String = GetVal(dataObjects, "success")
                    Actions.OTSignout()
                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Always returns False.
    ''' </summary>
    Public Function ShowLogin() As Boolean Implements ITaskSync.ShowLogin
        Return False
    End Function

    ''' <summary>
    ''' Copies the parameters into a PostTaskArg and queues the POST on the thread pool, so this
    ''' returns before the server answers. The outcome, including a server-assigned task id, reaches
    ''' callers only through EventHandlers.RaiseAddResponse, not through the ByRef taskid or
    ''' errorMessage.
    ''' </summary>
    Public Sub AddTask(userid As Long, ByRef taskid As Long, source As String, taskname As String, startdate As String, enddate As String, taskstatusid As Long, assigneeid As Long, followers As String,
                       projectid As Long, projectname As String, percentageCompleted As Short, taskPriority As Short, description As String, isClosed As Short, ByRef errorMessage As String, Optional assigneename As String = "") Implements ITaskSync.AddTask
        Try
            Dim pTaskArg As PostTaskArg = New PostTaskArg()
            ' Drops a single trailing comma from the follower list: "12,15," becomes "12,15", but
            ' "12,," only becomes "12,".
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
            'Sync USER in this Group to Open Message Server 
            If taskid > 0 Then
                ' Only an existing task (taskid above 0) gets its group-chat membership synced,
                ' using the users currently stored for that task and source. This and the POST
                ' below are separate pool work items, so they can finish in either order.
                Dim arg = New AddDeleteUserInGroupArgs()
                Dim otPUsers As New OTProjectTaskUsers
                arg.ProjectTaskUserArg = otPUsers.GetProjectTaskUsers({pTaskArg.taskid}, pTaskArg.source)
                arg.PTaskArg = pTaskArg
                arg.ProjectID = projectid
                ThreadPool.QueueUserWorkItem(Sub(a) SyncServer.AddDeleteUserInGroupChat(a), arg)
            End If
            'Done Add group user
            ThreadPool.QueueUserWorkItem(Sub(arg) AddTask(arg), pTaskArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' POSTs the argument as JSON. A non-empty "task_id" in the reply is parsed into
    ''' pTaskArg.taskid, so the raised event carries the server's id. For example, {"task_id":"57"}
    ''' sets taskid to 57 and reports success. Without it, the reply's "message" becomes the error
    ''' text.
    ''' </summary>
    Public Function AddTask(pTaskArg As PostTaskArg) As Boolean
        Dim isRaised As Boolean = False
        Try
            Dim requestUri As String = String.Format("{0}/oapi/outputtask", PLUGIN_HOST.GetServerIpPort())
            Dim errorMessage As String = String.Empty
            Dim isSuccess As Boolean
            Using client As New HttpClient()
                Dim serialObject = JsonConvert.SerializeObject(pTaskArg)
                Dim stringContent = New StringContent(serialObject, Encoding.UTF8, "application/json")
                Dim response As HttpResponseMessage = client.PostAsync(requestUri, stringContent).Result
                If response.IsSuccessStatusCode Then
                    Dim dataObjects = JsonConvert.DeserializeObject(Of Object)(response.Content.ReadAsStringAsync().Result)
                    ' A null body returns before the event is raised, so listeners get no add
                    ' response in this case.
                    If dataObjects Is Nothing Then Return False
                    Dim result As String = GetVal(dataObjects, "task_id")
                    If Not String.IsNullOrEmpty(result) Then
                        Long.TryParse(result, pTaskArg.taskid)
                        isSuccess = True
                    Else
                        errorMessage = GetVal(dataObjects, "message")
                    End If
                End If
            End Using
            ' Set before raising, so that if a listener throws, the catch below does not raise a
            ' second add response for the same task.
            isRaised = True
            EventHandlers.RaiseAddResponse(isSuccess, pTaskArg, errorMessage)
        Catch ex As Exception
            LogData(ex)
            ' Makes sure listeners still get one failed response, with an empty message, when the
            ' request or parsing throws before the event.
            If Not isRaised Then EventHandlers.RaiseAddResponse(False, pTaskArg, String.Empty)
        End Try
        ' False on every path that reaches here; the real outcome is the isSuccess value passed to
        ' the add-response event.
        Return False
    End Function

    ''' <summary>
    ''' Sends the status change as a PUT whose body is the serialized argument. Nothing is returned
    ''' or raised, so callers get no confirmation either way.
    ''' </summary>
    Public Sub UpdateTaskStatus(pTaskArg As PutTaskStatusArg) Implements ITaskSync.UpdateTaskStatus
        Try
            Dim requestUri As String = String.Format("{0}/oapi/outputtask", PLUGIN_HOST.GetServerIpPort())
            Using client As New HttpClient()
                Dim serialObject = JsonConvert.SerializeObject(pTaskArg)
                Dim stringContent = New StringContent(serialObject, Encoding.UTF8, "application/json")
                Dim response As HttpResponseMessage = client.PutAsync(requestUri, stringContent).Result
                If response.IsSuccessStatusCode Then
                    Dim dataObjects = JsonConvert.DeserializeObject(Of Object)(response.Content.ReadAsStringAsync().Result)
                    If dataObjects Is Nothing Then Return
                    Dim result As String = GetVal(dataObjects, "success")
                    If String.IsNullOrEmpty(result) Then result = String.Empty
                    If result.ToLower() = "true" Then
                    Else
                    End If
                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The extra parameters are built with a leading "&amp;" so they append after source. For
    ''' example, arg1=3, taskid=10, projectid=2 gives
    ''' "...&amp;source=X&amp;arg1=3&amp;taskid=10&amp;projectid=2". All values are inserted into
    ''' the query without encoding.
    ''' </summary>
    Public Sub UpdateTaskSortOrder(pTaskArg As PutTaskSortOrderArg) Implements ITaskSync.UpdateTaskSortOrder
        Try
            Dim requestUri As String = String.Format("{0}/oapi/outputtask", PLUGIN_HOST.GetServerIpPort())
            Dim params As String = String.Format("&arg1={0}&taskid={1}&projectid={2}", pTaskArg.arg1, pTaskArg.taskid, pTaskArg.projectid)
            Using client As New HttpClient()
                requestUri = String.Format("{0}?type=updatesortorder&userid={1}&source={2}{3}", requestUri, UserServices.GetCurrentUser().UserId, pTaskArg.source, params)
                Dim response As HttpResponseMessage = client.GetAsync(requestUri).Result
                If response.IsSuccessStatusCode Then
                    Dim dataObjects = JsonConvert.DeserializeObject(Of Object)(response.Content.ReadAsStringAsync().Result)
                    If dataObjects Is Nothing Then Return
                    Dim result As String = GetVal(dataObjects, "success")
                    If String.IsNullOrEmpty(result) Then result = String.Empty
                    If result.ToLower() = "true" Then
                    Else
                    End If
                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes on the server through a DELETE with the ids in the query string. Local cleanup runs
    ''' only when the reply's "success" equals "true" in any letter case: close the discussion
    ''' chats, delete the local task rows, then raise the deleted-tasks event, in that order.
    ''' </summary>
    Public Sub DeleteTask(userID As Long, deleteTasks As String, source As String, projectID As Long, Optional groupchatKey As String = "") Implements ITaskSync.DeleteTask
        Try
            Dim requestUri As String = String.Format("{0}/oapi/outputtask?userid={1}&taskids={2}&source={3}&projectid={4}&groupchatKey={5}", PLUGIN_HOST.GetServerIpPort(), userID, deleteTasks, source, projectID, groupchatKey)
            Using client As New HttpClient()
                Dim response As HttpResponseMessage = client.DeleteAsync(requestUri).Result
                If response.IsSuccessStatusCode Then
                    Dim dataObjects = JsonConvert.DeserializeObject(Of Object)(response.Content.ReadAsStringAsync().Result)
                    If dataObjects Is Nothing Then Return
                    Dim result As String = GetVal(dataObjects, "success")
                    If String.IsNullOrEmpty(result) Then result = String.Empty
                    If result.ToLower() = "true" Then
                        ' deleteTasks must be comma-separated numbers: "4,9" becomes {4, 9}. An
                        ' empty piece, such as one left by a trailing comma, fails conversion; the
                        ' catch logs it and no local cleanup runs, even though the server already
                        ' accepted the delete.
                        Dim deleteTaskArray = deleteTasks.Split(","c).Select(Function(t) CType(t, Long)).ToArray()
                        Dim oTProjectTask As New OTProjectTask
                        Actions.CloseDiscussionChat(deleteTaskArray, source)
                        oTProjectTask.DeleteProjectTask(deleteTaskArray, source)
                        EventHandlers.RaiseDeletedTasks(deleteTaskArray, source)
                    End If
                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SyncTasks() Implements ITaskSync.SyncTasks
        Try
            ' Goes through SyncServer with an empty source rather than calling this class's
            ' SyncTasksBySource directly.
            SyncServer.SyncTasksBySource("")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SyncTasksBySource(source As String) Implements ITaskSync.SyncTasksBySource
        Try
            ' Shows the localized "Sync..." status. It stays on screen if the project stage fails,
            ' because only SyncTasksExceptProjects clears it.
            Actions.UpdateSyncStatus(ChangeLanguageForText("Sync") & "...")
            Dim oTProject As New OTProject()
            ' Removes any queued interval task named TASKSYNC_ followed by the source, for example
            ' "TASKSYNC_" for an empty source.
            ToDoIntervalTask.RemoveTask(String.Format("TASKSYNC_{0}", source))
            Dim taskLastModifiedDate As DateTime = oTProject.GetLastModifiedDate(source)
            ' Tasks are synced only after projects. An invalid-token reply, an empty reply or an
            ' exception in the project stage stops the sync here.
            If (False = SyncProjectsWithServer(New SyncTaskArg() With {.TaskLastModifiedDate = taskLastModifiedDate, .Source = source})) Then Return
            SyncTasksExceptProjects(source)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SyncTasksExceptProjects(source As String) Implements ITaskSync.SyncTasksExceptProjects
        Try
            Actions.UpdateSyncStatus(ChangeLanguageForText("Sync") & "...")
            Dim oTProjectTask As New OTProjectTask()
            Dim oTSettings As New OTSettings()

            Dim taskLastModifiedDate As DateTime
            ' A date stored under GetSyncKey(source) takes precedence; otherwise the newest local
            ' task modification date is used. The 1900-01-01 default is replaced in both branches.
            ' CDate parses the stored text with the current culture.
            Dim taskLastModifiedDateString As String = oTSettings.GetSettingValue(GetSyncKey(source))
            taskLastModifiedDate = New DateTime(1900, 1, 1)
            If Not String.IsNullOrEmpty(taskLastModifiedDateString) Then
                taskLastModifiedDate = CDate(taskLastModifiedDateString)
            Else
                taskLastModifiedDate = oTProjectTask.GetLastModifiedDate(source)
            End If
            ' Changed tasks are fetched before deleted tasks, and the status text is cleared only
            ' after both requests.
            SyncTasksWithServer(New SyncTaskArg() With {.TaskLastModifiedDate = taskLastModifiedDate, .Source = source})
            SyncDeleteTasksWithServer(source)
            Actions.UpdateSyncStatus("")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' GETs type=project for the current user and source, and returns whether the project stage may
    ''' continue. A reply that deserializes to a plain string is reported as InvalidToken with that
    ''' text. A null reply returns False. A non-success HTTP status leaves isSuccess True. An
    ''' exception falls through to the Boolean default, False.
    ''' </summary>
    Public Function SyncProjectsWithServer(sTaskArg As SyncTaskArg) As Boolean Implements ITaskSync.SyncProjectsWithServer
        Try
            Dim requestUri As String = String.Format("{0}/oapi/outputtask", PLUGIN_HOST.GetServerIpPort())
            Dim params As String = String.Empty
            Dim isSuccess As Boolean = True
            ' The 1900-01-01 default means no earlier sync date, so the request goes out without
            ' syncdate.
            If (sTaskArg.TaskLastModifiedDate.Year > 1900) Then
                params = String.Format("&syncdate={0}", UTCFormatDate(sTaskArg.TaskLastModifiedDate))
            End If
            Using client As New HttpClient()
                requestUri = String.Format("{0}?type=project&userid={1}&source={2}{3}", requestUri, UserServices.GetCurrentUser().UserId, sTaskArg.Source, params)
                Dim response As HttpResponseMessage = client.GetAsync(requestUri).Result
                If response.IsSuccessStatusCode Then 'project successfully synchronized
                    Dim dataObjects = JsonConvert.DeserializeObject(Of Object)(response.Content.ReadAsStringAsync().Result)

                    If dataObjects IsNot Nothing Then
                        If dataObjects.GetType().Equals(GetType(String)) Then
                            SyncServer.RaiseConnectionState(ConnectionState.InvalidToken, dataObjects.ToString())
                            isSuccess = False
                        Else
                            SyncServer.ParseProjects(dataObjects)
                        End If
                    Else
                        isSuccess = False
                    End If
                End If
            End Using
            Return isSuccess
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Does nothing unless the plugin host reports it is authenticated. With no usable date, the
    ''' request omits syncdate and ParseTask is told it is a full sync. Otherwise the date is sent
    ''' and also passed to ParseTask.
    ''' </summary>
    Public Sub SyncTasksWithServer(sTaskArg As SyncTaskArg) Implements ITaskSync.SyncTasksWithServer
        Try
            If Not PLUGIN_HOST.IsAuthenticated() Then Return
            Dim requestUri As String = String.Format("{0}/oapi/outputtask", PLUGIN_HOST.GetServerIpPort())
            Dim params As String = String.Empty
            Dim isFullSync As Boolean
            If (sTaskArg.TaskLastModifiedDate.Year > 1900) Then
                params = String.Format("&syncdate={0}", UTCFormatDate(sTaskArg.TaskLastModifiedDate))
            Else
                isFullSync = True
            End If
            Using client As New HttpClient()
                requestUri = String.Format("{0}?type=task&userid={1}&source={2}{3}", requestUri, UserServices.GetCurrentUser().UserId, sTaskArg.Source, params)
                Dim response As HttpResponseMessage = client.GetAsync(requestUri).Result
                If response.IsSuccessStatusCode Then
                    Dim dataObjects = JsonConvert.DeserializeObject(Of Object)(response.Content.ReadAsStringAsync().Result)
                    ' The reply goes to ParseTask even when it deserialized to Nothing.
                    Actions.UpdateSyncStatus("Task Updating...")
                    SyncServer.ParseTask(dataObjects, isFullSync, sTaskArg.TaskLastModifiedDate)
                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Empty body, so it returns Nothing, the default for a List.
    ''' </summary>
    Public Function SyncProjectUsersWithServer(projectID As Long, Optional source As String = "") As List(Of ProjectUserArg) Implements ITaskSync.SyncProjectUsersWithServer
    End Function
    Public Sub SyncDeleteTasksWithServer(Optional source As String = "") Implements ITaskSync.SyncDeleteTasksWithServer
        Try
            Dim requestUri As String = String.Format("{0}/oapi/outputtask", PLUGIN_HOST.GetServerIpPort())
            Dim params As String = String.Empty
            Dim oTSettings As New OTSettings()

            ' Uses a separate stored date from the task sync, kept under GetDeleteSyncKey(source).
            ' A missing value is sent as an empty syncdate.
            Dim deleteSyncDate As String = oTSettings.GetSettingValue(GetDeleteSyncKey(source))
            If deleteSyncDate Is Nothing Then deleteSyncDate = String.Empty
            Using client As New HttpClient()
                requestUri = String.Format("{0}?type=deletedtask&userid={1}&syncdate={2}&source={3}", requestUri, UserServices.GetCurrentUser().UserId, deleteSyncDate, source)
                Dim response As HttpResponseMessage = client.GetAsync(requestUri).Result
                If response.IsSuccessStatusCode Then
                    Dim dataObjects = JsonConvert.DeserializeObject(Of Object)(response.Content.ReadAsStringAsync().Result)
                    SyncServer.ParseDeleteTask(dataObjects, source)
                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sends otUsers as arg1 with type=otmapusers and returns what SyncServer.ProcessOTUsers builds
    ''' from the reply. A non-success status or an exception returns Nothing.
    ''' </summary>
    Public Function GetOTUsers(gKey As String, otUsers As String) As List(Of Long) Implements ITaskSync.GetOTUsers
        Try
            Dim requestUri As String = String.Format("{0}/oapi/outputtask", PLUGIN_HOST.GetServerIpPort())
            Dim params As String = String.Empty
            params = String.Format("&arg1={0}", otUsers)
            Using client As New HttpClient()
                requestUri = String.Format("{0}?type=otmapusers&userid={1}{2}", requestUri, UserServices.GetCurrentUser().UserId, params)
                Dim response As HttpResponseMessage = client.GetAsync(requestUri).Result
                If response.IsSuccessStatusCode Then
                    Dim dataObjects = JsonConvert.DeserializeObject(Of Object)(response.Content.ReadAsStringAsync().Result)
                    Return SyncServer.ProcessOTUsers(dataObjects)
                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as GetOTUsers but with type=ottoommapusers and SyncServer.ProcessOTOMUsers. The
    ''' result is Nothing when the status is not a success or the call throws.
    ''' </summary>
    Public Function GetOTOUMUsers(messageID As String, otUsers As String) As List(Of String) Implements ITaskSync.GetOTOUMUsers
        Try
            Dim requestUri As String = String.Format("{0}/oapi/outputtask", PLUGIN_HOST.GetServerIpPort())
            Dim params As String = String.Empty
            params = String.Format("&arg1={0}", otUsers)
            Using client As New HttpClient()
                requestUri = String.Format("{0}?type=ottoommapusers&userid={1}{2}", requestUri, UserServices.GetCurrentUser().UserId, params)
                Dim response As HttpResponseMessage = client.GetAsync(requestUri).Result
                If response.IsSuccessStatusCode Then
                    Dim dataObjects = JsonConvert.DeserializeObject(Of Object)(response.Content.ReadAsStringAsync().Result)
                    Return SyncServer.ProcessOTOMUsers(dataObjects)
                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Public Sub UpdateTokenToServer() Implements ITaskSync.UpdateTokenToServer
        Try
            Dim requestUri As String = String.Format("{0}/oapi/outputtask", PLUGIN_HOST.GetServerIpPort())
            Using client As New HttpClient()
                ' Sends OT_USER_ID and OT_TOKEN as arg1 and arg2 of a type=signin GET, as plain
                ' query values.
                requestUri = String.Format("{0}?type=signin&userid={1}&arg1={2}&arg2={3}", requestUri, UserServices.GetCurrentUser().UserId, OT_USER_ID, OT_TOKEN)
                Dim response As HttpResponseMessage = client.GetAsync(requestUri).Result
                If response.IsSuccessStatusCode Then
                    Dim dataObjects = JsonConvert.DeserializeObject(Of Object)(response.Content.ReadAsStringAsync().Result)
                    Dim msg As String = GetVal(dataObjects, "success")
                    msg.Equals("true")
                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SendSyncToUsers(projectID As Long, followersList As List(Of Long), source As String, Optional taskType As String = "") Implements ITaskSync.SendSyncToUsers
        Try
            ' An empty or Nothing source returns without any request.
            If String.IsNullOrEmpty(source) Then Return
            ' Followers are joined with commas, so {3, 8} becomes "3,8". A Nothing list makes
            ' String.Join throw, which the catch logs.
            Dim userIDs As String = String.Join(",", followersList)
            Dim requestUri As String = String.Format("{0}/oapi/outputtask", PLUGIN_HOST.GetServerIpPort())
            Using client As New HttpClient()
                requestUri = String.Format("{0}?type=syncot&userid={1}&followers={2}&source={3}", requestUri, UserServices.GetCurrentUser().UserId, userIDs, source)
                Dim response As HttpResponseMessage = client.GetAsync(requestUri).Result
                If response.IsSuccessStatusCode Then

                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
