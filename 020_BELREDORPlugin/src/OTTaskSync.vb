' Connects the plugin's task interface to an OT web API and to a built-in sync task: most task
' operations test their source with IsOUMTask and hand any source other than "ot" to the object
' from TaskActions.GetBuiltInSyncTask. For "ot", methods build JSON bodies and send them with the
' Authorization-ot header to paths under OTUrl. Each method blocks on the reply with .Result and
' passes the parsed JSON to TaskActions parsers or TaskEventHandlers events. Sync runs projects
' first, then tasks since a stored or derived date, then server-side deletions, and task writes
' end by asking the built-in sync task to notify the affected users. The caller sets PluginHost,
' PluginID, OTUrl, OTToken and OTUserID; Login only raises events and assigns none of them. Most
' errors are caught and logged through DebugLog, and where they are reported it is by events
' rather than by throwing.
Imports OTDB = BELREDOR.OMDB.OTDatabase
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Text

Namespace BELREDOR.Plugin
Public Class OTTaskSync
    Implements ITaskSync

    Private _PluginHost As IPluginHost
    ''' <summary>
    ''' Together with PluginID, passed to TaskActions.GetBuiltInSyncTask to find the delegate that
    ''' handles non-"ot" sources, Logout and user notification, so both need to be set before any of
    ''' those calls.
    ''' </summary>
    Public Property PluginHost() As IPluginHost Implements ITaskSync.PluginHost
        Get
            Return _PluginHost
        End Get
        Set(ByVal value As IPluginHost)
            _PluginHost = value
        End Set
    End Property

    Private _PluginID As String
    Public Property PluginID() As String Implements ITaskSync.PluginID
        Get
            Return _PluginID
        End Get
        Set(ByVal value As String)
            _PluginID = value
        End Set
    End Property

    Private _OTUrl As String
    ''' <summary>
    ''' Base address joined to paths that begin with "/api/v1/", so a trailing slash here would put
    ''' a double slash into every request.
    ''' </summary>
    Public Property OTUrl() As String Implements ITaskSync.OTUrl
        Get
            Return _OTUrl
        End Get
        Set(ByVal value As String)
            _OTUrl = value
        End Set
    End Property

    Private _OTToken As String
    ''' <summary>
    ''' Sent as the Authorization-ot header on every OT request except Login, which does not assign
    ''' it.
    ''' </summary>
    Public Property OTToken() As String Implements ITaskSync.OTToken
        Get
            Return _OTToken
        End Get
        Set(ByVal value As String)
            _OTToken = value
        End Set
    End Property

    Private _OTUserID As Long
    ''' <summary>
    ''' Zero means no OT account: SyncTasks then skips the OT pass and SyncTasksBySource exits early
    ''' for "ot".
    ''' </summary>
    Public Property OTUserID() As Long Implements ITaskSync.OTUserID
        Get
            Return _OTUserID
        End Get
        Set(ByVal value As Long)
            _OTUserID = value
        End Set
    End Property

    ''' <summary>
    ''' Posts the user name as email plus the password, then reports the result only through events:
    ''' AuthenticatedFailed on an error text or an exception, RaiseOTLoginResponse otherwise.
    ''' </summary>
    Public Sub Login(arg As LoginRequestArg) Implements ITaskSync.Login
        Try
            Func.SetSecurityProtocol()
            Dim uri As String = String.Format("{0}/api/v1/auth/authorize/", Me.OTUrl)
            Dim post As New AuthorizePostRequest
            post.email = arg.username
            post.password = arg.password
            Using client As New HttpClient
                Dim jObj As String = JsonConvert.SerializeObject(post)
                Dim requestContent As New StringContent(jObj, Encoding.UTF8, "application/json")
                ' Blocks on both the post and the body read; the HTTP status is not checked, so an
                ' error status still has its body parsed for a message.
                Dim result = client.PostAsync(uri, requestContent).Result.Content.ReadAsStringAsync().Result
                Dim jsonResult = JsonConvert.DeserializeObject(Of Object)(result)
                If jsonResult IsNot Nothing Then
                    ' A non-empty "message" wins over "error"; either one marks the login as
                    ' failed, while a body with neither counts as success and is passed on whole.
                    ' A null body raises no event at all.
                    Dim errorMsg As String = TaskActions.GetVal(jsonResult, "message")
                    If String.IsNullOrEmpty(errorMsg) Then
                        errorMsg = TaskActions.GetVal(jsonResult, "error")
                    End If
                    If Not String.IsNullOrEmpty(errorMsg) Then
                        TaskEventHandlers.RaiseChangeServerConnectionState(PluginConnectionState.AuthenticatedFailed, errorMsg)
                    Else
                        TaskEventHandlers.RaiseOTLoginResponse(arg.username, jsonResult)
                    End If
                End If
            End Using
        Catch ex As Exception
            Dim sError As New System.Text.StringBuilder
            sError.Append(ex.Message)
            ' The inner exception is appended through its ToString, so the event text carries its
            ' type and stack trace, not only its message.
            If ex.InnerException IsNot Nothing Then sError.Append(vbCrLf).Append(ex.InnerException)
            TaskEventHandlers.RaiseChangeServerConnectionState(PluginConnectionState.AuthenticatedFailed, sError.ToString)
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' No OT request is made; only the built-in sync task logs out, and a failure is logged, not
    ''' reported.
    ''' </summary>
    Public Sub Logout() Implements ITaskSync.Logout
        Try
            TaskActions.GetBuiltInSyncTask(PluginHost, PluginID).Logout()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#Region "LogIN"
    Function ShowLogin() As Boolean Implements ITaskSync.ShowLogin
        Return True
    End Function
#End Region
#Region "Add/Update Task - Call from within Task Database Actions"
    ''' <summary>
    ''' Converts the flat argument list into an OTPostTaskArg holding one item and hands it to the
    ''' two-argument overload. Non-"ot" sources go to the built-in sync task with every argument,
    ''' including the ByRef taskid and errorMessage, which that call can update. For "ot", taskid is
    ''' only read, and optional values such as attachments, repeat and reminder are not sent.
    ''' </summary>
    Public Sub AddTask(db As OTDB, _
                   userid As Long, ByRef taskid As Long, _
                   source As String, _
                   taskname As String, _
                   startdate As String, _
                   enddate As String, _
                   taskstatusid As Long, _
                   assigneeid As Long, _
                   followers As String, _
                   projectid As Long, _
                   projectname As String, _
                   percentageCompleted As Short, _
                   taskPriority As Short, _
                   description As String, _
                   isClosed As Short, _
                   ByRef errorMessage As String, _
                   Optional assigneename As String = "", _
                   Optional groupchatkey As String = "", _
                   Optional attachmentfiles As String = "", _
                   Optional repeat As String = "", _
                   Optional duration As Long = 0, _
                   Optional reminderdate As String = "", _
                   Optional duplicategroupchatkey As String = "", _
                   Optional remoteServerID As Long = 0, _
                   Optional createdBy As Long = 0, _
                   Optional notifyMsg As String = "", _
                   Optional notes As String = "") _
        Implements ITaskSync.AddTask
        Try
            If IsOUMTask(source) Then
                TaskActions.GetBuiltInSyncTask(PluginHost, PluginID).AddTask(db, userid, taskid, source, taskname, startdate, enddate, taskstatusid, assigneeid, followers, projectid, projectname, percentageCompleted, taskPriority, description, isClosed, errorMessage, assigneename, groupchatkey, attachmentfiles, repeat, duration, reminderdate, duplicategroupchatkey, remoteServerID, createdBy, notifyMsg, notes)
                Exit Sub
            End If
            ' followers holds comma-separated entries of the form id||suffix; a trailing comma is
            ' dropped first so the assignee check and prepend below see a clean list.
            If Not String.IsNullOrEmpty(followers) AndAlso followers.EndsWith(",") Then
                followers = Left(followers, followers.Length - 1)
            End If
            Dim post As New OTPostTaskArg
            Dim item As New OTTaskArg
            ' Unless the list is exactly "-1||OT", the assignee is prepended when missing. With
            ' followers "5||OT,7||OT" and assigneeid 9, ",5||OT,7||OT" has no ",9||", so followers
            ' becomes "9||OT,5||OT,7||OT". The leading comma lets the first entry match and keeps
            ' 9 from matching inside 19.
            If Not "-1||OT".Equals(followers) AndAlso String.Format(",{0}", followers).IndexOf(String.Format(",{0}||", assigneeid)) = -1 Then
                followers = String.Format("{0}||OT,{1}", assigneeid, followers)
            End If

            ' Needed again because an empty followers list becomes "9||OT," after the prepend
            ' above; trimming leaves "9||OT".
            If Not String.IsNullOrEmpty(followers) AndAlso followers.EndsWith(",") Then
                followers = Left(followers, followers.Length - 1)
            End If

            ' A year of 1900 or earlier is the unset marker; such dates are sent as empty strings
            ' rather than formatted values.
            Dim startDt As New DateTime(1900, 1, 1)
            Dim finishDt As New DateTime(1900, 1, 1)
            startDt = Func.ConvertDateString(startdate)
            finishDt = Func.ConvertDateString(enddate)

            item.task_id = taskid
            item.name = taskname
            item.start_date = UTCOTFormatDate(startDt)
            item.finish_date = UTCOTFormatDate(finishDt)
            If startDt.Year <= 1900 Then
                item.start_date = String.Empty
            End If
            If finishDt.Year <= 1900 Then
                item.finish_date = String.Empty
            End If
            item.task_status_id = taskstatusid
            item.assignee_id = assigneeid
            ' Reduces the entries to their numeric ids, e.g. "9||OT,5||OT" becomes 9 and 5.
            item.followers = CovertFollowers(followers)
            item.description = description
            item.is_closed = isClosed
            item.task_priority = taskPriority
            item.percentage_complete = percentageCompleted
            item.project_id = projectid

            ' A null description is replaced so the serialized body carries an empty string rather
            ' than null.
            If item.description Is Nothing Then item.description = String.Empty

            post.project_id = projectid
            post.items.Add(item)
            AddTask(db, post)
        Catch ex As Exception
            DebugLog.Write(ex)
            errorMessage = ex.Message
            ' For non-"ot" sources the error is returned only through errorMessage; the
            ' add-response event is left to the built-in path.
            If Not IsOUMTask(source) Then TaskEventHandlers.RaiseAddResponse(False, Nothing, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Posts the task to the save endpoint and reports through RaiseAddResponse; items must hold at
    ''' least one entry, and only the first is read. Recipients of the sync notice are gathered
    ''' before the post: the stored users of an existing task (task_id above zero) plus the current
    ''' followers, with duplicates removed, so previous and current users are both notified.
    ''' </summary>
    Public Function AddTask(db As OTDB, pTaskArg As OTPostTaskArg) As Boolean
        Try
            Func.SetSecurityProtocol()
            Dim uri As String = String.Format("{0}/api/v1/tasks/save", Me.OTUrl)
            Dim isSuccess As Boolean
            Dim errorMessage = String.Empty
            Dim taskid As Long

            'Get task user
            Dim toUsers = New List(Of Long)
            If pTaskArg.items(0).task_id > 0 Then
                Dim taskUsers = New OTProjectTaskUsers().GetProjectTaskUsers(db, New Long() {pTaskArg.items(0).task_id})
                toUsers.AddRange(taskUsers.Select(Function(u) u.UserID).ToList())
            End If
            toUsers.AddRange(pTaskArg.items(0).followers)
            toUsers = toUsers.Distinct.ToList()

            Using client As New HttpClient
                client.DefaultRequestHeaders.Add("Authorization-ot", Me.OTToken)
                Dim jObj As String = JsonConvert.SerializeObject(pTaskArg)
                Dim requestContent As New StringContent(jObj, Encoding.UTF8, "application/json")
                Dim response = client.PostAsync(uri, requestContent).Result
                If response.IsSuccessStatusCode Then
                    Dim result = response.Content.ReadAsStringAsync().Result
                    Dim jsonResult = JsonConvert.DeserializeObject(Of Object)(result)
                    ' A null body returns False without raising the add response or notifying
                    ' users.
                    If jsonResult Is Nothing Then Return False
                    ' Success is taken from the first value under task_ids: 42 gives taskid 42 and
                    ' success, while an empty, missing or non-numeric first value leaves taskid at
                    ' 0 and the server's message becomes the error text. A non-success status
                    ' leaves the error empty.
                    Dim vals = TaskActions.GetVals(jsonResult, "task_ids")
                    If vals IsNot Nothing Then
                        For Each id In vals
                            Long.TryParse(id.ToString, taskid)
                            Exit For
                        Next
                    End If
                    If taskid > 0 Then
                        isSuccess = True
                    Else
                        errorMessage = TaskActions.GetVal(jsonResult, "message")
                    End If
                End If
            End Using
            Dim pTaskArgReturn As PostTaskArg = Nothing
            ' The event carries the submitted item converted to PostTaskArg, not the server's
            ' reply, and only on success.
            If isSuccess AndAlso pTaskArg.items.Count > 0 Then
                pTaskArgReturn = TaskActions.ConvertToPostTaskArg(pTaskArg.items(0))
            End If

            TaskEventHandlers.RaiseAddResponse(isSuccess, pTaskArgReturn, errorMessage)
            ' Users are notified after the event whether or not the save succeeded.
            SendSyncToUsers(pTaskArg.project_id, toUsers, "ot", "addtask")
            Return isSuccess
        Catch ex As Exception
            DebugLog.Write(ex)
            TaskEventHandlers.RaiseAddResponse(False, Nothing, ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' For "ot", posts only the task id, status and closed flag to the same save endpoint that adds
    ''' use, then notifies the stored users of that task. Notification follows any success status
    ''' whose body parses to a non-null value.
    ''' </summary>
    Public Sub UpdateTaskStatus(db As OTDB, pTaskArg As PutTaskStatusArg, Optional remoteServerID As Long = 0) Implements ITaskSync.UpdateTaskStatus
        Try
            If IsOUMTask(pTaskArg.source) Then
                TaskActions.GetBuiltInSyncTask(PluginHost, PluginID).UpdateTaskStatus(db, pTaskArg, remoteServerID)
                Exit Sub
            End If
            Func.SetSecurityProtocol()
            Dim uri As String = String.Format("{0}/api/v1/tasks/save", Me.OTUrl)
            Dim pTaskStatusArg As New PostTaskStatusArg
            Dim pTaskStatusItem As New OTTaskStatusArg
            pTaskStatusArg.project_id = pTaskArg.projectid
            pTaskStatusItem.task_id = pTaskArg.taskid
            pTaskStatusItem.task_status_id = pTaskArg.taskstatusid
            pTaskStatusItem.is_closed = pTaskArg.isclosed
            pTaskStatusArg.items.Add(pTaskStatusItem)

            Using client As New HttpClient
                client.DefaultRequestHeaders.Add("Authorization-ot", Me.OTToken)
                Dim jObj As String = JsonConvert.SerializeObject(pTaskStatusArg)
                Dim requestContent As New StringContent(jObj, Encoding.UTF8, "application/json")
                Dim response = client.PostAsync(uri, requestContent).Result
                If response.IsSuccessStatusCode Then
                    Dim result = response.Content.ReadAsStringAsync().Result
                    Dim jsonResult = JsonConvert.DeserializeObject(Of Object)(result)
                    If jsonResult Is Nothing Then Exit Sub
                    Dim success As String = TaskActions.GetVal(jsonResult, "success")
                    If String.IsNullOrEmpty(success) Then
                        success = String.Empty
                    End If
                    SendSyncToUsers(db, pTaskArg.projectid, pTaskArg.taskid, "ot")
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Sort order is handled only for non-"ot" sources; for an "ot" task no request is sent and
    ''' nothing changes.
    ''' </summary>
    Public Sub UpdateTaskSortOrder(pTaskArg As PutTaskSortOrderArg, Optional remoteServerID As Long = 0) Implements ITaskSync.UpdateTaskSortOrder
        Try
            If IsOUMTask(pTaskArg.source) Then
                TaskActions.GetBuiltInSyncTask(PluginHost, PluginID).UpdateTaskSortOrder(pTaskArg, remoteServerID)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#Region "Delete Task"
    ''' <summary>
    ''' deleteTasks is a comma-separated id list such as "12,15", posted as deletedItems for one
    ''' project. Local rows are removed only when the reply has no "success" field or that field
    ''' reads true in any letter case.
    ''' </summary>
    Public Sub DeleteTask(db As OTDB, userID As Long, deleteTasks As String, source As String, projectID As Long, Optional groupchatKey As String = "", Optional remoteServerID As Long = 0) Implements ITaskSync.DeleteTask
        Try
            If IsOUMTask(source) Then
                TaskActions.GetBuiltInSyncTask(PluginHost, PluginID).DeleteTask(db, userID, deleteTasks, source, projectID, groupchatKey, remoteServerID)
                Exit Sub
            End If
            Func.SetSecurityProtocol()
            Dim uri As String = String.Format("{0}/api/v1/tasks/save", Me.OTUrl)
            Dim postArg As New OTDeletedTaskArg
            postArg.project_id = projectID
            ' CLng requires each comma-separated piece of deleteTasks to be a numeric id. A value that does not
            ' convert throws and is logged, and no request is sent.
            For Each t In deleteTasks.Split(","c)
                postArg.deletedItems.Add(CLng(t))
            Next
            Using client As New HttpClient
                client.DefaultRequestHeaders.Add("Authorization-ot", OTToken)
                Dim jObj As String = JsonConvert.SerializeObject(postArg)
                Dim requestContent As New StringContent(jObj, Encoding.UTF8, "application/json")
                Dim response = client.PostAsync(uri, requestContent).Result
                If response.IsSuccessStatusCode Then
                    Dim result = response.Content.ReadAsStringAsync().Result
                    Dim jsonResult = JsonConvert.DeserializeObject(Of Object)(result)
                    If jsonResult Is Nothing Then Exit Sub
                    Dim success As String = TaskActions.GetVal(jsonResult, "success")
                    If String.IsNullOrEmpty(success) Then
                        success = String.Empty
                    End If
                    If String.IsNullOrEmpty(success) OrElse success.ToLower = "true" Then
                        ' Task users are read before the local delete so the lookup still finds
                        ' rows for these tasks; they are the ones told of the deletion.
                        Dim followersList As List(Of OTProjectTaskUserArgs) = (New OTProjectTaskUsers).GetProjectTaskUsers(db, deleteTasks.Split(","c).Select(Function(t) CLng(t)).ToArray())
                        Dim pTasks = deleteTasks.Split(","c)
                        Dim parsedTasks() As Long = pTasks.Select(Function(t)
                                                                      Return CLng(t)
                                                                  End Function).ToArray()
                        Dim cnt = New OTProjectTask().DeleteProjectTask(db, parsedTasks, source)
                        TaskEventHandlers.RaiseDeletedTasks(parsedTasks, source, 0)
                        SendSyncToUsers(projectID, followersList.Select(Function(u) u.UserID).ToList(), "ot")
                    End If
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
#End Region

#Region "Sync Tasks/ Projects With Server"
    ''' <summary>
    ''' Runs the built-in sync first, since an empty source is not "ot" and SyncTasksBySource
    ''' delegates it. The OT sync follows only for a non-zero OTUserID.
    ''' </summary>
    Public Sub SyncTasks(ByVal db As OTDB, Optional remoteServerID As Long = 0) Implements ITaskSync.SyncTasks
        Try
            'Call API to sync project and task from server
            SyncTasksBySource(db, "", remoteServerID)

            'Call OT sync
            If OTUserID > 0 Then
                SyncTasksBySource(db, "ot")
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Projects are synced before tasks, and a failed project sync, including an invalid token,
    ''' stops the task and deletion passes. The BeforeSyncTasks key joins source and server id, e.g.
    ''' "TASKSYNC_ot_0" for the OT pass started by SyncTasks.
    ''' </summary>
    Public Sub SyncTasksBySource(ByVal db As OTDB, source As String, Optional remoteServerID As Long = 0) Implements ITaskSync.SyncTasksBySource
        Try

            If IsOUMTask(source) Then
                TaskActions.GetBuiltInSyncTask(PluginHost, PluginID).SyncTasks(db, remoteServerID)
                Exit Sub
            End If

            ' Guards direct callers; SyncTasks already checks this before its OT pass.
            If source = "ot" AndAlso OTUserID = 0 Then Exit Sub

            TaskEventHandlers.RaiseUpdateSyncStatus("OT Sync...")
            Dim project As New OTProject
            TaskEventHandlers.RaiseBeforeSyncTasks(String.Format("TASKSYNC_{0}_{1}", source, remoteServerID))
            Dim projectLastModifiedDate As DateTime = project.GetLastModifiedDate(db, source)
            Dim c = SyncProjectsWithServer(New SyncTaskArg With {.TaskLastModifiedDate = projectLastModifiedDate, .Source = source, .OTDB = db}, 0)
            If Not c Then Exit Sub
            SyncTasksExceptProjects(db, source)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The start date comes from the stored sync setting for the source, or from the newest local
    ''' task modification date when none is stored. Tasks are fetched before deletions, so deletions
    ''' reported by the server are applied after any updates to the same tasks. The status text is
    ''' cleared at the end, but not when an exception stops the run.
    ''' </summary>
    Public Sub SyncTasksExceptProjects(ByVal db As OTDB, source As String, Optional remoteServerID As Long = 0) Implements ITaskSync.SyncTasksExceptProjects
        Try
            If IsOUMTask(source) Then
                TaskActions.GetBuiltInSyncTask(PluginHost, PluginID).SyncTasksExceptProjects(db, source, remoteServerID)
                Exit Sub
            End If
            TaskEventHandlers.RaiseUpdateSyncStatus("Sync...")

            Dim projectTask As New OTProjectTask
            Dim settings As New OTSettings
            Dim sDate = settings.GetSettingValue(db, TaskActions.GetSyncKey(source))
            Dim SyncDate As New DateTime(1900, 1, 1)
            If Not String.IsNullOrEmpty(sDate) Then
                SyncDate = Func.ConvertDateString(sDate)
            Else
                SyncDate = projectTask.GetLastModifiedDate(db, source)
            End If
            SyncTasksWithServer(New SyncTaskArg With {.TaskLastModifiedDate = SyncDate, .Source = source, .OTDB = db}, 0)

            SyncDeleteTasksWithServer(db, source)

            TaskEventHandlers.RaiseUpdateSyncStatus("")
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
#End Region

