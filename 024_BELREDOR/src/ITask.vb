''' <summary>
''' Contract for a back end that serves projects, tasks, calendar entries and leave records. Almost
''' every member takes the caller's user ID, and many also take a source string. Most queries return
''' their result as a String, while a few return typed lists, objects or a plugin TaskInfo. Write
''' operations such as DeleteTask and UpdateTaskStatus are Subs, so callers get no result back from
''' them. The optional defaults declared here are the ones callers get through an ITask reference,
''' because Visual Basic fills in omitted arguments at the call site from the declared type.
''' </summary>
Public Interface ITask
    Function Authorize(userID As Long, username As String, password As String) As String
    ''' <summary>
    ''' A Date cannot be Nothing, so a caller that omits syncDate passes the fixed default date, and
    ''' that is the value an implementation sees for a missing sync point.
    ''' </summary>
    Function GetProjects(userID As Long, source As String, Optional syncDate As Date = #1/1/1900#) As String
    Function GetFullProjectsTasks(userID As Long, Optional chatrooms As String() = Nothing, Optional departmentname As String = "") As String
    Function GetProjectUsers(userID As Long, projectID As Long) As String
    Function GetOTMapUsers(userID As Long, users As String) As String
    Function GetOTOMMapUsers(userID As Long, users As String) As String
    Function GetOMToOTMapUsers(userID As Long, users As String) As String
    ''' <summary>
    ''' Takes the same parameter types as GetOTMapUsers, but returns a list of 64-bit IDs instead of
    ''' a String.
    ''' </summary>
    Function GetOTMapUsersAsArray(userID As Long, users As String) As List(Of Int64)
    ''' <summary>
    ''' Every filter after source is optional. The three count parameters are strings that default
    ''' to "0" rather than numbers, and duration is a Short.
    ''' </summary>
    Function GetCalendarTasks(pluginID As String,
                              createdBy As Long,
                              source As String,
                              Optional taskMode As String = "",
                              Optional taskKey As String = "",
                              Optional userID As Long = 0,
                              Optional startDate As Date = #1/1/1900#,
                              Optional finishDate As Date = #1/1/1900#,
                              Optional reminderDate As Date = #1/1/1900#,
                              Optional roomKey As String = "", Optional needTodayClosedTasks As Boolean = True, Optional duration As Short = 0, Optional allcount As String = "0", Optional mycount As String = "0", Optional remindercount As String = "0"
                            ) As String
    Function GetTasks(userID As Long, source As String, Optional syncDate As Date = #1/1/1900#, Optional chatrooms As String() = Nothing, Optional departmentname As String = "", Optional isRemoteServer As Boolean = False) As String
    ''' <summary>
    ''' Unlike GetTasks, this takes a date range and several sources, and it returns typed
    ''' OTProjectTaskArgs items instead of a String.
    ''' </summary>
    Function GetExportTasks(userID As Long, startDate As Date, endDate As Date, Optional sources As String() = Nothing, Optional chatrooms As String() = Nothing, Optional departmentname As String = "") As List(Of OutputCalendar.OTProjectTaskArgs)
    Function GetExportTaskList() As Object()
    Function GetExportTask(taskID As Long) As Object
    Function GetDeletedTasks(userID As Long, source As String, Optional syncDate As Date = #1/1/1900#) As String
    ''' <summary>
    ''' Followers arrive both as a String and as the followingUsers and oldFollowingUsers lists. The
    ''' lists default to Nothing, so an implementation sees Nothing rather than an empty list when
    ''' they are left out.
    ''' </summary>
    Function AddTask(userid As Long, taskid As Long, taskname As String, startdate As DateTime, enddate As DateTime, taskstatusid As Long, assigneeid As Long, followers As String, estimatedhours As Decimal, projectid As Long, projectname As String, percentage As Short, priority As Short, description As String, isclosed As Short, source As String, Optional groupchatkey As String = "", Optional followingUsers As List(Of Long) = Nothing, Optional oldFollowingUsers As List(Of Long) = Nothing, Optional attachmentfiles As String = "", Optional repeat As String = "", Optional duration As Int64 = 0, Optional taskstatusname As String = "", Optional createdby As Long = 0, Optional notifyMessage As String = "", Optional isWorkflow As Boolean = False, Optional messageID As String = "") As String
    ''' <summary>
    ''' taskids is a single String, so several IDs travel in one value. followers defaults to
    ''' Nothing.
    ''' </summary>
    Sub DeleteTask(userid As Long, taskids As String, source As String, projectid As Long, Optional followers As String() = Nothing)
    Sub UpdateTaskStatus(userid As Long, taskid As Long, source As String, taskstatusid As Long, isclosed As Short, projectid As Long, Optional notes As String = "")
    Sub UpdateTaskSortOrder(userid As Long, taskidsortorder As String, source As String)
    Function GetTaskAssigneeAndFollowers(userID As Long, taskids As String, source As String, projectid As Long) As List(Of String)
    Function GetTaskAssigneeAndFollowersWithTaskID(userID As Long, taskids As String, source As String, projectid As Long) As List(Of String)
    Function GetDeletedTaskUsers(taskID As Long, source As String, whichDate As Date) As List(Of Long)
    Function GetTaskDetails(userID As Long, taskID As Long, source As String, projectID As Long, statusid As Long) As BELREDOR.Plugin.TaskInfo
    Function SigninOTUser(omUserID As Long, otUserID As Long, token As String) As String
    Function SignoutOTUser(userID As Long) As String
    Function CheckTaskExists(taskID As Long) As Boolean
    ''' <summary>
    ''' grantUsers is declared as Int64() here and as Long() in GetLeaveListByTodayTomorrow, and
    ''' these are the same type in Visual Basic.
    ''' </summary>
    Function GetLeaves(userID As Long, startDate As DateTime, endDate As DateTime, Optional departmentname As String = "", Optional grantUsers As Int64() = Nothing, Optional clientTimeZone As String = "") As String
    Function GetLeaveListByTodayTomorrow(Optional grantUsers As Long() = Nothing, Optional nextWorkingDay As Date = #1/1/1900#, Optional clientTimeZone As String = "") As List(Of OutputCalendar.UserLeaveArgs)
    Function GetLeave(eventID As Long, Optional isRemoteServer As Boolean = False) As String
    Function GetLeaveByUserID(userID As Long, Optional endDate As Date = #1/1/1900#, Optional clientTimeZone As String = "") As String
    Function GetLeaveSummaryReport(summaryDetails As LeaveSummaryDetails) As String
    Function GetLeaveDetailsReport(summaryDetails As LeaveSummaryDetails) As String
End Interface
