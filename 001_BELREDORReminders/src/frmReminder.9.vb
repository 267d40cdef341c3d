' Drives the reminder calendar's week page, which is hosted in a web browser control, together
' with its right-click menu and the add, delete and select updates that arrive from elsewhere. A
' right-click finds the nearest element carrying an "eid" attribute, stores it in _activeElement
' through SetActiveElement, and sets which menu items appear. GetEventDetails and its wrappers
' read the event's ID, type, week, remote server and title back from that stored element's
' attributes. The menu handlers then act through _iCalendar and ReminderActions. Callbacks that
' may come from other threads post their work to the UI thread with BeginInvoke before touching
' the page or the grid.
Imports BELREDOR.Leave.Admin
Imports System.Globalization
Imports BELREDOR.Packet.protocol.server
Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.User
Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List

    ''' <summary>
    ''' Sets each reminder's SortOrder from whether the current user created it, and fills SortTime
    ''' for multi-day events on their last day. For example, an event from Monday 22:00 to Tuesday
    ''' 09:30, drawn with eventDate on Tuesday, gets SortTime Tuesday 09:30; drawn on Monday, its
    ''' SortTime is left as it is. An event starting and ending at exactly 00:00 is moved to the
    ''' matching "SecondLine" order. Any exception stops the loop part-way and is only logged.
    ''' </summary>
    Private Sub AssignEventSortOrder(ByVal eventDate As Date, ByVal cEventList As List(Of BELREDOR.OMDB.DTO.Reminder))
        Try
            Dim dateFormat As String = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.ShortDatePattern
            Dim timeFormat As String = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.ShortTimePattern
            Dim isCreatedByOtherUser As Boolean

            Dim currentUserID As Long = BELREDOR.User.UserServices.GetCurrentUserID

            For Each orm As BELREDOR.OMDB.DTO.Reminder In cEventList
                ' Every reminder first gets the plain all-day order for its creator, and the
                ' midnight check further down may replace it.
                isCreatedByOtherUser = (orm.CreatedBy <> currentUserID)

                If isCreatedByOtherUser Then
                    orm.SortOrder = SortOrder.CreatedByOtherUserAllDayEvent
                Else
                    orm.SortOrder = SortOrder.CreatedByOwnerAllDayEvent
                End If

                ' Only events whose start and end fall on different calendar days get a SortTime,
                ' and only when eventDate is their end day rather than their start day.
                If DateDiff(DateInterval.Day, orm.StartTime.Date, orm.EndTime.Date) <> 0 Then
                    If DateDiff(DateInterval.Day, eventDate.Date, orm.StartTime.Date) <> 0 Then
                        If DateDiff(DateInterval.Day, eventDate.Date, orm.EndTime.Date) = 0 Then
                            orm.SortTime = New Date(eventDate.Year, eventDate.Month, eventDate.Day, orm.EndTime.Hour, _
                                orm.EndTime.Minute, 0)
                        End If
                    End If
                End If

                ' Both start and end must be exactly 00:00 for the "SecondLine" order; the dates
                ' are not compared here.
                If orm.StartTime.Hour = 0 Then
                    If orm.StartTime.Minute = 0 Then
                        If orm.EndTime.Hour = 0 Then
                            If orm.EndTime.Minute = 0 Then
                                If isCreatedByOtherUser Then
                                    orm.SortOrder = SortOrder.CreatedByOtherUserAllDayEventSecondLine
                                Else
                                    orm.SortOrder = SortOrder.CreatedByOwnerAllDayEventSecondLine
                                End If
                            End If
                        End If
                    End If
                End If

            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handles mouse-down in the week page, but acts only on the right button (button 2). It looks
    ''' for the event element under the pointer, sets which context-menu items are visible, stores
    ''' the element as active, shows the menu at the click point and asks the page script to
    ''' highlight the event. The menu is shown even when no event was found, and then only the items
    ''' left by ResetContextMenus appear.
    ''' </summary>
    Private Sub WebBrowser_mousedown(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            Dim canShowEditMenu As Boolean = False
            ' The previous selection is cleared first, so a left click also leaves no element
            ' active.
            _activeElement = Nothing

            'see if we have a right click.
            If pEvtObj.button <> 2 Then Exit Sub
            Dim tElement As mshtml.IHTMLElement = pEvtObj.srcElement

            ' A click on a "pre" element is treated as a click on its parent.
            If tElement.tagName.ToLower = "pre" Then
                tElement = tElement.parentElement
            End If

            ResetContextMenus()

            Dim tTag As mshtml.IHTMLElement = tElement
            Dim tCount As Short = 0
            'search upwards for an element we have attributes on. If it is a member of another tag up a for example
            'that does not have attributes, we only want attributes from the lowest tag.
            Dim eventID As Long
            Dim eventType As Short
            Dim weekID As Short
            Dim eventRemoteServerID As Long
            ' Checks the clicked element and its ancestors up to the eighth, stopping at the first
            ' one with an "eid" attribute, so the innermost tagged element wins.
            Do Until tTag Is Nothing Or tCount = 8
                'the below if statement pulls back attributes that only our calenders spit out.
                If Not String.IsNullOrEmpty(GetElementAttribute(tTag, "eid")) Then Exit Do
                tTag = tTag.parentElement : tCount += 1
            Loop

            ' When no tagged element is found, tElement keeps the element that was clicked, its
            ' "eid" fails to parse, and eventID stays 0.
            If Not tTag Is Nothing Then
                If Not String.IsNullOrEmpty(GetElementAttribute(tTag, "eid")) Then tElement = tTag
            End If

            ' TryParse leaves 0 in any field whose attribute is missing or not numeric.
            Long.TryParse(GetElementAttribute(tElement, "eid"), eventID)
            Short.TryParse(GetElementAttribute(tElement, "etype"), eventType)
            Long.TryParse(GetElementAttribute(tElement, "wid"), weekID)
            Long.TryParse(GetElementAttribute(tElement, "rsid"), eventRemoteServerID)

            'show delete if has eventID
            If eventID > 0 Then
                'show open event if has not event type
                If String.IsNullOrEmpty(GetElementAttribute(tElement, "mtype")) Then
                    mnuOpenEvent.Visible = True
                End If
                mnuDuplicateEvent.Visible = True
                mnuDeleteEvent.Visible = True
                ' Meetings, and leave applications that are not self-approved, show Delete only
                ' when the page marked the element with permission "1". Every other event type
                ' keeps Delete visible.
                Select Case eventType
                    Case TaskTypes.EventMeetings
                        Dim bIsAdmin As Boolean = GetElementAttribute(tElement, "permission").Equals("1")
                        mnuDeleteEvent.Visible = bIsAdmin
                    Case TaskTypes.EventLeavesApplication
                        'self approval also is shown delete menu item
                        If Not GetElementAttribute(tElement, "selfapproval").Equals("1") Then
                            Dim bIsAdmin As Boolean = GetElementAttribute(tElement, "permission").Equals("1")
                            mnuDeleteEvent.Visible = bIsAdmin
                        End If
                End Select

                ShowDiscussMenu(eventType)

                canShowEditMenu = True
            End If

            ' Stores the element by rebuilding its div ID from the parsed values. The later menu
            ' handlers depend on this element, because they read the selection back through
            ' _iCalendar.
            SetActiveElement(weekID, eventID, eventType, eventRemoteServerID)
            ShowEditEventSepMenu(canShowEditMenu)
            mnuReminder.Show(webWeekCalendar, New Point(pEvtObj.clientX, pEvtObj.clientY))
            webWeekCalendar.Document.InvokeScript("selectevent", New String() {GetEventDivID(weekID, eventID, eventType, eventRemoteServerID)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the event's div ID from week, event, type and remote server, then selects that
    ''' element.
    ''' </summary>
    Private Sub SetActiveElement(ByVal weekID As Short, ByVal eventID As Long, ByVal eventType As Short, Optional remoteServerID As Long = 0)
        Try
            SetActiveElement(GetEventDivID(weekID, eventID, eventType, remoteServerID))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Looks up the element by ID in the week page and keeps it as the active element. The
    ''' delete-reminder image is shown only when the element exists. An unknown ID leaves no element
    ''' active.
    ''' </summary>
    Public Sub SetActiveElement(ByVal dvID As String)
        Try
            _activeElement = Nothing

            _activeElement = webWeekCalendar.Document.GetElementById(dvID)
            ToggleDeleteReminderImage(Not _activeElement Is Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the active element's attributes into a new EventArg: "edate", "eid", "etype", "wid"
    ''' and "rsid". The title is taken from the element whose ID is "et" followed by the active
    ''' element's ID. It returns Nothing when no element is active, and also after a logged
    ''' exception.
    ''' </summary>
    Private Function GetEventDetails() As EventArg
        Try
            If _activeElement Is Nothing Then Return Nothing

            Dim evArg As New EventArg()

            evArg.EventDate = _activeElement.GetAttribute("edate")

            Long.TryParse(_activeElement.GetAttribute("eid").ToString(), evArg.EventID)
            Short.TryParse(_activeElement.GetAttribute("etype").ToString(), evArg.EventType)
            Short.TryParse(_activeElement.GetAttribute("wid").ToString(), evArg.WeekID)
            Long.TryParse(_activeElement.GetAttribute("rsid").ToString(), evArg.RemoteServerID)

            Dim eventTitleTag As HtmlElement = webWeekCalendar.Document.GetElementById(String.Format("et{0}", _activeElement.Id))
            If Not eventTitleTag Is Nothing Then
                evArg.EventTitle = eventTitleTag.InnerText
            End If

            Return evArg
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns the selected event's ID, or 0 when nothing is selected.
    ''' </summary>
    Public Function GetMeetingID() As Long
        Try
            Dim ev As EventArg = GetEventDetails()
            Dim eventID As Long = 0
            If Not ev Is Nothing Then eventID = ev.EventID
            Return eventID
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the selected event's type, or -1 when nothing is selected, so callers can tell "no
    ''' selection" apart from type 0.
    ''' </summary>
    Public Function GetWeeklyEventType() As Short
        Try
            Dim ev As EventArg = GetEventDetails()
            Dim eventID As Short = -1
            If Not ev Is Nothing Then eventID = ev.EventType
            Return eventID
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the selected event's remote server ID, or 0 when nothing is selected.
    ''' </summary>
    Public Function GetRemoteServerID() As Long
        Try
            Dim ev As EventArg = GetEventDetails()
            Dim remoteServerID As Long = 0
            If Not ev Is Nothing Then remoteServerID = ev.RemoteServerID
            Return remoteServerID
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the selected event's title text, or an empty string when nothing is selected or no
    ''' title element was found.
    ''' </summary>
    Public Function GetMeetingText() As String
        Try
            Dim ev As EventArg = GetEventDetails()
            Dim reminderText As String = String.Empty
            If ev IsNot Nothing Then
                reminderText = ev.EventTitle
            End If
            Return reminderText
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Opens the reminder for the active element with its date, ID, type and remote server. When no
    ''' element is active, the failed access is logged and nothing opens.
    ''' </summary>
    Public Function DisplayEvent(Optional ByVal isNew As Boolean = False)
        Try
            Dim evArg As EventArg = GetEventDetails()
            DisplayReminder(evArg.EventDate, evArg.EventID, evArg.EventType, isNew, False, evArg.RemoteServerID, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' True only when an element is active and its "eid" parsed to a positive number.
    ''' </summary>
    Public Function IsEventSelected() As Boolean
        Try
            Dim ev As EventArg = GetEventDetails()
            Return Not (ev Is Nothing) AndAlso ev.EventID > 0
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Passes the selection to _iCalendar. The remote server ID moves to the last argument there.
    ''' </summary>
    Private Sub SelectRow(ByVal eventKey As Long, ByVal remoteServerID As Long, ByVal arg1 As String)
        Try
            _iCalendar.SelectRow(eventKey, arg1, remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the row in _iCalendar and always hides the delete-reminder image, whether or not the
    ''' row was selected.
    ''' </summary>
    Private Sub UnselectRow(ByVal eventKey As Long, ByVal remoteServerID As Long, ByVal arg1 As String)
        Try
            _iCalendar.UnselectRow(eventKey, arg1, remoteServerID)
            ToggleDeleteReminderImage(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Tells the page script that the event is dismissed, passing its div ID and today's weekday
    ''' shifted down by one (Monday gives 0, Sunday gives -1). eventType must be numeric text,
    ''' because CShort converts it; other text throws and is logged.
    ''' </summary>
    Public Sub DismissWeeklyEvent(ByVal eventID As Long, ByVal eventType As String, Optional remoteServerID As Long = 0)
        Try
            webWeekCalendar.Document.InvokeScript("updateeventdismissed", New String() {GetEventDivID(eventID, CShort(eventType), remoteServerID), Now.DayOfWeek - 1})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Leaves month view, then opens a new meeting (ID 0) on the date selected in the calendar.
    ''' </summary>
    Private Sub mnuNewMeeting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewEvent.Click
        Try
            PHost.SetCalendarMonthView(False)
            ReminderActions.OpenMeeting(0, ReminderType.Meeting, TaskMode, TaskKey, False, _iCalendar.GetSelReminderDate, Nothing, False, 0, 0, "", 0, "", False, Nothing, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves month view, then opens the selected event by its ID, type and remote server, with the
    ''' flag set to True where the new-meeting handler passes False.
    ''' </summary>
    Private Sub mnuEditMeeting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenEvent.Click
        Try
            PHost.SetCalendarMonthView(False)
            ReminderActions.OpenMeeting(_iCalendar.GetEventID, _iCalendar.GetEventType, TaskMode, TaskKey, True, "", Nothing, False, 0, 0, "", _iCalendar.GetRemoteServerID, "", False, Nothing, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuDiscussEvent_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDiscussEvent.Click
        Try
            Dim source As String = String.Empty
            ' Maps the event type to the chat source code: meetings "mt", OKR "ot". Leaves and any
            ' other type keep an empty source.
            Select Case _iCalendar.GetEventType()
                Case TaskTypes.EventMeetings
                    source = "mt"
                Case TaskTypes.EventOKR
                    source = "ot"
                Case TaskTypes.EventLeaves
                    source = ""
            End Select
            ReminderActions.OpenGroupChat(_iCalendar.GetEventID(), source, Nothing, _iCalendar.GetRemoteServerID())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the selected event type to the source code that DeleteEventMeeting expects. Any type
    ''' not listed goes through DeleteReminder instead.
    ''' </summary>
    Private Sub munDeleteMeeting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteEvent.Click
        Try
            Dim meetingID As Long = _iCalendar.GetEventID()
            Dim remoteServerID As Long = _iCalendar.GetRemoteServerID()

            ' Types not listed are handled
            ' as plain reminders.
            Select Case _iCalendar.GetEventType
                Case TaskTypes.EventMeetings
                    DeleteEventMeeting(meetingID, "mt", remoteServerID)
                Case TaskTypes.EventOKR
                    DeleteEventMeeting(meetingID, "ot", remoteServerID)
                Case TaskTypes.EventLeaves
                    DeleteEventMeeting(meetingID, String.Empty, remoteServerID)
                Case TaskTypes.EventLeavesApplication
                    DeleteEventMeeting(meetingID, "le", remoteServerID)
                Case Else
                    DeleteReminder()
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a task-backed event after a permission check and a Yes/No confirmation. IDs of 0 or
    ''' below, and tasks that GetProjectTask does not find, end it silently.
    ''' </summary>
    Private Sub DeleteEventMeeting(ByVal meetingID As Long, ByVal source As String, Optional ByVal remoteServerID As Long = 0)
        Try
            If meetingID <= 0 Then Exit Sub
            Dim taskDetails As OTProjectTaskArgs = (New OTProjectTask()).GetProjectTask(OTDB, meetingID, source, remoteServerID)

            If (taskDetails Is Nothing) Then
                Exit Sub
            End If
            Dim projectID As Long
            ' Only the "mt", "le" and empty sources are checked for permission. OKR ("ot") events
            ' go straight to the confirmation.
            Select Case source
                Case "mt", "le", ""
                    Dim userRole As String = New OTProjectTaskUsers().GetProjectTaskUserRole(OTDB, meetingID, BELREDOR.User.UserServices.GetCurrentUserID(), remoteServerID)
                    ' Refuses the delete when the task belongs to a project whose name
                    ' ValidateAdminOnlyChat accepts, or when HavePermissionToDelete rejects the
                    ' user from the assignee, creator, source, progress and the user's role on the
                    ' task.
                    If (taskDetails.ProjectID > 0 AndAlso ReminderActions.ValidateAdminOnlyChat(taskDetails.ProjectName)) OrElse Not ReminderActions.HavePermissionToDelete(taskDetails.AssigneeID, taskDetails.CreatedBy, taskDetails.Source, taskDetails.PercentageComplete, userRole) Then
                        MessageBox.Show(ChangeLanguageForText("Sorry! You don't have permission to delete"), PRODUCT_NAME, MessageBoxButtons.OK)
                        Exit Sub
                    End If
            End Select

            If MessageBox.Show(ChangeLanguageForText("Are you sure to delete this event?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                projectID = taskDetails.ProjectID
                'for okr we need to send message to plugin.
                If source = "ot" Then
                    Dim messagePacket As New BELREDOR.Packet.protocol.client.Message()
                    messagePacket.Id = meetingID
                    messagePacket.SetAttribute("deletetask", "1")
                    messagePacket.SetAttribute("source", source)
                    messagePacket.SetAttribute("projectid", projectID)
                    If remoteServerID > 0 Then
                        messagePacket.SetAttribute("rsid", remoteServerID)
                    End If
                    messagePacket.Body = taskDetails.GroupChatKey
                    PHost.SendMessageToMyPlugin("Task", messagePacket)
                Else
                    ' Every other source is deleted directly, with the current user, project and
                    ' group chat key passed along.
                    I_SYNC_TASK.DeleteTask(OTDB, BELREDOR.User.UserServices.GetCurrentUserID(), meetingID, source, projectID, taskDetails.GroupChatKey, remoteServerID)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Converts the task list to reminders for the given remote server and adds them to the
    ''' calendar. A null or empty list, or an empty converted result, adds nothing.
    ''' </summary>
    Private Sub AddMeetings(ByVal oMeetings As List(Of OTProjectTaskArgs), ByVal noNeedSorting As Boolean, ByVal remoteServerID As Long)
        Try
            If oMeetings Is Nothing OrElse oMeetings.Count = 0 Then Exit Sub
            Dim meetingList As List(Of BELREDOR.OMDB.DTO.Reminder) = Nothing
            Dim currentUserID As Long = BELREDOR.User.UserServices.GetCurrentUserID
            Dim currentUserDisplayName As String = BELREDOR.User.UserServices.GetCurrentUserDisplayName
            meetingList = ReminderActions.ConvertToReminder(oMeetings, remoteServerID)

            If meetingList.Count = 0 Then Exit Sub
            _iCalendar.AddMeetings(meetingList, remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Posts the add to the UI thread, because the list may arrive from another thread. An
    ''' exception inside the posted work is logged there, not thrown to the caller.
    ''' </summary>
    Public Sub AddMonthlyEvents(ByVal eveList As Collections.Generic.List(Of BELREDOR.OMDB.DTO.Reminder))
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Try
                                                     _iCalendar.AddMeetings(eveList)
                                                 Catch ex As Exception
                                                     LogData(ex)
                                                 End Try
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Acts only once the form's window handle exists, because BeginInvoke needs one. Otherwise the
    ''' events are dropped without any message. The added list is not drawn directly; it is used
    ''' afterwards only to pick the row to select.
    ''' </summary>
    Public Sub AddEvents(ByVal eveList As Collections.Generic.List(Of BELREDOR.OMDB.DTO.Reminder), Optional ByVal remoteServerID As Long = 0)
        Try
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New MethodInvoker(Sub()
                                                     Try
                                                         ' The week page is rebuilt from the database, which now holds these events.
                                                         LoadWeeklyEvents(False)

                                                         'end calendar update
                                                         Dim remoteServerEventID As String = PHost.GetActiveWindowKey()

                                                         ' Reselects only when the active window is a
                                                         ' reminder or meeting window whose key ends with the
                                                         ' current user's ID. For example, with user ID 42, a
                                                         ' key such as "Meeting_…42" matches.
                                                         If ((remoteServerEventID.Contains("Reminder_") OrElse remoteServerEventID.Contains("Meeting_")) AndAlso (remoteServerEventID.EndsWith(BELREDOR.User.UserServices.GetCurrentUserID()))) Then
                                                             'get the current reminder/meeting select it
                                                             SelectActiveRow(eveList)
                                                         End If
                                                     Catch ex As Exception
                                                         LogData(ex)
                                                     End Try
                                                 End Sub))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Turns a time into a four-digit HHmm key, such as 09:05 giving "0905". Midnight becomes
    ''' "9999", so untimed entries sort after every real time. It returns Nothing after a logged
    ''' exception.
    ''' </summary>
    Private Function GetSortOrder(ByVal dt As Date) As String
        Try
            Dim timeKey As String = dt.ToString("HHmm")
            If timeKey = "0000" Then
                timeKey = "9999"
            End If
            Return timeKey
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    'when user clicks on the event itsel in taskscreen currently open window
    Private Sub SelectActiveRow(ByVal eveList As Generic.List(Of BELREDOR.OMDB.DTO.Reminder))
        Try
            Dim remindKey = PHost.GetActiveWindowKey()
            Dim TaskKey1 As Long

            ' Meeting keys always select as ReminderType.Meeting. A reminder's type must come from
            ' eveList, and if the reminder is not in the list, nothing is selected.
            If remindKey.Contains("Reminder_") Or remindKey.Contains("Meeting_") Then
                ' A key that TrimTaskKey cannot turn into a nonzero ID selects nothing.
                TaskKey1 = TaskActions.TrimTaskKey(remindKey, Nothing)
                If TaskKey1 <> 0 Then
                    Dim eventType As String
                    If remindKey.Contains("Meeting_") Then
                        eventType = ReminderType.Meeting
                    Else
                        Dim remindKey2 = eveList.Where(Function(r) r.ReminderID = TaskKey1).FirstOrDefault()
                        If remindKey2 Is Nothing Then Exit Sub

                        eventType = remindKey2.Type
                    End If
                    ' Always selects with remote server 0.
                    SelectRow(TaskKey1, 0, eventType)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Posts the removal to the UI thread, so it runs after the current UI work finishes, not
    ''' during this call.
    ''' </summary>
    Public Sub DeleteMeeting(ByVal meetingID As Long, ByVal type As Short, Optional ByVal remoteServerID As Long = 0)
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Try
                                                     DirectDeleteMeeting(meetingID, type, remoteServerID)
                                                 Catch ex As Exception
                                                     LogData(ex)
                                                 End Try
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Asks the page script to remove the event's div, which is found by its div ID. It must run on
    ''' the UI thread.
    ''' </summary>
    Public Sub DirectDeleteMeeting(ByVal meetingID As Long, ByVal type As Short, Optional ByVal remoteServerID As Long = 0)
        Try
            webWeekCalendar.Document.InvokeScript("deleteevent", New String() {GetEventDivID(meetingID, type, remoteServerID)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Function GetSelectedWeeklyEventText() As String
        Try
            ' Returns column 2 of the grid's current row. With no current cell, the failure is
            ' logged and Nothing is returned.
            Return dgvReminder.Item(2, dgvReminder.CurrentCell.RowIndex).Value
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Does nothing once the form is disposed; otherwise the refresh is posted to the UI thread.
    ''' </summary>
    Private Sub RefreshMeetings()
        Try
            If Me.IsDisposed Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 RefreshReminder()
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clears completed events only in week view ("W"); other views are left as they are.
    ''' </summary>
    Private Sub RefreshView()
        Try
            If _calendarViewType = "W" Then
                _iCalendar.ClearEventCompleted()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles tasks deleted elsewhere by removing each one from the week page with type 0. OKR
    ''' ("ot") tasks are also marked dismissed. DeleteMeeting posts its own callback, so the div
    ''' removals run after this callback, and after DeleteEventCompleted has already run.
    ''' </summary>
    Private Sub OnDeletedTasks(ByVal meetingIDs() As Long, ByVal source As String, ByVal remoteServerID As Long)
        Try
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New MethodInvoker(Sub()
                                                     Try
                                                         For Each meetingID As Long In meetingIDs

                                                             DeleteMeeting(meetingID, 0, remoteServerID)
                                                             'create for cancelation
                                                             If source = "ot" Then
                                                                 DismissWeeklyEvent(meetingID, source, remoteServerID)
                                                             End If

                                                         Next
                                                         DeleteEventCompleted()
                                                     Catch ex As Exception
                                                         LogData(ex)
                                                     End Try
                                                 End Sub))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the week page's event header and last border through page scripts, then reloads the
    ''' project menus for the current task key, so dates shown there follow the delete.
    ''' </summary>
    Public Sub DeleteEventCompleted()
        Try
            webWeekCalendar.Document.InvokeScript("reseteventheader")
            webWeekCalendar.Document.InvokeScript("removelastborder")
            'When a meeting/Event is deleted and updated which is the selected item in My Work/My Project-->Updated dates of Plugin'
            LoadProjectMenus(TaskKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnUpdateSyncStatus(ByVal status As String)
        Try
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New MethodInvoker(Sub()
                                                     Try
                                                     Catch ex As Exception
                                                         LogData(ex)
                                                     End Try
                                                 End Sub))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Outside day view, moves the week range to the week containing today, then reloads the
    ''' calendar events.
    ''' </summary>
    Private Sub lblReminder1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblReminder1.Click
        Try
            If Not _iCalendar.IsDayView Then
                SetWeeklyStartEndDate(Now.Date)
            End If

            LoadCalendarEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Treats a click on the plugin title as the calendar label click when the title matches the
    ''' translated text for "Calendar".
    ''' </summary>
    Private Sub OnPluginTitleClicked(ByVal pluginName As String)
        Try
            If pluginName = ChangeLanguageForText("Calendar") Then lblReminder1_Click(Nothing, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
