' Implements the ITask operations by creating OutputCalendar helpers (OTProjectTask,
' OTDeletedTask, OTTaskStatus, OTUserMap) inside the methods and delegating the work to them. Some
' methods return the helper result as is, while others reshape it into response objects and return
' a JSON string from WebAPIHelper.SerializeObjectToString. The private helpers turn task-user rows
' into follower entries: they filter rows by task, left-join them to user DTOs, and pick a display
' key for each follower type. The methods shown keep no state between calls.
Partial Public Class BuiltInTask
    Implements ITask

    ''' <summary>
    ''' Maps type "name" to DisplayName and "loginname" to LoginName. A null user or any other type
    ''' leaves result as Nothing. An exception is logged with AppendFile and the method then returns
    ''' Nothing, so callers must accept Nothing for any follower whose user could not be matched.
    ''' </summary>
    Private Function GetSelectUserValue(dtoU As BELREDOR.CALTANIA.DTO.User, type As String) As String
        Dim result As String
        Try
            If dtoU IsNot Nothing Then
                Select Case type
                    Case "name"
                        result = dtoU.DisplayName
                    Case "loginname"
                        result = dtoU.LoginName
                End Select
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' All filters, including a Nothing sources or chatrooms array and an empty department name, go
    ''' unchanged to GetProjectTaskListForExport.
    ''' </summary>
    Public Function GetExportTasks(userID As Long, startDate As Date, endDate As Date, Optional sources() As String = Nothing, Optional chatrooms() As String = Nothing, Optional departmentname As String = "") As System.Collections.Generic.List(Of OutputCalendar.OTProjectTaskArgs) Implements ITask.GetExportTasks
        Dim oTProjectTask As New OutputCalendar.OTProjectTask
        Return oTProjectTask.GetProjectTaskListForExport(userID, startDate, endDate, sources, chatrooms, departmentname)
    End Function
    Public Function GetLeaves(userID As Long, startDate As Date, endDate As Date, Optional departmentname As String = "", Optional grantUsers() As Long = Nothing, Optional clientTimeZone As String = "") As String Implements ITask.GetLeaves
        Dim res As List(Of OutputCalendar.OTProjectTaskArgs) = New OutputCalendar.OTProjectTask().GetLeaveList(userID, startDate, endDate, departmentname, grantUsers, clientTimeZone)
        ' Reduces each leave row to the limited field set before serializing, so only id, name,
        ' duration, the two dates (passed through modCommon.UTCFormatDate3), creator and
        ' originator reach the caller.
        Dim otMapUsers = (From t In res Select New OutputCalendar.LimitedProjectTasks With {
                .task_id = t.TaskID,
                .name = t.TaskName,
                .duration = t.Duration,
                .start_date = modCommon.UTCFormatDate3(t.StartDate),
                .finish_date = modCommon.UTCFormatDate3(t.FinishDate),
                .created_by = t.CreatedBy,
                .originated_by = t.OriginatedBy
                }).ToList()
        Return WebAPIHelper.SerializeObjectToString(otMapUsers)
    End Function
    ''' <summary>
    ''' The #1/1/1900# default is not interpreted here; it goes unchanged to the helper with the
    ''' other arguments.
    ''' </summary>
    Public Function GetLeaveListByTodayTomorrow(Optional grantUsers() As Long = Nothing, Optional nextWorkingDay As Date = #1/1/1900#, Optional clientTimeZone As String = "") As List(Of OutputCalendar.UserLeaveArgs) Implements ITask.GetLeaveListByTodayTomorrow
        Dim oTProjectTask As New OutputCalendar.OTProjectTask
        Return oTProjectTask.GetLeaveListByTodayTomorrow(grantUsers, nextWorkingDay, clientTimeZone)
    End Function

#Region "Private"

    ''' <summary>
    ''' Returns Nothing, not an empty array, when the row list is null or empty. Otherwise it keeps
    ''' only rows for taskID and orders them by type. OrderBy is stable, so rows with the same type
    ''' keep their input order.
    ''' </summary>
    Private Function GetTaskFollowers(taskID As Long, oTaskUserArgs As List(Of OutputCalendar.OTProjectTaskUserArgs)) As OutputCalendar.ProjectTaskUser()
        Dim res As OutputCalendar.ProjectTaskUser()
        If oTaskUserArgs IsNot Nothing AndAlso oTaskUserArgs.Count > 0 Then
            Dim resTemp = (From tu In oTaskUserArgs Where tu.TaskID = taskID Select New OutputCalendar.ProjectTaskUser With {.modifieddate = tu.ModifiedDate, .entityid = tu.EntityId, .taskid = tu.TaskID, .projecttaskuserid = tu.ProjectTaskUserID, .user_id = tu.UserID, .type = tu.Type, .key = tu.Key}).OrderBy(Function(tu) tu.type)
            res = resTemp.ToArray
        End If
        Return res
    End Function
    ''' <summary>
    ''' The Group Join with DefaultIfEmpty is a left outer join: a row whose UserID matches no entry
    ''' in userList still yields a follower, with u2 Nothing, so both looked-up names come back as
    ''' Nothing. The taskID filter runs after the join. For example, a row with type "" whose user
    ''' has display name Ann gets key "Ann", while a type "C" row keeps its stored key.
    ''' </summary>
    Private Function GetFollowers(taskID As Long, oTaskUserArgs As List(Of OutputCalendar.OTProjectTaskUserArgs), userList As BELREDOR.CALTANIA.DTO.User()) As OutputCalendar.ProjectTaskUserResponse()
        Dim res As OutputCalendar.ProjectTaskUserResponse()
        If oTaskUserArgs IsNot Nothing AndAlso oTaskUserArgs.Count > 0 Then
            Dim resTemp = From tu In oTaskUserArgs
                          Group Join u In userList On tu.UserID Equals u.UserID
                          Into userGroup = Group
                          From u2 In userGroup.DefaultIfEmpty()
                          Where tu.TaskID = taskID
                          Order By tu.Type
                          Select New OutputCalendar.ProjectTaskUserResponse With {.user_id = tu.UserID, .type = tu.Type, .key = GetFollowerUserKey(tu.Type, tu.Key, GetSelectUserValue(u2, "name")), .user_name = GetSelectUserValue(u2, "loginname")}
            res = resTemp.ToArray
        End If
        Return res
    End Function
    ''' <summary>
    ''' Only a blank type replaces the key with the display name, and only when that name is
    ''' non-empty; otherwise the stored key is returned. In VB, comparing a Nothing string with ""
    ''' is True, so a Nothing type counts as blank here.
    ''' </summary>
    Private Function GetFollowerUserKey(type As String, key As String, displayName As String) As String
        Dim result As String
        Try
            If type = "" Then
                If Not String.IsNullOrEmpty(displayName) Then
                    result = displayName
                Else
                    result = key
                End If
            Else
                result = key
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Reads only the argument its branch needs: the chat room for "C", the stored key for "D", and
    ''' the user's display name for any other type.
    ''' </summary>
    Private Function GetFollowerName(taskUser As OutputCalendar.OTProjectTaskUserArgs, user As BELREDOR.CALTANIA.DTO.User, chatroom As BELREDOR.CALTANIA.DTO.ChatRoom) As String
        Select Case taskUser.Type
            Case "C"
                Return chatroom.RoomName
            Case "D"
                Return taskUser.Key
            Case Else
                Return user.DisplayName
        End Select
    End Function
#End Region

#Region "ASSIGNEES_RESPONSIBLES"

    ''' <summary>
    ''' Builds the delete-sync reply in three parts. It first gets the IDs of tasks deleted since
    ''' syncDate, then passes those IDs to GetProjectTaskIDWithAssignee, and finally sets sync_date
    ''' to the user's last deletion date, formatted with UTCFormatDate2. The task_ids lookup must
    ''' run first because the second call consumes its result.
    ''' </summary>
    Public Function GetDeletedTasks(userID As Long, source As String, Optional syncDate As Date = #1/1/1900#) As String Implements ITask.GetDeletedTasks
        Dim otDeletedTask As New OutputCalendar.OTDeletedTask()
        Dim otProjectTask As New OutputCalendar.OTProjectTask()
        Dim dtoPT As New OutputCalendar.ProjectTaskDeletedResponse()
        dtoPT.task_ids = otDeletedTask.GetDeletedTasks(userID, syncDate, "")
        dtoPT.available_tasks = otProjectTask.GetProjectTaskIDWithAssignee(dtoPT.task_ids)
        dtoPT.sync_date = modCommon.UTCFormatDate2(otDeletedTask.GetLastDeletedDate(userID, ""))
        Return WebAPIHelper.SerializeObjectToString(dtoPT)
    End Function
    ''' <summary>
    ''' statusid is treated as the previous status and the task's stored status as the new one. For
    ''' example, statusid 2 named "Open" and a stored status 3 named "Done" give OldStatusName
    ''' "Open" and NewStatusName "Done". When the task is not found, a TaskInfo with default values
    ''' is returned.
    ''' </summary>
    Public Function GetTaskDetails(userID As Long, taskID As Long, source As String, projectID As Long, statusid As Long) As BELREDOR.Plugin.TaskInfo Implements ITask.GetTaskDetails
        Dim otProjectTask As New OutputCalendar.OTProjectTask()
        Dim dtoPT = otProjectTask.GetProjectTask(taskID)
        Dim taskInfo As New BELREDOR.Plugin.TaskInfo
        Dim lstTaskStatus = (New OutputCalendar.OTTaskStatus()).GetTaskStatusList("")
        If dtoPT IsNot Nothing Then
            taskInfo.TaskID = dtoPT.TaskID
            taskInfo.ProjectID = dtoPT.ProjectID
            taskInfo.CreatedBy = dtoPT.CreatedBy
            taskInfo.TaskName = dtoPT.TaskName
            ' CShort throws if the stored status or priority does not fit in a 16-bit integer.
            taskInfo.StatusID = CShort(dtoPT.TaskStatusID)
            taskInfo.AssigneeID = dtoPT.AssigneeID
            ' CStr turns the dates and percentage into text using the current culture, so their
            ' format depends on the server settings.
            taskInfo.StartDate = CStr(dtoPT.StartDate)
            taskInfo.FinishDate = CStr(dtoPT.FinishDate)
            taskInfo.Percentage = CStr(dtoPT.PercentageComplete)
            taskInfo.Priority = CShort(dtoPT.TaskPriority)
            taskInfo.Description = dtoPT.Description
            taskInfo.GroupChatKey = dtoPT.GroupChatKey
            taskInfo.AttachmentFiles = dtoPT.AttachmentFiles
            taskInfo.Source = dtoPT.Source
            taskInfo.NotifyMessage = dtoPT.NotifyMessage
            If lstTaskStatus IsNot Nothing AndAlso lstTaskStatus.Count > 0 Then
                taskInfo.OldStatusName = (From s In lstTaskStatus Where s.TaskStatusID = statusid
                                      Select s.TaskStatusName).FirstOrDefault
                Dim dtoStatus = (From o In lstTaskStatus Where o.TaskStatusID = dtoPT.TaskStatusID
                                                    ).FirstOrDefault
                If dtoStatus IsNot Nothing Then
                    taskInfo.NewStatusName = dtoStatus.TaskStatusName
                    taskInfo.StatusSystemDefined = dtoStatus.SystemDefined
                End If

                ' These lines turn a status id missing from the list into empty strings rather
                ' than Nothing. They run only when the status list is non-empty; with an empty
                ' list the names keep their default values.
                If taskInfo.OldStatusName Is Nothing Then taskInfo.OldStatusName = String.Empty
                If taskInfo.NewStatusName Is Nothing Then taskInfo.NewStatusName = String.Empty
                If taskInfo.StatusSystemDefined Is Nothing Then taskInfo.StatusSystemDefined = String.Empty
            End If

        End If
        Return taskInfo
    End Function
    Public Function GetTaskAssigneeAndFollowers(userID As Long, taskids As String, source As String, projectid As Long) As List(Of String) Implements ITask.GetTaskAssigneeAndFollowers
        Dim otProjectTask As New OutputCalendar.OTProjectTask()
        Return otProjectTask.GetTaskAssigneeAndFollowers(taskids)
    End Function
    Public Function GetTaskAssigneeAndFollowersWithTaskID(userID As Long, taskids As String, source As String, projectid As Long) As List(Of String) Implements ITask.GetTaskAssigneeAndFollowersWithTaskID
        Dim otProjectTask As New OutputCalendar.OTProjectTask()
        Return otProjectTask.GetTaskAssigneeAndFollowersWithTaskID(taskids)
    End Function
    Public Function GetDeletedTaskUsers(taskID As Long, source As String, whichDate As Date) As List(Of Long) Implements ITask.GetDeletedTaskUsers
        Dim otDeletedTask As New OutputCalendar.OTDeletedTask()
        Return otDeletedTask.GetDeletedTaskUsers(taskID, whichDate, "")
    End Function
#End Region

#Region "OMOT_MAP_USERS"
    ''' <summary>
    ''' Serializes the ID list from GetOTMapUsersAsArray, so the JSON matches what that method
    ''' returns.
    ''' </summary>
    Public Function GetOTMapUsers(userID As Long, users As String) As String Implements ITask.GetOTMapUsers
        Dim res As List(Of Long) = GetOTMapUsersAsArray(userID, users)
        Return WebAPIHelper.SerializeObjectToString(res)
    End Function

    Public Function GetOTOMMapUsers(userID As Long, users As String) As String Implements ITask.GetOTOMMapUsers
        Dim otUserMap As New OutputCalendar.OTUserMap
        Dim res = otUserMap.GetOTOMMapUsers(users)
        Return WebAPIHelper.SerializeObjectToString(res)
    End Function
    Public Function GetOMToOTMapUsers(userID As Long, users As String) As String Implements ITask.GetOMToOTMapUsers
        Dim otUserMap As New OutputCalendar.OTUserMap
        Dim res = otUserMap.GetOMToOTMapUsers(users)
        Return WebAPIHelper.SerializeObjectToString(res)
    End Function

    Public Function GetOTMapUsersAsArray(userID As Long, users As String) As List(Of Long) Implements ITask.GetOTMapUsersAsArray
        Dim otUserMap As New OutputCalendar.OTUserMap
        Return otUserMap.GetOTMapUsers(users)
    End Function
    ''' <summary>
    ''' The reply is a fixed success literal that does not depend on what AddUser did; an exception
    ''' thrown by AddUser propagates to the caller instead.
    ''' </summary>
    Public Function SigninOTUser(omUserID As Long, otUserID As Long, token As String) As String Implements ITask.SigninOTUser
        'add/update token
        Dim otUserMap As New OutputCalendar.OTUserMap
        otUserMap.AddUser(omUserID, otUserID, token)
        Return "{""success"":""true""}"
    End Function

    ''' <summary>
    ''' DeleteUser is given the ID as a string, converted with CStr, and the same fixed success
    ''' literal is returned.
    ''' </summary>
    Public Function SignoutOTUser(userID As Long) As String Implements ITask.SignoutOTUser
        Dim otUserMap As New OutputCalendar.OTUserMap
        otUserMap.DeleteUser(CStr(userID))
        Return "{""success"":""true""}"
    End Function
#End Region

    ''' <summary>
    ''' Passes the existence check straight to OTProjectTask.CheckTaskExists and returns its Boolean
    ''' result.
    ''' </summary>
    Public Function CheckTaskExists(taskID As Long) As Boolean Implements ITask.CheckTaskExists
        Dim otProjectTask As New OutputCalendar.OTProjectTask()
        Return otProjectTask.CheckTaskExists(taskID)
    End Function

End Class