#Region "Sync Tasks - API Methods - Override Server Sync"
    ''' <summary>
    ''' Posts an empty JSON object and returns True only when the reply parses to a non-string
    ''' value, which is stored through ParseProjects. A non-success status, a null body, a reply
    ''' that is a JSON string, or an exception all return False.
    ''' </summary>
    Public Function SyncProjectsWithServer(sTaskArg As SyncTaskArg, Optional remoteServerID As Long = 0) As Boolean Implements ITaskSync.SyncProjectsWithServer
        Try
            Func.SetSecurityProtocol()
            Dim uri = String.Format("{0}/api/v1/time_entries/projects", Me.OTUrl)
            Dim isSuccess = True
            Using client As New HttpClient
                client.DefaultRequestHeaders.Add("Authorization-ot", Me.OTToken)
                Dim requestContent As New StringContent("{}", Encoding.UTF8, "application/json")
                Dim response = client.PostAsync(uri, requestContent).Result
                If response.IsSuccessStatusCode Then
                    Dim result = response.Content.ReadAsStringAsync().Result
                    ' The invalid-token reply, bare or quoted, is left unchanged; any other body
                    ' gets "source":"ot" inserted before its last character, e.g. {"a":1} becomes
                    ' {"a":1,"source":"ot"}.
                    If result <> "Invalid API Token" AndAlso result <> """Invalid API Token""" Then
                        result = AppendSource(result)
                    End If
                    Dim jsonResult = JsonConvert.DeserializeObject(Of Object)(result)
                    If jsonResult IsNot Nothing Then
                        ' A reply that deserializes to a plain string is treated as the token
                        ' error text and raised with the InvalidToken state.
                        If jsonResult.GetType().Equals(GetType(String)) Then
                            TaskEventHandlers.RaiseChangeServerConnectionState(PluginConnectionState.InvalidToken, jsonResult.ToString)
                            isSuccess = False
                        Else
                            TaskActions.ParseProjects(sTaskArg.OTDB, jsonResult, 0)
                        End If

                    Else
                        isSuccess = False
                    End If
                Else
                    isSuccess = False
                End If
            End Using
            Return isSuccess
        Catch ex As Exception
            DebugLog.Write(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A date after 1900 becomes a path suffix, so only tasks changed since then are listed;
    ''' otherwise the whole listing is fetched and ParseTask is told this is the first sync.
    ''' </summary>
    Public Sub SyncTasksWithServer(sTaskArg As SyncTaskArg, Optional remoteServerID As Long = 0) Implements ITaskSync.SyncTasksWithServer
        Try
            If IsOUMTask(sTaskArg.Source) Then
                TaskActions.GetBuiltInSyncTask(PluginHost, PluginID).SyncTasksWithServer(sTaskArg, remoteServerID)
                Exit Sub
            End If

            Dim sDate As String = String.Empty
            Dim isFirstSync = False
            If sTaskArg.TaskLastModifiedDate.Year > 1900 Then
                ' Goes through UTCOTFormatDate, so a non-midnight time is converted to UTC while a
                ' midnight value is sent as it is; the deletion sync formats its date without
                ' conversion.
                sDate = String.Format("/{0}", UTCOTFormatDate(sTaskArg.TaskLastModifiedDate))
            Else
                isFirstSync = True
            End If

            Func.SetSecurityProtocol()
            Dim uri As String = String.Format("{0}/api/v1/tasks/listing{1}", Me.OTUrl, sDate)
            Using client As New HttpClient
                client.DefaultRequestHeaders.Add("Authorization-ot", Me.OTToken)
                Dim response = client.GetAsync(uri).Result
                If response.IsSuccessStatusCode Then
                    Dim result = response.Content.ReadAsStringAsync().Result
                    ' The listing body is wrapped as {"tasks":<body>,"source":"ot"} so ParseTask
                    ' receives one object carrying both the tasks and their source.
                    result = "{""tasks"":" & result & ",""source"":""ot""}"
                    Dim jsonResult = JsonConvert.DeserializeObject(Of Object)(result)
                    TaskEventHandlers.RaiseUpdateSyncStatus("OT Task Updating...")
                    TaskActions.ParseTask(sTaskArg.OTDB, jsonResult, isFirstSync, sTaskArg.TaskLastModifiedDate, 0)
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the parsed users on success; a failed status or an exception gives Nothing, so
    ''' callers must check for it.
    ''' </summary>
    Public Function SyncProjectUsersWithServer(projectID As Long, Optional source As String = "") As List(Of ProjectUserArg) Implements ITaskSync.SyncProjectUsersWithServer
        Try

            Func.SetSecurityProtocol()
            Dim uri As String = String.Format("{0}/api/v1/tasks/project/{1}", Me.OTUrl, projectID)
            Using client As New HttpClient
                client.DefaultRequestHeaders.Add("Authorization-ot", Me.OTToken)
                Dim response = client.GetAsync(uri).Result
                If response.IsSuccessStatusCode Then
                    Dim result = response.Content.ReadAsStringAsync().Result
                    Dim jsonResult = JsonConvert.DeserializeObject(Of Object)(result)
                    Return TaskActions.ParseProjectUsers(jsonResult)
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Fetches the ids of tasks deleted on the server since the stored delete sync date, or all of
    ''' them when none is stored, and applies them through ParseDeleteTask.
    ''' </summary>
    Public Sub SyncDeleteTasksWithServer(db As OTDB, Optional source As String = "", Optional remoteServerID As Long = 0) Implements ITaskSync.SyncDeleteTasksWithServer

        Try
            If IsOUMTask(source) Then
                TaskActions.GetBuiltInSyncTask(PluginHost, PluginID).SyncDeleteTasksWithServer(db, source, remoteServerID)
                Exit Sub
            End If

            Dim sDate As String = String.Empty
            Dim setting As New OTSettings()
            Dim deleteSyncDate = setting.GetSettingValue(db, TaskActions.GetDeleteSyncKey(source))

            ' A missing setting is turned into an empty string so the checks below treat it as
            ' never synced.
            If deleteSyncDate Is Nothing Then deleteSyncDate = String.Empty
            Dim LastDeleteSync As New DateTime(1900, 1, 1)
            If Not String.IsNullOrEmpty(deleteSyncDate) Then
                LastDeleteSync = Func.ConvertDateString(deleteSyncDate)
            End If

            If LastDeleteSync.Year > 1900 Then
                ' Uses the private string overload: the stored text is parsed and reformatted as
                ' yyyy-MM-dd HH:mm:ss with no UTC conversion.
                sDate = String.Format("/{0}", OTFormatDate(deleteSyncDate))
            End If

            Func.SetSecurityProtocol()
            Dim uri As String = String.Format("{0}/api/v1/tasks/deleted{1}", Me.OTUrl, sDate)
            Using client As New HttpClient
                client.DefaultRequestHeaders.Add("Authorization-ot", Me.OTToken)
                Dim response = client.GetAsync(uri).Result
                If response.IsSuccessStatusCode Then
                    Dim result = response.Content.ReadAsStringAsync().Result
                    Dim deletedResponse As New ProjectTaskDeletedResponse
                    If Not String.IsNullOrEmpty(result) Then
                        Dim objResponse As Object = JsonConvert.DeserializeObject(Of Object)(result)
                        ' task_ids arrives as one comma-separated string, e.g. "12,15", and
                        ' becomes the array {12, 15}; an empty string leaves the array unset.
                        Dim jsonTaskIds As String = objResponse("task_ids").ToString()
                        If Not String.IsNullOrEmpty(jsonTaskIds) Then
                            deletedResponse.task_ids = Split(jsonTaskIds, ",").Select(Function(tid)
                                                                                          Return CLng(tid)
                                                                                      End Function).ToArray()
                        End If
                        ' The reply is rebuilt as a ProjectTaskDeletedResponse with the server's
                        ' last_updated_date as sync_date and source "ot", then serialized and
                        ' parsed again so ParseDeleteTask gets the same generic JSON object the
                        ' other parsers use.
                        deletedResponse.sync_date = objResponse("last_updated_date").ToString()
                        deletedResponse.source = "ot"
                        result = JsonConvert.SerializeObject(deletedResponse)
                        Dim jsonResult = JsonConvert.DeserializeObject(Of Object)(result)
                        TaskActions.ParseDeleteTask(Me.PluginHost, db, jsonResult, source, 0)
                    End If
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Invariant culture keeps the date and time separators fixed regardless of the machine's
    ''' locale settings.
    ''' </summary>
    Public Function OTFormatDate(dt As DateTime) As String
        Return dt.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A value at exactly midnight is taken as date-only and formatted as it is; any other time is
    ''' converted to UTC first. For example, 09:30 local time in a UTC+2 zone is sent as 07:30,
    ''' while 00:00 stays 00:00.
    ''' </summary>
    Public Function UTCOTFormatDate(dt As DateTime) As String
        Dim result As String
        If dt.Hour = 0 AndAlso dt.Minute = 0 Then
            result = dt.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        Else
            result = dt.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Date part only, with no UTC conversion.
    ''' </summary>
    Public Function UTCOTFormatDateOnly(dt As DateTime) As String
        Return dt.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
    End Function


    ''' <summary>
    ''' Parses with Func.ConvertDateString, then formats like the DateTime overload.
    ''' </summary>
    Private Function OTFormatDate(dt As String) As String
        Return OTFormatDate(Func.ConvertDateString(dt))
    End Function

    ''' <summary>
    ''' Each comma-separated entry is split at "||", and its first part is read with Val, so a
    ''' non-numeric part becomes 0 instead of failing. An empty or null list gives an empty list,
    ''' and an exception gives Nothing.
    ''' </summary>
    Private Function CovertFollowers(followers As String) As List(Of Long)
        Try
            Dim ofollowers As String() = {}
            If Not String.IsNullOrEmpty(followers) Then
                ofollowers = Split(followers, ",")
            End If

            Dim fs() As String
            Dim nfollowers As New List(Of Long)
            For Each f In ofollowers
                fs = Split(f, "||")
                nfollowers.Add(CLng(Val(fs(0))))
            Next

            Return nfollowers
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Expects the body to end with the closing brace of a JSON object: the last character is cut
    ''' and replaced by the source field and a new brace. Empty input is returned unchanged.
    ''' </summary>
    Private Function AppendSource(jsonResult As String) As String
        Try
            If Not String.IsNullOrEmpty(jsonResult) Then
                Return jsonResult.Substring(0, jsonResult.Length - 1) & ",""source"":""ot""}"
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return jsonResult
    End Function
#Region "Notify Members"

    ''' <summary>
    ''' Looks up the stored users of one task for the given source and notifies them; an empty
    ''' source does nothing.
    ''' </summary>
    Public Sub SendSyncToUsers(db As OTDB, projectID As Long, taskID As Long, source As String)
        Try
            If String.IsNullOrEmpty(source) Then Exit Sub

            Dim followersList As List(Of OTProjectTaskUserArgs) = (New OTProjectTaskUsers).GetProjectTaskUsers(db, New Long() {taskID}, source)
            SendSyncToUsers(projectID, followersList.Select(Function(u) u.UserID).ToList(), source)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Notification for every source, "ot" included, goes through the built-in sync task; errors
    ''' are only logged.
    ''' </summary>
    Public Sub SendSyncToUsers(projectID As Long, followersList As List(Of Long), source As String, Optional taskType As String = "") Implements ITaskSync.SendSyncToUsers
        Try
            TaskActions.GetBuiltInSyncTask(PluginHost, PluginID).SendSyncToUsers(projectID, followersList, source, taskType)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other delegating members, this one and GetOTOUMUsers have no error handling, so
    ''' exceptions reach the caller.
    ''' </summary>
    Public Function GetOTUsers(gKey As String, otUsers As String) As List(Of Long) Implements ITaskSync.GetOTUsers
        Return TaskActions.GetBuiltInSyncTask(PluginHost, PluginID).GetOTUsers(gKey, otUsers)
    End Function

    Public Function GetOTOUMUsers(messageID As String, otUsers As String) As List(Of String) Implements ITaskSync.GetOTOUMUsers
        Return TaskActions.GetBuiltInSyncTask(PluginHost, PluginID).GetOTOUMUsers(messageID, otUsers)
    End Function

    ''' <summary>
    ''' Private, yet callable through an ITaskSync reference because it implements that interface
    ''' member.
    ''' </summary>
    Private Sub UpdateTokenToServer(otUserID As Long, otToken As String) Implements ITaskSync.UpdateTokenToServer
        Try
            TaskActions.GetBuiltInSyncTask(PluginHost, PluginID).UpdateTokenToServer(otUserID, otToken)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Only the exact text "ot" is treated as OT, so null, "" and differently cased values such as
    ''' "OT" are all sent to the built-in sync task.
    ''' </summary>
    Private Function IsOUMTask(source As String) As Boolean
        Try
            If source Is Nothing Then source = String.Empty
            Return Not source.Equals("ot")
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return False
    End Function


End Class
End Namespace
