' Forwards login, task add, delete, status and sort-order calls, sync requests, project-user
' lookups and user mapping to I_SYNC_TASK, and hands the parsing of server responses to
' TaskActions, passing the shared OTDB handle where the callee takes one. Most members wrap their
' work in Try/Catch and only log failures through LogData, so callers see no exception.
' ProcessLoginResponse fills the shared OT_TOKEN, OT_USER_ID and OT_NAME values and then raises
' the Connected state, which sets OT_AUTHENTICATED. The Thread* entry points queue the sync
' methods on the thread pool, and SyncTasksArgs carries their source and server ID.
Imports System.Threading
Imports BELREDOR.User
Imports BELREDOR.OMDB
Imports BELREDOR.Common
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Plugin

Public Class SyncServer

#Region "Login / Logout"

  Public Shared Function Login(arg As BELREDOR.Plugin.LoginRequestArg) As Boolean
    Try
      I_SYNC_TASK.Login(arg)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  Public Shared Sub ProcessLoginResponse(response As Object)
    Try
      Dim oiOTUserID As Long = 0
      ' Reads the user ID saved by an earlier login; if the setting is missing or not numeric,
      ' TryParse leaves it at 0.
      Long.TryParse((New OTSettings).GetSettingValue(OTDB, "ot_old_user_id"), oiOTUserID)
      OT_TOKEN = TaskActions.GetVal(response, "token")
      OT_USER_ID = TaskActions.GetVal(response, "user_id")
      ' With no saved ID, the current user counts as the previous one, so the clear below is
      ' skipped. For example, saved 0 and new 42 becomes 42 and nothing is deleted.
      If oiOTUserID = 0 Then
        oiOTUserID = OT_USER_ID
      End If
      ' Trim drops the separating space when the first or last name is empty.
      OT_NAME = String.Format("{0} {1}", TaskActions.GetVal(response, "first_name"), TaskActions.GetVal(response, "last_name")).Trim
      Actions.SetOTValuesToSync()
      ' A different user than last time, such as saved 17 and new 42, deletes all "ot" projects
      ' before 42 replaces the saved ID.
      If oiOTUserID > 0 AndAlso oiOTUserID <> OT_USER_ID Then
        Call (New OTProject).DeleteAll(OTDB, "ot", GetSyncKey("ot"), GetDeleteSyncKey("ot"))
        oiOTUserID = OT_USER_ID
      End If
      ' Persists the ID that the next login compares against.
      Call Actions.SaveOTValues(oiOTUserID)
      ' Connected is raised only after the values are saved; an exception earlier in this method
      ' skips it.
      Call RaiseConnectionState(PluginConnectionState.Connected, String.Empty)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Shared Function Logout() As Boolean
    Try
      I_SYNC_TASK.Logout()
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

#End Region

#Region "Add / Delete / Update Task"

  ''' <summary>
  ''' taskid is ByRef so the callee can hand back the task ID, and errorMessage is ByRef so the
  ''' callee can report failure; an exception returns False.
  ''' </summary>
  Public Shared Function AddTask(userid As Long, ByRef taskid As Long, source As String, taskname As String, startdate As String, enddate As String, taskstatusid As Long, assigneeid As Long, followers As String, projectid As Long, projectname As String, percentageCompleted As Short, taskPriority As Short, description As String, isClosed As Short, ByRef errorMessage As String, Optional assigneename As String = "", Optional reminderdate As String = "1900-01-01", Optional remoteServerID As Long = 0) As Boolean
    Try
      ' The arguments that AddTask does not expose are sent as empty strings and zeros.
      I_SYNC_TASK.AddTask(OTDB, userid, taskid, source, taskname, startdate, enddate, taskstatusid, assigneeid, followers, projectid, projectname, percentageCompleted, taskPriority, description, isClosed, errorMessage, assigneename, "", "", "", 0, reminderdate, "", remoteServerID, 0, "", "")
      ' Success is judged only by errorMessage being empty after the call.
      Return String.IsNullOrEmpty(errorMessage)
    Catch ex As Exception
      LogData(ex)
    End Try
    Return False
  End Function

  Public Shared Sub DeleteTask(userID As Long, deleteTasks As String, source As String, projectID As Long, Optional groupchatKey As String = "", Optional remoteServerID As Long = 0)
    Try
      ' The group chat key goes through ToGroupChatKey before it is forwarded.
      I_SYNC_TASK.DeleteTask(OTDB, userID, deleteTasks, source, projectID, ToGroupChatKey(groupchatKey), remoteServerID)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Shared Sub UpdateTaskStatus(pTaskArg As PutTaskStatusArg)
    Try
      I_SYNC_TASK.UpdateTaskStatus(OTDB, pTaskArg, pTaskArg.RemoteServerID)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Shared Sub UpdateTaskSortOrder(pTaskArg As PutTaskSortOrderArg)
    Try
      I_SYNC_TASK.UpdateTaskSortOrder(pTaskArg, pTaskArg.RemoteServerID)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

