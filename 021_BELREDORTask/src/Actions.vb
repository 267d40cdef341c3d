' Shared helpers for the task plugin: opening task group chats, the task board and workflow
' windows; building the due-status badge and notification HTML; turning batches of changed tasks
' into chat messages handed to the plugin host; and keeping the "ot" login values in the settings
' store. Status changes follow one path: UpdateTaskStatus writes the new status locally and raises
' a reload, then AddPendingTaskStatus records the previous status in memory and in a setting and
' starts a timeout, and the server call is queued on the thread pool. OnUpdateTaskStatusResponse
' or OnTaskStatusTimeout then takes that record, and on failure or timeout RevertTaskStatus writes
' the old status back. AutoCreateTask and OnAddResponse share a lock-guarded counter so the
' AddResponse handler stays attached until every add has been answered. Most methods catch every
' exception and log it, so a failure shows up as an empty string, Nothing or no action rather than
' a thrown error.
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports BELREDOR.User
Imports BELREDOR.Plugin
Imports System.Text
Imports OM.OMProject
Imports BELREDOR.Common
Imports System.Threading
Imports OM.Packet.protocol.server
Imports BELREDOR.Task.ModCommon

Public Class Actions

    Private Const PENDING_STATUS_KEY As String = "TASKSTATUS_"
    ''' <summary>
    ''' Setting name under which the pending entries are persisted. Each entry is
    ''' "taskID|source|remoteServerID|oldStatusID" and entries are joined with ";", for example
    ''' "15|ot|0|3;22||4|7", which ResendPendingTaskStatus splits back apart.
    ''' </summary>
    Private Const PENDING_STATUS_SETTING As String = "pending_task_status"
    Private Const PENDING_STATUS_TIMEOUT As Int16 = 20
    ''' <summary>
    ''' Guards _pendingStatus. The dictionary is touched by status changes, by server responses and
    ''' by the timeout callback, so every read and write takes this lock.
    ''' </summary>
    Private Shared ReadOnly _pendingStatusLock As New Object
    ''' <summary>
    ''' Pending status changes keyed by PENDING_STATUS_KEY plus task ID. Each value is a
    ''' four-element string array in a fixed order: server task ID, source, remote server ID, old
    ''' status ID. RevertTaskStatus and ResendPendingTaskStatus read the elements by position.
    ''' </summary>
    Private Shared ReadOnly _pendingStatus As New Dictionary(Of String, String())
    ''' <summary>
    ''' Guards _pendingAddResponses and the attach or detach of OnAddResponse, so the counter and
    ''' the subscription change together.
    ''' </summary>
    Private Shared ReadOnly _addResponseLock As New Object
    ''' <summary>
    ''' Number of AddTask requests sent by AutoCreateTask that have not yet had an AddResponse.
    ''' OnAddResponse detaches itself when this reaches zero.
    ''' </summary>
    Private Shared _pendingAddResponses As Integer

    ''' <summary>
    ''' Open groupchat window
    ''' </summary>
    ''' <param name="serverTaskID"></param>
    ''' <param name="source"></param>
    ''' <remarks> *** userWithname is only used for taskID without project
    ''' The user name is passed with the following format
    ''' user id||user name</remarks>
    Public Shared Sub OpenGroupChat(serverTaskID As Long, Optional source As String = "", Optional responseTaskArg As PostTaskArg = Nothing, Optional remoteServerID As Long = 0)
        Try

                ' Zero or negative IDs are not server tasks, so no chat is opened.
                If serverTaskID <= 0 Then Return

                Dim otask As New OTProjectTask
                Dim pTaskArg As OTProjectTaskArgs
                Dim userList As List(Of Long) = New List(Of Long)
                Dim usersWithName = New List(Of String)
                ' With a server reply, the reply's fields override the locally stored task, and a
                ' blank args object is used when the task is not stored locally yet. Followers
                ' come from the reply. Without a reply, the stored task and its stored user rows
                ' are used, and a task that cannot be found ends the call below.
                If responseTaskArg IsNot Nothing Then
                    pTaskArg = otask.GetProjectTask(OTDB, serverTaskID, source, remoteServerID)
                    If pTaskArg Is Nothing Then
                        pTaskArg = New OTProjectTaskArgs
                    End If

                    pTaskArg.ServerTaskID = responseTaskArg.taskid
                    pTaskArg.AssigneeID = responseTaskArg.assigneeid
                    pTaskArg.TaskName = responseTaskArg.taskname
                    pTaskArg.ProjectID = responseTaskArg.projectid
                    pTaskArg.ProjectName = responseTaskArg.projectname
                    pTaskArg.Source = responseTaskArg.source
                    ' CDate throws on a date string it cannot parse. The exception is caught at
                    ' the end and logged, and no chat window opens.
                    pTaskArg.StartDate = CDate(responseTaskArg.startdate)
                    pTaskArg.FinishDate = CDate(responseTaskArg.enddate)
                    pTaskArg.Description = responseTaskArg.description
                    pTaskArg.Followers = ParseFollowers(responseTaskArg.followers, source)
                    pTaskArg.PercentageComplete = responseTaskArg.percentagecomplete
                    pTaskArg.TaskPriority = responseTaskArg.taskpriority
                    pTaskArg.TaskStatusID = responseTaskArg.taskstatusid
                    ' The list overload resolves the parsed follower rows into user IDs. For
                    ' remote servers it also fills usersWithName, which is the list actually sent
                    ' when remoteServerID is greater than zero.
                    userList = ConvertFollowersToUsers(responseTaskArg.projectid, pTaskArg.Followers, , remoteServerID, usersWithName)
                Else
                    pTaskArg = otask.GetProjectTask(OTDB, serverTaskID, source, remoteServerID)
                    If pTaskArg IsNot Nothing Then
                        ' The overload that takes a task ID loads the task's user rows from OTDB
                        ' before resolving them.
                        userList = ConvertFollowersToUsers(serverTaskID, pTaskArg.ProjectName, pTaskArg.Source, pTaskArg.ProjectID, remoteServerID, usersWithName)
                    End If
                End If

                If pTaskArg Is Nothing Then Return

                ' The current user is taken out of the participant list only for sources that
                ' IsOTTask does not recognise. For ot tasks the list is later rebuilt through
                ' SyncServer.GetOTUsers.
                If Not IsOTTask(pTaskArg.Source) Then
                    userList.Remove(UserServices.GetCurrentUser.UserId)
                End If

                ' The assignee joins the chat only when one is set, the assignee is not the
                ' creator, and the assignee is not already listed. For remote servers a
                ' "name||id@server" entry is also added, with the current user's server as the
                ' server part.
                If pTaskArg.AssigneeID > 0 AndAlso
                pTaskArg.AssigneeID <> pTaskArg.CreatedBy AndAlso
                Not userList.Contains(pTaskArg.AssigneeID) Then
                    userList.Add(pTaskArg.AssigneeID)

                    If remoteServerID > 0 Then
                        usersWithName.Add(String.Format("{0}||{1}@{2}", pTaskArg.AssigneeName, pTaskArg.AssigneeID,
                                                        UserServices.GetCurrentUserServer))
                    End If
                End If

                ' The task's stored group chat key is turned into the chat address used to look up
                ' and open the form.
                Dim groupChatTo As String = ToGroupChatKey(pTaskArg.GroupChatKey)

                ' Three outcomes. Outside the default view, an existing form is activated. In the
                ' default view, an existing form is shown in the detail pane and the call stops.
                ' Otherwise a new form is opened with the participant list built below.
                If Not PLUGIN_HOST.GetDefaultView() AndAlso PLUGIN_HOST.IsGroupChatFormExsits(groupChatTo) Then
                    PLUGIN_HOST.GetGroupChatForm(groupChatTo).SetMeActive()
                Else
                    If PLUGIN_HOST.IsGroupChatFormExsits(groupChatTo) Then
                        PLUGIN_HOST.SetDetailActiveWindow(groupChatTo)
                        Return
                    End If

                    If source = "ot" Then
                        ' For ot tasks the participant IDs are sent to the sync server, which
                        ' returns the user list to use for this chat key.
                        userList = SyncServer.GetOTUsers(groupChatTo, String.Join(",", userList))
                    End If

                    Dim strUsers As String
                    ' Remote chats receive the "name||id@server" strings. Local chats receive
                    ' plain comma-joined user IDs such as "12,15".
                    If remoteServerID > 0 Then
                        strUsers = String.Join(",", usersWithName)
                    Else
                        strUsers = String.Join(",", userList)
                    End If
                    PLUGIN_HOST.OpenGroupchatForm("Task", groupChatTo, ToTaskNumber(pTaskArg.TaskNumber),
                                                  pTaskArg.TaskName, strUsers, remoteServerID)
                End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Older badge builder. Dates with Year &lt;= 1900 count as unset. The start date is checked
    ''' first, and finish-date text is used only when the start produced none. Example: no start,
    ''' finish yesterday gives nDue -1, due = 1 and "&lt;span class='due overdue-text'&gt;Overdue: 1
    ''' day&lt;/span&gt;". A closed status ("C") always gives an empty string.
    ''' </summary>
    Public Shared Function GetTaskDueStatusHtmlOld(tStatus As String, createdDate As Date, taskStart As Date, taskFinish As Date, Optional ByRef due As Int16 = Nothing, Optional source As String = "") As String
        Try
            ' Tasks from source "mt" never get a due badge.
            If source = "mt" Then Return String.Empty
            'To set text in task event
            Dim strText As String = String.Empty
            'for due number(optinal input to check if theis a due)
            Dim nDue As Int16
            'To set due class name for input text
            Dim dueClass As String = " due"
            Dim noDueDate As Boolean

            'Use the start date as finish date if there is no finish date
            If taskFinish.Year <= 1900 AndAlso _
                     taskStart.Year > 1900 Then
                ' After this swap, a task with only a start date is judged by that start date in
                ' both checks below.
                taskFinish = taskStart
            End If

            'if the start and end date is empty
            If taskStart.Year <= 1900 AndAlso
                        taskFinish.Year <= 1900 Then
                ' Undated tasks fall back to the creation date for both dates. noDueDate stops the
                ' midnight "Due: Today" text. Example: created today, the start check finds the
                ' midnight time already past and adds no text, and the finish check skips "Due:
                ' Today", so the result is empty. Created yesterday gives nDue -1 and "Overdue: 1
                ' day".
                noDueDate = True
                taskStart = createdDate.Date
                taskFinish = taskStart
            End If
            'for start date
            If taskStart.Year > 1900 Then
                ' Whole-day difference between today's date and the start date. Zero means today,
                ' one means tomorrow, and negative values match no case, so a past start leaves
                ' the text empty and the finish date decides.
                nDue = DateDiff(DateInterval.Day, Now.Date, taskStart.Date)
                Select Case nDue
                    Case 0
                        ' A start later today shows "Today hh:mm". A start time already past
                        ' leaves the text empty and the finish check runs.
                        If CShort(DateDiff(DateInterval.Minute, Now, taskStart)) > 0 Then
                            strText = String.Format("{0} {1}", ChangeLanguageForText("Today"), taskStart.ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture))
                        End If
                    Case 1
                        dueClass = " tomorrow"
                        strText = ChangeLanguageForText("Starts: Tomorrow")
                    Case Is > 1
                        dueClass = " later"
                        strText = String.Format("{0}: {1}", ChangeLanguageForText("Starts"), taskStart.ToString("MMM dd, yyyy", Globalization.CultureInfo.InvariantCulture))
                End Select
            End If

            If String.IsNullOrEmpty(strText) AndAlso taskFinish.Year > 1900 Then
                nDue = DateDiff(DateInterval.Day, Now.Date, taskFinish.Date)
                Select Case nDue
                    Case 0
                        ' A midnight finish time is read as "no time given" and shows plain "Due:
                        ' Today". A real time is either still ahead ("Due: Today hh:mm") or
                        ' already past, in which case the overdue minutes or hours are shown.
                        If Not (taskFinish.Hour = 0 AndAlso taskFinish.Minute = 0) Then
                            If taskFinish < Now Then
                                Dim lTime As Int16 = DateDiff(DateInterval.Minute, taskFinish, Now)
                                dueClass = " overdue"
                                ' Overdue under 60 minutes is shown in minutes, with "Now" at
                                ' zero. Otherwise whole hours are shown. Example: finish 09:00,
                                ' now 11:30 gives 150 minutes, so "Overdue: 2 hours".
                                If lTime < 60 Then
                                    If lTime = 0 Then
                                        strText = String.Format("{0}: Now", ChangeLanguageForText("Overdue"))
                                    Else
                                        strText = String.Format("{0}: {1} {2}", ChangeLanguageForText("Overdue"), lTime, ChangeLanguageForText(IIf(lTime = 1, "minute", "minutes")))
                                    End If
                                Else
                                    lTime = DateDiff(DateInterval.Hour, taskFinish, Now)
                                    strText = String.Format("{0}: {1} {2}", ChangeLanguageForText("Overdue"), lTime, ChangeLanguageForText(IIf(lTime = 1, "hour", "hours")))
                                End If
                            Else
                                strText = String.Format("{0} {1}", ChangeLanguageForText("Due: Today"), taskFinish.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
                            End If
                        Else
                            If Not noDueDate Then
                                strText = ChangeLanguageForText("Due: Today")
                            End If

                        End If
                    Case 1
                        strText = ChangeLanguageForText("Due: Tomorrow")
                    Case Is > 1
                        strText = String.Format("{0}: {1}", ChangeLanguageForText("Due"), taskFinish.ToString("MMM dd, yyyy", Globalization.CultureInfo.InvariantCulture))
                    ' A finish on a past day sets due to 1 for the caller and shows the day count
                    ' made positive. Example: nDue -3 gives "Overdue: 3 days".
                    Case Is < 0
                        dueClass = " overdue"
                        due = 1
                        strText = String.Format("{0}: {1} {2}", ChangeLanguageForText("Overdue"), nDue * -1, ChangeLanguageForText(IIf(nDue = -1, "day", "days")))
                End Select
            End If

            ' A closed task loses any text built above, so it returns an empty string.
            Select Case tStatus
                Case "C"
                    strText = String.Empty
                    dueClass = String.Empty
            End Select

            If Not String.IsNullOrEmpty(strText) Then
                ' The class suffix becomes, for example, " overdue-text", and the span carries
                ' class "due overdue-text".
                dueClass = String.Format("{0}-text", dueClass)
                strText = "<span class='due" & dueClass & "'>" & strText & "</span>"
                Return strText
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

        Return String.Empty

    End Function

    ''' <summary>
    ''' Current badge builder. The checks run in this order: overdue, future start, finish today or
    ''' later, start already passed. The first that applies wins. The result is "&lt;span
    ''' class='status-text X'&gt;&lt;span class='dot'&gt;&lt;/span&gt;text&lt;/span&gt;". Dates with
    ''' Year &lt;= 1900 count as unset, and source "mt" or status "C" returns an empty string. due
    ''' is set to 1 only for the overdue case.
    ''' </summary>
    Public Shared Function GetTaskDueStatusHtml(tStatus As String, createdDate As Date, taskStart As Date, taskFinish As Date, Optional ByRef due As Int16 = Nothing, Optional source As String = "") As String
        Dim statusText As String = String.Empty
        Dim textTypeClass As String = ""

        Try
            If source = "mt" Then Return String.Empty
            'Closed task has no status
            If tStatus = "C" Then Return String.Empty

            Dim today = Now
            Dim dateToday = today.Date

            ' A task with no dates that was created on another day takes its creation date as the
            ' finish date, so it reads as overdue. Example: created two days ago gives a midnight
            ' finish two days back, which falls through to the day count, "Overdue: 2 days". A
            ' task created today stays undated and shows nothing.
            If taskStart.Year <= 1900 AndAlso
                        taskFinish.Year <= 1900 AndAlso
                        CInt(DateDiff(DateInterval.Day, dateToday, createdDate.Date)) <> 0 Then
                taskFinish = createdDate.Date
            End If

            Dim hasStartDate = taskStart.Year > 1900
            Dim hasFinishDate = taskFinish.Year > 1900
            ' A finish time other than midnight counts as a real deadline time. A midnight finish
            ' counts as a whole-day deadline.
            Dim hasDeadlineTime = hasFinishDate AndAlso taskFinish.TimeOfDay > TimeSpan.Zero

            If hasFinishDate Then
                ' With a deadline time the full timestamp is compared. Without one only dates are
                ' compared, so a date-only task due today is not overdue until the next day.
                If (hasDeadlineTime AndAlso today > taskFinish) OrElse (Not hasDeadlineTime AndAlso dateToday > taskFinish.Date) Then
                    'Overdue
                    textTypeClass = " overdue-text"
                    due = 1
                    ' Granularity steps up from minutes to hours to days. Example: finish today
                    ' 10:00 and now 13:30 gives 210 minutes, which is not under 60, then 3 hours,
                    ' giving "Overdue: 3 hours". Days are counted between calendar dates.
                    Dim minOverdue As Integer = DateDiff(DateInterval.Minute, taskFinish, today)
                    If minOverdue < 60 Then
                        statusText = String.Format("{0}: {1} {2}", ChangeLanguageForText("Overdue"), minOverdue, ChangeLanguageForText(If(minOverdue = 1, "minute", "minutes")))
                        ' Exit Try skips the remaining checks and goes straight to the formatting
                        ' after the Try block.
                        Exit Try
                    End If
                    Dim hourOverdue As Integer = DateDiff(DateInterval.Hour, taskFinish, today)
                    If hourOverdue < 24 Then
                        statusText = String.Format("{0}: {1} {2}", ChangeLanguageForText("Overdue"), hourOverdue, ChangeLanguageForText(If(hourOverdue = 1, "hour", "hours")))
                        Exit Try
                    End If
                    Dim dayOverdue As Integer = DateDiff(DateInterval.Day, taskFinish.Date, dateToday)
                    statusText = String.Format("{0}: {1} {2}", ChangeLanguageForText("Overdue"), dayOverdue, ChangeLanguageForText(If(dayOverdue = 1, "day", "days")))
                    Exit Try
                End If
            End If

            ' A future start wins over any finish date, so a task starting tomorrow and due next
            ' week shows "Starts: Tomorrow".
            If hasStartDate AndAlso dateToday < taskStart.Date Then
                'Start future
                Dim dayUntilStart As Integer = DateDiff(DateInterval.Day, dateToday, taskStart.Date)
                textTypeClass = " starts-text"
                If dayUntilStart = 1 Then
                    textTypeClass = " tomorrow-text"
                    statusText = ChangeLanguageForText("Starts: Tomorrow")
                Else
                    textTypeClass = " later-text"
                    ' The date is formatted with the current culture because no format provider is
                    ' passed.
                    statusText = String.Format("{0}: {1:MMM dd, yyyy}", ChangeLanguageForText("Starts"), taskStart)
                End If

            ElseIf hasFinishDate Then
                'Finish In future
                Dim dayUntilDue As Integer = DateDiff(DateInterval.Day, dateToday, taskFinish.Date)
                textTypeClass = " due-text"

                ' Reached only when the finish is today or later, because past finish dates
                ' returned as overdue above.
                If dayUntilDue = 0 Then
                    'Due today
                    If hasDeadlineTime Then
                        statusText = String.Format("{0} {1:hh:mm tt}", ChangeLanguageForText("Due: Today"), taskFinish)
                    Else
                        statusText = ChangeLanguageForText("Due: Today")
                    End If
                ElseIf dayUntilDue = 1 Then
                    textTypeClass = " tomorrow-text"
                    statusText = ChangeLanguageForText("Due: Tomorrow")
                Else
                    'Due in future
                    textTypeClass = " later-text"
                    statusText = String.Format("{0}: {1:MMM dd, yyyy}", ChangeLanguageForText("Due"), taskFinish)
                End If


            ElseIf hasStartDate AndAlso dateToday >= taskStart.Date Then
                'Start past
                textTypeClass = " started-text"
                ' Reached only when there is no finish date and the start is today or earlier.
                ' Example: start three days ago gives "Started: 3 days ago" with class
                ' "started-text".
                Dim dayAfterStart As Integer = DateDiff(DateInterval.Day, taskStart.Date, dateToday)
                If dayAfterStart = 0 Then
                    'Start today
                    textTypeClass = " starts-text"
                    statusText = ChangeLanguageForText("Started: Today")
                Else
                    'Started in past
                    statusText = String.Format("{0}: {1} {2}", ChangeLanguageForText("Started"), dayAfterStart, ChangeLanguageForText(If(dayAfterStart = 1, "day ago", "days ago")))
                End If
            Else
                'All empty nothing to display
                Return String.Empty
            End If

        Catch ex As Exception
            ' Any failure while building gives an empty badge, not a partial one.
            LogData(ex)
            Return String.Empty
        End Try

        If String.IsNullOrEmpty(statusText) Then Return String.Empty
        ' Trim removes the leading space kept in every class constant, giving for example
        ' class='status-text due-text'.
        Return String.Format("<span class='status-text {0}'><span class='dot'></span>{1}</span>", textTypeClass.Trim, statusText)

    End Function

    ''' <summary>
    ''' Convert the references users to actual user (eg assigned, followders)
    ''' </summary>
    ''' <param name="projectid"></param>
    ''' <param name="pTaskUserArg"></param>
    ''' <remarks></remarks>
    Public Shared Function ConvertFollowersToUsers(serverTaskID As Long,
                                                   projectName As String,
                                                   source As String,
                                                   projectID As Long,
                                                   Optional remoteServerID As Long = 0,
                                                   Optional ByRef usersWithName As List(Of String) = Nothing) As List(Of Long)

        ' Loads the user rows stored for this one task and passes them to the list overload.
        ' projectName is not used in the lookup. On an exception the function returns Nothing.
        Try

            Dim otaskuser As New OTProjectTaskUsers
            Dim pTaskUsers As List(Of OTProjectTaskUserArgs) = otaskuser.GetProjectTaskUsers(OTDB, {serverTaskID}, source, remoteServerID)

            Return ConvertFollowersToUsers(projectID, pTaskUsers, , remoteServerID, usersWithName)

        Catch ex As Exception
            LogData(ex)
        End Try


    End Function

    Public Shared Function ConvertFollowersToUsers(projectID As Long, pTaskUserArg As List(Of OTProjectTaskUserArgs),
                                                   Optional projectUsers As List(Of ProjectUserArg) = Nothing,
                                                   Optional remoteServerID As Long = 0,
                                                   Optional ByRef usersWithName As List(Of String) = Nothing) As List(Of Long)
        Try

            ' Delegates to the shared plugin library, passing the sync task object so it can
            ' resolve users. On an exception this wrapper returns Nothing.
            Return BELREDOR.Plugin.TaskActions.ConvertFollowersToUsers(I_SYNC_TASK, projectID, pTaskUserArg, projectUsers,
                                                                 remoteServerID, usersWithName)


        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Return the status of the project either closed or opened
    ''' </summary>
    ''' <param name="status">Status ID</param>
    ''' <returns>Return True if it is is closed else open</returns>
    ''' <remarks></remarks>
    Public Shared Function IsClosedStatus(status As String) As Int16
        ' Returns the bit form of whether the status equals "C", so 1 means closed. status must
        ' not be Nothing, because Equals is called on it.
        Return BELREDOR.Common.Func.CBit(status.Equals("C"))
    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub OpenTaskBoardWindow(Optional startup As Boolean = False)
        Try
            ' The calendar host is switched to month view on every call, before the board is
            ' created or shown.
            PLUGIN_HOST.SetCalendarMonthView(True)
            ' A board that was never made or has been disposed is created anew. A live one is
            ' brought up through its own method instead of creating a second form.
            If TASK_BOARD_FORM Is Nothing OrElse
            TASK_BOARD_FORM.IsDisposed Then
                TASK_BOARD_FORM = New TaskBoard
                TASK_BOARD_FORM.Show()
            Else
                TASK_BOARD_FORM.ShowTaskBoardWindow()
            End If

            ' At startup the board gets its tray icon and is hidden at once, so it exists without
            ' showing on screen.
            If startup Then
                TASK_BOARD_FORM.ShowTaskBoardTrayIcon(True)
                TASK_BOARD_FORM.Hide()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ChangeTaskType(mode As String, key As String)

        Dim pushedText As String = String.Empty

        ' Mode "C" means a chat room: the event carries "#" plus the room name. Any other mode is
        ' raised as "U" with "@" plus the user's name, or an empty text when the user cannot be
        ' found.
        If mode = "C" Then
            pushedText = String.Format("#{0}", UserServices.GetChatRoomName(key))
            TaskEventHandlers.RaiseChangeTaskType(PLUGIN_ID, "C", key, pushedText)
        Else
            Dim user = UserServices.GetUser(UserID(key))
            If user IsNot Nothing Then
                pushedText = String.Format("@{0}", user.Name)

            End If
            TaskEventHandlers.RaiseChangeTaskType(PLUGIN_ID, "U", key, pushedText)
        End If

    End Sub

    ''' <summary>
    ''' Save global variable to database
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SaveOTValues(Optional oldUserID As Long = 0)
        Try

            ' Saves the in-memory ot token, user ID and name as settings rows. SetOTValues reads
            ' the same three types back.
            Dim otSetting As New OTSettings()
            Dim otSeetingArgs As New List(Of OTSettingArgs)
            otSeetingArgs.Add(New OTSettingArgs With {.Type = "ot_token", .Value = OT_TOKEN})
            otSeetingArgs.Add(New OTSettingArgs With {.Type = "ot_user_id", .Value = CStr(OT_USER_ID)})
            otSeetingArgs.Add(New OTSettingArgs With {.Type = "ot_user_name", .Value = OT_NAME})

            ' The previous ot user ID is stored only when one is given, so a plain save leaves any
            ' earlier value in place.
            If oldUserID > 0 Then
                otSeetingArgs.Add(New OTSettingArgs With {.Type = "ot_old_user_id", .Value = oldUserID})
            End If

            otSetting.AddSettings(OTDB, otSeetingArgs)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Get OT values and assign to global variables
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SetOTValues()
        Try

            Dim otSetting As New OTSettings()
            ' Settings types that are missing come back as Nothing from FirstOrDefault, and the
            ' globals take that value.
            Dim settingsValues = otSetting.GetSettingValues(OTDB, {"ot_token", "ot_user_id", "ot_user_name"})

            If settingsValues Is Nothing OrElse
            settingsValues.Count = 0 Then Return


            OT_TOKEN = settingsValues.Where(Function(s) s.Type = "ot_token").Select(Function(s) s.Value).FirstOrDefault
            OT_USER_ID = settingsValues.Where(Function(s) s.Type = "ot_user_id").Select(Function(s) s.Value).FirstOrDefault
            OT_NAME = settingsValues.Where(Function(s) s.Type = "ot_user_name").Select(Function(s) s.Value).FirstOrDefault

            ' The sync object receives the values just loaded, so this must run after the three
            ' assignments above.
            SetOTValuesToSync()

            ' A user ID without a token is treated as a stale login and the globals are cleared.
            If String.IsNullOrEmpty(OT_TOKEN) AndAlso
            OT_USER_ID > 0 Then
                ClearOTValues()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Update the ot values to process sync task
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SetOTValuesToSync()
        Try
            ' Before the sync object exists there is nothing to update. SetOTValues calls this
            ' again once values are loaded.
            If I_SYNC_TASK Is Nothing Then Return


            I_SYNC_TASK.OTToken = OT_TOKEN
            I_SYNC_TASK.OTUserID = OT_USER_ID
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SaveOTLoginName(loginName As String)
        Try

            Dim otSetting As New OTSettings()
            ' The login name is stored on its own setting row, separate from the values
            ' SaveOTValues writes.
            otSetting.AddSetting(OTDB, "ot_login_name", loginName)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clear global ot variables and set back to the database
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub OTSignout()
        Try
            ' Order matters: clearing first means SaveOTValues writes the emptied values, so the
            ' store also reflects the sign-out before listeners and the Meeting plugin are told.
            ClearOTValues()
            SaveOTValues()
            TaskEventHandlers.RaiseOTSignout()

            SendReloadOTToMeeting()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Shared Sub SaveOTUrl(url As String)
        Try
            Dim otSetting As New OTSettings()
            Dim oldUrl = otSetting.GetSettingValue(OTDB, "ot_old_url")

            ' Nothing happens for an empty URL or an unchanged one. The first URL ever saved (old
            ' value empty) is just stored. Changing an existing URL also deletes every ot project
            ' and task under the ot sync keys and signs out if a user is logged in.
            If Not String.IsNullOrEmpty(url) AndAlso
                oldUrl <> url Then
                otSetting.AddSetting(OTDB, "ot_old_url", url)

                If Not String.IsNullOrEmpty(oldUrl) Then
                    Dim otProject As New OTProject
                    otProject.DeleteAll(OTDB, "ot", GetSyncKey("ot"), GetDeleteSyncKey("ot"))
                    If OT_USER_ID > 0 Then
                        OTSignout()
                    End If
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ProcessTaskNotification(oTaskArgs As List(Of OTProjectTaskArgs), source As String, remoteServerID As Long)

        Try
            Dim otUsers As New List(Of String)

            If source = "ot" Then

                ' Modifier and assignee IDs are merged and de-duplicated, so a user who is both
                ' appears once in the request.
                Dim userIDListTemp As List(Of Long) = oTaskArgs.Select(Function(t) t.ModifiedBy).ToList
                userIDListTemp.AddRange(oTaskArgs.Select(Function(t) t.AssigneeID).ToList)
                userIDListTemp = userIDListTemp.Distinct.ToList()

                Dim uniqueID = String.Format("TN_{0}", BELREDOR.Plugin.Func.GetUniqueAlphaNumericID)
                ToDoTask.Add(uniqueID, oTaskArgs)
                otUsers = SyncServer.GetOTOUMUsers(uniqueID, String.Join(",", userIDListTemp))
                ' Without a mapping no notification can be addressed, so the batch is not
                ' processed.
                If otUsers Is Nothing OrElse otUsers.Count = 0 Then Return
                ToDoTask.Remove(uniqueID)
            End If

            ProcessTaskNotification(oTaskArgs, source, otUsers, remoteServerID)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finds a status row first by ID and then by name. Both searches are limited to the same
    ''' remote server. An ID of zero or less skips the ID search, and Nothing comes back when the
    ''' list is missing or neither search matches.
    ''' </summary>
    Private Shared Function FindTaskStatusArg(oTaskStatusArgs As List(Of OTTaskStatusArgs), statusID As Long, statusName As String, remoteServerID As Long) As OTTaskStatusArgs
        Try
            If oTaskStatusArgs Is Nothing Then Return Nothing
            Dim oTasksStatus As OTTaskStatusArgs = Nothing

            If statusID > 0 Then
                oTasksStatus = oTaskStatusArgs.Where(
                    Function(s) s.TaskStatusId = statusID AndAlso
                                s.RemoteServerID = remoteServerID).FirstOrDefault
            End If

            If oTasksStatus Is Nothing AndAlso
            Not String.IsNullOrEmpty(statusName) Then
                oTasksStatus = oTaskStatusArgs.Where(
                    Function(s) s.TaskStatusName = statusName AndAlso
                                s.RemoteServerID = remoteServerID).FirstOrDefault
            End If

            Return oTasksStatus

        Catch ex As Exception
            LogData(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Process the task notification on ot or om
    ''' </summary>
    ''' <param name="oTaskArgs"></param>
    ''' <param name="source"></param>
    ''' <remarks></remarks>
    Public Shared Sub ProcessTaskNotification(oTaskArgs As List(Of OTProjectTaskArgs), source As String, otMapedUsers As List(Of String), Optional remoteServerID As Long = 0)
        Try

            ' Tasks from the "mt" and "le" sources are dropped before anything else, so the batch
            ' may become empty and end the call here.
            oTaskArgs = TrimToTaskSource(oTaskArgs)
            If oTaskArgs Is Nothing OrElse oTaskArgs.Count = 0 Then Return

            Dim taskSource As String = source
            'source - mt must be change to empty string in order to display operators in chatroom
            If taskSource = "mt" Then
                taskSource = String.Empty
            End If
            Dim strBuilderMobile As New StringBuilder
            Dim strBuilderHtml As New StringBuilder
            Dim strTaskList As New StringBuilder
            Dim strBuilderTaskList As New StringBuilder

            Dim otUser As UserInfo
            'task information changed
            Dim taskInfoChangedHtml As String
            Dim otTaskStatus As New OTTaskStatus
            ' The status list is loaded once for the whole batch and is searched for each task
            ' through FindTaskStatusArg.
            Dim otaskStatusArgs = otTaskStatus.GetTaskStatusList(OTDB, taskSource, remoteServerID)
            Dim oTaskStatusArg As OTTaskStatusArgs
            Dim newTaskStatusArg As OTTaskStatusArgs
            Dim notificationArgs As New List(Of NotificationUser)
            Dim currentUser = UserServices.GetCurrentUser
            Dim currentUserID As Long = currentUser.UserId
            Dim currentUserName As String = currentUser.Name
            ' Counts new tasks across the whole batch. Every user's "New Task" banner uses it to
            ' decide whether to add the plural "s".
            Dim newtCount As Int16 = 0
            Dim isOTTask As Boolean
            If source = "ot" Then
                isOTTask = True
            End If
            If otMapedUsers Is Nothing Then
                otMapedUsers = New List(Of String)
            End If


            For Each taskArg In oTaskArgs
                Dim assigneeId As Long = taskArg.AssigneeID
                Dim modifiedBy As Long = taskArg.ModifiedBy
                Dim createdBy As String = String.Empty
                Dim ntInfoClass As String = String.Empty
                Dim systemDefined As String = String.Empty

                Dim tStatusArg = FindTaskStatusArg(otaskStatusArgs, taskArg.TaskStatusID, taskArg.TaskStatus, taskArg.RemoteServerID)

                If tStatusArg IsNot Nothing Then
                    systemDefined = tStatusArg.SystemDefined
                End If

                ' For ot tasks the IDs are ot-side IDs and are reset to 0 until mapped. Each
                ' mapping entry is "localID||otID". Example: entry "42||7" with AssigneeID 7 gives
                ' local assignee 42, which is also stored in MapAssigneeID. The split check
                ' confirms the part after "||" equals the ID.
                If isOTTask Then
                    assigneeId = 0
                    modifiedBy = 0
                    Dim otUniqueUser = otMapedUsers.Where(Function(s) s.EndsWith(String.Format("||{0}", taskArg.AssigneeID))).Select(Function(mu) mu).FirstOrDefault

                    If Not String.IsNullOrEmpty(otUniqueUser) Then
                        Dim userAry = Split(otUniqueUser, "||")
                        If userAry(1) = taskArg.AssigneeID Then
                            assigneeId = userAry(0)
                            taskArg.MapAssigneeID = assigneeId
                        End If
                    End If

                    otUniqueUser = otMapedUsers.Where(Function(s) s.EndsWith(String.Format("||{0}", taskArg.ModifiedBy))).Select(Function(mu) mu).FirstOrDefault

                    If Not String.IsNullOrEmpty(otUniqueUser) Then
                        Dim userAry = Split(otUniqueUser, "||")
                        If userAry(1) = taskArg.ModifiedBy Then
                            modifiedBy = userAry(0)
                        End If
                    End If

                End If
                ' Changes made by the current user only update the open task group chat, and the
                ' task is then skipped. The one exception is a status change to a system status
                ' "C" or "R", which still produces a notification.
                If modifiedBy = currentUserID Then
                    Dim isClosedAndAssignUpdated As Boolean = False
                    If taskArg.IsAssigneeChanged Then
                        PLUGIN_HOST.UpdateInPluginGroupChat(ToGroupChatKey(taskArg.GroupChatKey), "Assignee", CStr(assigneeId), "")

                    ElseIf taskArg.IsStatusChagned Then
                        newTaskStatusArg = FindTaskStatusArg(otaskStatusArgs, taskArg.TaskStatusID, taskArg.TaskStatus, taskArg.RemoteServerID)
                        If newTaskStatusArg IsNot Nothing Then
                            PLUGIN_HOST.UpdateInPluginGroupChat(ToGroupChatKey(taskArg.GroupChatKey), "Status", newTaskStatusArg.TaskStatusName, newTaskStatusArg.BgColor)

                            Select Case newTaskStatusArg.SystemDefined
                                Case "C", "R"
                                    isClosedAndAssignUpdated = True
                            End Select
                        End If
                    End If

                    If Not isClosedAndAssignUpdated Then Continue For
                End If

                ' An ot modifier without a mapping is attributed to the current user.
                If modifiedBy = 0 AndAlso isOTTask Then
                    modifiedBy = currentUserID
                End If

                taskInfoChangedHtml = String.Empty
                Dim projectName As String = String.Empty

                'Get the project name for the task
                If Not isOTTask Then
                    projectName = taskArg.ProjectName
                End If
                If projectName Is Nothing Then projectName = String.Empty

                'get the name of the assignee
                If Not isOTTask AndAlso assigneeId > 0 AndAlso remoteServerID = 0 Then
                    otUser = UserServices.GetUser(assigneeId)
                    If otUser IsNot Nothing Then
                        taskArg.AssigneeName = otUser.Name
                    End If
                End If

                'If assign to is not available but modified user is available
                If remoteServerID > 0 AndAlso String.IsNullOrEmpty(projectName) Then
                    modifiedBy = currentUserID
                    createdBy = taskArg.CreatedByName
                    If taskArg.ModifiedBy = taskArg.CreatedBy Then
                        otUser = UserServices.GetUserByName(taskArg.CreatedByName)
                        If otUser IsNot Nothing Then
                            modifiedBy = otUser.UserId
                            createdBy = String.Empty
                        End If
                    End If
                End If

                ' The task name is HTML-encoded in place on the caller's object, because it is
                ' embedded unescaped in the HTML below.
                taskArg.TaskName = HttpHtmlEncode(taskArg.TaskName)


                ' The body text follows a fixed precedence: new task, then assignee changed, then
                ' assignee changed while the task is unavailable, then status changed. Only the
                ' first matching flag is used.
                If taskArg.IsNewTask Then
                    taskInfoChangedHtml = String.Format("<b>{0}</b>", taskArg.TaskName)
                    newtCount += 1
                ElseIf taskArg.IsAssigneeChanged Then
                    If String.IsNullOrEmpty(taskArg.Source) Then
                        taskInfoChangedHtml = taskArg.TaskName
                    Else
                        'ot notifications
                        taskInfoChangedHtml = taskArg.TaskName
                    End If
                ElseIf taskArg.IsAssigneeChangedAndTaskNotAvailable Then
                    taskInfoChangedHtml = taskArg.TaskName
                ElseIf taskArg.IsStatusChagned Then
                    ' A blank old or new status is shown and looked up as "Open".
                    If String.IsNullOrEmpty(taskArg.OldStatus) Then
                        taskArg.OldStatus = "Open"
                    End If


                    If String.IsNullOrEmpty(taskArg.TaskStatus) Then
                        taskArg.TaskStatus = "Open"
                    End If

                    ' The old status is found by name only (ID 0). The new one is found by ID and
                    ' then by name, so renamed statuses can still match on ID.
                    oTaskStatusArg = FindTaskStatusArg(otaskStatusArgs, 0, taskArg.OldStatus, taskArg.RemoteServerID)
                    newTaskStatusArg = FindTaskStatusArg(otaskStatusArgs, taskArg.TaskStatusID, taskArg.TaskStatus, taskArg.RemoteServerID)

                    Dim oldTstatusBgColor As String = "transparent"
                    Dim oldTstatusTxtColor As String = "inherit"
                    Dim newTstatusBgColor As String = "transparent"
                    Dim newTstatusTxtColor As String = "inherit"


                    If oTaskStatusArg IsNot Nothing Then
                        oldTstatusBgColor = oTaskStatusArg.BgColor
                        oldTstatusTxtColor = oTaskStatusArg.TextColor
                    End If

                    If newTaskStatusArg IsNot Nothing Then
                        newTstatusBgColor = newTaskStatusArg.BgColor
                        newTstatusTxtColor = newTaskStatusArg.TextColor
                    End If

                    ' Both status labels are coloured from their status rows and fall back to
                    ' transparent and inherit when a row is missing. Every inserted value is
                    ' HTML-encoded.
                    taskInfoChangedHtml = String.Format("{0} status changed from <label style='white-space: nowrap;padding:2px 5px;border-radius:3px;background-color:{3};color:{5};display: inline-block;'>{1}</label> to <label style='white-space: nowrap;padding:2px 5px;border-radius:3px;background-color:{4};color:{6};'>{2}</label>",
                                                        taskArg.TaskName, EncodeHtmlText(taskArg.OldStatus), EncodeHtmlText(taskArg.TaskStatus), EncodeHtmlText(oldTstatusBgColor), EncodeHtmlText(newTstatusBgColor), EncodeHtmlText(oldTstatusTxtColor), EncodeHtmlText(newTstatusTxtColor))

                End If

                Dim html As String = GetTaskNotificationHtml(taskArg.ServerTaskID, "Task", taskInfoChangedHtml,
                                                             source, taskArg.FinishDate, taskArg.AssigneeName,
                                                             taskArg.ProjectName, taskArg.ModifiedDate,
                                                             modifiedBy, taskArg.IsNewTask, projectName, ntInfoClass,
                                                             taskArg.IsAssigneeChangedAndTaskNotAvailable,
                                                             taskArg.TaskPriority,
                                                             remoteServerID,
                                                             taskArg.Description,
                                                             taskArg.IsWorkflow,
                                                             taskArg
                                                             )

                ' New tasks go into different positional slots of AddNotificationUser, which
                ' decides the banner each ends up under. The slot depends on whether the task was
                ' created today and has an assignee, and otherwise on whether it is assigned to
                ' the current user.
                If taskArg.IsNewTask Then

                    If taskArg.CreatedDate.Date = Now.Date Then

                        If assigneeId > 0 Then
                            BELREDOR.Plugin.TaskActions.AddNotificationUser(notificationArgs, modifiedBy, projectName, html,
                                                , , , , , , , remoteServerID, createdBy, taskArg.GroupChatKey, systemDefined, taskArg, True)
                        Else
                            BELREDOR.Plugin.TaskActions.AddNotificationUser(notificationArgs, modifiedBy, projectName,
                                                , , , , , html, , , remoteServerID, createdBy, taskArg.GroupChatKey, systemDefined, taskArg, True)
                        End If

                    ElseIf assigneeId = currentUserID Then
                        BELREDOR.Plugin.TaskActions.AddNotificationUser(notificationArgs, modifiedBy, projectName, , , , , , , html, , remoteServerID, createdBy, taskArg.GroupChatKey, systemDefined, taskArg, True)

                    Else
                        BELREDOR.Plugin.TaskActions.AddNotificationUser(notificationArgs, modifiedBy, projectName, , , , , , , , html, remoteServerID, createdBy, taskArg.GroupChatKey, systemDefined, taskArg, True)

                    End If


                ElseIf taskArg.IsStatusChagned Then

                    ' After queueing the status notice, an open group chat for the task gets the
                    ' new status name and colour.
                    BELREDOR.Plugin.TaskActions.AddNotificationUser(notificationArgs, modifiedBy, projectName, , html, , , , , , , remoteServerID, createdBy, taskArg.GroupChatKey, systemDefined, taskArg, True)
                    If newTaskStatusArg IsNot Nothing Then
                        PLUGIN_HOST.UpdateInPluginGroupChat(ToGroupChatKey(taskArg.GroupChatKey), "Status", newTaskStatusArg.TaskStatusName, newTaskStatusArg.BgColor)
                    End If
                ElseIf taskArg.IsAssigneeChanged Then
                    BELREDOR.Plugin.TaskActions.AddNotificationUser(notificationArgs, modifiedBy, projectName, , , html, , , , , , remoteServerID, createdBy, taskArg.GroupChatKey, systemDefined, taskArg, True)
                    PLUGIN_HOST.UpdateInPluginGroupChat(ToGroupChatKey(taskArg.GroupChatKey), "Assignee", CStr(taskArg.AssigneeID), "")
                ElseIf taskArg.IsAssigneeChangedAndTaskNotAvailable Then
                    BELREDOR.Plugin.TaskActions.AddNotificationUser(notificationArgs, modifiedBy, projectName, , , , , html, , , , remoteServerID, createdBy, taskArg.GroupChatKey, systemDefined, taskArg, True)
                End If

            Next

            ' One chat message is built for each collected NotificationUser, and all of them are
            ' sent together at the end.
            If notificationArgs.Count > 0 Then


                Dim myServerIp As String = UserServices.GetCurrentUser.JKey.Server
                Dim currDId As Jid = UserServices.GetCurrentUser.JKey
                Dim str As New StringBuilder
                Dim msgs As New Queue(Of client.Message)

                Dim userName As String
                Dim userAvatarPath As String
                ' The current user's numeric ID is read from the JID user part. A non-numeric
                ' value throws and the whole send is logged and dropped.
                Dim me1UserID As Long = CLng(currDId.User)


                For Each nUser In notificationArgs
                    userName = String.Empty
                    userAvatarPath = String.Empty
                    otUser = Nothing
                    Dim msg As New client.Message
                    Dim rKey As String

                    ' A user ID of zero stands for the current user.
                    If nUser.UserID = 0 Then nUser.UserID = me1UserID

                    'user for own chatroom
                    If Not String.IsNullOrEmpty(nUser.RoomKey) Then
                        'prepare for room chat key
                        rKey = nUser.RoomKey

                        msg.SetAttribute("chatroom", 1)
                        msg.Type = client.MessageType.GroupChat
                        If remoteServerID > 0 Then
                            Dim chatRoomUsers As List(Of ChatRoomUserInfo) = UserServices.GetChatRoomFullUserList(nUser.RoomKey)
                            If chatRoomUsers IsNot Nothing Then
                                userName = chatRoomUsers.Where(Function(ru) ru.ServerUserID = nUser.UserID).Select(Function(ru) ru.UserDisplayName).FirstOrDefault
                            End If
                        End If

                        'User for task groupchat
                    ElseIf Not String.IsNullOrEmpty(nUser.GroupChatKey) Then
                        rKey = BELREDOR.Plugin.TaskActions.ToGroupChatKey(nUser.GroupChatKey)
                        msg.Type = client.MessageType.GroupChat
                    Else
                        rKey = BELREDOR.Plugin.TaskActions.MakeUserKey(nUser.UserID)
                        msg.Type = client.MessageType.Chat
                    End If

                    ' Own messages are styled as "my-message". For remote, non-room notices the
                    ' creator name decides this, so a different name marks the message as another
                    ' user's.
                    Dim isOwnUser As Boolean = nUser.UserID.Equals(currentUserID)

                    ' Where the name comes from: outside rooms it is the creator name for remote
                    ' tasks and the local user name otherwise. Inside rooms the local user is used
                    ' only when the room's member list gave no name.
                    If String.IsNullOrEmpty(nUser.RoomKey) Then
                        If remoteServerID > 0 Then
                            userName = nUser.CreatedByName

                            If currentUserName <> userName Then isOwnUser = False
                        Else
                            otUser = UserServices.GetUser(nUser.UserID)
                            If otUser IsNot Nothing Then
                                userName = otUser.Name
                            End If
                        End If
                    ElseIf String.IsNullOrEmpty(userName) Then
                        otUser = UserServices.GetUser(nUser.UserID)
                        If otUser IsNot Nothing Then
                            userName = otUser.Name
                        End If
                    End If

                    str.Append("<div class='sep'></div>")

                    str.AppendFormat("<div id='task_{1}' class='message {0} nobg'>",
                                                IIf(isOwnUser, "my-message", "other-message"), nUser.ServerTaskID)


                    If Not String.IsNullOrEmpty(userName) Then
                        ' The compact and normal layouts differ only in markup. Both show the
                        ' avatar only for group chats and stamp the current time, not the change
                        ' time.
                        If PLUGIN_HOST.GetCompactChatView Then
                            Dim marginStyle As String = String.Empty

                            str.Append("<div class='name-container'>")
                            If msg.Type = client.MessageType.GroupChat Then
                                userAvatarPath = UserServices.GetUserPhotoPath(otUser, userName)
                                str.AppendFormat("<div class='uphoto'><img src=""{0}"" class='middle' /></div>",
                                                            userAvatarPath)
                                marginStyle = "margin-bottom:15px;"
                            End If

                            str.AppendFormat("<span class='{1}' style='{2}'>{0}</span><span class='msg_time margin-left-10'>{3}</span>",
                                                        EncodeHtmlText(userName),
                                                        IIf(isOwnUser, "currentusernickname", "nickname"),
                                                        marginStyle,
                                                        ToFullDateTimeFormat(Now)
                                                        )

                            str.Append("</div>")
                        Else

                            If msg.Type = client.MessageType.GroupChat Then
                                userAvatarPath = UserServices.GetUserPhotoPath(otUser, userName)
                                str.AppendFormat("<div class='uphoto'><img src=""{0}"" class='middle' /></div>",
                                                            userAvatarPath)
                            End If

                            str.AppendFormat("<div class='message-data {1}'><span class='message-data-name'>{0}</span><span class='message-data-time margin-left-10'>{2}</span></div>", EncodeHtmlText(userName),
                                                        IIf(isOwnUser, "align-right", ""), ToFullDateTimeFormat(Now))

                        End If

                    End If


                    ' Each non-empty HTML bucket adds its own banner and content, in a fixed
                    ' order, so one message can hold several kinds of change.
                    If nUser.NewTasksHtml.Length > 0 Then
                        str.AppendFormat("<div class='notify-banner'>" & ChangeLanguageForText("New Task") & "{0}</div>", IIf(newtCount > 1, "s", ""))
                        str.Append(nUser.NewTasksHtml.ToString)

                    End If

                    If nUser.NewTaskAddedHtml.Length > 0 Then
                        str.Append("<div class='notify-banner'>" & ChangeLanguageForText("Task Added") & "</div>")
                        str.Append(nUser.NewTaskAddedHtml.ToString)
                    End If

                    If nUser.NewTaskAssignedHtml.Length > 0 Then
                        str.Append("<div class='notify-banner'>" & ChangeLanguageForText("Task Assigned") & "</div>")
                        str.Append(nUser.NewTaskAssignedHtml.ToString)
                    End If

                    If nUser.NewTaskFollowerHtml.Length > 0 Then
                        str.Append("<div class='notify-banner'>" & ChangeLanguageForText("Task Follower") & "</div>")
                        str.Append(nUser.NewTaskFollowerHtml.ToString)
                    End If

                    If nUser.AssigneeHtml.Length > 0 Then
                        str.Append("<div class='notify-banner'>" & ChangeLanguageForText("Task Assignee Changed") & "</div>")
                        str.Append(nUser.AssigneeHtml.ToString)
                    End If

                    If nUser.AssigneeAndTaskNotAvailableHtml.Length > 0 Then
                        str.Append("<div class='notify-banner'>" & ChangeLanguageForText("Task Assignee Changed") & "</div>")
                        str.Append(nUser.AssigneeAndTaskNotAvailableHtml.ToString())
                    End If

                    If nUser.StatusTaskHtml.Length > 0 Then
                        ' The status banner depends on the new status's system code. "P" reads as
                        ' a review request for the task creator and a waiting notice for others.
                        ' "C" and "R" become Approved or Rejected only when approval was requested
                        ' and the assignee is not the creator. Otherwise the generic title is
                        ' kept.
                        Dim notifcationTitle As String = "Task Status Changed"
                        If nUser.oTaskArg IsNot Nothing Then
                            Select Case nUser.StatusSystemDefined
                                Case "P"
                                    If nUser.oTaskArg.CreatedBy = currentUserID Then
                                        notifcationTitle = "Review Task for Approval"
                                    Else
                                        notifcationTitle = "Task Waiting for Approval"
                                    End If
                                Case "C"
                                    If nUser.oTaskArg.IsApprovalRequested AndAlso
                                    nUser.oTaskArg.AssigneeID <> nUser.oTaskArg.CreatedBy Then
                                        notifcationTitle = "Task Approved"
                                    End If
                                Case "R"
                                    If nUser.oTaskArg.IsApprovalRequested AndAlso
                                        nUser.oTaskArg.AssigneeID <> nUser.oTaskArg.CreatedBy Then
                                        notifcationTitle = "Task Rejected"
                                    End If
                            End Select
                        End If

                        str.AppendFormat("<div class='notify-banner'>{0}</div>", ChangeLanguageForText(notifcationTitle))
                        str.Append(nUser.StatusTaskHtml.ToString)
                    End If

                    If nUser.ProgressHtml.Length > 0 Then
                        str.Append("<div class='notify-banner'>" & ChangeLanguageForText("Task Progress Changed") & "</div>")
                        str.Append(nUser.ProgressHtml.ToString)
                    End If

                    str.Append("</div>")
                    str.Append("<div class='sep'></div>")

                    ' The task's server ID becomes the message ID when a task is attached.
                    ' Otherwise a fresh unique ID is used.
                    If nUser.oTaskArg IsNot Nothing Then
                        msg.Id = nUser.oTaskArg.ServerTaskID
                    Else
                        msg.Id = BELREDOR.Common.Func.GetUniqueAlphaNumericID
                    End If

                    msg.Body = str.ToString
                    msg.SetAttribute("apititle", "Task")
                    ' The message is addressed to the current user and marked as coming from the
                    ' chosen room, chat or user key. The attributes mark it as a task notification
                    ' for the host.
                    msg.To = currDId
                    msg.From = New Jid(rKey)
                    msg.SetAttribute("notify", "1")
                    msg.SetAttribute("otr", 1)
                    msg.SetAttribute("alert", 1)
                    msg.SetAttribute("task", 1)
                    msg.SetAttribute("deletenotify", 1)
                    msgs.Enqueue(msg)
                    ' The builder is reused for the next user, so it must be cleared here or the
                    ' bodies would pile up.
                    str.Clear()

                Next

                If msgs.Count > 0 Then
                    PLUGIN_HOST.SendMessage(msgs)
                End If

            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Provides task html for notitification
    ''' </summary>
    ''' <param name="apiTitle"></param>
    ''' <param name="body"></param>
    ''' <param name="dueDate"></param>
    ''' <param name="assignee"></param>
    ''' <param name="project"></param>
    ''' <param name="modifiedDate"></param>
    ''' <param name="isNewTask"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTaskNotificationHtml(serverTaskID As Long, apiTitle As String, body As String, source As String, dueDate As DateTime, assignee As String, project As String, modifiedDate As DateTime, modifiedBy As Long, isNewTask As Boolean, assingeeRoom As String, Optional perCentageCompleted As String = "", Optional isAssigneeChangedAndTaskNotAvailable As Boolean = False, Optional tPriority As Int16 = Nothing, Optional remoteServerID As Long = Nothing, Optional description As String = "", Optional isWorkflow As Boolean = False, Optional oTaskArg As OTProjectTaskArgs = Nothing) As String



        ' Builds one task card. The name line is clickable unless the task is unavailable, and it
        ' is followed by optional due date, percentage, description, assignee, project and a
        ' status or creator section. On an exception the function returns Nothing.
        Try
            Dim priorityString As String = String.Empty
            Dim workflowString As String = String.Empty
            Dim isOt As Boolean = IsOTTask(source)
            Dim createdByHtml As String = String.Empty


            ' ot and non-ot tasks use different priority enums, so "high" is checked against the
            ' one that matches the source.
            If (Not isOt AndAlso tPriority = TaskPriority.High) OrElse (isOt AndAlso tPriority = OTTaskPriority.High) Then
                priorityString = String.Format("<img src=""{0}"" />", HtmlHelper.EmbedImageToSourcePath(My.Resources.priority, "priority.png"))
            End If

            Dim taskClick As String = String.Format("onclick=""window.external.OpenEvent('{0}','{1}','{2}', '{3}')""", "Meeting", serverTaskID, source, remoteServerID)

            Dim strHtml As New StringBuilder
            strHtml.Append("<div class='notify_container notify-task'>")
            strHtml.AppendFormat("<div class='notify-detail' {0}>", IIf(isAssigneeChangedAndTaskNotAvailable, "style='cursor:default;'", ""))


            If isWorkflow Then
                Dim wflowpath = PLUGIN_HOST.GetEmbedImageToSourcePath("workflow_coll", "workflow_coll.png")
                workflowString = String.Format("<div id='task-wf' class='task-wf'><img src='{0}'></div>", wflowpath)
            End If

            strHtml.AppendFormat("<div class='notify-taskname' {4}>{3}{1}{0}<div class='msg_time'>{2}</div></div>", body, priorityString,
                                 ToFullDateTimeFormat(modifiedDate), workflowString, IIf(Not isAssigneeChangedAndTaskNotAvailable, taskClick, ""))
            ' Dates with Year <= 1900 count as unset and hide the due block. The date is written
            ' with DateTime's default formatting.
            If dueDate.Year > 1900 Then
                strHtml.AppendFormat("<div class='notify-caption'>{0}</div>", ChangeLanguageForText("Due Date"))
                strHtml.AppendFormat("<div class='notify-text'>{0}</div>", dueDate)
            End If

            If Not String.IsNullOrEmpty(perCentageCompleted) Then
                strHtml.AppendFormat("<div class='notify-caption'>{0}</div>", ChangeLanguageForText("Percentage Completed"))
                strHtml.AppendFormat("<div class='notify-text'>{0}%</div>", perCentageCompleted)
            End If

            If Not String.IsNullOrEmpty(description) Then
                strHtml.AppendFormat("<div class='notify-caption stacked-cap'>{0}</div>", ChangeLanguageForText("Description"))
                ' The description is trimmed and encoded. The white-space-pre class keeps its line
                ' breaks visible.
                strHtml.AppendFormat("<div class='notify-text white-space-pre'>{0}</div>", BELREDOR.Common.HttpHtmlEncode(description.Trim))
            End If

            If Not String.IsNullOrEmpty(assignee) Then
                ' The assignee is looked up by display name only to get a photo. A Nothing user
                ' still passes the name to GetUserPhotoPath.
                Dim otAssigneeUser As UserInfo = UserServices.GetUserByName(assignee)
                strHtml.AppendFormat("<div class='notify-caption'>{0}</div>", ChangeLanguageForText("Assignee"))
                strHtml.AppendFormat("<div class='notify-text notify-assignee'><img class='middle' src=""{1}"">{0}</div>",
                                                    EncodeHtmlText(assignee), UserServices.GetUserPhotoPath(otAssigneeUser, assignee))
            End If

            If oTaskArg IsNot Nothing Then
                Dim otCreatedByUser As UserInfo = Nothing
                Dim createdBy As String = oTaskArg.CreatedByName
                ' Only local, non-ot tasks resolve the creator from the user list. The current
                ' user is shown as "Me". Other tasks keep CreatedByName.
                If oTaskArg.RemoteServerID = 0 AndAlso Not IsOTTask(oTaskArg.Source) Then
                    otCreatedByUser = UserServices.GetUser(oTaskArg.CreatedBy)

                    If otCreatedByUser IsNot Nothing Then
                        createdBy = otCreatedByUser.Name
                    End If

                    If oTaskArg.CreatedBy = UserServices.GetCurrentUserID Then
                        createdBy = "Me"
                    End If
                End If

                ' The creator block is prepared here but appended further down, and only in the
                ' branches that choose to show it.
                If otCreatedByUser IsNot Nothing OrElse Not String.IsNullOrWhiteSpace(createdBy) Then
                    Dim userAvatarPath As String = UserServices.GetUserPhotoPath(otCreatedByUser, createdBy)
                    createdByHtml = String.Format("<div class='notify-caption'>{0}</div>", ChangeLanguageForText("Created By"))
                    createdByHtml &= String.Format("<div class='notify-text notify-assignee'><img class='middle' src=""{1}"">{0}</div>",
                                         EncodeHtmlText(createdBy), userAvatarPath)
                End If
            End If

            ' The project line appears only when assingeeRoom is empty. With no source the project
            ' is a chat room key, and its name and photo come from the room; an unknown room hides
            ' the line. With a source, the ot icon is shown next to the project text.
            If Not String.IsNullOrEmpty(project) AndAlso String.IsNullOrEmpty(assingeeRoom) Then
                'normal project display project itself
                Dim pName As String = project
                Dim photoPath As String = String.Empty
                If String.IsNullOrEmpty(source) Then
                    Dim chatRoom As ChatRoomInfo = UserServices.GetChatRoom(project)
                    If chatRoom IsNot Nothing Then
                        pName = chatRoom.ChatRoomName
                        photoPath = chatRoom.PhotoPath
                    Else
                        pName = String.Empty
                    End If
                Else
                    'ot should always display its icon regardless if they are assign to a project or not
                    photoPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.ot_25_g, "ot_25_g.png")
                End If

                If Not String.IsNullOrEmpty(pName) Then
                    strHtml.AppendFormat("<div class='notify-project'><img src='{0}' /> {1}</div>", photoPath, EncodeHtmlText(pName))
                End If

            End If

            ' Status changes get an extra section based on the new status row, read fresh from
            ' OTDB. If that row is missing, nothing is appended, including the creator block.
            If oTaskArg IsNot Nothing AndAlso oTaskArg.IsStatusChagned Then
                Dim taskStatusArg As OTTaskStatusArgs = (New OTTaskStatus).GetTaskStatus(OTDB, oTaskArg.TaskStatusID, remoteServerID)
                Dim thumbsUpPath As String = (PLUGIN_HOST.GetEmbedImageToSourcePath("thumbs_up", "thumbs_up.png"))
                Dim thumbsDownPath As String = (PLUGIN_HOST.GetEmbedImageToSourcePath("thumbs_down", "thumbs_down.png"))
                Dim thumbsUpFilledPath As String = (PLUGIN_HOST.GetEmbedImageToSourcePath("thumbs_up_fill", "thumbs_up_fill.png"))
                Dim thumbsDownFilledPath As String = (PLUGIN_HOST.GetEmbedImageToSourcePath("thumbs_down_fill", "thumbs_down_fill.png"))
                Dim plusImgPath As String = (PLUGIN_HOST.GetEmbedImageToSourcePath("plus_b_18", "plus_b_18.png"))
                Dim myId As Long = BELREDOR.User.UserServices.GetCurrentUserID

                If taskStatusArg IsNot Nothing Then
                    ' When the task is waiting for approval ("P"), its creator is the current
                    ' user, and the current user is not the assignee, Approve and Reject buttons
                    ' are added. Each calls the page's updatetaskstatus script with the task ID,
                    ' source, action, message, filled icon and remote server ID.
                    If taskStatusArg.SystemDefined = "P" AndAlso
                        oTaskArg.CreatedBy = myId AndAlso
                        oTaskArg.AssigneeID <> myId Then
                        strHtml.Append(createdByHtml)
                        strHtml.Append("<div class='notify-buttons'>")
                        strHtml.AppendFormat("<button class='btn btn-xs btn-success' style='display: inline;' onclick=""javascript: updatetaskstatus({2}, '{3}', '{4}', '{5}', '{6}', {7}, event);""><img src='{1}' /> {0}</button>",
                                                      ChangeLanguageForText("Approve"),
                                                      thumbsUpPath,
                                                      oTaskArg.ServerTaskID,
                                                      oTaskArg.Source,
                                                      "Approve",
                                                      ChangeLanguageForText("Task Request Approved"),
                                             thumbsUpFilledPath, oTaskArg.RemoteServerID
                                             )
                        strHtml.AppendFormat("<button class='btn btn-xs btn-danger margin-left-5' onclick=""javascript: updatetaskstatus({2}, '{3}', '{4}', '{5}', '{6}', {7}, event);"" ><img src='{1}' />{0}</button>",
                                                    ChangeLanguageForText("Reject"),
                                                    thumbsDownPath,
                                                    oTaskArg.ServerTaskID,
                                                    oTaskArg.Source,
                                                    "Reject",
                                                    ChangeLanguageForText("Task Request Rejected"),
                                         thumbsDownFilledPath, oTaskArg.RemoteServerID
                                         )
                        strHtml.Append("</div>")
                    ElseIf oTaskArg.OldStatusType = "P" Then
                        Dim approveRejectCaption As String = String.Empty
                        Select Case taskStatusArg.SystemDefined
                            Case "C"
                                approveRejectCaption = ChangeLanguageForText("Approved By")
                            Case "R"
                                approveRejectCaption = ChangeLanguageForText("Rejected By")
                        End Select
                        If Not String.IsNullOrEmpty(approveRejectCaption) Then
                            Dim resUser As String
                            Dim resUserObj As UserInfo = Nothing
                            If oTaskArg.RemoteServerID > 0 Then
                                resUser = oTaskArg.CreatedByName
                            Else
                                resUserObj = UserServices.GetUser(oTaskArg.CreatedBy)
                                If resUserObj IsNot Nothing Then
                                    resUser = resUserObj.Name
                                End If
                            End If

                            Dim approverRejectAvatarPath = UserServices.GetUserPhotoPath(resUserObj, resUser)
                            strHtml.AppendFormat("<div class='notify-caption'>{0}</div>", approveRejectCaption)
                            strHtml.AppendFormat("<div class='notify-text notify-assignee'><img class='middle' src=""{1}"">{0}</div>",
                                                    EncodeHtmlText(resUser), approverRejectAvatarPath)
                        End If
                    Else
                        strHtml.Append(createdByHtml)
                    End If
                End If
            Else
                strHtml.Append(createdByHtml)
            End If

            strHtml.Append("</div>")
            strHtml.Append("</div>")

            ' The two closing divs match the container and detail divs opened at the start.
            Return strHtml.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    Public Shared Sub OTRefresh()
        Try
            'remove all projects and tasks
            'reload all projects and 
            Dim oProject As New OTProject
            ' Every non-zero remote server ID in the local tasks adds its sync key, so its data is
            ' deleted together with the local and ot data.
            Dim remoteServerIDs As List(Of Long) = (New OTProjectTask).GetRemoteServerIDs(OTDB)
            Dim dictionarySyncKeys As New List(Of String)
            If remoteServerIDs.Count > 0 Then
                For Each id In remoteServerIDs
                    If id <> 0 Then
                        dictionarySyncKeys.Add(GetSyncKey(String.Empty, id))
                    End If
                Next
            End If
            ' Deletes all projects and tasks under the local, ot and remote sync keys, tells
            ' listeners to refresh, and then requests everything again from the server.
            oProject.DeleteAll(OTDB, GetSyncKey(String.Empty, 0), GetSyncKey("ot"), GetDeleteSyncKey(String.Empty, 0), GetDeleteSyncKey("ot"), dictionarySyncKeys)
            TaskEventHandlers.RaiseRefreshTasks()
            RequestEventsAsFile()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub CloseDiscussionChat(aTaskID() As Long, source As String, Optional remoteServerID As Long = 0)
        Try
            ' Delegates closing the task discussion chats to the shared plugin library for the
            ' given task IDs and source.
            BELREDOR.Plugin.TaskActions.CloseDiscussionChat(PLUGIN_HOST, OTDB, aTaskID, source)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    Public Shared Sub UpdateSyncStatus(status As String)
        BELREDOR.Plugin.TaskEventHandlers.RaiseUpdateSyncStatus(status)
    End Sub


    Public Shared Sub AutoCreateTask(ByVal msg As BELREDOR.Packet.protocol.client.Message)

        Try


            ' The message body becomes the task name, and the initial status is the status whose
            ' system code is "O" for the local server.
            Dim strName As String = msg.Body, strDescription As String = strName, otName As String = String.Empty, projectName As String = msg.GetAttribute("projectname"), statusID As Long = (New OTTaskStatus).GetTaskStatusID(OTDB, "O", String.Empty, 0)


            Dim followers As String = String.Empty, source As String = String.Empty, remoteServerId As Long
            Dim parentKey As String = msg.GetAttribute("parentkey")
            Dim isChatRoom As Boolean = msg.HasAttribute("chatroom")

            Dim currentUserID As Long = BELREDOR.User.UserServices.GetCurrentUserID
            Dim assigneeID As Long = currentUserID
            Dim assigneeKey As String

            If msg.HasAttribute("rsid") Then
                ' An "rsid" that fails to parse leaves 0, so the task is created locally. A valid
                ' remote ID also switches the open status to that server's "O" status.
                Long.TryParse(msg.GetAttribute("rsid"), remoteServerId)
                If remoteServerId > 0 Then statusID = (New OTTaskStatus).GetTaskStatusID(OTDB, "O", String.Empty, remoteServerId)
            End If

            If projectName Is Nothing Then projectName = String.Empty

            'Check if there is assigneeid and project available
            'Create a notification if there is a missing project assign
            strName = Left(strName, 250)
            If strName = strDescription Then strDescription = String.Empty

            ' The task is assigned to the message recipient. The sender becomes the assignee key,
            ' set to "0" when sender and recipient are the same user, and replaced by "project||C"
            ' when the message names a project.
            assigneeID = msg.To.User

            assigneeKey = msg.From.User
            If Val(assigneeKey) = assigneeID Then
                assigneeKey = 0
            End If

            If Not String.IsNullOrEmpty(projectName) Then
                assigneeKey = String.Format("{0}||C", projectName)
            End If


            Dim assigneeUser As UserInfo = UserServices.GetUser(assigneeID)
            Dim followerUser As UserInfo = UserServices.GetCurrentUser()

            If assigneeUser IsNot Nothing Then otName = assigneeUser.Name


            Dim sourceType As Int16 = 1
            If IsOTTask(source) Then sourceType = 2

            ' Remove-then-add keeps exactly one subscription however many adds are in flight. The
            ' counter records how many replies OnAddResponse should still expect before detaching.
            SyncLock _addResponseLock
                RemoveHandler TaskEventHandlers.AddResponse, AddressOf OnAddResponse
                AddHandler TaskEventHandlers.AddResponse, AddressOf OnAddResponse
                _pendingAddResponses += 1
            End SyncLock
            Dim taskID As Long = 0
            ' taskID 0 and the "1900-01-01" end date mark the task as new and undated. The reply
            ' comes back through the AddResponse event, not through this call.
            SyncServer.AddTask(currentUserID, taskID, source, strName, "", "", statusID, assigneeID, assigneeKey,
                               0, projectName, 0,
                               sourceType,
                               strDescription, 0, followers, otName, "1900-01-01", remoteServerId)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Handles the reply to an AutoCreateTask request. The counter is updated first, so the handler
    ''' detaches once every outstanding add has been answered, even when this reply failed.
    ''' </summary>
    Private Shared Sub OnAddResponse(success As Boolean, pTaskArg As PostTaskArg, errorMessage As String)
        Try
            ' The handler removes itself once every pending request has had its reply.
            SyncLock _addResponseLock
                If _pendingAddResponses > 0 Then _pendingAddResponses -= 1
                If _pendingAddResponses = 0 Then
                    RemoveHandler TaskEventHandlers.AddResponse, AddressOf OnAddResponse
                End If
            End SyncLock


            ' Only successful adds notify the creator. A task in a project is posted into that
            ' project's room; otherwise it is posted into the assignee's one-to-one chat.
            If String.IsNullOrEmpty(errorMessage) Then
                Dim chatKey As String
                Dim isChatRoom As Boolean = False
                If Not String.IsNullOrEmpty(pTaskArg.projectname) Then
                    chatKey = pTaskArg.projectname
                    isChatRoom = True
                Else
                    chatKey = BELREDOR.Plugin.TaskActions.MakeUserKey(pTaskArg.assigneeid)
                End If

                ' The task name is encoded before it is embedded in the notification HTML.
                pTaskArg.taskname = BELREDOR.Common.HttpHtmlEncode(pTaskArg.taskname)

                SendNotificationToSameUser(pTaskArg.taskid, chatKey, pTaskArg.taskname,
                                           pTaskArg.source, pTaskArg.assigneename,
                                           pTaskArg.projectname, isChatRoom,
                                           pTaskArg.taskpriority,
                                           description:=pTaskArg.description)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Posts a "New Task" card into the given chat as a message from the current user to
    ''' themselves.
    ''' </summary>
    Public Shared Sub SendNotificationToSameUser(serverTaskID As Long, chatKey As String, content As String, source As String,
                                            assigneeName As String, projectName As String, isChatRoom As Boolean,
                                            Optional tPriority As Int16 = Nothing, Optional isAlert As Boolean = True, Optional remoteServerID As Long = Nothing, Optional description As String = "", Optional isWorkflow As Boolean = False)

        Try


            ' The 1900 due date hides the due block. projectName is passed as both project and
            ' assingeeRoom, so a non-empty project name never shows as a project line in this
            ' card.
            Dim result As String = GetTaskNotificationHtml(serverTaskID, "Task", content, source, #1/1/1900#, assigneeName, projectName, Now, UserServices.GetCurrentUserID, True, projectName,
                                                           , , tPriority, remoteServerID, description)
            Dim mainUser As UserInfo = UserServices.GetCurrentUser
            Dim strBuilder As New StringBuilder
            ' A chat key containing "conference" is treated as a group chat. That decides the
            ' message type and whether the avatar is drawn.
            Dim isGroupchat As Boolean = chatKey.Contains("conference")
            Dim userAvatarPath As String

            userAvatarPath = UserServices.GetUserPhotoPath(mainUser, mainUser.Name)
            strBuilder.Append("<div class='sep'></div>")
            strBuilder.Append("<div class='message my-message nobg'>")
            If PLUGIN_HOST.GetCompactChatView Then
                Dim marginStyle As String = String.Empty
                strBuilder.Append("<div class='name-container'>")
                If isGroupchat Then
                    strBuilder.AppendFormat("<div class='uphoto'><img src=""{0}"" class='middle' /></div>",
                                            userAvatarPath)
                    marginStyle = "margin-bottom:15px;"
                End If
                strBuilder.AppendFormat("<span class='currentusernickname' style='{1}'>{0}</span>",
                                        EncodeHtmlText(mainUser.Name), marginStyle)
                strBuilder.Append("</div>")
            Else
                If isGroupchat Then
                    strBuilder.AppendFormat("<div class='uphoto'><img src=""{0}"" class='middle' /></div>",
                                            userAvatarPath)
                End If
                strBuilder.AppendFormat("<div class='message-data align-right'><span class='message-data-name'>{0}</span></div>",
                                        EncodeHtmlText(mainUser.Name))
            End If
            strBuilder.Append("<div class='notify-banner'>" & ChangeLanguageForText("New Task") & "</div>")
            strBuilder.Append(result)
            strBuilder.Append("</div>")
            strBuilder.Append("<div class='sep'></div>")


            Dim msg As New BELREDOR.Packet.protocol.client.Message
            If isGroupchat Then
                msg.Type = BELREDOR.Packet.protocol.client.MessageType.GroupChat
            Else
                msg.Type = BELREDOR.Packet.protocol.client.MessageType.Chat
            End If

            msg.Id = BELREDOR.Common.Func.GetUniqueAlphaNumericID
            msg.Body = strBuilder.ToString()
            msg.SetAttribute("apititle", "Task")
            msg.To = mainUser.JKey
            msg.From = New BELREDOR.Packet.Jid(chatKey)
            msg.SetAttribute("notify", "1")
            msg.SetAttribute("otr", 1)
            ' isAlert sets the alert attribute to 1 or 0. Notifications built in
            ' ProcessTaskNotification always send 1.
            msg.SetAttribute("alert", IIf(isAlert, 1, 0))
            msg.SetAttribute("task", 1)

            If isChatRoom Then
                msg.SetAttribute("chatroom", 1)
            End If

            PLUGIN_HOST.SendMessage(msg)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Wrapper that returns an empty string for Nothing or empty input, so callers can encode
    ''' optional fields without checking them first.
    ''' </summary>
    Private Shared Function EncodeHtmlText(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return BELREDOR.Common.HttpHtmlEncode(value)
    End Function

    ''' <summary>
    ''' Builds the plugin identifier sent in "pluginid" attributes by encrypting the plugin name
    ''' with a fixed key. SyncReminder and RequestEventsAsFile both use it for the reminders plugin.
    ''' </summary>
    Private Shared Function GetPluginID(pluginName As String) As String
        Return BELREDOR.Common.Func.Encrypt(pluginName, "PLUGIN_ID_KEY_PLACEHOLDER")
    End Function

    ''' <summary>
    ''' Trigger the sync for reminder in server side
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SyncReminder()
        Try

            Dim iSyncServer As ISyncServer

            ' Servers newer than the version the host checks use the socket sync class. Older
            ' servers use the API class. Both are driven through the same interface.
            If PLUGIN_HOST.IsAbove1_9_17Server Then
                iSyncServer = New SocketSyncServer
            Else
                iSyncServer = New ApiSyncServer
            End If

            iSyncServer.ThreadSynchronizeNormalNotesWithServer(PLUGIN_HOST, GetPluginID("OM.Reminders"), OM_DB_PATH, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function ParseFollowers(followers As String, source As String, Optional objectFollwers As Object = Nothing, Optional followerIDs As String = "") As List(Of OTProjectTaskUserArgs)
        Try
            ' Delegates to the shared library. Any exception is logged and Nothing is returned.
            Return TaskActions.ParseFollowers(followers, source, objectFollwers, followerIDs)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub OnBeforeSendMessage(pluginID As String, type As String, msg As client.Message)
        Try
            Select Case type
                Case "ADDTASK"
                    ToDoTask.Add(msg.Id, msg)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps a sync command as a normal message carrying "mt" 5, the OTTASK_SYNC command, this
    ''' plugin's ID and the task type, and sends it from the current user.
    ''' </summary>
    Public Shared Sub OnSendMessage(type As String, content As String, gKey As String, messageID As String)
        Try
            Dim msg As New client.Message
            msg.Type = client.MessageType.Normal

            If String.IsNullOrEmpty(messageID) Then
                messageID = BELREDOR.Plugin.Func.GetUniqueAlphaNumericID
            End If

            msg.Id = messageID
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", Commands.CAD.OTTASK_SYNC)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("tasktype", type)

            If Not String.IsNullOrEmpty(gKey) Then
                msg.SetAttribute("gkey", gKey)
            End If

            msg.From = UserServices.GetCurrentUser.JKey
            msg.Body = content

            Select Case type
                Case "ADDTASK"
                    ToDoTask.Add(msg.Id, msg)
            End Select

            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Remove all not visible tasks source (mt and le)
    ''' </summary>
    ''' <param name="oTasks"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TrimToTaskSource(oTasks As List(Of OTProjectTaskArgs)) As List(Of OTProjectTaskArgs)
        Try

            If oTasks IsNot Nothing Then
                ' Drops tasks whose source is "mt" or "le". Nothing input gives Nothing back, and
                ' an exception returns the list unchanged.
                Return oTasks.Where(Function(t) t.Source <> "mt" AndAlso
                                    t.Source <> "le").ToList
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

        Return oTasks

    End Function


    ''' <summary>
    ''' Remove finished and non repeating meetings
    ''' </summary>
    ''' <param name="oTasks">List of OTProjectTaskArgs</param>
    ''' <returns>Finished and non repeating meetings</returns>
    ''' <remarks></remarks>
    Public Shared Function TrimFinishedMeeting(oTasks As List(Of OTProjectTaskArgs), ByRef deletedTaskIDs() As Long) As List(Of OTProjectTaskArgs)
        Try
            If oTasks IsNot Nothing Then
                ' Keep rule: tasks from other sources are always kept; "mt" and "le" tasks with a
                ' repeat value are kept; a non-repeating "mt" task is kept only when its start or
                ' finish is today or later; a non-repeating "le" task is always dropped. Example:
                ' a one-off "mt" task that finished yesterday is removed.
                Dim oTasks1 = oTasks.Where(Function(t) If(t.Source = "mt" OrElse t.Source = "le", If(t.Repeat = "", If(t.Source = "mt", t.StartDate >= Now.Date OrElse t.FinishDate >= Now.Date, False), True), True)).ToList

                ' deletedTaskIDs receives the IDs of removed tasks that share no server ID with a
                ' kept task. It is left unchanged when oTasks is Nothing.
                deletedTaskIDs = oTasks.Where(Function(t) Not oTasks1.Select(Function(tt) tt.ServerTaskID).ToArray.Contains(t.ServerTaskID)).Select(Function(t) t.ServerTaskID).ToArray
                Return oTasks1
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

        Return oTasks
    End Function

    Public Shared Function IsCalendarPluginActive() As Boolean

        Try
            ' The active list form is recognised by comparing its full type name as a string.
            If PLUGIN_HOST.GetListForm IsNot Nothing AndAlso
                PLUGIN_HOST.GetListForm.GetType.ToString = "OM.Reminders.frmReminder" Then
                Return True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return False

    End Function

    Public Shared Function IsListPluginActive() As Boolean

        Try
            If PLUGIN_HOST.GetListForm IsNot Nothing AndAlso
                PLUGIN_HOST.GetListForm.GetType.ToString = "OM.Task.TaskList" Then
                Return True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return False

    End Function

    Public Shared Sub DeleteTaskFromCalendar(m As client.Message)
        Try
            Dim remoteServerID As Long
            If m.HasAttribute("rsid") Then
                ' An "rsid" that fails to parse leaves 0, meaning the local server.
                Long.TryParse(m.GetAttribute("rsid"), remoteServerID)
            End If
            ' The delete always uses source "ot". The project ID comes from an attribute and the
            ' message body is passed through to the sync server.
            SyncServer.DeleteTask(UserServices.GetCurrentUserID, m.Id, "ot",
                            m.GetAttribute("projectid"), m.Body, remoteServerID)


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Shared Sub UpdateTaskInList(m As client.Message)
        Try
            ' Val turns a non-numeric ID into 0, which stops the call.
            Dim serverTaskID As Long = Val(m.Id)

            If serverTaskID = 0 Then Return

            Dim oTask As New OTProjectTask
            Dim oTaskArg As OTProjectTaskArgs

            Dim remoteServerID As Long
            If m.HasAttribute("rsid") Then
                Long.TryParse(m.GetAttribute("rsid"), remoteServerID)
            End If
            oTaskArg = oTask.GetProjectTask(OTDB, serverTaskID, m.GetAttribute("source"), remoteServerID)

            If oTaskArg Is Nothing Then Return

            ' Only the single stored task is reloaded, with the flag set to False, unlike the
            ' status-change reloads that pass True.
            TaskEventHandlers.RaiseReloadTasks(New List(Of OTProjectTaskArgs) From {oTaskArg}, False, remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ProcessLoginResponse(username As String, response As Object)

        Try
            ' Order: the sync server handles the login reply, the login name is saved, then the
            ' token and ot user ID are pushed to the server, and finally the Meeting plugin is
            ' told to reload.
            SyncServer.ProcessLoginResponse(response)
            SaveOTLoginName(username)
            I_SYNC_TASK.UpdateTokenToServer(OT_USER_ID, OT_TOKEN)

            SendReloadOTToMeeting()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Remove the interval task of the sending status 
    ''' </summary>
    ''' <param name="key"></param>
    ''' <remarks></remarks>
    Public Shared Sub OnBeforeSyncTasks(key As String)
        Try
            ToDoIntervalTask.RemoveTask(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SendReloadOTToMeeting()
        Try
            ' Before the host is set there is no plugin to message, so the call does nothing.
            If PLUGIN_HOST Is Nothing Then Return

            Dim msg As New client.Message

            msg.SetAttribute("reloadot", 1)

            PLUGIN_HOST.SendMessageToMyPlugin("Meeting", msg)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Shared Sub OpenTaskInCalendar(serverTaskID As Long, source As String, Optional groupchatKey As String = "", Optional projectName As String = "", Optional assignee As Long = 0, Optional openparentkey As String = "", Optional isFromTaskBoard As Boolean = False, Optional remoteServerID As Long = Nothing)
        Try

            Dim msg As New BELREDOR.Packet.protocol.client.Message
            ' Two modes. A task ID above zero opens that task, with the group chat key as the
            ' message ID. Otherwise a new task is started, with the project name as both the ID
            ' and the task type. Assignee, remote server and parent key are added only when given.
            If serverTaskID > 0 Then
                msg.Id = groupchatKey
                msg.SetAttribute("eid", serverTaskID)
                msg.SetAttribute("opentask", 1)
            Else
                msg.Id = projectName
                msg.SetAttribute("newtask", 1)
                msg.SetAttribute("tasktype", projectName)
            End If
            msg.SetAttribute("source", source)
            msg.SetAttribute("taskboard", isFromTaskBoard)
            msg.SetAttribute("fromplugin", 1)
            If assignee > 0 Then
                msg.SetAttribute("assignee", assignee)
            End If
            If remoteServerID > 0 Then
                msg.SetAttribute("rsid", remoteServerID)
            End If


            If Not String.IsNullOrEmpty(openparentkey) Then
                msg.SetAttribute("openparentkey", openparentkey)
            End If


            PLUGIN_HOST.SendMessageToMyPlugin("Meeting", msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SendCloseNotificationToMeeting(taskID As Long, source As String)
        Try

            Dim msg As New BELREDOR.Packet.protocol.client.Message

            ' The task ID goes in the message ID, and the Meeting plugin is asked to close its
            ' reminder for that task and source.
            msg.Id = taskID
            msg.SetAttribute("closereminder", "1")
            msg.SetAttribute("source", source)

            PLUGIN_HOST.SendMessageToMyPlugin("Meeting", msg)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Shared Sub RequestEventsAsFile()
        Try

            UpdateSyncStatus("Sync...")
            ' When the host's file port is not reachable, a full task sync runs instead. Otherwise
            ' a command-147 request is sent for the reminders plugin. Errors here go to DebugLog
            ' rather than LogData.
            If Not BELREDOR.Common.Func.IsServerPortOpen(PLUGIN_HOST.GetServerIpOnly, PLUGIN_HOST.GetFilePort()) Then
                SyncServer.ThreadSyncTasks(-1)
            Else
                Dim m As New BELREDOR.Packet.protocol.client.Message
                m.Type = BELREDOR.Packet.protocol.client.MessageType.Normal
                m.From = BELREDOR.User.UserServices.GetCurrentUser.JKey
                m.SetAttribute("mt", 5)
                m.SetAttribute("cmd", 147)
                m.SetAttribute("pluginid", GetPluginID("OM.Reminders"))
                BELREDOR.User.UserServices.SendMessage(m)
            End If
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RequestEventsOrSyncTasks()
        Try

            ' With no projects stored yet, events are requested in bulk. Otherwise a normal task
            ' sync runs.
            If Not New OTProject().CheckProjectsExists(OTDB) Then
                RequestEventsAsFile()
            Else
                SyncServer.ThreadSyncTasks(-1)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Load all overdue task notification
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub CheckPendingTaskAvailable()

        Try

            Dim otSettings As OTSettings = New OTSettings
            Dim taskNotification As String = otSettings.GetSettingValue(OTDB, "task_notification")

            ' A missing setting counts as enabled, so notifications are on until the setting is
            ' explicitly false.
            If String.IsNullOrEmpty(taskNotification) Then
                taskNotification = CStr(True)
            End If

            If Not CStrToBoolean(taskNotification) Then Return

            ' Overdue tasks are counted for both the ot user and the current local user. Zero or
            ' less opens nothing.
            Dim pendingTasksCount As Long = (New OTProjectTask).GetTaskOverdueCount(OTDB, OT_USER_ID, UserServices.GetCurrentUserID)

            If pendingTasksCount <= 0 Then Return

            OpenTaskNotificationPopup(pendingTasksCount)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Shared Sub OpenTaskNotificationPopup(overdueCount As Long)

        Try

            ' Only one popup exists at a time. A live popup is left as it is and does not get the
            ' new count.
            If TASK_NOTIFICATION Is Nothing OrElse
           TASK_NOTIFICATION.IsDisposed Then
                TASK_NOTIFICATION = Nothing
                TASK_NOTIFICATION = New TaskNotification(overdueCount)
                TASK_NOTIFICATION.Show()
                TASK_NOTIFICATION.Activate()
                TASK_NOTIFICATION.BringToFront()
                BELREDOR.Plugin.Func.FlashBeginChatAlways(TASK_NOTIFICATION.Handle)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub CloseReminderNotificationPopup()

        Try
            If TASK_NOTIFICATION IsNot Nothing AndAlso
                    Not TASK_NOTIFICATION.IsDisposed Then
                TASK_NOTIFICATION.CloseMe()
                TASK_NOTIFICATION = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Shared Sub DisplayTaskNotification()
        Try

            ' The counts exclude closed tasks. The icon is set only when something is due today or
            ' overdue. A pending count then sets the last flag, otherwise "today" uses the base
            ' form, and overdue-only sets the fourth flag. Any other result removes the icon.
            Dim tDueDateArg As TaskDueDateCountArgs = (New OTProjectTask).GetTaskDueDateCount(OTDB, OT_USER_ID, UserServices.GetCurrentUserID, 0, "D", "", False, False, False, "", "", 0, "EXCEPT_CLOSED_TASKS", True)

            If tDueDateArg IsNot Nothing Then
                If tDueDateArg.TodayCount > 0 OrElse
                tDueDateArg.OverDueCount > 0 Then
                    If tDueDateArg.PendingCount > 0 Then
                        PLUGIN_HOST.SetAlertIcon("Task", True, False, False, True)
                    ElseIf tDueDateArg.TodayCount > 0 Then
                        PLUGIN_HOST.SetAlertIcon("Task", True, False, False, False)
                    Else
                        PLUGIN_HOST.SetAlertIcon("Task", True, False, True, False)
                    End If
                Else
                    PLUGIN_HOST.RemoveAlertIcon("Task", True)
                End If
            Else
                PLUGIN_HOST.RemoveAlertIcon("Task", True)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub OpenWorkflow()
        Try


            ' The workflow window is created again only when missing or disposed. A live one is
            ' activated instead.
            If WORKFLOW_FORM Is Nothing OrElse
            WORKFLOW_FORM.IsDisposed Then
                WORKFLOW_FORM = New BELREDOR.Workflow.WorkflowMain()
                WORKFLOW_FORM.Show()
            Else
                WORKFLOW_FORM.SetMeActive()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub CloseWorkflow()
        Try
            If WORKFLOW_FORM IsNot Nothing AndAlso
                    Not WORKFLOW_FORM.IsDisposed Then
                WORKFLOW_FORM.CloseMe()
            End If

            ' Cleared even when the form was already disposed, so the next OpenWorkflow creates a
            ' fresh one.
            WORKFLOW_FORM = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub UpdateTaskStatus(msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim serverTaskID As Long
            ' An ID that fails to parse becomes 0 and stops the call.
            Long.TryParse(msg.Id, serverTaskID)

            If serverTaskID = 0 Then Return

            Dim remoteServerID As Long
            Long.TryParse(msg.GetAttribute("rsid"), remoteServerID)

            ' The "status" attribute carries the action name ("SubmitForApproval", "Approve" or
            ' "Reject") that SaveTaskSubmitApproval maps to a status code. The body becomes the
            ' action comment.
            Dim tStatus As String = msg.GetAttribute("status")
            Dim source As String = msg.GetAttribute("source")

            SaveTaskSubmitApproval(serverTaskID, source, remoteServerID, tStatus, msg.Body)


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records the status to restore for one task, persists all pending entries, and restarts the
    ''' timeout. A second change to the same task before any reply replaces the entry. Example: A to
    ''' B stores A; then B to C stores B, so a later revert goes back to B.
    ''' </summary>
    Private Shared Sub AddPendingTaskStatus(serverTaskID As Long, source As String, remoteServerID As Long, oldStatusId As Long)
        Try

            Dim key As String = String.Concat(PENDING_STATUS_KEY, CStr(serverTaskID))

            SyncLock _pendingStatusLock
                _pendingStatus(key) = {CStr(serverTaskID), source, CStr(remoteServerID), CStr(oldStatusId)}
            End SyncLock

            SavePendingTaskStatus()

            'Incase there is no response from the server timeout and revert the status
            ToDoIntervalTask.RemoveTask(key)
            ' The key is passed as the callback argument, so OnTaskStatusTimeout can find the
            ' entry through args(0).
            ToDoIntervalTask.Add(key, AddressOf OnTaskStatusTimeout, PENDING_STATUS_TIMEOUT, {key})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes and returns an entry under the lock. Whichever of the server response or the timeout
    ''' runs first gets the values, and the other gets Nothing, so the status is reverted at most
    ''' once.
    ''' </summary>
    Private Shared Function TakePendingTaskStatus(key As String) As String()
        Dim taskValues As String() = Nothing

        Try

            SyncLock _pendingStatusLock
                If _pendingStatus.ContainsKey(key) Then
                    taskValues = _pendingStatus(key)
                    _pendingStatus.Remove(key)
                End If
            End SyncLock

            ' The setting is rewritten only when something was actually removed.
            If taskValues IsNot Nothing Then
                SavePendingTaskStatus()
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

        Return taskValues
    End Function

    Private Shared Sub SavePendingTaskStatus()
        Try

            Dim values As List(Of String) = New List(Of String)

            ' The values are copied under the lock and the database write happens outside it. An
            ' empty dictionary writes an empty string, which ResendPendingTaskStatus treats as
            ' nothing pending.
            SyncLock _pendingStatusLock
                For Each taskValues In _pendingStatus.Values
                    values.Add(String.Join("|", taskValues))
                Next
            End SyncLock

            Dim otSetting As OTSettings = New OTSettings

            otSetting.AddSetting(OTDB, PENDING_STATUS_SETTING, String.Join(";", values.ToArray))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ResendPendingTaskStatus()
        Try

            Dim otSetting As OTSettings = New OTSettings
            Dim pendingStatus As String = otSetting.GetSettingValue(OTDB, PENDING_STATUS_SETTING, String.Empty)

            If String.IsNullOrEmpty(pendingStatus) Then Return

            ' The setting is cleared before replaying. Each valid entry is written back by
            ' AddPendingTaskStatus below, and malformed or unknown entries are dropped this way.
            otSetting.AddSetting(OTDB, PENDING_STATUS_SETTING, String.Empty)

            Dim otask As New OTProjectTask
            Dim sendToServer As PutTaskStatusArg
            Dim taskArg As OTProjectTaskArgs
            Dim arr As String()

            For Each status As String In Split(pendingStatus, ";")

                If String.IsNullOrEmpty(status) Then Continue For

                arr = Split(status, "|")

                ' Entries with fewer than four fields, a zero task ID or no stored task are
                ' skipped.
                If arr.Length < 4 Then Continue For

                Dim source As String = arr(1)
                Dim serverTaskID As Long
                Dim remoteServerID As Long
                Dim oldStatusId As Long

                Long.TryParse(arr(0), serverTaskID)
                Long.TryParse(arr(2), remoteServerID)
                Long.TryParse(arr(3), oldStatusId)

                If serverTaskID = 0 Then Continue For

                taskArg = otask.GetProjectTask(OTDB, serverTaskID, source, remoteServerID)

                If taskArg Is Nothing Then Continue For

                ' The task's current local status is resent, while the stored old status stays the
                ' revert target if the server rejects it again.
                sendToServer = New PutTaskStatusArg
                sendToServer.userid = UserServices.GetCurrentUserID
                sendToServer.taskid = serverTaskID
                sendToServer.source = source
                sendToServer.taskstatusid = taskArg.TaskStatusID
                sendToServer.isclosed = DbCommon.CBit(taskArg.IsClosed)
                sendToServer.projectid = taskArg.ProjectID
                sendToServer.RemoteServerID = remoteServerID
                sendToServer.notes = String.Empty

                AddPendingTaskStatus(serverTaskID, source, remoteServerID, oldStatusId)

                ThreadPool.QueueUserWorkItem(AddressOf SyncServer.UpdateTaskStatus, sendToServer)
            Next

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub OnUpdateTaskStatusResponse(taskID As String, isSuccess As Boolean)
        Try

            Dim key As String = String.Concat(PENDING_STATUS_KEY, taskID)

            ' The timeout is cancelled first, so it cannot fire while the response is being
            ' handled.
            ToDoIntervalTask.RemoveTask(key)

            Dim taskValues As String() = TakePendingTaskStatus(key)

            ' An unknown key (already handled or timed out) or a successful reply needs nothing
            ' more. The entry is already gone.
            If taskValues Is Nothing OrElse isSuccess Then Return

            'Send the old status to the server if operation is not successful
            RevertTaskStatus(taskValues)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub OnTaskStatusTimeout(args As String())
        Try

            If args Is Nothing OrElse args.Length = 0 Then Return

            Dim taskValues As String() = TakePendingTaskStatus(args(0))

            If taskValues Is Nothing Then Return

            'Send the old status to the server if operation is not successful
            RevertTaskStatus(taskValues)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub RevertTaskStatus(args As String())
        Try

            If args Is Nothing OrElse args.Length < 4 Then Return

            Dim source As String = args(1)
            Dim serverTaskID As Long
            Dim remoteServerID As Long
            Dim oldStatusId As Long

            Long.TryParse(args(0), serverTaskID)
            Long.TryParse(args(2), remoteServerID)
            Long.TryParse(args(3), oldStatusId)

            ' Without a task ID or a known old status there is nothing to restore.
            If serverTaskID = 0 OrElse oldStatusId = 0 Then Return

            Dim oTask As OTProjectTask = New OTProjectTask
            Dim taskArg As OTProjectTaskArgs

            ' The old status is written locally, the task reloaded with the flag set to True, and
            ' the sync status line tells the user the change did not reach the server.
            oTask.UpdateTaskStatus(OTDB, serverTaskID, source, oldStatusId, remoteServerID)

            taskArg = oTask.GetProjectTask(OTDB, serverTaskID, source, remoteServerID)

            If taskArg Is Nothing Then Return

            TaskEventHandlers.RaiseReloadTasks(New List(Of OTProjectTaskArgs) From {taskArg}, True, remoteServerID)

            UpdateSyncStatus(ChangeLanguageForText("Task status not saved on the server"))

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Change the task status
    ''' </summary>
    ''' <param name="serverTaskID"></param>
    ''' <param name="source"></param>
    ''' <param name="tStatus">Task Status ID</param>
    Public Shared Function UpdateTaskStatus(serverTaskID As Long, source As String, tStatus As String, remoteServerID As Long, Optional tActionArgs As TaskActionArgs = Nothing) As List(Of OTProjectTaskArgs)
        ' tStatus is a system status code such as "C", "P" or "R", not an ID. The first status
        ' with that code is used, and Nothing is returned when none exists or the task is not
        ' stored. On success the single changed task is returned.
        Try

            Dim taskStatusID As Long
            Dim taskArg As OTProjectTaskArgs
            Dim oldStatusId As Long
            Dim notifyType As String = source

            ' Status lists for "mt" tasks are looked up under an empty source.
            If source = "mt" Then
                notifyType = String.Empty
            End If


            Dim otask As New OTProjectTask
            Dim otaskStatus As New OTTaskStatus
            Dim otaskStatusArgs = otaskStatus.GetTaskStatusList(OTDB, notifyType, remoteServerID)

            If otaskStatusArgs IsNot Nothing Then
                taskStatusID = otaskStatusArgs.Where(
                    Function(s) s.SystemDefined = tStatus).Select(
                    Function(s) s.TaskStatusId).FirstOrDefault
            End If


            If taskStatusID = 0 Then Return Nothing

            taskArg = otask.GetProjectTask(OTDB, serverTaskID, source, remoteServerID)

            If taskArg Is Nothing Then Return Nothing

            Dim projectID As Long = taskArg.ProjectID

            Dim sendToServer As PutTaskStatusArg

            ' The status before the change is kept as the value to restore if the server rejects
            ' it or never answers.
            oldStatusId = taskArg.TaskStatusID


            sendToServer = New PutTaskStatusArg
            sendToServer.userid = UserServices.GetCurrentUserID
            sendToServer.taskid = serverTaskID
            sendToServer.source = source
            sendToServer.taskstatusid = taskStatusID
            sendToServer.isclosed = DbCommon.CBit(tStatus.Equals("C"))
            sendToServer.projectid = projectID
            sendToServer.RemoteServerID = remoteServerID
            sendToServer.notes = String.Empty

            ' With action details, the activity is merged into the task's notes, and those notes
            ' are both sent to the server and saved locally.
            If tActionArgs IsNot Nothing Then
                sendToServer.notes = TaskActions.ConvertTaskActivity(taskArg.Notes, tActionArgs)
                taskArg.Notes = sendToServer.notes
            End If

            Dim isSubmittedForApproval As Boolean
            If tStatus = "P" Then
                isSubmittedForApproval = True
            End If

            ' The local store is updated before the server call, so the UI shows the new status at
            ' once. Only code "P" marks the task as submitted for approval.
            otask.UpdateTaskStatus(OTDB, serverTaskID, source, taskStatusID, remoteServerID, taskArg.Notes, isSubmittedForApproval)
            Dim tasks As New List(Of OTProjectTaskArgs)


            ' The old status name and type are read while taskArg.TaskStatusID still holds the old
            ' ID. Moving these lines after 2143 would make them describe the new status.
            taskArg.OldStatus = otaskStatusArgs.Where(Function(s) s.TaskStatusId = taskArg.TaskStatusID).Select(Function(s) s.TaskStatusName).FirstOrDefault
            taskArg.OldStatusType = otaskStatusArgs.Where(Function(s) s.TaskStatusId = taskArg.TaskStatusID).Select(Function(s) s.SystemDefined).FirstOrDefault
            taskArg.TaskStatus = otaskStatusArgs.Where(Function(s) s.TaskStatusId = taskStatusID).Select(Function(s) s.TaskStatusName).FirstOrDefault
            taskArg.TaskStatusID = taskStatusID
            taskArg.IsClosed = sendToServer.isclosed
            taskArg.ModifiedDate = Now
            taskArg.ModifiedBy = UserServices.GetCurrentUserID
            taskArg.IsStatusChagned = True

            tasks.Add(taskArg)
            TaskEventHandlers.RaiseReloadTasks(tasks, True, remoteServerID)

            ' Recorded after the local update and before queueing the server call, so a fast reply
            ' always finds its pending entry.
            AddPendingTaskStatus(serverTaskID, source, remoteServerID, oldStatusId)

            ' The server update runs on a thread-pool thread. Its result arrives through
            ' OnUpdateTaskStatusResponse.
            ThreadPool.QueueUserWorkItem(AddressOf SyncServer.UpdateTaskStatus, sendToServer)

            Return tasks
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Shared Sub SaveTaskSubmitApproval(serverTaskID As Long, source As String, remoteServerID As Long, actionType As String, actionNotes As String)
        Try

            Dim taskActionArgs As New TaskActionArgs

            taskActionArgs.ActionType = actionType
            taskActionArgs.Comment = actionNotes
            taskActionArgs.ActionBy = BELREDOR.User.UserServices.GetCurrentUserID
            taskActionArgs.ActionByName = BELREDOR.User.UserServices.GetCurrentUserDisplayName

            ' The action time is stored in universal time.
            taskActionArgs.ActionOn = BELREDOR.Common.Modcommon.ToFullDate(Now.ToUniversalTime)

            Dim statusKey As String = String.Empty

            ' Maps the action to a system status code: submit becomes "P", approve "C", reject
            ' "R". Any other action passes an empty code.
            Select Case actionType
                Case "SubmitForApproval"
                    statusKey = "P"
                Case "Approve"
                    statusKey = "C"
                Case "Reject"
                    statusKey = "R"
            End Select


            Dim oTaskArgs As List(Of OTProjectTaskArgs) = UpdateTaskStatus(serverTaskID, source, statusKey, remoteServerID, taskActionArgs)

            ' Only approvals and rejections notify other users. A Nothing result from
            ' UpdateTaskStatus produces no notification.
            Select Case actionType
                Case "Approve", "Reject"
                    ProcessTaskNotification(oTaskArgs, source, remoteServerID)
            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


End Class
