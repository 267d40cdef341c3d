' Connects the task feature to the host's module lifecycle. Init, the delayed-execution hooks,
' Enabled, Disabled and SignOff set up or tear down shared module-level state such as PLUGIN_HOST,
' PLUGIN_ID, OTDB, OT_URL and I_SYNC_TASK, which the Actions, SyncServer and TaskSyncActions
' helpers read. Incoming client messages are routed either by their "cmd" attribute or by the
' first marker attribute they carry, and are passed on to sync, calendar, chat or window actions.
' Event subscriptions are made in AddHandlers, which removes them first, and are undone through
' ClearAll. GetTabInfo builds chat tab details for the task that matches a group chat key.
Imports System.IO
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Common
Imports BELREDOR.Common.Commands
Imports BELREDOR.Plugin
Imports BELREDOR.OMDB
Imports System.Threading
Imports BELREDOR.User
Public Class TaskModule : Implements IModule
#Region "Main Functions"
    ''' <summary>
    ''' Stores the host and plugin ID that Enabled later copies onto whichever sync task it creates,
    ''' so Enabled reads whatever these fields hold when it runs.
    ''' </summary>
    Public Sub Init(pluginHost As IPluginHost, pluginID As String, Optional arg1 As String = "", Optional arg2 As String = "") Implements IModule.Init
        PLUGIN_HOST = pluginHost
        PLUGIN_ID = pluginID

        AddHandlers()
    End Sub

    ''' <summary>
    ''' Writes failures to DebugLog, while the other lifecycle methods use LogData.
    ''' </summary>
    Public Sub Init(ByVal appDataPath As String, ByVal omDBPath As String, ByVal omLogDBPath As String, ByVal emojipath As String, ByVal savechatlog As Boolean, ByVal savelogclient As Boolean, ByVal tempAppdataPath As String, ByVal isEnableLogAndFileStorage As Boolean) Implements IModule.Init
        Try
            ' Clears the flag that MoreDelayExecute sets, so it only reports completion for the
            ' current initialization.
            IS_MORE_DELAY_EXECUTION_DONE = False
            APP_TEMP_PATH = tempAppdataPath

            ModCommon.Init(appDataPath)
            OM_DB_PATH = omDBPath
            ' Both Init overloads can call this without double subscribing, because AddHandlers
            ' detaches every handler before attaching it again.
            AddHandlers()

            Actions.DisplayTaskNotification()

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub Close() Implements IModule.Close

    End Sub

    Public Sub DelayExecute() Implements IModule.DelayExecute
        Try
            ' Looks for pending tasks only while the list plugin is not active.
            If Not Actions.IsListPluginActive() Then
                Actions.CheckPendingTaskAvailable()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub MoreDelayExecute() Implements IModule.MoreDelayExecute
        Try
            ' Set before the IsTaskEnabled check, so the flag becomes True even when tasks are
            ' disabled and the method returns early.
            IS_MORE_DELAY_EXECUTION_DONE = True

            If Not PLUGIN_HOST.IsTaskEnabled Then Return

            Actions.RequestEventsOrSyncTasks()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub LongDelayExecute() Implements IModule.LongDelayExecute
    End Sub

    ''' <summary>
    ''' Order matters: ClearAll disposes the interval queue and detaches events, then the scheduled
    ''' closed-task deletion and its timer are stopped, and finally the meeting plugin is told to
    ''' reload.
    ''' </summary>
    Public Sub Disabled() Implements IModule.Disabled
        Try
            ClearAll()
            ToDoIntervalTask.RemoveTask("DELETECLOSEDTASKS")
            TaskDeleteTimer.StopTimer()
            Actions.SendReloadOTToMeeting()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Sub Enabled(appDataPath As String, Optional arg1 As String = "", Optional arg2 As String = "") Implements IModule.Enabled
        Try
            ' Derives the temp folder from the data path, for example "AppData" becomes
            ' "AppData\Temp".
            APP_TEMP_PATH = IO.Path.Combine(appDataPath, "Temp")
            ModCommon.Init(appDataPath)

            ' Normalizing here means OT_URL, the stored setting and the SaveOTUrl call below never
            ' receive Nothing.
            If arg1 Is Nothing Then arg1 = String.Empty
            OT_URL = arg1 'Save the OT URL

            ' The right side evaluates to "OT", so only that value of arg2 selects OT sync; an
            ' empty or other value selects the built-in sync.
            If arg2 = "ot".ToUpper Then
                I_SYNC_TASK = New OTTaskSync
                I_SYNC_TASK.OTUrl = OT_URL
                Dim settings As OTSettings = New OTSettings
                ' Persists the URL in the OT settings table so it is kept with the other OT data.
                settings.AddSetting(OTDB, "ot_url", OT_URL)
                Actions.SendReloadOTToMeeting()
            Else
                I_SYNC_TASK = TaskSyncActions.GetBuiltInSyncTask()
                ' When the built-in sync is chosen and an OT user ID is still set, that OT session
                ' is signed out.
                If OT_USER_ID > 0 Then
                    Actions.OTSignout()
                End If
            End If

            ' Both branches share this, so the chosen sync task always carries the current host
            ' and plugin ID.
            I_SYNC_TASK.PluginHost = PLUGIN_HOST
            I_SYNC_TASK.PluginID = PLUGIN_ID

            TaskEventHandlers.RaiseEnabledPlugin()
            ' Saves the URL on a thread-pool thread, passing the already normalized arg1 as the
            ' state object.
            ThreadPool.QueueUserWorkItem(AddressOf Actions.SaveOTUrl, arg1)
            ' Schedules TaskDeleteTimer.StartTimer under the key DELETECLOSEDTASKS; Disabled
            ' removes it by the same key.
            ToDoIntervalTask.Add("DELETECLOSEDTASKS", AddressOf TaskDeleteTimer.StartTimer, EnumToDoIntervalTaskSeconds.Ten)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OnReceived(e As Element) Implements IModule.OnReceived
        Try
            ' Compares the exact runtime type, so an element whose type derives from
            ' client.Message is not processed.
            If e.GetType Is GetType(client.Message) Then
                Dim msg As client.Message = TryCast(e, client.Message)

                ProcessMessage(msg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ProcessMessage(msg As client.Message)
        Try
            ' When the message has no cmd attribute, cmd keeps CAD's default value, and the Select
            ' runs whichever case matches that value.
            Dim cmd As CAD
            If msg.HasAttribute("cmd") Then cmd = msg.GetAttribute("cmd")

            Select Case cmd
                Case CAD.FORWARD
                    'Forward message from storing server to the actual plugin
                    Dim sSource As String = msg.GetAttribute("source")
                    If sSource Is Nothing Then sSource = String.Empty

                    ' A forward from a source other than "ot" goes to the Meeting plugin while the
                    ' calendar plugin is active; OT forwards, and every forward while the calendar
                    ' is inactive, are synced here.
                    If sSource <> "ot" AndAlso Actions.IsCalendarPluginActive Then
                        PLUGIN_HOST.SendMessageToMyPlugin("Meeting", msg)
                    Else
                        Dim nResponseServerId As Long
                        If msg.HasAttribute("rsid") Then
                            ' A missing or unparsable rsid leaves the server ID at 0.
                            Long.TryParse(msg.GetAttribute("rsid"), nResponseServerId)
                        End If
                        ' Identifies the deferred sync for this source and server, for example
                        ' source "ot" with rsid 12 gives "TASKSYNC_ot_12", and a missing rsid
                        ' gives "TASKSYNC_ot_0".
                        Dim key As String = String.Format("TASKSYNC_{0}_{1}", sSource, nResponseServerId)
                        Dim fromUserId As Long
                        If msg.From IsNot Nothing Then
                            fromUserId = msg.From.User
                        End If
                        Dim projectName As String = msg.GetAttribute("projectname")
                        Dim taskType As String = msg.GetAttribute("tasktype")
                        Dim projectEligibleForSync As Boolean
                        If Not String.IsNullOrEmpty(projectName) Then
                            ' A project counts as eligible only when a name is given and that name
                            ' is not yet stored for this source; an empty name leaves it False.
                            projectEligibleForSync = Not New OTProject().CheckProjectNameExists(OTDB, projectName, sSource, 0)
                        End If

                        Dim addTaskRequest As Boolean
                        ' A missing source is treated like an explicit "addtask" request.
                        If (Not String.IsNullOrEmpty(taskType) AndAlso taskType = "addtask") OrElse sSource = String.Empty Then
                            addTaskRequest = True
                        End If

                        ' Syncs now if the message came from the current user, otherwise queues
                        ' the sync for thirty seconds. On the non-project path an add-task request
                        ' also syncs now, so another user's "addtask" forward with no new project
                        ' syncs at once, while the same forward naming a new project is deferred.
                        If projectEligibleForSync Then
                            'request sync task including project request
                            If fromUserId = GetCurrentUserID() Then
                                SyncServer.ThreadSyncTasksBySource(sSource, nResponseServerId)
                            Else
                                ToDoIntervalTask.Add(key, AddressOf SyncServer.ThreadSyncTasksBySource, EnumToDoIntervalTaskSeconds.Thirty, {sSource, nResponseServerId})
                            End If
                        Else
                            If fromUserId = GetCurrentUserID() OrElse addTaskRequest Then
                                SyncServer.ThreadSyncTasksExceptProjects(sSource, nResponseServerId)
                            Else
                                ToDoIntervalTask.Add(key, AddressOf SyncServer.ThreadSyncTasksExceptProjects, EnumToDoIntervalTaskSeconds.Thirty, {sSource, nResponseServerId})
                            End If
                        End If
                    End If
                ' Matched on purpose so these messages do nothing and never fall into Case Else.
                Case CAD.PING_HISTORY

                Case CAD.OTTASK_SYNC
                    TaskSyncActions.ProcessMessage(msg)
                Case Else
                    ' The marker attributes are checked in a fixed order, and only the first one
                    ' present is handled.
                    If msg.HasAttribute("opentask") Then
                        ' Converts the message ID into the group chat key format before the
                        ' lookup; when no stored task matches, nothing is opened.
                        Dim groupChatKey As String = TaskActions.ReplaceGroupChatKey(msg.Id)
                        Dim t As OTProjectTaskArgs = New OTProjectTask().GetServerTaskByGroupChatKey(OTDB, groupChatKey)
                        If t Is Nothing Then Return
                        TaskActions.MakeTaskKey(t.ServerTaskID)
                        Dim openParentKey As String = String.Empty
                        ' Without openparentkey the task opens with an empty parent key.
                        If msg.HasAttribute("openparentkey") Then
                            openParentKey = msg.GetAttribute("openparentkey")
                        End If
                        Actions.OpenTaskInCalendar(t.ServerTaskID, t.Source, ToGroupChatKey(t.GroupChatKey), t.ProjectName, t.AssigneeID, openParentKey, False, t.RemoteServerID)
                    ElseIf msg.HasAttribute("opengroupchat") Then
                        Dim sSource As String = msg.GetAttribute("source")
                        Dim lTaskID As Long
                        ' A missing or unparsable taskid or rsid becomes 0.
                        Long.TryParse(msg.GetAttribute("taskid"), lTaskID)
                        Dim rsid As Long
                        Long.TryParse(msg.GetAttribute("rsid"), rsid)
                        Actions.OpenGroupChat(lTaskID, sSource, Nothing, rsid)

                    ElseIf msg.HasAttribute("newtask") Then
                        Dim sSource As String = msg.GetAttribute("source")
                        ' Resets the task key to a blank new task for this source before the
                        ' editor opens.
                        TaskActions.MakeTaskKey(sSource, 0, "", 0)
                        Dim taskType As String = msg.GetAttribute("tasktype")
                        Dim fromId As String = String.Empty
                        Dim fromUserId As Long

                        ' With no task type the sender's user ID is taken from the message ID;
                        ' otherwise the raw ID is passed in the argument position that the
                        ' opentask path fills with the project name.
                        If String.IsNullOrEmpty(taskType) Then
                            fromUserId = UserID(msg.Id)
                        Else
                            fromId = msg.Id
                        End If
                        Actions.OpenTaskInCalendar(0, sSource, "", fromId, fromUserId, "", False, 0)

                    ElseIf msg.HasAttribute("openseparatewindow") Then
                        Actions.OpenTaskBoardWindow(False)

                    ElseIf msg.HasAttribute("selectmenu") Then
                        Actions.ChangeTaskType(msg.GetAttribute("tasktype"), msg.Id)

                    ElseIf msg.HasAttribute("notify") Then
                        'there's nothing to do here

                    ElseIf msg.HasAttribute("createtask") Then
                        ' Relayed to the Meeting plugin unchanged.
                        PLUGIN_HOST.SendMessageToMyPlugin("Meeting", msg)

                    ElseIf msg.HasAttribute("autocreatetask") Then
                        Actions.AutoCreateTask(msg)

                    ElseIf msg.HasAttribute("deletetask") Then
                        Actions.DeleteTaskFromCalendar(msg)

                    ElseIf msg.HasAttribute("updatetask") Then
                        Actions.UpdateTaskInList(msg)

                    ElseIf msg.HasAttribute("updatestatuscomments") Then
                        Actions.UpdateTaskStatus(msg)
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SignIn() Implements IModule.SignIn

    End Sub

    Public Sub SignOff() Implements IModule.SignOff
        Try
            ' The task database reference is dropped before the other state is cleared.
            OTDB = Nothing
            ClearAll()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub Disconnect() Implements BELREDOR.Plugin.IModule.Disconnect

    End Sub
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Returns an empty PluginTabInfo when no task matches the key, and returns Nothing only when
    ''' an exception is caught.
    ''' </summary>
    Public Function GetTabInfo(key As String, Optional includeUsers As Boolean = False) As PluginTabInfo Implements IModule.GetTabInfo
        Try
            Dim groupChatKey As String = TaskActions.ReplaceGroupChatKey(key)
            Dim GetProjectTaskByGroupChatKey As OTProjectTaskArgs = New OTProjectTask().GetProjectTaskByGroupChatKey(OTDB, groupChatKey)
            Dim tMsg As PluginTabInfo = New PluginTabInfo()
            Dim taskStatusDB As OTTaskStatus = New OTTaskStatus()

            If GetProjectTaskByGroupChatKey IsNot Nothing Then
                ' The status is resolved per remote server, because the same status ID can be
                ' stored for more than one server.
                Dim taskStatusArgs As OTTaskStatusArgs = taskStatusDB.GetTaskStatus(OTDB, GetProjectTaskByGroupChatKey.TaskStatusID, GetProjectTaskByGroupChatKey.RemoteServerID)
                tMsg.ChatTabName = ToTaskNumber(GetProjectTaskByGroupChatKey.TaskNumber)
                tMsg.ChatHeader = ReplaceHtmlCodes(GetProjectTaskByGroupChatKey.TaskName)
                tMsg.ChatSubject = GetProjectTaskByGroupChatKey.Description
                tMsg.CreatedBy = GetProjectTaskByGroupChatKey.CreatedBy
                tMsg.Assignee = GetProjectTaskByGroupChatKey.AssigneeID
                tMsg.AssigneeName = GetProjectTaskByGroupChatKey.AssigneeName
                tMsg.RemoteServerID = GetProjectTaskByGroupChatKey.RemoteServerID

                If taskStatusArgs IsNot Nothing Then
                    tMsg.TaskStatus = taskStatusArgs.TaskStatusName
                    tMsg.TaskColor = taskStatusArgs.BgColor
                End If

                If includeUsers Then
                    Dim sharedUser As List(Of String) = New List(Of String)()
                    Dim follower As List(Of Long) = New List(Of Long)()
                    ' sharedUser is passed in so the call can add "name||id@server" entries that
                    ' remote-server tasks use instead of plain IDs.
                    follower = Actions.ConvertFollowersToUsers(GetProjectTaskByGroupChatKey.ServerTaskID, GetProjectTaskByGroupChatKey.ProjectName, GetProjectTaskByGroupChatKey.Source, GetProjectTaskByGroupChatKey.ProjectID, GetProjectTaskByGroupChatKey.RemoteServerID, sharedUser)

                    If (IsOTTask(GetProjectTaskByGroupChatKey.Source)) Then
                        ' For OT tasks the follower list is replaced by what GetOTUsers returns
                        ' for the comma-joined IDs, for example [5, 9] is sent as "5,9".
                        follower = SyncServer.GetOTUsers(GetProjectTaskByGroupChatKey.GroupChatKey, String.Join(Of Long)(",", follower))
                    Else
                        If follower Is Nothing Then follower = New List(Of Long)()

                        ' Makes sure the assignee is listed; on a remote-server task a matching
                        ' shared entry is also added, using the current user's server.
                        If GetProjectTaskByGroupChatKey.AssigneeID > 0 AndAlso (Not follower.Contains(GetProjectTaskByGroupChatKey.AssigneeID)) Then
                            follower.Add(GetProjectTaskByGroupChatKey.AssigneeID)
                            If GetProjectTaskByGroupChatKey.RemoteServerID > 0 Then
                                sharedUser.Add($"{GetProjectTaskByGroupChatKey.AssigneeName}||{GetProjectTaskByGroupChatKey.AssigneeID}@{GetCurrentUserServer()}")
                            End If
                        End If
                    End If

                    If Not IsOTTask(GetProjectTaskByGroupChatKey.Source) Then
                        ' The current user is removed only from non-OT follower lists.
                        follower.Remove(GetCurrentUser().UserId)
                    End If

                    ' follower.Count decides whether Users is set even when the text comes from
                    ' sharedUser. For example, local followers [3, 7] give "3,7".
                    If follower.Count > 0 Then
                        Dim followerString As String
                        If GetProjectTaskByGroupChatKey.RemoteServerID > 0 Then
                            followerString = String.Join(",", sharedUser)
                        Else
                            followerString = String.Join(Of Long)(",", follower)
                        End If
                        tMsg.Users = followerString
                    End If
                End If
            End If

            Return tMsg
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Function GetOtherInfo() As PluginOtherInfo Implements IModule.GetOtherInfo
        Try
            ' True while an OT user ID is set.
            Return New PluginOtherInfo With {
                .Information = IIf(OT_USER_ID > 0, True, False)
            }
        Catch ex As Exception
            LogData(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' The Try block is empty, so this always returns Nothing and leaves css unchanged.
    ''' </summary>
    Public Function GetNotificationCount(key As String, arg As String, ByRef css As String) As Object Implements IModule.GetNotificationCount
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Shared teardown for Disabled and SignOff: it empties the interval task queue, detaches the
    ''' events, and then closes the reminder popup and the workflow.
    ''' </summary>
    Private Sub ClearAll()
        Try
            ToDoIntervalTask.Dispose()
            'disable events
            RemoveHandlers()

            Actions.CloseReminderNotificationPopup()
            Actions.CloseWorkflow()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' RemoveHandler does nothing for a delegate that is not attached, so the first call also works
    ''' before any handler has been added.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            'prevents double entry
            RemoveHandlers()

            AddHandler TaskEventHandlers.BeforeTaskSendMessage, AddressOf Actions.OnBeforeSendMessage
            AddHandler TaskEventHandlers.UpdateOTOMUsers, AddressOf SyncServer.UpdateOTOMUsers
            AddHandler TaskEventHandlers.TaskNotification, AddressOf Actions.ProcessTaskNotification
            AddHandler TaskEventHandlers.OTLoginResponse, AddressOf Actions.ProcessLoginResponse
            AddHandler TaskEventHandlers.DeletedTasks, AddressOf Actions.CloseDiscussionChat
            AddHandler TaskEventHandlers.BeforeSyncTasks, AddressOf Actions.OnBeforeSyncTasks
            ' Both the end of a sync and the end of a delete refresh the task notification through
            ' the same handler.
            AddHandler TaskEventHandlers.AfterSyncTasks, AddressOf Actions.DisplayTaskNotification
            AddHandler TaskEventHandlers.AfterDeletedTasks, AddressOf Actions.DisplayTaskNotification

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Must mirror AddHandlers exactly; a handler attached there but missing here would stay
    ''' attached after ClearAll and be attached twice on the next AddHandlers.
    ''' </summary>
    Private Sub RemoveHandlers()
        Try
            RemoveHandler TaskEventHandlers.BeforeTaskSendMessage, AddressOf Actions.OnBeforeSendMessage
            RemoveHandler TaskEventHandlers.UpdateOTOMUsers, AddressOf SyncServer.UpdateOTOMUsers
            RemoveHandler TaskEventHandlers.TaskNotification, AddressOf Actions.ProcessTaskNotification
            RemoveHandler TaskEventHandlers.OTLoginResponse, AddressOf Actions.ProcessLoginResponse
            RemoveHandler TaskEventHandlers.DeletedTasks, AddressOf Actions.CloseDiscussionChat
            RemoveHandler TaskEventHandlers.BeforeSyncTasks, AddressOf Actions.OnBeforeSyncTasks
            RemoveHandler TaskEventHandlers.AfterSyncTasks, AddressOf Actions.DisplayTaskNotification
            RemoveHandler TaskEventHandlers.AfterDeletedTasks, AddressOf Actions.DisplayTaskNotification

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region


End Class
