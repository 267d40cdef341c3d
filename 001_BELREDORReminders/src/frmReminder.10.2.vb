' Builds and maintains the project and chat-room selector menu on the reminder form, and handles
' the form's "add new", refresh and filter-default actions. LoadProjectMenus fills mnuProject with
' the fixed "My" and "All" entries, a separator and one entry per chat room, then picks a
' selection from the argument, the stored setting or the "M" default. SelectProject,
' ClearSelectedProject and SetSelectedProjectText all read or write the menu items' Checked flags,
' which hold the current selection; the checked item's Text feeds lblProjectName and its Tag and
' Name feed SetProjectModeAndKey. Clicks and task-type notifications clear, check and refresh in
' that order, and some callbacks post their UI work through BeginInvoke.
Imports BELREDOR.Common
Imports BELREDOR.Leave.SharedLeave
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports OM.Packet

Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List

#Region "class members"
    ''' <summary>
    ''' Rebuilds the whole selector menu, so any earlier check state is lost and a selection is
    ''' always re-established at the end.
    ''' </summary>
    Public Sub LoadProjectMenus(Optional selectedProjectName As String = "")
        Try
            Dim projectMeetingList As List(Of OTTaskCountArgs) =
                    New OTProjectTask().GetProjectMeetingCount(OTDB, GetCurrentUserID(), "")
            ' With no count list the menu is left exactly as it was.
            If (projectMeetingList Is Nothing) Then Exit Sub
            Dim myTaskMenuTitle As String = ChangeLanguageForText("My")
            Dim allTaskMenuTitle As String = ChangeLanguageForText("All")
            ' The user's active reminder count is added to each count row, so reminders are
            ' included in both the "My" and "All" totals.
            Dim activeReminderCount As Long = OMDB.GetActiveReminderCount(GetCurrentUserID)
            For Each pd In projectMeetingList
                ' Example: a "M" row with Count 3 and 2 active reminders gives 5, and the title
                ' becomes "My (5)"; a total of 0 leaves the plain title.
                Dim totalTaskCount As Long = pd.Count + activeReminderCount
                Select Case pd.Type
                    Case "M"
                        ' The format puts the title first and the number second, even though the
                        ' arguments are passed as count then title.
                        If totalTaskCount > 0 Then myTaskMenuTitle = String.Format("{1} ({0})", totalTaskCount, myTaskMenuTitle)
                    Case "A"
                        If totalTaskCount > 0 Then allTaskMenuTitle = String.Format("{1} ({0})", totalTaskCount, allTaskMenuTitle)
                End Select
            Next
            ' Layout is suspended while items are cleared and re-added, and resumed once the list
            ' is complete.
            mnuProject.SuspendLayout()
            mnuProject.Items.Clear()
            Dim projectMenus As List(Of ProjectMenuArgs) = New List(Of ProjectMenuArgs)
            ' The first item is also the fallback that SelectProject checks when no name matches,
            ' so it must stay at index 0.
            mnuProject.Items.Add(New ProjectToolStripMenuItem("M", myTaskMenuTitle, "D", False, AddressOf ProjectClick))
            mnuProject.Items.Add(New ProjectToolStripMenuItem("A", allTaskMenuTitle, "D", False, AddressOf ProjectClick))
            mnuProject.Items.Add(New ToolStripSeparator())
            projectMenus.AddRange(GetChatRoomsMenusWithCount())
            ' Each chat-room entry becomes a menu item wired to the same ProjectClick handler as
            ' the fixed entries.
            Dim menuItems() As ProjectToolStripMenuItem = (
                From p As ProjectMenuArgs In projectMenus
                Select New ProjectToolStripMenuItem(p.Key, p.Name, p.Mode, p.Checked, AddressOf ProjectClick)).ToArray()
            mnuProject.Items.AddRange(menuItems)
            mnuProject.ResumeLayout()

            ' An explicit name wins; otherwise the saved "calendar_selected_menu_key" setting is
            ' used, and "M" is used when that setting is empty.
            If (String.IsNullOrEmpty(selectedProjectName) = True) Then
                Dim selPrjName As String = New OTSettings().GetSettingValue(OTDB, "calendar_selected_menu_key")
                If (String.IsNullOrEmpty(selPrjName) = True) Then
                    selPrjName = "M" 'My task project is default
                End If
                selectedProjectName = selPrjName
            End If
            ' SetSelectedProjectText is called without reloading events here; only user or
            ' external changes trigger a reload.
            SelectProject(selectedProjectName)
            SetSelectedProjectText()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Left-joins every chat room to the projects whose ProjectName equals the room key, so rooms
    ''' without a project still appear, with no count. A room matched by two projects appears twice.
    ''' The result is ordered by room name. On any error it logs and returns an empty list, so the
    ''' menu still shows the fixed entries.
    ''' </summary>
    Private Function GetChatRoomsMenusWithCount() As List(Of ProjectMenuArgs)
        Try
            Dim allProjects As List(Of OTProjectTaskCountArgs) = New OTProject().GetProjectsWithTaskCount(OTDB, 0, "mt", Now)
            Dim allProjectList = allProjects.OrderBy(Function(p) p.TaskCount).ToList()
            Dim dbRooms As List(Of ChatRoomInfo) = GetChatRooms()
            Dim roomList = (From c In dbRooms
                Group Join r In allProjectList On c.ChatRoomKey Equals r.ProjectName Into activeRooms = Group
                From a In activeRooms.DefaultIfEmpty()
                Select New With {c, a}).OrderBy(Function(j) j.c.ChatRoomName)
            Return (From rm In roomList
                    Select CombineChatroomNameWithCount(rm.c, rm.a)).ToList()
        Catch ex As Exception
            LogData(ex)
            Return New List(Of ProjectMenuArgs)
        End Try
    End Function
    ''' <summary>
    ''' Example: a room named "Sales" with a TaskCount of 4 becomes "#Sales (4)"; with no matching
    ''' project or a count of 0 it becomes "#Sales". Chat-room entries always get mode "C", and the
    ''' name is HTML-decoded before display.
    ''' </summary>
    Private Function CombineChatroomNameWithCount(c As ChatRoomInfo,
                                                  p As OTProjectTaskCountArgs) As ProjectMenuArgs
        Try
            Dim projName As String = HttpHtmlDecode(c.ChatRoomName)
            If (p IsNot Nothing AndAlso p.TaskCount > 0) Then
                Return New ProjectMenuArgs With {.Name = String.Format("#{0} ({1})", projName, p.TaskCount), .Key = c.ChatRoomKey, .[Mode] = "C"}
            End If
            Return New ProjectMenuArgs With {.Name = String.Format("#{0}", projName), .Key = c.ChatRoomKey, .[Mode] = "C"}
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Checks the first menu item whose Name equals the given name, or the first item when none
    ''' does. It does not uncheck other items, so callers clear or rebuild the menu first.
    ''' </summary>
    Private Sub SelectProject(projectName As String)
        Try
            Dim pType As Type = GetType(ProjectToolStripMenuItem)
            Dim objPrjMenu As ProjectToolStripMenuItem = Nothing
            For Each p As ToolStripItem In mnuProject.Items
                ' The exact-type comparison skips the separator and any other ToolStripItem kinds.
                If (p.GetType().Equals(pType)) Then
                    objPrjMenu = CType(p, ProjectToolStripMenuItem)
                    If objPrjMenu.Name = projectName Then
                        objPrjMenu.Checked = True
                        Exit Sub
                    End If
                End If
            Next
            ' If the menu is empty, this index fails and the exception is only logged.
            CType(mnuProject.Items(0), ProjectToolStripMenuItem).Checked = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the first checked item's text and mode/key into the form's state. When nothing is
    ''' checked, the label and mode/key keep their previous values. The label width is recalculated
    ''' afterwards, and events are reloaded only when asked.
    ''' </summary>
    Private Sub SetSelectedProjectText(Optional isReloadEvents As Boolean = False)
        Try
            Dim pType As Type = GetType(ProjectToolStripMenuItem)
            Dim objPrjMenu As ProjectToolStripMenuItem
            For Each p As ToolStripItem In mnuProject.Items
                If (p.GetType().Equals(pType)) Then
                    objPrjMenu = CType(p, ProjectToolStripMenuItem)
                    If objPrjMenu.Checked = True Then
                        lblProjectName.Text = objPrjMenu.Text
                        SetProjectModeAndKey(CStr(objPrjMenu.Tag), objPrjMenu.Name)
                        Exit For
                    End If
                End If
            Next
            ' Runs after the text change, because the label's preferred width depends on the new
            ' text.
            SetProjectNamewidth()
            If (isReloadEvents = True) Then ReloadEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unchecks every project item, so the next SelectProject or direct check leaves exactly one
    ''' item checked.
    ''' </summary>
    Private Sub ClearSelectedProject()
        Try
            Dim pType As Type = GetType(ProjectToolStripMenuItem)
            For Each p As ToolStripItem In mnuProject.Items
                If (p.GetType().Equals(pType)) Then
                    CType(p, ProjectToolStripMenuItem).Checked = False
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shared click handler for every selector item; the sender must be a ProjectToolStripMenuItem,
    ''' or the cast fails and is only logged.
    ''' </summary>
    Public Sub ProjectClick(sender As Object, e As EventArgs)
        Try
            Dim selMenu As ProjectToolStripMenuItem = CType(sender, ProjectToolStripMenuItem)
            OnProjectClick(selMenu)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Applies a selection: it clears all checks, checks the chosen item, updates the label and
    ''' reloads events. Unless the click came from the month view, it then saves the choice and
    ''' pushes it to the open month view.
    ''' </summary>
    Public Sub OnProjectClick(selMenu As ProjectToolStripMenuItem, Optional isMenuclickfromMonthView As Boolean = False)
        Try
            ClearSelectedProject()
            selMenu.Checked = True
            SetSelectedProjectText(True)
            ' A selection made from the month view is not saved or sent back to it.
            If (isMenuclickfromMonthView) Then Exit Sub
            ReminderActions.SaveSelectedMenu(CStr(selMenu.Tag), selMenu.Name)

            If Not CALENDAR_MONTH_VIEW_FORM Is Nothing Then
                CALENDAR_MONTH_VIEW_FORM.ChangeSelectChatRoom(CStr(selMenu.Tag), selMenu.Name)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Gives the project label whatever panel width the other header labels leave, capped at its
    ''' preferred width. Example: panel 400, add 60, view 50, visible delete 40 and hidden reminder
    ''' label give a maximum of 250; a preferred width of 300 yields 250. A negative remainder is
    ''' clamped to 0.
    ''' </summary>
    Private Sub SetProjectNamewidth()
        Try
            Dim pnlWidth As Integer = pnlTopReminder.Width
            Dim menuWidth = lblAddReminder.Width + lblView.Width
            If lblDeleteReminder.Visible = True Then menuWidth += lblDeleteReminder.Width
            If lblReminder1.Visible = True Then menuWidth += lblReminder1.Width
            Dim PrjMaxWidth = pnlWidth - menuWidth
            lblProjectName.Width = Math.Max(0, Math.Min(lblProjectName.GetPreferredWidth, PrjMaxWidth))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub pnlTopReminder_SizeChanged(sender As Object, e As EventArgs) Handles pnlTopReminder.SizeChanged
        SetProjectNamewidth()
    End Sub
    ''' <summary>
    ''' Ignores notifications meant for other plugins and keys that are already selected; otherwise
    ''' the reselection runs on the form's thread via BeginInvoke.
    ''' </summary>
    Public Sub OnChangeTaskType(pluginID As String, mode As String, key As String, name As String)
        Try
            If pluginID <> PLUGIN_ID Then Exit Sub
            If key = TaskKey Then Exit Sub
            BeginInvoke(
                Sub()
                    ClearSelectedProject()
                    ' If the key matches no item, SelectProject falls back to the first item.
                    SelectProject(key)
                    SetSelectedProjectText(True)
                End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub LoadTaskStatus()
        Try
            _taskStatusList = ReminderActions.GetEventStatus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only tasks and calendar entries can be closed: the status ID must match a loaded status
    ''' whose OTStatus is "C". When statuses have not been loaded yet, the result is False.
    ''' </summary>
    Private Function IsTaskClosedStatus(eType As Short, taskStatusID As Long) As Boolean
        Try
            If (_taskStatusList Is Nothing) Then Return False
            Select Case eType
                Case OTTaskType.Task, OTTaskType.Calendar
                    Return _taskStatusList.Where(Function(t) t.OTStatus = "C" AndAlso t.TaskStatusID = taskStatusID).Count > 0
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Private Sub mnuDuplicateEvent_Click(sender As Object, e As EventArgs) Handles mnuDuplicateEvent.Click
        Try
            ' Copies the event currently selected in the calendar into the active mode and key,
            ' passing along that event's remote server ID.
            ReminderActions.DuplicateMeeting( _
                    _iCalendar.GetEventID(), _iCalendar.GetEventType(), TaskMode, TaskKey, True, "", Nothing, _iCalendar.GetRemoteServerID())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reacts only to refresh-requested updates for the local server (remote ID 0 or less) on a
    ''' live form; leave settings and statuses are reloaded before the reminders are refreshed.
    ''' </summary>
    Private Sub OnLeaveUserSettings(leaveSettings As UserLeaveSettings, needRefresh As Boolean, remoteServerID As Long)
        Try
            If IsDisposed _
                OrElse needRefresh = False OrElse remoteServerID > 0 Then Exit Sub
            BeginInvoke(
                Sub()
                    LoadLeaveSettings()
                    LoadTaskStatus()
                    RefreshReminder()
                End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub OnLeaveCountNotify(cnt As Short)
        Try
            If IsDisposed Then Exit Sub
            ' Shows the count in parentheses, so 3 displays as "(3)".
            BeginInvoke(Sub() CountryLeaveInfo.Text = "(" & cnt & ")")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Leaves month view first, then opens an empty meeting editor for the calendar's selected date
    ''' under the current mode and key. The task, leave and time-off handlers below repeat this call
    ''' and differ only in the task type and the final leave-type argument.
    ''' </summary>
    Private Sub NewMeeting()
        Try
            PHost.SetCalendarMonthView(False)
            ReminderActions.OpenMeeting(0, OTTaskType.Meeting, TaskMode, TaskKey, False, _iCalendar.GetSelReminderDate, Nothing, False, 0, 0, "", 0, "", False, Nothing, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuMeetingNew_Click(sender As Object, e As EventArgs) Handles mnuMeetingNew.Click
        NewMeeting()
    End Sub
    Private Sub mnuTaskNew_Click(sender As Object, e As EventArgs) Handles mnuTaskNew.Click
        Try
            PHost.SetCalendarMonthView(False)
            ReminderActions.OpenMeeting(0, OTTaskType.Task, TaskMode, TaskKey, False, _iCalendar.GetSelReminderDate, Nothing, False, 0, 0, "", 0, "", False, Nothing, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuLeaveNew_Click(sender As Object, e As EventArgs) Handles mnuLeaveNew.Click
        Try
            PHost.SetCalendarMonthView(False)
            ' OTLeaveType.LeaveCountry distinguishes this from the time-off entry, which passes
            ' the same leave task type.
            ReminderActions.OpenMeeting(0, OTTaskType.Leave, TaskMode, TaskKey, False, _iCalendar.GetSelReminderDate, Nothing, False, 0, 0, "", 0, "", False, Nothing, OTLeaveType.LeaveCountry)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuTimeOffNew_Click(sender As Object, e As EventArgs) Handles mnuTimeOffNew.Click
        Try
            PHost.SetCalendarMonthView(False)
            ReminderActions.OpenMeeting(0, OTTaskType.Leave, TaskMode, TaskKey, False, _iCalendar.GetSelReminderDate, Nothing, False, 0, 0, "", 0, "", False, Nothing, OTLeaveType.Timeoff)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuReminderNew_Click(sender As Object, e As EventArgs) Handles mnuReminderNew.Click
        Try
            PHost.SetCalendarMonthView(False)
            ' Reminders open through DisplayReminder instead of the meeting editor, still on the
            ' calendar's selected date.
            DisplayReminder(_iCalendar.GetSelReminderDate, 0, 1, False, False, 0, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblAddReminder_MouseDown(sender As Object, e As MouseEventArgs) Handles lblAddReminder.MouseDown
        ' The add menu drops down 23 pixels below the label's top-left corner.
        mnuAddNew.Show(lblAddReminder, New Drawing.Point(0, 23))
    End Sub
    Private Sub mnuRefresh_Click(sender As Object, e As EventArgs) Handles mnuRefresh.Click
        Try
            ' The embedded calendar page's loading image is toggled before the notes request
            ' starts.
            webWeekCalendar.Document.InvokeScript("togglelodingimg", New String() {1})
            ReminderActions.RequestNotesAsFile()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the calendar display flags in one call and mirrors them into the filter menu's check
    ''' marks. A flag whose key is not returned keeps its current value. A value that CBool cannot
    ''' convert stops processing, is swallowed without logging, and leaves the remaining flags and
    ''' checks unapplied.
    ''' </summary>
    Public Sub LoadDefaultSettings()
        Try
            Dim settings As List(Of OMDB.DTO.Settings) = OMDB.GetSettingsValue(
                                    {
                                    "TaskInCalendar",
                                    "ReminderInCalendar",
                                    "MeetingInCalendar",
                                    "LeaveInCalendar",
                                    "TimeOffInCalendar",
                                    "HolidayInCalendar",
                                    "LoadStartupInCalendar",
                                    "SeparateWindowCalendar"
                                    }, False)
            If (settings IsNot Nothing AndAlso settings.Count > 0) Then
                For Each r In settings
                    Select Case r.Type
                        Case "TaskInCalendar"
                            IS_TASK_ENABLED = CBool(r.Value)
                        Case "ReminderInCalendar"
                            IS_REMINDER_ENABLED = CBool(r.Value)
                        Case "MeetingInCalendar"
                            IS_MEETING_ENABLED = CBool(r.Value)
                        Case "LeaveInCalendar"
                            IS_LEAVE_ENABLED = CBool(r.Value)
                        Case "TimeOffInCalendar"
                            IS_TIMEOFF_ENABLED = CBool(r.Value)
                        Case "HolidayInCalendar"
                            IS_HOLIDAY_ENABLED = CBool(r.Value)
                    End Select
                Next
            End If
            mnuFilterTask.Checked = IS_TASK_ENABLED
            mnuFilterReminder.Checked = IS_REMINDER_ENABLED
            mnuFilterMeeting.Checked = IS_MEETING_ENABLED
            mnuFilterLeave.Checked = IS_LEAVE_ENABLED
            mnuFilterTimeOff.Checked = IS_TIMEOFF_ENABLED
        Catch ex As Exception
        End Try
    End Sub
#End Region
End Class
