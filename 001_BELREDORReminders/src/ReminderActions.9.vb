' Shared helpers for leave dates, permission checks and the user calendar feature, plus handlers
' for the events and leaves files. Outgoing requests are PluginRequest messages carrying the mt,
' cmd and pluginid attributes, plus a mode that tells the operation. Incoming calendar messages
' reach ProcessUserCalendar, which loads the stored "user_calendars" JSON, changes it and writes
' it back through AddUserCalendarToDB. State shared with other code includes OTDB, the single
' CALENDAR_MONTH_VIEW_FORM instance and the IS_LEAVE_ACCEPT_NOTIFY flag.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports BELREDOR.Common
Imports BELREDOR.OMDB.DAO
Imports BELREDOR.OMDB.DTO
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports System.Linq

Partial Class ReminderActions

    ''' <summary>
    ''' Walks forward one day at a time from startDate, asking LeaveActions.Weekdays whether each
    ''' day is a holiday under the user's calendar. It counts only non-holiday days and returns the
    ''' date on which the count reaches noOfDays. Example: start Thursday, noOfDays 3, and Saturday
    ''' and Sunday reported as holidays gives Thu=1, Fri=2, Sat and Sun skipped, Mon=3, so it
    ''' returns Monday. A noOfDays of 0 or less returns startDate unchanged. An exception returns
    ''' the default DateTime.
    ''' </summary>
    Public Shared Function GetFinishDateByNoOfDays(uLeaveSettings As UserLeaveSettings, startDate As DateTime, noOfDays As Int16) As DateTime
        Try
            Dim fDate As DateTime = startDate
            Dim __noOfDays As Int16 = 0
            Dim holiday As Boolean = False
            Dim isEndDateHoliday As Boolean = False
            Dim loop_count As Integer = 0

            While __noOfDays < noOfDays
                ' Cleared before every call so that the previous day's result cannot carry over
                ' into this day's check.
                holiday = False 'Reset both flags
                isEndDateHoliday = False

                ' The same date is passed as both start and end, so only that single day is
                ' tested.
                LeaveActions.Weekdays(uLeaveSettings.Calendar, fDate, fDate, holiday, isEndDateHoliday, #1/1/1900#, #1/1/1900#)

                If Not holiday Then
                    __noOfDays = (__noOfDays + 1)
                    ' Only consecutive holidays count toward the limit, so the counter restarts on
                    ' each working day.
                    loop_count = 0
                Else
                    ' If more than 30 days in a row are holidays, the loop stops and returns the
                    ' current date with fewer than noOfDays counted. This keeps a calendar that
                    ' marks every day as a holiday from looping forever.
                    loop_count = (loop_count + 1)
                    If loop_count > 30 Then
                        Exit While '0 days possibility
                    End If
                End If

                ' Checked before advancing, so the returned date is the last counted day rather
                ' than the day after it.
                If __noOfDays >= noOfDays Then
                    Exit While
                End If

                fDate = fDate.AddDays(1)
            End While

            Return fDate
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' No return type is declared, so the Boolean comes back as Object, and an exception returns
    ''' Nothing. In mode "D" with key "M", types 7 to 9 need the organizer to be the current user
    ''' and type 10 needs the creator to be the current user; any other type or key under "D" stays
    ''' valid. In other modes, types 7 to 9 need taskKey to equal projectName, type 10 needs
    ''' createdBy in the room's users, and any other type is invalid. Example: mode "X", type 10,
    ''' room users {5, 9}, createdBy 9 gives True.
    ''' </summary>
    Public Shared Function IsValidProject(taskMode As String, taskKey As String, eType As Int16, projectName As String, organizer As Int64, Optional createdBy As Int64 = 0, Optional roomUsers As Int64() = Nothing)
        Try
            Dim bValid As Boolean = True

            If taskMode = "D" Then
                If taskKey = "M" Then
                    Select Case eType
                        Case 7, 8, 9 'Task, Remainder, Event
                            If organizer <> GetCurrentUserID() Then
                                bValid = False
                            End If
                        Case 10 'Leave
                            If createdBy <> GetCurrentUserID() Then
                                bValid = False
                            End If
                    End Select
                End If
            Else
                Select Case eType
                    Case 7, 8, 9 'Task Belongs to Project
                        If taskKey <> projectName Then
                            bValid = False
                        End If
                    Case 10
                        ' The room users are fetched only when the caller did not pass them. A
                        ' caller checking many items can load the list once and pass it in.
                        If roomUsers Is Nothing Then
                            roomUsers = GetRoomUsers(taskMode, taskKey)
                        End If

                        bValid = roomUsers.Contains(createdBy)
                    Case Else 'Not Matching the Criteria
                        bValid = False
                End Select
            End If

            Return bValid
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Only reminders (8) and events (9) can be on hold. They are on hold when any listed status
    ''' has the given id and SystemDefined "H". A null list and any other type return False.
    ''' </summary>
    Public Shared Function IsTaskHoldStatus(taskStatusList As List(Of OTTaskStatusArgs), eType As Int16, taskStatusID As Int64, Optional remoteServerID As Long = 0) As Boolean
        Try
            If taskStatusList Is Nothing Then Return False

            Select Case eType
                Case 8, 9 '9-Event, 8-Reminder
                    Return taskStatusList.Where(Function(l) l.TaskStatusId = taskStatusID AndAlso l.SystemDefined = "H").Count > 0
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#Region "User Calendars"
    ''' <summary>
    ''' Keeps a single month-view form in CALENDAR_MONTH_VIEW_FORM and creates a new one only when
    ''' none exists or the old one was disposed. Because the form is guaranteed to exist at this
    ''' point, the leave-management and startup steps below can use it.
    ''' </summary>
    Public Shared Sub OpenMonthViewCalendar(Optional startup As Boolean = False, Optional openLeavesToApprove As Boolean = False)
        Try
            PHost.SetCalendarMonthView(True)

            If CALENDAR_MONTH_VIEW_FORM Is Nothing OrElse CALENDAR_MONTH_VIEW_FORM.IsDisposed Then
                CALENDAR_MONTH_VIEW_FORM = New CalendarMonthView()
                CALENDAR_MONTH_VIEW_FORM.Show()
            Else
                CALENDAR_MONTH_VIEW_FORM.ShowCalendarWindow()
            End If

            If openLeavesToApprove Then
                CALENDAR_MONTH_VIEW_FORM.ShowLeaveManagement()
            End If

            ' At startup the form is created but left hidden, with only its tray icon shown.
            If startup Then
                CALENDAR_MONTH_VIEW_FORM.ShowCalendarTrayIcon(True)
                CALENDAR_MONTH_VIEW_FORM.Hide()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a LIST request carrying the last stored sync date. ProcessUserCalendar stores the body
    ''' and syncdate of LIST messages.
    ''' </summary>
    Public Shared Sub RequestUserCalendars()
        Try
            Dim setting As OTSettings = New OTSettings()
            Dim st As List(Of OTSettingArgs) = setting.GetSettingValues(OTDB, New String() {"user_calendar_sync_date", "user_calendars"})
            Dim strDate As String = st.Where(Function(s) s.Type = "user_calendar_sync_date").Select(Function(s) s.Value).FirstOrDefault()

            Dim calendars As String = st.Where(Function(s) s.Type = "user_calendars").Select(Function(s) s.Value).FirstOrDefault()
            ' When no calendar JSON is stored, syncdate is sent empty even if an old sync date
            ' remains in settings.
            If String.IsNullOrEmpty(calendars) Then strDate = String.Empty

            Dim msg As Client.Message = New Client.Message() With {
                .Type = Client.MessageType.PluginRequest
            }

            msg.Id = GetUniqueAlphaNumericID()
            msg.From = GetCurrentUser().JKey
            msg.SetAttribute("mt", ModPacket.MessageType.OutMessage)
            msg.SetAttribute("cmd", ModPacket.OutMessageType.CustomAppMessage)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("mode", "LIST")
            msg.SetAttribute("syncdate", strDate)

            SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SaveUserCalendar(key As String, name As String, url As String, isActive As Boolean, color As String)
        Try
            SendUserCalendarDetails("ADD", key, name, url, isActive, color)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SaveActiveUserCalendar(key As String, isActive As Boolean, url As String)
        Try
            SendUserCalendarDetails("ACTIVE", key, "", url, isActive)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the details JSON for a calendar. ADD sends name, URL, active flag and color. ACTIVE
    ''' sends only the active flag and URL. Any other mode sends just the key. The JSON is then
    ''' handed to the string overload as the message body.
    ''' </summary>
    Public Shared Sub SendUserCalendarDetails(mode As String, key As String, Optional name As String = "", Optional url As String = "", Optional isActive As Boolean = False, Optional color As String = "")
        Try
            Dim ucdArgs As New UserCalendarDetailArgs()

            ucdArgs.Key = key

            Select Case mode
                Case "ADD"
                    ucdArgs.Name = name
                    ucdArgs.URL = url
                    ucdArgs.IsActive = isActive
                    ucdArgs.Color = color
                Case "ACTIVE"
                    ucdArgs.IsActive = isActive
                    ucdArgs.URL = url
            End Select

            SendUserCalendarDetails(mode, JsonConvert.SerializeObject(ucdArgs))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' IS_LEAVE_ACCEPT_NOTIFY changes locally at once, before any reply arrives. The settings go
    ''' out as a SETTINGS message whose body is the serialized UserCalendarMySettings.
    ''' </summary>
    Public Shared Sub SaveMySettings(url As String, events As String(), departments As String(), leaveAcceptNotify As Boolean, calendartype As String)

        Try
            IS_LEAVE_ACCEPT_NOTIFY = leaveAcceptNotify
            Dim ucmSettings As New UserCalendarMySettings()

            ucmSettings.ICal.URL = url
            ucmSettings.ICal.Events = events
            ucmSettings.ICal.LeaveAcceptNotify = leaveAcceptNotify
            ucmSettings.Departments = departments
            ucmSettings.CalendarType = calendartype

            SendUserCalendarDetails("SETTINGS", JsonConvert.SerializeObject(ucmSettings))


            ' When either the UI culture or the current input language is fa-IR, the month-view
            ' page's changeCalendarLocale script is called with the chosen calendar type. The
            ' month-view form must already exist; otherwise the exception is caught and logged
            ' after the message has already been sent.
            If CultureInfo.CurrentCulture.Name = "fa-IR" OrElse InputLanguage.CurrentInputLanguage.Culture.Name = "fa-IR" Then
                CALENDAR_MONTH_VIEW_FORM.webCalendar.Document.InvokeScript("changeCalendarLocale", New String() {calendartype})
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Common envelope for calendar operations: mode names the operation and Body carries the JSON
    ''' payload.
    ''' </summary>
    Public Shared Sub SendUserCalendarDetails(mode As String, content As String)
        Try
            Dim msg As Client.Message = New Client.Message() With {
               .Type = Client.MessageType.PluginRequest
           }

            msg.Id = GetUniqueAlphaNumericID()
            msg.From = GetCurrentUser().JKey
            msg.SetAttribute("mt", ModPacket.MessageType.OutMessage)
            msg.SetAttribute("cmd", ModPacket.OutMessageType.CustomAppMessage)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("mode", mode)
            msg.Body = content

            SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The calendar key is used as the message Id instead of a generated ID. The DELETE branch of
    ''' ProcessUserCalendar reads msg.Id to find the calendar to remove.
    ''' </summary>
    Public Shared Sub DeleteUserCalendar(key As String)
        Try
            Dim msg As Client.Message = New Client.Message() With {
               .Type = Client.MessageType.PluginRequest,
               .Id = key
           }

            msg.From = GetCurrentUser().JKey
            msg.SetAttribute("mt", ModPacket.MessageType.OutMessage)
            msg.SetAttribute("cmd", ModPacket.OutMessageType.CustomAppMessage)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("mode", "DELETE")

            SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on the mode attribute. LIST replaces the stored calendar JSON wholesale. ADD,
    ''' ACTIVE, DELETE, ICAL and SETTINGS each load the current "user_calendars" object, change one
    ''' part of it and save the whole object again. Unknown modes are ignored.
    ''' </summary>
    Public Shared Sub ProcessUserCalendar(msg As Client.Message)
        Try
            Dim ucdArg As UserCalendarDetailArgs
            Dim mode = msg.GetAttribute("mode")

            Select Case mode
                Case "LIST"
                    If String.IsNullOrEmpty(msg.Body) Then Return

                    AddUserCalendarToDB(msg.Body, msg.GetAttribute("syncdate"))
                Case "ADD", "ACTIVE"
                    ucdArg = ToClassObject(Of UserCalendarDetailArgs)(msg.Body)

                    Dim setting As OTSettings = New OTSettings()
                    Dim ucs As UserCalendarSettings = ToClassObject(Of UserCalendarSettings)(setting.GetSettingValue(OTDB, "user_calendars"))

                    If ucs Is Nothing Then ucs = New UserCalendarSettings()

                    ' Calendars are matched by Key only.
                    Dim ui As UserCalendarDetailArgs = ucs.Calendars.Where(Function(c) c.Key = ucdArg.Key).FirstOrDefault()

                    If Not ui Is Nothing Then
                        If mode = "ADD" Then
                            ui.Name = ucdArg.Name
                            ui.URL = ucdArg.URL

                            ' An empty color in the message keeps the stored color.
                            If Not String.IsNullOrEmpty(ucdArg.Color) Then
                                ui.Color = ucdArg.Color
                            End If
                        ElseIf mode = "ACTIVE" Then
                            ui.IsActive = ucdArg.IsActive
                            ' Copies the stored URL and color into the outgoing args, so
                            ' OtherCalendars receives full details even though ACTIVE messages
                            ' carry only the flag and URL.
                            ucdArg.URL = ui.URL
                            ucdArg.Color = ui.Color
                        End If
                    Else
                        ' An unknown key is appended as a new calendar in both ADD and ACTIVE
                        ' modes.
                        ucs.Calendars.Add(ucdArg)
                    End If

                    AddUserCalendarToDB(JsonConvert.SerializeObject(ucs), msg.GetAttribute("syncdate"))
                    OtherCalendars.AddOrActiveUserCalendar(mode, ucdArg)
                Case "DELETE"
                    Dim setting As OTSettings = New OTSettings()
                    Dim ucs As UserCalendarSettings = ToClassObject(Of UserCalendarSettings)(setting.GetSettingValue(OTDB, "user_calendars"))

                    If Not ucs Is Nothing Then
                        ' When no calendar matches, Nothing is passed to List.Remove, which finds
                        ' nothing and leaves the list unchanged.
                        ucs.Calendars.Remove(ucs.Calendars.Where(Function(c) c.Key = msg.Id).FirstOrDefault())
                        AddUserCalendarToDB(JsonConvert.SerializeObject(ucs), msg.GetAttribute("syncdate"))
                    End If

                    ' OtherCalendars is told about the deletion even when no settings were stored.
                    OtherCalendars.AddOrActiveUserCalendar(mode, New UserCalendarDetailArgs() With {
                        .Key = msg.Id
                    })
                Case "ICAL"
                    Dim ical As CalendarICalArgs = ToClassObject(Of CalendarICalArgs)(msg.Body)
                    Dim setting As OTSettings = New OTSettings()
                    Dim ucs As UserCalendarSettings = ToClassObject(Of UserCalendarSettings)(setting.GetSettingValue(OTDB, "user_calendars"))

                    If ucs Is Nothing Then ucs = New UserCalendarSettings()

                    ' Only the iCal part is replaced; the calendar list and other fields are kept.
                    ucs.ICal = ical

                    AddUserCalendarToDB(JsonConvert.SerializeObject(ucs), msg.GetAttribute("syncdate"))
                Case "SETTINGS"
                    Dim umSettings As UserCalendarMySettings = ToClassObject(Of UserCalendarMySettings)(msg.Body)
                    Dim setting As OTSettings = New OTSettings()
                    Dim ucs As UserCalendarSettings = ToClassObject(Of UserCalendarSettings)(setting.GetSettingValue(OTDB, "user_calendars"))

                    If ucs Is Nothing Then ucs = New UserCalendarSettings()

                    ' Replaces iCal, departments and calendar type, and keeps the stored calendar
                    ' list.
                    ucs.ICal = umSettings.ICal
                    ucs.Departments = umSettings.Departments
                    ucs.CalendarType = umSettings.CalendarType

                    AddUserCalendarToDB(JsonConvert.SerializeObject(ucs), msg.GetAttribute("syncdate"))
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Always writes "user_calendars". It writes "user_calendar_sync_date" only when dt is
    ''' non-empty, so a message without a syncdate keeps the previous sync date. Both values go
    ''' through one AddSettings call.
    ''' </summary>
    Private Shared Sub AddUserCalendarToDB(value As String, dt As String)
        Try
            Dim setting As OTSettings = New OTSettings()
            Dim settings As New List(Of OTSettingArgs)

            settings.Add(New OTSettingArgs() With {
                .Type = "user_calendars",
                .Value = value
            })

            If Not String.IsNullOrEmpty(dt) Then
                settings.Add(New OTSettingArgs() With {
                    .Type = "user_calendar_sync_date",
                    .Value = dt
                })
            End If

            setting.AddSettings(OTDB, settings)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "ICal"
    ''' <summary>
    ''' Builds a relative path from the current user ID and a fresh GUID, so every call returns a
    ''' different URL.
    ''' </summary>
    Public Shared Function GetICalUrl() As String
        Try
            Return String.Format("/calendar/ical/{0}/{1}/basic.ics", GetCurrentUserID(), GetNewGuid())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

#Region "Client events"
    ''' <summary>
    ''' Runs three sync steps in order: leave and holiday settings, then notes, then tasks.
    ''' </summary>
    Public Shared Sub SyncAll()
        Try
            'Request User Leave & Holiday Itinerary
            RequestLeaveUserSettings(0, True)

            'Sync Notes
            ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PHost, PLUGIN_ID, OM_DB_PATH, -1)

            'Sync tasks
            MeetingSyncActions.ThreadSyncTasks(-1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Persists the selected calendar menu as two settings, mode and key, written together in one
    ''' AddSettings call.
    ''' </summary>
    Public Shared Sub SaveSelectedMenu(mode As String, key As String)
        Try
            Dim setting As OTSettings = New OTSettings()
            Dim settings As New List(Of OTSettingArgs)

            settings.Add(New OTSettingArgs() With {
                .Type = "calendar_selected_menu_mode",
                .Value = mode
            })

            settings.Add(New OTSettingArgs() With {
                .Type = "calendar_selected_menu_key",
                .Value = key
            })

            setting.AddSettings(OTDB, settings)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Events File"
    Public Shared Sub RequestEventsAsFile()
        Try
            ' When the server's file port is not reachable, tasks are synced through
            ' MeetingSyncActions instead and no file request is sent.
            If Not Common.Func.IsServerPortOpen(PHost.GetServerIpOnly(), PHost.GetFilePort()) Then
                MeetingSyncActions.ThreadSyncTasks(-1)
                Return
            End If

            TaskEventHandlers.RaiseUpdateSyncStatus("Sync...")

            Dim msg As Client.Message = New Client.Message() With {
               .Type = Client.MessageType.PluginRequest
           }

            msg.From = GetCurrentUser().JKey
            msg.SetAttribute("mt", ModPacket.MessageType.OutMessage)
            msg.SetAttribute("cmd", ModPacket.OutMessageType.EventsFileRequest)
            msg.SetAttribute("pluginid", PLUGIN_ID)

            SendMessage(msg)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the events file as UTF-8 and deserializes it once into a general object. Projects are
    ''' parsed first, then tasks, with the status text updated before each step and cleared
    ''' afterward.
    ''' </summary>
    Public Shared Sub ProcessEventsFile(fPath As String)
        Try
            Dim json As String = IO.File.ReadAllText(fPath, Encoding.UTF8)

            If String.IsNullOrEmpty(json) Then Return

            Dim jsonObject As Object = JsonConvert.DeserializeObject(Of Object)(json)

            UpdateSyncStatus("Project Updating...")
            TaskActions.ParseProjects(OTDB, jsonObject, 0)

            UpdateSyncStatus("Task Updating...")
            TaskActions.ParseTask(OTDB, jsonObject, True, #1/1/1900#, 0)

            UpdateSyncStatus("")

            'Restart Automatic Sync On Timer
            ReminderScheduler.StartTimer()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
#End Region

#Region "Leave File"

    ''' <summary>
    ''' Whitespace-only or empty files are ignored. Anything else is handed to
    ''' RaiseUserLeavesFromJson together with the isCompleted flag.
    ''' </summary>
    Public Shared Sub ProcessUserLeavesFile(fPath As String, Optional isCompleted As Boolean = True)
        Try
            Dim json As String = IO.File.ReadAllText(fPath, Encoding.UTF8)

            If String.IsNullOrWhiteSpace(json) Then Return

            RaiseUserLeavesFromJson(json, 0, isCompleted, True)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Newtonsoft.Json serializes public fields by name, so these lowercase field names become the
    ''' JSON keys.
    ''' </summary>
    Public Class RequestUserLeavesArg
        Public sdate As String
        Public edate As String
        Public ckey As String
    End Class

    Public Class LimitedLeaveArgs
        Public task_id As Long
        Public name As String
        Public duration As Long
        Public start_date As String
        Public finish_date As String
        Public created_by As Long
    End Class

    ''' <summary>
    ''' Adds detail fields to LimitedLeaveArgs. A serialized instance carries both the inherited
    ''' fields and these.
    ''' </summary>
    Public Class LimitedLeaveDetailArgs : Inherits LimitedLeaveArgs
        Public created_date As String
        Public task_status_id As Long
        Public assignee_id As Long
        Public last_updated_by As Long
        Public last_updated_date As String
        Public created_by_name As String
        Public assignee_name As String
        Public last_updated_by_name As String
        Public originated_by As Long
        Public originated_by_name As String
        Public description As String
        Public notify_message As String
    End Class

End Class
