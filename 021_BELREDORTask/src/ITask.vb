''' <summary>
''' Contract for the task and project operations that BuiltInTask implements. Callers identify the
''' acting user by ID and, in many members, pass a source string. Reads return either a serialized
''' string, a list of IDs or strings, or a TaskInfo, while deletes and updates return nothing.
''' </summary>
Public Interface ITask
    Function Authorize(ByVal userID As Long, username As String, password As String) As String
    ''' <summary>
    ''' Optional sync dates default to 1/1/1900, and BuiltInTask passes that value to the database
    ''' layer unchanged.
    ''' </summary>
    Function GetProjects(ByVal userID As Long, ByVal source As String, Optional ByVal syncDate As Date = #1/1/1900#) As String
    Function GetProjectUsers(ByVal userID As Long, ByVal projectID As Long) As String
    Function GetOTMapUsers(ByVal userID As Long, ByVal users As String) As String
    Function GetOTOMMapUsers(ByVal userID As Long, ByVal users As String) As String
    Function GetOMToOTMapUsers(ByVal userID As Long, ByVal users As String) As String
    Function GetOTMapUsersAsArray(ByVal userID As Long, ByVal users As String) As List(Of Long)
    Function GetTasks(ByVal userID As Long, ByVal source As String, Optional ByVal syncDate As Date = #1/1/1900#, Optional ByVal chatrooms() As String = Nothing, Optional ByVal departmentname As String = "") As String
    Function GetDeletedTasks(ByVal userID As Long, ByVal source As String, Optional ByVal syncDate As Date = #1/1/1900#) As String
    ''' <summary>
    ''' In BuiltInTask, taskid and projectid are replaced by the IDs the database layer returns.
    ''' followers is a comma-separated list whose entries are either a user ID or key||type.
    ''' </summary>
    Function AddTask(ByVal userid As Long, ByVal taskid As Long, ByVal taskname As String, ByVal startdate As Date, ByVal enddate As Date, ByVal taskstatusid As Long, ByVal assigneeid As Long, ByVal followers As String, ByVal estimatedhours As Decimal, ByVal projectid As Long, ByVal projectname As String, ByVal percentage As Short, ByVal priority As Short, ByVal description As String, ByVal isclosed As Short, ByVal source As String, Optional ByVal followingUsers As List(Of Long) = Nothing, Optional ByVal oldFollowingUsers As List(Of Long) = Nothing) As String
    ''' <summary>
    ''' taskids is a comma-separated list of numeric IDs, and BuiltInTask returns without action
    ''' when it is null or empty.
    ''' </summary>
    Sub DeleteTask(ByVal userid As Long, ByVal taskids As String, ByVal source As String, projectid As Long, Optional ByVal followers() As String = Nothing)
    Sub UpdateTaskStatus(ByVal userid As Long, ByVal taskid As Long, ByVal source As String, ByVal taskstatusid As Long, ByVal isclosed As Short, projectid As Long)
    Sub UpdateTaskSortOrder(ByVal userid As Long, ByVal taskidsortorder As String, ByVal source As String)
    Function GetTaskAssigneeAndFollowers(ByVal userID As Long, ByVal taskids As String, ByVal source As String, ByVal projectid As Long) As List(Of String)
    Function GetTaskAssigneeAndFollowersWithTaskID(ByVal userID As Long, ByVal taskids As String, ByVal source As String, ByVal projectid As Long) As List(Of String)
    Function GetDeletedTaskUsers(ByVal taskID As Long, ByVal source As String, ByVal whichDate As Date) As List(Of Long)
    ''' <summary>
    ''' statusid is the status being moved to: its name is returned as the new status name, beside
    ''' the name of the task's stored status.
    ''' </summary>
    Function GetTaskDetails(ByVal userID As Long, ByVal taskID As Long, ByVal source As String, ByVal projectID As Long, statusid As Long) As BELREDOR.Plugin.TaskInfo
    Function SigninOTUser(ByVal omUserID As Long, ByVal otUserID As Long, ByVal token As String) As String
    Function SignoutOTUser(ByVal userID As Long) As String
End Interface
