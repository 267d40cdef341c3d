' Exposes task, project, leave and workflow operations as shared functions, most of which forward
' their arguments to the gICalendar object and return its result unchanged. The task-changing
' calls first read the task's assignee and followers through gICalendar before the change is made,
' so the users they return or pass on reflect the task as it was; AddTask and DeleteTask also turn
' those entries into user IDs through PluginAction. The workflow region works differently: it
' creates a fresh OutputCalendar.OTWorkflow or OTDeletedTask object per call, maps records into
' snake_case response objects and serializes them with WebAPIHelper. The class holds no fields, so
' calls share no state here.
Imports BELREDOR
Imports BELREDOR.ValvaTec
Imports BELREDOR.Packet
Imports BELREDOR.OMLS
Imports BELREDOR.Plugin
Imports BELREDOR.Plugin.Common
Imports BELREDOR.Common
Imports BELREDOR.FileReader
Imports BELREDOR.IOSPushNotification
Imports BELREDOR.IOSPushNotification.Apple
Imports System.Web
Imports Newtonsoft.Json
Imports LINQtoCSV

Public Class CalendarActions

  ''' <summary>
  ''' Builds two user lists before saving: lstFollowers from the followers string or a project
  ''' fallback, and, for an existing task, lstExistingUsers from its current assignee and followers.
  ''' Both lists go to gICalendar.AddTask together with the raw followers argument, and its string
  ''' result is returned as is.
  ''' </summary>
  Public Shared Function AddTask(pluginID As String, userid As Long, taskid As Long, taskname As String, startdate As Date, enddate As Date, taskstatusid As Long, assigneeid As Long, followers As String, estimatedhours As Decimal, projectid As Long, projectname As String, percentage As Short, priority As Short, description As String, isclosed As Short, source As String, Optional groupchatkey As String = "", Optional attachmentfiles As String = "", Optional repeat As String = "", Optional duration As Long = 0, Optional taskstatusname As String = "", Optional createdby As Long = 0, Optional notifyMsg As String = "", Optional isWorkflow As Boolean = False, Optional messageID As String = "") As String
    Dim lstFollowers As List(Of Long)
    Dim followersStr As String

    followersStr = followers
    ' With no followers but a project name, the project tagged as "||C" becomes the only entry,
    ' e.g. projectname "Alpha" gives "Alpha||C". Only lstFollowers sees this fallback;
    ' gICalendar.AddTask still receives the original followers argument.
    If String.IsNullOrEmpty(followers) AndAlso Not String.IsNullOrEmpty(projectname) Then
      followersStr = String.Format("{0}||C", projectname)
    End If

    ' Entries are comma separated, so "a,b" is handed to ConvertFollowersToUsers as two items.
    lstFollowers = PluginAction.ConvertFollowersToUsers(pluginID, userid, Split(followersStr, ","))

    'Support for workflow
    Dim lstExistingUsers As New List(Of Long)
    ' Only a positive taskid, meaning an existing task, triggers the lookup; for 0 or less an
    ' empty list is passed on.
    If taskid > 0 Then
      lstExistingUsers = PluginAction.ConvertFollowersToUsers(pluginID, userid, gICalendar.GetTaskAssigneeAndFollowers(userid, CStr(taskid), source, projectid).ToArray())
    End If

    Return gICalendar.AddTask(userid, taskid, taskname, startdate, enddate, taskstatusid, assigneeid, followers, estimatedhours, projectid, projectname, percentage, priority, description, isclosed, source, groupchatkey, lstFollowers, lstExistingUsers, attachmentfiles, repeat, duration, taskstatusname, createdby, notifyMsg, isWorkflow, messageID)
  End Function

  ''' <summary>
  ''' Both reads happen before gICalendar.DeleteTask, so they describe the tasks before removal. The
  ''' plain string list is returned to the caller, while the task-ID-tagged list is converted
  ''' through PluginAction and given to the delete call.
  ''' </summary>
  Public Shared Function DeleteTask(pluginID As String, userid As Long, taskids As String, source As String, projectid As Long) As List(Of String)
    Dim lstUsers As List(Of String)
    Dim lstTaskUsers As List(Of String)

    lstUsers = gICalendar.GetTaskAssigneeAndFollowers(userid, taskids, source, projectid)
    lstTaskUsers = gICalendar.GetTaskAssigneeAndFollowersWithTaskID(userid, taskids, source, projectid)

    gICalendar.DeleteTask(userid, taskids, source, projectid, PluginAction.ConvertFollowersToUsersWithTaskID(pluginID, userid, lstTaskUsers.ToArray).ToArray())

    Return lstUsers
  End Function

  ''' <summary>
  ''' The user list is fetched before the status change and returned as raw strings, not converted
  ''' to IDs as GetTaskAssigneeAndFollowers below does. taskid becomes a string because the lookup
  ''' takes a taskids string.
  ''' </summary>
  Public Shared Function UpdateTaskStatus(pluginID As String, userid As Long, taskid As Long, source As String, taskstatusid As Long, isclosed As Short, projectid As Long, Optional notes As String = "") As List(Of String)
    Dim lstUsers As List(Of String)

    lstUsers = gICalendar.GetTaskAssigneeAndFollowers(userid, CStr(taskid), source, projectid)
    gICalendar.UpdateTaskStatus(userid, taskid, source, taskstatusid, isclosed, projectid, notes)
    Return lstUsers
  End Function

  ''' <summary>
  ''' Users are looked up for the single taskid and projectid, but the reorder itself gets only
  ''' taskidsortorder and source.
  ''' </summary>
  Public Shared Function UpdateTaskSortOrder(pluginID As String, userid As Long, taskid As Long, projectid As Long, taskidsortorder As String, source As String) As List(Of String)
    Dim lstUsers As List(Of String)

    lstUsers = gICalendar.GetTaskAssigneeAndFollowers(userid, CStr(taskid), source, projectid)
    gICalendar.UpdateTaskSortOrder(userid, taskidsortorder, source)
    Return lstUsers
  End Function

  Public Shared Function Authorize(pluginID As String, userID As Long, username As String, password As String) As String
    Return gICalendar.Authorize(userID, username, password)
  End Function

  ''' <summary>
  ''' syncDate defaults to 1 Jan 1900, the same default used by the other sync-style calls in this
  ''' class, and is forwarded unchanged.
  ''' </summary>
  Public Shared Function GetOTProjects(pluginID As String, userID As Long, source As String, Optional ByVal syncDate As DateTime = #1/1/1900#) As String
    Return gICalendar.GetProjects(userID, source, syncDate)
  End Function

  Public Shared Function GetFullProjectsTasks(userID As Long, Optional chatrooms As String() = Nothing, Optional departmentname As String = "") As String
    Return gICalendar.GetFullProjectsTasks(userID, chatrooms, departmentname)
  End Function

  Public Shared Function GetOTProjectUsers(pluginID As String, userID As Long, projectID As Long) As String
    Return gICalendar.GetProjectUsers(userID, projectID)
  End Function

  Public Shared Function GetOTMapUsers(pluginID As String, userID As Long, users As String) As String
    Return gICalendar.GetOTMapUsers(userID, users)
  End Function

  Public Shared Function GetOTOMMapUsers(pluginID As String, userID As Long, users As String) As String
    Return gICalendar.GetOTOMMapUsers(userID, users)
  End Function

  Public Shared Function GetOMToOTMapUsers(pluginID As String, userID As Long, users As String) As String
    Return gICalendar.GetOMToOTMapUsers(userID, users)
  End Function

  ''' <summary>
  ''' Same mapping input as the three calls above, but the result comes back as a list of Long
  ''' instead of a string.
  ''' </summary>
  Public Shared Function GetOTMapUsersAsArray(pluginID As String, userID As Long, users As String) As List(Of Long)
    Return gICalendar.GetOTMapUsersAsArray(userID, users)
  End Function

  ''' <summary>
  ''' Unlike most wrappers here, pluginID is forwarded too. createdBy and userID are separate
  ''' arguments, with userID defaulting to 0 and all three dates to 1 Jan 1900.
  ''' </summary>
  Public Shared Function GetCalendarTasks(pluginID As String, createdBy As Long, source As String, Optional taskMode As String = "", Optional taskKey As String = "", Optional userID As Long = 0, Optional startDate As DateTime = #1/1/1900#, Optional finishDate As DateTime = #1/1/1900#, Optional reminderDate As DateTime = #1/1/1900#, Optional roomKey As String = "", Optional needTodayClosedTasks As Boolean = True, Optional duration As Short = 0, Optional allcount As String = "", Optional mycount As String = "", Optional remindercount As String = "") As String
    Return gICalendar.GetCalendarTasks(pluginID, createdBy, source, taskMode, taskKey, userID, startDate, finishDate, reminderDate, roomKey, needTodayClosedTasks, duration, allcount, mycount, remindercount)
  End Function

  Public Shared Function GetOTTasks(pluginID As String, userID As Long, source As String, Optional ByVal syncDate As DateTime = #1/1/1900#, Optional chatrooms As String() = Nothing, Optional departmentname As String = "", Optional isRemoteServer As Boolean = False) As String
    Return gICalendar.GetTasks(userID, source, syncDate, chatrooms, departmentname, isRemoteServer)
  End Function

  Public Shared Function GetDeletedTasks(pluginID As String, userID As Long, source As String, Optional ByVal syncDate As DateTime = #1/1/1900#) As String
    Return gICalendar.GetDeletedTasks(userID, source, syncDate)
  End Function

  ''' <summary>
  ''' Converts the raw assignee and follower entries into user IDs, whereas DeleteTask and
  ''' UpdateTaskStatus return the unconverted strings.
  ''' </summary>
  Public Shared Function GetTaskAssigneeAndFollowers(pluginID As String, userID As Long, taskids As String, source As String, projectid As Long) As List(Of Long)
    Return PluginAction.ConvertFollowersToUsers(pluginID, userID, gICalendar.GetTaskAssigneeAndFollowers(userID, taskids, source, projectid).ToArray)
  End Function

  Public Shared Function GetTaskAssigneeAndFollowersWithTaskID(pluginID As String, userID As Long, taskids As String, source As String, projectid As Long) As List(Of String)
    Return gICalendar.GetTaskAssigneeAndFollowersWithTaskID(userID, taskids, source, projectid)
  End Function

  ''' <summary>
  ''' Takes no user ID; the lookup is keyed only by task, source and date.
  ''' </summary>
  Public Shared Function GetDeletedTaskUsers(pluginID As String, taskID As Long, source As String, whichDate As Date) As List(Of Long)
    Return gICalendar.GetDeletedTaskUsers(taskID, source, whichDate)
  End Function

  Public Shared Function GetTaskDetails(pluginID As String, userID As Long, taskID As Long, source As String, projectID As Long, statusid As Long) As BELREDOR.Plugin.TaskInfo
    Return gICalendar.GetTaskDetails(userID, taskID, source, projectID, statusid)
  End Function

  Public Shared Function SigninOTUser(pluginID As String, omUserID As Long, otUserID As Long, token As String) As String
    Return gICalendar.SigninOTUser(omUserID, otUserID, token)
  End Function

  Public Shared Function SignoutOTUser(pluginID As String, userID As Long) As String
    Return gICalendar.SignoutOTUser(userID)
  End Function

  Public Shared Function CheckTaskExists(taskID As Long) As Boolean
    Return gICalendar.CheckTaskExists(taskID)
  End Function

  ''' <summary>
  ''' grantUsers defaults to Nothing and clientTimeZone to an empty string, both passed through
  ''' untouched.
  ''' </summary>
  Public Shared Function GetLeaves(userID As Long, startDate As Date, endDate As Date, Optional departmentname As String = "", Optional grantUsers As Long() = Nothing, Optional clientTimeZone As String = "") As String
    Return gICalendar.GetLeaves(userID, startDate, endDate, departmentname, grantUsers, clientTimeZone)
  End Function

  Public Shared Function GetLeaveListByTodayTomorrow(Optional grantUsers As Long() = Nothing, Optional nextWorkingDay As DateTime = #1/1/1900#, Optional clientTimeZone As String = "") As List(Of OutputCalendar.UserLeaveArgs)
    Return gICalendar.GetLeaveListByTodayTomorrow(grantUsers, nextWorkingDay, clientTimeZone)
  End Function

  Public Shared Function GetLeave(eventID As Long, Optional isRemoteServer As Boolean = False) As String
    Return gICalendar.GetLeave(eventID, isRemoteServer)
  End Function

  Public Shared Function GetLeaveByUserID(userID As Long, Optional endDate As Date = #1/1/1900#, Optional clientTimeZone As String = "") As String
    Return gICalendar.GetLeaveByUserID(userID, endDate, clientTimeZone)
  End Function

  Public Shared Function GetLeaveSummaryReport(summaryDetails As LeaveSummaryDetails) As String
    Return gICalendar.GetLeaveSummaryReport(summaryDetails)
  End Function

  Public Shared Function GetLeaveDetailsReport(summaryDetails As LeaveSummaryDetails) As String
    Return gICalendar.GetLeaveDetailsReport(summaryDetails)
  End Function

  ''' <summary>
  ''' Reads through a new OTProjectTask object instead of gICalendar.
  ''' </summary>
  Public Shared Function GetRepeatTaskList() As List(Of OutputCalendar.OTProjectTaskArgs)
    Dim oCalendar As New OutputCalendar.OTProjectTask
    Return oCalendar.GetRepeatTaskList()
  End Function

#Region "Workflow"
  ''' <summary>
  ''' Loads workflows changed since syncDate, maps each one through AssignWorkflowArgs, wraps the
  ''' list in a WorkflowResponse and returns it serialized.
  ''' </summary>
  Public Shared Function GetWorkflows(userID As Long, Optional syncDate As Date = #1/1/1900#) As String
    'Get workflows
    Dim oCalendar As New OutputCalendar.OTWorkflow
    Dim lstWF As List(Of OutputCalendar.OTWorkflowArgs)
    Dim oRes As New OutputCalendar.WorkflowResponse

    lstWF = oCalendar.GetWorkflows(userID, syncDate)

    ' Nothing is passed for the user list because AssignWorkflowArgs does not read that parameter.
    oRes.workflows = lstWF.Select(Function(t) AssignWorkflowArgs(t, Nothing)).ToList
    Return WebAPIHelper.SerializeObjectToString(oRes)
  End Function

  ''' <summary>
  ''' Copies a stored workflow record into the response shape field by field. ModifiedBy and
  ''' ModifiedDate become last_updated_by and last_updated_date. The oWFUserArgs argument is not
  ''' read, so callers may pass Nothing.
  ''' </summary>
  Public Shared Function AssignWorkflowArgs(wfArgs As OutputCalendar.OTWorkflowArgs, oWFUserArgs As List(Of OutputCalendar.OTWorkflowUserArgs)) As OutputCalendar.WorkflowArgs
    Dim oWFArgs As OutputCalendar.WorkflowArgs = New OutputCalendar.WorkflowArgs
    oWFArgs.workflow_id = wfArgs.WorkflowID
    oWFArgs.workflow_name = wfArgs.WorkflowName
    oWFArgs.description = wfArgs.Description
    oWFArgs.condition_type = wfArgs.ConditionType
    oWFArgs.condition_message = wfArgs.ConditionMessage
    oWFArgs.when_type = wfArgs.WhenType
    oWFArgs.action_type = wfArgs.ActionType
    oWFArgs.action_message = wfArgs.ActionMessage
    ' All three dates go through UTCFormatDate3, so the response holds formatted strings rather
    ' than Date values.
    oWFArgs.start_date = UTCFormatDate3(wfArgs.StartDate)
    oWFArgs.repeat = wfArgs.Repeat
    ' IsActive is passed through DbCommon.CBit and then CShort, so the response carries a number
    ' instead of a Boolean.
    oWFArgs.is_active = CShort(OutputCalendar.DbCommon.CBit(wfArgs.IsActive))
    oWFArgs.created_by = wfArgs.CreatedBy
    oWFArgs.created_date = UTCFormatDate3(wfArgs.CreatedDate)
    oWFArgs.last_updated_by = wfArgs.ModifiedBy
    oWFArgs.last_updated_date = UTCFormatDate3(wfArgs.ModifiedDate)
    oWFArgs.error_message = wfArgs.ErrorMessage

    Return oWFArgs
  End Function

  ''' <summary>
  ''' Saves a workflow with userID as both creator and modifier and Now for both dates, with empty
  ''' error message and message ID. The ID returned by OTWorkflow.AddWorkflow overwrites the
  ''' workflowID parameter and is written into a hand-built JSON string, e.g. 42 gives
  ''' {"workflow_id":"42"}, with the ID quoted as text.
  ''' </summary>
  Public Shared Function AddWorkflow(pluginID As String, userID As Long, workflowID As Long, workflowName As String, description As String, conditionType As String, conditionMessage As String, whenType As String, actionType As String, startDate As Date, repeat As String, actionMessage As String) As String
    Dim oCalendar As New OutputCalendar.OTWorkflow

    workflowID = oCalendar.AddWorkflow(New OutputCalendar.OTWorkflowArgs() With {
                                       .WorkflowID = workflowID,
                                       .WorkflowName = workflowName, .Description = description,
                                       .ConditionType = conditionType, .ConditionMessage = conditionMessage,
                                       .WhenType = whenType, .ActionType = actionType, .ActionMessage = actionMessage,
                                       .StartDate = startDate, .Repeat = repeat, .CreatedBy = userID, .CreatedDate = Now,
                                       .ModifiedBy = userID, .ModifiedDate = Now, .ErrorMessage = String.Empty, .MessageID = String.Empty})
    Return "{""workflow_id"":""" & CStr(workflowID) & """}"
  End Function

  ''' <summary>
  ''' Parses a comma-separated list of "value" or "value||type" entries into OTWorkflowUserArgs.
  ''' Null or empty input gives an empty list. Any exception is logged through Func.AppendFile and
  ''' the function then returns Nothing.
  ''' </summary>
  Public Shared Function ConvertWorkflowUsers(users As String) As List(Of OutputCalendar.OTWorkflowUserArgs)
    Try
      Dim lWFUser() As String = Nothing
      If Not String.IsNullOrEmpty(users) Then
        lWFUser = Split(users, ",")
      End If
      Dim lstOWFU As New List(Of OutputCalendar.OTWorkflowUserArgs)
      If lWFUser IsNot Nothing Then
        Dim oWFU As OutputCalendar.OTWorkflowUserArgs
        Dim lWFUserContent() As String
        Dim TypeVal As String
        For Each sWFUser As String In lWFUser
          oWFU = New OutputCalendar.OTWorkflowUserArgs
          lWFUserContent = Split(sWFUser, "||")
          ' Worked cases: "12||M" gives UserID 12 with Type "M"; "Sales||R" gives Key "Sales" with
          ' Type "R"; "12||" has an empty type and so gives UserID 12 with Type ""; a bare "12"
          ' gives UserID 12 with Type left unset.
          If lWFUserContent.Length > 1 Then
            TypeVal = lWFUserContent(1).Trim
            If Not String.IsNullOrEmpty(TypeVal) AndAlso TypeVal <> "M" Then
              'Full room users
              oWFU.Key = lWFUserContent(0)
            Else
              'User
              oWFU.UserID = CLng(Val(lWFUserContent(0)))
            End If
            If TypeVal Is Nothing Then TypeVal = String.Empty
            oWFU.Type = TypeVal
          Else
            'User
            oWFU.UserID = CLng(Val(sWFUser))
          End If

          lstOWFU.Add(oWFU)
        Next
      End If

      Return lstOWFU
    Catch ex As Exception
      Func.AppendFile(ex)
    End Try
    ' Reached only after the Catch, so callers get Nothing instead of a partly built list.
    Return Nothing
  End Function

  ''' <summary>
  ''' Workflow deletions are read from the deleted-task store under the "WF" kind.
  ''' </summary>
  Public Shared Function GetDeletedWorkflows(userID As Long, Optional syncDate As Date = #1/1/1900#) As String
    Dim oCalendar As New OutputCalendar.OTDeletedTask
    Dim oResult As New OutputCalendar.EventDeletedResponse
    oResult.ids = oCalendar.GetDeletedTasks(userID, syncDate, "WF")
    Dim lastDeletedDate As Date = oCalendar.GetLastDeletedDate(userID, "WF")
    ' sync_date is set only when a deletion later than 1900 exists, so a 1 Jan 1900 result leaves
    ' the field unset in the output.
    If lastDeletedDate.Year > 1900 Then
      oResult.sync_date = UTCFormatDate2(lastDeletedDate)
    End If
    Return WebAPIHelper.SerializeObjectToString(oResult)
  End Function

  ''' <summary>
  ''' A new OTWorkflow is created for each call; pluginID is not forwarded.
  ''' </summary>
  Public Shared Sub DeleteWorkflow(pluginID As String, userID As Long, workflowID As Long)
    Dim oCalendar As New OutputCalendar.OTWorkflow
    oCalendar.DeleteWorkflow(userID, workflowID)
  End Sub

  Public Shared Sub UpdateWorkflowActive(userID As Long, workflowID As Long, isActive As Boolean)
    Dim oCalendar As New OutputCalendar.OTWorkflow
    oCalendar.UpdateWorkflowActive(userID, workflowID, isActive)
  End Sub

  ''' <summary>
  ''' Unlike the delete and activate calls, this update takes no user ID and is keyed only by
  ''' workflowID.
  ''' </summary>
  Public Shared Sub UpdateWorkflowErrorMessage(ByVal workflowID As Long, ByVal errorMessage As String)
    Dim oCalendar As New OutputCalendar.OTWorkflow
    oCalendar.UpdateWorkflowErrorMessage(workflowID, errorMessage)
  End Sub

  ''' <summary>
  ''' Returns the creator ID that OTWorkflow.GetCreatedBy reports for the workflow.
  ''' </summary>
  Public Shared Function GetWorkflowCreatedBy(workflowID As Long) As Long
    Dim oCalendar As New OutputCalendar.OTWorkflow
    Return oCalendar.GetCreatedBy(workflowID)
  End Function
#End Region

End Class
