' Connects the host to a remote task service over HTTP by implementing ITask, whose members the
' host calls per user. A call to Authorize or SigninOTUser must come first: it stores the remote
' user id and token in OTUserMap, and every other call reads that token back by the local user id
' and sends it in the "Authorization-ot" header. Adding tasks, deleting them and changing their
' status all POST to the same tasks/save endpoint with different body shapes. Read calls return
' the service's JSON almost unchanged, often tagged with "source":"ot". Every request uses a new
' HttpClient and blocks on .Result, so callers wait for the full round trip.
Imports System.Net.Http
Imports System.Text
Imports BELREDOR.Task.DB.SQLite
Imports BELREDOR.Plugin
Imports Newtonsoft.Json

Public Class CloudTask
    Implements ITask

#Region "ITask Members"

    ''' <summary>
    ''' Posts the credentials as JSON and always returns the raw response body. The map entry is
    ''' written even on a non-success status, in which case it holds an empty token and remote user
    ''' id 0. On success, jsonObject is the dictionary that JavaScriptSerializer builds, so "token"
    ''' and "user_id" are read by key.
    ''' </summary>
    Public Function Authorize(userID As Long, username As String, password As String) As String Implements ITask.Authorize
        Dim url As String = String.Format("{0}/api/v1/auth/authorize/", GetURL())
        Dim json As String = String.Empty
        Using client As New HttpClient
            Dim authorizeArg As New AuthorizePostRequest With {
                .email = username,
                .password = password
            }
            Dim data As String = Newtonsoft.Json.JsonConvert.SerializeObject(authorizeArg)
            Dim o As New StringContent(data, Encoding.UTF8, "application/json")
            Dim response As HttpResponseMessage = client.PostAsync(url, o).Result
            json = response.Content.ReadAsStringAsync.Result
            Dim token As String = String.Empty
            Dim otUserID As Long
            If response.IsSuccessStatusCode Then
                Dim jsonObject = WebAPIHelper.DeserializeStringToObject(json)
                token = jsonObject("token")
                otUserID = jsonObject("user_id")
            End If

            Dim userMap As New OTUserMap
            userMap.AddUser(userID, otUserID, token)
        End Using
        Return json
    End Function

    ''' <summary>
    ''' Followers arrive as comma-separated "id||TYPE" entries. Only the numeric part of each entry
    ''' reaches the service. The return value carries the id the service assigned, or the taskid
    ''' passed in when the call fails.
    ''' </summary>
    Public Function AddTask(userid As Long, taskid As Long, taskname As String, startdate As Date, enddate As Date, taskstatusid As Long, assigneeid As Long, followers As String, estimatedhours As Decimal, projectid As Long, projectname As String, percentage As Short, priority As Short, description As String, isclosed As Short, source As String, Optional followingUsers As List(Of Long) = Nothing, Optional oldFollowingUsers As List(Of Long) = Nothing) As String Implements ITask.AddTask
        Dim userMap As New OTUserMap
        Dim token As String = userMap.GetToken(userid)

        Dim postTaskArg As New PostTaskArg
        Dim otTaskArg As New OTTaskArg

        '1234||OT
        Dim assigneeid_Blank = "-1||OT"

        '1000||OT,0||BD,2||ST,1||OT
        If Not assigneeid_Blank.Equals(followers) AndAlso
            String.Format(",{0}", followers).IndexOf(String.Format(",{0}||", assigneeid)) = -1 Then
            followers = String.Format("{0}||OT,{1}", assigneeid, followers)
        End If

        ' Removes one trailing comma. For example, empty or Nothing followers plus assignee 1000
        ' becomes "1000||OT," after prepending and then "1000||OT" here.
        If Not String.IsNullOrEmpty(followers) AndAlso followers.EndsWith(",") Then
            followers = Left(followers, followers.Length - 1)
        End If

        With otTaskArg
            .task_id = taskid
            .name = taskname
            .start_date = OTFormatDate(startdate)
            .finish_date = OTFormatDate(enddate)
            ' A year of 1900 or earlier, such as the #1/1/1900# default used elsewhere, stands for
            ' "no date" and is sent as an empty string.
            If startdate.Year <= 1900 Then
                .start_date = String.Empty
            End If
            If enddate.Year <= 1900 Then
                .finish_date = String.Empty
            End If
            .task_status_id = taskstatusid
            .assignee_id = assigneeid
            ' "1000||OT,0||BD,2||ST" becomes [1000, 0, 2]. If parsing fails the field is Nothing,
            ' so the serialized value is null.
            .followers = CovertFollowers(followers)
            .description = description
            .is_closed = isclosed
            .task_priority = priority
            .project_id = projectid
            If .description Is Nothing Then
                .description = String.Empty
            End If
        End With

        postTaskArg.project_id = projectid
        postTaskArg.items.Add(otTaskArg)

        Using client As New HttpClient
            client.DefaultRequestHeaders.Add("Authorization-ot", token)
            Dim json As String = String.Empty
            Dim url As String = String.Format("{0}/api/v1/tasks/save", GetURL)
            ' Newtonsoft serializes the public fields of OTTaskArg under their own names, so
            ' renaming a field changes the JSON key that the service receives.
            Dim data As String = Newtonsoft.Json.JsonConvert.SerializeObject(postTaskArg)
            Dim o As New StringContent(data, Encoding.UTF8, "application/json")

            Dim response As HttpResponseMessage = client.PostAsync(url, o).Result

            If response.IsSuccessStatusCode Then
                json = response.Content.ReadAsStringAsync.Result

                Dim postTaskResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(json)
                If postTaskResult Is Nothing Then
                    'nothing to do
                Else
                    ' Only the first id in task_ids is used. Long.TryParse sets taskid to 0 when
                    ' that id is not numeric.
                    Dim postTaskIds = GetVals(postTaskResult, "task_ids")
                    If Not postTaskIds Is Nothing Then
                        For Each onetaskid As String In postTaskIds
                            Long.TryParse(onetaskid, taskid)
                            Exit For
                        Next

                    End If
                End If
            End If


        End Using

        ' The id is sent as a JSON string, for example {"task_id":"42"}.
        Return "{""task_id"":""" & taskid & """}"
    End Function

    ''' <summary>
    ''' CLng needs taskids to hold exactly one numeric id. A comma list such as "5,9" throws
    ''' InvalidCastException before any request is sent. The delete goes to the same save endpoint
    ''' as AddTask, with the id placed under deletedItems.
    ''' </summary>
    Public Sub DeleteTask(userid As Long, taskids As String, source As String, projectid As Long, Optional followers() As String = Nothing) Implements ITask.DeleteTask
        Dim userMap As New OTUserMap
        Dim token As String = userMap.GetToken(userid)

        Dim postDeleteTaskArg As New OTDeletedTaskArg
        postDeleteTaskArg.project_id = projectid
        postDeleteTaskArg.deletedItems.Add(CLng(taskids))

        Using client As New HttpClient
            client.DefaultRequestHeaders.Add("Authorization-ot", token)
            Dim json As String = String.Empty
            Dim url As String = String.Format("{0}/api/v1/tasks/save", GetURL)
            Dim data As String = Newtonsoft.Json.JsonConvert.SerializeObject(postDeleteTaskArg)
            Dim o As New StringContent(data, Encoding.UTF8, "application/json")

            Dim response As HttpResponseMessage = client.PostAsync(url, o).Result

            If response.IsSuccessStatusCode Then
                json = response.Content.ReadAsStringAsync.Result

                Dim deleteTaskResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(json)
                If deleteTaskResult Is Nothing Then
                    'nothing to do
                Else
                    'nothing to do
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Sends a single item to tasks/save that holds only the id, the status and the closed flag. No
    ''' other task fields are sent.
    ''' </summary>
    Public Sub UpdateTaskStatus(userid As Long, taskid As Long, source As String, taskstatusid As Long, isclosed As Short, projectid As Long) Implements ITask.UpdateTaskStatus
        Dim userMap As New OTUserMap
        Dim token As String = userMap.GetToken(userid)

        Dim postTaskStatusArg As New PostTaskStatusArg
        Dim otTaskStatusArg As New OTTaskStatusArg
        postTaskStatusArg.project_id = projectid
        With otTaskStatusArg
            .task_id = taskid
            .task_status_id = taskstatusid
            .is_closed = isclosed
        End With

        postTaskStatusArg.items.Add(otTaskStatusArg)

        Using client As New HttpClient
            client.DefaultRequestHeaders.Add("Authorization-ot", token)
            Dim json As String = String.Empty
            Dim url As String = String.Format("{0}/api/v1/tasks/save", GetURL)
            Dim data As String = Newtonsoft.Json.JsonConvert.SerializeObject(postTaskStatusArg)
            Dim o As New StringContent(data, Encoding.UTF8, "application/json")

            Dim response As HttpResponseMessage = client.PostAsync(url, o).Result

            If response.IsSuccessStatusCode Then
                json = response.Content.ReadAsStringAsync.Result

                Dim updateTaskResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(json)
                If updateTaskResult Is Nothing Then
                    'nothing to do
                Else
                    'nothing to do
                End If
            End If
        End Using
    End Sub

    Public Sub UpdateTaskSortOrder(userid As Long, taskidsortorder As String, source As String) Implements ITask.UpdateTaskSortOrder
        'OT dont have sort 
    End Sub

    ''' <summary>
    ''' The invalid-token reply is checked both as plain text and as a JSON-quoted string. That
    ''' reply is not an object, so the source tag cannot be spliced into it.
    ''' </summary>
    Public Function GetProjects(userID As Long, source As String, Optional syncDate As Date = #1/1/1900#) As String Implements ITask.GetProjects
        Dim userMap As New OTUserMap
        Dim token As String = userMap.GetToken(userID)
        Dim result As String
        Using client As New HttpClient
            client.DefaultRequestHeaders.Add("Authorization-ot", token)
            Dim url As String = String.Format("{0}/api/v1/time_entries/projects", GetURL)
            Dim response = client.GetAsync(url).Result
            result = response.Content.ReadAsStringAsync.Result
        End Using
        If result <> "Invalid API Token" AndAlso result <> """Invalid API Token""" Then
            result = AppendSource(result)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the response body unchanged, with no source tag.
    ''' </summary>
    Public Function GetProjectUsers(userID As Long, projectID As Long) As String Implements ITask.GetProjectUsers
        Dim userMap As New OTUserMap
        Dim token As String = userMap.GetToken(userID)
        Dim result As String
        Using client As New HttpClient
            client.DefaultRequestHeaders.Add("Authorization-ot", token)
            Dim url As String = String.Format("{0}/api/v1/tasks/project/{1}", GetURL, projectID)
            Dim response = client.GetAsync(url).Result
            result = response.Content.ReadAsStringAsync.Result
        End Using
        Return result
    End Function

    ''' <summary>
    ''' JavaScriptSerializer turns the mapped ids into a JSON array, for example [3,7].
    ''' </summary>
    Public Function GetOTMapUsers(userID As Long, users As String) As String Implements ITask.GetOTMapUsers
        Return WebAPIHelper.SerializeObjectToString(GetOTMapUsersAsArray(userID, users))
    End Function
    Public Function GetOTOMMapUsers(userID As Long, users As String) As String Implements ITask.GetOTOMMapUsers
        Dim userMap As New OTUserMap
        Return WebAPIHelper.SerializeObjectToString(userMap.GetOTOMMapUsers(users))
    End Function
    Public Function GetOMToOTMapUsers(userID As Long, users As String) As String Implements ITask.GetOMToOTMapUsers
        Dim userMap As New OTUserMap
        Return WebAPIHelper.SerializeObjectToString(userMap.GetOMToOTMapUsers(users))
    End Function
    Public Function GetOTMapUsersAsArray(userID As Long, users As String) As List(Of Long) Implements ITask.GetOTMapUsersAsArray
        Dim userMap As New OTUserMap
        Return userMap.GetOTMapUsers(users)
    End Function

    ''' <summary>
    ''' A syncDate after 1900 adds "/&lt;formatted date&gt;" to the path and limits the listing.
    ''' Otherwise the full listing is requested.
    ''' </summary>
    Public Function GetTasks(userID As Long, source As String, Optional syncDate As Date = #1/1/1900#, Optional ByVal chatrooms() As String = Nothing, Optional departmentname As String = "") As String Implements ITask.GetTasks
        Dim userMap As New OTUserMap
        Dim token As String = userMap.GetToken(userID)
        Dim result As String
        Dim params As String = String.Empty
        If syncDate.Year > 1900 Then
            params = String.Format("/{0}", OTFormatDate(syncDate))
        End If
        Using client As New HttpClient
            client.DefaultRequestHeaders.Add("Authorization-ot", token)
            Dim url As String = String.Format("{0}/api/v1/tasks/listing{1}", GetURL, params)
            Dim response = client.GetAsync(url).Result
            result = response.Content.ReadAsStringAsync.Result
            ' The body is inserted verbatim and must be a JSON value. For example, [] becomes
            ' {"tasks":[],"source":"ot"}.
            result = "{""tasks"":" & result & ",""source"":""ot""}"
        End Using
        Return result
    End Function

    ''' <summary>
    ''' The base URL is read from the "url" setting. If reading it throws, the error is logged and
    ''' Nothing is returned, and the callers' String.Format then turns it into an empty prefix.
    ''' </summary>
    Private Function GetURL() As String
        Dim url As String = Nothing
        Try
            Dim settings As New OTSettings
            url = settings.GetSettingValue("url", String.Empty)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return url
    End Function

    Public Function GetDeletedTasks(userID As Long, source As String, Optional syncDate As Date = #1/1/1900#) As String Implements ITask.GetDeletedTasks
        Dim userMap As New OTUserMap
        Dim token As String = userMap.GetToken(userID)
        Dim result As String
        Dim params As String = String.Empty
        If syncDate.Year > 1900 Then
            params = String.Format("/{0}", OTFormatDate(syncDate))
        End If
        Using client As New HttpClient
            client.DefaultRequestHeaders.Add("Authorization-ot", token)
            Dim url As String = String.Format("{0}/api/v1/tasks/deleted{1}", GetURL, params)
            Dim response = client.GetAsync(url).Result
            result = response.Content.ReadAsStringAsync.Result

            Dim projectTaskDeletedResponse As New ProjectTaskDeletedResponse

            ' The invalid-token reply (raw or as a JSON string, as in GetProjects) is no object to read.
            If Not String.IsNullOrEmpty(result) AndAlso result <> "Invalid API Token" AndAlso result <> """Invalid API Token""" Then
                Dim jsonObject = WebAPIHelper.DeserializeStringToObject(result)
                Dim taskIds As String = jsonObject("task_ids")
                If Not String.IsNullOrEmpty(taskIds) Then
                    ' A comma-separated id string such as "5,9" becomes {5, 9}. A non-numeric
                    ' entry makes CLng throw.
                    projectTaskDeletedResponse.task_ids = Split(jsonObject("task_ids"), ",").Select(Function(tid) CLng(tid)).ToArray()
                End If
                projectTaskDeletedResponse.sync_date = jsonObject("last_updated_date")
            End If
            ' source is set to "ot" even when the body was empty or the invalid-token reply, leaving
            ' task_ids and sync_date unset.
            projectTaskDeletedResponse.source = "ot"
            result = WebAPIHelper.SerializeObjectToString(projectTaskDeletedResponse)
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Always returns an empty list; this service keeps no record of who was on a deleted task.
    ''' </summary>
    Public Function GetDeletedTaskUsers(taskID As Long, source As String, whichDate As Date) As List(Of Long) Implements ITask.GetDeletedTaskUsers
        Return New List(Of Long)
    End Function

    ''' <summary>
    ''' Fetches a single task item, collects its positive follower ids, joins them with commas and
    ''' maps them to users with their type through OTUserMap.
    ''' </summary>
    Public Function GetTaskAssigneeAndFollowers(userID As Long, taskids As String, source As String, projectid As Long) As List(Of String) Implements ITask.GetTaskAssigneeAndFollowers
        Dim taskResponseObj = GetTaskResponse(userID, taskids, source, projectid)
        Return CovertToMapUsers(String.Join(",", GetFollowers(taskResponseObj)))
    End Function

    Public Function GetTaskAssigneeAndFollowersWithTaskID(userID As Long, taskids As String, source As String, projectid As Long) As List(Of String) Implements ITask.GetTaskAssigneeAndFollowersWithTaskID
        Dim taskResponseObj = GetTaskResponse(userID, taskids, source, projectid)
        Return CovertToMapUsersWithTaskId(taskids, String.Join(",", GetFollowers(taskResponseObj)))
    End Function

    ''' <summary>
    ''' Always returns Nothing.
    ''' </summary>
    Public Function GetTaskDetails(userID As Long, taskID As Long, source As String, projectID As Long, statusid As Long) As TaskInfo Implements ITask.GetTaskDetails
        Return Nothing
    End Function

    ''' <summary>
    ''' taskids is placed directly into the path, as in tasks/item/{projectid}/{taskids}. The result
    ''' is the late-bound object that Newtonsoft parses from the body, or Nothing for an empty body.
    ''' </summary>
    Private Function GetTaskResponse(userID As Long, taskids As String, source As String, projectid As Long) As Object
        Dim userMap As New OTUserMap
        Dim token As String = userMap.GetToken(userID)
        Using client As New HttpClient
            client.DefaultRequestHeaders.Add("Authorization-ot", token)
            Dim url As String = String.Format("{0}/api/v1/tasks/item/{1}/{2}", GetURL, projectid, taskids)
            Dim response = client.GetAsync(url).Result
            Dim result = response.Content.ReadAsStringAsync.Result
            Dim jsonResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(result)
            Return jsonResult
        End Using

    End Function

    Private Function GetFollowers(response As Object) As List(Of Long)
        Dim followers As Object = GetVals(response, "followers")
        Dim assignees As New List(Of Long)
        Dim userId As Long
        If Not followers Is Nothing Then
            ' Long.TryParse resets userId to 0 when it fails, so entries that are not numbers are
            ' dropped by the check that the id is greater than 0.
            For Each uid As String In followers
                Long.TryParse(uid, userId)
                If userId > 0 Then
                    assignees.Add(userId)
                End If
            Next
        End If
        Return assignees
    End Function

#End Region

    ''' <summary>
    ''' Drops the last character, taken to be the closing brace, and appends the source field. For
    ''' example, {"projects":[]} becomes {"projects":[],"source":"ot"}. An empty input is returned
    ''' as it is.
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

    Private Function CovertToMapUsers(users As String) As List(Of String)

        Dim userMap As New OTUserMap
        Return userMap.GetOTMapUsersWithType(users)

    End Function

    Private Function CovertToMapUsersWithTaskId(taskId As String, users As String) As List(Of String)

        Dim userMap As New OTUserMap
        Return userMap.GetOTMapUsersWithTaskAndType(taskId, users)

    End Function

    ''' <summary>
    ''' Val reads the leading digits and yields 0 when there are none, so "abc||OT" gives 0 instead
    ''' of an error. An empty or Nothing input gives an empty list.
    ''' </summary>
    Private Function CovertFollowers(followers As String) As List(Of Long)

        Try

            Dim otFollowers() As String = {}
            If Not String.IsNullOrEmpty(followers) Then
                otFollowers = Split(followers, ",")
            End If

            Dim foll() As String

            Dim otFollowersList As New List(Of Long)
            For Each f As String In otFollowers
                foll = Split(f, "||")
                otFollowersList.Add(CLng(Val(foll(0))))
            Next
            Return otFollowersList
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Stores a token obtained elsewhere without calling the service. After this, calls for
    ''' omUserID behave as they would after a successful Authorize.
    ''' </summary>
    Public Function SigninOTUser(omUserID As Long, otUserID As Long, token As String) As String Implements ITask.SigninOTUser
        Dim userMap As New OTUserMap
        userMap.AddUser(omUserID, otUserID, token)
        Return "{""success"":""true""}"
    End Function

    Public Function SignoutOTUser(userID As Long) As String Implements ITask.SignoutOTUser
        Dim userMap As New OTUserMap
        ' The user is removed from the map by the string form of the local id. Later calls for
        ' this user then read whatever GetToken returns for an absent user.
        userMap.DeleteUser(CStr(userID))
        Return "{""success"":""true""}"
    End Function

End Class

Public Class AuthorizePostRequest
    Public Property email As String
    Public Property password As String
End Class

''' <summary>
''' The request item for tasks/save. Newtonsoft uses the field names as JSON keys, so they must stay
''' as they are.
''' </summary>
Friend Class OTTaskArg
    Public task_id As Long
    Public project_id As Long
    Public name As String
    Public start_date As String
    Public finish_date As String
    Public task_status_id As Long
    Public assignee_id As Long
    Public followers As New List(Of Long)
    Public task_priority As Short
    Public description As String
    Public is_closed As Short
End Class

Friend Class OTTaskStatusArg
    Public task_id As Long
    Public task_status_id As Long
    Public is_closed As Short
End Class

''' <summary>
''' The body for a delete. deletedItems starts as an empty list and DeleteTask adds one id to it.
''' </summary>
Friend Class OTDeletedTaskArg
    Public deletedItems As New List(Of Long)
    Public project_id As Long
End Class

''' <summary>
''' Uses JavaScriptSerializer, while request bodies are built with Newtonsoft. DeserializeObject
''' returns a Dictionary(Of String, Object) for a JSON object, which is why callers index the result
''' by key. It is also subject to that serializer's default maximum JSON length.
''' </summary>
Public Class WebAPIHelper

    Public Shared Function SerializeObjectToString(obj As Object) As String
        Dim webscriptSerializer As New Web.Script.Serialization.JavaScriptSerializer
        Return webscriptSerializer.Serialize(obj)
    End Function

    Public Shared Function DeserializeStringToObject(response As String) As Object
        Dim webscriptSerializer As New Web.Script.Serialization.JavaScriptSerializer
        Return webscriptSerializer.DeserializeObject(response)
    End Function

End Class
