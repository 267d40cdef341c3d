' Implements the ITask contract by turning plugin calls into calls on the OutputCalendar project,
' task, task-user, status, settings and leave-approver objects, and it returns its results as JSON
' strings. AddTask runs its steps in order: it ensures the project exists when a name is given,
' saves the task, and then saves the follower rows. The follower step uses the task ID returned by
' the save. The read methods build response objects, either projects with task statuses or
' calendar tasks with counts, approvers, leave types, non-working days and holidays, and serialize
' them through WebAPIHelper. Reminder notes are converted into the same calendar-task shape so
' they can sit in one list with stored tasks.
Imports OutputCalendar
Imports BELREDOR.Plugin
Imports System.Collections.Generic
Imports System.Web.Http
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Net.Http.Formatting
Imports System.Web

Partial Public Class BuiltInTask
    Implements ITask

    Public Function Authorize(userID As Long, username As String, password As String) As String Implements ITask.Authorize

    End Function

    Public Function AddTask(userid As Long, taskid As Long,
                            taskname As String, startdate As Date, enddate As Date,
                            taskstatusid As Long, assigneeid As Long,
                            followers As String, estimatedhours As Decimal,
                            projectid As Long, projectname As String, percentage As Short,
                            priority As Short, description As String, isclosed As Short,
                            source As String, Optional groupchatkey As String = "",
                            Optional followingUsers As List(Of Long) = Nothing,
                            Optional oldFollowingUsers As List(Of Long) = Nothing,
                            Optional attachmentfiles As String = "", Optional repeat As String = "",
                            Optional duration As Long = 0, Optional taskstatusname As String = "",
                            Optional createdby As Long = 0, Optional notifyMessage As String = "",
                            Optional isWorkflow As Boolean = False, Optional messageID As String = "") As String Implements ITask.AddTask

        ' A non-empty project name makes AddProject run first, and its return value replaces
        ' projectid so the task is saved under that project. With an empty name, the caller's
        ' projectid is used unchanged.
        If projectname <> "" Then
            Dim c As New OutputCalendar.OTProject
            Dim cArgs As New OTProjectArgs
            cArgs.ProjectID = projectid
            cArgs.ProjectName = projectname
            cArgs.Source = source
            projectid = c.AddProject(cArgs)
        End If

        Dim originatedBy As Long

        ' When a creator is supplied, it is kept and the acting user is recorded as originator.
        ' Otherwise the acting user becomes the creator and originatedBy stays 0. Example: userid
        ' 5 with createdby 9 gives CreatedBy 9 and OriginatedBy 5, while userid 5 with createdby 0
        ' gives CreatedBy 5 and OriginatedBy 0.
        If createdby > 0 Then
            originatedBy = userid
        Else
            createdby = userid
        End If

        Dim t As New OutputCalendar.OTProjectTask
        Dim targs As New OTProjectTaskArgs
        targs.TaskID = taskid
        targs.ProjectID = projectid
        targs.CreatedBy = createdby
        targs.CreatedDate = Now()
        targs.TaskName = taskname
        targs.StartDate = startdate
        targs.FinishDate = enddate
        targs.TaskStatusID = taskstatusid
        targs.AssigneeID = assigneeid
        targs.EstimatedHours = estimatedhours
        targs.ChatRoomKey = String.Empty
        targs.PercentageComplete = percentage
        ' For the Leave source, the percentage is also stored as the TaskStatus text, so 50
        ' becomes "50".
        If source = TaskSource.Leave Then targs.TaskStatus = CStr(percentage)
        targs.TaskPriority = priority
        targs.Description = description
        ' The Short flag is widened to Integer before DbCommon.CBoolean turns it into IsClosed.
        targs.IsClosed = DbCommon.CBoolean(CInt(isclosed))
        targs.ModifiedBy = userid
        targs.Source = source
        targs.GroupChatKey = groupchatkey
        targs.AttachmentFiles = attachmentfiles
        targs.Repeat = repeat
        targs.Duration = duration
        targs.StatusName = taskstatusname
        targs.OriginatedBy = originatedBy
        targs.NotifyMessage = notifyMessage
        targs.IsWorkflow = isWorkflow
        targs.MessageID = messageID

        ' lst stays Nothing for a null or empty followers string. The parsing loop is then
        ' skipped, but AddProjectTaskUser is still called with an empty list.
        Dim lst() As String = Nothing
        If Not String.IsNullOrEmpty(followers) Then
            lst = Split(followers, ",")
        End If

        ' taskid is overwritten with the ID returned by the save, and both the follower rows and
        ' the JSON reply use this returned value.
        taskid = t.AddProjectTask(targs)

        Dim pt As New OutputCalendar.OTProjectTaskUsers
        Dim taskargss = New List(Of OutputCalendar.OTProjectTaskUserArgs)
        If lst IsNot Nothing Then
            Dim ss() As String
            Dim tuArgs As OTProjectTaskUserArgs
            Dim k As String
            ' Each comma-separated entry is either a plain user ID or "value||type". A type other
            ' than empty or "M" stores the value as Key, while an empty type or "M" parses it with
            ' Val as UserID. Examples: "12||M" gives UserID 12 with Type "M", "abc||X" gives Key
            ' "abc" with Type "X", and "12" gives UserID 12 with Type left unset. Val yields 0 for
            ' text with no leading number.
            For Each s As String In lst
                tuArgs = New OTProjectTaskUserArgs
                ss = Split(s, "||")
                If ss.Length > 1 Then
                    k = ss(1).Trim
                    If (Not String.IsNullOrEmpty(k) AndAlso k <> "M") Then
                        tuArgs.Key = ss(0)
                    Else
                        tuArgs.UserID = Val(ss(0))
                    End If
                    If k Is Nothing Then
                        k = String.Empty
                    End If
                    tuArgs.Type = k
                Else
                    tuArgs.UserID = Val(s)
                End If
                taskargss.Add(tuArgs)
            Next
        End If
        ' The assignee is removed from the caller's own oldFollowingUsers list before it is passed
        ' on. List.Remove drops only the first occurrence.
        If oldFollowingUsers IsNot Nothing Then
            oldFollowingUsers.Remove(assigneeid)
        End If
        pt.AddProjectTaskUser(taskid, taskargss, followingUsers, oldFollowingUsers)

        ' The reply wraps the saved ID as a JSON string value, for example {"task_id":"42"}.
        Return "{""task_id"":""" & taskid & """}"
    End Function

    ''' <summary>
    ''' A null or empty taskids does nothing. Otherwise each comma-separated piece goes through
    ''' CLng, so a non-numeric piece throws before any delete call.
    ''' </summary>
    Public Sub DeleteTask(userid As Long, taskids As String, source As String, projectid As Long, Optional ByVal followers() As String = Nothing) Implements ITask.DeleteTask
        If Not String.IsNullOrEmpty(taskids) Then
            Dim pt As New OutputCalendar.OTProjectTask
            pt.DeleteProjectTask(userid, (From t In Split(taskids, ",") Select CLng(t)).ToArray, followers)
        End If
    End Sub

    Public Sub UpdateTaskStatus(userid As Long, taskid As Long, source As String, taskstatusid As Long,
                                isclosed As Short, projectid As Long, Optional notes As String = "") Implements ITask.UpdateTaskStatus
        Dim t As New OutputCalendar.OTProjectTask
        ' The call passes through without changes, and only the user, task, status, closed flag
        ' and notes reach UpdateTaskStatus.
        t.UpdateTaskStatus(userid, taskid, taskstatusid, isclosed, notes)
    End Sub

    Public Sub UpdateTaskSortOrder(userid As Long, taskidsortorder As String, source As String) Implements ITask.UpdateTaskSortOrder
        Dim t As New OutputCalendar.OTProjectTask
        ' The sort-order string is passed on as-is, and its format is whatever UpdateTaskSortOrder
        ' parses.
        t.UpdateTaskSortOrder(taskidsortorder)
    End Sub

    ''' <summary>
    ''' With the default sync date of 1/1/1900, GetProjectList receives that early date.
    ''' </summary>
    Public Function GetProjects(ByVal userID As Long, source As String, Optional syncDate As Date = #1/1/1900#) As String Implements ITask.GetProjects
        Return WebAPIHelper.SerializeObjectToString(GetProjectsResponse(syncDate))
    End Function

    Private Function GetProjectsResponse(Optional syncDate As Date = #1/1/1900#) As ProjectsResponse
        Dim projectResponse As ProjectsResponse = New ProjectsResponse()

        Dim ot As New OutputCalendar.OTProject
        Dim targs As List(Of OTProjectArgs)
        targs = ot.GetProjectList(syncDate)
        ' Each project is reshaped into the response type, with ModifiedDate formatted through
        ' UTCFormatDate3.
        projectResponse.projects = (From p In targs Select New Projects With {.project_id = p.ProjectID, .project_name = p.ProjectName, .modified_date = modCommon.UTCFormatDate3(p.ModifiedDate), .source = p.Source}).ToList

        Dim otk As OutputCalendar.OTTaskStatus = New OutputCalendar.OTTaskStatus()
        Dim statusList = otk.GetTaskStatusList("")
        ' Statuses are fetched with an empty filter string, and IsClosed goes through
        ' DbCommon.CBit and then CShort to become 0/1.
        projectResponse.task_status = (From s In statusList Select New OutputCalendar.TaskStatus With {.task_status_id = s.TaskStatusId, .name = s.TaskStatusName, .text_color = s.TextColor, .bg_color = s.BgColor, .is_closed = CShort(DbCommon.CBit(s.IsClosed)), .system_defined = s.SystemDefined, .modified_date = UTCFormatDate3(s.ModifiedDate)}).ToList
        Return projectResponse
    End Function

    ''' <summary>
    ''' Reuses the project and status part with its default sync date, then asks GetTasksResponse
    ''' for tasks since 1/1/1900 with isRemoteServer False and merges only its tasks list.
    ''' </summary>
    Public Function GetFullProjectsTasks(ByVal userID As Long, Optional chatrooms As String() = Nothing, Optional departmentname As String = "") As String Implements ITask.GetFullProjectsTasks
        Dim response = Me.GetProjectsResponse()
        Dim fullResponse As ProjectsFullResponse = New ProjectsFullResponse With {
                .projects = response.projects,
                .task_status = response.task_status}

        Dim taskResponse As ProjectTaskResponse = GetTasksResponse(userID, #1/1/1900#, chatrooms, departmentname, False)
        fullResponse.tasks = taskResponse.tasks
        Return WebAPIHelper.SerializeObjectToString(fullResponse)
    End Function

    Public Function GetProjectUsers(ByVal userID As Long, projectID As Long) As String Implements ITask.GetProjectUsers

    End Function

    Public Function ConvertToCalendarTasks(reminderList As List(Of BELREDOR.CALTANIA.DTO.Notes)) As List(Of CalendarTasks)
        Try
            ' Notes whose conversion returns Nothing are filtered out, so one failing note does
            ' not stop the rest from being converted.
            Return (From m In reminderList Let c = ConvertToCalendarTask(m) Where c IsNot Nothing Select c).ToList()
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Maps a reminder note onto the calendar-task shape. Most numeric fields are fixed at 0 and
    ''' source is "R". Start, finish, sort and created times all come from CreatedDate. Reading
    ''' CreatedDate.Value when it has no value raises inside the Try, and the method then returns
    ''' Nothing.
    ''' </summary>
    Public Function ConvertToCalendarTask(t As BELREDOR.CALTANIA.DTO.Notes) As CalendarTasks
        Try
            Dim calendarTask As CalendarTasks = New CalendarTasks
            calendarTask.task_id = t.NoteID
            calendarTask.project_id = ""
            ' MsgFormat is converted with CLng and used as the task type ID.
            calendarTask.task_type_id = CLng(t.MsgFormat)
            calendarTask.task_number = 0
            calendarTask.name = t.Title
            calendarTask.Key = ""
            calendarTask.chatroom_key = ""
            calendarTask.groupchat_key = ""
            calendarTask.description = t.Description
            calendarTask.estimated_hours = 0
            calendarTask.duration = 0
            calendarTask.task_status = t.Type
            calendarTask.task_status_id = 0
            calendarTask.SortTime = UTCFormatDate3(t.CreatedDate.Value)
            calendarTask.start_date = UTCFormatDate3(t.CreatedDate.Value)
            calendarTask.finish_date = UTCFormatDate3(t.CreatedDate.Value)
            calendarTask.is_closed = 0
            calendarTask.parent_task_id = 0
            calendarTask.notes = ""
            calendarTask.worked_hours = 0
            calendarTask.is_parent = 0
            calendarTask.has_comments = 0
            calendarTask.has_attachments = 0
            ' Both created_by and last_updated_by come from LastModifiedBy.
            calendarTask.created_by = t.LastModifiedBy
            calendarTask.created_date = UTCFormatDate3(t.CreatedDate.Value)
            calendarTask.last_updated_by = t.LastModifiedBy
            calendarTask.last_updated_date = UTCFormatDate3(t.LastModifiedDate)
            calendarTask.percentage_complete = 0
            calendarTask.task_priority = 0
            calendarTask.assignee_id = t.UserID
            ' Followers are built only from the note's own user list, matched by NoteID.
            calendarTask.followers = ConvertReminderUser(t.NoteID, t.NotesUserList)
            ' Arg1 and Arg2 carry the repeat rule and its option.
            calendarTask.repeat = t.Arg1
            calendarTask.repeat_option = t.Arg2
            calendarTask.order_id = 0
            calendarTask.source = "R"
            calendarTask.attachment_files = ""
            Return calendarTask

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Keeps only users whose NoteID matches the note and marks each one with Type "A". A Nothing
    ''' list gives Nothing rather than an empty array.
    ''' </summary>
    Private Shared Function ConvertReminderUser(noteID As Long, noteUsers As List(Of BELREDOR.CALTANIA.DTO.NotesUser)) As ProjectTaskUserResponse()
        Try
            If noteUsers Is Nothing Then
                Return Nothing
            End If

            Return (From u In noteUsers Where u.NoteID = noteID Select New ProjectTaskUserResponse() With {
               .TaskID = u.NoteID,
               .UserID = u.UserID,
               .EmployeeNo = u.EmployeeNo,
               .Username = u.UserLoginName,
               .DisplayName = u.UserDisplayName,
               .Type = "A"
               }).ToArray
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Builds one response holding counts, task statuses, approvers, leave types, non-working days,
    ''' holidays and calendar tasks. The source codes chosen by the caller decide which stored tasks
    ''' are fetched and whether reminders are added.
    ''' </summary>
    Public Function GetCalendarTasks(pluginID As String, createdBy As Long, source As String, Optional taskMode As String = "", Optional taskKey As String = "", Optional userID As Long = 0, Optional startDate As Date = #1/1/1900#, Optional finishDate As Date = #1/1/1900#, Optional reminderDate As Date = #1/1/1900#, Optional roomKey As String = "", Optional needTodayClosedTasks As Boolean = True, Optional duration As Short = 0, Optional allcount As String = "0", Optional mycount As String = "0", Optional remindercount As String = "0") As String Implements ITask.GetCalendarTasks
        Dim result As CalendarTaskResponse = New CalendarTaskResponse()
        Dim t As New OutputCalendar.OTProjectTask
        Dim tu As New OutputCalendar.OTProjectTaskUsers
        Dim taskargs As List(Of OTProjectTaskArgs)
        Dim ct As New OutputCalendar.OTTaskStatus
        Dim tasksargs As List(Of OTTaskStatusArgs)
        Dim taskstatus As List(Of TaskStatus) = New List(Of TaskStatus)
        Dim tc As New OutputCalendar.TasksCount
        Dim lr As List(Of BELREDOR.CALTANIA.DTO.Notes) = Nothing
        Dim ser As String
        Dim st As New OutputCalendar.OTSettings
        Dim cs As New OutputCalendar.CalendarSettings
        Dim hs As List(Of HolidaysArgs)
        Dim a As New OutputCalendar.OMLeaveApprover

        ' The three counts are passed through unchanged as strings from the caller.
        tc.allcount = allcount
        tc.mycount = mycount
        tc.remindercount = remindercount
        result.TasksCount.Add(tc)
        tasksargs = ct.GetTaskStatusList("")
        result.taskstatus = (From s In tasksargs Select New OutputCalendar.TaskStatus With {.task_status_id = s.TaskStatusId, .name = s.TaskStatusName, .text_color = s.TextColor, .bg_color = s.BgColor, .is_closed = CShort(DbCommon.CBit(s.IsClosed)), .system_defined = s.SystemDefined, .modified_date = UTCFormatDate3(s.ModifiedDate)}).ToList
        ' Calendar settings are stored as JSON under "CalendarSettings". A missing or empty value
        ' falls back to LeaveActions.AddDefaultCalendarSettings.
        ser = st.GetSettingValue("CalendarSettings")
        If String.IsNullOrEmpty(ser) Then
            cs = LeaveActions.AddDefaultCalendarSettings()
        Else
            cs = ToClassObject(Of CalendarSettings)(ser)
        End If
        Dim approvers As List(Of OMLeaveApproverArgs) = a.GetLeaveApproverList()
        ' Approvers keep the response's default value when the list is Nothing or empty.
        If approvers IsNot Nothing AndAlso approvers.Count > 0 Then
            result.Approvers = (From ap In approvers Select New LeaveApproverArgs With {
                                                        .ApproverID = ap.ApproverID,
                                                        .UserID = ap.UserID,
                                                        .Users = ap.Users,
                                                        .NotifyUsers = ap.NotifyUsers,
                                                        .ModifiedDate = UTCFormatDate3(ap.ModifiedDate),
                                                        .IsDefault = ap.IsDefault
                                                    }).ToList()
        End If

        result.LeaveTypes = LeaveActions.GetLeaveTypes()
        result.NonWorkingDays = cs.NonWorkingDays
        ' Only holidays whose FiscalYear equals startDate's year are kept. With the default
        ' startDate, that year is 1900.
        hs = cs.Holidays.Where(Function(m) m.FiscalYear = startDate.Year).ToList()
        result.Holidays = hs

        ' Quotes are stripped before splitting, so "'r','le'" becomes the list r, le.
        source = source.Replace("'", "")
        Dim sources As List(Of String) = Split(source, ",").ToList
        ' "hl" is never passed to GetWebTaskList, and Remove drops only its first occurrence.
        If sources.Contains("hl") Then
            sources.Remove("hl")
        End If
        ' Only in mode "D" is "r" removed and reminders fetched separately. In other modes "r"
        ' stays in the list sent to GetWebTaskList.
        If sources.Contains("r") AndAlso taskMode = "D" Then
            sources.Remove("r")
            lr = gLS.GetReminderList(userID, startDate, finishDate)
        End If
        ' Worked cases for the duration rule: "le" alone gives duration 2, "to" alone becomes "le"
        ' with duration 1, and "le,to" becomes "le" while keeping the caller's duration.
        If sources.Contains("le") AndAlso Not sources.Contains("to") Then
            duration = 2
        End If
        If sources.Contains("to") Then
            If Not sources.Contains("le") Then
                duration = 1
                sources.Add("le")
            End If

            sources.Remove("to")
        End If
        ' The original string must be non-empty and something must remain after the removals
        ' above. For example, "hl" alone or "r" in mode "D" fetches no stored tasks.
        If Not String.IsNullOrEmpty(source) AndAlso sources.Count > 0 Then
            taskargs = t.GetWebTaskList(pluginID, createdBy, sources.ToArray, taskMode, taskKey, userID, startDate, finishDate, reminderDate, roomKey, needTodayClosedTasks, duration)

            Dim taskUserargs As List(Of OTProjectTaskUserArgs)
            ' Users for all returned tasks are loaded in one call and then grouped per task in
            ' memory before each task is converted.
            taskUserargs = tu.GetProjectTaskUserList((From ta In taskargs Select ta.TaskID).ToArray)
            result.Calendartasks = (From n In taskargs Let u = (From x In taskUserargs Where x.TaskID = n.TaskID Select x).ToArray Select BuiltInTask.GetCalendarTaskReponse(n, u)).ToList
        End If

        ' Reminders are appended after the stored tasks, so they always come last in the list.
        If lr IsNot Nothing Then
            result.Calendartasks.AddRange(ConvertToCalendarTasks(lr))
        End If
        Return WebAPIHelper.SerializeObjectToString(result)
    End Function

    Public Function GetTasks(userID As Long, source As String, Optional syncDate As Date = #1/1/1900#,
                             Optional chatrooms As String() = Nothing, Optional departmentname As String = "", Optional isRemoteServer As Boolean = False) As String Implements ITask.GetTasks
        ' Delegates to GetTasksResponse and serializes its result. The source argument is not
        ' forwarded.
        Return WebAPIHelper.SerializeObjectToString(GetTasksResponse(userID, syncDate, chatrooms, departmentname, isRemoteServer))
    End Function

End Class
