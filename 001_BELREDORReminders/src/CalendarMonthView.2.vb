' Shows a month, week or day calendar inside a web browser control and fills it by calling script
' functions on a page that the form writes itself. On load the form reads its stored window bounds
' from OMDB and builds the page HTML, styles and script. It then posts Init, which picks the saved
' menu key, pushes the filter flags to the page and calls LoadCalendarEvents. LoadCalendarEvents
' gathers events for the visible range _wcStartDate to _wcEndDate, expands repeating ones into
' single occurrences and sends them all in one addallevents call. The filter flags are
' module-level IS_*_ENABLED values and TaskMode/TaskKey set the scope. Callbacks that can arrive
' off the UI thread check Created and IsDisposed, then hand their work to the UI thread with
' BeginInvoke.
Imports BELREDOR.Common
Imports OM.Packet.protocol.client
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.User
Imports System.Text
Imports System.Threading
Imports BELREDOR.Plugin

Public Class CalendarMonthView
    ''' <summary>
    ''' BrowserControlDocumentWrite assigns this object as the browser's ObjectForScripting, so the
    ''' window.external calls in the generated HTML are dispatched to it.
    ''' </summary>
    Private _calendarScript As MeetingScriptHelper = New MeetingScriptHelper(Me)
    ''' <summary>
    ''' Selected view tab: "W" week, "D" day, anything else month. IsValidEvent lets every repeating
    ''' event through while this is "M", because LoadCalendarEvents checks each expanded occurrence
    ''' against the range anyway.
    ''' </summary>
    Private _calendarType As String = "M"
    ''' <summary>
    ''' Inclusive visible range used for every query and occurrence check. In month view it covers
    ''' 42 days starting on a Monday, as computed by SetWCStartEndDate.
    ''' </summary>
    Private _wcStartDate, _wcEndDate As Date
    ''' <summary>
    ''' Key of the last scope whose events were loaded. Because it starts as an empty string, the
    ''' first non-empty key passed to SetProjectModeAndKeyForMonthView triggers a reload.
    ''' </summary>
    Private _prevPKey As String = ""
    ''' <summary>
    ''' Task statuses from GetTaskStatusList plus one entry per leave type with Source "le", so
    ''' leave types can be looked up by the same id and source checks that task statuses use.
    ''' </summary>
    Private _taskStatusList As List(Of OTTaskStatusArgs)
    Private _wcStartWeekDate, _wcMonthDate As Date
    Private _htmlDocument As mshtml.IHTMLDocument2
    ''' <summary>
    ''' _currentEventID through _currentEventTitle hold the event last reported by SetCurrentEvent,
    ''' and the context menu handlers act on them. For application events the ID is a row key, not a
    ''' number.
    ''' </summary>
    Private _currentEventID As String
    Private _currentRemoteServerID As Long
    Private _standAlone As Boolean
    Private _currentEventType As Short
    Private _currentEventTitle As String
    Private _currentDate As Date
    ''' <summary>
    ''' Stored window bounds from Loadsettings. A value of 0 means nothing usable was stored, and
    ''' SetWindowSizeLocation then centres the form instead.
    ''' </summary>
    Private _top As Short
    Private _left As Short
    Private _width As Short
    Private _height As Short
    Private OMDB As BELREDOR.OMDB.OMRepository
    ''' <summary>
    ''' Client coordinates of the last right-button press in the page. Both context menus open at
    ''' this point.
    ''' </summary>
    Private _xPoint As Integer, _yPoint As Integer
    ''' <summary>
    ''' Result of the updatecalevent script call; "N" is compared against it in UpdateReminder.
    ''' </summary>
    Private _isUpdated As String
    ''' <summary>
    ''' "M" for maximized or "N" for normal, as saved by SavePluginSizeLocation. It stays empty
    ''' until a value is loaded or saved.
    ''' </summary>
    Private _windowState As String = String.Empty
    ''' <summary>
    ''' Set only by the Exit menu, so that FormClosing lets the close go ahead instead of hiding the
    ''' form to the tray.
    ''' </summary>
    Private _exit As Boolean
    ''' <summary>
    ''' When true, a user close hides the form to the tray instead of closing it. It mirrors the
    ''' LoadStartupInCalendar setting.
    ''' </summary>
    Private _isLoadEnabled As Boolean = False
    ''' <summary>
    ''' The single open AddOtherCalendar dialog, or Nothing. AddOtherCalendar reuses it, and its
    ''' FormClosed handler disposes and clears it.
    ''' </summary>
    Private _aOtherCalendar As AddOtherCalendar
    ''' <summary>
    ''' Holiday dates (date part only) for the range of the last load that included holidays. Events
    ''' starting on one of these dates get the holiday-event class.
    ''' </summary>
    Private _holidayList As New List(Of Date)
    ''' <summary>
    ''' TaskKey and TaskMode scope every query. Init sets key "M" or "A" with mode "D", and any
    ''' other key with mode "C". Reminders and holidays are loaded only in mode "D".
    ''' </summary>
    Private TaskKey As String
    Private TaskMode As String
    ''' <summary>
    ''' Parsed from the calendar_user_settings JSON. It stays Nothing until a non-empty value is
    ''' parsed, and code that reads holidays, non-working days or leave types checks for Nothing
    ''' first.
    ''' </summary>
    Private _uLeaveSettings As UserLeaveSettings

    ''' <summary>
    ''' Raised from SetEventChange only when the change came from the filter menu, and never for the
    ''' holiday filter.
    ''' </summary>
    Public Event ClickMenuFilter(ByVal enable As Boolean, ByVal type As String, isfiltermenuclick As Boolean)

    Public Event SetChatroomValue(ByVal projectmode As String, ByVal key As String)
    ''' <summary>
    ''' Raised by LoadCalendarEvents with today's date before sorting, so handlers can fill
    ''' SortOrder on the same Reminder objects that are then ordered.
    ''' </summary>
    Public Event AssignEventSortOrder(ByVal eventDate As Date, ByVal cEventList As List(Of Reminder))
    Private ReminderColor As String = "#FFAEB4"

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.TopLevel = True
        ' Double buffering on the form and on every child control reduces flicker while the
        ' browser area is resized.
        Me.DoubleBuffered = True 'set double buffer for smooth resize
        DoubleBufferedToAllControls(Me)
        ' Starts as today, so New Event opens on today's date until a day or event in the page
        ' sets another date.
        _currentDate = Now.Date
        SetBackgroundColor()
    End Sub

    Private Sub ChangeLanguage()
        Try
            ' The window title is always translated. The menu captions are translated only when
            ' the host reports at least one language.
            lblTitle.Text = String.Format("{0} - {1}", ChangeLanguageForText("Calendar"), PRODUCT_NAME)
            If ModRemind.PHost.LanguageCount = 0 Then Exit Sub

            mnuNewEvent.Text = ChangeLanguageForText("New Event")
            mnuOpenEvent.Text = ChangeLanguageForText("Open Event")
            mnuDeleteEvent.Text = ChangeLanguageForText("Delete Event")
            mnuDuplicateEvent.Text = ChangeLanguageForText("Duplicate Event")
            mnuRefreshReminder.Text = ChangeLanguageForText("Refresh Calendar")
            mnuSyncReminder.Text = ChangeLanguageForText("Sync Calendar")
            mnuLoadStartup.Text = ChangeLanguageForText("Display in systray")

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Sub SetLoadChange(ByVal enable As Boolean)
        Try
            ' The tray icon and the in-memory flag change before the setting is written. If the
            ' write throws, the exception is logged and the on-screen state is left as it was set.
            ShowCalendarTrayIcon(enable)
            _isLoadEnabled = enable
            OMDB.SaveSettingstoDB("LoadStartupInCalendar", enable)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetSeparateWindowChange(ByVal enable As Boolean)
        Try
            OMDB.SaveSettingstoDB("SeparateWindowCalendar", enable)
            If enable Then
                ' The separate-window setting is always stored. Only when it is turned on, and the
                ' host's list form is exactly a frmReminder, is the user list shown again.
                Dim ctls As List = ModRemind.PHost.GetListForm
                If ctls IsNot Nothing AndAlso ctls.GetType.Equals(GetType(frmReminder)) Then
                    ModRemind.PHost.ShowUserList()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub SetEventChange(ByVal sType As String, ByVal enable As Boolean, Optional ByVal isFilterMenuClick As Boolean = False)
        Try
            ' An sType that matches no case changes no flag, but the calendar is still cleared and
            ' reloaded below.
            Select Case sType
                Case "TaskInCalendar"
                    ModRemind.IS_TASK_ENABLED = enable
                Case "MeetingInCalendar"
                    ModRemind.IS_MEETING_ENABLED = enable
                Case "ReminderInCalendar"
                    ModRemind.IS_REMINDER_ENABLED = enable
                Case "LeaveInCalendar"
                    ModRemind.IS_LEAVE_ENABLED = enable
                Case "TimeOffInCalendar"
                    ModRemind.IS_TIMEOFF_ENABLED = enable
                Case "HolidayInCalendar"
                    ModRemind.IS_HOLIDAY_ENABLED = enable
            End Select


            ' LoadCalendarEvents only adds events to the page, so the page has to be cleared first
            ' or events of a type just turned off would stay visible.
            ClearEvents()

            ' Only changes from the filter menu are saved here. The *CheckboxInMonthview methods
            ' save their own value, and the page-driven paths do not save it.
            If isFilterMenuClick Then
                OMDB.SaveSettingstoDB(sType, enable)
            End If

            LoadCalendarEvents()

            If isFilterMenuClick Then
                ' Holiday changes are excluded from ClickMenuFilter, so listeners hear only about
                ' the event-type filters.
                If sType <> "HolidayInCalendar" Then
                    RaiseEvent ClickMenuFilter(enable, sType, isFilterMenuClick)
                End If
            End If


        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub
    ''' <summary>
    ''' SetLeaveChange, SetTaskChange, SetReminderChange and SetMeetingChange each pass their fixed
    ''' setting name to SetEventChange with the same enable and menu-click arguments.
    ''' </summary>
    Public Sub SetLeaveChange(ByVal enable As Boolean, Optional ByVal isfiltermenuclick As Boolean = False)
        Try
            SetEventChange("LeaveInCalendar", enable, isfiltermenuclick)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SetTaskChange(ByVal enable As Boolean, Optional ByVal isfiltermenuclick As Boolean = False)
        Try
            SetEventChange("TaskInCalendar", enable, isfiltermenuclick)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SetReminderChange(ByVal enable As Boolean, Optional ByVal isfiltermenuclick As Boolean = False)
        Try
            SetEventChange("ReminderInCalendar", enable, isfiltermenuclick)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SetMeetingChange(ByVal enable As Boolean, Optional ByVal isfiltermenuclick As Boolean = False)
        Try
            SetEventChange("MeetingInCalendar", enable, isfiltermenuclick)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadLeaveSettings()
        Try
            ' An empty setting returns early and keeps any previously loaded _uLeaveSettings;
            ' nothing is cleared.
            Dim json As String = (New OTSettings).GetSettingValue(OTDB, "calendar_user_settings")
            If String.IsNullOrEmpty(json) Then Exit Sub
            _uLeaveSettings = ModRemind.ToClassObject(Of UserLeaveSettings)(json)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadTaskStatus()
        Try
            Dim sttsClass As New OTTaskStatus
            ' This has to run after LoadLeaveSettings, as Calendar_Load orders it, or the leave
            ' types below are not added to the list.
            _taskStatusList = sttsClass.GetTaskStatusList(OTDB)
            'Leave Types mapping to OTTaskStatusArgs
            If _uLeaveSettings IsNot Nothing Then

                ' Each leave type becomes a pseudo status with Source "le", so a leave and a task
                ' status with the same numeric id stay apart by source.
                _taskStatusList.AddRange(_uLeaveSettings.LeaveTypes.Select(Function(l) New OTTaskStatusArgs With {
                                                    .TaskStatusId = l.Id,
                                                    .TaskStatusName = l.Name,
                                                    .BgColor = l.Color,
                                                    .Source = "le"}).ToList())
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub OnUpdateReminder(ByVal eveList As List(Of Reminder))
        Try
            ' Called from outside the UI thread. The list is captured and UpdateReminder runs
            ' later on the UI thread, provided the form still exists.
            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Me.UpdateReminder(eveList)
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub UpdateReminder(ByVal eveList As List(Of Reminder))
        Try
            For Each dr As Reminder In eveList
                Dim sDate As String, eDate As String, eventID As String
                ' An event whose start has a time of day is sent with exact date-times. One
                ' starting at midnight is sent as dates only: 09:30 gives ConvertExactDate, 00:00
                ' gives ConvertDate.
                If dr.StartTime.Hour > 0 OrElse dr.StartTime.Minute > 0 Then
                    sDate = ConvertExactDate(dr.StartTime)
                    eDate = ConvertExactDate(dr.EndTime)
                Else
                    sDate = ConvertDate(dr.StartTime)
                    eDate = ConvertDate(dr.EndTime)
                End If
                Dim type As Short
                ' A Type that is not a number parses to 0, which then goes through
                ' ConvertTypeToSource like any other type.
                Short.TryParse(dr.Type, type)
                ' The page key combines reminder id, source and remote server id, so the same
                ' numeric id from different sources or servers gives different keys.
                eventID = ToMeetingKey(dr.ReminderID, ConvertTypeToSource(type), dr.RemoteServerID)
                ' Both branches re-add through AddNewEvent, which checks the filters and the
                ' visible range. An update can therefore remove an event from view without putting
                ' it back.
                _isUpdated = WebCalendar.Document.InvokeScript("updatecalevent", New String() {eventID, dr.Type, dr.Title, sDate, eDate})
                If _isUpdated = "N" Then
                    AddNewEvent(dr)
                Else
                    ' The page returned something other than "N", so the existing entry is removed
                    ' first and AddNewEvent does not leave a duplicate.
                    Me.WebCalendar.Document.InvokeScript("removecalevent", New String() {eventID})
                    AddNewEvent(dr)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnDismissNotification(ByVal eventID As Long, ByVal eventType As Short, ByVal remoteServerID As Long)
        Try
            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Try
                                                     ' The extra class "fc-title strike" is passed so the
                                                     ' page can show the dismissed event's title struck
                                                     ' through.
                                                     Me.WebCalendar.Document.InvokeScript("dismisscalevent", New String() {eventID, eventType, "fc-title strike"})
                                                 Catch ex As Exception
                                                     LogData("OnDismissNotification", ex)
                                                 End Try
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeSelectChatRoom(ByVal taskmode As String, ByVal key As String)
        Try
            ' Called when the selection comes from elsewhere. isFromList True below stops the
            ' selection being saved again and stops SetChatroomValue from echoing it back.
            Me.WebCalendar.Document.InvokeScript("setvaluetochatroom", New String() {key})
            SetProjectModeAndKeyForMonthView(taskmode, key, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub Calendar_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim UserCalendarSetting As UserCalendarSettings = Nothing
            Dim otsetting As New OTSettings()

            ChangeLanguage()
            ' OMDB is created only when a database path is set. Every later OMDB call depends on
            ' this.
            If Not ModRemind.OM_DB_PATH.Equals("") Then OMDB = New BELREDOR.OMDB.OMRepository(ModRemind.OM_DB_PATH)


            ' The stored bounds must be read before SetWindowSizeLocation applies them further
            ' down.
            Me.Loadsettings()

            LoadLeaveSettings()
            ' The minimum size is set after the stored bounds are read, so a smaller stored size
            ' is raised to this minimum when it is applied.
            Me.MinimumSize = New System.Drawing.Size(1000, 750)

            Me.NotifyIcon1.ContextMenuStrip = mnuTray
            Me.StartPosition = FormStartPosition.CenterScreen
            LoadTaskStatus()

            ' The Persian calendar is used only with Persian as the UI language. A stored
            ' user_calendars setting can turn it back off unless its CalendarType equals the
            ' translated "persian". A missing or unparsable setting keeps it on.
            If IsPersianLanguage() Then
                IS_PERSIAN_CALENDAR = True
                Dim usercalendarjson As String = otsetting.GetSettingValue(OTDB, "user_calendars")
                If Not String.IsNullOrEmpty(usercalendarjson) Then
                    UserCalendarSetting = ToClassObject(Of UserCalendarSettings)(usercalendarjson)
                    If UserCalendarSetting IsNot Nothing Then
                        If UserCalendarSetting.CalendarType IsNot Nothing AndAlso UserCalendarSetting.CalendarType.Equals(ChangeLanguageForText("persian")) Then
                            IS_PERSIAN_CALENDAR = True
                        Else
                            IS_PERSIAN_CALENDAR = False
                        End If
                    End If
                End If
            Else
                IS_PERSIAN_CALENDAR = False
            End If

            ' The page must exist before AssignStyleSheet and any InvokeScript call.
            ' BrowserControlDocumentWrite writes it and attaches the scripting object.
            Me.BrowserControlDocumentWrite()
            AssignStyleSheet()
            Me.SetWindowSizeLocation()
            AddHandlers()
            Me.NotifyIcon1.Text = PRODUCT_NAME
            Me.NotifyIcon1.Icon = My.Resources.meeting_32
            ' The month view starts from the first of the current month, and SetWCStartEndDate
            ' then moves it back to the Monday that opens the grid.
            _wcStartDate = New Date(Now.Year, Now.Month, 1)
            SetWCStartEndDate()

            ' These requests run on thread-pool threads so the form finishes loading without
            ' waiting for them.
            ThreadPool.QueueUserWorkItem(Sub()
                                             ReminderActions.RequestUserCalendars()
                                         End Sub)

            ThreadPool.QueueUserWorkItem(Sub()
                                             ReminderActions.CheckNotification()
                                         End Sub)

            ' Init is posted rather than called, so it runs after Load returns. By then the
            ' written page and the injected script are in place for the calendarready and
            ' setsettings calls.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Init()
                                                 ShowLeaveManagementLeftPanel()
                                             End Sub))

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub Loadsettings()
        Try
            ' Values that Short.TryParse cannot read, including numbers above 32767, leave the
            ' field at 0, and SetWindowSizeLocation then centres the form. With no records the
            ' fields stay 0 and the window state stays empty.
            Dim records As List(Of Settings) = OMDB.GetSettingsValue(New String() {"CalendarMonthViewWidth", "CalendarMonthViewHeight", "CalendarMonthViewTop", "CalendarMonthViewLeft", "CalendarMonthViewWindowState"}, 0)
            If records Is Nothing OrElse records.Count <= 0 Then Exit Sub

            For Each s As Settings In records
                Select Case s.Type
                    Case "CalendarMonthViewWidth"
                        Short.TryParse(s.Value, _width)
                    Case "CalendarMonthViewHeight"
                        Short.TryParse(s.Value, _height)

                    Case "CalendarMonthViewTop"
                        Short.TryParse(s.Value, _top)

                    Case "CalendarMonthViewLeft"
                        Short.TryParse(s.Value, _left)

                    Case "CalendarMonthViewWindowState"
                        _windowState = s.Value

                End Select
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub LoadDefaultSettings()
        Try

            ' A flag without a stored record keeps its current module value. Values saved as
            ' "True"/"False" by CStr and values saved directly as Boolean both go through CBool
            ' below.
            Dim records As List(Of Settings) = OMDB.GetSettingsValue(New String() {"TaskInCalendar", "ReminderInCalendar", "MeetingInCalendar", "LeaveInCalendar", "TimeOffInCalendar", "HolidayInCalendar", "LoadStartupInCalendar", "SeparateWindowCalendar"}, 0)
            If records IsNot Nothing AndAlso records.Count > 0 Then
                For Each s As Settings In records
                    Select Case s.Type
                        Case "TaskInCalendar"
                            IS_TASK_ENABLED = CBool(s.Value)
                        Case "ReminderInCalendar"
                            IS_REMINDER_ENABLED = CBool(s.Value)
                        Case "MeetingInCalendar"
                            IS_MEETING_ENABLED = CBool(s.Value)
                        Case "LeaveInCalendar"
                            IS_LEAVE_ENABLED = CBool(s.Value)
                        Case "TimeOffInCalendar"
                            IS_TIMEOFF_ENABLED = CBool(s.Value)
                        Case "HolidayInCalendar"
                            IS_HOLIDAY_ENABLED = CBool(s.Value)
                        Case "LoadStartupInCalendar"
                            _isLoadEnabled = CBool(s.Value)
                        Case "SeparateWindowCalendar"
                            IS_SEPARATE_WINDOW_ENABLED = CBool(s.Value)

                    End Select
                Next
            End If
            ' The menu check mark follows the stored tray setting, even when no records were
            ' found.
            mnuLoadStartup.Checked = _isLoadEnabled
            ' The page's setsettings receives the flags in this fixed order: task, reminder,
            ' meeting, leave, holiday, separate window, time off. Any change here must match the
            ' script's parameter order.
            Me.WebCalendar.Document.InvokeScript("setsettings", New String() {CBit(IS_TASK_ENABLED), CBit(IS_REMINDER_ENABLED), CBit(IS_MEETING_ENABLED), CBit(IS_LEAVE_ENABLED), CBit(IS_HOLIDAY_ENABLED), CBit(IS_SEPARATE_WINDOW_ENABLED), CBit(IS_TIMEOFF_ENABLED)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function GetCalendarEvents(ByVal startDate As Date, ByVal endDate As Date)
        Try

            Dim calendarEvents As New List(Of Reminder)
            Dim types As New List(Of String)
            Dim le_percentageCompleted As Short

            ' The type codes requested from GetMeetingsForDate are "mt" for meetings, "le" for
            ' both leave and time off, and "" plus "ot" for the two task sources.
            If IS_MEETING_ENABLED Then
                types.Add("mt")
            End If

            If IS_LEAVE_ENABLED OrElse IS_TIMEOFF_ENABLED Then
                types.Add("le")
            End If

            ' Tasks need both the user filter and the host's task support. With the filter on but
            ' host tasks off, no task codes are requested.
            If IS_TASK_ENABLED AndAlso PHost.IsTaskEnabled Then
                types.Add("")
                types.Add("ot")
            End If

            ' With every filter off the query is skipped and an empty list comes back. The holiday
            ' flag is not part of this check.
            If Not IS_LEAVE_ENABLED AndAlso Not IS_TIMEOFF_ENABLED AndAlso Not IS_REMINDER_ENABLED AndAlso Not IS_MEETING_ENABLED AndAlso Not IS_TASK_ENABLED Then
                Return calendarEvents
            End If


            ' Stored reminders are read only in mode "D" (My or All). Type 7 and module types "TR"
            ' and "OC" are removed. A Type that is not numeric makes CDbl throw, and the whole
            ' load is logged and returns Nothing.
            If IS_REMINDER_ENABLED AndAlso TaskMode = "D" Then
                calendarEvents = OMDB.GetReminder(UserServices.GetCurrentUserID, startDate, endDate)
                If calendarEvents IsNot Nothing Then
                    calendarEvents = calendarEvents.Where(Function(r) CDbl(r.Type) <> 7 AndAlso r.ModuleType <> "TR" AndAlso r.ModuleType <> "OC").ToList()
                End If
            End If

            ' When reminders are the only enabled kind, the remote query is skipped. In mode "C"
            ' this returns an empty list.
            If Not IS_MEETING_ENABLED AndAlso Not IS_LEAVE_ENABLED AndAlso Not IS_TIMEOFF_ENABLED AndAlso Not IS_TASK_ENABLED AndAlso IS_REMINDER_ENABLED Then
                Return calendarEvents
            End If

            ' le_percentageCompleted tells GetMeetingsForDate which leave records to return: 2
            ' when only leave is on, 1 when only time off is on, and 0 when both or neither are
            ' on.
            If IS_LEAVE_ENABLED AndAlso Not IS_TIMEOFF_ENABLED Then
                le_percentageCompleted = 2
            End If

            If Not IS_LEAVE_ENABLED AndAlso IS_TIMEOFF_ENABLED Then
                le_percentageCompleted = 1
            End If
            ' The fixed 1/1/1900 argument follows the convention used throughout this class of
            ' treating year 1900 as no date.
            Dim calendarMeeting As List(Of Reminder) = ReminderActions.GetMeetingsForDate(TaskMode, TaskKey, UserServices.GetCurrentUserID, startDate, endDate, #1/1/1900#, types.ToArray, True, le_percentageCompleted)

            If calendarMeeting IsNot Nothing AndAlso calendarMeeting.Count > 0 Then
                ' GetReminder may have returned Nothing, so the list is created before the
                ' meetings are appended.
                If calendarEvents Is Nothing Then calendarEvents = New List(Of Reminder)
                calendarEvents.AddRange(calendarMeeting)
            End If
            ' Reminders come first, then meetings and tasks. LoadCalendarEvents re-sorts the
            ' combined list. After an exception the function returns Nothing.
            Return calendarEvents

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    Public Sub OpenEvent(ByVal id As String)
        Try

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    Public Sub SetProjectModeAndKeyForMonthView(ByVal pMode As String, ByVal pKey As String, Optional ByVal isFromList As Boolean = False)
        Try
            'set taskmode and taskkey in meeting
            SetProjectModeAndKey(pMode, pKey)

            ' Events reload only when the key changes. Changing the mode while keeping the same
            ' key updates TaskMode without redrawing.
            If Not pKey.Equals(_prevPKey) Then
                ClearEvents()
                LoadCalendarEvents()
                _prevPKey = pKey
            End If
            ' Selections that come from the list stop here, so they are neither saved as the
            ' selected menu nor raised back through SetChatroomValue.
            If isFromList Then Exit Sub

            ReminderActions.SaveSelectedMenu(pMode, pKey)

            'raise an event for meeting to set combo value
            RaiseEvent SetChatroomValue(pMode, pKey)

            PHost.SetCalendarMonthView(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetProjectModeAndKey(ByVal pMode As String, ByVal pKey As String)
        Try
            TaskMode = pMode
            TaskKey = pKey
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetTaskCheckBox(ByVal st As Boolean)
        Try
            ' The page checkbox gets lowercase "true"/"false" first. SetTaskChange then updates
            ' the flag and reloads, without saving because isfiltermenuclick defaults to False.
            Me.WebCalendar.Document.InvokeScript("settaskchange", New String() {st.ToString.ToLower})
            SetTaskChange(st)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetMeetingCheckBox(ByVal st As Boolean)
        Try
            Me.WebCalendar.Document.InvokeScript("setmeetingchange", New String() {st.ToString.ToLower})
            SetMeetingChange(st)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetReminderCheckBox(ByVal st As Boolean)
        Try
            Me.WebCalendar.Document.InvokeScript("setreminderchange", New String() {st.ToString.ToLower})
            SetReminderChange(st)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetLeaveCheckBox(ByVal st As Boolean)
        Try
            Me.WebCalendar.Document.InvokeScript("setleavechange", New String() {st.ToString.ToLower})
            SetLeaveChange(st)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    'set event checkboxchange and rise an event
    Public Sub SetEventCheckboxInMonthview(ByVal type As String, ByVal isEnable As Boolean)
        Try

            ' Only the page checkbox named by type is synced. "HolidayInCalendar" has no page call
            ' here but still goes through SetEventChange, and nothing is saved.
            Select Case type
                Case "TaskInCalendar"
                    Me.WebCalendar.Document.InvokeScript("settaskchange", New String() {isEnable.ToString.ToLower})
                Case "MeetingInCalendar"
                    Me.WebCalendar.Document.InvokeScript("setmeetingchange", New String() {isEnable.ToString.ToLower})
                Case "ReminderInCalendar"
                    Me.WebCalendar.Document.InvokeScript("setreminderchange", New String() {isEnable.ToString.ToLower})
                Case "LeaveInCalendar"
                    Me.WebCalendar.Document.InvokeScript("setleavechange", New String() {isEnable.ToString.ToLower})
                Case "TimeOffInCalendar"
                    Me.WebCalendar.Document.InvokeScript("settimeoffchange", New String() {isEnable.ToString.ToLower})
            End Select

            SetEventChange(type, isEnable)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub SetTaskCheckboxInMonthview(ByVal isEnable As Boolean)
        Try
            SetTaskCheckBox(isEnable)
            ' Saved as the text "True"/"False" through CStr, which LoadDefaultSettings reads back
            ' with CBool on the next load.
            OMDB.SaveSettingstoDB("TaskInCalendar", CStr(isEnable))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SetMeetingCheckboxInMonthview(ByVal isEnable As Boolean)
        Try
            SetMeetingCheckBox(isEnable)
            OMDB.SaveSettingstoDB("MeetingInCalendar", CStr(isEnable))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SetReminderCheckboxInMonthview(ByVal isEnable As Boolean)
        Try
            SetReminderCheckBox(isEnable)
            OMDB.SaveSettingstoDB("ReminderInCalendar", CStr(isEnable))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SetLeaveCheckboxInMonthview(ByVal isEnable As Boolean)
        Try
            SetLeaveCheckBox(isEnable)
            OMDB.SaveSettingstoDB("LeaveInCalendar", CStr(isEnable))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub ShowDayContextMenu(ByVal ddate As String)
        Try
            ' A day click hides the event-specific menu items, so only New Event and the general
            ' items remain.
            If ddate Is Nothing Then Exit Sub

            mnuDuplicateEvent.Visible = False
            mnuDeleteEvent.Visible = False
            mnuOpenEvent.Visible = False
            mnuEditEventSep.Visible = False
            ' Storing the clicked day means New Event from this menu opens a meeting on that day
            ' through NewMeetingClick.
            _currentDate = ToDateTime(ddate)
            mnuReminder.Show(Me.WebCalendar, New Point(_xPoint, _yPoint))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetCurrentEvent(ByVal ceventid As String, ByVal cEventType As Short, ByVal ceventtitle As String, Optional ByVal createdby As String = "", Optional ByVal open As Boolean = False, Optional ByVal remoteServerID As Long = 0, Optional ByVal isPermission As Boolean = False, Optional ByVal isSelfApproval As Boolean = False)

        Try
            _currentEventID = ceventid
            _currentEventType = cEventType
            _currentEventTitle = ceventtitle
            _currentRemoteServerID = remoteServerID
            ' open False shows the event menu at the last right-click point. open True skips the
            ' menu and opens the event for editing.
            If open = False Then
                mnuOpenEvent.Visible = True
                ' Application events can be opened but never deleted or duplicated. Every other
                ' type starts with both items visible and may be narrowed below.
                If cEventType = MODULE_APPS Then
                    mnuDeleteEvent.Visible = False
                    mnuDuplicateEvent.Visible = False
                Else
                    mnuDeleteEvent.Visible = True
                    mnuDuplicateEvent.Visible = True
                End If
                ' For meetings the permission flag decides alone. For type 10 it decides only when
                ' the event is not self-approved: with isSelfApproval True and isPermission False,
                ' delete and duplicate stay visible.
                Select Case cEventType
                    Case MODULE_MEETING
                        mnuDeleteEvent.Visible = isPermission
                        mnuDuplicateEvent.Visible = isPermission
                    Case 10
                        If Not isSelfApproval Then
                            mnuDeleteEvent.Visible = isPermission
                            mnuDuplicateEvent.Visible = isPermission
                        End If
                End Select
                mnuReminder.Show(Me.WebCalendar, New Point(_xPoint, _yPoint))
            Else
                EditMeeting()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OpenNewEventMonthView(ByVal sdate As String)
        Try
            ' The page passes the day as text; it becomes _currentDate so the new meeting opens on
            ' that day.
            _currentDate = ToDateTime(sdate)
            NewMeetingClick()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeCalendarEvents(ByVal sDate As String, ByVal selectedTab As String)
        Try
            Dim curDate As Date = ToDateTime(sDate)

            _calendarType = selectedTab

            Select Case selectedTab
                Case "W"
                    ' Steps back to the Monday on or before the date, so the week runs Monday to
                    ' Sunday. A Sunday input steps back six days and stays in its own week.
                    curDate = curDate.AddDays(((CInt(curDate.DayOfWeek) + 6) Mod 7) * -1)
                    _wcStartDate = curDate
                    _wcEndDate = _wcStartDate.AddDays(6)
                ' Day view uses a range of one day, because the start and end dates are the same.
                Case "D"
                    _wcStartDate = curDate
                    _wcEndDate = curDate
                ' Any tab value other than "W" or "D" is handled as a month. The grid is anchored
                ' on the first of the chosen date's month.
                Case Else
                    _wcStartDate = New Date(curDate.Year, curDate.Month, 1)
                    SetWCStartEndDate()

            End Select
            ' The range changes before the page is cleared and refilled, so the reload queries the
            ' new dates.
            ClearEvents()
            LoadCalendarEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetWCStartEndDate()
        Try
            Dim ddvalue As Short

            ' The number of days to step back to Monday: Monday gives 0, Tuesday 1 and so on up to
            ' Saturday 5. Sunday is special-cased to 6 because DayOfWeek counts Sunday as 0.
            Select Case _wcStartDate.DayOfWeek
                Case DayOfWeek.Sunday
                    ddvalue = 6
                Case Else
                    ddvalue = CShort(_wcStartDate.DayOfWeek - 1)
            End Select
            _wcStartDate = _wcStartDate.AddDays(ddvalue * -1)
            ' Adding 41 days to the Monday gives an inclusive 42-day grid of six full weeks ending
            ' on a Sunday. For example, a month starting on a Sunday begins six days earlier.
            _wcEndDate = _wcStartDate.AddDays(41)


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SavePluginSizeLocation()
        Try
            ' A minimized form is never saved, so its minimized position and size do not replace
            ' the stored bounds.
            If Me.WindowState = FormWindowState.Minimized Then Exit Sub


            Dim records As New List(Of Settings)
            Dim frmWinState As String = If(Me.WindowState = FormWindowState.Maximized, "M", "N")
            ' The window state is written only when it differs from the cached value, so an
            ' unchanged state costs no database write.
            If Not _windowState.Equals(frmWinState) Then
                _windowState = frmWinState
                OMDB.SaveSettingstoDB("CalendarMonthViewWindowState", frmWinState)
            End If

            ' Bounds are saved only in the normal state, so a maximized form does not overwrite
            ' the restore bounds. A value outside the Short range makes CShort throw, and the
            ' remaining bounds in this call are not saved.
            If _top <> Me.Top AndAlso frmWinState = "N" Then
                _top = CShort(Me.Top)
                OMDB.SaveSettingstoDB("CalendarMonthViewTop", Me.Top)
            End If

            If _left <> Me.Left AndAlso frmWinState = "N" Then
                _left = CShort(Me.Left)
                OMDB.SaveSettingstoDB("CalendarMonthViewLeft", Me.Left)
            End If

            If _width <> Me.Width AndAlso frmWinState = "N" Then
                _width = CShort(Me.Width)
                OMDB.SaveSettingstoDB("CalendarMonthViewWidth", Me.Width)
            End If

            If _height <> Me.Height AndAlso frmWinState = "N" Then
                _height = CShort(Me.Height)
                OMDB.SaveSettingstoDB("CalendarMonthViewHeight", Me.Height)
            End If

            If records.Count > 0 Then
                OMDB.SaveSettings(records)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Sub LoadCalendarEvents()
        Try
            ' The range-wide query includes reminders and meetings but not leave records from the
            ' server; those are requested separately below.
            Dim cEvents As List(Of Reminder) = GetCalendarEvents(_wcStartDate, _wcEndDate)
            ' The event is raised before sorting so handlers can set SortOrder on these same
            ' objects. Events are then ordered by SortOrder, with SortTime breaking ties.
            RaiseEvent AssignEventSortOrder(Now.Date, cEvents)
            cEvents = cEvents.OrderBy(Function(e) e.SortOrder).ThenBy(Function(e) e.SortTime).ToList
            ' loadHolidays is True here, so holidays and _holidayList are refreshed for the new
            ' range before the events are drawn.
            LoadCalendarEvents(cEvents, True)

            If IS_LEAVE_ENABLED OrElse IS_TIMEOFF_ENABLED Then

                ' Server leave records are requested in every scope except My (key "M" in mode
                ' "D"). For All ("A" in "D") the key is sent empty; for a chat room in mode "C"
                ' the room key is sent.
                If TaskKey <> "M" OrElse TaskMode <> "D" Then

                    Dim leTypeKey As String = TaskKey

                    If TaskKey = "A" AndAlso TaskMode = "D" Then
                        leTypeKey = String.Empty
                    End If

                    ' The loading overlay stays visible until ThreadLoadCalendarEvents calls
                    ' HideCalendarLoading.
                    ShowCalendarLoading()
                    ReminderActions.RequestUserLeaves(_wcStartDate, _wcEndDate, leTypeKey, False)
                End If

            End If

            ' Other calendars are fetched for the same range, so they stay aligned with the view
            ' after every reload.
            LoadOtherCalendars()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ThreadLoadCalendarEvents(ByVal eLst As List(Of Reminder), ByVal isCompleted As Boolean)
        Try
            ' An incomplete batch is not drawn. The leave request is sent again for the same range
            ' with the last argument True, and this call returns.
            If Not isCompleted Then

                Dim leTypeKey As String = TaskKey

                If TaskKey = "A" AndAlso TaskMode = "D" Then
                    leTypeKey = String.Empty
                End If

                ReminderActions.RequestUserLeaves(_wcStartDate, _wcEndDate, leTypeKey, True)
                Exit Sub
            End If

            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub

            ' With no list the overlay is hidden and nothing is drawn.
            If eLst Is Nothing Then
                Me.BeginInvoke(New MethodInvoker(AddressOf HideCalendarLoading))
                Exit Sub
            End If

            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Try
                                                     ' With only leave on, type-10 records are kept only
                                                     ' with Duration 2. With only time off on, only
                                                     ' Duration 1 is kept. When both flags are on, or
                                                     ' both off, every record is kept.
                                                     If Not IS_LEAVE_ENABLED OrElse Not IS_TIMEOFF_ENABLED Then 'when only one of them is enabled, keep only that kind of leave record
                                                         If IS_LEAVE_ENABLED Then
                                                             eLst = eLst.Where(Function(e) CDbl(e.Type) <> 10 OrElse (CDbl(e.Type) = 10 AndAlso e.Duration = 2)).ToList
                                                         ElseIf IS_TIMEOFF_ENABLED Then
                                                             eLst = eLst.Where(Function(e) CDbl(e.Type) <> 10 OrElse (CDbl(e.Type) = 10 AndAlso e.Duration = 1)).ToList
                                                         End If
                                                     End If
                                                     ' leavefromserver True stops the status classes
                                                     ' (approved, declined, cancelled) from being added
                                                     ' to single events. loadHolidays stays False so the
                                                     ' holiday list is kept.
                                                     LoadCalendarEvents(eLst, , True)
                                                     HideCalendarLoading()
                                                 Catch ex As Exception
                                                     LogData("ThreadLoadCalendarEvents", ex)
                                                     HideCalendarLoading()
                                                 End Try
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Adds the given events to the page without clearing it. The passed Reminder objects are
    ''' changed in place: title, start, end and IsAllDay. A repeating event adds one page entry per
    ''' occurrence that falls in the range.
    ''' </summary>
    Public Sub LoadCalendarEvents(ByVal eLst As List(Of Reminder), Optional ByVal loadHolidays As Boolean = False, Optional ByVal leavefromserver As Boolean = False)
        Dim dArray As New StringBuilder
        Dim wk As New StringBuilder
        Dim cEvent As Reminder
        Dim currentStartDate, currentEndDate As Date
        Dim repeatOption As Short
        Dim sDate As String
        Dim eDate As String
        Dim cName As String = "fc-title"
        Dim sTemp, sType As String
        Dim cEventArray As New List(Of MonthCalendarEvent)
        Dim a1 As Boolean
        Dim bullet As String = " timeevent"
        Dim exclass1 As String = String.Empty
        Dim ctext As String = String.Empty
        Dim scalendarStartDate, scalendarEndDate As Date
        Dim cdatetoday As Date = Now.Date

        Try

            ' Holidays are refreshed only in mode "D" and only when leave settings exist. The list
            ' is cleared first, so it describes only the current range.
            If loadHolidays AndAlso TaskMode = "D" AndAlso _uLeaveSettings IsNot Nothing Then
                _holidayList.Clear()

                ' Dated holidays are kept only inside the range. Yearly holidays are always kept
                ' and placed in a year below.
                Dim holidayList As List(Of HolidaysArgs) = _uLeaveSettings.Calendar.Holidays.Where(Function(r) (ToDateTime(r.HolidayDate) >= _wcStartDate AndAlso ToDateTime(r.HolidayDate) <= _wcEndDate) OrElse r.IsEveryYear).ToList
                For Each hA As HolidaysArgs In holidayList
                    Dim HolidayDate As String
                    If hA.IsEveryYear Then
                        Dim [cdate] As Date = ToDateTime(hA.HolidayDate)
                        ' Yearly holidays go into the year of the range start plus 7 days. A month
                        ' grid starts at most six days before the 1st, so a January grid that
                        ' begins in late December still uses January's year.
                        HolidayDate = ConvertDate(New Date(DateAdd(DateInterval.Day, 7, _wcStartDate).Year, [cdate].Month, [cdate].Day))

                    Else
                        HolidayDate = hA.HolidayDate
                    End If
                    _holidayList.Add(ToDateTime(HolidayDate).Date)
                    ' A holiday day is coloured either way, but with a different script function
                    ' depending on whether the holiday filter is on.
                    If Not IS_HOLIDAY_ENABLED Then
                        Me.WebCalendar.Document.InvokeScript("changedefaultcolorforholiday", New String() {HolidayDate, hA.Name})
                    Else

                        Me.WebCalendar.Document.InvokeScript("changecolorforholiday", New String() {HolidayDate, hA.Name})
                    End If
                Next


            End If


            For Each cEvent In eLst
                sType = String.Empty
                sTemp = String.Empty
                ' Classes are reset for each event, because the previous event may have changed
                ' bullet and exclass1.
                bullet = " timeevent"
                exclass1 = String.Empty

                Dim etype As Short
                Short.TryParse(cEvent.Type, etype)

                ' GetEventDisplayTitle returns the display title, and sTemp is read back after the
                ' call as the starting class text.
                cEvent.Title = ReminderActions.GetEventDisplayTitle(etype, cEvent.Title, cEvent.Details, _taskStatusList, cEvent.CreatedBy, cEvent.TaskStatusID, cEvent.Duration, sTemp, cEvent.RemoteServerID, cEvent.CreatedName)
                ctext = sTemp

                ' Year 1900 marks a missing time. A missing start takes the end, and a missing end
                ' takes the start.
                If cEvent.StartTime.Year = 1900 Then
                    cEvent.StartTime = cEvent.EndTime
                End If

                If cEvent.EndTime.Year = 1900 Then
                    cEvent.EndTime = cEvent.StartTime
                End If

                Dim edit_permission As Boolean = False
                Dim selfApprovalStatus As Boolean = False

                ' Application events skip the permission check and keep edit_permission False.
                ' Self-approval means the creator is also the organizer.
                If etype <> MODULE_APPS Then
                    'applications not supported edit
                    edit_permission = ReminderActions.HavePermissionToEdit(cEvent.Organizer, cEvent.CreatedBy, ConvertTypeToSource(etype), cEvent.ModuleID, cEvent.UserRole, cEvent.OriginatedBy, "", cEvent.LastModifiedBy, 0, cEvent.IsApprovalRequested)

                    selfApprovalStatus = cEvent.CreatedBy = cEvent.Organizer
                End If

                ' Repeat "0" draws a single entry from the event's own times. Any other value goes
                ' to the occurrence expansion below.
                If cEvent.Repeat = "0" Then
                    currentStartDate = cEvent.StartTime
                    currentEndDate = cEvent.EndTime
                    ' Timed events send exact start and end. An event starting at midnight sends a
                    ' date-only start and a full date-time end.
                    If currentStartDate.Hour > 0 OrElse currentStartDate.Minute > 0 Then
                        sDate = ConvertExactDate(currentStartDate)
                        eDate = ConvertExactDate(currentEndDate)
                    Else
                        sDate = ConvertDate(currentStartDate)
                        eDate = ConvertFullDateTime(currentEndDate)
                    End If

                    Dim sameday As Boolean = currentStartDate.Date = currentEndDate.Date

                    Select Case etype
                        Case MODULE_TASK
                            exclass1 = exclass1 & " taskcolor"
                            ' Events that are neither all-day nor timed within one day lose the
                            ' timed bullet, and the ones starting at midnight become all-day. For
                            ' example, 10:00–11:00 on one day keeps the bullet; 10:00 to the next
                            ' day loses it and is not all-day; 00:00 to the next day becomes
                            ' all-day.
                            If Not cEvent.IsAllDay AndAlso Not ((cEvent.StartTime.Hour <> 0 OrElse cEvent.StartTime.Minute <> 0) AndAlso sameday) Then
                                If cEvent.StartTime.Hour = 0 AndAlso cEvent.StartTime.Minute = 0 Then
                                    cEvent.IsAllDay = True
                                End If
                                bullet = String.Empty
                            End If

                        Case MODULE_MEETING
                            exclass1 = exclass1 & " meetingcolor"
                            If Not cEvent.IsAllDay AndAlso Not ((cEvent.StartTime.Hour <> 0 OrElse cEvent.StartTime.Minute <> 0) AndAlso sameday) Then
                                If cEvent.StartTime.Hour = 0 AndAlso cEvent.StartTime.Minute = 0 Then
                                    cEvent.IsAllDay = True
                                End If
                                bullet = String.Empty
                            End If

                        Case MODULE_LEAVE

                            ' Duration 2 marks full leave, drawn as an all-day bar with no bullet
                            ' and no bullet class. Other durations stay not all-day with the
                            ' time-off colour.
                            cEvent.IsAllDay = False
                            If cEvent.Duration = 2 Then
                                exclass1 = exclass1 & " leavecolor"
                                cEvent.IsAllDay = True
                                exclass1 = String.Empty
                                bullet = String.Empty

                                ' Half-day labels come from the hours. Start hour 9 means first
                                ' half. Any other positive start hour means second half, prefixed
                                ' "Start " when the leave spans several days. A multi-day leave
                                ' ending at hour 9 adds "End 1st Half".
                                If cEvent.StartTime.Hour > 0 OrElse cEvent.EndTime.Hour > 0 Then
                                    If cEvent.StartTime.Hour > 0 Then
                                        If cEvent.StartTime.Hour = 9 Then
                                            cEvent.Title = String.Format("{0}, 1st Half", cEvent.Title)
                                            ctext = ctext & " fc-firsthalf"
                                        Else
                                            cEvent.Title = String.Format("{0}, {1}2nd Half", cEvent.Title, IIf(cEvent.StartTime.Date <> cEvent.EndTime.Date, "Start ", ""))
                                            ctext = ctext & " fc-secondhalf"
                                        End If
                                    End If

                                    If cEvent.StartTime.Date <> cEvent.EndTime.Date AndAlso cEvent.EndTime.Hour = 9 Then
                                        cEvent.Title = String.Format("{0}, End 1st Half", cEvent.Title)
                                        ctext = ctext & " fc-firsthalf"
                                    End If
                                End If
                                ' After labelling, the dates are resent as whole days, so a
                                ' half-day leave still fills its day cell.
                                sDate = ConvertDate(currentStartDate)
                                eDate = ConvertFullDateTime(currentEndDate)


                            Else
                                exclass1 = exclass1 & " timeoffcolor"

                            End If

                        Case Else
                            exclass1 = exclass1 & " remindercolor"
                            ' Reminders follow the same all-day rule as tasks and meetings, and
                            ' also lose their colour class when drawn as a bar.
                            If Not cEvent.IsAllDay AndAlso Not ((cEvent.StartTime.Hour <> 0 OrElse cEvent.StartTime.Minute <> 0) AndAlso sameday) Then
                                If cEvent.StartTime.Hour = 0 AndAlso cEvent.StartTime.Minute = 0 Then
                                    cEvent.IsAllDay = True
                                End If
                                bullet = String.Empty
                                exclass1 = String.Empty
                            End If

                    End Select

                    ' An event is marked past only when both start and end fall before today's
                    ' midnight, so an event that ended earlier today is not.
                    If currentStartDate < cdatetoday AndAlso currentEndDate < cdatetoday Then
                        ctext = ctext & " fc-past-event"
                    End If
                    ' The finished class depends on IsFinishedEvent. ModuleID is passed as its
                    ' percentageCompleted argument, and a closed task status always forces
                    ' finished.
                    cName = IIf(IsFinishedEvent(cEvent.ReminderID, etype, Now, currentStartDate, currentEndDate, cEvent.Repeat.Equals("1"), cEvent.ModuleID, cEvent.Duration), "fc-title finished", "")

                    If IsTaskClosedStatus(etype, cEvent.TaskStatusID) Then
                        cName = "fc-title finished"
                    End If

                    ' Leave status classes come from ModuleID and are skipped for server leave
                    ' batches.
                    If Not leavefromserver Then
                        sType = GetLeaveExtraBgClass(etype, cEvent.ModuleID)
                    End If
                    ctext = ctext & sType
                    ' A remaining bullet gets the status class too, so the bullet and the
                    ' background show the same status.
                    If Not String.IsNullOrEmpty(bullet) Then
                        bullet = " " & sType & bullet
                    End If
                    Dim eventid As String = cEvent.ReminderID
                    Dim eventKey As String
                    ' Application events are identified by their Key. Their application name
                    ' becomes a background class when all-day, or a "<name>color" bullet class
                    ' otherwise. They can never be edited.
                    If etype = MODULE_APPS Then
                        eventid = cEvent.Key
                        eventKey = eventid

                        If Not String.IsNullOrEmpty(cEvent.Application) AndAlso cEvent.IsAllDay Then
                            ctext = ctext & " " & cEvent.Application

                        Else
                            exclass1 = exclass1 & " " & cEvent.Application & "color"
                        End If
                        edit_permission = False
                    Else
                        eventKey = ToMeetingKey(cEvent.ReminderID, ConvertTypeToSource(etype), cEvent.RemoteServerID)

                    End If
                    ' The holiday match uses the start date only, against _holidayList from the
                    ' last load that included holidays.
                    If IS_HOLIDAY_ENABLED AndAlso _holidayList.Count > 0 Then
                        If _holidayList.Contains(cEvent.StartTime.Date) Then
                            ctext = ctext & " holiday-event"
                        End If
                    End If
                    ' One page entry per single event; id is the combined key and eid the raw id.
                    cEventArray.Add(New MonthCalendarEvent With {.id = eventKey, .type = CStr(etype), .title = cEvent.Title, .start = sDate, .end = eDate, .cname = cName, .bgclass = ctext & bullet,
                         .bulletclass = exclass1, .allDay = cEvent.IsAllDay, .created_by = cEvent.CreatedBy, .rsid = cEvent.RemoteServerID, .eid = eventid, .permission = CBit(edit_permission), .selfapproval = CBit(selfApprovalStatus)})

                Else
                    'Repeat Event format
                    'Ignore time if current event date is greater than weekdate(_wcStartDate,_wcendDate)
                    currentStartDate = _wcStartDate.Date
                    ' Expansion starts at the later of the range start and the event's first day,
                    ' and stops at the range end.
                    currentEndDate = _wcEndDate.Date

                    If currentStartDate < cEvent.StartTime.Date Then
                        currentStartDate = cEvent.StartTime.Date
                    End If


                    ' An unreadable repeat option parses to 0 and falls into the default step of
                    ' one day.
                    Short.TryParse(cEvent.Repeat_option, repeatOption)
                    While currentStartDate <= currentEndDate
                        ctext = sTemp
                        bullet = " timeevent"
                        exclass1 = String.Empty
                        sType = String.Empty
                        ' For each candidate day, GetConvertedDates works out the occurrence's
                        ' start and end. Occurrences whose start falls outside the range are built
                        ' but not added.
                        ReminderActions.GetConvertedDates(repeatOption, currentStartDate, cEvent.StartTime, cEvent.EndTime, scalendarStartDate, scalendarEndDate, True)

                        a1 = True
                        If scalendarStartDate.Date < _wcStartDate OrElse scalendarStartDate.Date > _wcEndDate Then
                            a1 = False
                        End If

                        'scalendarStartDate and scalendarEndDate datetime format
                        Select Case repeatOption
                            ' The candidate day advances by the repeat step: one day, one week,
                            ' one month or one year. A weekly event whose first day is before a
                            ' 42-day grid takes six passes.
                            Case RepeatOptions.Day
                                currentStartDate = currentStartDate.AddDays(1)
                            Case RepeatOptions.Weekday
                                currentStartDate = currentStartDate.AddDays(1)
                                ' Weekday repeats skip days with no working days according to the
                                ' leave calendar. This reads _uLeaveSettings.Calendar, so without
                                ' leave settings no day is skipped.
                                If _uLeaveSettings IsNot Nothing AndAlso LeaveActions.Weekdays(_uLeaveSettings.Calendar, scalendarStartDate, scalendarStartDate, False, False, #1/1/1900#, #1/1/1900#) = 0 Then
                                    a1 = False
                                End If
                            Case RepeatOptions.Week
                                currentStartDate = currentStartDate.AddDays(7)
                            Case RepeatOptions.Month
                                currentStartDate = currentStartDate.AddMonths(1)
                            Case RepeatOptions.Year
                                currentStartDate = currentStartDate.AddYears(1)
                            Case Else
                                currentStartDate = currentStartDate.AddDays(1)
                        End Select

                        ' Each occurrence gets its own finished state, status class and past
                        ' check, using the occurrence dates rather than the event's first dates.
                        If a1 Then
                            cName = IIf(IsFinishedEvent(cEvent.ReminderID, etype, Now, scalendarStartDate, scalendarEndDate, cEvent.Repeat, cEvent.ModuleID, cEvent.Duration), "fc-title finished", "")
                            If IsTaskClosedStatus(etype, cEvent.TaskStatusID) Then
                                cName = "fc-title finished"
                            End If
                            ctext = ctext & GetLeaveExtraBgClass(etype, cEvent.ModuleID)
                            sDate = ConvertExactDate(scalendarStartDate)
                            eDate = ConvertExactDate(scalendarEndDate)
                            ' A timed occurrence within one day gets a type bullet class. A
                            ' multi-day or midnight occurrence drops the bullet, and the midnight
                            ' one becomes all-day with date-only formatting.
                            If scalendarStartDate.Date = scalendarEndDate.Date AndAlso (scalendarStartDate.Hour > 0 OrElse scalendarStartDate.Minute > 0) Then
                                cEvent.IsAllDay = False
                                exclass1 = exclass1 & ReminderActions.GetEventBulletClass(etype)
                            Else
                                If scalendarStartDate.Hour = 0 AndAlso scalendarStartDate.Minute = 0 Then
                                    cEvent.IsAllDay = True
                                    sDate = ConvertDate(scalendarStartDate)
                                    eDate = ConvertFullDateTime(scalendarEndDate)
                                End If
                                bullet = String.Empty
                            End If


                            If IS_HOLIDAY_ENABLED AndAlso _holidayList.Count > 0 Then
                                If _holidayList.Contains(scalendarStartDate.Date) Then
                                    ctext = ctext & " holiday-event"
                                End If
                            End If

                            ' Every occurrence of one event uses the same page key and eid.
                            Dim eventkey As String = ToMeetingKey(cEvent.ReminderID, ConvertTypeToSource(etype), cEvent.RemoteServerID)
                            If scalendarStartDate < cdatetoday AndAlso scalendarEndDate < cdatetoday Then
                                ctext = ctext & " fc-past-event"
                            End If

                            cEventArray.Add(New MonthCalendarEvent With {.id = eventkey, .type = CStr(etype), .title = cEvent.Title, .start = sDate, .end = eDate, .cname = cName, .bgclass = ctext & bullet, .bulletclass = exclass1, .allDay = cEvent.IsAllDay,
                            .created_by = cEvent.CreatedBy, .rsid = cEvent.RemoteServerID, .eid = cEvent.ReminderID, .permission = CBit(edit_permission), .selfapproval = CBit(selfApprovalStatus)})

                        End If
                    End While
                End If

            Next

            ' Non-working day names are sent on every call, lowercased, together with "T" or "F"
            ' taken from the first letter of the holiday flag in upper case.
            If _uLeaveSettings IsNot Nothing AndAlso _uLeaveSettings.Calendar IsNot Nothing AndAlso _uLeaveSettings.Calendar.NonWorkingDays IsNot Nothing AndAlso _uLeaveSettings.Calendar.NonWorkingDays.Count > 0 Then
                'mark non working days as holiday
                For Each w As String In _uLeaveSettings.Calendar.NonWorkingDays

                    Me.WebCalendar.Document.InvokeScript("changecolorfornonworkingdays", New String() {w.ToLower, IS_HOLIDAY_ENABLED.ToString.ToUpper.Substring(0, 1)})
                Next
            End If


            ' Every collected entry goes to the page in a single addallevents call. Nothing is
            ' sent when no entry was built.
            If cEventArray.Count > 0 Then

                Dim repb As String = ToObjectToString(cEventArray)
                Me.WebCalendar.Document.InvokeScript("addallevents", New String() {repb})


            End If

            cEventArray = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function IsTaskClosedStatus(ByVal eType As Short, ByVal taskStatusID As Long) As Boolean
        Try
            ' Without a status list no event counts as closed.
            If _taskStatusList Is Nothing Then Return False

            Select Case eType
                Case MODULE_TASK, 9
                    ' Only task types (MODULE_TASK and 9) are checked. A status counts when its
                    ' source, its id and IsClosed all match.
                    Return _taskStatusList.Where(Function(s) s.Source = ConvertTypeToSource(eType) AndAlso s.TaskStatusId = taskStatusID AndAlso s.IsClosed).Count > 0

                Case Else
                    Return False

            End Select


        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    Private Function IsFinishedEvent(ByVal eventid As Long, ByVal eventType As Short, ByVal currentDate As DateTime, ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal isRepeat As Boolean, Optional ByVal percentageCompleted As Long? = 0, Optional ByVal duration As Long? = 0) As Boolean
        Dim isFinished As Boolean
        Try
            ' Tasks are never marked finished here; their closed state comes from
            ' IsTaskClosedStatus instead.
            If eventType = MODULE_TASK OrElse eventType = 9 Then Return isFinished
            ' With a real end, the event is finished only when the end has a time of day and has
            ' passed. An end at midnight never finishes through this branch.
            If endTime.Year > 1900 Then
                If (endTime.Hour > 0 OrElse endTime.Minute > 0) AndAlso endTime < Now Then
                    isFinished = True
                End If
            ElseIf startTime.Year > 0 Then
                ' Without a real end, a timed start that has passed marks the event finished.
                If startTime.Hour > 0 OrElse startTime.Minute > 0 Then
                    If startTime < Now AndAlso startTime.Date <= Now.Date Then isFinished = True
                End If
            End If

            ' Leave replaces the result above. Status 1 or 2: time off (duration 1) finishes when
            ' its end has passed, and full leave (duration 2) when its end date is before today.
            ' Status 3 is always finished, and any other status never is.
            If eventType = MODULE_LEAVE Then
                isFinished = False

                Select Case percentageCompleted
                    Case 1, 2
                        If duration = 1 Then
                            If endTime < Now Then isFinished = True
                        ElseIf duration = 2 Then
                            If endTime.Date < Now.Date Then isFinished = True
                        End If
                    Case 3
                        isFinished = True
                End Select
            End If
            Return isFinished
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function GetLeaveExtraBgClass(ByVal eventType As Short, ByVal percentageCompleted As Long?) As String
        Try
            Dim result As String = String.Empty

            ' ModuleID maps to a class for leave only: 1 approved, 2 declined, 3 cancelled. The
            ' leading space lets the result be appended to other classes directly.
            If eventType = MODULE_LEAVE Then
                Select Case percentageCompleted
                    Case 1
                        result = " approved"
                    Case 2
                        result = " declined"
                    Case 3
                        result = " cancelled"
                End Select
            End If

            Return result
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub AddNewEvent(ByVal cEvent As Reminder)
        Dim cevents As List(Of Reminder)
        Try
            ' The event is dropped when its type's filter is off. Leave is split by Duration: 2
            ' needs the leave flag and 1 needs the time-off flag.
            Select Case cEvent.Type
                Case MODULE_MEETING
                    If Not IS_MEETING_ENABLED Then Exit Sub
                Case MODULE_TASK, 9
                    If Not IS_TASK_ENABLED Then Exit Sub
                Case MODULE_LEAVE
                    If Not IS_LEAVE_ENABLED AndAlso Not IS_TIMEOFF_ENABLED Then Exit Sub
                    If (Not IS_LEAVE_ENABLED AndAlso cEvent.Duration = 2) OrElse (Not IS_TIMEOFF_ENABLED AndAlso cEvent.Duration = 1) Then Exit Sub
                Case Else
                    If Not IS_REMINDER_ENABLED Then Exit Sub
            End Select

            ' IsValidEvent checks scope, hold status and range, and also fixes 1900 dates and
            ' SortTime before drawing.
            If Not IsValidEvent(cEvent) Then Exit Sub
            cevents = New List(Of Reminder)
            cevents.Add(cEvent)
            ' Drawn without holidays, so the single event is matched against _holidayList from the
            ' last full load.
            LoadCalendarEvents(cevents)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OnUserSignOff(ByVal u As UserInfo)
        Try
            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Try
                                                     ' Only the signed-in user's own sign-off closes the
                                                     ' calendar. Exit sets _exit, so the close is not
                                                     ' turned into a hide.
                                                     If u.Key = UserServices.GetCurrentUser.Key Then
                                                         ShowCalendarTrayIcon(False)
                                                         mnuExit.PerformClick()
                                                     End If
                                                 Catch ex As Exception
                                                     LogData("OnUserSignOff", ex)
                                                 End Try
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnThemeChange()
        Try
            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Try
                                                     ' Another stylesheet is added at the end of the
                                                     ' sheet list on each theme change, so the latest
                                                     ' rules take precedence.
                                                     AppendStyleSheet(Me.WebCalendar)
                                                     SetBackgroundColor()
                                                     Me.WebCalendar.Document.InvokeScript("changecustomscrollbartheme", New String() {GetCustomScrollbarTheme()})
                                                 Catch ex As Exception
                                                     LogData("OnThemeChange", ex)
                                                 End Try

                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetBackgroundColor()
        Try
            Me.SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR, Template.INACTIVE_BG_COLOR, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLeaveUserSettings(leaveSettings As UserLeaveSettings, needRefresh As Boolean, remoteServerID As Long)
        Try
            ' Settings pushed for a remote server, or without a refresh request, are ignored. This
            ' only reloads the settings; it does not redraw the calendar.
            If Me.IsDisposed OrElse Not needRefresh OrElse remoteServerID > 0 Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 LoadLeaveSettings()
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            If wBrowser.IsDisposed Then Exit Sub
            If wBrowser.Document Is Nothing Then Exit Sub
            Dim sCSSClass As String = String.Empty
            If IS_DARK_THEME Then
                sCSSClass = "dark-theme"
            End If
            ' The body class becomes "dark-theme" or is cleared, so page CSS can switch on it.
            wBrowser.Document.InvokeScript("setbodyclassname", New String() {sCSSClass})

            Dim doc As mshtml.IHTMLDocument = DirectCast(wBrowser.Document.DomDocument, mshtml.IHTMLDocument)
            ' The new sheet is appended last so its rules follow the base styles added at index 0
            ' in AssignStyleSheet. In the light theme it is left empty.
            Dim style As mshtml.IHTMLStyleSheet = DirectCast(doc.createStyleSheet("", doc.styleSheets.length), mshtml.IHTMLStyleSheet)
            If IS_DARK_THEME Then
                style.cssText = HtmlHelperMonth.GetMonthlyDarkThemeCss
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function WebCalendar_MouseDoubleClick(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try

        Catch ex As Exception

        End Try

    End Function

    Private Sub WebCalendar_mousedown(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            ' Only the right button (2) records the point where the context menus open.
            If pEvtObj.button <> 2 Then Exit Sub
            _xPoint = pEvtObj.clientX
            _yPoint = pEvtObj.clientY

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub BrowserControlDocumentWrite()
        Try
            ' The page is written only when the browser has no document yet, so repeated calls
            ' keep the existing page and its events.
            If Me.WebCalendar.Document Is Nothing Then
                Dim hText As String
                hText = String.Format("<html><body>{0}</body></html>", GetCalendarHtml())
                ' The blank page gives a document at once; a DocumentText load would later replace
                ' the written page.
                Me.WebCalendar.Navigate("about:blank")
                Me.WebCalendar.Document.Write(hText)
            End If

            ' The scripting object is attached only once. The generated HTML calls it through
            ' window.external.
            If Me.WebCalendar.ObjectForScripting Is Nothing Then
                Me.WebCalendar.ObjectForScripting = _calendarScript
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function GetCalendarHtml()
        Try
            Dim otask As New OTProjectTask
            Dim t As New StringBuilder
            Dim rooms As List(Of ChatRoomInfo) = UserServices.GetChatRooms
            ' Chat rooms are listed in name order after the fixed My and All entries.
            rooms = rooms.OrderBy(Function(c) c.ChatRoomName).ToList
            Dim tc As List(Of OTTaskCountArgs) = otask.GetProjectMeetingCount(OTDB, UserServices.GetCurrentUserID, "")
            Dim mytaskCount As String = "", alltaskCount As String = ""
            Dim taskCount As Long, reminder As Long = Me.OMDB.GetActiveReminderCount(UserServices.GetCurrentUserID)
            Dim b As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("dot_vertical_b", "dot_vertical_g"), GetTemplateValue("dot_vertical_b.png", "dot_vertical_g.png"), True)

            For Each cTask As OTTaskCountArgs In tc
                ' Each count adds the active reminder count to the task count. For example, 3
                ' tasks and 2 reminders show " (5)". A total of zero shows no number.
                taskCount = cTask.Count + reminder
                Select Case cTask.Type
                    Case "M"
                        If taskCount > 0 Then mytaskCount = String.Format(" ({0})", taskCount)
                    Case "A"
                        If taskCount > 0 Then alltaskCount = String.Format(" ({0})", taskCount)

                End Select
            Next

            Dim leaveManagementImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.leave_management_18, "leave_management_18.png", True)
            Dim settingsImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.settings_18, "settings_18.png", True)
            Dim addImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.add_22, "add_22.png", True)
            Dim plusImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_g_18, "plus_g_18.png", True)
            Dim plusBImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_b_18, "plus_b_18.png", True)
            Dim arrowDownImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_down, "arrow_down.png", True)
            Dim arrowDownBImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_down_b, "arrow_down_b.png", True)
            Dim arrowUpImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_up, "arrow_up.png", True)
            Dim arrowUpBImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_up_b, "arrow_up_b.png", True)
            Dim loadingImgPath As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"), True)

            With t
                .Append("<div id='leftcontainer' class='split leftcontainer'>")
                .Append("<div class='control-box noborder' onclick=""focustocontrol('cbochatroom')"">")

                .Append("<select tabindex='1' class='form-control action-select dropdown' id='cbochatroom' onchange='selectchatroom(this)'>")
                .AppendFormat("<option value='{0}'>{2}{1}</option>", "M", mytaskCount, ChangeLanguageForText("My"))
                .AppendFormat("<option value='{0}'>{2}{1}</option>", "A", alltaskCount, ChangeLanguageForText("All"))

                For Each r As ChatRoomInfo In rooms
                    ' Room keys and names are HTML-encoded, because both are placed inside the
                    ' option markup.
                    .AppendFormat("<option value='{0}'>{1}</option>", System.Net.WebUtility.HtmlEncode(r.ChatRoomKey), System.Net.WebUtility.HtmlEncode(r.ChatRoomName))
                Next
                .Append("</select>")
                .Append("</div>") 'end control box


                ' The Tasks filter appears only when the host has tasks enabled. The other filter
                ' boxes are always written and start checked.
                If PHost.IsTaskEnabled Then
                    .Append("<div class='control-box-task noborder task' onclick=""raisecheckboxchangeevent('chktask');"">")
                    .Append("<input tabindex='2' type='checkbox' class='checktasks' id='chktask' onclick='event.stopPropagation();' onchange='taskchange(this)' checked>")
                    .AppendFormat("<label class='taskcaption'>{0}</label>", ChangeLanguageForText("Tasks"))

                    .Append("</div>")
                End If


                .Append("<div class='control-box-task noborder meeting' onclick=""raisecheckboxchangeevent('chkmeeting');"">")
                .Append("<input tabindex='3' type='checkbox' class='checktasks' id='chkmeeting' onclick='event.stopPropagation();' onchange='meetingchange(this)' checked>")
                .AppendFormat("<label class='taskcaption'>{0}</label>", ChangeLanguageForText("Meeting"))
                .Append("</div>")


                .Append("<div class='control-box-task noborder reminder' onclick=""raisecheckboxchangeevent('chkreminder');"">")
                .Append("<input tabindex='4' type='checkbox' class='checktasks' id='chkreminder' onclick='event.stopPropagation();' onchange='reminderchange(this)' checked>")
                .AppendFormat("<label class='taskcaption' >{0}</label>", ChangeLanguageForText("Reminder"))

                .Append("</div>")

                .Append("<div class='control-box-task noborder leave' onclick=""raisecheckboxchangeevent('chkleave');"">")
                .Append("<input tabindex='5' type='checkbox' class='checktasks' id='chkleave' onclick='event.stopPropagation();' onchange='leavechange(this)' checked>")
                .AppendFormat("<label class='taskcaption'>{0}</label>", ChangeLanguageForText("Leave"))

                .Append("</div>")

                .Append("<div class='control-box-task noborder timeoff' onclick=""raisecheckboxchangeevent('chktimeoff');"">")
                .Append("<input tabindex='5' type='checkbox' class='checktasks' id='chktimeoff' onclick='event.stopPropagation();' onchange='timeoffchange(this)' checked>")
                .AppendFormat("<label class='taskcaption'>{0}</label>", ChangeLanguageForText("Time Off"))

                .Append("</div>")

                .Append("<div class='control-box-task noborder holiday' onclick=""raisecheckboxchangeevent('chkholiday');"">")
                .Append("<input tabindex='6' type='checkbox' class='checktasks' id='chkholiday' onclick='event.stopPropagation();' onchange='holidaychange(this)' checked>")
                .AppendFormat("<label class='taskcaption'>{0}</label>", ChangeLanguageForText("Holiday"))

                ' The arrow that opens the holiday list appears only when leave settings contain
                ' at least one holiday.
                If _uLeaveSettings IsNot Nothing AndAlso _uLeaveSettings.Calendar IsNot Nothing AndAlso _uLeaveSettings.Calendar.Holidays.Count > 0 Then
                    .Append("<span class='holiday-arrow' onclick='event.stopPropagation(); toggleholidays(this);'></span>")
                End If

                .Append("</div>")

                .Append("<div id='holiday-list' style='display:none;'>")
                .Append("</div>")

                .Append("<div class='other-calendars'>")
                .Append("<div class='sub-header'>")
                .AppendFormat("{0}", ChangeLanguageForText("Other Calendars"))
                ' The window.external handlers in this markup reach this form through the
                ' scripting object.
                .Append("<span class='oc-add' onclick=""window.external.AddOtherCalendar('');""></span>")
                .Append("</div>") 'end subheader

                .Append("<div id='other-calendars-holder'>")
                .Append("</div>")

                .Append("</div>") 'end other calendar


                .Append("</div>") 'end left

                .Append("<div id='bottom-settings' class='left-bottom'>")
                .Append("<div class='left-bottom-add'>")
                .AppendFormat("<span class='lb-add' onclick='window.external.OpenNewMeetingInCalendarMonthView();' title='{0}'></span>", ChangeLanguageForText("New Event"))
                .Append("</div>") 'end left-bottom-add
                .Append("<ul>")


                .Append("<li id='leave-management' onclick='window.external.ShowLeaveManagement();'>")
                .AppendFormat("<span class='img-cover'></span> {0}", ChangeLanguageForText("Leave Management"))
                .Append("<div id='leave-badge' class='tab-badge tab-badge-new'><div class='tab-badge-num'></div></div>")
                .Append("</li>")

                .Append("<li id='le-settings' onclick='window.external.ShowCalendarSettings();'>")
                .AppendFormat("<span class='img-cover'></span> {0}", ChangeLanguageForText("Settings"))
                .Append("</li>")


                .Append("</ul>")
                .Append("</div>") 'end left-bottom


                .Append("<div class='split rightcontainer'>")
                ' This overlay is what ShowCalendarLoading and HideCalendarLoading toggle.
                .AppendFormat("<div id='calendar-loading' class='calendar-loading'><img src='{0}' /></div>", loadingImgPath)
                .Append("<div class='ui container'>")
                .Append("<div class='ui grid'>")
                .Append("<div class='ui sixteen column'>")
                .Append("<div class='fc fc-unthemed fc-ltr' id='calendar'>")

                .Append("</div>") 'end fc
                .Append("</div>") 'end column
                .Append("</div>") 'end grid
                .Append("</div>") 'end container
                .Append("</div>") ' end rightcontainer

                .Append("<div class='separate-window'>")
                .AppendFormat("<button id='btnshownewwindow' type='button' class='fc-sepwin-button fc-button fc-state-Default fc-corner-left fc-corner-right' onmouseover='addhoverclass(this, 1)' onmouseout='addhoverclass(this, 0)' onclick='showinnewwindow(this);'  title='{0}'><span class='ic-popout'></span><span class='ic-popin'></span></button>", ChangeLanguageForText("Show in new window"))
                .Append("</div>") 'end separate window
                .AppendFormat("<div class='more-settings' title='{0}' onclick='window.external.ShowMoreSettings();'></div>", ChangeLanguageForText("More"))

            End With

            Return t.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
        ' On failure the page body is written empty.
        Return ""
    End Function

    Private Sub PrintHtml()
        Try
            Console.WriteLine(Me.WebCalendar.Document.Body.InnerHtml)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub AssignStyleSheet()
        Try
            ' Base styles go in at index 0, so the theme sheet added later by AppendStyleSheet
            ' follows them. The calendar script is then appended to the head.
            CType(DirectCast(Me.WebCalendar.Document.DomDocument, mshtml.IHTMLDocument).createStyleSheet("", 0), mshtml.IHTMLStyleSheet).cssText = GetCustomScrollbarMinCSS() + vbNewLine + HtmlHelperMonth.GetCalendarMonthStyles()
            Dim hs As HtmlElement = Me.WebCalendar.Document.GetElementsByTagName("head")(0)
            Dim hs1 As HtmlElement = Me.WebCalendar.Document.CreateElement("script")
            Dim domEle As mshtml.IHTMLScriptElement = CType(hs1.DomElement, mshtml.IHTMLScriptElement)
            domEle.text = HtmlHelperMonth.GetCalendarMonthViewJS + vbNewLine + GetCustomScrollbarJS(False)
            hs.AppendChild(hs1)

            AppendStyleSheet(WebCalendar)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub Init()
        Try
            Dim otSetting As New OTSettings
            Dim selectedKey As String = otSetting.GetSettingValue(OTDB, "calendar_selected_menu_key")

            ' Without a saved selection the calendar opens on My ("M").
            If String.IsNullOrEmpty(selectedKey) Then selectedKey = "M"

            Dim pMode As String
            ' The two built-in keys use mode "D". Any other saved key is taken as a chat room key
            ' with mode "C".
            If selectedKey = "M" OrElse selectedKey = "A" Then
                pMode = "D"
            Else
                pMode = "C"
            End If
            SetProjectModeAndKey(pMode, selectedKey)

            ' The combo is set and calendarready is called before the flags and events are pushed,
            ' so the page is ready to take them.
            Me.WebCalendar.Document.InvokeScript("setvaluetochatroom", New String() {selectedKey})
            Me.WebCalendar.Document.InvokeScript("calendarready", New String() {GetCustomScrollbarTheme()})
            LoadDefaultSettings()
            LoadCalendarEvents()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowCalendarLoading()
        Try
            ' Both loading calls do nothing while the browser is disposed or has no document.
            If Not Me.WebCalendar.IsDisposed AndAlso Me.WebCalendar.Document IsNot Nothing Then
                Me.WebCalendar.Document.InvokeScript("showcalendarloading")
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub HideCalendarLoading()
        Try
            If Not Me.WebCalendar.IsDisposed AndAlso Me.WebCalendar.Document IsNot Nothing Then
                Me.WebCalendar.Document.InvokeScript("hidecalendarloading")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CalendarMonthView_ClientSizeChanged(sender As Object, e As EventArgs) Handles Me.ClientSizeChanged
        Try
            If Not Me.WebCalendar.IsDisposed AndAlso Me.WebCalendar.Document IsNot Nothing Then
                ' The page is told about size changes so its layout can follow the form.
                Me.WebCalendar.Document.InvokeScript("windowresize")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub NewMeetingClick()
        Try

            PHost.SetCalendarMonthView(True)
            ' The new meeting opens on _currentDate, which day clicks and OpenNewEventMonthView
            ' set.
            ReminderActions.OpenMeeting(0, MODULE_MEETING, TaskMode, TaskKey, False, ConvertDate(_currentDate), Nothing, True, 0, 0, "", 0, "", False, Nothing, 0)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuNewMeeting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewEvent.Click
        Try

            PHost.SetCalendarMonthView(True)
            NewMeetingClick()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DuplicateMeeting()
        Try
            ' CLng throws for a non-numeric ID such as an application row key, and the exception
            ' is logged; the menu already hides duplicate for applications.
            ReminderActions.DuplicateMeeting(CLng(_currentEventID), _currentEventType, "", "", True, "", Nothing, _currentRemoteServerID)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub EditMeeting()
        Try

            PHost.SetCalendarMonthView(True)
            Dim meetingID As Long
            Dim applicationRowKey As String = String.Empty

            ' Applications are opened by row key with meeting ID -1. Other types parse the ID, and
            ' an unreadable ID gives 0.
            If _currentEventType = MODULE_APPS Then
                meetingID = -1
                applicationRowKey = _currentEventID
            Else
                Long.TryParse(_currentEventID, meetingID)
            End If

            ReminderActions.OpenMeeting(meetingID, _currentEventType, TaskMode, TaskKey, True, "", Nothing, True, 0, 0, applicationRowKey, _currentRemoteServerID, "", False, Nothing, 0)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuEditMeeting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenEvent.Click
        EditMeeting()
    End Sub
    Private Sub munDeleteMeeting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteEvent.Click
        Try
            Dim mID As Long
            ' An unreadable ID parses to 0, and DeleteEventMeeting then does nothing.
            Long.TryParse(_currentEventID, mID)
            ' The type chooses the source code: "mt" meeting, "le" leave, "ot" type 9, "" task.
            ' All other types are deleted as local reminders.
            Select Case _currentEventType
                Case MODULE_MEETING
                    DeleteEventMeeting(mID, "mt")
                Case MODULE_LEAVE
                    DeleteEventMeeting(mID, "le")
                Case 9
                    DeleteEventMeeting(mID, "ot")
                Case MODULE_TASK
                    DeleteEventMeeting(mID, String.Empty)
                Case Else
                    DeleteReminder()
            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DeleteReminder()
        Dim msg As New Bitmap(1, 1)
        Try
            ' The text ID is converted to Long implicitly. A non-numeric ID throws and the
            ' exception is logged.
            Dim eventID As Long = _currentEventID
            Dim selectedReminder As Reminder = Me.OMDB.GetReminder(eventID)
            ' When the ID finds nothing, the reminder is looked up by the current event title.
            ' With no title or no match, nothing is deleted.
            If selectedReminder Is Nothing Then
                Dim eventTitle As String = _currentEventTitle
                If Not String.IsNullOrEmpty(eventTitle) Then
                    selectedReminder = Me.OMDB.GetReminderforValue(UserServices.GetCurrentUserID, eventTitle)
                    If selectedReminder Is Nothing Then Exit Sub
                Else
                    Exit Sub
                End If
            End If

            If MsgBox(ChangeLanguageForText("Are you sure to delete this event?"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, PRODUCT_NAME) <> MsgBoxResult.Yes Then Exit Sub



            ' The local row is deleted before the notes sync and before the page entry is removed.
            Me.OMDB.DeleteReminder(UserServices.GetCurrentUserID, selectedReminder.Key, selectedReminder.ReminderID)
            selectedReminder = Nothing
            ' A notes sync with the server is started only when PHost.IsAbove1_9_33Server is true.
            If PHost.IsAbove1_9_33Server Then ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PHost, PLUGIN_ID, OM_DB_PATH, -1)

            RemoveCalendarEvent()


        Catch ex As Exception
            LogData(ex)
        Finally
            msg.Dispose()
        End Try
    End Sub

    Private Sub RemoveCalendarEvent()
        Try
            Dim eventID As Long
            Long.TryParse(_currentEventID, eventID)
            RemoveCalendarEvent(eventID, ConvertTypeToSource(_currentEventType), _currentRemoteServerID)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveCalendarEvent(ByVal eventID As Long, ByVal source As String, Optional ByVal remoteServerID As Long = 0)
        Try

            Me.WebCalendar.Document.InvokeScript("removecalevent", New String() {ToMeetingKey(eventID, source, remoteServerID)})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DeleteEventMeeting(ByVal meetingID As Long, ByVal source As String)
        Try
            If meetingID <= 0 Then Exit Sub
            Dim otmeetings As New OTProjectTask
            Dim oPTask As OTProjectTaskArgs = otmeetings.GetProjectTask(OTDB, meetingID, source, _currentRemoteServerID)

            If oPTask Is Nothing Then Exit Sub
            Dim userRole As String = (New OTProjectTaskUsers).GetProjectTaskUserRole(OTDB, meetingID, UserServices.GetCurrentUserID, _currentRemoteServerID)
            Dim projectID As Long

            ' Meetings, leave and tasks are checked for permission before the confirmation. "ot"
            ' items skip this check.
            If source = "mt" OrElse source = "le" OrElse source = "" Then
                ' An item in a project whose chat is admin-only, or one the user may not delete by
                ' role, is refused with a message.
                If (oPTask.ProjectID > 0 AndAlso ReminderActions.ValidateAdminOnlyChat(oPTask.ProjectName)) OrElse Not ReminderActions.HavePermissionToDelete(oPTask.AssigneeID, oPTask.CreatedBy, oPTask.Source, oPTask.PercentageComplete, userRole) Then
                    MessageBox.Show(ChangeLanguageForText("Sorry! You don't have permission to delete"), PRODUCT_NAME, MessageBoxButtons.OK)
                    Exit Sub
                End If
            End If

            If MessageBox.Show(ChangeLanguageForText("Are you sure to delete this event?"), PRODUCT_NAME, MessageBoxButtons.YesNo) <> Windows.Forms.DialogResult.Yes Then Exit Sub


            projectID = oPTask.ProjectID
            ' "ot" items are deleted by sending a deletetask message to the Task plugin, and the
            ' page entry is not removed here. Other sources are deleted directly through
            ' I_SYNC_TASK and removed from the page at once.
            If source = "ot" Then
                Dim m As New Message
                m.Id = meetingID
                m.SetAttribute("deletetask", "1")
                m.SetAttribute("source", source)
                m.SetAttribute("projectid", projectID)
                m.Body = oPTask.GroupChatKey
                PHost.SendMessageToMyPlugin("Task", m)

            Else
                I_SYNC_TASK.DeleteTask(OTDB, UserServices.GetCurrentUserID, meetingID, source, projectID, oPTask.GroupChatKey, _currentRemoteServerID)
                RemoveCalendarEvent()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub AddEvents(ByVal eveList As List(Of Reminder))
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CalendarMonthView_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            ' Closing marks the calendar as not stand-alone, hides the tray icon, tells the host
            ' and clears the module's form reference before releasing handlers and panels.
            Me.OMDB.SaveSettingstoDB("CalendarMonthViewStandAlone", False)
            ShowCalendarTrayIcon(False)
            PHost.SetCalendarMonthView(False)
            CALENDAR_MONTH_VIEW_FORM = Nothing
            ClearPanelCointainer()
            RemoveHandlers()
            OtherCalendars.ClearEvents()
            _holidayList = Nothing

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ClearEvents()
        Try
            Me.WebCalendar.Document.InvokeScript("clearevents")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RefreshReminder()
        Try
            ' A full refresh also clears the other calendars. RefreshEventsOnly leaves them in
            ' place.
            ClearEvents()
            OtherCalendars.ClearEvents()
            LoadCalendarEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DelayRefreshEventsOnly()
        Try
            ' Only one pending refresh is kept under this key, so a burst of notifications leads
            ' to a single reload.
            If ToDoIntervalTask.CheckTaskExists("DELAYREFRESHEVENTSONLY") Then
                Return
            End If

            ToDoIntervalTask.Add("DELAYREFRESHEVENTSONLY", AddressOf BeginInvokeRefreshEventsOnly, 1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub BeginInvokeRefreshEventsOnly()
        Try
            ' The scheduled callback may run off the UI thread, so the reload is posted to the
            ' form.
            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub

            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 RefreshEventsOnly()
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OnRefreshReminder(ByVal resultArgNotes As SharedNotesResultArg)
        Try
            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub

            ' The notification's arguments are not used; any refresh notice leads to the same
            ' delayed reload.
            DelayRefreshEventsOnly()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RefreshEventsOnly()
        Try
            ClearEvents()
            LoadCalendarEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuRefreshReminder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefreshReminder.Click
        RefreshReminder()
    End Sub
    Private Sub mnuSyncReminder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSyncReminder.Click
        Try
            ReminderActions.SyncAll()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub CalendarMonthView_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            ' Bounds are saved on every close attempt, including one that only hides the form to
            ' the tray.
            SavePluginSizeLocation()
            ' A user close with the tray option on, and not from Exit, is cancelled and the form
            ' is hidden.
            If e.CloseReason = CloseReason.UserClosing AndAlso Not _exit AndAlso _isLoadEnabled Then
                ShowCalendarTrayIcon(True)
                e.Cancel = True
                Me.Hide()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub NotifyIcon1_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseClick
        Try
            ' A right click is left to the tray context menu assigned in Calendar_Load.
            If e.Button = MouseButtons.Right Then Exit Sub
            ShowCalendarWindow()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowCalendarTrayIcon(ByVal enable As Boolean)
        Try
            NotifyIcon1.Visible = enable
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Declare Function SetFocus Lib "user32.dll" (ByVal hwnd As Integer) As Integer

    Private Declare Function SetWindowPos Lib "user32" ( _
    ByVal hwnd As IntPtr, _
    ByVal hWndInsertAfter As IntPtr, _
    ByVal x As Integer, _
    ByVal y As Integer, _
    ByVal cx As Integer, _
    ByVal cy As Integer, _
    ByVal wFlags As Integer) As Long

    Public Sub ShowCalendarWindow()
        Try

            ' A minimized or hidden form is made visible and restored to the state recorded in
            ' lblMax.Tag: "Max" maximizes, anything else gives normal.
            If Me.WindowState = FormWindowState.Minimized OrElse Not Me.Visible Then
                Me.Visible = True
                If Me.WindowState <> FormWindowState.Maximized Then
                    If Me.lblMax.Tag = "Max" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                Me.Show()
                Me.Activate()
                Me.BringToFront()
                MakeWindowTop(Me.Handle)
                SetFocus(Me.Handle)
            Else
                Me.Activate()
                Me.BringToFront()
                MakeWindowTop(Me.Handle)
                SetFocus(Me.Handle)
            End If
            ' The stored size and location are applied again on every show.
            SetWindowSizeLocation()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetWindowSizeLocation()
        Try
            ' MaximumSize follows the screen working area, which also limits the stored size
            ' applied below.
            Me.MaximumSize = SystemScreenWorkingAreaSize(Me)
            If _windowState.Equals("M") Then

                Me.Location = New Point(0, 0)
                Me.Size = Me.MaximumSize
                Me.WindowState = FormWindowState.Maximized
                Me.lblMax.Tag = "Max"
            Else
                Me.lblMax.Tag = ""

            End If
            ' Stored bounds win when both width and height are positive. Otherwise the form is
            ' centred on the virtual screen: a 1000-pixel form on a 1920-pixel screen gets Left
            ' 460.
            If _width > 0 AndAlso _height > 0 Then
                Me.Width = _width
                Me.Height = _height
                Me.Location = New Point(_left, _top)

            Else
                Me.Left = SystemVirtualScreenWidth() / 2 - Me.Width / 2
                Me.Top = SystemVirtualScreenHeight() / 2 - Me.Height / 2

            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuExit_Click(sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Try
            ' Set before Close so FormClosing does not cancel the close into a hide.
            _exit = True
            Me.Close()
            Me.Dispose(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpen.Click
        Try
            Me.ShowCalendarWindow()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuDuplicateEvent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDuplicateEvent.Click
        DuplicateMeeting()
    End Sub

    Private Sub mnuLoadStartup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLoadStartup.Click
        Try
            ' The check mark is flipped first, and its new value is applied and saved through
            ' SetLoadChange.
            mnuLoadStartup.Checked = Not mnuLoadStartup.Checked
            SetLoadChange(mnuLoadStartup.Checked)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnReloadTasks(ByVal oMeetings As List(Of OTProjectTaskArgs), ByVal noNeedSorting As Boolean, ByVal remoteServerID As Long)
        Try
            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub

            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Try
                                                     ' Empty batches are ignored. Others are converted to
                                                     ' reminders for this server and applied like
                                                     ' updates, so they pass the filters and the range
                                                     ' check.
                                                     If oMeetings Is Nothing OrElse oMeetings.Count = 0 Then Exit Sub

                                                     Dim eLst As List(Of Reminder) = Nothing

                                                     Dim userID As Long = UserServices.GetCurrentUserID

                                                     eLst = ReminderActions.ConvertToReminder(oMeetings, remoteServerID)

                                                     If eLst.Count = 0 Then Exit Sub
                                                     UpdateReminder(eLst)

                                                 Catch ex As Exception
                                                     LogData("OnReloadTasks", ex)
                                                 End Try
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnDeletedTasks(ByVal meetingIDs As Long(), ByVal source As String, remoteServerID As Long)
        Try
            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub

            ' BeginInvoke needs a window handle, so removals arriving before the handle exists are
            ' dropped.
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New MethodInvoker(Sub()
                                                     Try

                                                         For Each meetingID As Long In meetingIDs
                                                             RemoveCalendarEvent(meetingID, source, remoteServerID)
                                                         Next

                                                     Catch ex As Exception
                                                         LogData("OnDeletedTasks", ex)
                                                     End Try
                                                 End Sub))
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowLeaveManagement()
        Try
            ' The leave screen is embedded as a borderless child filling pnlContainer. Closing it
            ' removes the handler and hides the panel through OnFormClosed.
            Dim cForm As New BELREDOR.Leave.Admin.LeaveManagement

            cForm.TopLevel = False
            cForm.Dock = DockStyle.Fill
            cForm.FormBorderStyle = FormBorderStyle.None
            AddHandler cForm.FormClosed, AddressOf OnFormClosed
            cForm.Show()
            cForm.ShowBorder(True, cForm.lblTitle.Text)
            pnlContainer.Controls.Add(cForm)
            pnlContainer.Visible = True
            pnlContainer.BringToFront()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowCalendarSettings()
        Try
            ' Same embedding as ShowLeaveManagement; a new settings form is created and added on
            ' each call.
            Dim cForm As New CalendarSetting

            cForm.TopLevel = False
            cForm.Dock = DockStyle.Fill
            cForm.FormBorderStyle = FormBorderStyle.None
            AddHandler cForm.FormClosed, AddressOf OnFormClosed
            cForm.Show()
            cForm.ShowBorder(True, cForm.lblTitle.Text)
            pnlContainer.Controls.Add(cForm)
            pnlContainer.Visible = True
            pnlContainer.BringToFront()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnFormClosed(sender As Object, e As FormClosedEventArgs)
        Try
            ' The handler is detached first, so each embedded form runs this only once.
            RemoveHandler CType(sender, Form).FormClosed, AddressOf OnFormClosed
            HidePanelContainer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ClearPanelCointainer()
        Try
            If pnlContainer.Controls.Count = 0 Then Exit Sub

            ' The loop runs from the end because closing and disposing a child removes it from the
            ' collection. Handlers are detached first so HidePanelContainer is not called during
            ' cleanup.
            For i As Short = pnlContainer.Controls.Count - 1 To 0 Step -1
                Dim [ctype] As Type = pnlContainer.Controls(i).GetType
                If [ctype] = GetType(BELREDOR.Leave.Admin.LeaveManagement) OrElse [ctype] = GetType(CalendarSetting) Then
                    Dim ctrl As Form = pnlContainer.Controls.Item(i)
                    RemoveHandler ctrl.FormClosed, AddressOf OnFormClosed
                    ctrl.Close()
                    ctrl.Dispose()
                End If
            Next
            pnlContainer.Controls.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub HidePanelContainer()
        Try
            pnlContainer.Visible = False
            pnlContainer.SendToBack()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowLeaveManagementLeftPanel()
        Try
            ' The leave management entry follows whether the user is a manager for all.
            Dim isManager As Boolean = PHost.IsAmManagerForAll()
            WebCalendar.Document.InvokeScript("toggleleavemanagement", New String() {CBit(isManager)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLeaveCountNotify(ByVal cnt As Short)
        Try
            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Try
                                                     ' The tray icon switches to the variant with a
                                                     ' marker while leave requests are pending.
                                                     If cnt > 0 Then
                                                         Me.NotifyIcon1.Icon = My.Resources.meeting_32_o
                                                     Else
                                                         Me.NotifyIcon1.Icon = My.Resources.meeting_32
                                                     End If

                                                     Dim newleavestatusimgPath As String
                                                     If cnt > 0 Then
                                                         newleavestatusimgPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.leave_admin_new_o_b, "leave_admin_new_o_b.png", True)
                                                     Else
                                                         newleavestatusimgPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.leave_admin_new, "leave_admin_new.png", True)
                                                         ' With nothing pending, the panel visibility is set
                                                         ' again from the manager flag.
                                                         Me.ShowLeaveManagementLeftPanel()
                                                     End If

                                                     Dim isManager As Boolean = PHost.IsAmManagerForAll()
                                                     Me.WebCalendar.Document.InvokeScript("setalerleavemanagment", New String() {cnt, newleavestatusimgPath, CBit(isManager)})

                                                     ' A non-manager with approved users configured still
                                                     ' gets the leave management entry when nothing is
                                                     ' pending.
                                                     If Not isManager AndAlso cnt = 0 AndAlso _uLeaveSettings IsNot Nothing AndAlso Not String.IsNullOrEmpty(_uLeaveSettings.ApprovedUsers) Then
                                                         Me.WebCalendar.Document.InvokeScript("toggleleavemanagement", New String() {CBit(True)})
                                                     End If
                                                 Catch ex As Exception
                                                     LogData("OnLeaveCountNotify", ex)
                                                 End Try
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Function IsValidEvent(ByVal cEvent As Reminder) As Boolean
        Dim isEvent As Boolean
        Try
            ' Val gives 0 for a non-numeric type, so such events are treated as reminders.
            Dim oType As Short = Val(cEvent.Type)
            Dim tStartDate As Date, tEndDate As Date
            ' The end is fixed from the start first, then the start from the end. When both are
            ' 1900 or earlier, both stay as they are.
            If cEvent.EndTime.Year <= 1900 Then cEvent.EndTime = cEvent.StartTime
            If cEvent.StartTime.Year <= 1900 Then cEvent.StartTime = cEvent.EndTime

            ' Events outside the current mode and key scope are rejected before any date checks.
            If ReminderActions.IsValidProject(TaskMode, TaskKey, oType, cEvent.ProjectName, cEvent.Organizer, cEvent.CreatedBy, Nothing) = False Then Return False

            Select Case oType
                ' Scheduled types use their start and end and are rejected while their status is
                ' on hold. All other types use ReminderTime for both ends.
                Case MODULE_MEETING, MODULE_TASK, 9, MODULE_LEAVE
                    tStartDate = cEvent.StartTime
                    tEndDate = cEvent.EndTime

                    If ReminderActions.IsTaskHoldStatus(_taskStatusList, oType, cEvent.TaskStatusID, cEvent.RemoteServerID) Then
                        Return False
                    End If
                Case Else  ' repeaters
                    tStartDate = cEvent.ReminderTime
                    tEndDate = cEvent.ReminderTime
            End Select

            If cEvent.Repeat.Equals("1") Then
                Dim selectedRepeatOption As Short
                selectedRepeatOption = Val(cEvent.Repeat_option)

                ' A repeating event with option 0 is always accepted. In month view every
                ' repeating event is accepted, because the expansion filters each occurrence
                ' itself.
                If selectedRepeatOption = 0 Then
                    isEvent = True
                Else

                    Dim scalendarStartDate, scalendarEndDate As Date
                    If _calendarType = "M" Then
                        isEvent = True
                    Else
                        ' In week and day views the occurrence for the range start is worked out,
                        ' and it must overlap the range.
                        ReminderActions.GetConvertedDates(selectedRepeatOption, _wcStartDate, tStartDate, tEndDate, scalendarStartDate, scalendarEndDate, False)

                        If _wcStartDate <= scalendarEndDate.Date AndAlso _wcEndDate >= scalendarStartDate.Date Then isEvent = True
                    End If
                End If

            Else 'Non Repeater items
                ' Inclusive overlap on dates: with a Monday–Sunday range, an event from Sunday to
                ' the following Tuesday is accepted.
                If _wcStartDate <= tEndDate.Date AndAlso _wcEndDate >= tStartDate.Date Then isEvent = True
            End If
            ' SortTime moves to the range's first day and keeps its hour and minute, so sorting
            ' compares time of day only.
            If isEvent Then cEvent.SortTime = New Date(_wcStartDate.Year, _wcStartDate.Month, _wcStartDate.Day, cEvent.SortTime.Hour, cEvent.SortTime.Minute, 0)

            Return isEvent
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function IsAllDayEvent(ByVal dt As Date) As Boolean
        Try
            ' A date at midnight counts as all-day; any hour or minute makes it timed.
            If dt.Hour > 0 OrElse dt.Minute > 0 Then Return False
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub ShowMoreSettings()
        Try
            ' The menu opens at the top right of the browser, 15 pixels in from the right edge and
            ' 35 pixels down.
            mnuSettings.Show(Me.WebCalendar, New Point(Me.WebCalendar.Width - mnuSettings.Width - 15, 35))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadOtherCalendars()
        Try
            OtherCalendars.GetThreadEvents(_wcStartDate, _wcEndDate)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub AddOtherCalendar(ByVal key As String)
        Try
            ' Only one dialog is kept. A second request loads the new key into the open dialog and
            ' activates it.
            If _aOtherCalendar IsNot Nothing Then
                _aOtherCalendar.EditValues(key)
                _aOtherCalendar.Activate()
                Exit Sub
            End If
            _aOtherCalendar = New AddOtherCalendar(key)
            _aOtherCalendar.StartPosition = FormStartPosition.Manual
            AddHandler _aOtherCalendar.FormClosed, AddressOf AddOtherCalendar_FormClosed
            ' The dialog is centred over this form and shown as owned by it.
            Dim cPoint As Point = New Point(Me.Left + (Me.Width / 2) - _aOtherCalendar.Width / 2, Me.Top + (Me.Height / 2) - _aOtherCalendar.Height / 2)
            _aOtherCalendar.Location = cPoint
            _aOtherCalendar.Show(Me)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddOtherCalendar_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs)
        Try
            If _aOtherCalendar IsNot Nothing Then
                RemoveHandler _aOtherCalendar.FormClosed, AddressOf AddOtherCalendar_FormClosed
                _aOtherCalendar.Dispose()
                _aOtherCalendar = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function GetOtherCalendarHtml(detailArgs As UserCalendarDetailArgs) As String
        Try
            Dim editImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit_g, "edit_g.png", True)
            Dim editBImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit_b, "edit_b.png", True)
            Dim refreshImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.refresh_g, "refresh_g.png", True)
            Dim refrehBImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.refresh_b, "refresh_b.png", True)
            Dim loadingImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.exclamation_mark, "exclamation_mark.png", True)
            Dim errorImgPath As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"), True)
            Dim t As New StringBuilder
            Dim bgColor As String = String.Empty

            If Not String.IsNullOrEmpty(detailArgs.Color) Then
                ' The stored colour is turned into a CSS class name for the row's background.
                bgColor = OtherCalendars.ConvertColorToClass(detailArgs.Color)
            End If

            ' The key is encoded two ways: HTML encoding for ids and JavaScript-string escaping
            ' for the inline handlers.
            Dim keyHtml As String = System.Net.WebUtility.HtmlEncode(detailArgs.Key)
            Dim keyJs As String = ToJsStringAttribute(detailArgs.Key)

            t.AppendFormat("<div id='dv_{0}' class='control-box-task noborder {1}' onclick=""raisecheckboxchangeevent('chk_{2}');"" onmouseover='toggleothercalendaricons(this, 1)' onmouseout='toggleothercalendaricons(this, 0)' >", keyHtml, System.Net.WebUtility.HtmlEncode(bgColor), keyJs)
            t.AppendFormat("<img id='img_{0}' class='chkboxoverimg' src='{1}' />", keyHtml, errorImgPath)
            t.AppendFormat("<img id='exmimg_{0}' class='chkboxoverimg hand' src='{1}' onclick='event.stopPropagation();displayerrormsg(this);' />", keyHtml, loadingImgPath)
            ' The checkbox starts checked when the calendar is active. Its change handler receives
            ' the escaped URL and key.
            t.AppendFormat("<input tabindex='2' class='checktasks' id='chk_{0}' type='checkbox' onclick='event.stopPropagation();' onchange=""othercalendarchange(this,'{3}','{2}')"" {1}>", keyHtml, IIf(detailArgs.IsActive, "checked", ""), ToJsStringAttribute(detailArgs.URL), keyJs)
            t.AppendFormat("<label id='lbl_{1}' class='taskcaption'>{0}</label>", System.Net.WebUtility.HtmlEncode(detailArgs.Name), keyHtml)
            t.Append("<div class='other-calendars-icons'>")

            t.AppendFormat("<img src='{0}' onmouseover='changeeditimg(this)' onmouseout='changeeditimg(this)' onclick=""event.stopPropagation();window.external.AddOtherCalendar('{1}');""  title='{2}' />", editImgPath, keyJs, ChangeLanguageForText("Edit"))
            t.AppendFormat("<img src='{0}' onmouseover='changerefreshimg(this)' onmouseout='changerefreshimg(this)' onclick=""event.stopPropagation();window.external.RefreshOtherCalendar('{1}');"" title='{2}' />", refreshImgPath, keyJs, ChangeLanguageForText("Refresh"))
            t.Append("</div>") 'other-calendar-icons
            t.Append("</div>") ' task control-box filter

            Return t.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Shared Function ToJsStringAttribute(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        ' Backslashes are escaped first so the escapes added after them are not doubled. The
        ' result is then HTML-encoded because it sits inside an attribute. For example, O'Brien
        ' becomes O\'Brien and then O\&#39;Brien, which the browser decodes back before running
        ' the script.
        Dim js As String = value.Replace("\", "\\").Replace("'", "\'").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n")
        Return System.Net.WebUtility.HtmlEncode(js)
    End Function

    Private Sub OnThreadMessageReceived(msg As Message)
        Try
            ' Messages can arrive off the UI thread, so handling is posted to the form.
            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 OnMessageReceived(msg)
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnMessageReceived(msg As Message)
        Try
            Dim cmd As BELREDOR.Common.Commands.CAD
            ' A message without a cmd attribute leaves cmd at its default value of 0 and is
            ' ignored unless that equals UserCalendar.
            If msg.HasAttribute("cmd") Then
                cmd = CType(msg.GetAttribute("cmd"), Integer)
            End If
            If cmd <> BELREDOR.Common.Commands.CAD.UserCalendar Then Exit Sub
            Dim mode As String = msg.GetAttribute("mode")
            ' LIST rebuilds every other calendar, ADD inserts one, and DELETE removes one by
            ' message id. Other modes are ignored.
            Select Case mode
                Case "LIST"
                    ProcessUserCalendarList(msg)
                Case "ADD"
                    ProcessAddUserCalendar(msg)

                Case "DELETE"
                    Me.WebCalendar.Document.InvokeScript("deleteothercalendar", New String() {msg.Id})
            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ProcessUserCalendarList(msg As Message)
        Dim calenadarSettings As UserCalendarSettings = Nothing
        Dim calendarJson As String
        Try
            ' The message body is used when present. Otherwise the stored user_calendars setting
            ' is read.
            If Not String.IsNullOrEmpty(msg.Body) Then
                calendarJson = msg.Body
            Else
                Dim otsetting As New OTSettings()
                calendarJson = otsetting.GetSettingValue(OTDB, "user_calendars")
            End If

            If Not String.IsNullOrEmpty(calendarJson) Then
                calenadarSettings = ToClassObject(Of UserCalendarSettings)(calendarJson)
            End If
            If calenadarSettings Is Nothing Then Exit Sub

            Dim t As New StringBuilder
            For Each otCal As UserCalendarDetailArgs In calenadarSettings.Calendars
                t.Append(GetOtherCalendarHtml(otCal))
            Next
            ' Nothing is sent to the page when there are no calendars.
            If t.Length > 0 Then
                'load other calendar
                Me.WebCalendar.Document.InvokeScript("loadothercalendars", New String() {t.ToString})
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ProcessAddUserCalendar(msg As Message)
        Try
            Dim calendarArgs As UserCalendarDetailArgs = ToClassObject(Of UserCalendarDetailArgs)(msg.Body)

            If calendarArgs Is Nothing Then Exit Sub
            ' The page gets the key, the row HTML, the name and the colour class for the new
            ' calendar.
            Me.WebCalendar.Document.InvokeScript("addothercalendar", New String() {calendarArgs.Key, GetOtherCalendarHtml(calendarArgs), calendarArgs.Name, OtherCalendars.ConvertColorToClass(calendarArgs.Color)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnToggleOtherCalendarImage(key As String, val As Boolean, errorMessage As String)
        Try
            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub
            ' Pending window messages are processed before the image change is posted to the page.
            Application.DoEvents()
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Try
                                                     Me.WebCalendar.Document.InvokeScript("toggleothercalendarimgload", New String() {key, CBit(val), errorMessage})
                                                 Catch ex As Exception
                                                     LogData("OnToggleOtherCalendarImage", ex)
                                                 End Try
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetHolidaysHtml() As String
        Try
            Dim t As New StringBuilder
            With t
                .Append("<ul>")
                Dim calculatedDate As New Date
                ' Yearly holidays are shown in the current year, unlike the calendar itself, which
                ' places them by the visible range. With no leave settings the exception is logged
                ' and Nothing is returned.
                For Each hArg As HolidaysArgs In _uLeaveSettings.Calendar.Holidays
                    If hArg.IsEveryYear Then
                        Dim [cdate] As Date = ToDateTime(hArg.HolidayDate)
                        calculatedDate = ConvertDate(New Date(Now.Year, [cdate].Month, [cdate].Day))
                    Else
                        calculatedDate = hArg.HolidayDate
                    End If
                    .AppendFormat("<li><span class='h-date'>{0}</span> {1}</li>", ConvertDisplayLeaveDate(calculatedDate), System.Net.WebUtility.HtmlEncode(hArg.Name))
                Next
                .Append("</ul>")
            End With

            Return t.ToString

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' One calendar entry as passed to the page. ToObjectToString serializes these fields for
    ''' addallevents, so renaming a field changes what the page script receives.
    ''' </summary>
    Public Class MonthCalendarEvent
        Public id As String
        Public title As String
        Public type As String
        Public start As String
        Public [end] As String 'end is reserved for vb
        Public cname As String = String.Empty ' css class for todo or past
        Public bgclass As String = String.Empty
        Public bulletclass As String = String.Empty
        Public allDay As Boolean
        Public created_by As String
        Public rsid As String
        Public eid As String
        Public permission As String
        Public selfapproval As String
    End Class

    ''' <summary>
    ''' Adds dow listing all seven day numbers, 0 through 6.
    ''' </summary>
    Public Class MonthCalendarEventAllDay
        Inherits MonthCalendarEvent
        Public dow As Short() = {0, 1, 2, 3, 4, 5, 6}
    End Class
End Class
