' Runs the week calendar shown in a web browser control and its context menu, keyboard shortcuts
' and delete flow. A right-click walks up the HTML from the clicked node to the first element that
' has an eid attribute. The attributes on that element decide which menu items appear, and the
' element is stored in _activeElement, which later readers such as GetEventDetails use. The menu
' handlers read the selection back through _iCalendar to open, discuss or delete the event. Calls
' that can arrive from other threads, such as adding events, deleting meetings and sync status
' changes, are passed to the UI thread with BeginInvoke. Each member catches its exceptions and
' logs them with Func.LogData.
Imports System.Runtime.InteropServices
Imports DDay.iCal
Imports BELREDOR.OMDB
Imports mshtml
Imports Newtonsoft.Json
Imports BELREDOR.Plugin
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet
Imports BELREDOR.User
Imports BELREDOR.File
Imports BELREDOR.Leave.Admin
Imports BELREDOR.Packet.protocol.server
Imports BELREDOR.Common
Imports BELREDOR.Common.Modcommon
Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List

#Region "Event"

#Region "Context Menu and Action"
    ''' <summary>
    ''' Handles only right clicks (button 2). The clicked element may be a child of an event
    ''' element, so the loop checks the element and then up to seven parents for an eid attribute,
    ''' and the check after the loop covers one more parent. If no element in that chain has an eid,
    ''' the clicked element is kept and every attribute parses to 0, so the event items stay as
    ''' ResetContextMenus left them.
    ''' </summary>
    Private Sub WebBrowser_mousedown(ByVal pEvtObj As IHTMLEventObj)
        Try
            Dim bEventItemSelected As Boolean = False
            ' Cleared before the button check so that any click, including a left click, drops the
            ' previous selection.
            _activeElement = Nothing
            If pEvtObj.button <> 2 Then Return
            Dim oElement As IHTMLElement = pEvtObj.srcElement
            ' Text inside a pre block reports the pre as its source, so the search starts one
            ' level up.
            If oElement.tagName.ToLower = "pre" Then oElement = oElement.parentElement
            ResetContextMenus()
            Dim eventKey As Long
            Dim eventType, weekID As Short
            Dim oParentElement As IHTMLElement = oElement
            For i As Short = 0 To 7
                If oParentElement Is Nothing Then Exit For
                If Not String.IsNullOrEmpty(GetElementAttribute(oParentElement, "eid")) Then Exit For
                oParentElement = oParentElement.parentElement
            Next
            If Not (oParentElement Is Nothing) Then
                If Not String.IsNullOrEmpty(GetElementAttribute(oParentElement, "eid")) Then
                    oElement = oParentElement
                End If
            End If
            ' TryParse leaves 0 when an attribute is missing or not numeric, and eventKey > 0
            ' below is what marks a real event.
            Long.TryParse(GetElementAttribute(oElement, "eid"), eventKey)
            Short.TryParse(GetElementAttribute(oElement, "etype"), eventType)
            Long.TryParse(GetElementAttribute(oElement, "wid"), weekID)
            Dim remoteServerID As Long = 0
            Long.TryParse(GetElementAttribute(oElement, "rsid"), remoteServerID)
            If eventKey > 0 Then
                ' Any mtype value at all, even a nonempty one that isn't recognised, hides Open.
                If String.IsNullOrEmpty(GetElementAttribute(oElement, "mtype")) Then
                    mnuOpenEvent.Visible = True
                End If
                mnuDuplicateEvent.Visible = True
                mnuDeleteEvent.Visible = True
                ' Delete starts visible for every event. Meetings keep it only when permission is
                ' "1". Leave keeps it when selfapproval is "1", and otherwise needs permission
                ' "1". Any other type keeps it.
                Select Case eventType
                    Case BELREDOR.OMDB.DTO.ContentType.meeting
                        mnuDeleteEvent.Visible = GetElementAttribute(oElement, "permission").Equals("1")
                    Case BELREDOR.OMDB.DTO.ContentType.leave
                        If Not GetElementAttribute(oElement, "selfapproval").Equals("1") Then
                            mnuDeleteEvent.Visible = GetElementAttribute(oElement, "permission").Equals("1")
                        End If
                End Select
                ShowDiscussMenu(eventType)
                bEventItemSelected = True
            End If
            ' Runs even when eventKey is 0, so clicking empty space resets the active element and
            ' the delete image to match what was clicked.
            SetActiveElement(weekID, eventKey, eventType, remoteServerID)
            ShowEditEventSepMenu(bEventItemSelected)
            mnuReminder.Show(webWeekCalendar,
                             New System.Drawing.Point(pEvtObj.clientX, pEvtObj.clientY))
            ' Asks the page script to highlight the same div that SetActiveElement looked up,
            ' using the same div id.
            webWeekCalendar.Document.InvokeScript("selectevent", New String() {GetEventDivID(weekID, eventKey,
                                                                                             eventType, remoteServerID)})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    Private Sub SetActiveElement(weekID As Short, eventID As Long, eventType As Short, Optional remoteServerID As Long = 0)
        Try
            SetActiveElement(GetEventDivID(weekID, eventID, eventType, remoteServerID))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clearing first means a failed lookup leaves no active element, and the delete-reminder image
    ''' is shown only when the div was found.
    ''' </summary>
    Public Sub SetActiveElement(dvID As String)
        Try
            _activeElement = Nothing
            _activeElement = webWeekCalendar.Document.GetElementById(dvID)
            ToggleDeleteReminderImage(_activeElement IsNot Nothing)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the selection from the active div's attributes, so it describes the last
    ''' right-clicked event and not the grid selection. The title comes from a separate element
    ''' whose id is "et" followed by the active id; for example, an active id of "abc" reads
    ''' "etabc". Returns Nothing when nothing is active, and callers treat that as no selection.
    ''' </summary>
    Private Function GetEventDetails() As EventArg
        Try
            If _activeElement Is Nothing Then Return Nothing
            Dim oEveArg As New EventArg
            oEveArg.EventDate = _activeElement.GetAttribute("edate")
            Long.TryParse(_activeElement.GetAttribute("eid").ToString, oEveArg.EventID)
            Short.TryParse(_activeElement.GetAttribute("etype").ToString, oEveArg.EventType)
            Short.TryParse(_activeElement.GetAttribute("wid").ToString, oEveArg.WeekID)
            Long.TryParse(_activeElement.GetAttribute("rsid").ToString, oEveArg.RemoteServerID)
            Dim etxtelement As HtmlElement = webWeekCalendar.Document.GetElementById(String.Format("et{0}", _activeElement.Id))
            If Not (etxtelement Is Nothing) Then
                oEveArg.EventTitle = etxtelement.InnerText
            End If

            Return oEveArg
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns 0 when nothing is selected. It also returns 0 after a logged exception, because the
    ''' function's default value is used then.
    ''' </summary>
    Public Function GetMeetingID() As Long
        Try
            Dim oEveArg As EventArg = GetEventDetails()
            Dim lEventID As Long = 0
            If Not (oEveArg Is Nothing) Then
                lEventID = oEveArg.EventID
            End If
            Return lEventID
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Uses -1 for no selection, but after a logged exception the default return value 0 is used
    ''' instead.
    ''' </summary>
    Public Function GetWeeklyEventType() As Short
        Try
            Dim oEveArg As EventArg = GetEventDetails()
            Dim eventType As Short = -1
            If Not (oEveArg Is Nothing) Then
                eventType = oEveArg.EventType
            End If
            Return eventType
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    Public Function GetRemoteServerID() As Long
        Try
            Dim oEveArg As EventArg = GetEventDetails()
            Dim remoteServerID As Long = 0
            If Not (oEveArg Is Nothing) Then
                remoteServerID = oEveArg.RemoteServerID
            End If
            Return remoteServerID
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Function GetMeetingText() As String
        Try
            Dim oEveArg As EventArg = GetEventDetails()
            Dim eventTitle As String = String.Empty
            If Not (oEveArg Is Nothing) Then
                eventTitle = oEveArg.EventTitle
            End If
            Return eventTitle
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' With no active element, GetEventDetails returns Nothing, and reading its fields throws. That
    ''' exception is logged and nothing opens.
    ''' </summary>
    Public Function DisplayEvent(Optional isNew As Boolean = False)
        Try
            Dim oEveArg As EventArg = GetEventDetails()
            DisplayReminder(oEveArg.EventDate, oEveArg.EventID, oEveArg.EventType, isNew, False,
                             oEveArg.RemoteServerID, "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' True only when there is an active element whose eid parsed to a positive number.
    ''' </summary>
    Public Function IsEventSelected() As Boolean
        Try
            Dim oEveArg As EventArg = GetEventDetails()
            Return oEveArg IsNot Nothing AndAlso oEveArg.EventID > 0
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    Private Sub SelectRow(eventKey As Long, remoteServerID As Long, ByVal arg1 As String)
        Try
            _iCalendar.SelectRow(eventKey, arg1, remoteServerID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub UnselectRow(eventKey As Long, remoteServerID As Long, ByVal arg1 As String)
        Try
            _iCalendar.UnselectRow(eventKey, arg1, remoteServerID)
            ToggleDeleteReminderImage(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The script gets the weekday as DayOfWeek minus 1, so Monday becomes 0 and Wednesday becomes
    ''' 2.
    ''' </summary>
    Public Sub DismissWeeklyEvent(eventID As Long, eventType As String, Optional remoteServerID As Long = 0)
        Try
            webWeekCalendar.Document.InvokeScript("updateeventdismissed",
                                                      New String() {GetEventDivID(eventID, eventType, remoteServerID),
                                                                    Now.DayOfWeek - 1})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Switches the host out of month view, then opens an empty meeting (ID 0) on the date
    ''' currently selected in the calendar.
    ''' </summary>
    Private Sub mnuNewMeeting_Click(sender As Object, e As EventArgs) Handles mnuNewEvent.Click
        Try
            ModRemind.PHost.SetCalendarMonthView(False)
            ReminderActions.OpenMeeting(0, BELREDOR.OMDB.DTO.ContentType.meeting, TaskMode, TaskKey, False,
                                        _iCalendar.GetSelReminderDate(), Nothing, False, 0, 0, "", 0, "", False, Nothing, 0)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the selected event in edit mode with its type and remote server, and leaves the date
    ''' empty so the stored event's own date is used.
    ''' </summary>
    Private Sub mnuEditMeeting_Click(sender As Object, e As EventArgs) Handles mnuOpenEvent.Click
        Try
            ModRemind.PHost.SetCalendarMonthView(False)
            ReminderActions.OpenMeeting(_iCalendar.GetEventID(), _iCalendar.GetEventType(), TaskMode, TaskKey, True,
                                        "", Nothing, False, 0, 0, "", _iCalendar.GetRemoteServerID(), "", False, Nothing, 0)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Maps the content type to the source code the chat expects. Reminders, leave and any other
    ''' type all pass an empty string.
    ''' </summary>
    Private Sub mnuDiscussEvent_Click(sender As Object, e As EventArgs) Handles mnuDiscussEvent.Click
        Try
            Dim eventType As String = String.Empty
            Select Case _iCalendar.GetEventType()
                Case BELREDOR.OMDB.DTO.ContentType.meeting
                    eventType = "mt"
                Case BELREDOR.OMDB.DTO.ContentType.task
                    eventType = "ot"
                Case BELREDOR.OMDB.DTO.ContentType.reminder
                    eventType = ""
            End Select
            ReminderActions.OpenGroupChat(_iCalendar.GetEventID(), eventType, Nothing,
                                          _iCalendar.GetRemoteServerID())
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub munDeleteMeeting_Click(sender As Object, e As EventArgs) Handles mnuDeleteEvent.Click
        Try
            Dim eventID As Long = _iCalendar.GetEventID()
            Dim remoteServerID As Long = _iCalendar.GetRemoteServerID()
            ' Unknown types fall through to DeleteReminder.
            Select Case _iCalendar.GetEventType()
                Case BELREDOR.OMDB.DTO.ContentType.meeting
                    DeleteEventMeeting(eventID, "mt", remoteServerID)
                Case BELREDOR.OMDB.DTO.ContentType.task
                    DeleteEventMeeting(eventID, "ot", remoteServerID)
                Case BELREDOR.OMDB.DTO.ContentType.reminder
                    DeleteEventMeeting(eventID, String.Empty, remoteServerID)
                Case BELREDOR.OMDB.DTO.ContentType.leave
                    DeleteEventMeeting(eventID, "le", remoteServerID)
                Case Else
                    DeleteReminder()
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The source codes are "mt" for meetings, "ot" for tasks, "le" for leave and an empty string
    ''' for reminders. Returns without a message for a non-positive ID or a task that can't be
    ''' loaded. The permission check covers meetings, reminders and leave only. It refuses when the
    ''' event is linked to a project (ProjectID &gt; 0) whose admin-only chat check passes, or when
    ''' HavePermissionToDelete says no. The user confirms with Yes before anything is deleted.
    ''' </summary>
    Private Sub DeleteEventMeeting(meetingID As Long, source As String, Optional remoteServerID As Long = 0)
        Try
            If meetingID <= 0 Then Return
            Dim objTask As OTProjectTaskArgs = (New OTProjectTask()).GetProjectTask(OTDB, meetingID, source,
                                                                                    remoteServerID)
            If objTask Is Nothing Then Return
            If source = "mt" OrElse source = "" OrElse
               source = "le" Then
                Dim PrjUsrRole As String
                PrjUsrRole = (New OTProjectTaskUsers).GetProjectTaskUserRole(OTDB, meetingID, BELREDOR.User.UserServices.GetCurrentUserID(), remoteServerID)
                If (objTask.ProjectID > 0 AndAlso ReminderActions.ValidateAdminOnlyChat(objTask.ProjectName)) OrElse
                    Not ReminderActions.HavePermissionToDelete(objTask.AssigneeID, objTask.CreatedBy, objTask.Source,
                                                           objTask.PercentageComplete, PrjUsrRole) Then
                    MessageBox.Show(ModRemind.ChangeLanguageForText("Sorry! You don't have permission to delete"), BELREDOR.Common.Modcommon.PRODUCT_NAME,
                                    MessageBoxButtons.OK)
                    Return
                End If

            End If
            If (MessageBox.Show(ModRemind.ChangeLanguageForText("Are you sure to delete this event?"), BELREDOR.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.YesNo) <>
               DialogResult.Yes) Then Return
            ' The task's project ID is sent as the group ID on both delete routes.
            Dim iGroupID As Long = objTask.ProjectID
            ' Tasks are deleted by sending a message to the Task plugin, with the task ID as the
            ' message Id and the group chat key as the body. All other sources are deleted
            ' directly through I_SYNC_TASK.
            If source = "ot" Then
                Dim oMessage As New client.Message()
                oMessage.Id = meetingID
                oMessage.SetAttribute("deletetask", "1")
                oMessage.SetAttribute("source", source)
                oMessage.SetAttribute("projectid", iGroupID)
                ' rsid is attached only for remote events, so a local task's message has no rsid
                ' attribute.
                If remoteServerID > 0 Then
                    oMessage.SetAttribute("rsid", remoteServerID)
                End If
                oMessage.Body = objTask.GroupChatKey
                ModRemind.PHost.SendMessageToMyPlugin("Task", oMessage)
            Else
                I_SYNC_TASK.DeleteTask(OTDB, BELREDOR.User.UserServices.GetCurrentUserID(), meetingID, source, iGroupID, objTask.GroupChatKey, remoteServerID)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Converts the project tasks into calendar reminders for the given remote server. Nothing is
    ''' added when the input is empty or when no item survives the conversion.
    ''' </summary>
    Private Sub AddMeetings(oMeetings As List(Of OTProjectTaskArgs), noNeedSorting As Boolean, remoteServerID As Long)
        Try
            If oMeetings Is Nothing OrElse oMeetings.Count = 0 Then Return
            Dim oReminders As List(Of BELREDOR.OMDB.DTO.Reminder) = Nothing
            Dim iUserID As Long = UserServices.GetCurrentUserID()
            Dim sLoginID As String = BELREDOR.User.UserServices.GetCurrentUserDisplayName()
            oReminders = ReminderActions.ConvertToReminder(oMeetings, remoteServerID)
            If oReminders.Count = 0 Then Return
            _iCalendar.AddMeetings(oReminders, remoteServerID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the UI thread through BeginInvoke. The empty-list check runs inside the queued call.
    ''' </summary>
    Public Sub AddMonthlyEvents(eveList As List(Of BELREDOR.OMDB.DTO.Reminder))
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                              If eveList Is Nothing OrElse eveList.Count = 0 Then Return
                                              _iCalendar.AddMonthlyEvents(eveList)
                                          End Sub))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing until the form's handle exists, so events that arrive before then are dropped.
    ''' On the UI thread it rebuilds the context menus, adds the events and then highlights the
    ''' event that is open in the active window.
    ''' </summary>
    Public Sub AddEvents(eveList As List(Of BELREDOR.OMDB.DTO.Reminder), Optional remoteServerID As Long = 0)
        Try
            If IsHandleCreated Then
                BeginInvoke(New MethodInvoker(Sub()
                                                  If eveList Is Nothing OrElse eveList.Count = 0 Then Return
                                                  ResetContextMenus()
                                                  _iCalendar.AddEvents(eveList, False, remoteServerID)
                                                  SelectActiveRow(eveList)
                                              End Sub))
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try


    End Sub
    ''' <summary>
    ''' Turns a time into an HHmm key, for example 14:30 becomes "1430". Midnight ("0000") becomes
    ''' "9999", so events with no time sort after all timed ones.
    ''' </summary>
    Private Function GetSortOrder(dt As Date) As String
        Try
            Dim sOrder As String = dt.ToString("HHmm")
            If sOrder = "0000" Then sOrder = "9999"
            Return sOrder
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Highlights the event only when the active window key contains "Reminder_" or "Meeting_". A
    ''' meeting key selects a meeting row directly. A reminder key needs the ID to appear in the new
    ''' list, because the row type comes from that list's item; if the ID isn't there, nothing is
    ''' selected.
    ''' </summary>
    Private Sub SelectActiveRow(eveList As List(Of BELREDOR.OMDB.DTO.Reminder))
        Dim remoteServerID As Long
        Try
            Dim meetingID As Long
            Dim key As String = ModRemind.PHost.GetActiveWindowKey()
            If Not key.Contains("Reminder_") AndAlso Not key.Contains("Meeting_") Then Return
            ' remoteServerID starts at 0 and is passed to TrimTaskKey together with the key. A
            ' returned ID of 0 means no event could be read from the key.
            meetingID = BELREDOR.Plugin.TaskActions.TrimTaskKey(key, remoteServerID)
            If meetingID = 0 Then Return
            Dim sType As String
            If key.Contains("Meeting_") Then
                sType = BELREDOR.OMDB.DTO.ContentType.meeting
            Else
                Dim oReminder As BELREDOR.OMDB.DTO.Reminder = (From o In eveList
                       Where o.ID = meetingID).FirstOrDefault()
                If oReminder Is Nothing Then Return
                sType = oReminder.Type
            End If
            SelectRow(meetingID, remoteServerID, sType)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Runs on the UI thread. Only meeting, task and leave types are handled; any other type
    ''' returns without touching the calendar. The delete flow, with its permission and confirmation
    ''' dialogs, runs only when _iCalendar.DeleteEvent returns a row index of 0 or more, meaning the
    ''' event was found.
    ''' </summary>
    Public Sub DeleteMeeting(meetingID As Long, type As Short, Optional remoteServerID As Long = 0)
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                              Dim sType As String

                                              Select Case type
                                                  Case BELREDOR.OMDB.DTO.ContentType.meeting
                                                      sType = "mt"
                                                  Case BELREDOR.OMDB.DTO.ContentType.task
                                                      sType = "ot"
                                                  Case BELREDOR.OMDB.DTO.ContentType.leave
                                                      sType = "le"
                                                  Case Else
                                                      Return
                                              End Select
                                              Dim rowIndex As Integer = _iCalendar.DeleteEvent(meetingID, type, remoteServerID)
                                              If rowIndex >= 0 Then
                                                  DeleteEventMeeting(meetingID, sType, remoteServerID)
                                              End If
                                          End Sub))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only removes the event's div through page script. It shows no dialog, checks no permission
    ''' and sends nothing to the server.
    ''' </summary>
    Public Sub DirectDeleteMeeting(meetingID As Long, type As Short, Optional remoteServerID As Long = 0)
        Try
            webWeekCalendar.Document.InvokeScript("deleteevent",
                                                  New String() {GetEventDivID(meetingID, type, remoteServerID)})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region
#Region "Right Click menu"
    ''' <summary>
    ''' Reads column 2 of the grid's current row. With no current cell the access throws, the
    ''' exception is logged and Nothing is returned.
    ''' </summary>
    Public Function GetSelectedWeeklyEventText() As String
        Try
            Return dgvReminder(2, dgvReminder.CurrentCell.RowIndex).Value
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Skipped once the form is disposed. Otherwise the reload is queued on the UI thread.
    ''' </summary>
    Private Sub RefreshMeetings()
        Try
            If IsDisposed Then Return
            BeginInvoke(New MethodInvoker(Sub() RefreshReminder()))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clears completed events only in week view ("W"); other view types are left unchanged.
    ''' </summary>
    Private Sub RefreshView()
        Try
            If _calendarViewType = "W" Then
                _iCalendar.ClearEventCompleted()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Each deleted ID is treated as a task. DeleteMeeting queues its own BeginInvoke for each one,
    ''' so the deletions run after this loop finishes.
    ''' </summary>
    Private Sub OnDeletedTasks(meetingIDs As Long(), source As String, remoteServerID As Long)
        Try
            If IsHandleCreated Then
                BeginInvoke(New MethodInvoker(Sub()
                                                  If meetingIDs Is Nothing OrElse meetingIDs.Length = 0 Then
                                                      Return
                                                  End If

                                                  For Each meetingID As Long In meetingIDs
                                                      DeleteMeeting(meetingID, BELREDOR.OMDB.DTO.ContentType.task, remoteServerID)
                                                  Next
                                              End Sub))
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the event header and the last-border styling in the page, then reloads the project
    ''' menus for the current TaskKey.
    ''' </summary>
    Public Sub DeleteEventCompleted()
        Try
            webWeekCalendar.Document.InvokeScript("reseteventheader")
            webWeekCalendar.Document.InvokeScript("removelastborder")
            LoadProjectMenus(TaskKey)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Passes the sync status to the calendar on the UI thread, and only after the handle exists.
    ''' </summary>
    Private Sub OnUpdateSyncStatus(status As String)
        Try
            If IsHandleCreated Then
                BeginInvoke(New MethodInvoker(Sub()
                                                  _iCalendar.WeekCalendar_SyncStatusChanged(status)
                                              End Sub))
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Outside day view, the week range is first moved to the week that contains today; in day view
    ''' the current range is kept. The events are then reloaded.
    ''' </summary>
    Private Sub lblReminder1_Click(sender As Object, e As EventArgs) Handles lblReminder1.Click
        Try
            If Not (_iCalendar.IsDayView()) Then
                SetWeeklyStartEndDate(Now.Date)
            End If
            LoadCalendarEvents()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Compares against the localized text for "Calendar", so the title must match in the current
    ''' UI language.
    ''' </summary>
    Private Sub OnPluginTitleClicked(pluginName As String)
        Try
            If Not pluginName = ChangeLanguageForText("Calendar") Then Return
            lblReminder1_Click(Nothing, Nothing)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Ctrl without Alt runs host shortcuts, and setting IsInputKey to False stops the browser from
    ''' treating these keys as input. With Ctrl+Alt nothing happens, because the else branch acts
    ''' only when Ctrl is not held.
    ''' </summary>
    Private Sub webWeekCalendar_PreviewKeyDown(ByVal sender As Object,
                                               ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) _
        Handles webWeekCalendar.PreviewKeyDown
        Try
            If (e.Control And Not e.Alt) Then
                Select Case e.KeyCode
                    Case Keys.U
                        ModRemind.PHost.ShowUserList()
                        e.IsInputKey = False
                    Case Keys.I
                        ModRemind.PHost.ShowPluginInformation()
                        e.IsInputKey = False
                    Case Keys.S
                        ModRemind.PHost.ShowSettings()
                        e.IsInputKey = False
                    Case Keys.P
                        ModRemind.PHost.ChangeReportListTab()
                        e.IsInputKey = False
                    Case Keys.M
                        ModRemind.PHost.ChangeMailListTab()
                        e.IsInputKey = False
                    Case Keys.D
                        ModRemind.PHost.ChangeDeskListTab()
                        e.IsInputKey = False
                    Case Keys.E
                        ModRemind.PHost.ChangeDriveListTab()
                        e.IsInputKey = False
                    Case Keys.W
                        ModRemind.PHost.ChangeWallListTab()
                        e.IsInputKey = False
                    Case Keys.T
                        ModRemind.PHost.ChangeTaskListTab()
                        e.IsInputKey = False
                    ' Ctrl+R only records the key and the time. Those are read by the Ctrl+N case
                    ' below to form the two-key new-meeting shortcut.
                    Case Keys.R
                        _parentPluginKey = Keys.R
                        _parentPluginKeyTime = Now
                    Case Keys.N
                        Dim Duration As TimeSpan = Now - _parentPluginKeyTime
                        ' Ctrl+N starts a new meeting only when the last Ctrl+R came just before
                        ' it: the whole gap is under 600 ms, e.g. a 0.4 s gap qualifies and a
                        ' 0.7 s gap does not. Otherwise Ctrl+N switches to the notes tab.
                        If Duration.TotalMilliseconds < 600 AndAlso _parentPluginKey = Keys.R Then
                            NewMeeting()
                        Else
                            ModRemind.PHost.ChangeNotesListTab()
                            e.IsInputKey = False
                        End If
                End Select
            Else
                ' A plain letter key opens the search box already holding that letter. Keys.A to
                ' Keys.Z have the codes 65 to 90, so ChrW gives "A" to "Z".
                If Not e.Control Then
                    Select Case e.KeyCode
                        Case Keys.A To Keys.Z
                            _host.ShowSearchBox(ChrW(CInt(e.KeyCode)))
                    End Select
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblView_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lblView.MouseDown
        Try
            ' The menu opens at an offset from the label's top-left corner: 108 pixels to the left
            ' and 21 pixels down.
            mnuCalendarView.Show(lblView, New Point(-108, 21))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Swaps the icon on hover, and MouseLeave puts the normal icon back.
    ''' </summary>
    Private Sub lblView_MouseHover(sender As Object, e As System.EventArgs) Handles lblView.MouseHover
        lblView.Image = My.Resources.dot_v_b
    End Sub

    Private Sub lblView_MouseLeave(sender As Object, e As EventArgs) Handles lblView.MouseLeave
        lblView.Image = My.Resources.dot_vertical
    End Sub
#End Region
    ''' <summary>
    ''' Sets the mode and key together. IsAllTab and the meeting handlers read this pair.
    ''' </summary>
    Private Sub SetProjectModeAndKey(pMode As String, pKey As String)
        Try
            TaskMode = pMode : TaskKey = pKey
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Treats mode "D" with key "A" as the all-items tab. After a logged exception it returns
    ''' False.
    ''' </summary>
    Private Function IsAllTab() As Boolean
        Try
            Return TaskMode = "D" AndAlso TaskKey = "A"
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
End Class
