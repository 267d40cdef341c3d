' Implements ITaskSync by sending most calls either to the built-in sync task from
' GetBuiltInSyncTask, when the source string is empty, or to a remote task service at OT_URL, when
' a source is given. Each remote call builds JSON with Newtonsoft.Json and sends it through a
' fresh HttpClient that carries OT_TOKEN in an "Authorization-ot" header, blocking on .Result for
' the reply. Parsed replies go to SyncServer parsers, and changes are announced through
' RaiseAddResponse, RaiseDeletedTasks and SendSyncToUsers. A remote sync runs in a fixed order:
' projects first, then tasks changed since a stored or last-modified date, then deletions.
Imports OM.Packet
Imports System.Net.Http
Imports OM.DataEntity
Imports BELREDOR.Common

Public Class OTTaskSync
    Implements ITaskSync

    ''' <summary>
    ''' Posts the username as email, together with the password, to the authorize endpoint. A
    ''' non-empty "message" field in the reply, or failing that an "error" field, is treated as a
    ''' rejection. Only a reply with neither field goes on to ProcessLoginResponse, the saved login
    ''' name and the token push. A reply that deserializes to Nothing returns quietly and raises no
    ''' connection state.
    ''' </summary>
    Public Sub Login(ByVal arg As BELREDOR.Packet.LoginRequestArg) Implements ITaskSync.Login
        Try
            Dim url As String = String.Format("{0}/api/v1/auth/authorize/", OT_URL)
            Dim authorizeArg As AuthorizePostRequest = New AuthorizePostRequest()
            authorizeArg.email = arg.username
            authorizeArg.password = arg.password
            Using client As HttpClient = New HttpClient()
                Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(authorizeArg)
                Dim strContent As StringContent = New StringContent(json, System.Text.Encoding.UTF8, "application/json")
                ' .Result blocks the calling thread until the request completes, and a transport
                ' failure surfaces here as an AggregateException that the catch below handles.
                Dim response As HttpResponseMessage = client.PostAsync(url, strContent).Result
                Dim jsonString As String = response.Content.ReadAsStringAsync().Result
                Dim result As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(jsonString)

                If result Is Nothing Then Return
                ' The HTTP status is not checked, so an error reply is recognised only by these
                ' body fields. For example, a body of {"message":"bad password"} raises
                ' AuthenticatedFailed with that text and returns before ProcessLoginResponse.
                Dim msg As String = CStr(GetVal(result, "message"))
                If String.IsNullOrEmpty(msg) Then
                    msg = GetVal(result, "error")
                End If

                If Not String.IsNullOrEmpty(msg) Then
                    SyncServer.RaiseConnectionState(ConnectionState.AuthenticatedFailed, msg)
                    Return
                End If

                ' Order matters here: the login response is processed first, then the name is
                ' saved, then the token is sent on through the built-in task.
                SyncServer.ProcessLoginResponse(result)
                SaveOTLoginName(arg.username)
                UpdateTokenToServer()
            End Using
        Catch ex As Exception
            ' The failure text is the exception message followed, on a new line, by the inner
            ' exception's full text when one exists, so the underlying HTTP error reaches the
            ' connection-state listener and not only the wrapper message.
            Dim msg As Text.StringBuilder = New Text.StringBuilder()
            msg.Append(ex.Message)
            If ex.InnerException IsNot Nothing Then
                msg.Append(vbCrLf).Append(ex.InnerException)
            End If
            SyncServer.RaiseConnectionState(ConnectionState.AuthenticatedFailed, msg.ToString())
            LogData(ex)
        End Try
    End Sub

    Public Sub Logout() Implements ITaskSync.Logout
        Try

            ' Logout always goes through the built-in sync task, whatever source the tasks came
            ' from.
            GetBuiltInSyncTask().Logout()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function ShowLogin() As Boolean Implements ITaskSync.ShowLogin
        Return True
    End Function

    ''' <summary>
    ''' With an empty source, the whole call goes to the built-in task, which fills taskid and
    ''' errorMessage. Otherwise the followers string, a comma list of "id||tag" entries, is
    ''' normalised and gets the assignee added, the dates are converted, and a single-item
    ''' OTPostTaskArg is queued on the thread pool. The result arrives later through
    ''' RaiseAddResponse, so taskid is not assigned on this path, and errorMessage is set only when
    ''' an exception is caught here.
    ''' </summary>
    Public Sub AddTask(ByVal userid As Long, ByRef taskid As Long, ByVal source As String,
     ByVal taskname As String, ByVal startdate As String, ByVal enddate As String, ByVal taskstatusid As Long, ByVal assigneeid As Long, ByVal followers As String,
     ByVal projectid As Long, ByVal projectname As String, ByVal percentageCompleted As Short, ByVal taskPriority As Short, ByVal description As String, ByVal isClosed As Short,
     ByRef errorMessage As String, Optional ByVal assigneename As String = "") Implements ITaskSync.AddTask
        Try
            If String.IsNullOrEmpty(source) Then
                GetBuiltInSyncTask().AddTask(userid, taskid, source, taskname, startdate, enddate, taskstatusid, assigneeid, followers _
                                             , projectid, projectname, percentageCompleted, taskPriority, description, isClosed, errorMessage, assigneename)
            Else
                ' The trailing comma is trimmed first so that the exact comparison with "-1||OT"
                ' below can match. "-1||OT," would not equal it.
                If Not String.IsNullOrEmpty(followers) AndAlso followers.EndsWith(",") Then
                    followers = Left(followers, followers.Length - 1)
                End If

                Dim PostTaskArg As OTPostTaskArg = New OTPostTaskArg()
                Dim task As OTTaskArg = New OTTaskArg()

                ' The literal "-1||OT" is left as it is. Any other value gets the assignee
                ' prepended when no entry starts with that id. The leading comma lets the first
                ' entry match too: for assignee 5 and followers "7||OT,5||OT", the string
                ' ",7||OT,5||OT" contains ",5||", so nothing is added, while followers "7||OT"
                ' become "5||OT,7||OT".
                If Not "-1||OT".Equals(followers) Then
                    If String.Format(",{0}", followers).IndexOf(String.Format(",{0}||", assigneeid)) = -1 Then
                        followers = String.Format("{0}||OT,{1}", assigneeid, followers)
                    End If
                End If


                ' A second trim is needed because empty followers become "5||OT," after the
                ' prepend above, for assignee 5, and end up as "5||OT".
                If Not String.IsNullOrEmpty(followers) AndAlso followers.EndsWith(",") Then
                    followers = Left(followers, followers.Length - 1)
                End If

                ' CDate below replaces these defaults, and the year test after it still treats any
                ' date in 1900 or earlier as meaning no date.
                Dim dtStartDate As Date = #1/1/1900#
                Dim dtEndDate As Date = #1/1/1900#
                ' CDate throws on an empty or unparseable string. The exception is caught,
                ' logged and reported below, and nothing is posted.
                dtStartDate = CDate(startdate)
                dtEndDate = CDate(enddate)

                task.task_id = taskid
                task.name = taskname
                ' UTCOTFormatDate keeps a value at exactly 00:00 as it is and converts any other
                ' time of day to UTC before formatting.
                task.start_date = UTCOTFormatDate(dtStartDate)
                task.finish_date = UTCOTFormatDate(dtEndDate)

                ' A year of 1900 or earlier marks a missing date, so the field is sent as an empty
                ' string and not as a formatted 1900 date.
                If dtStartDate.Year <= 1900 Then
                    task.start_date = String.Empty
                End If
                If dtEndDate.Year <= 1900 Then
                    task.finish_date = String.Empty
                End If

                task.task_status_id = taskstatusid

                task.assignee_id = assigneeid
                ' CovertFollowers keeps only the numeric id before each "||", so "5||OT,7||OT"
                ' becomes the list 5, 7.
                task.followers = CovertFollowers(followers)
                task.description = description
                task.is_closed = isClosed
                task.task_priority = taskPriority
                task.percentage_complete = percentageCompleted

                task.project_id = projectid



                ' The description is set to an empty string so the serialized task carries "" in
                ' place of null.
                If task.description Is Nothing Then
                    task.description = String.Empty
                End If

                PostTaskArg.project_id = projectid
                PostTaskArg.items.Add(task)
                ' QueueUserWorkItem runs the AddTask(OTPostTaskArg) overload on a pool thread with
                ' PostTaskArg as its state, so this method returns before the post finishes. VB's
                ' relaxed delegate conversion lets that Boolean-returning overload with a typed
                ' parameter serve as the callback.
                System.Threading.ThreadPool.QueueUserWorkItem(AddressOf AddTask, PostTaskArg)
            End If

        Catch ex As Exception
            LogData(ex)
            errorMessage = ex.Message
            ' Only remote adds raise an add response on failure. The built-in path reports only
            ' through errorMessage.
            If Not String.IsNullOrEmpty(source) Then
                RaiseAddResponse(False, Nothing, ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a pool thread for remote adds. It gathers the users to notify, posts the task to the
    ''' save endpoint, and counts the task as added when the first entry of task_ids parses to a
    ''' number above zero. It then raises the add response and notifies the gathered users with task
    ''' type "addtask". Callers learn the outcome from RaiseAddResponse.
    ''' </summary>
    Public Function AddTask(ByVal pTaskArg As OTPostTaskArg) As Boolean
        Try
            Dim URL As String = String.Format("{0}/api/v1/tasks/save", OT_URL)
            Dim isAdded As Boolean
            Dim errorMsg As String = String.Empty

            Dim followers As List(Of Long) = New List(Of Long)()

            ' For a task that already has an id above zero, the users that GetProjectTaskUsers
            ' returns for it are gathered before the save and joined with the followers in the
            ' request.
            If pTaskArg.items(0).task_id > 0 Then
                Dim projectUsers As OTProjectTaskUsers = New OTProjectTaskUsers()
                Dim users As List(Of OTProjectTaskUserArgs) = projectUsers.GetProjectTaskUsers(New Long() {pTaskArg.items(0).task_id}, "ot")

                followers.AddRange(users.Select(Function(u) u.UserID).ToList())
            End If

            followers.AddRange(pTaskArg.items(0).followers)
            ' Distinct removes ids that appear both among the stored users and among the
            ' followers. For example, stored users 5, 9 and followers 5, 7 give 5, 9, 7.
            followers = followers.Distinct().ToList()

            Using client As HttpClient = New HttpClient()
                client.DefaultRequestHeaders.Add("Authorization-ot", OT_TOKEN)

                Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(pTaskArg)
                Dim strContent As StringContent = New StringContent(json, System.Text.Encoding.UTF8, "application/json")

                Dim response As HttpResponseMessage = client.PostAsync(URL, strContent).Result
                ' A non-success status leaves isAdded False and errorMsg empty, so the add
                ' response then carries no message.
                If response.IsSuccessStatusCode Then
                    Dim jsonString As String = response.Content.ReadAsStringAsync().Result
                    Dim result As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(jsonString)
                    If result Is Nothing Then Return False
                    Dim task_ids As Object = GetVals(result, "task_ids")
                    Dim temp As Long
                    If task_ids IsNot Nothing Then
                        ' Only the first element of task_ids is read, since Exit For stops after
                        ' one pass. If TryParse fails, temp stays 0 and the message branch runs.
                        For Each obj In task_ids
                            Long.TryParse(obj.ToString(), temp)
                            Exit For
                        Next
                    End If

                    If temp > 0 Then
                        isAdded = True
                    Else
                        errorMsg = GetVal(result, "message")
                    End If
                End If
            End Using

            Dim postTaskArgV2 As PostTaskArg = Nothing
            ' A converted PostTaskArg is built only for a successful add. Otherwise Nothing is
            ' passed to the add response.
            If isAdded AndAlso pTaskArg.items.Count > 0 Then
                postTaskArgV2 = ConvertToPostTaskArg(pTaskArg.items(0))
            End If

            RaiseAddResponse(isAdded, postTaskArgV2, errorMsg)
            ' This call sits outside the success check, so the gathered users are notified whether
            ' or not the add succeeded.
            SendSyncToUsers(pTaskArg.project_id, followers, "ot", "addtask")
        Catch ex As Exception
            LogData(ex)
            RaiseAddResponse(False, Nothing, ex.Message)

        End Try
        Return False
    End Function

    ''' <summary>
    ''' With a source, one status item (task id, status id and closed flag) for the project is
    ''' posted to the same save endpoint used for adds. On a success status with a non-null body,
    ''' the users linked to that task are notified through the task-id overload of SendSyncToUsers.
    ''' Failures are only logged, and the caller gets no result.
    ''' </summary>
    Public Sub UpdateTaskStatus(ByVal pTaskArg As PutTaskStatusArg) Implements ITaskSync.UpdateTaskStatus
        Try
            If String.IsNullOrEmpty(pTaskArg.source) Then
                GetBuiltInSyncTask().UpdateTaskStatus(pTaskArg)
            Else
                Dim URL As String = String.Format("{0}/api/v1/tasks/save", OT_URL)

                Dim ptTaskStatusArg As PostTaskStatusArg = New PostTaskStatusArg()
                Dim OTtaskStatusArgs As OTTaskStatusArg = New OTTaskStatusArg()
                ptTaskStatusArg.project_id = pTaskArg.projectid
                OTtaskStatusArgs.task_id = pTaskArg.taskid
                OTtaskStatusArgs.task_status_id = pTaskArg.taskstatusid
                OTtaskStatusArgs.is_closed = pTaskArg.isclosed

                ptTaskStatusArg.items.Add(OTtaskStatusArgs)

                Using client As HttpClient = New HttpClient()
                    client.DefaultRequestHeaders.Add("Authorization-ot", OT_TOKEN)
                    Dim json = Newtonsoft.Json.JsonConvert.SerializeObject(ptTaskStatusArg)
                    Dim strContent As StringContent = New StringContent(json, System.Text.Encoding.UTF8, "application/json")
                    Dim response As HttpResponseMessage = client.PostAsync(URL, strContent).Result
                    If response.IsSuccessStatusCode Then
                        Dim jsonString = response.Content.ReadAsStringAsync().Result
                        Dim result As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(jsonString)
                        If result Is Nothing Then Return
                        Dim success As String = GetVal(result, "success")
                        If String.IsNullOrEmpty(success) Then success = String.Empty
                        SendSyncToUsers(pTaskArg.projectid, pTaskArg.taskid, "ot")
                    End If
                End Using
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sort order is passed on only when the source is empty. For any other source the call returns
    ''' without effect.
    ''' </summary>
    Public Sub UpdateTaskSortOrder(ByVal pTaskArg As PutTaskSortOrderArg) Implements ITaskSync.UpdateTaskSortOrder
        Try
            If String.IsNullOrEmpty(pTaskArg.source) Then
                GetBuiltInSyncTask().UpdateTaskSortOrder(pTaskArg)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' With a source, the comma list of task ids is posted as deletedItems to the save endpoint.
    ''' When the reply's "success" field is absent or equals "true" in any case, the discussion
    ''' chats are closed, the tasks are deleted locally, the deleted-task event is raised, and the
    ''' users linked to those tasks are notified.
    ''' </summary>
    Public Sub DeleteTask(ByVal userID As Long, ByVal deleteTasks As String, ByVal source As String, ByVal projectID As Long, Optional ByVal groupchatKey As String = "") Implements ITaskSync.DeleteTask
        Try
            If String.IsNullOrEmpty(source) Then
                GetBuiltInSyncTask().DeleteTask(userID, deleteTasks, source, projectID, groupchatKey)
            Else
                Dim URL As String = String.Format("{0}/api/v1/tasks/save", OT_URL)
                Dim deletedTaskArg As OTDeletedTaskArg = New OTDeletedTaskArg()
                deletedTaskArg.project_id = projectID
                ' Each comma-separated piece of deleteTasks must be a numeric id. CLng throws
                ' otherwise, and the exception is only logged.
                For Each t In deleteTasks.Split(","c)
                    deletedTaskArg.deletedItems.Add(CLng(t))
                Next
                Using client As HttpClient = New HttpClient()
                    client.DefaultRequestHeaders.Add("Authorization-ot", OT_TOKEN)
                    Dim json = Newtonsoft.Json.JsonConvert.SerializeObject(deletedTaskArg)
                    Dim strContent As StringContent = New StringContent(json, System.Text.Encoding.UTF8, "application/json")

                    Dim response As HttpResponseMessage = client.PostAsync(URL, strContent).Result
                    If response.IsSuccessStatusCode Then
                        Dim jsonString = response.Content.ReadAsStringAsync().Result

                        Dim result As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(jsonString)

                        If result Is Nothing Then Return
                        Dim success As String = GetVal(result, "success")
                        If String.IsNullOrEmpty(success) Then success = String.Empty

                        ' An empty success value counts as success, so a body without that field
                        ' still triggers the local clean-up. For example, a body of
                        ' {"success":"false"} skips it.
                        If String.IsNullOrEmpty(success) OrElse success.ToLower = "true" Then

                            Dim projectUsers As OTProjectTaskUsers = New OTProjectTaskUsers()
                            ' The linked users are looked up from the same id list before the
                            ' chats are closed and the local delete runs.
                            Dim users As List(Of OTProjectTaskUserArgs) = projectUsers.GetProjectTaskUsers(deleteTasks.Split(","c).Select(Function(t) CLng(t)).ToArray(), "ot")

                            Dim taskIDs = deleteTasks.Split(",").Select(Function(t) CLng(t)).ToArray()
                            Dim OT As OTProjectTask = New OTProjectTask()

                            ' Order: chats for the tasks are closed first, then the local tasks
                            ' are deleted, then listeners are told, and finally users are
                            ' notified.
                            CloseDiscussionChat(taskIDs, source)
                            OT.DeleteProjectTask(taskIDs, source)
                            RaiseDeletedTasks(taskIDs, source)

                            SendSyncToUsers(projectID, users.Select(Function(u) u.UserID).ToList(), "ot")
                        End If

                    End If
                End Using

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Built-in tasks are synced first. Remote tasks are synced only when OT_USER_ID is above zero.
    ''' </summary>
    Public Sub SyncTasks() Implements ITaskSync.SyncTasks
        Try
            SyncTasksBySource("")
            If OT_USER_ID > 0 Then
                SyncTasksBySource("ot")
            End If


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' A remote sync first clears any queued interval job for the source. It then syncs projects
    ''' since the local last-modified date and stops if that fails, otherwise going on to tasks and
    ''' deletions. For source "ot" with OT_USER_ID of zero it returns before any status text is
    ''' shown.
    ''' </summary>
    Public Sub SyncTasksBySource(ByVal source As String) Implements ITaskSync.SyncTasksBySource
        Try
            If String.IsNullOrEmpty(source) Then
                GetBuiltInSyncTask().SyncTasksBySource("")
            Else
                If source = "ot" AndAlso OT_USER_ID = 0 Then
                    Return
                End If
                UpdateSyncStatus("OT Sync...")
                Dim ot As OTProject = New OTProject()
                ' For source "ot", the interval job removed here is the one keyed "TASKSYNC_ot".
                ToDoIntervalTask.RemoveTask(String.Format("TASKSYNC_{0}", source))

                Dim taskLastModifiedDate As Date = ot.GetLastModifiedDate(source)
                ' A False from the project sync ends the run before tasks are fetched. That
                ' includes an invalid-token reply and an exception inside that function, which
                ' leaves its return value at the default False.
                If SyncProjectsWithServer(New SyncTaskArg() With {.TaskLastModifiedDate = taskLastModifiedDate,
                                                                  .Source = source}) = False Then
                    Return
                End If

                SyncTasksExceptProjects(source)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Task sync starts from the stored sync-date setting when there is one, and otherwise from the
    ''' local last-modified date. It then syncs deletions and clears the status text.
    ''' </summary>
    Public Sub SyncTasksExceptProjects(ByVal source As String) Implements ITaskSync.SyncTasksExceptProjects
        Try
            If String.IsNullOrEmpty(source) Then
                GetBuiltInSyncTask().SyncTasksExceptProjects(source)
            Else
                UpdateSyncStatus(ChangeLanguageForText("Sync") & "...")
                Dim ot As OTProjectTask = New OTProjectTask()
                Dim otSetting As OTSettings = New OTSettings()
                Dim syncDateStr As String = otSetting.GetSettingValue(GetSyncKey(source))

                Dim syncDate As Date = #1/1/1900#
                If Not String.IsNullOrEmpty(syncDateStr) Then
                    ' This is an implicit String-to-Date conversion. It follows the current
                    ' culture and throws on an unreadable value, which ends the sync in the catch
                    ' below.
                    syncDate = syncDateStr

                Else
                    syncDate = ot.GetLastModifiedDate(source)
                End If

                Dim taskLastModifiedDate As Date = syncDate

                SyncTasksWithServer(New SyncTaskArg() With {.TaskLastModifiedDate = taskLastModifiedDate,
                                                            .Source = source})


                ' Deletions are synced after task changes within the same run.
                SyncDeleteTasksWithServer(source)


                UpdateSyncStatus("")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reads all projects, appends a source field to the JSON object and hands the result to
    ''' SyncServer.ParseProjects. It returns True only when that parse is reached. A failed status,
    ''' a null body, or a body that deserializes to a plain string, which is reported as
    ''' InvalidToken, all give False.
    ''' </summary>
    Public Function SyncProjectsWithServer(ByVal sTaskArg As SyncTaskArg) As Boolean Implements ITaskSync.SyncProjectsWithServer
        Try
            Dim URL As String = String.Format("{0}/api/v1/time_entries/projects", OT_URL)
            Dim isSynced As Boolean = True
            Using client As HttpClient = New HttpClient()
                client.DefaultRequestHeaders.Add("Authorization-ot", OT_TOKEN)
                Dim response As HttpResponseMessage = client.GetAsync(URL).Result
                If response.IsSuccessStatusCode Then
                    Dim jsonResult As String = response.Content.ReadAsStringAsync().Result

                    ' The invalid-token reply is not a JSON object, so AppendSource is skipped for
                    ' it. Both the bare text and its quoted JSON form are checked.
                    If Not jsonResult = "Invalid API Token" AndAlso Not jsonResult = """Invalid API Token""" Then
                        jsonResult = AppendSource(jsonResult)
                    End If

                    Dim result As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(jsonResult)
                    If result IsNot Nothing Then
                        ' A JSON string literal deserializes to String, which is how an error text
                        ' is told apart from project data.
                        If result.GetType.Equals(GetType(String)) Then
                            SyncServer.RaiseConnectionState(ConnectionState.InvalidToken, result.ToString())
                            isSynced = False
                        Else
                            SyncServer.ParseProjects(result)
                        End If
                    Else
                        isSynced = False
                    End If

                Else
                    isSynced = False
                End If
            End Using
            SyncProjectsWithServer = isSynced
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' When the last-modified date falls after 1900, "/" and the formatted date are added to the
    ''' listing URL so that only changes are requested. Otherwise the full listing is fetched, and
    ''' isGetAllTask tells ParseTask so. The raw reply is wrapped as
    ''' {"tasks":&lt;reply&gt;,"source":"ot"} before parsing.
    ''' </summary>
    Public Sub SyncTasksWithServer(ByVal sTaskArg As SyncTaskArg) Implements ITaskSync.SyncTasksWithServer
        Try
            If String.IsNullOrEmpty(sTaskArg.Source) Then
                GetBuiltInSyncTask().SyncTasksWithServer(sTaskArg)
            Else
                Dim strModifiedDate As String = String.Empty
                Dim isGetAllTask As Boolean = False
                If sTaskArg.TaskLastModifiedDate.Year > 1900 Then
                    ' The date goes through UTCOTFormatDate, so a value with a time of day is sent
                    ' in UTC, while one at exactly 00:00 is sent unchanged.
                    strModifiedDate = String.Format("/{0}", UTCOTFormatDate(sTaskArg.TaskLastModifiedDate))
                Else
                    isGetAllTask = True
                End If
                Dim URL As String = String.Format("{0}/api/v1/tasks/listing{1}", OT_URL, strModifiedDate)


                Using client As HttpClient = New HttpClient()
                    client.DefaultRequestHeaders.Add("Authorization-ot", OT_TOKEN)
                    Dim response As HttpResponseMessage = client.GetAsync(URL).Result
                    If response.IsSuccessStatusCode Then

                        Dim jsonResult = response.Content.ReadAsStringAsync().Result
                        jsonResult = "{""tasks"":" & jsonResult & ",""source"":""ot""}"

                        Dim result As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(jsonResult)
                        UpdateSyncStatus("OT Task Updating...")

                        ' The original last-modified date is passed along with the parsed reply,
                        ' together with the full-listing flag.
                        SyncServer.ParseTask(result, isGetAllTask, sTaskArg.TaskLastModifiedDate)

                    End If
                End Using
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Gets the users of one project and returns what SyncServer.ParseProjectUsers builds from the
    ''' reply. A non-success status or an exception leaves the result as Nothing.
    ''' </summary>
    Public Function SyncProjectUsersWithServer(ByVal projectID As Long, Optional ByVal source As String = "") As List(Of ProjectUserArg) Implements ITaskSync.SyncProjectUsersWithServer
        Try
            Dim URL As String = String.Format("{0}/api/v1/tasks/project/{1}", OT_URL, projectID)

            Using client As HttpClient = New HttpClient()
                client.DefaultRequestHeaders.Add("Authorization-ot", OT_TOKEN)
                Dim response As HttpResponseMessage = client.GetAsync(URL).Result
                If response.IsSuccessStatusCode Then
                    Dim jsonResult = response.Content.ReadAsStringAsync().Result
                    Dim result As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(jsonResult)
                    SyncProjectUsersWithServer = SyncServer.ParseProjectUsers(result)
                    Return SyncProjectUsersWithServer
                End If
            End Using

        Catch ex As Exception
            LogData(ex)
        End Try

    End Function


    ''' <summary>
    ''' Asks for tasks deleted since the stored delete-sync date, or for all deleted tasks when no
    ''' date is stored or it falls in 1900 or earlier. The reply's task_ids, a comma-separated
    ''' string, becomes a Long array. That array, with last_updated_date as sync_date and source
    ''' "ot", goes into a ProjectTaskDeletedResponse, which is serialized and parsed back for
    ''' SyncServer.ParseDeleteTask.
    ''' </summary>
    Public Sub SyncDeleteTasksWithServer(Optional ByVal source As String = "") Implements ITaskSync.SyncDeleteTasksWithServer
        Try
            If String.IsNullOrEmpty(source) Then
                GetBuiltInSyncTask().SyncDeleteTasksWithServer(source)
            Else

                Dim strModifiedDate As String = String.Empty
                Dim otSetting As OTSettings = New OTSettings()
                Dim syncDeleteDateStr As String = otSetting.GetSettingValue(GetDeleteSyncKey(source))
                If syncDeleteDateStr Is Nothing Then
                    syncDeleteDateStr = String.Empty
                End If
                Dim syncDate As Date = #1/1/1900#
                If Not String.IsNullOrEmpty(syncDeleteDateStr) Then
                    syncDate = syncDeleteDateStr
                End If
                If syncDate.Year > 1900 Then
                    ' The stored string is reformatted as yyyy-MM-dd HH:mm:ss without UTC
                    ' conversion, unlike the date in the task listing URL.
                    strModifiedDate = String.Format("/{0}", OTFormatDate(syncDeleteDateStr))
                End If
                Dim URL As String = String.Format("{0}/api/v1/tasks/deleted{1}", OT_URL, strModifiedDate)
                Using client As HttpClient = New HttpClient()
                    client.DefaultRequestHeaders.Add("Authorization-ot", OT_TOKEN)

                    Dim response As HttpResponseMessage = client.GetAsync(URL).Result
                    If response.IsSuccessStatusCode Then
                        Dim jsonResult = response.Content.ReadAsStringAsync().Result
                        Dim objR As ProjectTaskDeletedResponse = New ProjectTaskDeletedResponse()

                        If Not String.IsNullOrEmpty(jsonResult) Then
                            Dim objDeleted As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(jsonResult)
                            ' objDeleted is late-bound, so a missing "task_ids" or
                            ' "last_updated_date" key makes ToString fail on Nothing, and the sync
                            ' ends in the catch.
                            Dim task_ids As String = objDeleted("task_ids").ToString()
                            If Not String.IsNullOrEmpty(task_ids) Then

                                ' For example, "12,15" gives the array 12, 15. An empty string
                                ' leaves task_ids at its default.
                                objR.task_ids = Split(task_ids, ",").Select(Function(tid) CLng(tid)).ToArray()
                            End If
                            objR.sync_date = objDeleted("last_updated_date").ToString()
                            objR.source = "ot"

                            ' The round trip through JSON gives ParseDeleteTask the same kind of
                            ' generic deserialized object that the other SyncServer parsers
                            ' receive.
                            jsonResult = Newtonsoft.Json.JsonConvert.SerializeObject(objR)
                            Dim result As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(jsonResult)
                            SyncServer.ParseDeleteTask(result, source)

                        End If

                    End If
                End Using
            End If


        Catch ex As Exception
            LogData(ex)

        End Try

    End Sub
    ''' <summary>
    ''' Formats with the invariant culture so the text is the same on every machine, and does no
    ''' time-zone conversion.
    ''' </summary>
    Public Function OTFormatDate(ByVal dt As Date) As String
        OTFormatDate = dt.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)

    End Function

    ''' <summary>
    ''' A value whose hour and minute are both zero is treated as date-only and formatted unchanged,
    ''' so it is not shifted into another day. Any other time is converted to UTC first: 14:30 local
    ''' is sent as its UTC equivalent.
    ''' </summary>
    Public Function UTCOTFormatDate(ByVal dt As Date) As String
        If dt.Hour = 0 AndAlso dt.Minute = 0 Then
            UTCOTFormatDate = dt.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Else
            UTCOTFormatDate = dt.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End If

    End Function
    ''' <summary>
    ''' This overload handles stored strings: CDate parses the text with the current culture, then
    ''' the Date overload formats it.
    ''' </summary>
    Private Function OTFormatDate(ByVal dt As String) As String
        Return OTFormatDate(CDate(dt))
    End Function

    ''' <summary>
    ''' Splits on commas and converts the text before "||" in each entry with Val, which reads
    ''' leading digits and gives 0 when there are none. For example, "5||OT,x||OT" yields 5, 0. An
    ''' empty or Nothing input yields an empty list.
    ''' </summary>
    Private Function CovertFollowers(ByVal followers As String) As List(Of Long)
        Try
            Dim arrF() As String = New String() {}
            If Not String.IsNullOrEmpty(followers) Then
                arrF = Split(followers, ",")
            End If
            Dim arrTmp() As String
            Dim flist As List(Of Long) = New List(Of Long)()
            For Each ob In arrF
                arrTmp = Split(ob, "||")
                flist.Add(CLng(Val(arrTmp(0))))
            Next
            CovertFollowers = flist
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Drops the last character of the JSON text, the closing brace of the object, and appends a
    ''' source field, so {"a":1} becomes {"a":1,"source":"ot"}. An empty input comes back unchanged.
    ''' </summary>
    Private Function AppendSource(ByVal jsonResult As String) As String
        Try
            If Not String.IsNullOrEmpty(jsonResult) Then
                Return jsonResult.Substring(0, jsonResult.Length - 1) & ",""source"":""ot""}"
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return jsonResult
    End Function

    ''' <summary>
    ''' Looks up the users linked to one task and notifies them. An empty source returns at once.
    ''' </summary>
    Public Sub SendSyncToUsers(ByVal projectID As Long, ByVal taskID As Long, ByVal source As String)
        Try
            If String.IsNullOrEmpty(source) Then Return
            Dim projectUsers As OTProjectTaskUsers = New OTProjectTaskUsers()
            Dim users As List(Of OTProjectTaskUserArgs) = projectUsers.GetProjectTaskUsers(New Long() {taskID}, source)

            SendSyncToUsers(projectID, users.Select(Function(u) u.UserID).ToList(), source)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Notification is handed to the built-in sync task for every source, and any failure is only
    ''' logged.
    ''' </summary>
    Public Sub SendSyncToUsers(ByVal projectID As Long, ByVal followersList As List(Of Long), ByVal source As String, Optional ByVal taskType As String = "") Implements ITaskSync.SendSyncToUsers
        Try
            GetBuiltInSyncTask().SendSyncToUsers(projectID, followersList, source, taskType)

        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' User lookups for a key and a user string are delegated to the built-in sync task.
    ''' </summary>
    Public Function GetOTUsers(ByVal gKey As String, ByVal otUsers As String) As List(Of Long) Implements ITaskSync.GetOTUsers
        Return GetBuiltInSyncTask().GetOTUsers(gKey, otUsers)
    End Function

    Public Function GetOTOUMUsers(ByVal messageID As String, ByVal otUsers As String) As List(Of String) Implements ITaskSync.GetOTOUMUsers
        Return GetBuiltInSyncTask().GetOTOUMUsers(messageID, otUsers)
    End Function

    ''' <summary>
    ''' Called at the end of a successful Login. The token push itself is done by the built-in task.
    ''' </summary>
    Private Sub UpdateTokenToServer() Implements ITaskSync.UpdateTokenToServer
        Try
            GetBuiltInSyncTask().UpdateTokenToServer()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
