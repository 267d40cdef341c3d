' Builds the option lists for the event form's action, status and priority selects, and drives the
' embedded web page through InvokeScript to show a new or existing calendar event. LoadMeeting is
' the entry point. It clears _eventArg, branches on _reminderType, then either loads an existing
' task or reminder, or fills defaults for a new one through SetProjectHeader and SetNewTaskValues.
' The methods share form state: _reminderType, _source, _serverMeetingID, _remoteServerID,
' _eventArg, ProjectName and the _default* fields. Status filtering reads _eventArg, so it depends
' on LoadMeeting having set or cleared that field first.
Imports System.Text
Imports BELREDOR.Common
Imports BELREDOR.Common.Windows
Imports BELREDOR.Leave.Admin
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Plugin
Imports BELREDOR.User

Partial Public Class AddMeeting
    Inherits Plugin.Details

    ''' <summary>
    ''' Returns either "value^label;" pairs (withoutOptions True) or &lt;option&gt; elements for the
    ''' action list, always in the same order: Meeting 7, Task, Leave 10, then 1 to 6. Task appears
    ''' only when PHost.IsTaskEnabled, with value 9 for OwnTask and 8 otherwise. For example, with
    ''' tasks enabled and an OwnTask, the encoded form starts "7^Meeting;9^Task;10^Leave/Time
    ''' Off;1^Reminder;".
    ''' </summary>
    Private Function GetActionSelectBoxHtml(ByVal eventType As Short, ByVal Optional withoutOptions As Boolean = False) As String
        Try
            Dim strHTML As New StringBuilder

            With strHTML
                If withoutOptions Then
                    ' The ";" is appended after translation, so ChangeLanguageForText receives the
                    ' bare label.
                    .AppendFormat("{0}^{1}", 7, ChangeLanguageForText("Meeting") & ";")

                    If PHost.IsTaskEnabled Then
                        If eventType = ModRemind.ReminderType.OwnTask Then
                            .AppendFormat("{0}^{1}", 9, ChangeLanguageForText("Task") & ";")
                        Else
                            .AppendFormat("{0}^{1}", 8, ChangeLanguageForText("Task") & ";")
                        End If
                    End If
                    .AppendFormat("{0}^{1}", 10, ChangeLanguageForText("Leave/Time Off") & ";")

                    .AppendFormat("{0}^{1}", 1, ChangeLanguageForText("Reminder") & ";")
                    .AppendFormat("{0}^{1}", 2, ChangeLanguageForText("Run Application") & ";")
                    .AppendFormat("{0}^{1}", 3, ChangeLanguageForText("Open Website") & ";")
                    .AppendFormat("{0}^{1}", 4, ChangeLanguageForText("Log off Computer") & ";")
                    .AppendFormat("{0}^{1}", 5, ChangeLanguageForText("Shut down Computer") & ";")
                    ' The last pair has no ";", so the encoded list carries no trailing separator.
                    .AppendFormat("{0}^{1}", 6, ChangeLanguageForText("Reboot Computer"))
                Else
                    .AppendFormat("<option value='{0}'>{1}</option>", 7, ChangeLanguageForText("Meeting"))
                    If PHost.IsTaskEnabled Then
                        If eventType = ModRemind.ReminderType.OwnTask Then
                            .AppendFormat("<option value='{0}'>{1}</option>", 9, ChangeLanguageForText("Task"))
                        Else
                            .AppendFormat("<option value='{0}'>{1}</option>", 8, ChangeLanguageForText("Task"))
                        End If
                    End If
                    .AppendFormat("<option value='{0}'>{1}</option>", 10, ChangeLanguageForText("Leave/Time Off"))
                    .AppendFormat("<option value='{0}'>{1}</option>", 1, ChangeLanguageForText("Reminder"))

                    .AppendFormat("<option value='{0}'>{1}</option>", 2, ChangeLanguageForText("Run Application"))
                    .AppendFormat("<option value='{0}'>{1}</option>", 3, ChangeLanguageForText("Open Website"))
                    .AppendFormat("<option value='{0}'>{1}</option>", 4, ChangeLanguageForText("Log off Computer"))
                    .AppendFormat("<option value='{0}'>{1}</option>", 5, ChangeLanguageForText("Shut down Computer"))
                    .AppendFormat("<option value='{0}'>{1}</option>", 6, ChangeLanguageForText("Reboot Computer"))

                End If
            End With

            Return strHTML.ToString
        Catch ex As Exception
            ' After logging, the function ends without a Return, so the caller receives Nothing
            ' instead of a string.
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the status options for the current _source in the cbostatus select; the focus, key and
    ''' change handlers are functions defined in the hosted page.
    ''' </summary>
    Private Function GetStatusSelectBoxHtml() As String
        Try
            Dim strHTML As New StringBuilder

            strHTML.Append("<select id='cbostatus' tabindex='5' class='form-control lstatus' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onkeydown='statusselectkeydown(this, event);' ondblclick='javascript: dblclickfocus(this);' onchange='onstatuschange(this);'>")
            strHTML.Append(GetStatusSelectBoxOptionHtml(_source))
            strHTML.Append("</select>")

            Return strHTML.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' For source "mt" the list holds fixed reminder offsets in minutes; any other source loads
    ''' task statuses from OTDB and filters them by the current event's status. The encoded form
    ''' (withoutOptions True) separates entries with ";" and fields with "^".
    ''' </summary>
    Public Function GetStatusSelectBoxOptionHtml(ByVal source As String, ByVal Optional withoutOptions As Boolean = False) As String
        Try
            Dim strHTML As New StringBuilder

            With strHTML
                Select Case source
                    Case "mt"
                        If withoutOptions Then
                            ' The value is the offset in minutes, while the label may use hours:
                            ' 60 is shown as "1 hour before" and 240 as "4 hour before".
                            .AppendFormat("5^5 {0}", ChangeLanguageForText("minutes before") & ";")
                            .AppendFormat("15^15 {0}", ChangeLanguageForText("minutes before") & ";")
                            .AppendFormat("30^30 {0}", ChangeLanguageForText("minutes before") & ";")
                            .AppendFormat("60^1 {0}", ChangeLanguageForText("hour before") & ";")
                            .AppendFormat("240^4 {0}", ChangeLanguageForText("hour before"))
                        Else
                            .Append("<option value='5'>5 " & ChangeLanguageForText("minutes before") & "</Option>")
                            .Append("<option value='15'>15 " & ChangeLanguageForText("minutes before") & "</Option>")
                            .Append("<option value='30'>30 " & ChangeLanguageForText("minutes before") & "</Option>")
                            .Append("<option value='60'>1 " & ChangeLanguageForText("hour before") & "</Option>")
                            .Append("<option value='240'>4 " & ChangeLanguageForText("hour before") & "</Option>")
                        End If
                    Case Else
                        Dim taskStatus As New OTTaskStatus
                        ' A status's SystemDefined code decides which statuses the user may switch
                        ' to: O, H and C form one group, and P and R are the only codes offered
                        ' for a new event.
                        Dim system_types() As String = {"O", "H", "C"}
                        Dim usable_systypes() As String = {"P", "R"}
                        Dim currentSysDefined As String = String.Empty
                        Dim tempList As List(Of OTTaskStatusArgs) = taskStatus.GetTaskStatusList(OTDB, source, _remoteServerID)

                        ' If no loaded status matches the event's TaskStatusID, currentSysDefined
                        ' becomes Nothing and matches none of the first three branches.
                        If _eventArg IsNot Nothing Then currentSysDefined = (From s In tempList Where s.TaskStatusId = _eventArg.TaskStatusID Select s.SystemDefined).FirstOrDefault

                        ' A new event, or one whose current status is O, H or C, keeps only P and
                        ' R statuses; every status with another code, including an empty one, is
                        ' removed.
                        If _eventArg Is Nothing OrElse system_types.Contains(currentSysDefined) Then
                            tempList.RemoveAll(Function(s) Not usable_systypes.Contains(s.SystemDefined))
                        ElseIf currentSysDefined = "P" Then
                            tempList.RemoveAll(Function(s) s.SystemDefined = "O" OrElse s.SystemDefined = "R")
                        ElseIf currentSysDefined = "R" Then
                            tempList.RemoveAll(Function(s) s.SystemDefined = "O" OrElse s.SystemDefined = "P")
                        ElseIf _eventArg IsNot Nothing Then
                            If _eventArg.IsApprovalRequested Then
                                tempList.RemoveAll(Function(s) s.SystemDefined = "O" OrElse s.SystemDefined = "P")
                            Else
                                tempList.RemoveAll(Function(s) s.SystemDefined = "R" OrElse s.SystemDefined = "P")
                            End If
                        End If

                        If withoutOptions Then
                            For Each item As OTTaskStatusArgs In tempList
                                ' Each entry is id^translated name^closed bit^SystemDefined
                                ' followed by ";".
                                .AppendFormat("{0}^{1}^{2}^{3};", item.TaskStatusId, ChangeLanguageForText(item.TaskStatusName), DbCommon.CBit(item.IsClosed), item.SystemDefined)
                            Next
                            ' The trailing ";" is trimmed only when something was written, so an
                            ' empty status list yields an empty string.
                            If .Length > 0 Then .Remove(.Length - 1, 1)
                        Else
                            For Each item As OTTaskStatusArgs In tempList
                                ' Placeholders are reordered so the closed bit and SystemDefined
                                ' code become attributes and the translated name becomes the
                                ' option text.
                                .AppendFormat("<option value='{0}' closed='{2}' systemdefined='{3}'>{1}</option>", item.TaskStatusId, ChangeLanguageForText(item.TaskStatusName), DbCommon.CBit(item.IsClosed), item.SystemDefined)
                            Next
                        End If
                End Select
            End With

            Return strHTML.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Priority values depend on the source: OT task sources use 1, 2 and 3 for High, Normal and
    ''' Low, and other sources use 0, 1 and 2. Normal is always preselected, so an OT task starts at
    ''' value 2.
    ''' </summary>
    Private Function GetPrioritySelectBoxOptionHtml(ByVal source As String) As String
        Try
            Dim highPRiority As Short
            Dim normalPriority As Short
            Dim lowPRiority As Short
            If ModRemind.IsOTTask(source) Then
                highPRiority = 1
                normalPriority = 2
                lowPRiority = 3
            Else
                highPRiority = 0
                normalPriority = 1
                lowPRiority = 2
            End If
            Return String.Format("<option value='{0}'>{3}</option><option value='{1}' selected>{4}</option><option value='{2}'>{5}</option>", highPRiority, normalPriority, lowPRiority, ChangeLanguageForText("High"), ChangeLanguageForText("Normal"), ChangeLanguageForText("Low"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' A new event (_serverMeetingID 0) is titled "New Event - Calendar", or "New Task - Calendar"
    ''' for Task and OwnTask. An existing event shows "Calendar", or "Task" only when opened from
    ''' another plugin. Each part is translated separately.
    ''' </summary>
    Private Sub SetName()
        Try
            Dim name As String

            If _serverMeetingID = 0 Then
                name = "New Event"
                Select Case _reminderType
                    Case ModRemind.ReminderType.Task, ModRemind.ReminderType.OwnTask
                        name = "New Task"
                End Select
                Me.Text = String.Format("{0} - {1}", ChangeLanguageForText(name), ChangeLanguageForText("Calendar"))
            Else
                name = "Calendar"
                If IsFromOtherPlugin Then
                    Select Case _reminderType
                        Case ModRemind.ReminderType.Task, ModRemind.ReminderType.OwnTask
                            name = "Task"
                    End Select
                End If

                Me.Text = ChangeLanguageForText(name)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False at once when ProjectName is empty, leaving pName and pImg unchanged. A project
    ''' found by name overwrites ProjectID and _source before the OT check. The OT path never sets
    ''' isAdminOnlyChat, so it returns False. The chat path returns True for an admin-only room,
    ''' after disabling save in the page.
    ''' </summary>
    Private Function SetProjectHeader(Optional ByRef pName As String = "", Optional ByRef pImg As String = "") As Boolean
        Try
            If String.IsNullOrEmpty(ProjectName) Then Return False

            Dim isAdminOnlyChat As Boolean
            Dim tempProjectArgs As OTProjectArgs = (New OTProject).GetProjectByName(OTDB, ProjectName, _source)

            If tempProjectArgs IsNot Nothing Then
                ProjectID = tempProjectArgs.ProjectID
                _source = tempProjectArgs.Source
            End If

            If IsOTTask() Then
                Dim imgPath As String = EmbedImageToSourcePath(My.Resources.ot_25_g, "ot_25_g.png", True)
                pName = ProjectName
                pImg = imgPath

                webMeeting.Document.InvokeScript("setprojectheader", New String() {ProjectID, ProjectName, imgPath})
            Else
                Dim ci As ChatRoomInfo = UserServices.GetChatRoom(ProjectName)

                If ci IsNot Nothing Then
                    isAdminOnlyChat = ValidateAdminOnlyChat(ci)
                    pName = ci.ChatRoomName
                    pImg = ci.PhotoPath
                    webMeeting.Document.InvokeScript("setprojectheader", New String() {ProjectName, ci.ChatRoomName, ci.PhotoPath, Common.Func.CBit(isAdminOnlyChat)})
                    If isAdminOnlyChat Then
                        webMeeting.Document.InvokeScript("togglesave", New String() {0})
                    End If
                End If

                ' Runs even when no chat room was found, so the header area is shown without
                ' project details.
                webMeeting.Document.InvokeScript("showprojectheader", New String() {_reminderType})
            End If

            Return isAdminOnlyChat
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Prepares the page for a new event. It resets time controls, sets default dates, adds
    ''' assignee and followers, and applies a one-time default task name. The start date is Now
    ''' unless _defaultDate is later: a _defaultDate of yesterday is clamped to Now.
    ''' </summary>
    Private Sub SetNewTaskValues()
        Try
            webMeeting.Document.InvokeScript("resettimecontrols")

            SetHeaderTitle()

            Dim sDate As String = String.Empty
            Dim eDate As String = String.Empty
            Dim eTime As String = String.Empty
            Dim tempDate As Date = Now
            Dim duration As String = String.Empty

            ' The duration is passed as text only when positive; otherwise the page receives an
            ' empty string.
            If _defaultDuration > 0 Then duration = _defaultDuration

            If Not String.IsNullOrEmpty(_defaultDate) Then
                tempDate = ToDateTime(_defaultDate)
                If tempDate < Now Then tempDate = Now
            End If

            Select Case _reminderType
                ' Task types pass empty date strings, so the page shows no default dates for them.
                Case ModRemind.ReminderType.Task, ModRemind.ReminderType.OwnTask

                Case Else
                    ' Other types start and end on the same day, with the end time taken from
                    ' tempDate.
                    sDate = DATE_CONVERTOR.DisplayRomeDateOnlyFormatFromGregorian(tempDate)
                    eDate = DATE_CONVERTOR.DisplayRomeDateOnlyFormatFromGregorian(tempDate)
                    eTime = TaskActions.DisplayRomeTimeFormat(tempDate)
            End Select

            webMeeting.Document.InvokeScript("setdefaultdates", New String() {_reminderType, sDate, eDate, eTime, duration})

            If Not String.IsNullOrEmpty(ProjectName) Then

                If IsOTTask() Then
                    webMeeting.Document.InvokeScript("addfollowertolist", New String() {ModRemind.OT_NAME, ModRemind.OT_USER_ID, UserServices.GetUserPhotoPath(Nothing, ModRemind.OT_NAME), "OT", 0})
                    ' Leaving here for OT projects also skips the default task name, GroupChatKey
                    ' and ResetFormHeight steps below.
                    Exit Sub
                Else
                    Dim ci As ChatRoomInfo = UserServices.GetChatRoom(ProjectName)

                    If ci IsNot Nothing Then
                        webMeeting.Document.InvokeScript("addfollowertolist", New String() {ci.ChatRoomName, ci.ChatRoomKey, ci.PhotoPath, "C", 0})
                    End If
                    ' Leave events get no assignee; other types are assigned to the current user.
                    If _reminderType <> ModRemind.ReminderType.Leave Then SetAssignee(UserServices.GetCurrentUserID, , _source)
                End If

            Else
                Dim currentUser As Long = UserServices.GetCurrentUserID

                ' The fallback is stored in the field, so it persists for later calls on this
                ' form.
                If _defaultAssignee = 0 Then
                    _defaultAssignee = currentUser
                End If

                If _reminderType <> ModRemind.ReminderType.Leave Then SetAssignee(_defaultAssignee, , String.Empty)

                ' A follower is added when an explicit follower differs from the assignee, or when
                ' there is no source and the assignee is not the current user. For example, with
                ' assignee 42, current user 7, an empty _source and no follower, user 7 is added.
                ' The value set on the next line is always replaced.
                If (_defaultFollower > 0 AndAlso _defaultAssignee <> _defaultFollower) OrElse (String.IsNullOrEmpty(_source) AndAlso currentUser <> _defaultAssignee) Then
                    Dim uInfo As UserInfo = UserServices.GetCurrentUser

                    If _defaultFollower > 0 Then
                        uInfo = UserServices.GetUser(_defaultFollower)
                    Else
                        uInfo = UserServices.GetCurrentUser
                    End If

                    AssignDefaultFollower(uInfo)
                End If
            End If

            ' The default name and description are pushed once and then cleared, so a later call
            ' does not apply them again. A non-empty description opens the extra fields (type 1).
            If Not String.IsNullOrEmpty(_defaultTaskName) Then
                webMeeting.Document.InvokeScript("settasknameanddescription", New String() {ConvertSourceToType(_source), _defaultTaskName, _defaultDescription})

                Dim moreDelaultType As Short = 0
                Dim moreImgUpPath As String = EmbedImageToSourcePath(My.Resources.up2, "up2.png", True)
                Dim moreImgDownPath As String = EmbedImageToSourcePath(My.Resources.down2, "down2.png", True)

                If Not String.IsNullOrEmpty(_defaultDescription) Then moreDelaultType = 1

                webMeeting.Document.InvokeScript("showmorefields", New String() {moreDelaultType, moreImgDownPath, moreImgUpPath})

                _defaultTaskName = Nothing
                _defaultDescription = Nothing

                webMeeting.Document.InvokeScript("timeoutcalltasknametexarearow")
            End If

            ' Computed from _source after SetProjectHeader may have replaced it with the project's
            ' source.
            GroupChatKey = TaskActions.CreateGroupChatKey(_source)

            ResetFormHeight()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing user is ignored. The empty type flag here contrasts with the "OT" and "C" flags
    ''' used for project followers.
    ''' </summary>
    Public Sub AssignDefaultFollower(ByVal uInfo As UserInfo)
        Try
            If uInfo Is Nothing Then Exit Sub
            webMeeting.Document.InvokeScript("addfollowertolist", New String() {uInfo.Name, uInfo.UserId, UserServices.GetUserPhotoPath(uInfo), String.Empty, 0})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears _eventArg, so status filtering never sees a previous event. Other-calendar events are
    ''' looked up by Key. A miss sets _serverMeetingID to 0 and the event is treated as new; a hit
    ''' is converted into a task argument. Meeting, Task, OwnTask and Leave fall through to the
    ''' server fetch, and every other type is handed to LoadReminder.
    ''' </summary>
    Private Sub LoadMeeting()
        Try
            PHost.ResetMoveTabNotification()

            Dim taskArg As OTProjectTaskArgs = Nothing

            _eventArg = Nothing

            Select Case _reminderType
                Case ModRemind.ReminderType.OtherCalendar
                    If OTHER_CALENDAR_EVENTS Is Nothing Then
                        GoTo GET_EVENT
                    Else
                        Dim mArg As Reminder = (From s As Reminder In OtherCalendars.GetCalendarEvents Where s.Key = Key Select s).FirstOrDefault

                        If mArg Is Nothing Then
                            _serverMeetingID = 0
                            GoTo GET_EVENT
                        Else
                            taskArg = ConvertReminderToTask(mArg)
                        End If
                    End If
                    GoTo GET_EVENT
                Case ModRemind.ReminderType.Meeting, ModRemind.ReminderType.Task, ModRemind.ReminderType.OwnTask, ModRemind.ReminderType.Leave

                Case Else
                    LoadReminder()
                    Exit Sub
            End Select

GET_EVENT:
            Dim opTask As New OTProjectTask

            ' Other-calendar events are not fetched from the server; they keep any converted
            ' taskArg, and _eventArg stays Nothing for them.
            If _serverMeetingID > 0 Then
                Select Case _reminderType
                    Case ModRemind.ReminderType.OtherCalendar

                    Case Else
                        taskArg = opTask.GetProjectTask(OTDB, _serverMeetingID, _source, _remoteServerID)
                        _eventArg = taskArg
                End Select
            End If

            ' The null-conditional calls are skipped when no document is loaded yet.
            webMeeting.Document?.InvokeScript("setactionshtml", New String() {GetActionSelectBoxHtml(_reminderType, True)})
            webMeeting.Document?.InvokeScript("toggleremindercontainer", New String() {_reminderType, _serverMeetingID})
            webMeeting.Document?.InvokeScript("setactionvalue", New String() {ConvertSourceToType(_source), _remoteServerID})

            If _serverMeetingID = 0 Then
                ' A preset task argument is used once and then cleared.
                If _defaultPTaskArg IsNot Nothing Then
                    LoadMeeting(_defaultPTaskArg)
                    _defaultPTaskArg = Nothing
                Else
                    SetProjectHeader()

                    SetNewTaskValues()

                    LoadLeaveDetails()

                    ' tmpApprover starts at 0. If no approver is set, the notify users are chosen
                    ' without one.
                    If _reminderType = ModRemind.ReminderType.Leave Then
                        ' leave events
                        Dim tmpApprover As Long

                        SetDefaultApprover(tmpApprover)
                        If tmpApprover > 0 Then
                            SetDefaultLeaveNotifyUsers(tmpApprover)
                        Else
                            SetDefaultLeaveNotifyUsers()
                        End If
                    End If
                End If
            Else
                ' When no task was found, only source "le" has a fallback. It subscribes to
                ' UserLeave, shows a loading state and requests the leave remotely, and the result
                ' arrives through OnUserLeave. Other sources load nothing further.
                If taskArg Is Nothing Then
                    If _source = "le" Then
                        AddHandler EventHandlers.UserLeave, AddressOf OnUserLeave
                        webMeeting.Document.InvokeScript("showloading")
                        RequestUserLeave(_serverMeetingID, _remoteServerID)
                    End If
                Else
                    LoadMeeting(taskArg)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
