''' <summary>
''' Declares value-type codes, connection states and the task-sync contract: logging in and out;
''' creating, updating and deleting tasks; and syncing tasks, projects, project users and deletions
''' with a server.
''' </summary>
Public Enum DataType
    [text] = 0
    [integer]
    blob
    datetime
    dec
End Enum

''' <summary>
''' Holds the same five categories as DataType, but in a different order, so the numeric values
''' differ: Integer is 1 in DataType but 2 here.
''' </summary>
Public Enum ColType
    Text = 0
    DateTime
    [Integer]
    [Decimal]
    BLOB
End Enum

''' <summary>
''' None comes last, so its value is 3, not 0; a field left at its default value reads as
''' Authenticated.
''' </summary>
Public Enum ConnectionState
    Authenticated = 0
    AuthenticatedFailed
    InvalidToken
    None
End Enum

Public Interface ITaskSync
    Sub Login(ByVal arg As LoginRequestArg)
    Sub Logout()

    ''' <summary>
    ''' taskid and errorMessage are ByRef, so an implementation can return the task's id and an
    ''' error text through them.
    ''' </summary>
    Sub AddTask(ByVal userid As Long, ByRef taskid As Long, ByVal source As String,
                     ByVal taskname As String, ByVal startdate As String, ByVal enddate As String,
                     ByVal taskstatusid As Long, assigneeid As Long, ByVal followers As String,
                     ByVal projectid As Long, ByVal projectname As String, ByVal percentageCompleted As Int16,
                     ByVal taskPriority As Int16, ByVal description As String, ByVal isClosed As Int16, ByRef errorMessage As String, Optional assigneename As String = "")

    Sub UpdateTaskStatus(ByVal pTaskArg As PutTaskStatusArg)
    Sub UpdateTaskSortOrder(ByVal pTaskArg As PutTaskSortOrderArg)
    Sub DeleteTask(ByVal userID As Long, ByVal deleteTasks As String, ByVal source As String, ByVal projectID As Long,
                       Optional ByVal groupchatKey As String = "")

    Sub SyncTasks()

    Sub SyncTasksExceptProjects(source As String)

    Sub SyncTasksBySource(source As String)

    Function SyncProjectUsersWithServer(ByVal projectID As Long, Optional ByVal source As String = "") As List(Of ProjectUserArg)

    Function ShowLogin() As Boolean
    Sub SyncTasksWithServer(ByVal sTaskArg As SyncTaskArg)
    Function SyncProjectsWithServer(ByVal sTaskArg As SyncTaskArg) As Boolean
    Sub SyncDeleteTasksWithServer(Optional ByVal source As String = "")
    Function GetOTUsers(ByVal gKey As String, ByVal otUsers As String) As List(Of Long)
    Function GetOTOUMUsers(ByVal messageID As String, ByVal otUsers As String) As List(Of String)
    Sub UpdateTokenToServer()

    Sub SendSyncToUsers(projectID As Long, followersList As List(Of Long), source As String, Optional taskType As String = "")
End Interface