#End Region

#Region "Sync Project / Task"

  ''' <summary>
  ''' Removing before adding keeps repeated sync calls from attaching OnBeforeSyncTasks more than
  ''' once; RemoveHandler on a handler that is not attached does nothing.
  ''' </summary>
  Private Shared Sub AddHandlers()
    Try
      RemoveHandler TaskEventHandlers.BeforeSyncTasks, AddressOf OnBeforeSyncTasks
      AddHandler TaskEventHandlers.BeforeSyncTasks, AddressOf OnBeforeSyncTasks
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Drops any pending interval task for the key that is about to be synced.
  ''' </summary>
  Private Shared Sub OnBeforeSyncTasks(key As String)
    Try
      ToDoIntervalTask.RemoveTask(key)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Shared Sub SyncTasks(Optional remoteServerID As Long = 0)
    Try
      AddHandlers()
      ' Pending task status updates are resent before the full sync; the source-based sync does
      ' not do this.
      Actions.ResendPendingTaskStatus()
      I_SYNC_TASK.SyncTasks(OTDB, remoteServerID)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Shared Sub SyncTasksBySource(args As SyncTasksArgs)
    Try
      AddHandlers()
      I_SYNC_TASK.SyncTasksBySource(OTDB, args.Source, args.RemoteServerID)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Shared Sub SyncTasksExceptProjects(args As SyncTasksArgs)
    Try
      ' AddHandlers is not called here, so OnBeforeSyncTasks only fires if an earlier sync
      ' registered it.
      I_SYNC_TASK.SyncTasksExceptProjects(OTDB, args.Source, args.RemoteServerID)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Shared Function ThreadSyncTasks(Optional remoteServerID As Long = 0)
    Try
      ' The server ID travels as the boxed work-item state. This Catch only covers queueing
      ' failures; errors inside the worker are caught by SyncTasks itself.
      ThreadPool.QueueUserWorkItem(Sub(state) SyncTasks(state), CObj(remoteServerID))
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  Public Shared Function ThreadSyncTasksBySource(source As String, Optional remoteServerID As Long = 0)
    Try
      ' A null source becomes an empty string before it is packed into SyncTasksArgs.
      If source Is Nothing Then source = String.Empty
      ThreadPool.QueueUserWorkItem(Sub(state) SyncTasksBySource(state), New SyncTasksArgs() With {.Source = source, .RemoteServerID = remoteServerID})
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' args(0) is the source and the optional args(1) is parsed as the remote server ID; if it is
  ''' absent or unparsable, the ID stays 0. For example, {"ot", "5"} syncs source "ot" against
  ''' server 5. An empty array throws on args(0), and the error is logged.
  ''' </summary>
  Public Shared Function ThreadSyncTasksBySource(args As String())
    Dim userid As Long
    Try
      If args.Count > 1 Then
        Long.TryParse(args(1), userid)
      End If
      ThreadSyncTasksBySource(args(0), userid)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  Public Shared Function ThreadSyncTasksExceptProjects(source As String, Optional remoteServerID As Long = 0)
    Try
      If source Is Nothing Then source = String.Empty
      ThreadPool.QueueUserWorkItem(Sub(state) SyncTasksExceptProjects(state), New SyncTasksArgs() With {.Source = source, .RemoteServerID = remoteServerID})
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  Public Shared Function ThreadSyncTasksExceptProjects(args As String())
    Dim userid As Long
    Try
      ' Same argument layout as the source-based overload: args(0) is the source and args(1) is an
      ' optional server ID that defaults to 0.
      If args.Count > 1 Then
        Long.TryParse(args(1), userid)
      End If
      ThreadSyncTasksExceptProjects(args(0), userid)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  Public Shared Sub ParseTask(response As Object, isFullTasks As Boolean, lastModifiedDate As Date, Optional remoteServerID As Long = 0)
    Try
      TaskActions.ParseTask(OTDB, response, isFullTasks, lastModifiedDate, remoteServerID)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Parses the followers for task.
  ''' </summary>
  ''' <param name="task">The task.</param>
  ''' <param name="source">The source.</param>
  Private Shared Function ParseFollowers(task As Object, source As String) As List(Of OTProjectTaskUserArgs)
    Try
      Return TaskActions.ParseFollowers(task, source)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Creates the room key.
  ''' </summary>
  ''' <param name="taskNumber">The task number.</param>
  ''' <param name="projectID">The project ID.</param>
  ''' <returns>System.String.</returns>
  Private Shared Function CreateRoomKey(taskNumber As Long, projectID As Long) As String
    Return String.Format("OUT{0}S{1}@conference.com", taskNumber, projectID)
  End Function

#End Region

#Region "Sync Projects"

  Public Shared Sub ParseProjects(response As Object, Optional remoteServerID As Long = 0)
    Try
      TaskActions.ParseProjects(OTDB, response, remoteServerID)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Shared Function SyncProjectUsersWithServer(projectID As Long, Optional source As String = "") As List(Of ProjectUserArg)
    Try
      Return I_SYNC_TASK.SyncProjectUsersWithServer(projectID, source)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  Public Shared Function ParseProjectUsers(response As Object) As List(Of ProjectUserArg)
    Try
      Dim users As New List(Of ProjectUserArg)
      ' A null or empty response, or one carrying a non-empty "message" field, yields an empty
      ' list rather than Nothing.
      If response Is Nothing OrElse response.count = 0 Then
        Return users
      ElseIf Not String.IsNullOrEmpty(TaskActions.GetVal(response, "message")) Then
        Return users
      End If

      For Each u In response
        Dim user As New ProjectUserArg
        user.user_id = TaskActions.GetVal(u, "user_id")
        user.assignee_name = TaskActions.GetVal(u, "assignee_name")
        users.Add(user)
      Next

      If users.Count > 0 Then
        ' Sorts users by assignee name ascending; OrderBy keeps the input order for equal names.
        users = users.OrderBy(Function(u) u.assignee_name).ToList
      End If

      Return users
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

#End Region

#Region "Delete Task"

  Public Shared Sub ParseDeleteTask(response As Object, source As String, Optional remoteServerID As Long = 0)
    Try
      TaskActions.ParseDeleteTask(PLUGIN_HOST, OTDB, response, source, remoteServerID)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Objects to array of integers.
  ''' </summary>
  ''' <param name="ids">The ids.</param>
  ''' <returns>List of Long.</returns>
  Private Shared Function ObjectToIntegerArray(ids As Object) As List(Of Long)
    Try
      Return TaskActions.ObjectToIntegerArray(ids)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Objects to array.
  ''' </summary>
  ''' <param name="ids">The ids.</param>
  ''' <returns>List of String.</returns>
  Private Shared Function ObjectToStringArray(ids As Object) As List(Of String)
    Try
      Dim item As List(Of String) = New List(Of String)

      ' A null or empty input returns an empty list, and each element is converted with ToString.
      If Not ids Is Nothing AndAlso ids.count > 0 Then
        For Each objItem In ids
          item.Add(objItem.ToString)
        Next
      End If

      Return item
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

#End Region

#Region "OT Users"

  Public Shared Function GetOTUsers(gKey As String, otUsers As String) As List(Of Long)
    Try
      Return I_SYNC_TASK.GetOTUsers(gKey, otUsers)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  Public Shared Function ProcessOTUsers(response As Object) As List(Of Long)
    Try
      Return TaskActions.ProcessOTUsers(response)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

#End Region

#Region "OT Task One Message"

  Public Shared Sub UpdateOTOMUsers(otUsers As String)
    Try
      Dim messageID As String = String.Format("UOTU_{0}", GetUniqueAlphaNumericID)
      Dim msg As New Message
      msg.Id = messageID
      msg.Body = otUsers
      Call ToDoTask.Add(messageID, msg)
      Dim mapUsers As List(Of String) = GetOTOUMUsers(messageID, otUsers)
      If Not mapUsers Is Nothing AndAlso mapUsers.Count > 0 Then
        Call ToDoTask.Remove(messageID)
        ' Calls the list overload, which stores the mapping.
        Call UpdateOTOMUsers(mapUsers)
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Shared Sub UpdateOTOMUsers(mapUsers As List(Of String))
    Try
      Dim task As New OTProjectTask
      If Not mapUsers Is Nothing AndAlso mapUsers.Count > 0 Then
        ' The mapping is stored against the currently signed-in user's ID; an empty list writes
        ' nothing.
        Call task.UpdateMapUserID(OTDB, mapUsers, UserServices.GetCurrentUserID)
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Shared Function GetOTOUMUsers(messageID As String, otUsers As String) As List(Of String)
    Try
      Return I_SYNC_TASK.GetOTOUMUsers(messageID, otUsers)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  Public Shared Function ProcessOTOMUsers(response As Object) As List(Of String)
    Try
      Return TaskActions.ProcessOTOMUsers(response)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

#End Region

#Region "Connection State"

  Public Shared Sub RaiseConnectionState(cState As PluginConnectionState, message As String)
    Try
      Select Case cState
        ' ConnectionFailed and Disconnected both clear OT_AUTHENTICATED and Connected sets it. Any
        ' other state leaves the flag unchanged but is still raised to listeners.
        Case PluginConnectionState.ConnectionFailed, PluginConnectionState.Disconnected
          OT_AUTHENTICATED = False
        Case PluginConnectionState.Connected
          OT_AUTHENTICATED = True
      End Select
      TaskEventHandlers.RaiseChangeServerConnectionState(cState, message)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

#End Region

End Class

''' <summary>
''' Bundles source and server ID so both can pass through the single Object state of
''' QueueUserWorkItem.
''' </summary>
Public Class SyncTasksArgs
  Public Source As String
  Public RemoteServerID As Long
End Class
