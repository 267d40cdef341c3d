Namespace BELREDOR.Plugin
''' <summary>Task sync back-end (OTTaskSync, BuiltInTaskAPISync, BuiltInTaskSocketSync), as TaskActions, 001 and 021 call it.
''' The older form without the task database argument is 021 TaskSync.vb (not built).</summary>
Public Interface ITaskSync
    Property PluginHost As IPluginHost
    Property PluginID As String
    Property OTUrl As String
    Property OTToken As String
    Property OTUserID As Long
    Sub Login(arg As LoginRequestArg)
    Sub Logout()
    Function ShowLogin() As Boolean
    Sub AddTask(db As OTDatabase, userid As Long, ByRef taskid As Long, source As String, taskname As String, startdate As String, enddate As String,
                taskstatusid As Long, assigneeid As Long, followers As String, projectid As Long, projectname As String, percentageCompleted As Short,
                taskPriority As Short, description As String, isClosed As Short, ByRef errorMessage As String, Optional assigneename As String = "", Optional groupchatkey As String = "",
                Optional attachmentfiles As String = "", Optional repeat As String = "", Optional duration As Long = 0,
                Optional reminderdate As String = "", Optional duplicategroupchatkey As String = "", Optional remoteServerID As Long = 0, Optional createdBy As Long = 0, Optional notifyMsg As String = "", Optional notes As String = "")
    Sub UpdateTaskStatus(db As OTDatabase, pTaskArg As PutTaskStatusArg, Optional remoteServerID As Long = 0)
    Sub UpdateTaskSortOrder(pTaskArg As PutTaskSortOrderArg, Optional remoteServerID As Long = 0)
    Sub DeleteTask(db As OTDatabase, userID As Long, deleteTasks As String, source As String, projectID As Long, Optional groupchatKey As String = "", Optional remoteServerID As Long = 0)
    Sub SyncTasks(db As OTDatabase, Optional remoteServerID As Long = 0)
    Sub SyncTasksBySource(db As OTDatabase, source As String, Optional remoteServerID As Long = 0)
    Sub SyncTasksExceptProjects(db As OTDatabase, source As String, Optional remoteServerID As Long = 0)
    Function SyncProjectsWithServer(sTaskArg As SyncTaskArg, Optional remoteServerID As Long = 0) As Boolean
    Sub SyncTasksWithServer(sTaskArg As SyncTaskArg, Optional remoteServerID As Long = 0)
    Function SyncProjectUsersWithServer(projectID As Long, Optional source As String = "") As List(Of ProjectUserArg)
    Sub SyncDeleteTasksWithServer(db As OTDatabase, Optional source As String = "", Optional remoteServerID As Long = 0)
    Function GetOTUsers(gKey As String, otUsers As String) As List(Of Long)
    Function GetOTOUMUsers(messageID As String, otUsers As String) As List(Of String)
    Sub UpdateTokenToServer(otUserID As Long, otToken As String)
    Sub SendSyncToUsers(projectID As Long, followersList As List(Of Long), source As String, Optional taskType As String = "")
End Interface
End Namespace
