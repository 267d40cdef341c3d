' Renders task rows into the form's embedded web page and decides which tasks each view shows.
' InsertTask and AppendTask each trim finished meetings and load the status list once per call.
' They then look up each processed task's status and build badge, priority, date and approval
' fragments with the helpers below. Each row goes to the page through the 'inserttask' or
' 'appendtask' script as a positional argument array. Both methods write a ModifiedDate into the
' shared _lastDate field. OnReloadTasks, OnRefreshTasks and OnDeletedTasks queue their work onto
' the form's thread with BeginInvoke before touching the page.
Imports Newtonsoft.Json
Imports BELREDOR.Common
Imports BELREDOR.OMDB.OTDB
Imports BELREDOR.User
Imports OM.Workflow

Partial Public Class TaskList
    Inherits BELREDOR.Plugin.List

    ''' <summary>
    ''' Unlike AppendTask, this also filters each task by TaskMode, hold status and closed date,
    ''' then removes rejected rows from the page with one 'deletetasks' call. noNeedSorting reaches
    ''' the script as a 0/1 bit. The remoteServerID parameter is used for every task in the batch,
    ''' both in the right-side HTML and in the script call.
    ''' </summary>
    Private Sub InsertTask(oTasks As List(Of OTProjectTaskArgs), Optional noNeedSorting As Boolean = False, Optional remoteServerID As Long = 0)
        Dim isProjectAdmin As Boolean
        Try
            If oTasks Is Nothing OrElse oTasks.Count = 0 Then Return
            Dim removeMeetingList As Long()
            ' TrimFinishedMeeting returns the tasks to keep and fills removeMeetingList with IDs
            ' to delete from the page. When no task is left, those IDs are deleted and the method
            ' returns before any status lookup.
            oTasks = Actions.TrimFinishedMeeting(oTasks, removeMeetingList)
            If oTasks.Count = 0 Then
                If removeMeetingList IsNot Nothing AndAlso removeMeetingList.Count > 0 Then
                    webTask.Document.InvokeScript("deletetasks", New String() {String.Join(",", removeMeetingList), remoteServerID})
                End If
                Return
            End If
            Dim dueStatusHtml As String
            Dim isMyTab As Boolean = IsMyTaskTab()
            Dim mySelf As Boolean
            Dim removeTasks As New List(Of Long)
            Dim recurring As String
            Dim taskStatusHtml As String
            ' The three icons are embedded once per call and reused for every row; priority and
            ' meetingIcon receive one of these source paths or stay empty.
            Dim priorityPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.high_priority, "high_priority.png")
            Dim lowerPriorityPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.low_priority, "low_priority.png")
            Dim iconPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.meeting_16, "meeting_16.png")
            Dim ot As New OTTaskStatus
            Dim priority As String
            Dim dueStatus As Short
            Dim show As Boolean
            Dim taskStatusList As List(Of OTTaskStatusArgs)
            Dim chatRooms As List(Of ChatRoomInfo) = UserServices.GetChatRooms
            Dim system_defined As String
            Dim startDate As String
            Dim currentDate As String
            Dim candrag As String
            Dim curUserID As Long
            Dim recentUserKeys As String()
            Dim haveNewMessage As Boolean
            Dim meetingIcon As String
            Dim remoteServer As String
            Dim isAllTab As Boolean
            Dim showFutureTask As Boolean
            Dim sortDate As Date
            Dim hideCheckbox As String
            Dim approvalHtml As String
            currentDate = Now.Date.ToString("yyyyMMdd")
            curUserID = UserServices.GetCurrentUserID
            recentUserKeys = PLUGIN_HOST.GetNewRecentUserKeys()
            isAllTab = IsAllTaskTab()
            showFutureTask = mnuFutureTasks.Checked
            ' Chatroom admin rights are only read in mode C. In other modes isProjectAdmin stays
            ' False, so CanDragTask allows dragging only for the task's creator.
            If TaskMode = "C" Then
                isProjectAdmin = UserServices.IsCurrentUserChatroomAdmin(TaskKey)
            End If
            ' The status list is loaded once, for all sources. Each task's lookup
            ' below still accepts a status whose source is "any" or equals the task's source.
            taskStatusList = ot.GetTaskStatusList(OTDB, -1, -1)
            ' _lastDate takes the first task's ModifiedDate before any filtering, whether or not
            ' that task is shown.
            _lastDate = oTasks(0).ModifiedDate
            For Each t In oTasks
                dueStatus = 0
                show = False
                system_defined = String.Empty
                taskStatusHtml = String.Empty
                priority = String.Empty
                approvalHtml = String.Empty
                meetingIcon = String.Empty
                candrag = String.Empty
                t.TaskName = HttpHtmlEncode(t.TaskName)
                ' With no matching status, system_defined and taskStatusHtml stay empty, so the
                ' due-status HTML is built from an empty code and no approval buttons are offered.
                Dim taskStatus As OTTaskStatusArgs = taskStatusList.Where(Function(st) st.TaskStatusId = t.TaskStatusID _
                                                                                   AndAlso (st.Source = "any" OrElse st.Source = t.Source)).FirstOrDefault
                If taskStatus IsNot Nothing Then
                    system_defined = taskStatus.SystemDefined
                    taskStatusHtml = GetTaskStatusHtml(ChangeLanguageForText(taskStatus.TaskStatusName), taskStatus.SystemDefined, taskStatus.BgColor)
                End If
                ' dueStatus is reset to 0 for each task before this call and is then handed to
                ' GetRightSideTaskHtml.
                dueStatusHtml = Actions.GetTaskDueStatusHtml(system_defined, t.CreatedDate, t.StartDate, t.FinishDate, dueStatus, t.Source)
                ' Mode tests: D shows every task unless the My tab is active, then only IsMyTask
                ' rows. C shows tasks whose ProjectName equals TaskKey. B also shows source-less
                ' tasks when some chat room is named TaskKey. U shows tasks assigned to the user
                ' resolved from TaskKey. Any other mode shows nothing.
                Select Case TaskMode
                    Case "D"
                        mySelf = IsMyTask(t)
                        If (isMyTab AndAlso mySelf) OrElse Not isMyTab Then
                            show = True
                        End If
                    Case "C"
                        If t.ProjectName = TaskKey Then
                            show = True
                        End If
                    Case "B"
                        If t.ProjectName = TaskKey Then
                            show = True
                        ElseIf String.IsNullOrEmpty(t.Source) AndAlso chatRooms.Where(Function(c) c.ChatRoomName = TaskKey).Count > 0 Then
                            show = True
                        End If
                    Case "U"
                        If t.AssigneeID = UserID(TaskKey) Then
                            show = True
                        End If
                End Select
                ' A closed task stays visible only on the day it was last modified; for example, a
                ' task closed and modified yesterday is hidden today.
                If show AndAlso t.IsClosed AndAlso t.ModifiedDate.Date < Now.Date Then
                    show = False
                End If
                ' The hold menu works as a switch: when checked, only status H tasks are shown,
                ' and when unchecked they are hidden. A status H task takes the menu's value
                ' directly, replacing the mode and closed-date results above.
                If taskStatus IsNot Nothing AndAlso taskStatus.SystemDefined = "H" Then
                    show = mnuHoldTasks.Checked
                ElseIf mnuHoldTasks.Checked Then
                    show = False
                End If
                ' The future filter runs last, so it hides a task even when the hold menu would
                ' show it.
                If Not showFutureTask AndAlso IsFutureTask(t) Then
                    show = False
                End If

                ' The task has a new message when its GroupChatKey is one of the host's new
                ' recent user keys.
                haveNewMessage = recentUserKeys.Where(Function(k) k = t.GroupChatKey).Count > 0

                ' Shown tasks are sent to the page one by one; hidden ones are collected in
                ' removeTasks so that any existing row for them is deleted after the loop.
                If show Then
                    recurring = GetRightSideTaskHtml(t, t.ServerTaskID, t.AssigneeID, t.PercentageComplete, dueStatus, t.AssigneeName, t.Source, t.GroupChatKey, haveNewMessage, t.IsClosed, remoteServerID)

                    ' The priority enum depends on the source: OT tasks compare against
                    ' OTTaskPriority, others against TaskPriority. Any value other than High or
                    ' Low leaves priority empty.
                    If IsOTTask(t.Source) = True Then
                        Select Case t.TaskPriority
                            Case OTTaskPriority.High
                                priority = priorityPath
                            Case OTTaskPriority.Low
                                priority = lowerPriorityPath
                        End Select
                    Else
                        Select Case t.TaskPriority
                            Case TaskPriority.High
                                priority = priorityPath

                            Case TaskPriority.Low
                                priority = lowerPriorityPath
                        End Select
                    End If
                    ' Tasks with source "mt" never show a priority icon; the meeting icon takes
                    ' its place.
                    If t.Source = "mt" Then
                        priority = String.Empty
                        meetingIcon = iconPath
                    End If
                    remoteServer = String.Empty

                    ' The remote-server badge appears only on the All tab and only when the batch
                    ' came with a positive remoteServerID.
                    If isAllTab AndAlso remoteServerID > 0 Then
                        remoteServer = GetRSHtml()
                    End If
                    startDate = GetTaskDate(t.StartDate, currentDate)
                    candrag = CanDragTask(curUserID, t.CreatedBy, isProjectAdmin)
                    ' The sort key falls back through the dates, treating a year of 1900 or
                    ' earlier as unset: finish date, else start date, else creation date. For
                    ' example, a task with no finish date and a set start date yields the start
                    ' date, sent as yyyyMMddHHmm.
                    sortDate = IIf(t.FinishDate.Year > 1900, t.FinishDate, IIf(t.StartDate.Year > 1900, t.StartDate, t.CreatedDate))
                    hideCheckbox = Func.CBit(Not CanEnableCheckbox(t, curUserID))
                    ' Approve and reject buttons are offered only to the creator of a task whose
                    ' status code is P.
                    If system_defined = "P" AndAlso t.CreatedBy = curUserID Then
                        approvalHtml = GetApprovalHtml(t.ServerTaskID, t.Source, t.RemoteServerID)
                    End If
                    ' Arguments are positional and must keep the order the page's inserttask
                    ' function reads them. The fifth joins due status, room name, remote badge and
                    ' status badge HTML. The repeat argument is 1 when Repeat is non-empty.
                    webTask.Document.InvokeScript("inserttask", New String() {t.ServerTaskID, _
                                         t.TaskName,
                                         t.Source,
                                         DbCommon.CBit(t.IsClosed),
                                         dueStatusHtml & GetRoomNameHtml(t.ProjectName, t.Source) & remoteServer & taskStatusHtml, recurring, priority, t.SortOrder, startDate, candrag, meetingIcon,
                                         ToDate(t.StartDate), ToFullDate(sortDate), t.TaskPriority, Func.CBit(noNeedSorting), remoteServerID, _
                                         IIf(String.IsNullOrEmpty(t.Repeat), 0, 1), system_defined, t.AssigneeID, t.CreatedBy, hideCheckbox, approvalHtml})
                Else
                    removeTasks.Add(t.ServerTaskID)
                End If
                ' A close notification goes out for every closed task in the batch, shown or
                ' hidden.
                If t.IsClosed Then
                    Actions.SendCloseNotificationToMeeting(t.ServerTaskID, t.Source)
                End If
            Next
            ' Hidden IDs are joined with commas, for example 12,15, and removed in a single script
            ' call.
            If removeTasks.Count > 0 Then
                webTask.Document.InvokeScript("deletetasks", New String() {String.Join(",", removeTasks), remoteServerID})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetRoomNameHtml(projectName As String, source As String) As String
        Try
            ' No label is built when there is no project, or when the project is the one the list
            ' is keyed on (TaskKey).
            If String.IsNullOrEmpty(projectName) OrElse
                (Not String.IsNullOrEmpty(projectName) AndAlso TaskKey = projectName) Then
                Return String.Empty
            End If
            Dim html As String = String.Empty
            Dim p As String = String.Empty
            Dim icon As String = String.Empty
            Dim cssClass As String = String.Empty
            ' OT project names are used as given, marked with the OT icon and the
            ' 'ot-project-name' class. Other names are resolved through GetChatRoomName, and an
            ' empty result produces no span.
            If IsOTTask(source) Then
                p = projectName
                icon = String.Format("<img src=""{0}"">", HtmlHelper.EmbedImageToSourcePath(My.Resources.ot_16_g, "ot_16_g.png"))
                cssClass = "ot-project-name"
            Else

                p = UserServices.GetChatRoomName(projectName)
            End If

            If Not String.IsNullOrEmpty(p) Then
                ' The name is HTML-encoded; the icon ({1}) goes before the name ({0}), and the
                ' extra class ({2}) follows 'project-name'.
                html = String.Format("<span class='project-name {2}'>{1}{0}</span>", HttpHtmlEncode(p), icon, cssClass)
            End If
            Return html
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds rows at the end of the list without InsertTask's mode, hold and closed filters; only
    ''' future tasks are skipped, and only when the future menu is off. Each row uses its own
    ''' RemoteServerID for the badge, right-side HTML, approval buttons and script call. The
    ''' remoteServerID parameter is used only when the whole batch is trimmed away.
    ''' </summary>
    Private Sub AppendTask(oTasks As List(Of OTProjectTaskArgs), Optional noNeedSorting As Boolean = False, Optional remoteServerID As Long = 0)
        Dim isProjectAdmin As Boolean
        Try
            If oTasks Is Nothing OrElse oTasks.Count = 0 Then Return
            Dim removeMeetingList As Long()
            oTasks = Actions.TrimFinishedMeeting(oTasks, removeMeetingList)
            If oTasks.Count = 0 Then
                If removeMeetingList IsNot Nothing AndAlso removeMeetingList.Count > 0 Then
                    webTask.Document.InvokeScript("deletetasks", New String() {String.Join(",", removeMeetingList), remoteServerID})
                End If
                Return
            End If
            Dim dueStatusHtml As String
            Dim taskStatusHtml As String
            Dim rightHtml As String
            Dim priorityPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.high_priority, "high_priority.png")
            Dim lowerPriorityPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.low_priority, "low_priority.png")
            Dim iconPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.meeting_16, "meeting_16.png")
            Dim ot As New OTTaskStatus
            Dim priority As String
            Dim dueStatus As Short
            Dim taskStatusList As List(Of OTTaskStatusArgs)
            Dim system_defined As String
            Dim dueDate As String
            Dim currentDate As String
            Dim candrag As String
            Dim curUserID As Long
            Dim recentUserKeys As String()
            Dim haveNewMessage As Boolean
            Dim meetingIcon As String
            Dim remoteServer As String
            Dim isAllTab As Boolean
            Dim showFutureTask As Boolean
            Dim sortDate As Date
            Dim hideCheckbox As String
            Dim approvalHtml As String
            currentDate = Now.Date.ToString("yyyyMMdd")
            curUserID = UserServices.GetCurrentUserID
            recentUserKeys = PLUGIN_HOST.GetNewRecentUserKeys()
            isAllTab = IsAllTaskTab()
            showFutureTask = mnuFutureTasks.Checked
            If TaskMode = "C" Then
                isProjectAdmin = UserServices.IsCurrentUserChatroomAdmin(TaskKey)
            End If
            taskStatusList = ot.GetTaskStatusList(OTDB, -1, -1)

            For Each t In oTasks
                ' Skipped future tasks still advance _lastDate, so after the loop it holds the
                ' ModifiedDate of the last task in the list, whether that task was rendered or
                ' skipped.
                If Not showFutureTask AndAlso IsFutureTask(t) Then
                    _lastDate = t.ModifiedDate
                    Continue For
                End If
                dueStatus = 0
                system_defined = String.Empty
                taskStatusHtml = String.Empty
                priority = String.Empty
                approvalHtml = String.Empty
                candrag = String.Empty
                meetingIcon = String.Empty
                t.TaskName = HttpHtmlEncode(t.TaskName)
                Dim taskStatus As OTTaskStatusArgs = taskStatusList.Where(Function(st) st.TaskStatusId = t.TaskStatusID _
                                                                                   AndAlso (st.Source = "any" OrElse st.Source = t.Source)).FirstOrDefault
                If taskStatus IsNot Nothing Then
                    system_defined = taskStatus.SystemDefined
                    taskStatusHtml = GetTaskStatusHtml(ChangeLanguageForText(taskStatus.TaskStatusName), taskStatus.SystemDefined, taskStatus.BgColor)
                End If

                haveNewMessage = recentUserKeys.Where(Function(k) k = t.GroupChatKey).Count > 0

                dueStatusHtml = Actions.GetTaskDueStatusHtml(system_defined, t.CreatedDate, t.StartDate, t.FinishDate, dueStatus, t.Source)

                rightHtml = GetRightSideTaskHtml(t, t.ServerTaskID, t.AssigneeID, t.PercentageComplete, dueStatus, t.AssigneeName, t.Source, t.GroupChatKey, haveNewMessage, t.IsClosed, t.RemoteServerID)

                If IsOTTask(t.Source) Then
                    Select Case t.TaskPriority
                        Case OTTaskPriority.High
                            priority = priorityPath
                        Case OTTaskPriority.Low
                            priority = lowerPriorityPath
                    End Select
                Else
                    Select Case t.TaskPriority
                        Case TaskPriority.High
                            priority = priorityPath

                        Case TaskPriority.Low
                            priority = lowerPriorityPath
                    End Select
                End If
                If t.Source = "mt" Then
                    priority = String.Empty
                    meetingIcon = iconPath
                End If

                remoteServer = String.Empty
                If isAllTab AndAlso t.RemoteServerID > 0 Then
                    remoteServer = GetRSHtml()
                End If
                dueDate = GetTaskDate(t.StartDate, currentDate)

                candrag = CanDragTask(curUserID, t.CreatedBy, isProjectAdmin)

                sortDate = IIf(t.FinishDate.Year > 1900, t.FinishDate, IIf(t.StartDate.Year > 1900, t.StartDate, t.CreatedDate))

                hideCheckbox = Func.CBit(Not CanEnableCheckbox(t, curUserID))

                If system_defined = "P" AndAlso t.CreatedBy = curUserID Then
                    approvalHtml = GetApprovalHtml(t.ServerTaskID, t.Source, t.RemoteServerID)
                End If
                ' Argument order matches the page's appendtask function. There is no noNeedSorting
                ' bit, so the row's RemoteServerID and every later argument sit one position
                ' earlier than in the inserttask call.
                webTask.Document.InvokeScript("appendtask", New String() {t.ServerTaskID, _
                                     t.TaskName,
                                     t.Source,
                                     DbCommon.CBit(t.IsClosed),
                                     dueStatusHtml & GetRoomNameHtml(t.ProjectName, t.Source) & remoteServer & taskStatusHtml, rightHtml, priority, t.SortOrder, dueDate, candrag, meetingIcon, _
                                     ToDate(t.StartDate), ToFullDate(sortDate), t.TaskPriority, t.RemoteServerID, _
                                     IIf(String.IsNullOrEmpty(t.Repeat), 0, 1), system_defined, t.AssigneeID, t.CreatedBy, hideCheckbox, approvalHtml})
                _lastDate = t.ModifiedDate
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A task counts as future only when every date it has falls at or after the cutoff: today at
    ''' midnight plus two days minus one minute, which is tomorrow at 23:59. With today as day D, a
    ''' start at D+1 10:00 is not future, while a start at D+2 08:00 with no finish date is. Tasks
    ''' with neither date, and any error, give False.
    ''' </summary>
    Private Function IsFutureTask(t As OTProjectTaskArgs) As Boolean
        Try
            Dim currentDate As Date = DateAdd(DateInterval.Minute, -1, DateAdd(DateInterval.Day, 2, Now.Date))
            Dim hasStartDate As Boolean = t.StartDate.Year > 1900
            Dim hasFinishDate As Boolean = t.FinishDate.Year > 1900
            If Not hasStartDate AndAlso Not hasFinishDate Then
                Return False
            End If
            If hasStartDate AndAlso t.StartDate < currentDate Then
                Return False
            End If
            If hasFinishDate AndAlso t.FinishDate < currentDate Then Return False
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Decides whether the row's completion checkbox may be ticked; InsertTask and AppendTask send
    ''' the negation to the page as the hideCheckbox bit.
    ''' </summary>
    Private Function CanEnableCheckbox(t As OTProjectTaskArgs, curUserID As Long) As Boolean
        Try
            Dim canCheck As Boolean = True
            ' Approval counts as pending only when it was requested and the creator and assignee
            ' differ.
            Dim isWaitingApproval As Boolean = (t.CreatedBy <> t.AssigneeID AndAlso t.IsApprovalRequested)
            Dim isFollower As Boolean
            ' For OT tasks, OT_USER_ID replaces the caller's ID in every comparison below when it
            ' is positive.
            If IsOTTask(t.Source) AndAlso OT_USER_ID > 0 Then
                curUserID = OT_USER_ID
            End If
            ' Closed task: only its creator may use the checkbox, and not while approval is
            ' pending. Open task: the assignee always may, a follower (neither creator nor
            ' assignee) never may, and the creator may unless approval is pending. For example, an
            ' open task created by the user, assigned to someone else and awaiting approval, gets
            ' a hidden checkbox.
            If t.IsClosed Then
                If isWaitingApproval OrElse t.CreatedBy <> curUserID Then
                    canCheck = False
                End If
            ElseIf t.AssigneeID = curUserID Then
                canCheck = True
            Else
                If t.CreatedBy <> curUserID AndAlso t.AssigneeID <> curUserID Then
                    isFollower = True
                End If
                If isWaitingApproval OrElse isFollower Then
                    canCheck = False
                End If
            End If
            Return canCheck
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Shares the 'project-name' class with room labels and adds 'remote-server', using translated
    ''' text.
    ''' </summary>
    Private Function GetRSHtml() As String
        Try
            Return String.Format("<span class='project-name remote-server'>{0}</span>", ChangeLanguageForText("Remote Server"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds two clickable icons that call UpdateTaskSubmitApproval through window.external. Each
    ''' passes the task ID, the source in single quotes, the remote server ID and the untranslated
    ''' word Approve or Reject. Only the tooltip text is translated.
    ''' </summary>
    Private Function GetApprovalHtml(taskID As Long, source As String, remoteServerID As Long) As String
        Try
            Dim sb As New Text.StringBuilder
            With sb
                .Append("<div class='approval-actions'>")
                .AppendFormat("<span class='icon-approve' onclick=""window.external.UpdateTaskSubmitApproval({0}, '{1}', {2}, '{3}')"" title='{4}'>👍</span>", taskID, source, remoteServerID, "Approve", ChangeLanguageForText("Approve"))
                .AppendFormat("<span class='icon-reject' onclick=""window.external.UpdateTaskSubmitApproval({0}, '{1}', {2}, '{3}')"" title='{4}'>👎</span>", taskID, source, remoteServerID, "Reject", ChangeLanguageForText("Reject"))
                .Append("</div>")
            End With
            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns "1" when the user created the task or is chatroom admin, otherwise an empty string;
    ''' the page receives this value as the candrag argument.
    ''' </summary>
    Private Function CanDragTask(curUserID As Long, createdBy As Long, Optional isProjectAdmin As Boolean = False) As String
        Try
            Dim canDrag As String = String.Empty
            If curUserID = createdBy OrElse isProjectAdmin Then
                canDrag = "1"

            End If
            Return canDrag
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns todayDate for unset dates (year 1900 or earlier) and for dates today or earlier, so
    ''' past start dates show as today. Later dates are formatted yyyyMMdd; for a start date
    ''' tomorrow, DateDiff gives -1 and tomorrow's date is returned.
    ''' </summary>
    Private Function GetTaskDate(dt As Date, todayDate As String) As String
        Try
            If dt.Year <= 1900 OrElse DateDiff(DateInterval.Day, dt.Date, Now.Date) >= 0 Then
                Return todayDate
            Else
                Return ToDate(dt.Date)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function ToDate(dt As Date) As String
        Return dt.ToString("yyyyMMdd")
    End Function

    ''' <summary>
    ''' Minute precision; used for the sort key sent with each row.
    ''' </summary>
    Private Function ToFullDate(dt As Date) As String
        Return dt.ToString("yyyyMMddHHmm")
    End Function

    ''' <summary>
    ''' Ownership rule per source. For "mt", the task is mine if assigned to the current user; for
    ''' "ot", if assigned to OT_USER_ID. For any other source, it is mine if assigned to the current
    ''' user, or created by them with no assignee (0) and no followers. All other cases fall through
    ''' to the default False.
    ''' </summary>
    Private Function IsMyTask(oTask As OTProjectTaskArgs) As Boolean
        Try
            Dim curUserID As Long = UserServices.GetCurrentUserID
            Select Case oTask.Source
                Case "mt"
                    If oTask.AssigneeID = curUserID Then
                        Return True
                    End If
                Case "ot"
                    If oTask.AssigneeID = OT_USER_ID Then
                        Return True
                    End If
                Case Else
                    If (oTask.CreatedBy = curUserID AndAlso oTask.AssigneeID = 0 AndAlso oTask.Followers.Count = 0) _
                    OrElse oTask.AssigneeID = curUserID Then
                        Return True
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes the page body's current HTML to the console.
    ''' </summary>
    Private Sub PrintTask()
        Console.WriteLine(webTask.Document.Body.InnerHtml)
    End Sub

    ''' <summary>
    ''' BeginInvoke queues InsertTask to run on the thread that owns the form and returns at once,
    ''' so the document is updated from that thread.
    ''' </summary>
    Private Sub OnReloadTasks(oTasks As List(Of OTProjectTaskArgs), noNeedSorting As Boolean, remoteServerID As Long)
        Try
            Me.BeginInvoke(Sub()
                               InsertTask(oTasks, noNeedSorting, remoteServerID)
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues ReloadProjectAndTasks onto the form's thread without waiting for it to finish.
    ''' </summary>
    Public Sub OnRefreshTasks()
        Try
            Me.BeginInvoke(Sub()
                               ReloadProjectAndTasks()
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs directly on the caller's thread, without BeginInvoke, closing the discussion chats of
    ''' the given tasks.
    ''' </summary>
    Private Sub OnBeforeDeletedTasks(taskIDs() As Long, source As String, remoteServerID As Long)
        Try
            Actions.CloseDiscussionChat(taskIDs, source, remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The deleted IDs are not used here; only a main form update is queued on the form's thread.
    ''' </summary>
    Private Sub OnDeletedTasks(taskIDs() As Long, source As String, remoteServerID As Long)
        Try
            Me.BeginInvoke(Sub()
                               Actions.UpdateMainForm(True)
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handlers are removed when the form closes, through RemoveHandlers.
    ''' </summary>
    Private Sub TaskList_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            RemoveHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the page skeleton: header HTML at {0}, the 'task-list' list wired to the page's drag
    ''' handlers, the more-task loader at {1} after the list, and an empty sync-status div. Mouse
    ''' enter and leave on the container call togglehidescroll with "h" and "s".
    ''' </summary>
    Private Function GetTaskMainHtml() As String
        Return String.Format("<div  id='task-main' class='task-main' style='display: block;'>{0}" &
                             "<div id='task-container' onselectstart='return false;' class='task-container' onmouseenter='javascript:togglehidescroll(""h"",this,500);' " &
                             "  onmouseleave='javascript: togglehidescroll(""s"",this,0);' >" &
                             "<div class='hidescrolltask' style='display: none;' ></div>" &
                             "<ul class='task-list' ondragstart='dragStartHandler(event)' ondragenter='dragEnterHandler(event)' ondragover='dragOverHandler(event)' ondrop='dropHandler(event)' ondragend='dragEndHandler(event)'></ul>{1}" &
                             "</div></div>" &
                             "<div id='sync-status'></div>", GetHeaderHtml, GetMoreTaskLoaderHtml)
    End Function

End Class
