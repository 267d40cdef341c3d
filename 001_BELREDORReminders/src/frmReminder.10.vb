' Handles keyboard shortcuts, the view button and the project and chat-room selector for the
' reminder calendar, plus commands that create or duplicate entries. LoadProjectMenus rebuilds
' mnuProject from meeting counts and chat rooms, and SelectProject checks one entry.
' SetSelectedProjectText then copies the checked entry's Tag and Name into TaskMode and TaskKey,
' which every create and duplicate handler passes on to ReminderActions. The check marks in
' mnuProject are the shared state, so a new selection must clear the old checks before setting a
' new one and reading it back. Leave-settings notifications are handed to the UI thread with
' BeginInvoke, and each handler sends its exceptions to LogData.
Imports DDay.iCal
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports Newtonsoft.Json
Imports BELREDOR.OMDB

Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List

#Region "Key Events"

#Region "Project View"

    ''' <summary>
    ''' Ctrl shortcuts without Alt mostly call a host action and set IsInputKey to False before
    ''' returning.
    ''' </summary>
    Private Sub webWeekCalendar_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles webWeekCalendar.PreviewKeyDown
        Try
            If e.Control And Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.U
                        PHost.ShowUserList()
                        e.IsInputKey = False
                        Exit Sub
                    Case Keys.I
                        PHost.ShowPluginInformation()
                        e.IsInputKey = False
                        Exit Sub
                    Case Keys.S
                        PHost.ShowSettings()
                        e.IsInputKey = False
                        Exit Sub
                        'Switch Between other tabs of Daldevik
                    Case Keys.P
                        PHost.ChangeReportListTab()
                        e.IsInputKey = False
                        Exit Sub
                    Case Keys.M
                        PHost.ChangeMailListTab()
                        e.IsInputKey = False
                        Exit Sub
                    Case Keys.D
                        PHost.ChangeDeskListTab()
                        e.IsInputKey = False
                        Exit Sub
                    Case Keys.E
                        PHost.ChangeDriveListTab()
                        e.IsInputKey = False
                        Exit Sub
                    Case Keys.W
                        PHost.ChangeWallListTab()
                        e.IsInputKey = False
                        Exit Sub
                    Case Keys.T
                        PHost.ChangeTaskListTab()
                        e.IsInputKey = False
                        Exit Sub
                    ' Ctrl+R runs no action by itself. It records the key and the time so that a
                    ' Ctrl+N pressed soon after is read as a two-key chord.
                    Case Keys.R
                        _parentPluginKey = Keys.R
                        _parentPluginKeyTime = Now
                        Exit Sub
                    Case Keys.N
                        ' The chord counts only if Ctrl+N comes less than 600 ms after Ctrl+R. For
                        ' example, R at 0 ms and N at 400 ms gives 400 < 600, so a new meeting
                        ' opens; N at 700 ms opens the notes tab instead. The stored key is never
                        ' reset, so any Ctrl+N within 600 ms of the last Ctrl+R starts the chord
                        ' again.
                        Dim timeDiff As TimeSpan = Now - _parentPluginKeyTime
                        If timeDiff.TotalMilliseconds < 600 AndAlso _parentPluginKey = Keys.R Then
                            NewMeeting()
                        Else
                            PHost.ChangeNotesListTab()
                            e.IsInputKey = False
                        End If
                        Exit Sub
                End Select
                ' Any other Ctrl combination is ignored and does not fall through to the
                ' search-box handling.
                Exit Sub
            End If
            ' Letter keys without Ctrl open the host search box with that letter. The
            ' Keys.A–Keys.Z values are the codes 65–90, so ChrW gives 'A' to 'Z'.
            If Not e.Control Then
                Select Case e.KeyCode
                    Case Keys.A To Keys.Z
                        _host.ShowSearchBox(ChrW(e.KeyCode))
                        Exit Sub
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#End Region

#Region "Top option"

    Private Sub lblView_MouseDown(sender As Object, e As MouseEventArgs) Handles lblView.MouseDown
        Try
            ' The offset is relative to lblView, so the view menu opens 108 pixels left of the
            ' label's origin and 21 pixels below it.
            mnuCalendarView.Show(Me.lblView, New Point(-108, 21))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblView_MouseHover(sender As Object, e As EventArgs) Handles lblView.MouseHover
        lblView.Image = My.Resources.dot_v_b
    End Sub

    Private Sub lblView_MouseLeave(sender As Object, e As EventArgs) Handles lblView.MouseLeave
        lblView.Image = My.Resources.dot_vertical
    End Sub

#End Region

