' Shared helpers that turn calendar events into display titles and style classes, open the
' reminder notification popup, and open group chat and meeting editor windows for tasks and
' meetings. They also duplicate events and convert task records into Reminder objects. Group chat
' flows from a reminder key to a server task ID, then to the task and its follower list, then to a
' chat form managed by PHost. Meeting editors are AddMeeting forms cached in CollectionHelper
' under a task key. The short OpenMeeting overload derives that key and the assignee, and the full
' overload reuses, replaces or creates the form. Most methods catch any exception, log it with
' LogData and return the type's default value.
Imports System.Text.RegularExpressions
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Packet
Imports BELREDOR.File

Partial Friend Class ReminderActions

#Region "OTMeeting"

    ''' <summary>
    ''' Builds the text shown for an event and, through the ByRef className, a style class with a
    ''' leading space. Types 2 and 3 show the trimmed description. Types 4, 5 and 6 get fixed
    ''' computer-action text. Type 10 (leave) is built from the status list when one is given. Every
    ''' other type shows the title. For example, type 11 with title "Sync" returns "Sync" with
    ''' className " google", while type 1 keeps the default " reminder".
    ''' </summary>
    Public Shared Function GetEventDisplayTitle(eventTye As Short, eventTitle As String, eventDescription As String, Optional eventStatusList As List(Of OTTaskStatusArgs) = Nothing, Optional createdBy As Long = 0, Optional eventStatusID As Long = 0, Optional duration As Long = 0, Optional ByRef className As String = "", Optional remoteServerID As Long = 0, Optional createdName As String = "") As String
        Try

            Dim eventDisplayTitle As String = String.Empty

            ' An empty title falls back to the description, so the later branches that show
            ' eventTitle still have text.
            If String.IsNullOrEmpty(eventTitle) AndAlso Not String.IsNullOrEmpty(eventDescription) Then
                eventTitle = eventDescription
            End If

            ' Set before the Select so that any type not matched below keeps " reminder" as its
            ' class.
            className = " reminder"

            Select Case eventTye
                Case 2
                    eventDisplayTitle = eventDescription.Trim()

                Case 3

                    eventDisplayTitle = eventDescription.Trim()

                Case 4

                    eventDisplayTitle = "Log off Computer"

                Case 5

                    eventDisplayTitle = "Shut down Computer"

                Case 6

                    eventDisplayTitle = "Reboot Computer"

                Case 10

                    If eventStatusList IsNot Nothing Then
                        eventDisplayTitle = GetLeaveTitle(eventStatusList, createdBy, eventStatusID, duration, remoteServerID, createdName)
                    Else
                        eventDisplayTitle = eventTitle
                    End If

                    ' A duration of exactly 1 marks time off; any other value, including the
                    ' default 0, is styled as leave.
                    If duration = 1 Then
                        className = " timeoff"
                    Else
                        className = " leave"
                    End If

                Case Else

                    ' The nested Select only picks the class; all of these types still display
                    ' eventTitle, which may have been replaced by the description above.
                    Select Case eventTye

                        Case 7
                            className = " meeting"

                        Case 8, 9
                            className = " task"

                        Case 11
                            className = " google"

                    End Select

                    eventDisplayTitle = eventTitle

            End Select

            Return eventDisplayTitle

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps an event type to the class used for its bullet colour. Only 10, 7, 8 and 9 have their
    ''' own colours. Types such as 11 (styled " google" in GetEventDisplayTitle) fall through to "
    ''' remindercolor".
    ''' </summary>
    Public Shared Function GetEventBulletClass(eventTye As Short) As String
        Try

            Dim className As String = String.Empty

            Select Case eventTye

                Case 10 '"LeaveEvent"
                    className = " leavecolor"

                Case 7 ' "MeetingEvent"

                    className = " meetingcolor"

                Case 8, 9  '"TaskEvent" , "BirthdayTask"
                    className = " taskcolor"

                Case Else
                    className = " remindercolor"

            End Select

            Return className
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function IsMeeting(eventType As Short) As Boolean
        Try
            Return eventType = ReminderType.Meeting
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the icon file name from the type, the module code and an optional leave type. For
    ''' example, (10, "mt", 3) gives "wcalendar_n3_10mt3.png", while leaveType 0 drops the suffix
    ''' and gives "wcalendar_n3_10mt.png".
    ''' </summary>
    Public Shared Function GetActionImageName(eventType As Short, moduleType As String, Optional leaveType As Long = 0) As String
        Return String.Format("wcalendar_n3_{0}{1}{2}.png", eventType, moduleType, IIf(leaveType > 0, leaveType, ""))
    End Function

    ''' <summary>
    ''' Returns the task statuses from OTDB, extended with the user's leave types from the
    ''' "calendar_user_settings" JSON. If the setting is empty or has no LeaveTypes, only the base
    ''' statuses are returned.
    ''' </summary>
    Public Shared Function GetEventStatus() As List(Of OTTaskStatusArgs)
        Try

            Dim otTaskStatuses As List(Of OTTaskStatusArgs) = New OTTaskStatus().GetTaskStatusList(OTDB)
            Dim json As String = New OTSettings().GetSettingValue(OTDB, "calendar_user_settings")

            If Not String.IsNullOrEmpty(json) Then
                Dim settings As UserLeaveSettings = ToClassObject(Of UserLeaveSettings)(json)

                If settings IsNot Nothing AndAlso settings.LeaveTypes IsNot Nothing Then

                    ' Each leave type is wrapped as a status tagged Source "le" with
                    ' RemoteServerID 0, so callers can tell leave entries apart from ordinary task
                    ' statuses.
                    otTaskStatuses.AddRange(settings.LeaveTypes.Select(Function(l) New OTTaskStatusArgs With {
                                                                                   .TaskStatusId = l.Id,
                                                                                   .TaskStatusName = l.Name,
                                                                                   .BgColor = l.Color,
                                                                                   .Source = "le",
                                                                                   .RemoteServerID = 0
                                                                           }).ToList())
                End If
            End If

            Return otTaskStatuses
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Creates the popup only when none exists or the previous one was disposed. A call while a
    ''' popup is already open does nothing, and in particular does not re-activate or flash it.
    ''' </summary>
    Public Shared Sub OpenReminderNotificationPopup()
        Try
            If REMINDER_NOTIFICATION Is Nothing OrElse REMINDER_NOTIFICATION.IsDisposed Then
                REMINDER_NOTIFICATION = Nothing
                REMINDER_NOTIFICATION = New ReminderNotification
                REMINDER_NOTIFICATION.Show()
                REMINDER_NOTIFICATION.Activate()
                REMINDER_NOTIFICATION.BringToFront()
                ' Flashes the new window's taskbar entry so the reminder gets the user's attention
                ' even when another window has focus.
                FlashBeginChatAlways(REMINDER_NOTIFICATION.Handle)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub CloseReminderNotificationPopup()
        Try
            ' The IsDisposed check avoids calling CloseMe on a form that has already been torn
            ' down.
            If REMINDER_NOTIFICATION IsNot Nothing AndAlso Not REMINDER_NOTIFICATION.IsDisposed Then
                REMINDER_NOTIFICATION.CloseMe()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point from a reminder key. The key is parsed into a server task ID and a remote server
    ''' ID, the source is derived from the same key, and the call then goes to the ID-based
    ''' overload.
    ''' </summary>
    Public Shared Sub OpenGroupChat(reminderKey As String)
        Try

            If String.IsNullOrEmpty(reminderKey) Then Exit Sub

            ' Starts at 0 and is handed to ToMeetingID, so it stays 0 unless that call sets it.
            Dim remoteServerID As Long
            Dim serverTaskID As Long = ToMeetingID(reminderKey, remoteServerID)

            ' A zero ID means the key did not yield a task, so no chat is attempted.
            If serverTaskID = 0 Then Exit Sub

            OpenGroupChat(serverTaskID, ToEventSource(reminderKey), Nothing, remoteServerID)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Group Chat"

    Private Shared Function CreateRoomKey(messageID As String) As String

        Dim curUser As UserInfo = UserServices.GetCurrentUser()
        Dim domain As String = "a"
        If curUser IsNot Nothing Then
            Dim keys As String() = curUser.Key.Split("@")

            If keys.Length > 1 Then
                domain = keys(1).Split("/")(0)
            End If
        End If

        Return String.Format("{0}_{1}@conference.com", domain, messageID)
    End Function

    ''' <summary>
    ''' Flattens paragraph markup into line breaks. pre and div are first normalised to p. The
    ''' replacements then run in this order so that empty paragraphs and paragraph boundaries become
    ''' breaks before the remaining p tags are stripped. Example:
    ''' "&lt;div&gt;A&lt;/div&gt;&lt;div&gt;B&lt;/div&gt;" becomes
    ''' "&lt;p&gt;A&lt;/p&gt;&lt;p&gt;B&lt;/p&gt;", which becomes "A&lt;br /&gt;B".
    ''' </summary>
    Public Shared Function ReplaceParagraphTag(content As String) As String
        content = content.Replace("<pre>", "<p>").Replace("</pre>", "</p>")
        content = content.Replace("<div>", "<p>").Replace("</div>", "</p>")
        Return content.Replace("<p><br></p>", "<br />").Replace("</p><br /><p>", "<br /><br />").Replace("</p><p>", "<br />").Replace("<p>", "").Replace("</p>", "")
    End Function

    Public Shared Function ReplaceBrToLine(content As String) As String
        ' Matches "<br>", "<br/>" and "<br />". Of the entities, only &nbsp; is converted.
        Return Regex.Replace(content, "<br\s*\/?>", vbCrLf).Replace("&nbsp;", " ")
    End Function

    ''' <summary>
    ''' Encodes the content through HttpHtmlEncode rather than removing tags, so markup in a task
    ''' name appears as literal text in the chat title.
    ''' </summary>
    Public Shared Function ReplaceHtmlTags(content As String) As String
        Return HttpHtmlEncode(content)
    End Function

    ''' <summary>
    ''' Opens or focuses the group chat for a task. With responseTaskArg, the stored task is loaded
    ''' (or a blank one created) and its fields are overwritten from the response. Otherwise the
    ''' stored task alone is used, and the call exits if none is found. The current user is removed
    ''' from the followers and the assignee is added. The chat form is then focused if it exists, or
    ''' created if it does not.
    ''' </summary>
    Public Shared Sub OpenGroupChat(serverTaskID As Long, Optional source As String = "", Optional responseTaskArg As PostTaskArg = Nothing, Optional remoteServerID As Long = 0)
        Try

            ' Zero and negative IDs are rejected here, as well as by the reminder-key overload.
            If serverTaskID <= 0 Then Exit Sub

            Dim objProjectTask As New OTProjectTask
            Dim otTaskArgs As OTProjectTaskArgs
            Dim otTaskFollowers As New List(Of Long)
            Dim usersWithName As List(Of String)

            If responseTaskArg IsNot Nothing Then

                otTaskArgs = objProjectTask.GetProjectTask(OTDB, serverTaskID, source, remoteServerID)

                If otTaskArgs Is Nothing Then
                    otTaskArgs = New OTProjectTaskArgs
                End If

                otTaskArgs.ServerTaskID = responseTaskArg.taskid
                otTaskArgs.AssigneeID = responseTaskArg.assigneeid
                otTaskArgs.TaskName = responseTaskArg.taskname
                otTaskArgs.ProjectID = responseTaskArg.projectid
                otTaskArgs.ProjectName = responseTaskArg.projectname
                otTaskArgs.Source = responseTaskArg.source
                otTaskArgs.StartDate = responseTaskArg.startdate
                otTaskArgs.FinishDate = responseTaskArg.enddate
                otTaskArgs.Description = responseTaskArg.description
                ' Followers come from the response payload rather than from the stored task, and
                ' are then resolved to user IDs along with the names list.
                otTaskArgs.Followers = TaskActions.ParseFollowers(responseTaskArg.followers, source, Nothing, "")
                otTaskArgs.PercentageComplete = responseTaskArg.percentagecomplete
                otTaskArgs.TaskPriority = responseTaskArg.taskpriority
                otTaskArgs.TaskStatusID = responseTaskArg.taskstatusid

                '' Get the followers users list
                otTaskFollowers = TaskActions.ConvertFollowersToUsers(I_SYNC_TASK, responseTaskArg.projectid, otTaskArgs.Followers, Nothing, remoteServerID, usersWithName)
            Else
                otTaskArgs = objProjectTask.GetProjectTask(OTDB, serverTaskID, source, remoteServerID)

                If otTaskArgs IsNot Nothing Then
                    otTaskFollowers = ConvertFollowersToUsers(serverTaskID, otTaskArgs.ProjectName, otTaskArgs.Source, otTaskArgs.ProjectID, remoteServerID, usersWithName)
                End If
            End If

            If otTaskArgs Is Nothing Then
                Exit Sub
            End If

            ' The current user is removed so the chat's participant list holds only the other
            ' members.
            otTaskFollowers.Remove(UserServices.GetCurrentUser().UserId)

            '' Add the assigned to a follower
            If otTaskArgs.AssigneeID > 0 AndAlso Not otTaskFollowers.Contains(otTaskArgs.AssigneeID) Then
                otTaskFollowers.Add(otTaskArgs.AssigneeID)

                If remoteServerID > 0 Then
                    ' For remote servers, the names list carries "name||id@server" entries, and
                    ' that list, not the numeric IDs, is what gets sent to the chat form.
                    usersWithName.Add(String.Format("{0}||{1}@{2}", otTaskArgs.AssigneeName, otTaskArgs.AssigneeID, UserServices.GetCurrentUserServer()))
                End If
            End If

            Dim chatKey As String = ToGroupChatKey(otTaskArgs.GroupChatKey)

            ' Outside the default view an existing chat is a separate window and is activated
            ' directly; inside it, the existing chat is brought up as the active detail pane.
            If Not PHost.GetDefaultView() AndAlso PHost.IsGroupChatFormExsits(chatKey) Then
                PHost.GetGroupChatForm(chatKey).SetMeActive()
            Else
                If PHost.IsGroupChatFormExsits(chatKey) Then
                    PHost.SetDetailActiveWindow(chatKey)
                Else
                    Dim chatTitle As String = ReplaceHtmlTags(otTaskArgs.TaskName)
                    ' Only source "mt" is treated as a meeting chat; every other source opens as a
                    ' task chat.
                    Dim moduleType As String = IIf(source = "mt", "Meeting", "Task")

                    Dim followers As String
                    If remoteServerID > 0 Then
                        followers = String.Join(",", usersWithName)
                    Else
                        ' For local tasks the followers are sent as comma-joined user IDs, for
                        ' example "12,15".
                        followers = String.Join(",", otTaskFollowers)
                    End If

                    PHost.OpenGroupchatForm(moduleType, chatKey, chatTitle, otTaskArgs.TaskName, followers, remoteServerID)

                    PHost.SetDetailActiveWindow(chatKey)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the users attached to the single given task (passed as a one-element ID array) and
    ''' resolves them to user IDs through TaskActions, filling usersWithName when the caller
    ''' supplies it.
    ''' </summary>
    Public Shared Function ConvertFollowersToUsers(serverTaskID As Long, projectName As String, source As String, projectID As Long, Optional remoteServerID As Long = 0, Optional ByRef usersWithName As List(Of String) = Nothing) As List(Of Long)
        Try

            Dim otTaskUsers As List(Of OTProjectTaskUserArgs) = New OTProjectTaskUsers().GetProjectTaskUsers(OTDB, {serverTaskID}, source, remoteServerID)
            Return TaskActions.ConvertFollowersToUsers(I_SYNC_TASK, projectID, otTaskUsers, Nothing, remoteServerID, usersWithName)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

