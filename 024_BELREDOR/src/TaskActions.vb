Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.OMLS.DTO
Imports BELREDOR.ValvaTec.modCommon
Imports BELREDOR.Packet.protocol
Imports BELREDOR.ValvaTec
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.OMLS
Imports Newtonsoft.Json
Imports BELREDOR.CALTANIA
Imports BELREDOR.ValvaTec.WebAPI
Imports BELREDOR.ValvaTec.SiInfo
Imports BELREDOR.OMSockets
Imports BELREDOR.Plugin
Imports BELREDOR.PluginService
Imports BELREDOR.PluginService.JSONResponse
Imports BELREDOR.PluginService.JSONResponse.PluginAction
Imports Newtonsoft.Json.Linq

Partial Public Class TaskActions

    Public Shared Function Authorize(userid As Long, username As String, password As String) As String
        Return CalendarActions.Authorize(GetPluginID(), userid, username, password)
    End Function

    Private Shared Function IsOUMEvent(source As String) As Boolean
        Dim result As Boolean = True
        Select Case source
            Case TaskSource.OutputTime
                result = False
        End Select
        Return result
    End Function

    Public Shared Function AddTask(userid As Long, taskid As Long, taskname As String, _
            startdate As Date, enddate As Date, _
            Optional taskstatusid As Long = 0, Optional assigneeid As Long = 0, _
            Optional followers As String = "", Optional projectid As Long = 0, _
            Optional projectname As String = "", Optional percentagecomplete As Short = 0, _
            Optional taskpriority As Short = 0, _
            Optional description As String = "", Optional isclosed As Short = 0, _
            Optional source As String = "", Optional assigneename As String = "",
            Optional groupchatkey As String = "", Optional attachmentfiles As String = "",
            Optional repeat As String = "", Optional duration As Long = 0,
            Optional taskstatusname As String = "", Optional duplicategroupchatkey As String = "",
            Optional createdby As Long = 0, Optional notifyMsg As String = "",
            Optional isWorkflow As Boolean = False, Optional messageID As String = "") As String
        Dim pluginID As String = GetPluginID()
        Dim oldTInfo As BELREDOR.Plugin.TaskInfo = Nothing
        Dim isOUMSource As Boolean = IsOUMEvent(source)
        Dim isLeave = source.Equals(TaskSource.Leave)

        If taskid > 0 Then
            oldTInfo = CalendarActions.GetTaskDetails(pluginID, userid, taskid, source,
                                                      projectid, taskstatusid)
            Dim prevFiles As String() = {}
            If Not String.IsNullOrEmpty(oldTInfo.AttachmentFiles) Then
                prevFiles = oldTInfo.AttachmentFiles.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            End If
            Dim currFiles As String() = {}
            If Not String.IsNullOrEmpty(attachmentfiles) Then
                currFiles = attachmentfiles.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            End If
            oldTInfo.TempFile = String.Join(";", (From f In prevFiles Where Not currFiles.Contains(f)).ToArray())
            oldTInfo.AttachmentFiles = attachmentfiles
        End If

        Dim sResult = CalendarActions.AddTask(pluginID, userid, taskid, taskname,
            startdate, enddate, taskstatusid, assigneeid, followers, 0,
            projectid, projectname, percentagecomplete, taskpriority,
            description, isclosed, source, groupchatkey, attachmentfiles,
            repeat, duration, taskstatusname, createdby, notifyMsg, isWorkflow, messageID)
        Dim jResult = WebAPIHelper.DeserializeStringToObject(sResult)

        Dim deletedtaskusers As New List(Of Long)
        Dim deletedhidden As New List(Of Long)
        Dim deletedVisible As Long() = Nothing
        If taskid > 0 Then
            deletedtaskusers = CalendarActions.GetDeletedTaskUsers(pluginID, taskid,
                                                                   source, Now.Date)
            deletedVisible = deletedtaskusers.Distinct.ToArray
        End If
        deletedtaskusers.Add(userid)
        If assigneeid > 0 AndAlso userid <> assigneeid Then
            If isOUMSource Then
                deletedhidden.Add(assigneeid)
            End If
            deletedtaskusers.Add(assigneeid)
        End If
        If createdby > 0 AndAlso userid <> createdby Then
            If isOUMSource Then
                deletedhidden.Add(createdby)
            End If
            deletedtaskusers.Add(createdby)
        End If

        If isOUMSource Then
            deletedhidden.Add(assigneeid)
        Else
            Dim otMapUsers As List(Of Long) = CalendarActions.GetOTMapUsersAsArray(pluginID, userid,
                                                                                   CStr(assigneeid))
            If otMapUsers.Count > 0 Then
                If otMapUsers(0) = userid Then
                    deletedhidden.Remove(otMapUsers(0))
                Else
                    deletedhidden.AddRange(otMapUsers)
                End If
            End If
        End If

        If Not String.IsNullOrEmpty(followers) Then
            deletedhidden.AddRange(ConvertFollowersToUsers(pluginID, userid, followers))
            deletedhidden.Remove(userid)
            deletedtaskusers.AddRange(deletedhidden)
            deletedtaskusers = deletedtaskusers.Distinct.ToList
        End If
        followers = String.Join(",", deletedtaskusers)
        If Not String.IsNullOrEmpty(followers) Then
            SyncPlugin(userid, followers, source, projectname,
                       IIf(taskid = 0, "addtask", IIf(isLeave, "leave", "")))
        End If
        If Not isLeave Then
            SendNotificationMessageToGroupChat(oldTInfo, userid, assigneename, assigneeid)
        End If
        If taskid = 0 AndAlso assigneeid > 0 AndAlso Not assigneeid = userid Then
            SendPushNotification(userid, assigneeid, taskname)
        End If

        If oldTInfo Is Nothing Then
            oldTInfo = New BELREDOR.Plugin.TaskInfo()
            Long.TryParse(GetVal(jResult, "task_id"), taskid)
            oldTInfo.TaskID = taskid
        Else
            oldTInfo.OldAssigneeID = oldTInfo.AssigneeID
        End If
        oldTInfo.TaskName = taskname
        oldTInfo.StartDate = CStr(startdate)
        oldTInfo.FinishDate = CStr(enddate)
        oldTInfo.AssigneeID = assigneeid
        oldTInfo.AttachmentFiles = attachmentfiles
        oldTInfo.GroupChatKey = groupchatkey
        oldTInfo.DuplicateGroupChatKey = duplicategroupchatkey
        If Not isLeave Then
            Dim key = MakeGroupChatKey(oldTInfo.GroupChatKey)
            'Remove deleted users from Group chat.
            If oldTInfo IsNot Nothing AndAlso deletedVisible IsNot Nothing AndAlso deletedVisible.Count > 0 Then
                MUC.RemoveUserFromMUC(key, deletedVisible)
                deletedtaskusers = (From u In deletedtaskusers
                                    Where Not deletedVisible.Contains(u)).ToList
            End If
            If deletedtaskusers IsNot Nothing AndAlso deletedtaskusers.Count > 0 Then
                AddUsersToTaskGroupChat(userid, key, deletedtaskusers)
            End If
        ElseIf duration = 2 AndAlso percentagecomplete = 1 Then
            LeaveActions.CheckLeavesAvailable()
            LeaveActions.CheckAndSendLeavesToAll(userid, Nothing, "")
        End If
        CalendarFiles.DeleteAttchments(oldTInfo)
        If Not String.IsNullOrEmpty(duplicategroupchatkey) AndAlso Not String.IsNullOrEmpty(oldTInfo.AttachmentFiles) Then
            CalendarFiles.CopyDuplicateAttachments(oldTInfo)
        End If

        If source.Equals(TaskSource.Meeting) Then
            ToDoPlugin.ReStart(startdate)
        End If
        Return sResult
    End Function

    Private Shared Function MakeGroupChatKey(key As String) As String
        Return String.Format("{0}_{1}", gASKEY, key)
    End Function

    Public Shared Function DeleteTask(userid As String, taskids As String,
                                      source As String, projectid As Long,
                                      Optional groupchatKey As String = "") As String
        Dim pluginid As String = GetPluginID()
        Dim deletedTasks As List(Of String)
        Dim foUsers As List(Of Long) = Nothing
        Dim sResult As New WebApiResponse()
        Dim oldTInfo As BELREDOR.Plugin.TaskInfo = Nothing
        Dim taskname = String.Empty
        oldTInfo = CalendarActions.GetTaskDetails(pluginid, CLng(userid),
                                                  Val(taskids), source, projectid, 0)
        If oldTInfo IsNot Nothing AndAlso oldTInfo.TaskID > 0 Then
            projectid = oldTInfo.ProjectID
            source = oldTInfo.Source
            taskname = oldTInfo.TaskName
            If String.IsNullOrEmpty(groupchatKey) Then
                groupchatKey = MakeGroupChatKey(oldTInfo.GroupChatKey)
            End If
            oldTInfo.StatusSystemDefined = "C"
            CalendarFiles.DeleteAttchmentFolder(oldTInfo.GroupChatKey)
        Else
            sResult.message = taskids
        End If
        Dim isLeave = source.Equals(TaskSource.Leave)
        deletedTasks = CalendarActions.DeleteTask(pluginid, CLng(userid), taskids, source, projectid)
        If deletedTasks.Count > 0 Then
            foUsers = PluginAction.ConvertFollowersToUsers(pluginid, CLng(userid), deletedTasks.ToArray())
            SyncPlugin(CLng(userid), String.Join(";", foUsers), source, "",
                       IIf(isLeave, "leave", ""))
        End If
        If Not isLeave Then
            SendTaskDeleteNotification(CLng(userid), groupchatKey, foUsers, taskname)
        End If
        If isLeave AndAlso oldTInfo IsNot Nothing Then
            If Val(oldTInfo.Percentage) = 1 Then
                LeaveActions.CheckLeavesAvailable()
                LeaveActions.CheckAndSendLeavesToAll(oldTInfo.CreatedBy, Nothing, "")
            End If
        End If
        Return JsonConvert.SerializeObject(sResult)
    End Function

    ''' <summary>
    ''' Update task status(Open/Inprogress/Closed) via plugin
    ''' </summary>
    Public Shared Function UpdateTaskStatus(userid As Long, taskid As Long,
                                            source As String, taskstatusid As Long,
                                            isclosed As Short, Optional projectid As Long = 0,
                                            Optional c As XmppConnection = Nothing, Optional notes As String = "") As Boolean
        Dim pluginID As String = GetPluginID()
        Dim oldTInfo As BELREDOR.Plugin.TaskInfo = Nothing
        oldTInfo = CalendarActions.GetTaskDetails(pluginID, userid, taskid, source,
                                                  projectid, taskstatusid)
        If oldTInfo IsNot Nothing Then
            source = oldTInfo.Source
            projectid = oldTInfo.ProjectID
        End If

        Dim updatedusers = CalendarActions.UpdateTaskStatus(pluginID, userid, taskid, source, taskstatusid, isclosed, projectid, notes)
        If updatedusers.Count > 0 Then
            Dim sessionId = String.Empty
            If c IsNot Nothing Then
                sessionId = c.SessionId
            End If
            SyncPlugin(userid, String.Join(";", PluginAction.ConvertFollowersToUsers(pluginID, userid, updatedusers.ToArray())), source, "", "", sessionId)
        End If

        Select Case source
            Case "", TaskSource.OutputTime
                SendNotificationMessageToGroupChat(oldTInfo, userid)
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Update task sort order from plugin
    ''' </summary>
    Public Shared Function UpdateTaskSortOrder(userid As Long, taskid As Long,
            source As String, taskidsortorder As String, Optional projectid As Long = 0) As Boolean
        Dim pluginID As String = GetPluginID()
        Dim updatedusers = CalendarActions.UpdateTaskSortOrder(pluginID, userid, taskid,
                               projectid, taskidsortorder, source)

        If updatedusers.Count > 0 Then
            SyncPlugin(userid, String.Join(";", PluginAction.ConvertFollowersToUsers(pluginID, userid, updatedusers.ToArray())), source, "")
        End If
        Return True
    End Function

    Public Shared Sub Process(u As BELREDOR.OMUser.MUser, c As XmppConnection, m As Client.Message)
        Try
            Dim result = ToClassObject(Of Object)(m.Body)
            Dim dateArgs = ToClassObject(Of EventDateArgs)(m.Body)
            Dim tasktype = String.Empty
            Dim userid As Long
            Dim source = String.Empty
            Dim date_created = String.Empty
            Dim arg1 = String.Empty
            Dim arg2 = String.Empty
            Dim taskmode = String.Empty
            Dim taskkey = String.Empty
            Dim taskid As Long
            Dim taskname = String.Empty
            Dim startdate = String.Empty
            Dim finishdate = String.Empty
            Dim taskstatusid As Long
            Dim assigneeid As Long
            Dim followers = String.Empty
            Dim projectid As Long
            Dim projectname = String.Empty
            Dim percentagecomplete As Short
            Dim taskpriority As Short
            Dim description As String
            Dim isclosed As Short
            Dim assigneename = String.Empty
            Dim username = String.Empty
            Dim password = String.Empty
            Dim groupchatkey = String.Empty
            Dim attachmentFiles = String.Empty
            Dim repeat = String.Empty
            Dim duration As Long
            Dim duplicategroupchatkey As String

            tasktype = m.GetAttribute("tasktype")
            userid = GetVal(result, "userid", 0)
            source = GetVal(result, "source")
            date_created = ReplaceUniversalFormat(dateArgs.syncdate)
            If date_created Is Nothing Then date_created = String.Empty
            arg1 = GetVal(result, "arg1", String.Empty)
            arg2 = GetVal(result, "arg2", String.Empty)
            taskmode = GetVal(result, "TaskMode", String.Empty)
            taskkey = GetVal(result, "Taskkey", String.Empty)
            taskid = GetVal(result, "taskid", 0)
            taskname = GetVal(result, "taskname")
            startdate = ReplaceUniversalFormat(dateArgs.startdate)
            finishdate = ReplaceUniversalFormat(dateArgs.enddate)
            If startdate Is Nothing Then startdate = String.Empty
            If finishdate Is Nothing Then finishdate = String.Empty
            taskstatusid = GetVal(result, "taskstatusid", 0)
            assigneeid = GetVal(result, "assigneeid", 0)
            followers = GetVal(result, "followers")
            projectid = GetVal(result, "projectid", 0)
            projectname = GetVal(result, "projectname", String.Empty)
            percentagecomplete = GetVal(result, "percentagecomplete", 0)
            taskpriority = GetVal(result, "taskpriority", 0)
            description = GetVal(result, "description")
            isclosed = GetVal(result, "isclosed", 0)
            assigneename = GetVal(result, "assigneename", String.Empty)
            username = GetVal(result, "username", String.Empty)
            password = GetVal(result, "password", String.Empty)
            groupchatkey = GetVal(result, "groupchatkey", String.Empty)
            attachmentFiles = GetVal(result, "attachmentfiles", String.Empty)
            repeat = GetVal(result, "repeat", String.Empty)
            duration = GetVal(result, "duration", 0)
            duplicategroupchatkey = GetVal(result, "duplicategroupchatkey", String.Empty)
            Dim createdby As Long = GetVal(result, "createdby", 0)
            Dim notifyMsg As String = GetVal(result, "notifymsg", String.Empty)
            Dim notes As String = GetVal(result, "notes", String.Empty)

            Dim bRemote As Boolean
            If m.HasAttribute("remoteserver") Then
                userid = modCommon.UserID(m.From)
                bRemote = True
            End If
            Process(u, c, m, tasktype, userid, source, date_created, arg1, arg2,
                    taskid, taskname, startdate, finishdate, taskstatusid, assigneeid,
                    followers, projectid, projectname, percentagecomplete, taskpriority, description,
                    isclosed, assigneename, groupchatkey, attachmentFiles, username, password, repeat,
                    duration, duplicategroupchatkey, taskmode, taskkey, bRemote, createdby, notifyMsg, notes)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try

    End Sub

    Public Shared Function GetPluginID() As String
        Return GetPluginID("")
    End Function

    Public Shared Function GetPluginID(source As String) As String
        Dim pluginID = "BELREDOR.Task"
        Select Case source
            Case TaskSource.Meeting, TaskSource.Leave
                pluginID = "BELREDOR.Reminders"
        End Select
        Return modCommon.GetPluginID(pluginID)
    End Function

    Public Shared Function ConvertFollowersToUsers(pluginID As String, userid As Long, sFollowers As String) As List(Of Long)
        Dim followerArray = Split(sFollowers, ",")
        Return PluginAction.ConvertFollowersToUsers(pluginID, userid, followerArray)
    End Function

    Public Shared Sub SyncPlugin(fromID As Long, followers As String, source As String,
                                 Optional projectName As String = "",
                                 Optional taskType As String = "", Optional sessionId As String = "")
        Try
            Dim fromJID As Jid = CreateJID(String.Format("{0}@{1}", fromID, gASKEY))
            Dim toMessage As New BELREDOR.Packet.protocol.client.Message()
            toMessage.From = fromJID
            toMessage.Type = MessageType.headline
            toMessage.SetAttribute("pluginid", GetPluginID(source))
            toMessage.SetAttribute("mt", PacketMessageType.syncdata)
            toMessage.SetAttribute("cmd", PacketCommand.SynchronizeTask)
            toMessage.SetAttribute("dest", followers.Replace(",", ";"))
            toMessage.SetAttribute("source", source)
            If Not String.IsNullOrEmpty(projectName) Then toMessage.SetAttribute("projectname", projectName)
            If Not String.IsNullOrEmpty(taskType) Then toMessage.SetAttribute("tasktype", taskType)
            If Not String.IsNullOrEmpty(sessionId) Then toMessage.SetAttribute("esid", sessionId)
            MessageHandler.ProcessElement(Nothing, Nothing, toMessage)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("*** Error in LogNotes: ", ex)
        End Try
    End Sub

    Public Shared Sub SendNotificationMessageToGroupChat(tInfo As BELREDOR.Plugin.TaskInfo, userID As Long,
                                                         Optional assigneeName As String = "",
                                                         Optional assigneeID As Integer = 0)
        Try
            If tInfo Is Nothing OrElse tInfo.TaskID = 0 Then
                Exit Sub
            End If
            Dim oldValue = String.Empty
            Dim newValue = String.Empty
            oldValue = tInfo.OldStatusName
            newValue = tInfo.NewStatusName
            Dim isDiffStatus = Not tInfo.OldStatusName.Equals(tInfo.NewStatusName)
            Dim isDiffAssignee As Boolean = False
            If assigneeID > 0 AndAlso assigneeID <> tInfo.AssigneeID Then
                isDiffAssignee = True
            End If
            If String.IsNullOrEmpty(oldValue) Then
                oldValue = "Open"
            End If
            If Not isDiffStatus AndAlso Not isDiffAssignee Then
                Exit Sub
            End If
            Dim notice = String.Empty
            If isDiffStatus Then
                notice = String.Format("{0} ➔ {1}", oldValue, newValue)
            ElseIf isDiffAssignee Then
                Dim currentUser As MultiUser = LSUserCollection.GetUserByID(userID)
                If currentUser IsNot Nothing AndAlso Not String.IsNullOrEmpty(assigneeName) Then
                    Select Case tInfo.Source
                        Case TaskSource.Meeting
                            notice = String.Format("{0} has changed organizer of this meeting as {1}", currentUser.Display_Name, IIf(assigneeID = userID, "himself", assigneeName))
                        Case Else
                            notice = String.Format("{0} has assigned this task to {1}", currentUser.Display_Name, IIf(assigneeID = userID, "himself", assigneeName))
                    End Select
                End If
            End If
            If Not String.IsNullOrEmpty(notice) Then
                SendNotificationMessage(userID, tInfo.GroupChatKey, notice)
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub SendNotificationMessage(fromID As Long, toKey As String, body As String, _
                                              Optional isDelaySend As Boolean = False)
        Try
            Dim fromUser As MultiUser = LSUserCollection.GetUserByID(fromID)
            If fromUser Is Nothing Then
                Exit Sub
            End If
            Dim mes As New BELREDOR.Packet.protocol.client.Message()
            Dim fromJid As String = String.Format("{0}@{1}", fromID, gASKEY)
            mes.Id = LSActions.GetUniqueAlphaNumericID(True)
            mes.Type = MessageType.groupchat
            mes.From = CreateJID(fromJid)
            mes.To = CreateJID(String.Format("{0}_{1}/{2}", gASKEY, toKey, fromUser.Display_Name))
            mes.Body = body
            mes.SetAttribute(WebAPIConstant.NOTIFY, 1)
            mes.SetAttribute(WebAPIConstant.ALERT, 0)
            mes.SetAttribute("rightnotify", 1)
            mes.SetAttribute("task", 1)
            If Not isDelaySend Then
                MessageHandler.ProcessElement(fromUser, Nothing, mes)
            Else
                ToDoTask.Add("TASKNOTIFICATION", mes, Nothing, Nothing)
                ToDoIntervalTask.Add("TASKNOTIFICATION", AddressOf ToDoTask.DoTask, 5)
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub SendPushNotification(userID As Long, assigneeID As Long, taskName As String)
        Try
            If assigneeID = 0 Then Exit Sub
            Dim fromUser As MultiUser = LSUserCollection.GetUserByID(userID)
            Dim toUser As MultiUser = LSUserCollection.GetUserByID(assigneeID)
            If fromUser Is Nothing OrElse toUser Is Nothing Then Exit Sub
            If toUser.GetConnectionCount Then Exit Sub
            Dim mes As New BELREDOR.Packet.protocol.client.Message()
            Dim fromJid As String = String.Format("{0}@{1}", userID, gASKEY)
            mes.From = CreateJID(fromJid)
            mes.Type = MessageType.headline
            mes.SetAttribute("cmd", PacketCommand.GenericPushNotification)
            mes.Body = String.Format("New Task: {0}{1} Created By: {2}", taskName, vbCrLf, fromUser.Display_Name)
            toUser.Send(mes)

        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub AddReminderToAssignee(tInfo As BELREDOR.Plugin.TaskInfo)
        Try
            If tInfo Is Nothing OrElse tInfo.AssigneeID = 0 OrElse tInfo.TaskID = 0 Then
                Exit Sub
            End If
            Dim modules As New List(Of Notes)
            Dim note As Notes
            Dim datetimeStart As Date
            Dim tmpDate As Date
            Dim oldAssignee As Long
            Dim removedTypes As New List(Of String)
            If tInfo.OldAssigneeID > 0 AndAlso tInfo.AssigneeID <> tInfo.OldAssigneeID Then
                gLS.DeleteNoteByModule(tInfo.OldAssigneeID, tInfo.TaskID)
                oldAssignee = tInfo.OldAssigneeID
            End If

            Dim messageID = String.Empty
            note = gLS.GetNoteByModule(tInfo.AssigneeID, "TS", tInfo.TaskID)
            If note IsNot Nothing Then
                messageID = note.MessageID
            End If
            ConvertDateTimeStringAndAssign(tInfo.StartDate, datetimeStart)
            tmpDate = datetimeStart.ToLocalTime()
            ' --------------------------------------------------------
            'Create start task event if the task is not closed
            'It should not be passed date
            'It should be hour and day, not date only
            If Not tInfo.StatusSystemDefined = "C" AndAlso datetimeStart.Year > 1900 AndAlso
                    (tmpDate.Hour > 0 OrElse tmpDate.Minute > 0) Then
                If datetimeStart > Now.ToUniversalTime() AndAlso
                        Not (note IsNot Nothing AndAlso datetimeStart = note.CreatedDate AndAlso
                             tInfo.TaskName = note.Title AndAlso Not note.IsDeleted) Then
                    modules.Add(CreateReminderAsNote(tInfo, datetimeStart, "TS", messageID))
                End If
            Else
                removedTypes.Add("TS")
            End If
            ' --------------------------------------------------------
            messageID = String.Empty
            note = gLS.GetNoteByModule(tInfo.AssigneeID, "TD", tInfo.TaskID)
            If note IsNot Nothing Then
                messageID = note.MessageID
            End If
            ConvertDateTimeStringAndAssign(tInfo.FinishDate, datetimeStart)
            tmpDate = datetimeStart.ToLocalTime()
            'Create "end task event if the task is not closed
            'It should not be passed date
            'It should be hour and day, not date only
            If Not tInfo.StatusSystemDefined = "C" AndAlso datetimeStart.Year > 1900 AndAlso
                    (tmpDate.Hour > 0 OrElse tmpDate.Minute > 0) Then
                If datetimeStart > Now.ToUniversalTime() AndAlso
                        Not (note IsNot Nothing AndAlso datetimeStart = note.CreatedDate AndAlso
                             tInfo.TaskName = note.Title AndAlso Not note.IsDeleted) Then
                    modules.Add(CreateReminderAsNote(tInfo, datetimeStart, "TD", messageID))
                End If
            Else
                removedTypes.Add("TD")
            End If
            Dim assigneeUser As MultiUser = LSUserCollection.GetUserByID(tInfo.AssigneeID)
            Select Case removedTypes.Count
                Case 1
                    If gLS.DeleteNoteByModule(tInfo.AssigneeID, tInfo.TaskID, removedTypes(0)) AndAlso
                            assigneeUser IsNot Nothing AndAlso modules.Count = 0 Then
                        NotesHelper.NotesSyncToCurrentUser(assigneeUser)
                    End If
                Case 2
                    If gLS.DeleteNoteByModule(tInfo.AssigneeID, tInfo.TaskID) AndAlso
                        assigneeUser IsNot Nothing Then
                        NotesHelper.NotesSyncToCurrentUser(assigneeUser)
                    End If
            End Select
            If modules.Count = 0 Then
                Exit Sub
            End If
            CreateReminder(tInfo.AssigneeID, assigneeUser, modules, oldAssignee)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Function CreateReminder(userID As Long, user As MultiUser,
                                          notesList As List(Of Notes),
                                          Optional oldAssignee As Long = 0)
        Dim syncNotes As New SynchronizeNotes()
        syncNotes.revision = gLS.GetMaxRevision(userID)
        syncNotes.userid = userID
        syncNotes.notes = notesList
        Dim sResult As String = JsonConvert.SerializeObject(syncNotes)
        Dim fromJID As Jid = CreateJID(String.Format("{0}@{1}", userID, gASKEY))
        Dim toMessage As New BELREDOR.Packet.protocol.client.Message()
        toMessage.Type = MessageType.headline
        toMessage.Id = LSActions.GetUniqueAlphaNumericID(True)
        toMessage.SetAttribute("mt", PacketMessageType.notes)
        toMessage.SetAttribute("cmd", PacketCommand.FetchNotesStep)
        toMessage.SetAttribute("pluginid", GetPluginID())
        toMessage.SetAttribute("step", 1)
        If oldAssignee > 0 Then
            toMessage.SetAttribute("oldassignee", oldAssignee)
        End If
        toMessage.From = fromJID
        toMessage.Body = sResult
        NotesActions.ProcessNotesSteps(user, Nothing, toMessage)
    End Function

    Private Shared Function CreateReminderAsNote(tInfo As BELREDOR.Plugin.TaskInfo, dt As Date, moduleType As String, Optional messageID As String = "") As Notes
        Try
            tInfo.TaskName = tInfo.TaskName.Replace("&amp;", "&")
            If String.IsNullOrEmpty(messageID) Then
                messageID = GetReminderKey(moduleType, tInfo.TaskID)
            End If
            Return New Notes() With {
                .CreatedDate = dt,
                .Title = tInfo.TaskName,
                .MessageID = messageID,
                .Type = "R",
                .Revision = -1,
                .UserID = tInfo.AssigneeID,
                .ModuleType = moduleType,
                .ModuleID = tInfo.TaskID
            }
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Function

    Private Shared Function GetReminderKey(moduleType As String, moduleID As Long) As String
        Return String.Format("{0}{1}", moduleType, moduleID)
    End Function

    Public Shared Sub SendTaskDeleteNotification(userID As Long, groupChatKey As String,
                                                 followers As List(Of Long), taskName As String)
        Try
            If String.IsNullOrEmpty(groupChatKey) Then
                Exit Sub
            End If
            Dim noticeText As String
            If Not MUCCollection.CheckGroupChatExists(groupChatKey) Then
                If followers Is Nothing OrElse followers.Count = 0 Then
                    Exit Sub
                End If
                Dim arrUserJid() As String = (From u In followers
                                    Select s = u.ToString()).ToArray()
                Dim arrUserInfo() As String = (From u In gLS.GetUserList(arrUserJid)
                                    Select u.DisplayName & "||" & u.UserID & "@" & gASKEY).ToArray()
                Dim splitResourceFrom As String = String.Empty
                Dim ownerUser As MultiUser = Nothing
                If userID > 0 Then
                    ownerUser = LSUserCollection.GetUserByID(userID)
                End If
                If ownerUser IsNot Nothing Then
                    splitResourceFrom = ownerUser.Display_Name
                End If
                Dim toJID As Jid = CreateJID(groupChatKey, splitResourceFrom)
                If ownerUser IsNot Nothing Then
                    Dim ownerPresence As New Presence()
                    ownerPresence.To = toJID
                    ownerPresence.AddChild(New Element("x") With {.[Namespace] = "http://jabber.org/protocol/muc"})
                    MUC.CreateRoomOnly(ownerUser, ownerPresence)
                    Dim toMessage As New BELREDOR.Packet.protocol.client.Message()
                    toMessage.Type = MessageType.headline
                    toMessage.To = toJID
                    toMessage.SetAttribute("mt", PacketMessageType.messageroom)
                    toMessage.SetAttribute("cmd", PacketCommand.CreateChatRoom)
                    toMessage.SetAttribute("chatheader", taskName)
                    toMessage.Body = String.Join(";", arrUserInfo)
                    'Invited users by host.
                    MUC.InviteUsersToMUC(ownerUser, Nothing, toMessage)
                End If
            End If
            groupChatKey = groupChatKey.Replace(String.Format("{0}_", gASKEY), "")
            noticeText = "Task Deleted"
            If groupChatKey.StartsWith("MT") Then
                noticeText = "Meeting Deleted"
            End If
            SendNotificationMessage(userID, groupChatKey, noticeText, True)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub AddUsersToTaskGroupChat(userID As Long, groupChatKey As String,
                                              followers As List(Of Long))
        Try
            If String.IsNullOrEmpty(groupChatKey) Then
                Exit Sub
            End If
            Dim gc As MUCGroupChat = MUCCollection.GetGroupChat(groupChatKey)
            If gc Is Nothing OrElse followers Is Nothing OrElse followers.Count = 0 Then Exit Sub
            Dim existUsers As List(Of Long) = (From u In gc.UserList
                             Select CLng(u.UserJid.User)).ToList()
            Dim excludedUsers As List(Of Long) = (From f In followers Where Not existUsers.Contains(f)).ToList()
            If excludedUsers Is Nothing OrElse excludedUsers.Count = 0 Then Exit Sub
            Dim arrUsers() As String = (From u In gLS.GetUserList((From u In excludedUsers Select s = u.ToString).ToArray())
                             Select u.DisplayName & "||" & u.UserID & "@" & gASKEY).ToArray
            Dim hostUser As MultiUser = LSUserCollection.GetUserByID(userID)
            Dim toJid As Jid = CreateJID(groupChatKey, hostUser.Display_Name)
            Dim toMessage As New BELREDOR.Packet.protocol.client.Message()
            toMessage.Type = MessageType.headline
            toMessage.To = toJid
            toMessage.SetAttribute("mt", PacketMessageType.messageroom)
            toMessage.SetAttribute("cmd", PacketCommand.CreateChatRoom)
            toMessage.Body = String.Join(";", arrUsers)
            'Invited users by host.
            MUC.InviteUsersToMUC(hostUser, Nothing, toMessage)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Function GetVal(s As Object, k As String) As Object
        Return GetVal(s, k, "")
    End Function

    Public Shared Function GetVal(s As Object, k As String, d As Object) As Object
        Try
            If s Is Nothing OrElse s(k) Is Nothing Then
                Return d
            End If
            Dim token As JToken = s(k)
            If token.Type = JTokenType.None OrElse token.Type = JTokenType.Null Then
                Return d
            End If
            Return s(k)
        Catch ex As Exception
            Return d
        End Try
    End Function

    Public Shared Function GetVals(s As Object, k As String) As Object
        If s Is Nothing OrElse s(k) Is Nothing Then
            Return Nothing
        End If
        Return s(k)
    End Function

    Private Shared Sub SendSyncPlugin(eventIDs As Long(), source As String)
        Try
            Dim pluginID = GetPluginID(source)
            Dim foUsers As List(Of String)
            foUsers = gICalendar.GetTaskAssigneeAndFollowers(0, String.Join(",", eventIDs), source, 0)
            If foUsers.Count > 0 Then
                SyncPlugin(0, String.Join(";", PluginAction.ConvertFollowersToUsers(pluginID, 0, foUsers.ToArray())), source)
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Function CheckEventValidity(userID As Long, eventType As Short, startDate As Date,
                                              finishDate As Date, title As String,
                                              description As String, isRepeat As String,
                                              assigneeID As String, users As String,
                                              duration As String, ByRef errorMessage As String,
                                              isOriginatedLeave As Boolean) As Boolean
        Dim isLeaveEvent As Boolean
        Dim result As Boolean = True
        Dim originStartDate As Date = startDate
        Dim originFinishDate As Date = finishDate
        Dim durationType As Short
        Short.TryParse(duration, durationType)
        'Remove time from start and finish date when erase in calendar by picking.
        If eventType = 10 Then
            startDate = startDate.Date
            finishDate = finishDate.Date
            isLeaveEvent = True
        End If
        If Not isLeaveEvent AndAlso startDate.Year > 1900 AndAlso
                (startDate.Date < Now.Date OrElse
                ((startDate.Hour > 0 OrElse startDate.Minute > 0) AndAlso startDate < Now)) Then
            If isRepeat.Equals("0") Then
                errorMessage = "You can't add a event to the past"
                Return False
            End If
        End If
        Select Case eventType
            Case 9, 8
            Case Else
                If startDate.Year <= 1900 AndAlso finishDate.Year <= 1900 Then
                    If eventType = 10 AndAlso durationType = 1 Then
                        errorMessage = "Please fill date of the event!"
                    Else
                        errorMessage = "Please fill start date of the event!"
                    End If
                    Return False
                End If
        End Select

        If title Is Nothing Then
            title = String.Empty
        End If
        If description Is Nothing Then
            description = String.Empty
        End If
        title = title.Trim()
        description = description.Trim()
        Select Case eventType
            Case 0, 1, 7
                If title.Trim().Length = 0 Then
                    errorMessage = "Please fill title of the event!"
                    result = False
                End If
            Case 9, 8
                If title.Trim().Length = 0 Then
                    errorMessage = "Please fill task name of the event!"
                    result = False
                End If
            Case 10
                If durationType = 1 Then
                    If originStartDate.Hour = 0 AndAlso originStartDate.Minute = 0 Then
                        errorMessage = "Please fill start time of the event!"
                        result = False
                    ElseIf originFinishDate.Hour = 0 AndAlso originFinishDate.Minute = 0 Then
                        errorMessage = "Please fill end time of the event!"
                        result = False
                    End If
                End If
                If result AndAlso (New OutputCalendar.OTProjectTask).CheckAlreadyLeaveExists(userID, originStartDate, originFinishDate, durationType) Then
                    errorMessage = "Leave/Time Off already exists!"
                    result = False
                End If
            Case 2
                If description.Trim().Length = 0 Then
                    errorMessage = "Please select any one application!"
                    result = False
                ElseIf Not IO.File.Exists(description) Then
                    errorMessage = "File doesn't exist"
                    result = False
                End If
            Case 3
                If description.Trim().Length = 0 Then
                    errorMessage = "Please specify any website address!"
                    result = False
                End If
        End Select
        Return result
    End Function

    Public Shared Sub RequestDownloadEventsAsFile(cUser As BELREDOR.OMUser.User, m As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim from = m.From.User, sFilePath = String.Empty
            Dim userID As Long 'Request calendar id when sharing calendar
            Dim sID = m.GetAttribute("sid")
            If m.HasAttribute("cid") Then
                Long.TryParse(m.GetAttribute("cid"), userID)
            End If

            If String.IsNullOrEmpty(sID) Then sID = from
            sFilePath = MakeAsFile(from)
            If Not String.IsNullOrEmpty(sFilePath) Then
                m.Body = IO.Path.GetFileName(sFilePath)
            End If

            m.Swap() : m.Body = String.Empty : cUser.Send(m)
            If Not IO.File.Exists(sFilePath) Then Exit Sub

            Using fs As IO.FileStream = IO.File.OpenRead(sFilePath)
                SSActions.SendSiIq(cUser, New OfflineFileSIInfo() With {.FromJid = m.To, .ToJid = m.To,
                                                                              .SilentMode = True,
                                                                              .Filename = IO.Path.GetFileName(sFilePath),
                                                                              .FullPath = sFilePath,
                                                                              .OfflineEvent = False,
                                                                              .FileLength = fs.Length, .IsDownloadEventsAsFile = True, .CustomFolder = "Temp\Received Files", .SessionID = sID, .PluginID = m.GetAttribute("pluginid")})
            End Using
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Function MakeAsFile(userID As Long) As String
        Dim errorValue As String = String.Empty
        Try
            Dim arrChatRooms() As String = (From room In gLS.GetChatRoomsByUserID(userID) Select room.RoomKey).ToArray()
            Dim groupname As String = gLS.GetGroupNameByUserID(userID)
            If arrChatRooms Is Nothing Then
                arrChatRooms = {}
            End If
            If groupname Is Nothing Then
                groupname = String.Empty
            End If
            Dim allTasksInfo As String = CalendarActions.GetFullProjectsTasks(userID, arrChatRooms, groupname)
            Dim fileName As String = String.Format("Events_{0}{1}.txt", userID, Now.ToString("HHmmss"))
            Dim sFilePath As String = IO.Path.Combine(gTEMPPATH, fileName)
            IO.File.WriteAllText(sFilePath, allTasksInfo, System.Text.Encoding.UTF8)
            Return sFilePath
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
        Return errorValue
    End Function


    Public Shared Sub ProcessRepeatTasks()
        Try
            Dim taskList As List(Of OutputCalendar.OTProjectTaskArgs) = CalendarActions.GetRepeatTaskList()
            If taskList Is Nothing OrElse taskList.Count = 0 Then
                Exit Sub
            End If
            Dim updateList As New List(Of OutputCalendar.OTProjectTaskArgs)
            Dim currentDate As Date = (New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)).ToUniversalTime.Date
            Dim startDate As Date
            Dim finishDate As Date
            Dim originStartDate As Date
            Dim originFinishDate As Date
            Dim repeatOption As Short
            Dim finalStartDate As Date
            Dim finalFinishDate As Date
            Dim openStatusID As Long = (New OutputCalendar.OTTaskStatus).GetTaskStatusID("O", "")
            Dim optaskold As New OutputCalendar.OTProjectTask
            For Each repeatTask In taskList
                If String.IsNullOrEmpty(repeatTask.Repeat) Then
                    Continue For
                End If
                startDate = repeatTask.StartDate
                finishDate = repeatTask.FinishDate
                originStartDate = startDate
                originFinishDate = finishDate
                If startDate.Year <= 1900 Then
                    startDate = finishDate
                End If
                If finishDate.Year <= 1900 Then
                    finishDate = startDate
                End If
                If startDate.Year <= 1900 AndAlso finishDate.Year <= 1900 Then
                    Continue For
                End If
                Short.TryParse(repeatTask.Repeat, repeatOption)
                finalStartDate = New Date(599266080000000000)
                finalFinishDate = New Date(599266080000000000)
                GetConvertedDates(repeatOption, currentDate, startDate, finishDate,
                                  finalStartDate, finalFinishDate, True)
                If finalStartDate.Date >= currentDate AndAlso
                    finishDate.Date < currentDate Then
                    repeatTask.StartDate = finalStartDate
                    repeatTask.FinishDate = finalFinishDate
                    If originStartDate.Year <= 1900 Then
                        repeatTask.StartDate = New Date(599266080000000000)
                    End If
                    If originFinishDate.Year <= 1900 Then
                        repeatTask.FinishDate = New Date(599266080000000000)
                    End If
                    repeatTask.IsClosed = False
                    repeatTask.TaskStatusID = openStatusID
                    updateList.Add(repeatTask)
                End If
            Next
            If updateList.Count > 0 Then
                optaskold.UpdateRepeatTasks(updateList)
                SendSyncPlugin((From t In updateList Select t.TaskID).ToArray(), "")
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub GetConvertedDates(repeatOption As Short, currentDate As Date, startDate As Date, endDate As Date,
                                        ByRef finalStartDate As Date, ByRef finalEndDate As Date,
                                        Optional wantTime As Boolean = False)
        Try
            Dim startYear As Short = startDate.Year, endYear As Short = endDate.Year, currentYear As Short = currentDate.Year,
                originStartDay As Short, originEndDay As Short, currentDay As Short,
                dayDiff As Short, dateMonthDiff As Short
            If startYear <= 1900 Then startDate = endDate
            If endYear <= 1900 Then endDate = startDate
            Select Case repeatOption
                Case 0
                    If startYear > 1900 Then
                        finalStartDate = currentDate
                    End If
                    If endYear > 1900 Then
                        finalEndDate = currentDate
                    End If
                Case 1
                    originStartDay = startDate.DayOfWeek
                    originEndDay = endDate.DayOfWeek
                    currentDay = currentDate.DayOfWeek
                    If startYear > 1900 AndAlso endYear > 1900 Then
                        dayDiff = DateDiff(DateInterval.Day, startDate.Date, endDate.Date,
                                            FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    End If
                    finalStartDate = startDate.AddDays(7)
                    finalEndDate = endDate.AddDays(7)
                    If finalStartDate < currentDate Then
                        If originStartDay >= currentDay Then
                            finalEndDate = DateAdd(DateInterval.Day, originEndDay - currentDay, currentDate.Date)
                            finalStartDate = DateAdd(DateInterval.Day, dayDiff * -1, finalEndDate)
                        Else
                            finalStartDate = DateAdd(DateInterval.Day, originStartDay - currentDay, currentDate.Date)
                            finalStartDate = DateAdd(DateInterval.Day, 7, finalStartDate)
                            finalEndDate = DateAdd(DateInterval.Day, dayDiff, finalStartDate)
                        End If
                    End If
                    If finalStartDate < currentDate Then
                        finalStartDate = finalStartDate.AddDays(7)
                        finalEndDate = finalEndDate.AddDays(7)
                    End If
                Case 2
                    If startYear > 1900 AndAlso endYear > 1900 Then
                        dateMonthDiff = DateDiff(DateInterval.Day, startDate.Date, endDate.Date,
                                                 FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    End If
                    finalStartDate = startDate.AddMonths(1)
                    If finalStartDate < currentDate Then
                        finalStartDate = New Date(currentYear, currentDate.Month,
                                                  CheckAndConvertToLastMonthDay(startDate, currentYear, currentDate.Month),
                                                  startDate.Hour, startDate.Minute, 0)
                    End If
                    If finalStartDate < currentDate Then
                        finalStartDate = finalStartDate.AddMonths(1)
                    End If
                    If IsLastInMonth(startDate) AndAlso Not IsLastInMonth(finalStartDate) Then
                        finalStartDate = New Date(finalStartDate.Year, finalStartDate.Month,
                                                  CheckAndConvertToLastMonthDay(startDate,
                                                                                finalStartDate.Year,
                                                                                finalStartDate.Month),
                                                  startDate.Hour, startDate.Minute, 0)
                    End If
                    finalEndDate = DateAdd(DateInterval.Day, dateMonthDiff, finalStartDate)
                Case 3
                    finalStartDate = startDate.AddYears(1)
                    finalEndDate = endDate.AddYears(1)
                    If finalStartDate < currentDate Then
                        finalStartDate = New Date(currentYear, startDate.Month,
                                                  CheckAndConvertToLastMonthDay(startDate, currentYear),
                                                  startDate.Hour, startDate.Minute, 0)
                        finalEndDate = New Date(currentYear, endDate.Month,
                                                  CheckAndConvertToLastMonthDay(endDate, currentYear),
                                                  endDate.Hour, endDate.Minute, 0)
                        If Not startYear = endYear Then
                            finalEndDate = finalEndDate.AddYears(1)
                        End If
                    End If
                    If finalStartDate < currentDate Then
                        finalStartDate = finalStartDate.AddYears(1)
                        finalEndDate = finalEndDate.AddYears(1)
                        If Not startYear = endYear Then
                            finalEndDate = finalEndDate.AddYears(1)
                        End If
                    End If
                Case 4
                    currentDate = LeaveActions.GetNextWorkingDay(currentDate)
                    If startYear > 1900 Then
                        finalStartDate = currentDate
                    End If
                    If endYear > 1900 Then
                        finalEndDate = currentDate
                    End If
            End Select
            If wantTime Then
                finalStartDate = New Date(finalStartDate.Year, finalStartDate.Month, finalStartDate.Day,
                                          startDate.Hour, startDate.Minute, 0)
                finalEndDate = New Date(finalEndDate.Year, finalEndDate.Month, finalEndDate.Day,
                                          endDate.Hour, endDate.Minute, 0)
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Private Shared Function CheckAndConvertToLastMonthDate(sourceDate As Date, finalDate As Date) As Date
        Try
            If sourceDate.Day = Date.DaysInMonth(sourceDate.Year, sourceDate.Month) Then
                finalDate = New Date(finalDate.Year, finalDate.Month, Date.DaysInMonth(finalDate.Year, finalDate.Month),
                                     sourceDate.Hour, sourceDate.Minute, 0)
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
        Return finalDate
    End Function

    Public Shared Function CheckAndConvertToLastMonthDay(sourceDate As Date, finalYear As Integer) As Integer
        Try
            Return CheckAndConvertToLastMonthDay(sourceDate, finalYear, sourceDate.Month)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
        Return sourceDate.Day
    End Function

    Public Shared Function CheckAndConvertToLastMonthDay(sourceDate As Date, finalYear As Integer, finalMonth As Integer) As Integer
        Try
            If IsLastInMonth(sourceDate) Then
                Return Date.DaysInMonth(finalYear, finalMonth)
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
        Return sourceDate.Day
    End Function

    Private Shared Function IsLastInMonth(sourceDate As Date) As Boolean
        Try
            Return sourceDate.Day = Date.DaysInMonth(sourceDate.Year, sourceDate.Month)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Function

    Public Class TaskTypes
        Public Const MyTask As String = "M"
        Public Const AllTask As String = "A"
    End Class

    Public Class TaskSource
        Public Const OutputTime As String = "ot"
        Public Const Meeting As String = "mt"
        Public Const Leave As String = "le"
        Public Const Holiday As String = "hl"
        Public Const Task As String = ""
    End Class

End Class