#Region " Project Menu "

    ''' <summary>
    ''' TaskMode and TaskKey hold the current menu selection, and the create, duplicate and
    ''' task-type handlers read them.
    ''' </summary>
    Private Sub SetProjectModeAndKey(pMode As String, pKey As String)
        Try
            TaskMode = pMode
            TaskKey = pKey
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function IsAllTab() As Boolean
        Try
            ' The "All" entry is the one with mode "D" and key "A", as added in LoadProjectMenus.
            Return (TaskMode = "D") AndAlso (TaskKey = "A")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub LoadProjectMenus(Optional selectedProjectName As String = "")
        Try
            ' If the count query returns Nothing, the method stops and leaves the existing menu
            ' and selection unchanged.
            Dim taskResult As List(Of OTTaskCountArgs) = (New OTProjectTask).GetProjectMeetingCount(OTDB, GetCurrentUserID, "")
            If taskResult Is Nothing Then Exit Sub
            Dim tmp As String = ChangeLanguageForText("My")
            Dim tmp2 As String = ChangeLanguageForText("All")

            Dim remindersCount As Long = OMDB.GetActiveReminderCount(GetCurrentUserID)

            Dim projectTaskCount As Long
            For Each item As OTTaskCountArgs In taskResult
                ' The active reminder count is added to each type's count. For example, an "M"
                ' count of 3 with 2 reminders gives "My (5)"; a total of 0 leaves the label
                ' without a number.
                projectTaskCount = item.Count + remindersCount
                Select Case item.Type
                    Case "M"
                        If projectTaskCount > 0 Then
                            tmp = String.Format("{1} ({0})", projectTaskCount, tmp)
                        End If
                    Case "A"
                        If projectTaskCount > 0 Then
                            tmp2 = String.Format("{1} ({0})", projectTaskCount, tmp2)
                        End If
                End Select
            Next

            mnuProject.SuspendLayout()
            mnuProject.Items.Clear()

            Dim projectMenuList As New List(Of ProjectMenuArgs)

            ' The menu order is fixed: "My" (key M) and "All" (key A), both with mode "D", then a
            ' separator, then one entry per chat room.
            mnuProject.Items.Add(New ProjectToolStripMenuItem("M", tmp, "D", False, AddressOf ProjectClick))
            mnuProject.Items.Add(New ProjectToolStripMenuItem("A", tmp2, "D", False, AddressOf ProjectClick))

            mnuProject.Items.Add(New ToolStripSeparator)
            projectMenuList.AddRange(GetChatRoomsMenusWithCount)
            Dim menulist As ProjectToolStripMenuItem() = (From p As ProjectMenuArgs In projectMenuList Select New ProjectToolStripMenuItem(p.Key, p.Name, p.Mode, p.Checked, AddressOf ProjectClick)).ToArray
            mnuProject.Items.AddRange(menulist)
            mnuProject.ResumeLayout()

            ' The selection falls back in order: the argument, then the stored
            ' "calendar_selected_menu_key" setting, then "M".
            If String.IsNullOrEmpty(selectedProjectName) Then
                selectedProjectName = (New OTSettings).GetSettingValue(OTDB, "calendar_selected_menu_key")
                If String.IsNullOrEmpty(selectedProjectName) Then selectedProjectName = "M"
            End If
            SelectProject(selectedProjectName)
            SetSelectedProjectText()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chat rooms are left-joined to the projects that have meeting counts, so a room with no match
    ''' still appears, with Nothing as its count row. The final list is ordered by room name; the
    ''' earlier ordering by count does not carry through to it.
    ''' </summary>
    Private Function GetChatRoomsMenusWithCount() As List(Of ProjectMenuArgs)
        Try
            Dim projectTaskCount As List(Of OTProjectTaskCountArgs) = (New OTProject).GetProjectsWithTaskCount(OTDB, 0, "mt", Now)
            Dim chatroomList As List(Of OTProjectTaskCountArgs) = (From c In projectTaskCount Order By c.TaskCount Select c).ToList

            Return (From c In UserServices.GetChatRooms Group Join ac In chatroomList On c.ChatRoomKey Equals ac.ProjectName Into activeRooms = Group From ar In activeRooms.DefaultIfEmpty Order By c.ChatRoomName Select CombineChatroomNameWithCount(c, ar)).ToList
        Catch ex As Exception
            LogData(ex)
            Return New List(Of ProjectMenuArgs)
        End Try
    End Function

    ''' <summary>
    ''' Rooms with a positive count are shown as "#name (4)", and all others as "#name". Every room
    ''' entry uses mode "C" and the room key as its key.
    ''' </summary>
    Private Function CombineChatroomNameWithCount(c As ChatRoomInfo, p As OTProjectTaskCountArgs) As ProjectMenuArgs
        Try
            Dim chatRoomName As String = HttpHtmlDecode(c.ChatRoomName)
            If Not p Is Nothing AndAlso p.TaskCount > 0 Then
                Return New ProjectMenuArgs With {.Name = String.Format("#{0} ({1})", chatRoomName, p.TaskCount), .Key = c.ChatRoomKey, .Mode = "C"}
            End If
            Return New ProjectMenuArgs With {.Name = String.Format("#{0}", chatRoomName), .Key = c.ChatRoomKey, .Mode = "C"}
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Items are matched by Name, which holds the menu key. The exact type check skips the
    ''' separator. This method only sets a check and never clears one, so it relies on a freshly
    ''' rebuilt menu.
    ''' </summary>
    Private Sub SelectProject(projectName As String)
        Try

            Dim sType As Type = GetType(ProjectToolStripMenuItem)
            Dim mnu As ProjectToolStripMenuItem = Nothing

            For Each t As ToolStripItem In mnuProject.Items

                If t.GetType.Equals(sType) Then
                    mnu = t
                    If mnu.Name = projectName Then
                        mnu.Checked = True
                        Exit Sub
                    End If
                End If

            Next
            ' If no key matches, the first item, "My", is checked.
            CType(mnuProject.Items(0), ProjectToolStripMenuItem).Checked = True

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The first checked item sets the label and the mode and key. If nothing is checked, the
    ''' label, TaskMode and TaskKey keep their old values.
    ''' </summary>
    Private Sub SetSelectedProjectText(Optional isReloadEvents As Boolean = False)
        Try
            Dim sType As Type = GetType(ProjectToolStripMenuItem)
            Dim mnu As ProjectToolStripMenuItem
            For Each t As ToolStripItem In mnuProject.Items
                If t.GetType.Equals(sType) Then
                    mnu = t
                    If mnu.Checked Then
                        lblProjectName.Text = mnu.Text
                        SetProjectModeAndKey(mnu.Tag, mnu.Name)
                        Exit For
                    End If
                End If
            Next
            SetProjectNamewidth()
            If isReloadEvents Then
                ReloadEvents()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ClearSelectedProject()
        Try
            Dim sType As Type = GetType(ProjectToolStripMenuItem)
            Dim mnu As ProjectToolStripMenuItem
            For Each t As ToolStripItem In mnuProject.Items
                If t.GetType.Equals(sType) Then
                    mnu = t
                    mnu.Checked = False
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ProjectClick(sender As Object, e As EventArgs)
        Try
            Dim selMenu As ProjectToolStripMenuItem = sender
            OnProjectClick(selMenu)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks are cleared before the clicked item is checked, so SetSelectedProjectText reads the
    ''' new item and not an earlier one.
    ''' </summary>
    Public Sub OnProjectClick(selMenu As ProjectToolStripMenuItem, Optional isMenuclickfromMonthView As Boolean = False)
        Try
            ClearSelectedProject()
            selMenu.Checked = True
            SetSelectedProjectText(True)
            ' A click passed in from the month view stops here: it is not saved and not sent back
            ' to the month view, so the two views do not keep updating each other.
            If isMenuclickfromMonthView Then
                Exit Sub
            End If
            ReminderActions.SaveSelectedMenu(selMenu.Tag, selMenu.Name)
            If CALENDAR_MONTH_VIEW_FORM IsNot Nothing Then
                CALENDAR_MONTH_VIEW_FORM.ChangeSelectChatRoom(selMenu.Tag, selMenu.Name)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The project label gets the panel width minus the add and view labels and any visible delete
    ''' or reminder label. For example, a 400-pixel panel with labels of 30, 20 and 30 leaves 320. A
    ''' preferred width of 350 is cut to 320, and a negative result becomes 0.
    ''' </summary>
    Private Sub SetProjectNamewidth()
        Try
            Dim allWidth As Integer = pnlTopReminder.Width
            Dim fixedControlWidth As Integer = Me.lblAddReminder.Width + Me.lblView.Width


            If lblDeleteReminder.Visible Then
                fixedControlWidth += lblDeleteReminder.Width
            End If

            If lblReminder1.Visible Then
                fixedControlWidth += lblReminder1.Width
            End If

            Dim maxWidth As Integer = allWidth - fixedControlWidth

            lblProjectName.Width = Math.Max(0, Math.Min(lblProjectName.GetPreferredWidth, maxWidth))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resizing the panel changes the free space, so the label width is worked out again.
    ''' </summary>
    Private Sub pnlTopReminder_SizeChanged(sender As System.Object, e As System.EventArgs) Handles pnlTopReminder.SizeChanged
        SetProjectNamewidth()
    End Sub

    Public Sub OnChangeTaskType(pluginID As String, mode As String, key As String, name As String)
        Try

            ' Notifications for other plugins, or for the key already selected, are ignored.
            If pluginID <> PLUGIN_ID OrElse key = TaskKey Then
                Exit Sub
            End If
            BeginInvoke(New MethodInvoker(Sub()
                                          End Sub))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Status and option menus"

    Private Sub LoadTaskStatus()
        Try
            _taskStatusList = ReminderActions.GetEventStatus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only Task and OwnTask entries can be closed. They are closed when a loaded status marked
    ''' closed has the same source and status ID. If no status list is loaded, the result is False.
    ''' </summary>
    Private Function IsTaskClosedStatus(eType As Short, taskStatusID As Long) As Boolean
        Try
            If _taskStatusList Is Nothing Then Return False
            Select Case eType
                Case ReminderType.Task, ReminderType.OwnTask
                    Dim taskStatusCount = (From ts In _taskStatusList Where ts.IsClosed AndAlso ts.Source = ModRemind.ConvertTypeToSource(eType) AndAlso ts.TaskStatusId = taskStatusID).Count
                    Return taskStatusCount > 0
            End Select
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub mnuDuplicateEvent_Click(sender As Object, e As EventArgs) Handles mnuDuplicateEvent.Click
        Try
            ' Duplicates the event selected in the calendar, using the current mode and key and
            ' the event's remote server ID.
            ReminderActions.DuplicateMeeting(_iCalendar.GetEventID, _iCalendar.GetEventType, TaskMode, TaskKey, True, "", Nothing, _iCalendar.GetRemoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLeaveUserSettings(ByVal leaveSettings As UserLeaveSettings, ByVal needRefresh As Boolean, ByVal remoteServerID As Long)
        Try
            ' Reloading happens only for a live form, only when a refresh is requested, and only
            ' when the remote server ID is not positive.
            If Me.IsDisposed OrElse Not needRefresh OrElse remoteServerID > 0 Then Exit Sub
            ' BeginInvoke moves the work to the UI thread. Leave settings and task statuses load
            ' before RefreshReminder runs, so the refresh uses the new data.
            BeginInvoke(New MethodInvoker(Sub()
                                              LoadLeaveSettings()
                                              LoadTaskStatus()
                                              RefreshReminder()
                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLeaveCountNotify(cnt As Short)
        Try
            ' The early return avoids calling BeginInvoke on a disposed form, which would throw.
            If Me.IsDisposed Then Exit Sub
            BeginInvoke(New MethodInvoker(Sub()
                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub NewMeeting()
        Try
            ' The month view is turned off before the editor opens. An ID of 0 creates a new
            ' meeting, dated on the day selected in the calendar, with the current mode and key.
            PHost.SetCalendarMonthView(False)
            ReminderActions.OpenMeeting(0, ReminderType.Meeting, TaskMode, TaskKey, False, _iCalendar.GetSelReminderDate, Nothing, False, 0, 0, "", 0, "", False, Nothing, 0)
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
            ' Same as NewMeeting, except the new entry has type Task.
            ReminderActions.OpenMeeting(0, ReminderType.Task, TaskMode, TaskKey, False, _iCalendar.GetSelReminderDate, Nothing, False, 0, 0, "", 0, "", False, Nothing, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuLeaveNew_Click(sender As Object, e As EventArgs) Handles mnuLeaveNew.Click
        Try
            PHost.SetCalendarMonthView(False)
            ' New leave and new time-off open the same Leave editor. They differ only in the last
            ' argument, 2 here and 1 for time off.
            ReminderActions.OpenMeeting(0, ReminderType.Leave, TaskMode, TaskKey, False, _iCalendar.GetSelReminderDate, Nothing, False, 0, 0, "", 0, "", False, Nothing, 2)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuTimeOffNew_Click(sender As Object, e As EventArgs) Handles mnuTimeOffNew.Click
        Try
            PHost.SetCalendarMonthView(False)
            ReminderActions.OpenMeeting(0, ReminderType.Leave, TaskMode, TaskKey, False, _iCalendar.GetSelReminderDate, Nothing, False, 0, 0, "", 0, "", False, Nothing, 1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