#Region "Meeting"

    ''' <summary>
    ''' Convenience overload that derives the source and task key from the event type before calling
    ''' the full overload. A new editor tab is requested exactly when serverMeetingID is 0.
    ''' </summary>
    Shared Sub OpenMeeting(serverMeetingID As Long, eventType As Short, Optional meetingMode As String = "", Optional meetingKey As String = "", Optional isEditMeeting As Boolean = False, Optional selectedReminderDate As String = "", Optional freminder As frmReminder = Nothing, Optional isFromMonthView As Boolean = False, Optional defaultAssignee As Long = 0, Optional defaultFollower As Long = 0, Optional eventKey As String = "", Optional remoteServerID As Long = 0, Optional MsgReminder As String = "", Optional isOriginatedLeave As Boolean = False, Optional pTaskArg As OTProjectTaskArgs = Nothing, Optional duration As Long = 0)
        Try

            Dim source As String = ConvertTypeToSource(eventType)
            Dim taskKey As String = TaskActions.MakeTaskKey(source, serverMeetingID, eventType, remoteServerID)

            Dim parentKey As String = String.Empty
            Dim assignee As Long = defaultAssignee

            Select Case meetingMode

                ' Modes "C" and "B" treat meetingKey as the parent item. Any other mode treats a
                ' non-empty meetingKey as a user key whose ID overrides defaultAssignee.
                Case "C", "B"
                    parentKey = meetingKey

                Case Else

                    If Not String.IsNullOrEmpty(meetingKey) Then
                        assignee = UserID(meetingKey)
                    End If

            End Select

            ' An explicit eventKey replaces the generated task key, so the form is cached and
            ' looked up under the caller's key.
            If Not String.IsNullOrEmpty(eventKey) Then
                taskKey = eventKey
            End If

            OpenMeeting(serverMeetingID, taskKey, eventType, serverMeetingID = 0, assignee, parentKey, source, "", "", defaultFollower, "", False, "", selectedReminderDate, isFromMonthView, isEditMeeting, remoteServerID, MsgReminder, isOriginatedLeave, False, pTaskArg, duration)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Types backed by project tasks are duplicated through TaskActions. Any other type is copied
    ''' as a local reminder under a fresh key.
    ''' </summary>
    Public Shared Sub DuplicateMeeting(serverMeetingID As Long, eventType As Short, Optional meetingMode As String = "", Optional meetingKey As String = "", Optional isEditMeeting As Boolean = False, Optional selectedReminderDate As String = "", Optional freminder As frmReminder = Nothing, Optional remoteServerID As Long = 0)
        Try

            Dim source As String = ConvertTypeToSource(eventType)

            Select Case eventType

                Case ReminderType.Meeting, ReminderType.Task, ReminderType.OwnTask, ReminderType.Leave
                    TaskActions.DuplicateMeeting(I_SYNC_TASK, OTDB, OMDB, source, serverMeetingID, eventType, remoteServerID)

                Case Else

                    Dim remind As Reminder = OMDB.GetReminder(serverMeetingID)
                    Dim oldReminder As Date = remind.ReminderTime

                    '' Set current date
                    remind.ReminderTime = New Date(Now.Year, Now.Month, Now.Day, oldReminder.Hour, oldReminder.Minute, 0)

                    ' Non-repeating reminders get special timing. A future original time is kept
                    ' as is. Otherwise, if today's slot has passed, the copy moves to the next
                    ' full hour. For example, at 14:20 an old 09:30 reminder becomes today at
                    ' 15:00; after 23:00, AddHours(24) lands on midnight of the next day.
                    ' Repeating reminders keep today's slot even if it has passed.
                    If remind.Repeat = "0" Then
                        If oldReminder > Now Then
                            remind.ReminderTime = oldReminder
                        Else
                            If remind.ReminderTime.TimeOfDay <= Now.TimeOfDay Then '' If time has passed the current time then move to the next full hour
                                remind.ReminderTime = remind.ReminderTime.Date.AddHours(Now.Hour + 1)
                            End If
                        End If
                    End If

                    '' Set unique key for duplication
                    remind.Key = GetUniqueAlphaNumericID()

                    ' The second argument is passed as 0 for every local copy.
                    DuplicateReminder(remind.Key, 0, remind.Title, remind.ReminderTime, remind.Users, remind.Details, remind.Type, remind.Repeat, remind.Repeat_option)

            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the meeting editor for taskKey. Outside the default view, an open editor is only
    ''' activated. Otherwise an open editor is refreshed and focused, unless its window mode does
    ''' not match the caller's, in which case it is closed and replaced. Failing that, an idle
    ''' editor is reused to load the meeting. A new AddMeeting is created only when nothing could be
    ''' reused.
    ''' </summary>
    Shared Sub OpenMeeting(serverMeetingID As Long, taskKey As String, eventType As Short, Optional isNewTab As Boolean = False, Optional assignee As Long = 0, Optional projectName As String = "", Optional source As String = "", Optional taskName As String = "", Optional description As String = "", Optional follower As Long = 0, Optional parentKey As String = "", Optional isChatRoom As Boolean = False, Optional openParentKey As String = "", Optional selectedReminderDate As String = "", Optional isFromMonthView As Boolean = False, Optional isDirectEdit As Boolean = False, Optional remoteServerID As Long = 0, Optional MsgReminder As String = "", Optional isOriginatedLeave As Boolean = False, Optional isFromOtherPlugin As Boolean = False, Optional pTaskArg As OTProjectTaskArgs = Nothing, Optional duration As Long = 0)
        Try

            If Not PHost.GetDefaultView() AndAlso CollectionHelper.CheckMeetingExists(taskKey) Then
                SetActiveWindow(taskKey)
            Else

                Dim meeting As AddMeeting
                Dim shouldOpenTab As Boolean = False

                If CollectionHelper.CheckMeetingExists(taskKey) Then

                    meeting = CollectionHelper.GetMeeting(taskKey)
                    If Not meeting.IsEditEvent Then

                        ' The condition is true when isFromMonthView differs from TopLevel: the
                        ' month view needs a top-level window and the detail view needs an
                        ' embedded one. On a mismatch the form is closed and a new one is built
                        ' below.
                        If (isFromMonthView AndAlso Not meeting.TopLevel) OrElse (Not isFromMonthView AndAlso meeting.TopLevel) Then 'close it and open new add meeting window
                            meeting.CloseForm(True)
                            shouldOpenTab = True
                        End If
                    End If

                    If Not shouldOpenTab Then

                        ' New meetings opened with prefill data (assignee, follower, a task
                        ' argument or a duration) push those values into the existing form instead
                        ' of opening another one.
                        If serverMeetingID = 0 AndAlso (assignee > 0 OrElse follower > 0 OrElse pTaskArg IsNot Nothing OrElse duration > 0) Then
                            If meeting IsNot Nothing Then
                                meeting.EditValues(serverMeetingID, source, eventType, assignee, follower, False, False, "", remoteServerID, isOriginatedLeave, isFromOtherPlugin, pTaskArg, duration)
                            End If
                        End If

                        If meeting.TopLevel Then
                            meeting.SetMeActive()
                        Else
                            PHost.SetDetailActiveWindow(taskKey)
                        End If

                        meeting.FocusEventName()
                        Exit Sub
                    End If
                End If

                Dim openedKey As String = String.Empty

                ' When opening a stored meeting outside a new tab, the first idle editor (not a
                ' new tab and not editing) is loaded with this meeting. That form keeps its own
                ' key, so the detail screen is updated under openedKey. A form with the wrong
                ' window mode is closed instead, and the search stops.
                If serverMeetingID > 0 AndAlso Not isNewTab Then
                    For Each key As String In CollectionHelper.GetMeetingKeys()
                        meeting = CollectionHelper.GetMeeting(key)
                        If meeting IsNot Nothing AndAlso Not meeting.IsNewTab AndAlso Not meeting.IsEditEvent Then

                            If (isFromMonthView AndAlso Not meeting.TopLevel) OrElse (Not isFromMonthView AndAlso meeting.TopLevel) Then 'close it and open new add meeting window
                                meeting.CloseForm(True)
                                Exit For
                            End If

                            openedKey = meeting.Key
                            meeting.EditValues(serverMeetingID, source, eventType, 0, 0, isDirectEdit, isFromMonthView, "", remoteServerID, isOriginatedLeave, isFromOtherPlugin, Nothing, 0)

                            PHost.EditDetailScreen(openedKey, meeting)
                            If isFromMonthView Then
                                meeting.SetMeActive()
                            Else
                                PHost.SetDetailActiveWindow(taskKey)
                            End If
                            meeting.FocusEventName()
                            Exit Sub
                        End If
                    Next
                End If

                ' The same reuse applies to new meetings, but only editors marked IsNewTab
                ' qualify. Here the selected date and prefill task are passed through.
                If serverMeetingID = 0 Then
                    For Each key As String In CollectionHelper.GetMeetingKeys()
                        meeting = CollectionHelper.GetMeeting(key)
                        If meeting IsNot Nothing AndAlso meeting.IsNewTab AndAlso Not meeting.IsEditEvent Then

                            If (isFromMonthView AndAlso Not meeting.TopLevel) OrElse (Not isFromMonthView AndAlso meeting.TopLevel) Then 'close it and open new add meeting window
                                meeting.CloseForm(True)
                                Exit For
                            End If

                            openedKey = meeting.Key
                            meeting.EditValues(serverMeetingID, source, eventType, 0, 0, False, False, selectedReminderDate, remoteServerID, isOriginatedLeave, isFromOtherPlugin, pTaskArg, duration)
                            PHost.EditDetailScreen(openedKey, meeting)
                            If isFromMonthView Then
                                meeting.SetMeActive()
                            Else
                                PHost.SetDetailActiveWindow(meeting.Key)
                            End If

                            meeting.FocusEventName()
                            Exit Sub
                        End If
                    Next
                End If

                meeting = New AddMeeting(serverMeetingID, eventType, assignee, projectName, source, taskName, description, follower, parentKey, isChatRoom, openParentKey, selectedReminderDate, taskKey, isDirectEdit, isFromMonthView, remoteServerID, isOriginatedLeave, isFromOtherPlugin, pTaskArg, duration)
                meeting.IsNewTab = isNewTab

                ' The new form is registered only if its key is not already present, so an
                ' existing entry is not replaced here.
                If Not CollectionHelper.CheckMeetingExists(taskKey) Then
                    CollectionHelper.AddMeeting(taskKey, meeting)
                End If

                PHost.ShowDetailForm(meeting, False, False)
                If Not String.IsNullOrEmpty(MsgReminder) Then
                    meeting.SetReminderTitle(MsgReminder)
                End If

                ' In the default view without a month view, the form is only shown as a detail
                ' pane and is not activated or focused.
                If Not PHost.GetDefaultView() OrElse isFromMonthView Then
                    meeting.Activate()
                    meeting.BringToFront()
                    meeting.FocusEventName()
                End If

                If isFromMonthView Then
                    ' Forms from the month view are pinned on top so they stay above the calendar
                    ' window.
                    MakeWindowTop(meeting.Handle)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SetActiveWindow(taskKey As String)
        Try

            ' The form is looked up in PHost's meeting collection by key and activated if found;
            ' any failure in the lookup is logged.
            Dim meeting As AddMeeting = PHost.MeetingCollection()(taskKey)
            If meeting IsNot Nothing Then
                meeting.SetMeActive()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Miscellaneous"

    Public Shared Sub UpdateSyncStatus(status As String)
        TaskEventHandlers.RaiseUpdateSyncStatus(status)
    End Sub

    ''' <summary>
    ''' Reads the current user ID once for the whole batch. Each meeting is converted with its own
    ''' followers, taken from meetingUsers by matching ServerTaskID.
    ''' </summary>
    Public Shared Function ConvertToReminder(meetingList As List(Of OTProjectTaskArgs), meetingUsers As List(Of OTProjectTaskUserArgs)) As List(Of Reminder)
        Try

            Dim curUID As Long = UserServices.GetCurrentUserID()

            Return meetingList.Select(Function(n) ConvertToReminder(n, meetingUsers, curUID)).ToList()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Converts each meeting with the current user ID and the given remote server ID; followers are
    ''' not attached here.
    ''' </summary>
    Public Shared Function ConvertToReminder(meetingList As List(Of OTProjectTaskArgs), Optional remoteServerID As Long = 0) As List(Of Reminder)
        Try

            Dim curUID As Long = UserServices.GetCurrentUserID()

            Return meetingList.Select(Function(n) ConvertToReminder(n, curUID, remoteServerID)).ToList()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' A null meeting yields a null entry in the result list. Note that this overload overwrites
    ''' the meeting's Followers before converting it with remote server ID 0.
    ''' </summary>
    Private Shared Function ConvertToReminder(n As OTProjectTaskArgs, meetingUsers As List(Of OTProjectTaskUserArgs), curUID As Long) As Reminder
        If n Is Nothing Then Return Nothing

        Dim meetingFollowers As List(Of OTProjectTaskUserArgs) = meetingUsers.Where(Function(u) u.ServerTaskID = n.ServerTaskID).ToList()
        n.Followers = meetingFollowers
        Return ConvertToReminder(n, curUID, 0)
    End Function

#End Region

End Class
