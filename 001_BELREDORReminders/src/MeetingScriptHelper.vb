' Bridges script in the hosted meeting editor, calendar and month-view pages to the desktop
' reminder logic. Each public method takes plain strings from the page and either drives the
' owning form, pushes results back through InvokeScript, or returns a pipe-delimited string for
' the page to split. An instance holds just one of three owners, chosen by its constructor, so a
' method that reaches another owner's field needs the matching constructor. AddTask is the save
' path: it validates, applies per-type rules for assignee, followers, project and chat key, then
' sends one task argument object. The date, time and leave helpers share ConvertToValidTime, the
' date converter's culture, the 1900 placeholder and Weekdays, and most members log their own
' exceptions.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System
Imports BELREDOR.Common
Imports BELREDOR.User
Imports OM.Packet
Imports BELREDOR.OMDB
Imports BELREDOR.Plugin
Imports BELREDOR.Leave.Admin
Imports System.Security.Permissions
Imports System.Windows.Forms

''' <summary>
''' ComVisible exposes the public members to COM callers, which is how page script reaches them, and
''' the FullTrust demand makes callers hold full trust under code access security. The class is
''' sealed, so none of these bridge methods can be overridden.
''' </summary>
<ComVisible(True), PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
Public NotInheritable Class MeetingScriptHelper
    ''' <summary>
    ''' Editor form used by AddTask, the searches, attachment handling and the leave helpers. Only
    ''' the AddMeeting constructor sets it, so on a helper built for a calendar those methods hit a
    ''' null reference that their catch blocks log.
    ''' </summary>
    Dim _meetingDetail As AddMeeting
    ''' <summary>
    ''' Week and day calendar form used by OpenEvent, OpenNewMeeting and the navigation methods;
    ''' only the frmReminder constructor sets it.
    ''' </summary>
    Dim _calendar As frmReminder
    ''' <summary>
    ''' Month view used by the month-view handlers; only the CalendarMonthView constructor sets it.
    ''' </summary>
    Dim _calendarMonthView As CalendarMonthView
    Private _spageIndex As Int16 = 0
    ''' <summary>
    ''' Each constructor fills exactly one owner field, and the other two stay Nothing for the
    ''' helper's lifetime.
    ''' </summary>
    Public Sub New(monthview As CalendarMonthView)
        _calendarMonthView = monthview
    End Sub
    Private prevsearchvalue As String = ""
    Public Sub New(tDetail As AddMeeting)
        _meetingDetail = tDetail
    End Sub
    Public Sub New(calendar As frmReminder)
        _calendar = calendar
    End Sub

    ''' <summary>
    ''' Returns the date-only pattern when the page passes "false" in any letter case, and the full
    ''' date-and-time pattern for anything else. Nothing is first turned into an empty string so
    ''' ToLower cannot throw, which means a missing argument yields the full pattern.
    ''' </summary>
    Public Function GetSystemDateFormat(time As String) As String
        Try
            If time Is Nothing Then time = String.Empty
            If time.ToLower = "false" Then
                Return TaskActions.SystemDateFormatToRome()
            End If
            Return TaskActions.SystemFullDateFormatToRome()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Passes through the time pattern from TaskActions; if that call throws, the error is logged
    ''' and the page receives Nothing.
    ''' </summary>
    Public Function GetSystemTimeFormat() As String
        Try
            Return TaskActions.SystemFullTimeFormatToRome()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Save handler for the editor, with every value arriving as a string from the page. Order
    ''' matters: dates are converted and joined with times, validated, fully completed tasks are
    ''' auto-closed, a close the user may not make is reverted, per-type rules adjust source,
    ''' project and assignee, then plain reminders are saved directly while other types get follower
    ''' and chat-key fixes and one OTProjectTaskArgs. Any exception is logged and reported back
    ''' through RaiseAddResponse with its message.
    ''' </summary>
    Public Sub AddTask(ByVal taskName As String,
                       ByVal startDate As String,
                       ByVal startTime As String,
                       ByVal endDate As String,
                       ByVal endTime As String,
                       ByVal sAssigneeID As String,
                       ByVal followers As String,
                       ByVal tStatusID As String,
                       ByVal percentageCompleted As String,
                       ByVal taskPriority As String,
                       ByVal projectName As String,
                       ByVal description As String,
                       ByVal isClosed As String,
                       ByVal assigneeName As String,
                       ByVal reminderTime As String,
                       ByVal reminderType As String,
                       ByVal isRepeat As String,
                       ByVal repeatAction As String,
                       ByVal attachments As String,
                       ByVal newAttachments As String,
                       ByVal isAllDay As String,
                       ByVal containsoumtask As String,
                       ByVal duration As String,
                       ByVal notifyMsg As String,
                       ByVal submissionComment As String,
                       ByVal taskStatusType As String)
        Try
            ' Lets the form process pending window messages before the save work starts.
            System.Windows.Forms.Application.DoEvents()
            Dim assigneeID As Long
            ' Empty or non-numeric text leaves assigneeID at 0, which the assignee rules below
            ' treat as unassigned.
            Long.TryParse(sAssigneeID, assigneeID)
            ' The save flag is set before validation, so it is already true even when validation
            ' rejects the input below.
            _meetingDetail.IsSavePressed = True
            ' Page dates are turned into Gregorian strings; empty ones stay empty and get the
            ' placeholder further down.
            If Not String.IsNullOrEmpty(startDate) Then startDate = ModRemind.DATE_CONVERTOR.ToGregorianDate(startDate)
            If Not String.IsNullOrEmpty(endDate) Then endDate = ModRemind.DATE_CONVERTOR.ToGregorianDate(endDate)
            ' Times are appended only for timed events: isAllDay empty or "0". For example, a
            ' start date with startTime "14:30" becomes "<date> 14:30", while an all-day event
            ' ("1") keeps its bare dates.
            If String.IsNullOrEmpty(isAllDay) OrElse isAllDay.Equals("0") Then
                If Not String.IsNullOrEmpty(startDate) AndAlso Not String.IsNullOrEmpty(startTime) Then _
                    startDate = String.Format("{0} {1}", startDate, startTime)
                If Not String.IsNullOrEmpty(endDate) AndAlso Not String.IsNullOrEmpty(endTime) Then _
                    endDate = String.Format("{0} {1}", endDate, endTime)
            End If
            ' Missing dates become the 1900 placeholder so the culture parser always gets a
            ' parsable string; other helpers in this class treat year 1900 as no date.
            If String.IsNullOrEmpty(startDate) Then startDate = "1900-01-01 00:00:00"
            If String.IsNullOrEmpty(endDate) Then endDate = "1900-01-01 00:00:00"
            Dim errorMessage As String = ""
            Dim syncErrorMsg As String = ""
            Dim eventStartDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, startDate)
            Dim eventFinishDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, endDate)

            ' A failed check with a message reports it through RaiseAddResponse and stops the
            ' save. A failed check with an empty message falls through, and the save continues.
            If Not ReminderActions.CheckEventValidity(_meetingDetail.ServerMeetingID,
                                                      reminderType,
                                                      eventStartDate,
                                                      eventFinishDate,
                                                      taskName, description, isRepeat,
                                                      sAssigneeID,
                                                      followers,
                                                      duration,
                                                      errorMessage,
                                                      _meetingDetail.IsOriginatedLeave) Then
                If Not String.IsNullOrEmpty(errorMessage) Then
                    TaskEventHandlers.RaiseAddResponse(False, Nothing, errorMessage)
                    Exit Sub
                End If
            End If
            ' Val reads leading digits, so empty or non-numeric text becomes type 0.
            Dim tReminderType As Int16 = Conversion.Val(reminderType)
            ' A task or own task at 100 percent whose status type is "O" or "R" is switched to the
            ' status ID looked up for "C" and marked closed. Any other status type keeps its
            ' status even at 100 percent.
            If Conversion.Val(percentageCompleted) = 100 AndAlso
                (tReminderType = ModRemind.ReminderType.Task OrElse tReminderType = ModRemind.ReminderType.OwnTask) Then
                Dim taskStatus As New OTTaskStatus
                Select Case taskStatusType
                    Case "O", "R"
                        tStatusID = taskStatus.GetTaskStatusID(ModRemind.OTDB, "C", _meetingDetail.Source, 0)
                        isClosed = 1
                End Select
            End If
            ' These guards keep Left, the comparisons and the argument assignments below from ever
            ' receiving Nothing.
            If taskName Is Nothing Then taskName = String.Empty
            If description Is Nothing Then description = String.Empty
            If notifyMsg Is Nothing Then notifyMsg = String.Empty

            Dim currentUserID As Long = UserServices.GetCurrentUserID()
            Dim projectID As Long = _meetingDetail.ProjectID
            ' isClosed can be the page's "1"/"0" or the number set just above; CBitToBoolean maps
            ' either to a Boolean.
            Dim isTaskClosed As Boolean = Func.CBitToBoolean(isClosed)
            Dim wasTaskClosed As Boolean = False
            Dim leaveUserID As Long
            ' If the task is being closed but the current user may not close it, the status falls
            ' back to the one found for "P" and the task stays open. wasTaskClosed records the
            ' revert so the submission comment is still attached for an existing task further
            ' down.
            If isTaskClosed AndAlso _
                Not TaskActions.IsEligibleClosedTaskForCurrentUser(_meetingDetail.ServerMeetingID,
                                                          _meetingDetail.Source,
                                                          _meetingDetail.TaskEventArg.CreatedBy,
                                                          assigneeID) Then
                tStatusID = New OTTaskStatus().GetTaskStatusID(ModRemind.OTDB, "P", _meetingDetail.Source, 0)
                isClosed = 0
                wasTaskClosed = True
                isTaskClosed = False
            End If
            Select Case tReminderType
                ' Meetings always take the meeting plugin source. When tasks are enabled and
                ' containsoumtask is "0", the project link is dropped; containsoumtask must not be
                ' Nothing here, or Equals throws into the catch.
                Case ModRemind.ReminderType.Meeting
                    _meetingDetail.Source = TaskActions.PLUGIN_IDENTIFIER

                    If PHost.IsTaskEnabled() AndAlso containsoumtask.Equals("0") Then
                        projectID = 0
                        projectName = String.Empty
                    End If

                ' A new task (server ID 0) gets an empty source, which the chat-key check below
                ' pairs with the "OT" prefix.
                Case ModRemind.ReminderType.Task
                    If _meetingDetail.ServerMeetingID = 0 Then _meetingDetail.Source = String.Empty
                ' A new own task takes the OT plugin source. Own tasks always run as
                ' ModRemind.OT_USER_ID instead of the signed-in user, and that ID then drives the
                ' assignee and follower defaults below.
                Case ModRemind.ReminderType.OwnTask
                    If _meetingDetail.ServerMeetingID = 0 Then _meetingDetail.Source = ModRemind.OT_PLUGIN_ID
                    currentUserID = ModRemind.OT_USER_ID
                ' Leaves never belong to a project. isApprover is true only when leave settings
                ' exist and list the current user as an approver.
                Case ModRemind.ReminderType.Leave
                    Dim isApprover As Boolean
                    _meetingDetail.Source = TaskActions.LE_PLUGIN_ID
                    projectID = 0
                    projectName = String.Empty
                    If _meetingDetail.ULeaveSettings IsNot Nothing Then _
                        Dim numberOfApprovers As Int16 = _meetingDetail.ULeaveSettings.Approvers.Count
                    If _meetingDetail.ULeaveSettings IsNot Nothing Then _
                        isApprover = _meetingDetail.ULeaveSettings.Approvers.Contains(currentUserID)
                    ' The current user becomes the assignee for an originated leave, or for a new
                    ' leave with settings where there are no approvers at all, or where the chosen
                    ' assignee is empty or self and the user is an approver. AndAlso binds tighter
                    ' than OrElse, so the approver test pairs only with the assignee test.
                    If _meetingDetail.IsOriginatedLeave OrElse
                        (_meetingDetail.ServerMeetingID = 0 AndAlso _
                        _meetingDetail.ULeaveSettings IsNot Nothing AndAlso
                        (_meetingDetail.ULeaveSettings.Approvers.Count = 0 OrElse
                        (assigneeID = 0 OrElse assigneeID = currentUserID) AndAlso
                        isApprover <> False)) Then
                        ' For an originated leave the picked assignee is kept as a follower before
                        ' the current user takes over. Wrapping in "," and "||" matches whole
                        ' tokens, so ID 12 does not match "112||". Example: followers "5||" plus 7
                        ' gives "5||,7||", and empty followers give ",7||", trimmed to "7||".
                        If _meetingDetail.IsOriginatedLeave Then
                            leaveUserID = assigneeID
                            If String.Format(",{0}||", followers).IndexOf(String.Format(",{0}||", leaveUserID)) = -1 Then
                                followers &= String.Format(",{0}||", leaveUserID)
                                If followers.StartsWith(",") Then followers = followers.Substring(1)
                            End If
                        End If
                        assigneeID = currentUserID
                        assigneeName = UserServices.GetCurrentUserDisplayName()
                        ' Leave records are sent with a percentage of 1.
                        percentageCompleted = 1
                    End If
                ' All remaining types go through ReminderActions.AddReminder with only name,
                ' start, followers, description and repeat data, then the form closes and the
                ' method returns without building task arguments. A Reminder with no followers is
                ' addressed to the current user.
                Case Else
                    If tReminderType = ModRemind.ReminderType.Reminder AndAlso String.IsNullOrEmpty(followers) Then
                        followers = currentUserID
                    End If
                    ReminderActions.AddReminder(_meetingDetail.MessageID, _meetingDetail.ServerMeetingID,
                                                taskName,
                                                startDate,
                                                followers,
                                                description,
                                                reminderType, isRepeat, repeatAction)
                    _meetingDetail.IsFormClose = True
                    _meetingDetail.CloseForm(False)
                    Exit Sub
            End Select
            ' An unassigned event defaults to the current user unless a chat-room follower (a
            ' token ending "||C") is present, in which case it stays unassigned. When someone else
            ' is assigned, the current user is added as a follower unless already listed or a room
            ' is listed. A non-empty list on a remote-server event (RemoteServerID not 0) is left
            ' as is.
            If assigneeID = 0 Then
                assigneeID = currentUserID
                If followers.Contains("||C") Then assigneeID = 0
            Else
                If assigneeID <> currentUserID Then
                    If String.IsNullOrEmpty(followers) OrElse
                        (String.Format(",{0}||", followers).IndexOf(String.Format(",{0}||", currentUserID)) = -1 AndAlso
                          String.Format("{0},", followers).IndexOf("||C,") = -1) Then

                        If String.IsNullOrEmpty(followers) Then
                            ' An empty follower list becomes the bare current user ID, without the
                            ' "||" suffix that appended entries carry.
                            followers = currentUserID
                        Else
                            If _meetingDetail.RemoteServerID = 0 Then followers &= String.Format(",{0}||", currentUserID)
                        End If
                    End If
                End If
            End If
            ' An empty description is filled with the name. The name is then cut to 250
            ' characters, and the description is cleared again only if the two still match. A name
            ' longer than 250 characters therefore keeps its full text as the description.
            Dim isDescriptionEmpty As Boolean
            If String.IsNullOrEmpty(description) Then
                description = taskName
                isDescriptionEmpty = True
            End If
            taskName = Left(taskName, 250)
            If isDescriptionEmpty AndAlso taskName = description Then description = String.Empty
            ' Only new events check the group chat key. Its prefix must match the source: "MT" for
            ' meetings, "OT" for an empty or own-task source, "LE" for leave. A missing key or a
            ' wrong prefix gets a fresh key from CreateGroupChatKey, while any other source keeps
            ' its non-empty key.
            If _meetingDetail.ServerMeetingID = 0 Then
                Dim isInvalidKey As Boolean
                If Not String.IsNullOrEmpty(_meetingDetail.GroupChatKey) Then
                    Select Case _meetingDetail.Source
                        Case TaskActions.PLUGIN_IDENTIFIER
                            isInvalidKey = Not _meetingDetail.GroupChatKey.StartsWith("MT")
                        Case "", ModRemind.OT_PLUGIN_ID
                            isInvalidKey = Not _meetingDetail.GroupChatKey.StartsWith("OT")
                        Case TaskActions.LE_PLUGIN_ID
                            isInvalidKey = Not _meetingDetail.GroupChatKey.StartsWith("LE")
                    End Select
                Else
                    isInvalidKey = True
                End If
                If isInvalidKey Then _meetingDetail.GroupChatKey = TaskActions.CreateGroupChatKey(_meetingDetail.Source)
            End If
            ' Dates are parsed again from the combined strings, and ReminderDate starts at
            ' MINDATE, meaning no reminder until the type-specific block below sets one.
            Dim tProjectTaskArgs As New OTProjectTaskArgs
            tProjectTaskArgs.ServerTaskID = _meetingDetail.ServerMeetingID
            tProjectTaskArgs.Source = _meetingDetail.Source
            tProjectTaskArgs.TaskName = taskName
            tProjectTaskArgs.StartDate = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, startDate)
            tProjectTaskArgs.FinishDate = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, endDate)
            ' Val turns an empty or non-numeric status into 0.
            tProjectTaskArgs.TaskStatusID = Conversion.Val(tStatusID)
            tProjectTaskArgs.AssigneeID = assigneeID
            tProjectTaskArgs.TempFollowers = followers
            tProjectTaskArgs.ProjectID = projectID
            tProjectTaskArgs.ProjectName = projectName
            ' percentageCompleted must be numeric here; CLng throws on other text, and the save
            ' ends in the catch with a failed add response.
            tProjectTaskArgs.PercentageComplete = CLng(percentageCompleted)
            tProjectTaskArgs.ReminderDate = ModRemind.MINDATE
            tProjectTaskArgs.TaskPriority = taskPriority
            tProjectTaskArgs.Description = description
            tProjectTaskArgs.IsClosed = isTaskClosed
            tProjectTaskArgs.AssigneeName = assigneeName
            tProjectTaskArgs.GroupChatKey = _meetingDetail.GroupChatKey
            tProjectTaskArgs.AttachmentFiles = attachments
            ' Repeat carries repeatAction only when isRepeat is "1". IIf evaluates both branches,
            ' so isRepeat and repeatAction must both be present.
            tProjectTaskArgs.Repeat = IIf(isRepeat.Equals("1"), repeatAction, String.Empty)
            ' Duration holds 1 for all-day and 0 for timed events; for leave it is overwritten
            ' with the parsed duration below.
            tProjectTaskArgs.Duration = Func.CBit(isAllDay.Equals("1"))
            tProjectTaskArgs.RemoteServerID = _meetingDetail.RemoteServerID
            ' CreatedBy is the original assignee for an originated leave and 0 in every other
            ' case.
            tProjectTaskArgs.CreatedBy = leaveUserID
            tProjectTaskArgs.NotifyMessage = notifyMsg

            Select Case tReminderType
                Case ModRemind.ReminderType.Task, ModRemind.ReminderType.OwnTask
                    ' Tasks get a reminder date only when the page sent one; reminderTime must not
                    ' be Nothing because Trim runs first.
                    reminderTime = reminderTime.Trim
                    If Not String.IsNullOrEmpty(reminderTime) Then _
                                    tProjectTaskArgs.ReminderDate = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, reminderTime)
                    ' Notes are set only for existing tasks, and only when a comment was typed or
                    ' the close was reverted above; in the reverted case an empty comment is still
                    ' passed.
                    If _meetingDetail.ServerMeetingID > 0 Then
                        If Not String.IsNullOrEmpty(submissionComment) OrElse wasTaskClosed Then
                            tProjectTaskArgs.Notes = submissionComment
                        End If
                    End If
                Case ModRemind.ReminderType.Leave
                    ' Unparsable leave duration text leaves Duration at 0, and leave records carry
                    ' no name.
                    Long.TryParse(duration, tProjectTaskArgs.Duration)
                    tProjectTaskArgs.TaskName = String.Empty
                Case ModRemind.ReminderType.Meeting
                    ' For a meeting with a clock time, percentageCompleted is reused as the
                    ' reminder lead in minutes: a 09:30 start with "15" gives a 09:15 reminder. A
                    ' midnight start or a zero or empty lead keeps MINDATE.
                    If tProjectTaskArgs.StartDate.Hour > 0 OrElse tProjectTaskArgs.StartDate.Minute > 0 Then
                        If Val(percentageCompleted) > 0 Then tProjectTaskArgs.ReminderDate = DateAdd(DateInterval.Minute, -(Val(percentageCompleted)), tProjectTaskArgs.StartDate)
                    End If
            End Select
            ' With new attachments, the arguments go to an EventFileWorker stored on the form,
            ' which sends from its queue; AddEvent is called directly only when there are no new
            ' files. RaiseAfterAddEvent fires in both cases.
            If Not String.IsNullOrEmpty(newAttachments) Then
                _meetingDetail.FileWorker = New EventFileWorker(_meetingDetail, tProjectTaskArgs, newAttachments)
                _meetingDetail.FileWorker.SendFromQueue()
            Else
                ReminderActions.AddEvent(tProjectTaskArgs)
            End If
            TaskEventHandlers.RaiseAfterAddEvent(tProjectTaskArgs)
        Catch ex As Exception
            Func.LogData(ex)
            TaskEventHandlers.RaiseAddResponse(False, Nothing, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Needs the calendar constructor. Val reads eventID and eventType, rsid falls back to 0 on bad
    ''' text, and edit counts as true only for "1".
    ''' </summary>
    Public Sub OpenEvent(eventID As String, eventType As String, eventDate As String, edit As String, rsid As String)
        Try

            Dim rs_id As Long
            Long.TryParse(rsid, rs_id)
            _calendar.DisplayReminder(eventDate, Conversion.Val(eventID), Conversion.Val(eventType), False, edit.Equals("1"), rs_id, "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needs the month-view constructor.
    ''' </summary>
    Public Sub OpenNewMeetingInCalendarMonthView()
        Try
            _calendarMonthView.NewMeetingClick()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sent to the page as "1" or "0" through CBit.
    ''' </summary>
    Public Function GetIsOriginatedLeave() As String
        Try
            Return Func.CBit(_meetingDetail.IsOriginatedLeave)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Leaves month view on the host first, then opens a blank meeting (ID 0) with the calendar's
    ''' task mode and key and the date currently selected in the calendar.
    ''' </summary>
    Public Sub OpenNewMeeting()
        Try
            ModRemind.PHost.SetCalendarMonthView(False)
            ReminderActions.OpenMeeting(0, ModRemind.ReminderType.Meeting, _calendar.TaskMode, _calendar.TaskKey, False, _calendar.CalendarInterface.GetSelReminderDate, Nothing, False, 0, 0, "", 0, "", False, Nothing, 0)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Single best-match autocomplete. It returns the first user whose name starts with the text as
    ''' "id||name||photo||". For type "F" only, it can instead return a chat room as
    ''' "key||name||photo||C" or a department as "name||name||image||D". Empty text returns an empty
    ''' string, and no match returns Nothing.
    ''' </summary>
    Public Function SearchUser(searchVal As String, type As String, excludeUsers As String, projectname As String) As String
        Try
            If String.IsNullOrEmpty(searchVal) Then Return String.Empty
            ' excludeUsers is the comma list of entries already chosen and must not be Nothing.
            Dim blockedUsers As String() = excludeUsers.Split(New Char() {","c}).Select(Function(u) u).ToArray()
            Dim blockedUserIDs As Long() = {}
            Dim blockedGroupNames As String() = {}
            Dim blockedDepartmentNames As String() = {}
            ' For type "A" every token is a bare numeric ID, and an empty list is skipped so CLng
            ' never sees "". For other types the suffix gives the kind: "id||" user, "name||C"
            ' room, "name||D" department, and the text before the first pipe is the key.
            If (type = "A") Then
                If Not String.IsNullOrEmpty(excludeUsers) Then
                    blockedUserIDs = blockedUsers.Select(Function(u) CLng(u)).ToArray()
                End If
            Else
                blockedUserIDs = blockedUsers.Where(Function(u) u.EndsWith("||")).Select(Function(u) CLng(u.Split("|")(0))).ToArray()
                blockedGroupNames = blockedUsers.Where(Function(u) u.EndsWith("||C")).Select(Function(u) u.Split("|")(0)).ToArray()
                blockedDepartmentNames = blockedUsers.Where(Function(u) u.EndsWith("||D")).Select(Function(u) u.Split("|")(0)).ToArray()
            End If
            searchVal = searchVal.ToLower()
            Dim users = UserServices.GetUserList()
            Dim chatRoomUserIDs As List(Of Long)
            ' A project name limits candidates to members of that chat room; an unknown room
            ' leaves the full user list.
            If Not String.IsNullOrEmpty(projectname) Then

                Dim cRoom = UserServices.GetChatRoom(projectname)
                If cRoom IsNot Nothing Then
                    chatRoomUserIDs = UserServices.GetChatRoomUserList({cRoom.ChatRoomID})
                    users = users.Where(Function(u) chatRoomUserIDs.Contains(u.UserId)).ToList()
                End If
            End If
            ' Matching is a case-insensitive prefix on the display name after excluded IDs are
            ' dropped, and the user list order decides which match wins.
            Dim filteredUsers = users.Where(Function(u) Not blockedUserIDs.Contains(u.UserId) _
                                                        AndAlso u.Name.ToLower().StartsWith(searchVal))
            Dim user = filteredUsers.Select(Function(u) u).FirstOrDefault()
            If user IsNot Nothing Then
                Return String.Format("{0}||{1}||{2}||", user.UserId, user.Name, UserServices.GetUserPhotoPath(user, ""))
            End If
            ' Followers may also match the project's own room (key equal to projectname) when
            ' nothing at all is excluded. With no project, they may match a department whose name
            ' starts with the text and is not already excluded.
            If type = "F" Then
                If String.IsNullOrEmpty(projectname) OrElse blockedGroupNames.Count = 0 Then
                    If String.IsNullOrEmpty(excludeUsers) Then
                        Dim room = UserServices.GetChatRooms().Where(Function(c) projectname = c.ChatRoomKey AndAlso _
                                                                                 c.ChatRoomName.ToLower().StartsWith(searchVal)).Select(Function(c) c)
                        Dim acRoom = room.FirstOrDefault()
                        If acRoom IsNot Nothing Then
                            Return String.Format("{0}||{1}||{2}||{3}", acRoom.ChatRoomKey, acRoom.ChatRoomName, acRoom.PhotoPath, "C")
                        End If
                    End If
                    If String.IsNullOrEmpty(projectname) Then
                        Dim group = UserServices.GetUserGroupsOnly().Where(Function(g) Not blockedDepartmentNames.Contains(g.Groupname) AndAlso _
                                             g.Groupname.ToLower().StartsWith(searchVal)).Select(Function(g) g)
                        Dim agGroup = group.FirstOrDefault()
                        If agGroup IsNot Nothing Then
                            Return String.Format("{0}||{1}||{2}||{3}", agGroup.Groupname, agGroup.Groupname, UserServices.GetDepartmentImagePath(), "D")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Fills the page's assignee dropdown through script instead of returning. The list is cleared
    ''' first, then each match is added with its escaped name, ID, absolute photo path and an empty
    ''' kind. Nothing is added for empty text or a single-user remote event.
    ''' </summary>
    Public Sub SearchAssigneeUser(eventType As String, searchVal As String, excludeUsers As String, projectname As String)
        Try

            Dim eType As Int16 = Conversion.Val(eventType)
            _meetingDetail.webMeeting.Document.InvokeScript("clearassigneeuserlist", New String() {})
            If String.IsNullOrEmpty(searchVal) OrElse _meetingDetail.IsRemoteServerSingleUserEvent Then Exit Sub
            searchVal = searchVal.ToLower()
            ' Own tasks search the editor's project user list instead, using the same script
            ' callback.
            If eType = ModRemind.ReminderType.OwnTask Then
                NewSearchOTUser(searchVal, excludeUsers, projectname, "addassigneesearchusertolist")
                Exit Sub
            End If


            ' Typing "me" searches for the current user's own name.
            If searchVal = "me" Then searchVal = UserServices.GetCurrentUser().Name.ToLower()
            Dim users = UserServices.GetUserList()

            If Not String.IsNullOrEmpty(projectname) Then
                Dim cRoom = UserServices.GetChatRoom(projectname)
                If cRoom IsNot Nothing Then
                    ' Remote-server events list the room's members by server user ID, up to ten
                    ' sorted by name, and return without touching local users.
                    If _meetingDetail.RemoteServerID > 0 Then
                        Dim members As List(Of ChatRoomUserInfo) = UserServices.GetChatRoomFullUserList(cRoom.ChatRoomKey)
                        members = members.Where(Function(u) u.UserDisplayName.ToLower().StartsWith(searchVal)).OrderBy(Function(u) u.UserDisplayName).Select(Function(u) u).Take(10).ToList()
                        If members IsNot Nothing AndAlso members.Count > 0 Then
                            For Each member In members

                                _meetingDetail.webMeeting.Document.InvokeScript("addassigneesearchusertolist", New String() {ModRemind.EscapeSingleQuotes(member.UserDisplayName),
                                                                                                            member.ServerUserID,
                                                                                                            ModRemind.ToAbsolutePath(UserServices.GetUserPhotoPath(Nothing, member.UserDisplayName)), ""})
                            Next
                        End If
                        Exit Sub
                    End If


                    ' Local events keep only users who are members of the project's chat room.
                    Dim chatRoomUserIDs As List(Of Long) = UserServices.GetChatRoomUserList({cRoom.ChatRoomID})
                    users = users.Where(Function(u) chatRoomUserIDs.Contains(u.UserId)).ToList()
                End If
            End If
            Dim listForAssigneeUser As List(Of UserInfo) = Nothing
            ' For type 10, an originated leave allows the current user plus users or groups listed
            ' in ApprovedUsers as ",id||" or ",group||" tokens, with "-1" meaning everyone.
            ' Otherwise only configured approvers qualify. Both branches need ULeaveSettings to be
            ' set.
            If eventType = CStr(10) Then
                If _meetingDetail.IsOriginatedLeave Then
                    Dim appUsers As String = _meetingDetail.ULeaveSettings.ApprovedUsers
                    Dim currID As Long = UserServices.GetCurrentUserID()
                    users = users.Where(Function(u)
                                            Return appUsers = "-1" OrElse
                                                u.UserId = currID OrElse
                                                ("," & appUsers).Contains(String.Format(",{0}||", u.UserId)) OrElse
                                                ("," & appUsers).Contains(String.Format(",{0}||", u.Groupname))
                                        End Function).ToList()
                Else
                    users = users.Where(Function(u) _meetingDetail.ULeaveSettings.Approvers.Contains(u.UserId)).ToList()
                End If
            End If
            ' Prefix matches, sorted by name and capped at ten.
            listForAssigneeUser = users.Where(Function(u) u.Name.ToLower().StartsWith(searchVal)).OrderBy(Function(u) u.Name).Select(Function(u) u).Take(10).ToList()

            ' For type 10, a list shorter than ten is topped up with up to ten non-matching
            ' candidates, so approvers still show when the text fits nobody; the list can hold up
            ' to nineteen entries.
            If eventType = 10 Then
                If listForAssigneeUser Is Nothing OrElse listForAssigneeUser.Count < 10 Then
                    If listForAssigneeUser Is Nothing Then listForAssigneeUser = New List(Of UserInfo)
                    listForAssigneeUser.AddRange(users.Where(Function(u) Not u.Name.ToLower().StartsWith(searchVal)).OrderBy(Function(u) u.Name).Select(Function(u) u).Take(10).ToList())
                End If
            End If

            If listForAssigneeUser IsNot Nothing AndAlso listForAssigneeUser.Count > 0 Then
                For Each user As UserInfo In listForAssigneeUser

                    _meetingDetail.webMeeting.Document.InvokeScript("addassigneesearchusertolist", New String() {ModRemind.EscapeSingleQuotes(user.Name),
                                                                                                user.UserId,
                                                                                                ModRemind.ToAbsolutePath(UserServices.GetUserPhotoPath(user, "")), ""})
                Next
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Translates a UI string for the page through ModRemind.ChangeLanguageForText.
    ''' </summary>
    Public Function changelanguage(ByVal st As String) As String
        Try
            Return ModRemind.ChangeLanguageForText(st)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Fills the follower dropdown through script, in this order: users, then the project's chat
    ''' room, then departments. Each entry carries a kind flag: "" user, "C" room, "D" department.
    ''' Excluded entries are filtered, and the list is cleared first.
    ''' </summary>
    Public Sub SearchFollowerUser(eventType As String, searchVal As String, excludeUsers As String, projectname As String)
        Try

            Dim eType As Int16 = Conversion.Val(eventType)
            _meetingDetail.webMeeting.Document.InvokeScript("clearfolloweruserlist", New String() {})
            If String.IsNullOrEmpty(searchVal) OrElse _meetingDetail.IsRemoteServerSingleUserEvent Then Exit Sub
            If eType = ModRemind.ReminderType.OwnTask Then
                NewSearchOTUser(searchVal, excludeUsers, projectname, "addfollowersearchusertolist")
                Exit Sub
            End If


            ' Reminders and messages drop the project and offer no departments. Meetings and tasks
            ' keep the project filter. Every other type drops the project but still offers
            ' departments.
            Dim isNotLeave As Boolean = True
            Select Case eType
                Case ModRemind.ReminderType.Reminder, ModRemind.ReminderType.Message
                    projectname = String.Empty
                    isNotLeave = False
                Case ModRemind.ReminderType.Meeting, ModRemind.ReminderType.Task
                Case Else
                    projectname = String.Empty
            End Select

            ' Exclusion tokens are parsed as in SearchUser; a token ending "||" whose key is not
            ' numeric makes CLng throw into the catch.
            Dim blockedUsers As String() = excludeUsers.Split(New Char() {","c}).Select(Function(u) u).ToArray()
            Dim blockedUserIDs As Long() = {}
            Dim blockedGroupNames As String() = {}
            Dim blockedDepartmentNames As String() = {}
            blockedUserIDs = blockedUsers.Where(Function(u) u.EndsWith("||")).Select(Function(u) CLng(u.Split("|")(0))).ToArray()
            blockedGroupNames = blockedUsers.Where(Function(u) u.EndsWith("||C")).Select(Function(u) u.Split("|")(0)).ToArray()
            blockedDepartmentNames = blockedUsers.Where(Function(u) u.EndsWith("||D")).Select(Function(u) u.Split("|")(0)).ToArray()

            searchVal = searchVal.ToLower()
            If searchVal = "me" Then searchVal = UserServices.GetCurrentUser().Name.ToLower()
            Dim users = UserServices.GetUserList()
            If Not String.IsNullOrEmpty(projectname) Then

                Dim cRoom = UserServices.GetChatRoom(projectname)
                If cRoom IsNot Nothing Then
                    ' Remote-server events list room members by server ID, skipping excluded IDs.
                    ' Unlike the assignee search this does not return, so the room and department
                    ' steps still run, and the local-user block is skipped because RemoteServerID
                    ' is not 0.
                    If _meetingDetail.RemoteServerID > 0 Then
                        Dim members As List(Of ChatRoomUserInfo) = UserServices.GetChatRoomFullUserList(cRoom.ChatRoomKey)
                        members = members.Where(Function(u) Not blockedUserIDs.Contains(u.ServerUserID) _
                                                    AndAlso u.UserDisplayName.ToLower().StartsWith(searchVal)).OrderBy(Function(u) u.UserDisplayName).Select(Function(u) u).Take(10).ToList()
                        If members IsNot Nothing AndAlso members.Count > 0 Then
                            For Each member In members

                                _meetingDetail.webMeeting.Document.InvokeScript("addfollowersearchusertolist", New String() {ModRemind.EscapeSingleQuotes(member.UserDisplayName),
                                                                                                            member.ServerUserID,
                                                                                                            ModRemind.ToAbsolutePath(UserServices.GetUserPhotoPath(Nothing, member.UserDisplayName)), ""})
                            Next
                        End If
                    Else
                        Dim chatRoomUserIDs As List(Of Long) = UserServices.GetChatRoomUserList({cRoom.ChatRoomID})
                        users = users.Where(Function(u) chatRoomUserIDs.Contains(u.UserId)).ToList()
                    End If
                End If
            End If

            If _meetingDetail.RemoteServerID = 0 Then
                Dim filteredUsers = users.Where(Function(u) Not blockedUserIDs.Contains(u.UserId) _
                                                            AndAlso u.Name.ToLower().StartsWith(searchVal))
                Dim listForFollowerUser As UserInfo() = filteredUsers.OrderBy(Function(u) u.Name).Select(Function(u) u).Take(10).ToArray()
                If listForFollowerUser IsNot Nothing AndAlso listForFollowerUser.Count > 0 Then
                    For Each user As UserInfo In listForFollowerUser

                        _meetingDetail.webMeeting.Document.InvokeScript("addfollowersearchusertolist", New String() {ModRemind.EscapeSingleQuotes(user.Name),
                                                                                                    user.UserId,
                                                                                                    ModRemind.ToAbsolutePath(UserServices.GetUserPhotoPath(user, "")), ""})
                    Next

                End If
            End If
            ' The project's own room is offered only when no room has been picked yet and its name
            ' starts with the text.
            If Not String.IsNullOrEmpty(projectname) AndAlso blockedGroupNames.Count = 0 Then
                Dim room As ChatRoomInfo = Nothing
                room = UserServices.GetChatRooms().Where(Function(c) projectname = c.ChatRoomKey AndAlso _
                                                                                c.ChatRoomName.ToLower().StartsWith(searchVal)).FirstOrDefault()
                If room IsNot Nothing Then

                    _meetingDetail.webMeeting.Document.InvokeScript("addfollowersearchusertolist", New String() {room.ChatRoomName, room.ChatRoomKey, room.PhotoPath, "C"})

                End If
            End If

            ' Departments are offered only without a project and outside reminders and messages,
            ' up to ten sorted by name.
            If String.IsNullOrEmpty(projectname) Then
                If isNotLeave Then
                    Dim groups() As GroupInfo = UserServices.GetUserGroupsOnly().Where(Function(g) Not blockedDepartmentNames.Contains(g.Groupname) AndAlso _
                                                                    g.Groupname.ToLower().StartsWith(searchVal)).OrderBy(Function(g) g.Groupname).Select(Function(g) g).Take(10).ToArray()

                    If groups IsNot Nothing AndAlso groups.Count > 0 Then
                        For Each group In groups

                            _meetingDetail.webMeeting.Document.InvokeScript("addfollowersearchusertolist", New String() {group.Groupname, group.Groupname, UserServices.GetDepartmentImagePath(), "D"})
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Searches the editor's ProjectUsers instead of the global user list. It pushes up to ten
    ''' prefix matches, sorted by assignee name, to the named script function with kind "OT", and
    ''' skips tokens ending "||OT". Empty text or no loaded project users returns an empty string
    ''' before any script call.
    ''' </summary>
    Public Function NewSearchOTUser(searchVal As String, excludeUsers As String, projectname As String, jsFuncName As String) As String
        Try
            If String.IsNullOrEmpty(searchVal) OrElse _meetingDetail.ProjectUsers Is Nothing Then Return String.Empty
            Dim blockedUsers As String() = excludeUsers.Split(New Char() {","c}).Select(Function(u) u).ToArray()
            Dim blockedOTUserIDs As Long() = {}
            blockedOTUserIDs = blockedUsers.Where(Function(u) u.EndsWith("||OT")).Select(Function(u) CLng(u.Split("|")(0))).ToArray()
            searchVal = searchVal.ToLower()
            Dim filteredUsers = _meetingDetail.ProjectUsers.Where(Function(u) Not blockedOTUserIDs.Contains(u.user_id) _
                                                        AndAlso u.assignee_name.ToLower().StartsWith(searchVal))
            Dim projectUsers As ProjectUserArg() = filteredUsers.OrderBy(Function(u) u.assignee_name).Select(Function(u) u).Take(10).ToArray()
            If projectUsers IsNot Nothing Then
                For Each user As ProjectUserArg In projectUsers
                    _meetingDetail.webMeeting.Document.InvokeScript(jsFuncName, New String() {ModRemind.EscapeSingleQuotes(user.assignee_name),
                                                                                             user.user_id,
                                                                                             ModRemind.ToAbsolutePath(UserServices.GetUserPhotoPath(Nothing, user.assignee_name)), "OT"})
                Next
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Single best-match version of NewSearchOTUser: returns "id||name||photo||OT" for the first
    ''' project user whose name starts with the text. It expects ProjectUsers to be loaded.
    ''' </summary>
    Public Function SearchOTUser(searchVal As String, type As String, excludeUsers As String, projectname As String) As String
        Try
            If String.IsNullOrEmpty(searchVal) Then Return String.Empty
            Dim blockedUsers As String() = excludeUsers.Split(New Char() {","c}).Select(Function(u) u).ToArray()
            Dim blockedOTUserIDs As Long() = {}
            blockedOTUserIDs = blockedUsers.Where(Function(u) u.EndsWith("||OT")).Select(Function(u) CLng(u.Split("|")(0))).ToArray()
            searchVal = searchVal.ToLower()
            Dim filteredUsers = _meetingDetail.ProjectUsers.Where(Function(u) Not blockedOTUserIDs.Contains(u.user_id) _
                                                        AndAlso u.assignee_name.ToLower().StartsWith(searchVal))
            Dim projectUser As ProjectUserArg = filteredUsers.Select(Function(u) u).FirstOrDefault()
            If projectUser IsNot Nothing Then _
                Return String.Format("{0}||{1}||{2}||{3}", projectUser.user_id, projectUser.assignee_name, UserServices.GetUserPhotoPath(Nothing, projectUser.assignee_name), "OT")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The event's values are read before the close is queued. BeginInvoke posts CloseForm to the
    ''' form's UI thread and returns at once, so the group chat can open while the form is still
    ''' closing. The chat opens only when the editor came from a parent chat (OpenParentKey set).
    ''' </summary>
    Public Sub CloseMe()
        Try
            Dim parentKey As String = _meetingDetail.OpenParentKey
            Dim mtID As Long = _meetingDetail.ServerMeetingID
            Dim mtType As String = _meetingDetail.Source
            _meetingDetail.BeginInvoke(New MethodInvoker(Sub()
                                                            _meetingDetail.CloseForm(False)
                                                        End Sub))
            If Not String.IsNullOrEmpty(parentKey) Then ReminderActions.OpenGroupChat(mtID, mtType, Nothing, _meetingDetail.RemoteServerID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub OpenGroupChat()
        Try
            ' Opens the chat tied to this event by server ID, source and remote server.
            ReminderActions.OpenGroupChat(_meetingDetail.ServerMeetingID, _meetingDetail.Source, Nothing, _meetingDetail.RemoteServerID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets a reminder mins minutes after the converter's current date and shows it on the form;
    ''' 30, for example, means half an hour from now.
    ''' </summary>
    Public Sub SetReminderTime(mins As Int16)
        Try
            Dim reminderTime As DateTime = DateAdd(DateInterval.Minute, mins, ModRemind.DATE_CONVERTOR.TodayCultureDate())
            _meetingDetail.DisplayReminderTime(reminderTime)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Function GetCurrentDate() As String
        ' Lowercases D and Y in the system pattern because .NET reads only lowercase d and y as
        ' day and year specifiers. This member has no handler, so a failure reaches the script
        ' caller.
        Return Now.ToString(TaskActions.SystemDateFormatToRome().Replace("D", "d").Replace("Y", "y"))
    End Function


    ''' <summary>
    ''' Suggests a start time for a new event and returns it in display time format; dt is the
    ''' chosen date, used only to detect a future day.
    ''' </summary>
    Public Function GetCurrentTime(dt As String) As String
        Try
            Dim todayDate As DateTime = Now.Date

            Dim minute As Int16 = Now.Minute
            Dim remainingMins As Int16 = minute Mod 15
            Dim returnMinutes As Int16 = minute
            ' The hour always comes from defaultToday, which starts one hour ahead: at 10:37 the
            ' minute rounds to 45 and the result is 11:45.
            Dim defaultToday As DateTime = Now.AddHours(1)
            Dim defaultTime As DateTime = ModRemind.MINDATE
            If Not String.IsNullOrEmpty(dt) Then todayDate = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, dt)
            If Not String.IsNullOrEmpty(_meetingDetail.DefaultDate) Then _
                defaultTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, _meetingDetail.DefaultDate)
            ' A preset default date counts only if it lies after now and is not at midnight; its
            ' own hour and minute are then used unchanged.
            If defaultTime > Now AndAlso (defaultTime.Hour > 0 OrElse defaultTime.Minute > 0) Then
                defaultToday = defaultTime
                returnMinutes = defaultToday.Minute
            Else
                If remainingMins > 0 Then
                    returnMinutes = minute - remainingMins + 15 ' Rounding up to the next meeting time

                    ' Past :45 the rounding would reach 60, which is not a valid minute, so it
                    ' falls back to the quarter just passed: minute 52 gives 45, not the next
                    ' hour.
                    If returnMinutes >= 60 Then returnMinutes = minute - remainingMins
                End If
                Dim officeStartTime As DateTime = GetOfficeStartTime()
                ' The office start time replaces the rounded value only for a date after today,
                ' and only when settings gave a real time (year after the 1900 placeholder, hour
                ' not zero).
                If officeStartTime.Year > 1900 AndAlso officeStartTime.Hour > 0 Then
                    If DateDiff(DateInterval.Day, Now.Date, todayDate.Date) > 0 Then
                        defaultToday = officeStartTime
                        returnMinutes = officeStartTime.Minute
                    End If
                End If
            End If
            Return TaskActions.DisplayRomeTimeFormat(New DateTime(defaultToday.Year, defaultToday.Month, defaultToday.Day, _
                                                                     defaultToday.Hour, returnMinutes, 0))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds one hour to the start time, parsed on today's date: "09:30" gives 10:30. An empty start
    ''' returns empty, and 23:30 gives 00:30 because only the time is shown.
    ''' </summary>
    Public Function GetFinishTime(sTime As String) As String
        Try
            If String.IsNullOrEmpty(sTime) Then Return String.Empty
            Dim sDateTime As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, String.Format("{0} {1}", Now.ToString("yyyy-MM-dd"), sTime))
            Return TaskActions.DisplayRomeTimeFormat(DateAdd(DateInterval.Hour, 1, sDateTime))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' For any day other than today this returns the office start time as "HH:mm:00", or empty
    ''' without settings. For today it rounds forward to the next half hour: 10:10 gives 10:30,
    ''' 10:40 gives 11:00, and exactly 10:00 moves a full 30 minutes to 10:30. Seconds are always
    ''' ":00".
    ''' </summary>
    Public Function GetCurrentStartingTime(dt As String) As String
        Try
            Dim todayDate As DateTime = Now.Date
            If Not String.IsNullOrEmpty(dt) Then todayDate = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, dt).Date
            If DateDiff(DateInterval.Day, todayDate, Now.Date) <> 0 Then
                Dim officeStartTime As DateTime = GetOfficeStartTime()
                If officeStartTime.Year > 1900 Then Return String.Format("{0}:00", officeStartTime.ToString("HH:mm"))
                Return String.Empty
            End If
            Dim minute As Int16 = Now.Minute
            Dim remainingMins As Int16 = minute Mod 30
            Dim returnMinutes As Int16 = minute
            If remainingMins > 0 Then returnMinutes = 30 - remainingMins
            If returnMinutes <= 0 Then returnMinutes = 30
            Return DateAdd(DateInterval.Minute, returnMinutes, Now).ToString("HH:mm") & ":00"

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Joins today's date with the calendar's OfficeStartTime string. Without leave settings or an
    ''' office time it returns MINDATE, and callers test Year &gt; 1900 to tell a configured time
    ''' from this fallback.
    ''' </summary>
    Private Function GetOfficeStartTime() As DateTime
        Try
            If _meetingDetail.ULeaveSettings IsNot Nothing AndAlso _
                Not String.IsNullOrEmpty(_meetingDetail.ULeaveSettings.Calendar.OfficeStartTime) Then
                Return Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, _
                    String.Format("{0} {1}", Now.ToString("yyyy-MM-dd"), _meetingDetail.ULeaveSettings.Calendar.OfficeStartTime))
            End If
            Return ModRemind.MINDATE
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    Public Function ValidateTime(ByVal dt As String, ByVal time As String) As String
        Try
            Return String.Empty
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Recomputes the end after a start or end edit and returns "endDate||endTime". Both times are
    ''' placed on the start date dt. An error returns "||" plus the normalised end time.
    ''' </summary>
    Public Function ValidateEndTime(ByVal dt As String, ByVal dt2 As String, ByVal startTime As String, ByVal endTime As String, ByVal prevTime As String)
        Try
            If startTime Is Nothing Then startTime = String.Empty
            If endTime Is Nothing Then endTime = String.Empty
            If String.IsNullOrEmpty(dt) Then dt = ModRemind.DATE_CONVERTOR.TodayCultureDate()
            Dim dtDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, dt).Date
            Dim dtDate2 As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, dt2)
            startTime = ConvertToValidTime(startTime)
            endTime = ConvertToValidTime(endTime)
            ' The date is written in the converter culture's short date pattern so
            ' ConvertDateString reads it back in the same culture. Trim drops the trailing space
            ' when the time is empty.
            Dim newSDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, String.Format("{0} {1}", dtDate.ToString(ModRemind.DATE_CONVERTOR.GetCultureInfo.DateTimeFormat.ShortDatePattern, ModRemind.DATE_CONVERTOR.GetCultureInfo()), startTime).Trim())
            Dim newFDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, String.Format("{0} {1}", dtDate.ToString(ModRemind.DATE_CONVERTOR.GetCultureInfo.DateTimeFormat.ShortDatePattern, ModRemind.DATE_CONVERTOR.GetCultureInfo()), endTime).Trim())


            ' With a previous start and an end, the gap between them is kept when the start moves:
            ' start 09:00 and end 10:30 (90 minutes), with a new start of 11:00, give an end of
            ' 12:30.
            If Not String.IsNullOrEmpty(prevTime) AndAlso Not String.IsNullOrEmpty(endTime) Then

                prevTime = ConvertToValidTime(prevTime)
                Dim prevDate2 As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, String.Format("{0} {1}", dtDate.ToString(ModRemind.DATE_CONVERTOR.GetCultureInfo.DateTimeFormat.ShortDatePattern, ModRemind.DATE_CONVERTOR.GetCultureInfo()), prevTime).Trim())

                Dim timeDiff As Int16 = DateDiff(DateInterval.Minute, prevDate2, newFDate)

                If timeDiff > 0 Then newFDate = DateAdd(DateInterval.Minute, timeDiff, newSDate)
            End If


            ' An end that does not come after the start becomes start plus one hour.
            If newSDate >= newFDate Then
                newFDate = newSDate.AddHours(1)
            End If
            ' Only a same-day event moves its end date along, so a 23:30 start pushes the end to
            ' 00:30 on the next day. An end already on another date keeps that date.
            If dt = dt2 Then
                dt2 = DisplayRomeDateOnlyFormatCurrentCulture(newFDate)
            End If
            Return String.Format("{0}||{1}", dt2, TaskActions.DisplayRomeTimeFormat(newFDate))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return String.Format("||{0}", endTime)
    End Function

    ''' <summary>
    ''' Mirror of ValidateEndTime for start edits. An empty start, or one not before the end,
    ''' becomes end minus one hour, so an end of 00:30 moves the start to 23:30 on the previous day.
    ''' Returns "startDate||startTime", or "||" plus the start on error.
    ''' </summary>
    Public Function ValidateStartTime(ByVal dt As String, ByVal startTime As String, ByVal endTime As String)
        Try
            If startTime Is Nothing Then startTime = String.Empty
            If endTime Is Nothing Then endTime = String.Empty
            If String.IsNullOrEmpty(dt) Then dt = ModRemind.DATE_CONVERTOR.TodayCultureDate()
            Dim dtDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, dt).Date
            startTime = ConvertToValidTime(startTime)
            endTime = ConvertToValidTime(endTime)
            Dim newSDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, String.Format("{0} {1}", dtDate.ToString(ModRemind.DATE_CONVERTOR.GetCultureInfo.DateTimeFormat.ShortDatePattern, ModRemind.DATE_CONVERTOR.GetCultureInfo()), startTime).Trim())
            Dim newFDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, String.Format("{0} {1}", dtDate.ToString(ModRemind.DATE_CONVERTOR.GetCultureInfo.DateTimeFormat.ShortDatePattern, ModRemind.DATE_CONVERTOR.GetCultureInfo()), endTime).Trim())
            If String.IsNullOrEmpty(startTime) OrElse newSDate >= newFDate Then newSDate = newFDate.AddHours(-1)
            Return String.Format("{0}||{1}", DisplayRomeDateOnlyFormatCurrentCulture(newSDate), TaskActions.DisplayRomeTimeFormat(newSDate))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return String.Format("||{0}", startTime)
    End Function

    ''' <summary>
    ''' Clamps the date to today or later in the converter's culture and returns it in display form.
    ''' An empty date becomes today, and on error the input comes back unchanged.
    ''' </summary>
    Public Function ValidateEndDate(ByVal dt As String)
        Try
            If String.IsNullOrEmpty(dt) Then dt = ModRemind.DATE_CONVERTOR.TodayCultureDate()
            Dim dtDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, dt).Date
            If dtDate.Date < ModRemind.DATE_CONVERTOR.TodayCultureDate().Date Then dtDate = ModRemind.DATE_CONVERTOR.TodayCultureDate().Date
            Return DisplayRomeDateOnlyFormatCurrentCulture(dtDate)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Finds the larger date and returns
    ''' </summary>
    Public Function GetBigDate(date1 As String, date2 As String) As String
        ' date1 replaces date2 only when it parses strictly later; ties keep date2, and on error
        ' date2 comes back as given.
        Try
            Dim dt1 As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, date1)
            Dim dt2 As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, date2)
            If dt1 > dt2 Then
                date2 = date1
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return date2
    End Function

    ''' <summary>
    ''' Keeps the event length when the start date changes: prevdate is the old start, date1 the new
    ''' start, date2 the old end. An old start on the 3rd with an end on the 5th is two days, so a
    ''' new start on the 10th gives an end on the 12th. The end is then kept from falling before the
    ''' start and clipped for repeats.
    ''' </summary>
    Public Function GetBigAndValidateDate(reminderType As String, _
                                                  isRepeat As String, _
                                                  repeatAction As String, _
                                                  date1 As String, _
                                                  date2 As String, prevdate As String) As String
        Try
            If Not String.IsNullOrEmpty(prevdate) AndAlso Not String.IsNullOrEmpty(date1) AndAlso Not String.IsNullOrEmpty(date2) Then
                Dim pDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, prevdate)
                Dim sDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, date1)
                Dim eDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, date2)
                Dim diffDays As Int16 = DateDiff(DateInterval.Day, pDate, eDate)
                date2 = DisplayRomeDateOnlyFormatCurrentCulture(DateAdd(DateInterval.Day, diffDays, sDate))
            End If
            date2 = GetBigDate(date1, date2)
            date2 = GetBigRepeatValidateDate(reminderType, _
                                             isRepeat, _
                                             repeatAction, _
                                             date1, date2)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return date2
    End Function

    ''' <summary>
    ''' For repeating events of type 7 or 8, the end must stay within one repeat period of the
    ''' start. Daily and working-day repeats end on the start day, weekly within six days, monthly
    ''' one day short of a month, and yearly one day short of a year. Other types and non-repeats
    ''' pass date2 through; isRepeat must not be Nothing.
    ''' </summary>
    Public Function GetBigRepeatValidateDate(reminderType As String, _
                                                  isRepeat As String, _
                                                  repeatAction As String, _
                                                  date1 As String, _
                                                  date2 As String) As String
        Try

            If isRepeat.Equals("1") Then
                Dim rType As Double = Conversion.Val(reminderType)
                If rType = 7 OrElse rType = 8 Then

                    Dim sDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, date1)
                    Dim eDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, date2)
                    Dim diffDays As Integer = DateDiff(DateInterval.Day, sDate, eDate)
                    Dim monthDays As Int16 = DateTime.DaysInMonth(sDate.Year, sDate.Month)
                    Select Case Conversion.Val(repeatAction)
                        Case RepeatOptions.Daily
                            If diffDays > 0 Then eDate = sDate
                        Case RepeatOptions.Weekly
                            If diffDays > 6 Then eDate = DateAdd(DateInterval.Day, 6, sDate)
                        Case RepeatOptions.Monthly
                            ' Monthly clipping applies once the span reaches the start month's
                            ' length and crosses a month boundary: a start on the 10th with an end
                            ' 35 days later becomes an end on the 9th of the next month.
                            If diffDays >= monthDays Then
                                diffDays = DateDiff(DateInterval.Month, sDate, eDate)
                                If diffDays > 0 Then eDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, sDate))
                            End If
                        Case RepeatOptions.Yearly
                            ' DateDiff by year counts calendar-year boundaries, so a span over 364
                            ' days inside one calendar year is not clipped.
                            If diffDays > 364 Then
                                diffDays = DateDiff(DateInterval.Year, sDate, eDate)
                                If diffDays > 0 Then eDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Year, 1, sDate))
                            End If
                        Case RepeatOptions.WorkingDays
                            If diffDays > 0 Then eDate = sDate

                    End Select
                    ' The end is rewritten in display form even when no clipping happened.
                    date2 = DisplayRomeDateOnlyFormatCurrentCulture(eDate)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return date2
    End Function

    ''' <summary>
    ''' Returns date1 when it parses strictly earlier than date2, otherwise date2, and on error
    ''' date2 as given.
    ''' </summary>
    Public Function GetSmallDate(date1 As String, date2 As String) As String
        Try
            Dim dt1 As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, date1)
            Dim dt2 As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, date2)
            If dt1 < dt2 Then
                date2 = date1
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return date2
    End Function

    ''' <summary>
    ''' Start-side counterpart of GetBigAndValidateDate: a start later than the end is pulled back
    ''' to the end, then kept within one repeat period before the end.
    ''' </summary>
    Public Function GetSmallAndValidateDate(reminderType As String, _
                                                  isRepeat As String, _
                                                  repeatAction As String, _
                                                  date1 As String, _
                                                  date2 As String, prevdate As String) As String
        Try
            date1 = GetSmallDate(date1, date2)
            date1 = GetSmallRepeatValidateDate(reminderType, _
                                                  isRepeat, _
                                                  repeatAction, _
                                                  date1, date2)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return date1
    End Function

    ''' <summary>
    ''' diffDays is start minus end, so it is zero or negative after GetSmallDate, and monthDays is
    ''' negated to compare on the same side. Weekly repeats move a start more than six days back to
    ''' end minus six days. Monthly repeats use end minus one month plus one day, so an end on the
    ''' 20th gives a start on the 21st of the month before.
    ''' </summary>
    Public Function GetSmallRepeatValidateDate(reminderType As String, _
                                                  isRepeat As String, _
                                                  repeatAction As String, _
                                                  date1 As String, _
                                                  date2 As String) As String
        Try

            If isRepeat.Equals("1") Then
                Dim rType As Double = Conversion.Val(reminderType)
                If rType = 7 OrElse rType = 8 Then

                    Dim sDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, date1)
                    Dim eDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, date2)
                    Dim diffDays As Integer = DateDiff(DateInterval.Day, eDate, sDate)
                    Dim monthDays As Int16 = DateTime.DaysInMonth(sDate.Year, sDate.Month) * -1
                    Select Case Conversion.Val(repeatAction)
                        Case RepeatOptions.Daily, RepeatOptions.WorkingDays
                            If diffDays < 0 Then sDate = eDate
                        Case RepeatOptions.Weekly
                            If diffDays < -6 Then sDate = DateAdd(DateInterval.Day, -6, eDate)
                        Case RepeatOptions.Monthly
                            If diffDays <= monthDays Then
                                diffDays = DateDiff(DateInterval.Month, eDate, sDate)
                                If diffDays < 0 Then sDate = DateAdd(DateInterval.Day, 1, DateAdd(DateInterval.Month, -1, eDate))
                            End If
                        Case RepeatOptions.Yearly
                            If diffDays < -364 Then
                                diffDays = DateDiff(DateInterval.Year, eDate, sDate)
                                If diffDays < 0 Then sDate = DateAdd(DateInterval.Day, 1, DateAdd(DateInterval.Year, -1, eDate))
                            End If


                    End Select
                    date1 = DisplayRomeDateOnlyFormatCurrentCulture(sDate)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return date1
    End Function

    ''' <summary>
    ''' Builds "Reminder in …" from the gap between the given date-time and now. Non-zero days,
    ''' hours and minutes are listed, and seconds only when those three are all zero: 1 day, 2 hours
    ''' and 5 minutes reads "Reminder in 1 day 2 hours 5 minutes". A past or zero gap has no
    ''' positive parts and returns empty.
    ''' </summary>
    Public Function GetReminderTimeInfo(dt As String, time As String) As String
        Try
            time = ConvertToValidTime(time)
            dt = String.Format("{0} {1}", dt, time)
            Dim result As TimeSpan = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, dt) - Now

            Dim days As String, hours As String, minutes As String, seconds As String
            If result.Days > 0 Then
                days = String.Format("{0} {1} ", result.Days, IIf(result.Days = 1, ChangeLanguageForText("day"), ChangeLanguageForText("days")))
            End If
            If result.Hours > 0 Then
                hours = String.Format("{0} {1} ", result.Hours, IIf(result.Hours = 1, ChangeLanguageForText("hour"), ChangeLanguageForText("hours")))
            End If
            If result.Minutes > 0 Then
                minutes = String.Format("{0} {1} ", result.Minutes, IIf(result.Minutes = 1, ChangeLanguageForText("minute"), ChangeLanguageForText("minutes")))
            End If

            If result.Seconds > 0 Then
                seconds = String.Format("{0} {1} ", result.Seconds, IIf(result.Seconds = 1, ChangeLanguageForText("second"), ChangeLanguageForText("seconds")))
            End If
            Dim msg As String = (days & hours & minutes).Trim()
            If String.IsNullOrEmpty(msg) Then
                msg = seconds
            End If
            If Not String.IsNullOrEmpty(msg) Then Return String.Format("Reminder in {0}", msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return String.Empty
    End Function


    ''' <summary>
    ''' Only leave is checked: a leave starting before today returns the translated warning, and
    ''' every other type or an empty date returns empty. TryParse overwrites the Val result, so
    ''' non-integer text counts as type 0.
    ''' </summary>
    Public Function CheckPastStartDate(eType As String, sDate As String) As String
        Try

            Dim msg As String = String.Empty
            Dim lType As Int16 = Conversion.Val(eType)
            Int16.TryParse(eType, lType)
            If lType = ModRemind.ReminderType.Leave Then
                If Not String.IsNullOrEmpty(sDate) Then
                    Dim tDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, sDate).Date
                    If tDate < Now.Date Then _
                        msg = ChangeLanguageForText("You are choosing an old date")
                End If
            End If

            Return msg

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Every typed time passes through here before parsing, and text that already has a colon is
    ''' left alone apart from the dot replacement.
    ''' </summary>
    Private Function ConvertToValidTime(time As String) As String
        Try
            ' Normalises typed times. "." becomes ":", and four digits without am/pm split after
            ' two, three after one: "1430" becomes "14:30", "930" "9:30". Under a 12-hour culture
            ' one or two digits above 12 get ":00", and lower values get " AM".
            If time.Contains(".") Then time = time.Replace(".", ":")
            If Not String.IsNullOrEmpty(time) AndAlso time.IndexOf(":") = -1 Then
                If time.Length > 2 Then
                    If time.IndexOf("am", StringComparison.OrdinalIgnoreCase) = -1 AndAlso time.IndexOf("pm", StringComparison.OrdinalIgnoreCase) = -1 Then time = String.Format("{0}:{1}", time.Substring(0, If(time.Length = 3, 1, 2)), time.Substring(If(time.Length = 3, 1, 2)))

                ElseIf Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern.Contains("tt") Then
                    Dim hrTime As Int16
                    Int16.TryParse(time, hrTime)
                    ' Under a 12-hour culture "12" becomes "12 AM", which is midnight, while "13"
                    ' becomes "13:00". Under a 24-hour culture one or two digits pass through
                    ' unchanged.
                    If hrTime > 12 Then
                        time = String.Format("{0}:00", time)
                    Else
                        time = String.Format("{0} {1}", time, "AM")
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return time
    End Function

    ''' <summary>
    ''' Places a typed time on the given day and adds twelve hours when it is before 09:00, or
    ''' already past on today's date. Under a 12-hour culture a bare "3" becomes "3 AM" and is then
    ''' shifted to 15:00. On error the normalised text is returned.
    ''' </summary>
    Private Function ConvertToValidTime(dt As DateTime, time As String) As String
        Try
            time = ConvertToValidTime(time)
            Dim resultTime As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, String.Format("{0} {1}", dt.ToString(ModRemind.DATE_CONVERTOR.GetCultureInfo.DateTimeFormat.ShortDatePattern, ModRemind.DATE_CONVERTOR.GetCultureInfo()), time).Trim())
            If (resultTime.Date = ModRemind.DATE_CONVERTOR.TodayCultureDate().Date AndAlso resultTime < ModRemind.DATE_CONVERTOR.TodayCultureDate()) OrElse resultTime.Hour < 9 Then resultTime = resultTime.AddHours(12)
            Return TaskActions.DisplayRomeTimeFormat(resultTime)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return time
    End Function

    ''' <summary>
    ''' Week and day navigation forwards to the calendar form and needs the frmReminder constructor.
    ''' </summary>
    Public Sub GoNextWeek()
        Try
            _calendar.GoNextWeek()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub GoPreviousWeek()
        Try
            _calendar.GoPreviousWeek()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub OnDateChange(dt As String)
        Try
            ' A Nothing date is ignored; any other date is parsed in the converter culture before
            ' the calendar moves to that week.
            If dt Is Nothing Then Exit Sub
            _calendar.OnWeeklyDateChange(Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, dt))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a modal open-file dialog, with all files as the default filter. On OK the full path
    ''' goes back to the page through "assignrunfile"; on cancel nothing is sent. The page receives
    ''' no return value.
    ''' </summary>
    Public Function ChooseRunFile()
        Try
            Dim fileOpen As New OpenFileDialog
            fileOpen.Filter = "All files(*.*)|*.*|Executable files(*.exe)|*.exe"
            fileOpen.Title = ModRemind.ChangeLanguageForText("Select file to send")
            fileOpen.RestoreDirectory = True
            If fileOpen.ShowDialog() = Windows.Forms.DialogResult.OK Then

                _meetingDetail.webMeeting.Document.InvokeScript("assignrunfile", New String() {fileOpen.FileName})

            End If
            fileOpen = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Sub SelectedEvent(dvID As String)
        Try

            ' Marks the page element with this ID as active in the calendar.
            _calendar.SetActiveElement(dvID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub AssignDefaultFollower()
        Try
            ' Hands the signed-in user to the form as the default follower.
            _meetingDetail.AssignDefaultFollower(UserServices.GetCurrentUser())
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    Public Sub OpenAttachment()
        Try
            _meetingDetail.OpenAttachment()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    Public Sub DeleteAttachment(fileName As String)
        Try
            ' Works through the form's FileWorker, which AddTask creates when new attachments are
            ' sent; with no worker the call fails and is logged.
            _meetingDetail.FileWorker.DeleteFile(fileName)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The page passes a file URI, which becomes a local path. An existing file is opened;
    ''' otherwise a download is requested by bare file name for the given group chat and the event's
    ''' remote server.
    ''' </summary>
    Public Sub OpenOrDownloadFile(groupChatKey As String, fPath As String)
        Try
            Dim fileName As String = Func.ConvertFileUriToLocalPath(fPath)
            If IO.File.Exists(fileName) Then
                ReminderActions.OpenURL(fileName)
            Else
                EventFileWorker.SendDownloadFileRequest(groupChatKey, IO.Path.GetFileName(fileName), False, _meetingDetail.RemoteServerID)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    Public Sub DownloadAllAttachments(files As Object)
        Try
            ' Clears the form's status line before handing the page's file collection, passed as
            ' an untyped object, to the downloader.
            _meetingDetail.UpdateStatus(String.Empty)
            EventFileWorker.DownloadAllFiles(files, _meetingDetail.RemoteServerID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Function IsDarkTheme() As String
        Try
            ' The theme flag is converted to a string for the page.
            Return Template.IS_DARK_THEME
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Function IsRemoteServerSingleUserEvent() As String
        Try
            ' "1" or "0" for the page.
            Return Func.CBit(_meetingDetail.IsRemoteServerSingleUserEvent)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Function GetCurrentUserName() As String
        Try
            ' Single quotes are escaped before the name goes back to the page.
            Return ModRemind.EscapeSingleQuotes(UserServices.GetCurrentUser().Name)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Function GetEventStatus(eventType As String) As String
        Try
            ' Converts the numeric type to its source and returns the form's option markup for the
            ' page's status select box.
            Return _meetingDetail.GetStatusSelectBoxOptionHtml(ModRemind.ConvertTypeToSource(Conversion.Val(eventType)), True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Stores a reminder for an event from another calendar, reminderMin minutes before eventDate:
    ''' "15" for a 10:00 event gives 09:45. An empty value stores MINDATE, and non-numeric text
    ''' makes CInt throw, so nothing is saved.
    ''' </summary>
    Public Sub OCReminderValueChanged(reminderMin As String, eventKey As String, eventName As String, eventDate As String)
        Try
            Dim reminderTime As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, eventDate)
            If Not String.IsNullOrEmpty(reminderMin) Then
                reminderTime = DateAdd(DateInterval.Minute, CInt(reminderMin) * -1, reminderTime)
            Else
                reminderTime = ModRemind.MINDATE
            End If
            ReminderActions.SaveOtherCalendarReminder(eventKey, eventName, reminderTime)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub ValueChanged()
        Try
            ' Edits count only after the form has loaded, so values filled in during loading do
            ' not mark the event as changed.
            If _meetingDetail.IsLoaded = False Then Exit Sub
            _meetingDetail.IsEditEvent = True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub OpenWeekView()
        Try
            _calendar.WeeklyViewClick()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub OpenDayView()
        Try
            _calendar.DayViewClick()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub OpenMonthView()
        Try
            ' Month view with the second flag False; OpenLeavesToApprove calls the same method
            ' with True.
            _calendar.MonthViewClick(False, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub OpenLeavesToApprove()
        Try
            _calendar.MonthViewClick(False, True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub MoveToNextTab()
        Try
            ' Moves the host to its next tab.
            PHost.MoveToNextTab()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub RequestLeaveUserSettings()
        Try
            ' Asks for leave settings for the event's remote server.
            ReminderActions.RequestLeaveUserSettings(_meetingDetail.RemoteServerID, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Used for time off. Both times are placed on today's date; an empty start becomes the next
    ''' half-hour slot, and an empty end becomes the start plus one hour. Returns
    ''' "start||end||duration||warning", where the duration is hours, or hours:minutes without
    ''' padding, so 1 hour 5 minutes reads "1:5" and 45 minutes reads "0:45".
    ''' </summary>
    Public Function GetTotalHoursDetails(time1 As String, time2 As String) As String
        Try
            Dim date1 As String = DisplayRomeDateOnlyFormatCurrentCulture(Now)
            Dim date2 As String = DisplayRomeDateOnlyFormatCurrentCulture(Now)
            If String.IsNullOrEmpty(time1) Then
                time1 = GetCurrentStartingTime(date1)
            Else
                time1 = ConvertToValidTime(time1)
            End If

            Dim dateTime1 As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, date1 & " " & time1)
            If String.IsNullOrEmpty(time2) Then
                Dim ttemp As DateTime = dateTime1.AddHours(1)
                time2 = TaskActions.DisplayRomeTimeFormat(ttemp)
            End If
            Dim dateTime2 As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, date2 & " " & time2)
            Dim resultant As TimeSpan = dateTime2 - dateTime1
            ' The string starts as "0"; an end before the start has no positive parts and keeps
            ' it.
            Dim timeToDisplay As String = 0
            Dim msg As String = GetTimeoffAlertMessage(resultant)
            If resultant.Hours > 0 Then
                timeToDisplay = resultant.Hours
            End If
            If resultant.Minutes > 0 Then
                timeToDisplay = String.Format("{0}:{1}", timeToDisplay, resultant.Minutes)
            End If

            Return String.Format("{0}||{1}||{2}||{3}",
                                 TaskActions.DisplayRomeTimeFormat(dateTime1),
                                 TaskActions.DisplayRomeTimeFormat(dateTime2),
                                 timeToDisplay, msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The warning is given strictly above three hours: 3:00 passes, 3:01 warns, and a negative
    ''' span never warns.
    ''' </summary>
    Private Function GetTimeoffAlertMessage(result As TimeSpan) As String
        Try
            Dim alertMsg As String = String.Empty
            Dim maxHours As Double = 3
            If result.TotalHours > maxHours Then
                alertMsg = ModRemind.ChangeLanguageForText("Time off exceeds 3 hours")
            End If
            Return alertMsg
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Builds the leave summary "start||end||days||expandedStart||expandedEnd" and appends "
    ''' (Holiday)" to a date the leave calendar marks as a holiday. Duration 1, or no dates at all,
    ''' returns empty. One missing date takes the other's value through the 1900 placeholder. A
    ''' single-day leave leaves the end and expanded fields empty.
    ''' </summary>
    Public Function GetHalfDayDetails(duration As String, date1 As String, date2 As String, isFirstHalf As String, isSecondHalf As String, isEndSecondHalf As String) As String
        Try
            Dim durationId As Int16
            Int16.TryParse(duration, durationId)
            If (String.IsNullOrEmpty(date1) AndAlso String.IsNullOrEmpty(date2)) OrElse durationId = 1 Then Return String.Empty
            If String.IsNullOrEmpty(date1) Then
                date1 = "1900-01-01 00:00:00"
            End If
            If String.IsNullOrEmpty(date2) Then
                date2 = "1900-01-01 00:00:00"
            End If
            Dim sDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, date1)
            Dim fDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, date2)
            Dim resultant As New Text.StringBuilder()

            If sDate.Year = 1900 Then sDate = fDate
            If fDate.Year = 1900 Then fDate = sDate
            Dim isStartDateHoliday As Boolean
            Dim isEndDateHoliday As Boolean
            Dim isDifferentDate As Boolean
            Dim isMidStartDateHoliday As Boolean
            Dim isMidEndDateHoliday As Boolean
            Dim weekDays As Decimal
            If sDate.Date <> fDate.Date Then isDifferentDate = True
            With resultant
                ' The day count comes from Weekdays, which also sets the holiday flags for both
                ' ends; without leave settings it is 0 and no date is marked.
                weekDays = Me.Weekdays(sDate, fDate, isStartDateHoliday, isEndDateHoliday)
                .Append(ModRemind.ConvertDisplayLeaveDate(sDate))
                If isStartDateHoliday Then .Append(" (Holiday)")
                .Append("||")
                If isDifferentDate Then
                    If sDate.Year = 1900 Then sDate = fDate
                    If fDate.Year = 1900 Then fDate = sDate

                    Dim diffDateDiff As Long = DateDiff(DateInterval.Day, sDate, fDate)
                    If diffDateDiff >= 2 Then
                        Dim midDate As DateTime = sDate.AddDays(1)
                        Dim midEndDate As DateTime = fDate.AddDays(-1)
                        Dim totalCheckDayDiff As Int16 = DateDiff(DateInterval.Day, midDate, midEndDate) + 1
                        Dim mDaysWeekDays As Int16 = Me.Weekdays(midDate, midEndDate, isMidStartDateHoliday, isMidEndDateHoliday)
                        Dim holidayCount As Int64 = totalCheckDayDiff - mDaysWeekDays
                    End If
                    .Append(ModRemind.ConvertDisplayLeaveDate(fDate))
                    If isEndDateHoliday Then .Append(" (Holiday)")
                    .Append("||")
                    ' A half day at the start takes off 0.5 unless the start is a holiday, and a
                    ' second half on the end takes off another 0.5 unless the end is a holiday.
                    ' With Weekdays returning 3 and the first-half flag set, the result is 2.5.
                    If Not isStartDateHoliday Then
                        If isFirstHalf = "1" OrElse isSecondHalf = "1" Then
                            weekDays -= 0.5
                        End If
                    End If
                    ' Only a positive day gap (end after start) allows the end-side deduction.
                    If diffDateDiff > 0 AndAlso Not isEndDateHoliday AndAlso isEndSecondHalf = "1" Then
                        weekDays -= 0.5
                    End If
                Else
                    .Append("||")
                    ' A single day counts 1, a half day 0.5, and a holiday 0, whatever the
                    ' half-day flags say.
                    weekDays = 1
                    If isFirstHalf = "1" OrElse isSecondHalf = "1" Then weekDays = 0.5
                    If isStartDateHoliday Then weekDays = 0
                End If
                ' The decimal is written with the current culture's separator, so 2.5 may appear
                ' as "2,5".
                .Append(weekDays)
                If isDifferentDate Then
                    .Append("||").Append(ConvertExpandDisplayLeaveDate(sDate, False))
                    .Append("||").Append(ConvertExpandDisplayLeaveDate(fDate, False))
                Else
                    .Append("||").Append("||")
                End If
            End With
            Return resultant.ToString()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Sub UpdateLeaveStatus(statusID As String)
        Try
            Dim sID As Long = Conversion.Val(statusID)
            ' Sends the new leave status, then closes the editor through CloseMe, which may also
            ' open the group chat.
            ReminderActions.RequestLeaveStatus(_meetingDetail.ServerMeetingID, sID)
            CloseMe()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub UpdateLeaveStatusAndComments(statusID As String, comments As String)
        Try
            Dim sID As Long = Conversion.Val(statusID)
            ' Sends the status with comments as an outgoing leave command for this event and
            ' remote server; unlike UpdateLeaveStatus, the editor stays open.
            Plugin.LeaveActions.UpdateLeaveStatusAndComments(ModRemind.OTDB, ModRemind.PLUGIN_ID, ModPacket.MessageType.OutMessage, Commands.CAD.LEAVE, _meetingDetail.ServerMeetingID, sID, comments, _meetingDetail.RemoteServerID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Counts working days between the dates through the leave calendar and reports through the
    ''' ByRef flags whether each end is a holiday. Without leave settings it returns 0 and the flags
    ''' stay as passed.
    ''' </summary>
    Public Function Weekdays(startDate As DateTime, endDate As DateTime, ByRef isStartDateHoliday As Boolean, ByRef isEndDateHoliday As Boolean) As Int16
        Try
            If _meetingDetail.ULeaveSettings IsNot Nothing Then
                Return Plugin.LeaveActions.Weekdays(_meetingDetail.ULeaveSettings.Calendar, startDate, endDate, isStartDateHoliday, isEndDateHoliday, ModRemind.MINDATE, ModRemind.MINDATE)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Suggests dates for a new leave and returns "start||finish". Missing dates become today, and
    ''' a finish not after the start moves to the next day.
    ''' </summary>
    Public Function GetDefaultStartFinishDate(sDate As String, fDate As String) As String
        Try
            If String.IsNullOrEmpty(sDate) Then sDate = "1900-01-01 00:00:00"
            If String.IsNullOrEmpty(fDate) Then fDate = "1900-01-01 00:00:00"
            Dim startDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, sDate)
            Dim finishDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, fDate)
            If startDate.Year = 1900 Then startDate = ModRemind.DATE_CONVERTOR.TodayCultureDate().Date
            If finishDate.Year = 1900 Then finishDate = ModRemind.DATE_CONVERTOR.TodayCultureDate().Date
            If DateDiff(DateInterval.Day, startDate, finishDate) <= 0 Then
                finishDate = startDate.AddDays(1)


                Dim isStartDateHoliday, isEndDateHoliday As Boolean


                ' At most six candidate finish days are checked, and holidays move the finish
                ' forward: if the next two days are holidays, the finish lands on the third.
                ' Without leave settings no day reads as a holiday, so the first candidate stays.
                For i As Int32 = 0 To 5

                    isStartDateHoliday = False : isEndDateHoliday = False

                    Dim dDate As DateTime = finishDate
                    Weekdays(dDate, dDate, isStartDateHoliday, isEndDateHoliday)
                    If isStartDateHoliday = False Then Exit For
                    finishDate = finishDate.AddDays(1)
                Next

            End If
            Return String.Format("{0}||{1}", ModRemind.DisplayRomeDateOnlyFormatCurrentCulture(startDate), _
                                             ModRemind.DisplayRomeDateOnlyFormatCurrentCulture(finishDate))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns "start||finish||correction". Only the part of days before the dot is read, and any
    ''' fraction adds a whole day, so "2.5" asks for 3 days.
    ''' </summary>
    Public Function GetFinishDateByNoOfDays(sDate As String, days As String) As String
        Try
            If String.IsNullOrEmpty(sDate) Then sDate = "1900-01-01 00:00:00"
            Dim startDate As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, sDate)
            Dim daysArr As String() = days.Split(New Char() {"."c})
            Dim fDate As DateTime
            Dim daysToGo As Decimal
            Dim dateCorrection As Int16 = 1
            Decimal.TryParse(daysArr(0), daysToGo)
            If daysArr.Length > 1 Then
                daysToGo += 1
                Dim officeStartTime As DateTime = GetOfficeStartTime()
                ' For a fractional leave starting today, the correction becomes 2 when the office
                ' start time, or its MINDATE fallback without settings, lies before the
                ' converter's current date-time.
                If startDate.Date = ModRemind.DATE_CONVERTOR.TodayCultureDate().Date AndAlso officeStartTime < ModRemind.DATE_CONVERTOR.TodayCultureDate() Then
                    dateCorrection = 2
                End If

            End If
            If startDate.Year = 1900 Then startDate = ModRemind.DATE_CONVERTOR.TodayCultureDate().Date

            fDate = ReminderActions.GetFinishDateByNoOfDays(_meetingDetail.ULeaveSettings, startDate, daysToGo)

            Return String.Format("{0}||{1}||{2}", ModRemind.DisplayRomeDateOnlyFormatCurrentCulture(startDate), _
                                             ModRemind.DisplayRomeDateOnlyFormatCurrentCulture(fDate), dateCorrection)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns "start||end||warning". hours may be "2", "1.30" or "1:30": the text after the
    ''' separator is read as minutes, so "1.5" means 1 hour 5 minutes, not 90 minutes. An empty date
    ''' becomes today, an empty time the next half-hour slot, and empty hours mean 1.
    ''' </summary>
    Public Function GetEndTimeByTotalHours(sDate As String, sTime As String, hours As String) As String
        Try
            If String.IsNullOrEmpty(sDate) Then sDate = ModRemind.DisplayRomeDateOnlyFormatCurrentCulture(Now.Date)
            If String.IsNullOrEmpty(sTime) Then sTime = GetCurrentStartingTime(sDate)

            If String.IsNullOrEmpty(hours) Then hours = 1
            Dim startDateTiime As DateTime = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, sDate & " " & sTime)

            Dim hoursArr As String() = hours.Split(New Char() {"."c, ":"c})
            Dim fHours As Decimal, fMinutes As Decimal
            Decimal.TryParse(hoursArr(0), fHours)
            If hoursArr.Length > 1 Then
                Decimal.TryParse(hoursArr(1), fMinutes)
            End If
            Dim endDateTime As DateTime = startDateTiime
            If fHours > 0 Then
                endDateTime = endDateTime.AddHours(fHours)
            End If
            If fMinutes > 0 Then
                endDateTime = endDateTime.AddMinutes(fMinutes)
            End If
            Dim totalTimeSpan As TimeSpan = endDateTime - startDateTiime
            Dim timeOffAlertMsg As String = GetTimeoffAlertMessage(totalTimeSpan)

            Return String.Format("{0}||{1}||{2}", TaskActions.DisplayRomeTimeFormat(startDateTiime), _
                                             TaskActions.DisplayRomeTimeFormat(endDateTime), timeOffAlertMsg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    Public Sub SetDefaultApprover()
        Try

            ' Sets the form's default approver using 0.
            _meetingDetail.SetDefaultApprover(0)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Skipped for an originated leave. A positive assignee ID selects that user's notify list;
    ''' empty, zero or bad text uses the form's default.
    ''' </summary>
    Public Sub SetDefaultLeaveNotifyUsers(assigneeID As String)
        Try
            If _meetingDetail.IsOriginatedLeave Then Exit Sub
            Dim userID As Long
            Long.TryParse(assigneeID, userID)
            If userID > 0 Then
                _meetingDetail.SetDefaultLeaveNotifyUsers(userID)
            Else
                _meetingDetail.SetDefaultLeaveNotifyUsers()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Day navigation forwards to the calendar form.
    ''' </summary>
    Public Sub GoNextDay()
        Try
            _calendar.GoNextDay()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub GoPreviousDay()
        Try
            _calendar.GoPreviousDay()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the clicked month-view event. permission and selfapproval are "1"/"0" flags, and
    ''' type and rsid fall back to 0 on bad text. The fixed 0 and True set it apart from
    ''' ChangeCurrentValue, which passes the creator and False.
    ''' </summary>
    Public Sub OpenMonthEvent(id As String, type As String, title As String, rsid As String, permission As String, selfapproval As String)
        Try
            Dim rs_id As Long
            Dim etype As Int16
            Dim canEdit As Boolean = CBitToBoolean(permission)
            Dim canApprove As Boolean = CBitToBoolean(selfapproval)
            Int16.TryParse(type, etype)
            Long.TryParse(rsid, rs_id)
            _calendarMonthView.SetCurrentEvent(id, etype, title, 0, True, rs_id, canEdit, canApprove)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub ShowDayContextMenu(ddate As String)
        Try
            ' Forwards the date text unchanged to the month view's context menu.
            _calendarMonthView.ShowDayContextMenu(ddate)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Each of these toggles turns the page's "1"/"0" into a Boolean and passes True as the second
    ''' flag; holidays and time off share SetEventChange, keyed by name.
    ''' </summary>
    Public Sub SetTaskChange(enable As String)
        Try
            _calendarMonthView.SetTaskChange(CBitToBoolean(enable), True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub SetHolidayChange(enable As String)
        Try
            _calendarMonthView.SetEventChange("HolidayInCalendar", CBitToBoolean(enable), True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetReminderChange(enable As String)
        Try
            _calendarMonthView.SetReminderChange(CBitToBoolean(enable), True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetLeaveChange(enable As String)
        Try
            _calendarMonthView.SetLeaveChange(CBitToBoolean(enable), True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetTimeOffChange(enable As String)
        Try
            _calendarMonthView.SetEventChange("TimeOffInCalendar", CBitToBoolean(enable), True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub SetMeetingChange(enable As String)
        Try
            _calendarMonthView.SetMeetingChange(CBitToBoolean(enable), True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Keys "M" and "A" use project mode "D", and any other key uses "C". This month-view handler
    ''' skips its call when the helper has no month view.
    ''' </summary>
    Public Sub SetCalendarMonthProjectModeAndKey(name As String, key As String)
        Try
            Dim projMode As String
            Select Case key
                Case "M", "A"
                    projMode = "D"
                Case Else
                    projMode = "C"
            End Select
            If _calendarMonthView IsNot Nothing Then _calendarMonthView.SetProjectModeAndKeyForMonthView(projMode, key, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as OpenMonthEvent but passes the creator and False; createdby goes through as the page
    ''' sent it.
    ''' </summary>
    Public Sub ChangeCurrentValue(ceventid As String, cEventType As String, ceventtitle As String, createdby As String, rsid As String, permission As String, selfapproval As String)
        Try
            Dim rs_id As Long
            Dim etype As Int16
            Dim canEdit As Boolean = CBitToBoolean(permission)
            Dim canApprove As Boolean = CBitToBoolean(selfapproval)


            Int16.TryParse(cEventType, etype)
            Long.TryParse(rsid, rs_id)
            _calendarMonthView.SetCurrentEvent(ceventid, etype, ceventtitle, createdby, False, rs_id, canEdit, canApprove)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub OpenNewEventMonthView(sdate As String)
        Try
            ' Opens a new event on the given day in the month view.
            _calendarMonthView.OpenNewEventMonthView(sdate)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    Public Sub ChangeCalendarEvents(sDate As String, selectedTab As String)
        Try
            ' Reloads the month's events for the given date and tab.
            _calendarMonthView.ChangeCalendarEvents(sDate, selectedTab)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-runs the month view's Init; no value is returned to the page.
    ''' </summary>
    Public Function reinitcalendar() As String
        _calendarMonthView.Init()
    End Function
    Public Function GetLangLocaleCode() As String
        ' Locale code for the page's date widgets.
        Return ModRemind.GetLocaleCode()
    End Function

    Public Sub ShowLeaveManagement()
        Try
            ' Month-view settings screens forward straight to the view.
            _calendarMonthView.ShowLeaveManagement()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ShowCalendarSettings()
        Try
            _calendarMonthView.ShowCalendarSettings()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ShowMoreSettings()
        Try
            _calendarMonthView.ShowMoreSettings()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub AddOtherCalendar(key As String)
        Try
            _calendarMonthView.AddOtherCalendar(key)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The calendar is read before removal, so its details survive for the ICS refresh. The view is
    ''' redrawn only when that calendar is active, and a key with no calendar ends in the catch.
    ''' </summary>
    Public Sub RefreshOtherCalendar(key As String)
        Try
            Dim calendarDetail As UserCalendarDetailArgs = OtherCalendars.GetCalendar(key)
            OtherCalendars.RemoveUserCalendar(key)
            If calendarDetail.IsActive Then _calendarMonthView.RefreshEventsOnly()
            OtherCalendars.RefreshICSFile(calendarDetail)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub OtherCalendarChange(key As String, isEnable As String, url As String)
        Try
            ' Saves the enabled state and source URL for the other calendar under its key.
            ReminderActions.SaveActiveUserCalendar(key, CBitToBoolean(isEnable), url)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub ShowInNewWindow(val As String)
        Try
            ' Turns the page's flag into the month view's separate-window setting.
            _calendarMonthView.SetSeparateWindowChange(Func.CBitToBoolean(val))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Function GetHolidaysHtml() As String
        Try
            ' Returns the month view's holiday markup for the page.
            Return _calendarMonthView.GetHolidaysHtml()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Sub UpdateTaskStatusAndComments(statusType As String, comments As String)
        Try

            ' Sends the chosen status type and comments for this task to its server and remote
            ' server.
            ReminderActions.UpdateTaskStatusAndComments(_meetingDetail.ServerMeetingID, _meetingDetail.Source, statusType, comments, _meetingDetail.RemoteServerID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns "1" only for an existing event with an empty source, the source AddTask gives new
    ''' regular tasks, whose creator differs from its assignee. Any non-empty source returns "0".
    ''' </summary>
    Public Function NeedShowSubmissionComment(statusSystemType As String) As String
        Dim needShowSubmisionComment As Boolean = False
        Try
            If _meetingDetail.ServerMeetingID > 0 AndAlso _
            _meetingDetail.Source = "" AndAlso _meetingDetail.TaskEventArg.CreatedBy <> _meetingDetail.TaskEventArg.AssigneeID Then
                needShowSubmisionComment = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Func.CBit(needShowSubmisionComment)
    End Function

    Public Sub EditEvent()
        Try
            ' Passes the page's edit request on to the form.
            _meetingDetail.EditEvent()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ResetFormHeight()
        Try
            ' Lets the page ask the form to reset its height.
            _meetingDetail.ResetFormHeight()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub PrintTask()
        ' Writes the editor page's current HTML to the console.
        Console.WriteLine(_meetingDetail.webMeeting.Document.Body.InnerHtml)
    End Sub

    Public Sub DebugPrint(log As String)
        ' Console output gets a "***" prefix so it stands out.
        Console.WriteLine("***" & log)
    End Sub


    Public Sub DebugWriteToFile(log As String)
        ' Writes page text to the same log as the caught exceptions.
        Func.LogData(log)
    End Sub
End Class
