' Runs a calendar window that hosts a WebBrowser page with a month, week or day calendar and a
' left panel of filters and other calendars. On Load the form restores its saved size and reads
' leave settings and task statuses. It writes the panel HTML into a blank document, injects the
' calendar CSS and JavaScript, and then, through a deferred Init, selects the last chat room and
' loads events. Events come from the local reminder repository and from ReminderActions, are
' turned into MonthCalendarEvent records, and are pushed to the page as one JSON batch through
' InvokeScript. The page calls back through window.external into _calendarScript, and filter flags
' are kept in ModRemind globals and saved through OMDB.
Imports System.Globalization
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Xml.Serialization
Imports BELREDOR.Common
Imports BELREDOR.Common.Commands
Imports OM.Packet.protocol
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports BELREDOR.Leave.Admin

Partial Public Class CalendarMonthView
    Inherits frmBorder

    ''' <summary>
    ''' Win32 SetFocus, given the form handle as an Integer. ShowCalendarWindow calls it after
    ''' raising the window so the form also gets keyboard focus.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)> _
    Private Shared Function SetFocus(ByVal hwnd As Integer) As Integer
    End Function
    <DllImport("user32", SetLastError:=True)> _
    Private Shared Function SetWindowPos(ByVal hwnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Long
    End Function

    ''' <summary>
    ''' Becomes the browser's ObjectForScripting in BrowserControlDocumentWrite. The window.external
    ''' calls written into the page HTML, such as AddOtherCalendar, ShowLeaveManagement and
    ''' OpenNewMeetingInCalendarMonthView, go to this helper, which receives this form when it is
    ''' built.
    ''' </summary>
    Private _calendarScript As MeetingScriptHelper = New MeetingScriptHelper(Me)
    ''' <summary>
    ''' Tab last passed to ChangeCalendarEvents: "W" picks a week range, "D" a single day, and
    ''' anything else the month grid. IsValidEvent accepts every repeating event without a range
    ''' check only while this is "M".
    ''' </summary>
    Private _calendarType As String = "M"
    ''' <summary>
    ''' Start and end of the displayed range, both inclusive. The reminder query, the leave request,
    ''' other calendars, holiday filtering and the expansion of repeating events all use these two
    ''' dates, so they must be set before any load. In month view they span 42 days starting on a
    ''' Monday.
    ''' </summary>
    Private _wcStartDate As DateTime
    Private _wcEndDate As DateTime
    ''' <summary>
    ''' Key whose events are currently loaded. SetProjectModeAndKeyForMonthView reloads only when a
    ''' new key differs from it, so a mode change that keeps the same key does not reload.
    ''' </summary>
    Private _prevPKey As String = ""
    ''' <summary>
    ''' Task statuses from the task database, plus one entry with Source "le" for each leave type
    ''' once leave settings exist. It is used to build titles and to test closed and hold states.
    ''' IsTaskClosedStatus returns False while this is still Nothing.
    ''' </summary>
    Private _taskStatusList As List(Of OTTaskStatusArgs)
    Private _wcStartWeekDate As DateTime
    Private _wcMonthDate As DateTime
    Private _htmlDocument As mshtml.IHTMLDocument2
    Private _currentEventID As String
    Private _currentRemoteServerID As Long
    Private _standAlone As Boolean
    Private _currentEventType As Short
    Private _currentEventTitle As String
    Private _currentDate As Date
    Private _top As Short
    Private _left As Short
    Private _width As Short
    Private _height As Short
    Private OMDB As BELREDOR.OMDB.OMRepository
    ''' <summary>
    ''' Client coordinates of the last right-button press in the page, stored by
    ''' WebCalendar_mousedown. Both the day menu and the event menu open at this point.
    ''' </summary>
    Private _xPoint As Integer
    Private _yPoint As Integer
    ''' <summary>
    ''' Reply from the page's updatecalevent script. Any reply other than "N" makes UpdateReminder
    ''' remove the existing entry before it adds the event again.
    ''' </summary>
    Private _isUpdated As String

    ''' <summary>
    ''' "M" for maximized or "N" for normal, read from settings or set by SavePluginSizeLocation.
    ''' That method saves the state only when it differs from this cached value. An empty value
    ''' counts as not maximized in SetWindowSizeLocation.
    ''' </summary>
    Private _windowState As String = String.Empty
    ''' <summary>
    ''' Set only by the Exit menu, so that FormClosing lets the form close instead of hiding it to
    ''' the tray.
    ''' </summary>
    Private _exit As Boolean
    ''' <summary>
    ''' The "display in systray" option. While it is True, a close by the user hides the form and
    ''' shows the tray icon.
    ''' </summary>
    Private _isLoadEnabled As Boolean = False
    ''' <summary>
    ''' The one open AddOtherCalendar dialog, or Nothing. AddOtherCalendar reuses it, and its
    ''' FormClosed handler disposes it and clears this field.
    ''' </summary>
    Private _aOtherCalendar As AddOtherCalendar
    ''' <summary>
    ''' Holiday dates inside the current range, used to tag events with "holiday-event". It is
    ''' rebuilt only when LoadCalendarEvents runs with loadHolidays in mode "D", and it is set to
    ''' Nothing when the form closes.
    ''' </summary>
    Private _holidayList As List(Of Date) = New List(Of Date)
    ''' <summary>
    ''' Current selection set by SetProjectModeAndKey. Init produces mode "D" with key "M" or "A",
    ''' or mode "C" with any other stored key. Local reminders are loaded only in mode "D".
    ''' </summary>
    Private TaskKey As String
    Private TaskMode As String
    ''' <summary>
    ''' User leave settings from "calendar_user_settings", or Nothing when that setting is empty.
    ''' While it is Nothing, holidays, non-working days, leave-type statuses and the working-day
    ''' check for repeats are all skipped.
    ''' </summary>
    Private _uLeaveSettings As UserLeaveSettings
    Private ReminderColor As String = "#FFAEB4"

    ''' <summary>
    ''' One calendar entry as the page receives it. ToObjectToString serializes a list of these to
    ''' JSON, so the field names become the JSON keys, and renaming a field changes what the
    ''' addallevents script gets. id holds the meeting key, eid the raw record id, and permission
    ''' and selfapproval hold Func.CBit bits.
    ''' </summary>
    Public Class MonthCalendarEvent
        Public id As String
        Public title As String
        Public type As String
        Public start As String
        Public [end] As String
        Public cname As String = String.Empty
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
    ''' Same record with a dow array that lists all seven day-of-week indexes, 0 through 6.
    ''' </summary>
    Public Class MonthCalendarEventAllDay
        Inherits MonthCalendarEvent
        Public dow() As Int16 = New Int16() {0, 1, 2, 3, 4, 5, 6}
    End Class
    ''' <summary>
    ''' Raised from SetEventChange after a filter-menu click for every type except holidays, with
    ''' the new state and the setting name.
    ''' </summary>
    Public Event ClickMenuFilter(ByVal enable As Boolean, ByVal type As String, ByVal isfiltermenuclick As Boolean)
    ''' <summary>
    ''' Raised when a project mode and key are chosen from inside the calendar, not from an outside
    ''' list.
    ''' </summary>
    Public Event SetChatroomValue(ByVal projectmode As String, ByVal key As String)
    ''' <summary>
    ''' Raised by LoadCalendarEvents with today's date and the freshly loaded list. Handlers see the
    ''' list before it is ordered by SortOrder and then SortTime.
    ''' </summary>
    Public Event AssignEventSortOrder(ByVal eventDate As Date, ByVal cEventList As List(Of BELREDOR.OMDB.DTO.Reminder))

    ''' <summary>
    ''' Turns on double buffering for the form and all its child controls. It also sets _currentDate
    ''' to today, which is the date a new event gets when no day was right-clicked.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        MyBase.TopLevel = True
        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
        _currentDate = Microsoft.VisualBasic.Now.Date
        SetBackgroundColor()
    End Sub
    ''' <summary>
    ''' The title is always set. The menu captions are translated only when the host reports at
    ''' least one language, so with none they keep their designer text.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            Me.lblTitle.Text = String.Format("{0} - {1}", ModRemind.ChangeLanguageForText("Calendar"), Modcommon.PRODUCT_NAME)
            If (ModRemind.PHost.LanguageCount() = 0) Then Return
            mnuNewEvent.Text = ModRemind.ChangeLanguageForText("New Event")
            mnuOpenEvent.Text = ModRemind.ChangeLanguageForText("Open Event")
            mnuDeleteEvent.Text = ModRemind.ChangeLanguageForText("Delete Event")
            mnuDuplicateEvent.Text = ModRemind.ChangeLanguageForText("Duplicate Event")
            mnuRefreshReminder.Text = ModRemind.ChangeLanguageForText("Refresh Calendar")
            mnuSyncReminder.Text = ModRemind.ChangeLanguageForText("Sync Calendar")
            mnuLoadStartup.Text = ModRemind.ChangeLanguageForText("Display in systray")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shows or hides the tray icon, keeps the flag that FormClosing checks, and saves it under
    ''' "LoadStartupInCalendar", the key LoadDefaultSettings reads back.
    ''' </summary>
    Public Sub SetLoadChange(ByVal enable As Boolean)
        Try
            ShowCalendarTrayIcon(enable)
            _isLoadEnabled = enable
            OMDB.SaveSettingstoDB("LoadStartupInCalendar", enable)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Saves the separate-window option. When it is turned on while the host's list form is a
    ''' frmReminder, the host is asked to show the user list in that place.
    ''' </summary>
    Public Sub SetSeparateWindowChange(ByVal enable As Boolean)
        Try
            OMDB.SaveSettingstoDB("SeparateWindowCalendar", enable)
            If enable Then
                Dim l As Plugin.List = ModRemind.PHost.GetListForm()
                If l IsNot Nothing AndAlso l.GetType().Equals(GetType(frmReminder)) Then
                    ModRemind.PHost.ShowUserList()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Maps a setting name to its global flag; an unknown name changes no flag but still clears and
    ''' reloads. The flag has to be set before LoadCalendarEvents, because GetCalendarEvents reads
    ''' these flags. The value is saved only for a filter-menu click, and HolidayInCalendar never
    ''' raises ClickMenuFilter.
    ''' </summary>
    Public Sub SetEventChange(ByVal sType As String, ByVal enable As Boolean, Optional ByVal isFilterMenuClick As Boolean = False)
        Try
            Select Case sType
                Case "TaskInCalendar" : ModRemind.IS_TASK_ENABLED = enable
                Case "MeetingInCalendar" : ModRemind.IS_MEETING_ENABLED = enable
                Case "ReminderInCalendar" : ModRemind.IS_REMINDER_ENABLED = enable
                Case "LeaveInCalendar" : ModRemind.IS_LEAVE_ENABLED = enable
                Case "TimeOffInCalendar" : ModRemind.IS_TIMEOFF_ENABLED = enable
                Case "HolidayInCalendar" : ModRemind.IS_HOLIDAY_ENABLED = enable
            End Select
            ClearEvents()
            If (isFilterMenuClick) Then
                OMDB.SaveSettingstoDB(sType, enable)
            End If
            LoadCalendarEvents()
            If isFilterMenuClick AndAlso sType <> "HolidayInCalendar" Then RaiseEvent ClickMenuFilter(enable, sType, isFilterMenuClick)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Leave, task, reminder and meeting each have a wrapper like this one with a fixed setting
    ''' name. Time-off and holiday changes go through SetEventChange directly.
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
    ''' <summary>
    ''' Deserializes the settings text with ModRemind.ToClassObject. When the stored value is empty,
    ''' the previous _uLeaveSettings stays in place. Calling this does not rebuild _taskStatusList,
    ''' so leave types added later show up only after LoadTaskStatus runs again.
    ''' </summary>
    Private Sub LoadLeaveSettings()
        Try
            Dim sval As String = (New OTSettings).GetSettingValue(ModRemind.OTDB, "calendar_user_settings")
            If String.IsNullOrEmpty(sval) Then Return
            _uLeaveSettings = ModRemind.ToClassObject(Of UserLeaveSettings)(sval)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Appends leave types as status entries with Source "le" and the leave colour as BgColor, so
    ''' leave events can be looked up in the same list as task statuses. This depends on
    ''' LoadLeaveSettings having run first, which Load does.
    ''' </summary>
    Private Sub LoadTaskStatus()
        Try
            Dim otStatus As New OTTaskStatus
            _taskStatusList = otStatus.GetTaskStatusList(ModRemind.OTDB)
            If _uLeaveSettings IsNot Nothing Then
                _taskStatusList.AddRange((From l In _uLeaveSettings.LeaveTypes Select New OTTaskStatusArgs With {.TaskStatusId = l.Id, .TaskStatusName = l.Name, .BgColor = l.Color, .Source = "le"}).ToList())
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Queues the work on the form's UI thread with BeginInvoke, so callers can be on any thread.
    ''' The Created and IsDisposed check keeps BeginInvoke from running on a form with no live
    ''' handle.
    ''' </summary>
    Public Sub OnUpdateReminder(ByVal eveList As List(Of OMDB.DTO.Reminder))
        Try
            If Not Created OrElse IsDisposed Then Exit Sub
            BeginInvoke(DirectCast(Sub() UpdateReminder(eveList), MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The start decides both formats. A start of 09:30 sends exact date-times for start and end,
    ''' while a start at 00:00 sends date-only values for both, even when the end has a time. Every
    ''' event is then added again through AddNewEvent, which applies the type filters and the range
    ''' check before anything is drawn.
    ''' </summary>
    Public Sub UpdateReminder(ByVal eveList As List(Of OMDB.DTO.Reminder))
        Try
            For Each cEvent As OMDB.DTO.Reminder In eveList
                Dim startTime As String, endTime As String
                If cEvent.StartTime.Hour > 0 OrElse cEvent.StartTime.Minute > 0 Then
                    startTime = ModRemind.ConvertExactDate(cEvent.StartTime)
                    endTime = ModRemind.ConvertExactDate(cEvent.EndTime)
                Else
                    startTime = ModRemind.ConvertDate(cEvent.StartTime)
                    endTime = ModRemind.ConvertDate(cEvent.EndTime)
                End If
                Dim eveType As Int16
                Int16.TryParse(cEvent.Type, eveType)
                ' Same key scheme that LoadCalendarEvents uses for ids and RemoveCalendarEvent
                ' uses for removal: id, source derived from the numeric type, and remote server
                ' id. The page matches entries by this key.
                Dim meetingKey As String = ModRemind.ToMeetingKey(cEvent.ReminderID, ModRemind.ConvertTypeToSource(eveType), cEvent.RemoteServerID)
                _isUpdated = CStr(webCalendar.Document.InvokeScript("updatecalevent", New String() {meetingKey, cEvent.Type, cEvent.Title, startTime, endTime}))
                If _isUpdated = "N" Then
                    AddNewEvent(cEvent)
                Else
                    webCalendar.Document.InvokeScript("removecalevent", New String() {meetingKey})
                    AddNewEvent(cEvent)
                End If

            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Asks the page to add the "fc-title strike" classes to the entry. This call passes the raw id
    ''' and type, not a meeting key.
    ''' </summary>
    Private Sub OnDismissNotification(ByVal eventID As Long, ByVal eventType As Int16, ByVal remoteServerID As Long)
        Try
            If Not Created OrElse IsDisposed Then Exit Sub
            BeginInvoke(DirectCast(Sub()
                                       Try
                                           webCalendar.Document.InvokeScript("dismisscalevent", New String() {CStr(eventID), CStr(eventType), "fc-title strike"})
                                       Catch ex As Exception
                                           LogData("OnDismissNotification", ex)
                                       End Try
                                   End Sub, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Selects the room in the page's dropdown, then applies it with isFromList True. That reloads
    ''' on a key change but skips saving the menu, raising SetChatroomValue and notifying the host.
    ''' </summary>
    Public Sub ChangeSelectChatRoom(ByVal taskmode As String, ByVal key As String)
        Try
            webCalendar.Document.InvokeScript("setvaluetochatroom", New String() {key})
            SetProjectModeAndKeyForMonthView(taskmode, key, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#Region "Calendar"
    ''' <summary>
    ''' Order matters here. OMDB must exist before Loadsettings, leave settings before
    ''' LoadTaskStatus and before the panel HTML is built, and the document must be written before
    ''' the stylesheet and script are injected. Init is queued with BeginInvoke, so its InvokeScript
    ''' calls run after Load returns, once the page script is in place.
    ''' </summary>
    Private Sub Calendar_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Try
            Dim ULeaveSetting As UserCalendarSettings = Nothing
            Dim settings As String
            Dim OtSettings As New OTSettings
            ChangeLanguage()

            If Not ModRemind.OM_DB_PATH.Equals("") Then OMDB = New BELREDOR.OMDB.OMRepository(ModRemind.OM_DB_PATH)
            Loadsettings()
            LoadLeaveSettings()
            Me.MinimumSize = New Size(1000, 750)
            NotifyIcon1.ContextMenuStrip = mnuTray
            Me.StartPosition = FormStartPosition.CenterScreen
            LoadTaskStatus()

            ' The calendar can be Persian only when the UI language is Persian. In that case the
            ' stored user_calendars CalendarType, compared with the translated word "persian",
            ' decides. If that setting is empty or cannot be read, the flag stays True. If
            ' CalendarType is Nothing, it becomes False.
            If (ModRemind.IsPersianLanguage) Then
                ModRemind.IS_PERSIAN_CALENDAR = True
                settings = OtSettings.GetSettingValue(ModRemind.OTDB, "user_calendars")
                If String.IsNullOrEmpty(settings) = False Then
                    ULeaveSetting = ModRemind.ToClassObject(Of UserCalendarSettings)(settings)
                    If ULeaveSetting IsNot Nothing Then
                        If ULeaveSetting.CalendarType IsNot Nothing AndAlso
                            ULeaveSetting.CalendarType.Equals(ModRemind.ChangeLanguageForText("persian")) Then
                            ModRemind.IS_PERSIAN_CALENDAR = True
                        Else
                            ModRemind.IS_PERSIAN_CALENDAR = False
                        End If
                    End If
                End If
            Else
                ModRemind.IS_PERSIAN_CALENDAR = False
            End If

            BrowserControlDocumentWrite()
            AssignStyleSheet()
            SetWindowSizeLocation()
            AddHandlers()
            NotifyIcon1.Text = Modcommon.PRODUCT_NAME
            NotifyIcon1.Icon = My.Resources.meeting_32
            ' Start from the first of the current month; SetWCStartEndDate then widens the range
            ' to the 42-day grid.
            _wcStartDate = New Date(Now.Year, Now.Month, 1)
            SetWCStartEndDate()
            ' Both requests are queued on the thread pool so Load does not wait on them.
            ThreadPool.QueueUserWorkItem(Sub() ReminderActions.RequestUserCalendars())
            ThreadPool.QueueUserWorkItem(Sub() ReminderActions.CheckNotification())
            ' Init runs after Load returns. It restores the last selection, pushes the saved
            ' filters and loads events. ShowLeaveManagementLeftPanel then sets the leave entry for
            ' the current user.
            BeginInvoke(New MethodInvoker(Sub()
                                              Init()
                                              ShowLeaveManagementLeftPanel()
                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each value is parsed into a Short. TryParse leaves 0 when the text is not a number or is
    ''' outside the Int16 range; a saved width of "40000", for example, becomes 0.
    ''' SetWindowSizeLocation treats a zero width or height as no saved size and centres the form.
    ''' </summary>
    Private Sub Loadsettings()
        Try
            Dim sVal As List(Of OMDB.DTO.Settings) = OMDB.GetSettingsValue(New String() {"CalendarMonthViewWidth", "CalendarMonthViewHeight", "CalendarMonthViewTop", "CalendarMonthViewLeft", "CalendarMonthViewWindowState"}, False)
            If sVal IsNot Nothing AndAlso sVal.Count > 0 Then
                For Each s As OMDB.DTO.Settings In sVal
                    Select Case s.Type
                        Case "CalendarMonthViewWidth"
                            Int16.TryParse(s.Value, _width)
                        Case "CalendarMonthViewHeight"
                            Int16.TryParse(s.Value, _height)
                        Case "CalendarMonthViewTop"
                            Int16.TryParse(s.Value, _top)
                        Case "CalendarMonthViewLeft"
                            Int16.TryParse(s.Value, _left)
                        Case "CalendarMonthViewWindowState"
                            _windowState = s.Value
                    End Select
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Keys missing from the database keep the current global values. CBool converts each stored
    ''' string, for example "True". mnuLoadStartup.Checked takes the flag as it stands after
    ''' reading.
    ''' </summary>
    Public Sub LoadDefaultSettings()
        Try
            Dim sVal As List(Of OMDB.DTO.Settings) = OMDB.GetSettingsValue(New String() {"TaskInCalendar", "ReminderInCalendar", "MeetingInCalendar", "LeaveInCalendar", "TimeOffInCalendar", "HolidayInCalendar", "LoadStartupInCalendar", "SeparateWindowCalendar"}, False)
            If sVal IsNot Nothing AndAlso sVal.Count > 0 Then
                For Each s As OMDB.DTO.Settings In sVal
                    Select Case s.Type
                        Case "TaskInCalendar" : ModRemind.IS_TASK_ENABLED = CBool(s.Value)
                        Case "ReminderInCalendar" : ModRemind.IS_REMINDER_ENABLED = CBool(s.Value)
                        Case "MeetingInCalendar" : ModRemind.IS_MEETING_ENABLED = CBool(s.Value)
                        Case "LeaveInCalendar" : ModRemind.IS_LEAVE_ENABLED = CBool(s.Value)
                        Case "TimeOffInCalendar" : ModRemind.IS_TIMEOFF_ENABLED = CBool(s.Value)
                        Case "HolidayInCalendar" : ModRemind.IS_HOLIDAY_ENABLED = CBool(s.Value)
                        Case "LoadStartupInCalendar" : _isLoadEnabled = CBool(s.Value)
                        Case "SeparateWindowCalendar" : ModRemind.IS_SEPARATE_WINDOW_ENABLED = CBool(s.Value)
                    End Select
                Next
            End If
            mnuLoadStartup.Checked = _isLoadEnabled
            ' The bit array is positional: task, reminder, meeting, leave, holiday, separate
            ' window, time off. Any change to this order must also change the parameters of the
            ' page's setsettings script.
            webCalendar.Document.InvokeScript("setsettings", New String() {Func.CBit(ModRemind.IS_TASK_ENABLED), Func.CBit(ModRemind.IS_REMINDER_ENABLED), Func.CBit(ModRemind.IS_MEETING_ENABLED), Func.CBit(ModRemind.IS_LEAVE_ENABLED), Func.CBit(ModRemind.IS_HOLIDAY_ENABLED), Func.CBit(ModRemind.IS_SEPARATE_WINDOW_ENABLED), Func.CBit(ModRemind.IS_TIMEOFF_ENABLED)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Calendar Events"
    ''' <summary>
    ''' Builds the list of task sources for the meeting query. "mt" goes in for meetings and "le"
    ''' for leave or time off, and "" and "ot" go in only when the task flag and the host's task
    ''' support are both on. With every type off it returns an empty list at once. Local reminders
    ''' are added only in mode "D", without type 7 and without module types "TR" and "OC".
    ''' </summary>
    Private Function GetCalendarEvents(ByVal startDate As Date, ByVal endDate As Date)
        Try
            Dim cEventList As New List(Of OMDB.DTO.Reminder)
            Dim tasksources As New List(Of String)
            Dim LeaveValue As Int16
            If ModRemind.IS_MEETING_ENABLED Then tasksources.Add("mt")
            If ModRemind.IS_LEAVE_ENABLED OrElse ModRemind.IS_TIMEOFF_ENABLED Then tasksources.Add("le")
            If (ModRemind.IS_TASK_ENABLED AndAlso ModRemind.PHost.IsTaskEnabled()) Then
                tasksources.Add("")
                tasksources.Add("ot")
            End If
            If Not ModRemind.IS_LEAVE_ENABLED AndAlso Not ModRemind.IS_TIMEOFF_ENABLED AndAlso Not ModRemind.IS_REMINDER_ENABLED AndAlso Not ModRemind.IS_MEETING_ENABLED AndAlso Not ModRemind.IS_TASK_ENABLED Then
                Return cEventList
            End If
            'Events
            If ModRemind.IS_REMINDER_ENABLED AndAlso TaskMode = "D" Then
                cEventList = OMDB.GetReminder(UserServices.GetCurrentUserID, startDate, endDate)
                If cEventList IsNot Nothing Then
                    cEventList = (From r In cEventList
                                  Where Not CDbl(r.Type) = 7 AndAlso
                                  r.ModuleType <> "TR" AndAlso
                                  r.ModuleType <> "OC").ToList()
                End If
            End If
            ' When reminders are the only enabled type, the meeting query is skipped and only the
            ' local reminders are returned.
            If (Not ModRemind.IS_MEETING_ENABLED AndAlso Not ModRemind.IS_LEAVE_ENABLED AndAlso Not ModRemind.IS_TIMEOFF_ENABLED AndAlso Not ModRemind.IS_TASK_ENABLED) AndAlso ModRemind.IS_REMINDER_ENABLED Then
                Return cEventList
            End If
            ' LeaveValue is 2 when only leave is on and 1 when only time off is on. With both on
            ' it stays 0, so the request is not narrowed to one kind.
            If ModRemind.IS_LEAVE_ENABLED AndAlso Not ModRemind.IS_TIMEOFF_ENABLED Then
                LeaveValue = 2
            ElseIf Not ModRemind.IS_LEAVE_ENABLED AndAlso ModRemind.IS_TIMEOFF_ENABLED Then
                LeaveValue = 1
            End If
            ' The query uses the current mode and key, the range, the source codes gathered above
            ' and a 1900 placeholder date. Its results are appended after the local reminders.
            Dim oMeetingList As List(Of OMDB.DTO.Reminder) = ReminderActions.GetMeetingsForDate(TaskMode, TaskKey, UserServices.GetCurrentUserID, startDate, endDate, #1/1/1900#, tasksources.ToArray(), True, LeaveValue)
            If oMeetingList IsNot Nothing AndAlso oMeetingList.Count > 0 Then
                If cEventList Is Nothing Then cEventList = New List(Of OMDB.DTO.Reminder)
                cEventList.AddRange(oMeetingList)
            End If
            Return cEventList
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
    ''' <summary>
    ''' Mode and key are always stored, but events reload only when the key changes, and _prevPKey
    ''' is updated after that reload. With isFromList the method stops there. Otherwise it saves the
    ''' selection, raises SetChatroomValue and tells the host the month view is active.
    ''' </summary>
    Public Sub SetProjectModeAndKeyForMonthView(ByVal pMode As String, ByVal pKey As String, Optional ByVal isFromList As Boolean = False)
        Try
            SetProjectModeAndKey(pMode, pKey)
            If Not pKey.Equals(_prevPKey) Then
                ClearEvents()
                LoadCalendarEvents()
                _prevPKey = pKey
            End If
            If isFromList Then Return
            ReminderActions.SaveSelectedMenu(pMode, pKey)
            RaiseEvent SetChatroomValue(pMode, pKey)
            ModRemind.PHost.SetCalendarMonthView(True)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SetProjectModeAndKey(ByVal pMode As String, ByVal pKey As String)
        Try
            TaskMode = pMode : TaskKey = pKey
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the page checkbox, then applies the filter without saving it, because isFilterMenuClick
    ''' stays False. The leave, meeting and reminder versions below work the same way.
    ''' </summary>
    Public Sub SetTaskCheckBox(ByVal st As Boolean)
        Try
            webCalendar.Document.InvokeScript("settaskchange", New String() {st.ToString().ToLower()})
            SetTaskChange(st)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SetMeetingCheckBox(ByVal st As Boolean)
        Try
            webCalendar.Document.InvokeScript("setmeetingchange", New String() {st.ToString().ToLower()})
            SetMeetingChange(st)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SetReminderCheckBox(ByVal st As Boolean)
        Try
            webCalendar.Document.InvokeScript("setreminderchange", New String() {st.ToString().ToLower()})
            SetReminderChange(st)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SetLeaveCheckBox(ByVal st As Boolean)
        Try
            webCalendar.Document.InvokeScript("setleavechange", New String() {st.ToString().ToLower()})
            SetLeaveChange(st)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Holiday and unknown types have no checkbox script here, but they still pass to
    ''' SetEventChange, which clears and reloads the events.
    ''' </summary>
    Public Sub SetEventCheckboxInMonthview(ByVal type As String, ByVal isEnable As Boolean)
        Try

            Select Case type
                Case "TaskInCalendar"
                    webCalendar.Document.InvokeScript("settaskchange", New String() {isEnable.ToString().ToLower()})
                Case "MeetingInCalendar"
                    webCalendar.Document.InvokeScript("setmeetingchange", New String() {isEnable.ToString().ToLower()})
                Case "ReminderInCalendar"
                    webCalendar.Document.InvokeScript("setreminderchange", New String() {isEnable.ToString().ToLower()})
                Case "LeaveInCalendar"
                    webCalendar.Document.InvokeScript("setleavechange", New String() {isEnable.ToString().ToLower()})
                Case "TimeOffInCalendar"
                    webCalendar.Document.InvokeScript("settimeoffchange", New String() {isEnable.ToString().ToLower()})
            End Select
            SetEventChange(type, isEnable)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same as SetTaskCheckBox, but the new state is also saved under "TaskInCalendar" so it
    ''' survives a restart. The meeting, reminder and leave versions below do the same with their
    ''' own keys.
    ''' </summary>
    Public Sub SetTaskCheckboxInMonthview(ByVal isEnable As Boolean)
        Try
            SetTaskCheckBox(isEnable)
            OMDB.SaveSettingstoDB("TaskInCalendar", isEnable)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Public Sub SetMeetingCheckboxInMonthview(ByVal isEnable As Boolean)
        Try
            SetMeetingCheckBox(isEnable)
            OMDB.SaveSettingstoDB("MeetingInCalendar", isEnable)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Public Sub SetReminderCheckboxInMonthview(ByVal isEnable As Boolean)
        Try
            SetReminderCheckBox(isEnable)
            OMDB.SaveSettingstoDB("ReminderInCalendar", isEnable)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Public Sub SetLeaveCheckboxInMonthview(ByVal isEnable As Boolean)
        Try
            SetLeaveCheckBox(isEnable)
            OMDB.SaveSettingstoDB("LeaveInCalendar", isEnable)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Hides the open, delete and duplicate items and their separator. They stay hidden until
    ''' SetCurrentEvent shows them again. The clicked day becomes _currentDate, which New Event then
    ''' uses.
    ''' </summary>
    Public Sub ShowDayContextMenu(ByVal ddate As String)
        Try
            If ddate Is Nothing Then Return
            mnuDuplicateEvent.Visible = False : mnuDeleteEvent.Visible = False
            mnuOpenEvent.Visible = False : mnuEditEventSep.Visible = False
            _currentDate = ModRemind.ToDateTime(ddate)
            mnuReminder.Show(webCalendar, New Point(_xPoint, _yPoint))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Stores the clicked event for the menu handlers. With open True it goes straight to
    ''' EditMeeting. Otherwise other-calendar entries lose delete and duplicate, and meetings follow
    ''' isPermission. Leave follows isPermission only when it is not self-approved, so a
    ''' self-approved leave with no permission still shows both items.
    ''' </summary>
    Public Sub SetCurrentEvent(ByVal ceventid As String, ByVal cEventType As Short, ByVal ceventtitle As String, Optional ByVal createdby As String = "", Optional ByVal open As Boolean = False,
                               Optional ByVal remoteServerID As Long = 0, Optional ByVal isPermission As Boolean = False, Optional ByVal isSelfApproval As Boolean = False)
        Try
            _currentEventID = ceventid
            _currentEventType = cEventType
            _currentEventTitle = ceventtitle
            _currentRemoteServerID = remoteServerID
            If Not open Then
                mnuOpenEvent.Visible = True
                If cEventType = ModRemind.ReminderType.OtherCalendar Then
                    mnuDeleteEvent.Visible = False
                    mnuDuplicateEvent.Visible = False
                Else
                    mnuDeleteEvent.Visible = True
                    mnuDuplicateEvent.Visible = True
                End If
                Select Case cEventType
                    Case ModRemind.ReminderType.Meeting
                        mnuDeleteEvent.Visible = isPermission
                        mnuDuplicateEvent.Visible = isPermission
                    Case ModRemind.ReminderType.Leave
                        If Not isSelfApproval Then
                            mnuDeleteEvent.Visible = isPermission
                            mnuDuplicateEvent.Visible = isPermission
                        End If
                End Select
                mnuReminder.Show(webCalendar, New Point(_xPoint, _yPoint))
            Else
                EditMeeting()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Called from the page with a date string; it opens the new-event editor for that day.
    ''' </summary>
    Public Sub OpenNewEventMonthView(ByVal sdate As String)
        Try
            _currentDate = ModRemind.ToDateTime(sdate)
            NewMeetingClick()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' "D" uses a single day as both ends, "W" uses the Monday-to-Sunday week holding the date, and
    ''' any other tab takes that date's month and widens it to the grid. The page is always cleared
    ''' and reloaded afterwards.
    ''' </summary>
    Public Sub ChangeCalendarEvents(ByVal sDate As String, ByVal selectedTab As String)
        Try
            Dim [cDate] As DateTime = ModRemind.ToDateTime(sDate)
            _calendarType = selectedTab
            Select Case selectedTab
                Case "W"
                    ' Week view steps back to the Sunday before the Monday of cDate's week, then
                    ' adds one day to reach Monday. Example: Wednesday the 10th goes to Sunday the
                    ' 7th, giving a range from Monday the 8th to Sunday the 14th.
                    [cDate] = [cDate].AddDays((((CInt([cDate].DayOfWeek) + 6) Mod 7) + 1) * -1)
                    ' On a Sunday the step back is seven days, so a Sunday closes the week that
                    ' started six days earlier.
                    _wcStartDate = [cDate].AddDays(1)
                    _wcEndDate = _wcStartDate.AddDays(6)
                Case "D" : _wcStartDate = [cDate] : _wcEndDate = [cDate]
                Case Else
                    _wcStartDate = New Date([cDate].Year, [cDate].Month, 1)
                    SetWCStartEndDate()
            End Select
            ClearEvents()
            LoadCalendarEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Moves the start back to the Monday on or before it, then spans 42 days, which is six full
    ''' weeks. If the 1st is a Wednesday, the start moves back two days; if it is a Sunday, six
    ''' days. The end is always the start plus 41 days.
    ''' </summary>
    Private Sub SetWCStartEndDate()
        Try
            Dim StartDay As Int16
            Select Case _wcStartDate.DayOfWeek
                Case DayOfWeek.Sunday : StartDay = 6
                Case Else : StartDay = _wcStartDate.DayOfWeek - 1
            End Select
            _wcStartDate = _wcStartDate.AddDays(StartDay * -1)
            _wcEndDate = _wcStartDate.AddDays(41)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Nothing is saved while minimized. Position and size are saved only in the normal state, so
    ''' maximizing never overwrites the restored bounds. Each value is written only when it differs
    ''' from the cached field, which is then updated.
    ''' </summary>
    Private Sub SavePluginSizeLocation()
        Try
            If WindowState = FormWindowState.Minimized Then Exit Sub
            Dim ufollowList As New List(Of OMDB.DTO.Settings)
            Dim _wState As String
            If WindowState = FormWindowState.Maximized Then
                _wState = "M"
            Else
                _wState = "N"
            End If
            If Not _windowState.Equals(_wState) Then
                _windowState = _wState
                OMDB.SaveSettingstoDB("CalendarMonthViewWindowState", _wState)
            End If
            If Not _top = Top AndAlso _wState = "N" Then
                _top = Top
                OMDB.SaveSettingstoDB("CalendarMonthViewTop", Top)
            End If
            If Not _left = Left AndAlso _wState = "N" Then
                _left = Left
                OMDB.SaveSettingstoDB("CalendarMonthViewLeft", Left)
            End If
            If Not _width = Width AndAlso _wState = "N" Then
                _width = Width
                OMDB.SaveSettingstoDB("CalendarMonthViewWidth", Width)
            End If
            If Not _height = Height AndAlso _wState = "N" Then
                _height = Height
                OMDB.SaveSettingstoDB("CalendarMonthViewHeight", Height)
            End If
            If ufollowList.Count > 0 Then OMDB.SaveSettings(ufollowList)
            If Visible Then
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Loads local and queried events over the current range, lets listeners assign sort fields,
    ''' sorts them, and renders them with holidays. Leave is requested from the server unless the
    ''' mode is "D" with key "M". For key "A" in mode "D" the request has an empty key, and any
    ''' other selection sends its key. The loading spinner shown here is hidden by
    ''' ThreadLoadCalendarEvents.
    ''' </summary>
    Public Sub LoadCalendarEvents()
        Try
            Dim eventLst As List(Of OMDB.DTO.Reminder) = GetCalendarEvents(_wcStartDate, _wcEndDate)
            RaiseEvent AssignEventSortOrder(Now.Date, eventLst)

            'Meeting, Task, Reminder Sortorder
            eventLst = eventLst.OrderBy(Function(e) e.SortOrder).ThenBy(Function(e) e.SortTime).ToList

            LoadCalendarEvents(eventLst, True)

            If ModRemind.IS_LEAVE_ENABLED OrElse ModRemind.IS_TIMEOFF_ENABLED Then
                If Not TaskKey = "M" OrElse Not TaskMode = "D" Then
                    Dim leaveKey As String = TaskKey
                    If TaskKey = "A" AndAlso TaskMode = "D" Then leaveKey = String.Empty
                    ShowCalendarLoading()
                    ReminderActions.RequestUserLeaves(_wcStartDate, _wcEndDate, leaveKey, False)
                End If
            End If
            LoadOtherCalendars()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A call that is not completed asks for the leaves again with its last argument True and
    ''' returns without touching the UI. A completed call with Nothing only hides the spinner.
    ''' Otherwise the list is rendered on the UI thread without holidays and with leavefromserver
    ''' True.
    ''' </summary>
    Private Sub ThreadLoadCalendarEvents(ByVal eLst As List(Of OMDB.DTO.Reminder), ByVal isCompleted As Boolean)
        Try
            If Not isCompleted Then
                Dim leaveKey As String = TaskKey
                If TaskKey = "A" AndAlso TaskMode = "D" Then leaveKey = String.Empty
                ReminderActions.RequestUserLeaves(_wcStartDate, _wcEndDate, leaveKey, True)
                Return
            End If
            If Not Created OrElse IsDisposed Then Exit Sub
            If eLst Is Nothing Then
                BeginInvoke(New MethodInvoker(AddressOf HideCalendarLoading))
            Else
                BeginInvoke(New MethodInvoker(Sub()
                                                  Try
                                                      'Filter the list
                                                      If Not ModRemind.IS_LEAVE_ENABLED OrElse Not ModRemind.IS_TIMEOFF_ENABLED Then
                                                          If ModRemind.IS_LEAVE_ENABLED Then
                                                              eLst = eLst.Where(Function(e) Not CDbl(e.Type) = 10 OrElse CDbl(e.Type) = 10 AndAlso e.Duration = 2).ToList
                                                          ElseIf ModRemind.IS_TIMEOFF_ENABLED Then
                                                              eLst = eLst.Where(Function(e) Not CDbl(e.Type) = 10 OrElse CDbl(e.Type) = 10 AndAlso e.Duration = 1).ToList
                                                          End If
                                                      End If
                                                      LoadCalendarEvents(eLst, False, True)
                                                      HideCalendarLoading()
                                                  Catch ex As Exception
                                                      LogData("ThreadLoadCalendarEvents", ex)
                                                      HideCalendarLoading()
                                                  End Try
                                              End Sub))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Turns reminder records into MonthCalendarEvent entries and sends them in one addallevents
    ''' call. A non-repeating record gives one entry. A repeating record gives one entry per
    ''' occurrence in the range. It also changes record fields such as Title, StartTime, EndTime and
    ''' IsAllDay.
    ''' </summary>
    Public Sub LoadCalendarEvents(ByVal eLst As List(Of OMDB.DTO.Reminder), Optional loadHolidays As Boolean = False, Optional ByVal leavefromserver As Boolean = False)
        Try
            Dim sbMeetingStr As New StringBuilder
            Dim sbTaskStr As New StringBuilder
            Dim cEvent As OMDB.DTO.Reminder
            Dim mStartDate, mEndDate As DateTime
            Dim calstartdate, calenddate, evedate, bgclass, bulletclass, addbgclass As String
            Dim classname As String = "fc-title"
            Dim itemtitle As String

            Dim calendarEvents As New List(Of MonthCalendarEvent)
            Dim currentDate As Date = Now.Date
            Dim dtext As String, displaytitle As String
            Dim repeatdate As Date, enddaterepeat As Date
            Dim isdaterepeat As Boolean
            Dim reptype As Int16
            Dim isLeavePermission As Boolean, isSelfApproval As Boolean


            ' Holidays are drawn only on request in mode "D" with a leave calendar. Dated holidays
            ' must fall in the range; yearly ones are always included.
            If loadHolidays AndAlso TaskMode = "D" AndAlso _uLeaveSettings IsNot Nothing AndAlso _uLeaveSettings.Calendar IsNot Nothing Then
                _holidayList.Clear()
                Dim holidayList As List(Of HolidaysArgs) = (From r In _uLeaveSettings.Calendar.Holidays Where (ModRemind.ToDateTime(r.HolidayDate) >= _wcStartDate AndAlso ModRemind.ToDateTime(r.HolidayDate) <= _wcEndDate) OrElse r.IsEveryYear).ToList
                For Each el As HolidaysArgs In holidayList
                    If el.IsEveryYear Then
                        Dim cHoliday As Date = ModRemind.ToDateTime(el.HolidayDate)
                        ' A yearly holiday takes the year of the range start plus seven days. A
                        ' January grid that begins in late December therefore places a New Year
                        ' holiday in the new year rather than the old one.
                        dtext = ModRemind.ConvertDate(New Date((DateAdd(DateInterval.Day, 7, _wcStartDate)).Year, cHoliday.Month, cHoliday.Day))
                    Else
                        dtext = el.HolidayDate
                    End If
                    _holidayList.Add(ModRemind.ToDateTime(dtext).Date)
                    If Not ModRemind.IS_HOLIDAY_ENABLED Then
                        ' With the holiday filter off, the page still marks the day but with its
                        ' default colours.
                        webCalendar.Document.InvokeScript("changedefaultcolorforholiday", New String() {dtext, el.Name})
                    Else
                        webCalendar.Document.InvokeScript("changecolorforholiday", New String() {dtext, el.Name})
                    End If

                Next
            End If
            For Each cEvent In eLst
                dtext = String.Empty
                displaytitle = String.Empty
                bgclass = " timeevent"
                bulletclass = String.Empty
                addbgclass = String.Empty
                Dim ntype As Int16
                Int16.TryParse(cEvent.Type, ntype)
                ' Builds the display title from the type, details and status list. displaytitle
                ' keeps the value dtext holds after this call, so each repeat occurrence restarts
                ' its classes from it.
                cEvent.Title = ReminderActions.GetEventDisplayTitle(ntype, cEvent.Title, cEvent.Details, _taskStatusList, cEvent.CreatedBy, cEvent.TaskStatusID, cEvent.Duration, dtext, cEvent.RemoteServerID, cEvent.CreatedName)
                displaytitle = dtext
                ' A 1900 start or end is a placeholder, so the known end is copied over. A record
                ' with only one of them set becomes a single point in time.
                If (cEvent.StartTime.Year = 1900) Then cEvent.StartTime = cEvent.EndTime
                If (cEvent.EndTime.Year = 1900) Then cEvent.EndTime = cEvent.StartTime
                isLeavePermission = False
                isSelfApproval = False
                ' Edit permission and self-approval are worked out for everything except
                ' other-calendar entries, which always go out with permission 0.
                If (ntype <> ModRemind.ReminderType.OtherCalendar) Then
                    isLeavePermission = ReminderActions.HavePermissionToEdit(cEvent.Organizer, cEvent.CreatedBy, ModRemind.ConvertTypeToSource(ntype), cEvent.ModuleID, cEvent.UserRole, cEvent.OriginatedBy, "", cEvent.LastModifiedBy, 0, cEvent.IsApprovalRequested)
                    isSelfApproval = (cEvent.CreatedBy = cEvent.Organizer)
                End If
                ' Non-repeating branch. A start with a time sends exact start and end values. A
                ' midnight start sends a date-only start and a full date-time end.
                If cEvent.Repeat = "0" Then
                    mStartDate = cEvent.StartTime
                    mEndDate = cEvent.EndTime
                    If mStartDate.Hour > 0 OrElse mStartDate.Minute > 0 Then
                        calstartdate = ModRemind.ConvertExactDate(mStartDate)
                        calenddate = ModRemind.ConvertExactDate(mEndDate)
                    Else
                        calstartdate = ModRemind.ConvertDate(mStartDate)
                        calenddate = ModRemind.ConvertFullDateTime(mEndDate)
                    End If
                    Dim isSameDay As Boolean = mStartDate.Date = mEndDate.Date

                    ' For tasks, meetings and reminders, a timed event on a single day stays a
                    ' bullet with " timeevent". Anything else loses bgclass and is drawn as a bar,
                    ' and becomes all-day when it starts at midnight. For example, a task from
                    ' 09:00 to the next day's 10:00 is a bar but not all-day.
                    Select Case ntype
                        Case ModRemind.ReminderType.Task
                            bulletclass += " taskcolor"
                            If Not cEvent.IsAllDay Then
                                If cEvent.StartTime.Hour <> 0 OrElse cEvent.StartTime.Minute <> 0 Then
                                    If isSameDay Then Exit Select
                                End If
                                If cEvent.StartTime.Hour = 0 AndAlso cEvent.StartTime.Minute = 0 Then cEvent.IsAllDay = True
                                bgclass = String.Empty
                            End If
                        Case ModRemind.ReminderType.Meeting
                            bulletclass += " meetingcolor"
                            If Not cEvent.IsAllDay Then
                                If Not (cEvent.StartTime.Hour = 0 AndAlso cEvent.StartTime.Minute = 0) AndAlso isSameDay Then Exit Select
                                If cEvent.StartTime.Hour = 0 AndAlso cEvent.StartTime.Minute = 0 Then cEvent.IsAllDay = True
                                bgclass = String.Empty
                            End If
                        ' Leave is never all-day except with Duration 2. There the hour picks the
                        ' suffix: a start at LeaveDayTime.Morning adds ", 1st Half", and any other
                        ' non-zero start adds ", 2nd Half", or ", Start 2nd Half" when the leave
                        ' spans several days. A multi-day leave that ends at Morning adds ", End
                        ' 1st Half". Other durations keep the time-off bullet and stay timed.
                        Case ModRemind.ReminderType.Leave

                            cEvent.IsAllDay = False

                            If cEvent.Duration = 2 Then
                                bulletclass += " leavecolor"
                                cEvent.IsAllDay = True
                                bulletclass = String.Empty
                                bgclass = String.Empty
                                If cEvent.StartTime.Hour > 0 OrElse cEvent.EndTime.Hour > 0 Then
                                    If cEvent.StartTime.Hour > 0 Then
                                        If cEvent.StartTime.Hour = LeaveDayTime.Morning Then
                                            cEvent.Title = String.Format("{0}, 1st Half", cEvent.Title)
                                            dtext += " fc-firsthalf"
                                        Else
                                            cEvent.Title = String.Format("{0}, {1}2nd Half", cEvent.Title, IIf(cEvent.StartTime.Date <> cEvent.EndTime.Date, "Start ", ""))
                                            dtext += " fc-secondhalf"
                                        End If
                                    End If
                                    If Not cEvent.StartTime.Date = cEvent.EndTime.Date Then
                                        If cEvent.EndTime.Hour = LeaveDayTime.Morning Then
                                            cEvent.Title = String.Format("{0}, End 1st Half", cEvent.Title)
                                            dtext += " fc-firsthalf"
                                        End If
                                    End If
                                End If
                                calstartdate = ModRemind.ConvertDate(mStartDate)
                                calenddate = ModRemind.ConvertFullDateTime(mEndDate)
                            Else
                                bulletclass += " timeoffcolor"
                            End If
                        Case Else
                            bulletclass += " remindercolor"
                            If Not cEvent.IsAllDay Then
                                If Not (cEvent.StartTime.Hour = 0 AndAlso cEvent.StartTime.Minute = 0) AndAlso isSameDay Then Exit Select
                                If cEvent.StartTime.Hour = 0 AndAlso cEvent.StartTime.Minute = 0 Then cEvent.IsAllDay = True
                                bgclass = String.Empty
                                bulletclass = String.Empty
                            End If
                    End Select

                    ' Marked past only when both start and end fall before midnight today.
                    If mStartDate < currentDate AndAlso mEndDate < currentDate Then
                        dtext += " fc-past-event"
                    End If
                    ' ModuleID is the status value that IsFinishedEvent and GetLeaveExtraBgClass
                    ' switch on here. A closed task status overrides the result on the next line.
                    classname = IIf(IsFinishedEvent(cEvent.ReminderID, ntype, Now, mStartDate, mEndDate, cEvent.Repeat.Equals("1"), cEvent.ModuleID, cEvent.Duration), "fc-title finished", "")
                    If IsTaskClosedStatus(ntype, cEvent.TaskStatusID) Then classname = "fc-title finished"
                    ' Leave status classes such as " approved" are added only to locally loaded
                    ' records, not to leave lists delivered by the server.
                    If Not leavefromserver Then
                        addbgclass = GetLeaveExtraBgClass(ntype, cEvent.ModuleID)
                    End If
                    dtext += addbgclass
                    ' A status class goes into both dtext and bgclass, but into bgclass only while
                    ' bgclass has not been cleared, so bar-style entries carry it once and bullet
                    ' entries twice.
                    If Not String.IsNullOrEmpty(bgclass) Then bgclass = String.Concat(" ", addbgclass, bgclass)

                    Dim reminderID As String = cEvent.ReminderID, meetingKey As String
                    ' An other-calendar entry uses its Key as both id and eid. Its Application
                    ' name becomes a background class for all-day items or a "<name>color" bullet
                    ' class for the rest.
                    If ntype = ModRemind.ReminderType.OtherCalendar Then
                        reminderID = cEvent.Key : meetingKey = reminderID
                        If Not String.IsNullOrEmpty(cEvent.Application) AndAlso cEvent.IsAllDay Then
                            dtext = String.Concat(dtext, " ", cEvent.Application)
                        Else
                            bulletclass = String.Concat(bulletclass, " ", cEvent.Application, "color")
                        End If
                        isLeavePermission = False
                    Else
                        meetingKey = ModRemind.ToMeetingKey(cEvent.ReminderID, ModRemind.ConvertTypeToSource(ntype), cEvent.RemoteServerID)
                    End If
                    If ModRemind.IS_HOLIDAY_ENABLED AndAlso _holidayList.Count > 0 Then
                        If _holidayList.Contains(cEvent.StartTime.Date) Then dtext += " holiday-event"
                    End If
                    calendarEvents.Add(New MonthCalendarEvent With {.id = meetingKey, .type = ntype, .title = cEvent.Title, .start = calstartdate, .end = calenddate, .cname = classname, .bgclass = dtext + bgclass, .bulletclass = bulletclass, .allDay = cEvent.IsAllDay, .created_by = cEvent.CreatedBy, .rsid = cEvent.RemoteServerID, .eid = reminderID, .permission = Func.CBit(isLeavePermission), .selfapproval = Func.CBit(isSelfApproval)})
                Else
                    ' Walks from the later of the range start and the event's first date to the
                    ' range end. The step size sets the count: across a 42-day range a daily event
                    ' tries 42 dates, a monthly one 2 and a yearly one 1.
                    repeatdate = _wcStartDate.Date
                    enddaterepeat = _wcEndDate.Date
                    If repeatdate < cEvent.StartTime.Date Then repeatdate = cEvent.StartTime.Date
                    reptype = 0 : Int16.TryParse(cEvent.Repeat_option, reptype)
                    While repeatdate <= enddaterepeat
                        dtext = displaytitle
                        bgclass = " timeevent"
                        bulletclass = String.Empty
                        addbgclass = String.Empty
                        ' mStartDate and mEndDate hold the occurrence worked out for repeatdate.
                        ' An occurrence that starts outside the range is not drawn, but the walk
                        ' still goes on.
                        ReminderActions.GetConvertedDates(reptype, repeatdate, cEvent.StartTime, cEvent.EndTime, mStartDate, mEndDate, True)

                        isdaterepeat = True
                        If mStartDate.Date < _wcStartDate OrElse mStartDate.Date > _wcEndDate Then
                            isdaterepeat = False
                        End If

                        ' The step depends on the repeat option. A working-day repeat still steps
                        ' one day, but skips drawing days that the leave calendar's Weekdays
                        ' reports as 0.
                        Select Case reptype
                            Case RepeatOptions.Daily
                                repeatdate = repeatdate.AddDays(1)
                            Case RepeatOptions.WorkingDays
                                repeatdate = repeatdate.AddDays(1)
                                ' Weekdays returns 0 for a day the leave calendar treats as
                                ' non-working. Without leave settings no day is skipped.
                                If _uLeaveSettings IsNot Nothing AndAlso Plugin.LeaveActions.Weekdays(_uLeaveSettings.Calendar, mStartDate, mStartDate, False, False, #1/1/1900#, #1/1/1900#) = 0 Then isdaterepeat = False
                            Case RepeatOptions.Weekly : repeatdate = repeatdate.AddDays(7)
                            Case RepeatOptions.Monthly : repeatdate = repeatdate.AddMonths(1)
                            Case RepeatOptions.Yearly : repeatdate = repeatdate.AddYears(1)
                            Case Else : repeatdate = repeatdate.AddDays(1)
                        End Select
                        ' Each drawn occurrence gets its own finished, closed and status classes.
                        ' A timed occurrence on a single day stays a bullet with the bullet class
                        ' for its type. A midnight start becomes all-day with date-only values.
                        ' Every occurrence shares the record's meeting key as its id.
                        If isdaterepeat Then
                            classname = IIf(IsFinishedEvent(cEvent.ReminderID, ntype, Now, mStartDate, mEndDate, CBool(cEvent.Repeat), cEvent.ModuleID, cEvent.Duration), "fc-title finished", "")
                            If IsTaskClosedStatus(ntype, cEvent.TaskStatusID) Then classname = "fc-title finished"

                            dtext += GetLeaveExtraBgClass(ntype, cEvent.ModuleID)

                            calstartdate = ModRemind.ConvertExactDate(mStartDate)
                            calenddate = ModRemind.ConvertExactDate(mEndDate)
                            If mStartDate.Date = mEndDate.Date AndAlso (mStartDate.Hour > 0 OrElse mStartDate.Minute > 0) Then
                                cEvent.IsAllDay = False
                                bulletclass += ReminderActions.GetEventBulletClass(ntype)
                            Else
                                If mStartDate.Hour = 0 AndAlso mStartDate.Minute = 0 Then
                                    cEvent.IsAllDay = True
                                    calstartdate = ModRemind.ConvertDate(mStartDate)
                                    calenddate = ModRemind.ConvertFullDateTime(mEndDate)
                                End If
                                bgclass = String.Empty
                            End If
                            If ModRemind.IS_HOLIDAY_ENABLED AndAlso _holidayList.Count > 0 AndAlso _holidayList.Contains(mStartDate.Date) Then dtext += " holiday-event"
                            Dim exKey As String = ModRemind.ToMeetingKey(cEvent.ReminderID, ModRemind.ConvertTypeToSource(ntype), cEvent.RemoteServerID)
                            If mStartDate < currentDate AndAlso mEndDate < currentDate Then
                                dtext += " fc-past-event"
                            End If
                            calendarEvents.Add(New MonthCalendarEvent With {.id = exKey, .type = ntype, .title = cEvent.Title, .start = calstartdate, .end = calenddate, .cname = classname, .bgclass = dtext + bgclass, .bulletclass = bulletclass, .allDay = cEvent.IsAllDay, .created_by = cEvent.CreatedBy, .rsid = cEvent.RemoteServerID, .eid = cEvent.ReminderID, .permission = Func.CBit(isLeavePermission), .selfapproval = Func.CBit(isSelfApproval)})
                        End If
                    End While
                End If
            Next


            ' Non-working weekdays are pushed on every render, with "T" or "F" for the holiday
            ' filter, taken from the first letter of the upper-cased flag.
            If _uLeaveSettings IsNot Nothing AndAlso _uLeaveSettings.Calendar IsNot Nothing AndAlso _uLeaveSettings.Calendar.NonWorkingDays IsNot Nothing AndAlso _uLeaveSettings.Calendar.NonWorkingDays.Count > 0 Then
                For Each s As String In _uLeaveSettings.Calendar.NonWorkingDays
                    webCalendar.Document.InvokeScript("changecolorfornonworkingdays", New String() {s.ToLower(), ModRemind.IS_HOLIDAY_ENABLED.ToString.ToUpper.Substring(0, 1)})
                Next
            End If

            ' An empty batch sends nothing, so the page keeps what it already shows. Callers that
            ' replace events clear the page first.
            If calendarEvents.Count > 0 Then
                Dim json As String = ToObjectToString(calendarEvents)
                webCalendar.Document.InvokeScript("addallevents", New String() {json})
            End If
            calendarEvents = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only task and own-task records can be closed. A status matches only when both its source and
    ''' its id match, so the same id under another source does not count.
    ''' </summary>
    Private Function IsTaskClosedStatus(ByVal eType As Short, ByVal taskStatusID As Long) As Boolean
        Try
            If _taskStatusList Is Nothing Then Return False
            Select Case eType
                Case ModRemind.ReminderType.Task, ModRemind.ReminderType.OwnTask
                    Return _taskStatusList.Where(Function(s) s.Source = ModRemind.ConvertTypeToSource(eType) AndAlso s.TaskStatusId = taskStatusID AndAlso s.IsClosed = True).Count > 0
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Tasks always return False here. Otherwise an event is finished when its end has a time of
    ''' day that has passed; a date-only end never finishes. With no end it checks a timed start
    ''' that has passed. Leave ignores all of that. Status 3 is always finished. Statuses 1 and 2
    ''' finish when the end has passed for Duration 1, or when the end date is before today for
    ''' Duration 2, so a Duration 2 leave ending today finishes tomorrow.
    ''' </summary>
    Private Function IsFinishedEvent(ByVal eventid As Long, ByVal eventType As Short, ByVal currentDate As DateTime, ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal isRepeat As Boolean, Optional ByVal percentageCompleted As Long? = 0, Optional ByVal duration As Long? = 0) As Boolean
        Dim isFinished As Boolean
        Try
            If eventType = ModRemind.ReminderType.Task OrElse eventType = ModRemind.ReminderType.OwnTask Then
                Return False
            End If
            If (endTime.Year > 1900) Then
                If ((endTime.Hour > 0 OrElse endTime.Minute > 0) AndAlso endTime < Now) Then isFinished = True
            ElseIf startTime.Year > 0 Then
                If (startTime.Hour > 0 OrElse startTime.Minute > 0) Then
                    If startTime < Now Then
                        If (startTime.Date <= Now.Date) Then isFinished = True
                    End If
                End If
            End If
            If eventType = ModRemind.ReminderType.Leave Then
                isFinished = False
                Select Case percentageCompleted
                    Case 1, 2
                        Select Case duration
                            Case 1
                                If endTime < Now Then
                                    isFinished = True
                                End If
                            Case 2
                                If endTime.Date < Now.Date Then
                                    isFinished = True
                                End If
                        End Select
                    Case 3 : isFinished = True
                End Select
            End If
            Return isFinished
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Only leave gets a status class: 1 gives " approved", 2 " declined" and 3 " cancelled". Any
    ''' other status, or any other event type, gives an empty string.
    ''' </summary>
    Private Function GetLeaveExtraBgClass(ByVal eventType As Short, ByVal percentageCompleted As Long?) As String
        Try
            Dim bgclass As String = String.Empty
            If (eventType = ModRemind.ReminderType.Leave) Then
                Select Case percentageCompleted
                    Case 1 : bgclass = " approved"
                    Case 2 : bgclass = " declined"
                    Case 3 : bgclass = " cancelled"

                End Select
            End If
            Return bgclass
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Gated by the flag for its type string: "7" needs meetings, "8" or "9" tasks, and "10" leave
    ''' or time off matching its Duration. Every other type needs reminders. It then must pass
    ''' IsValidEvent and is drawn alone, without reloading holidays.
    ''' </summary>
    Private Sub AddNewEvent(ByVal cEvent As OMDB.DTO.Reminder)
        Try
            Select Case cEvent.Type
                Case "7" : If Not ModRemind.IS_MEETING_ENABLED Then Return
                Case "8", "9" : If Not ModRemind.IS_TASK_ENABLED Then Return
                Case "10"
                    If Not ModRemind.IS_LEAVE_ENABLED AndAlso Not ModRemind.IS_TIMEOFF_ENABLED Then Return
                    If (Not ModRemind.IS_LEAVE_ENABLED AndAlso cEvent.Duration = 2) OrElse (Not ModRemind.IS_TIMEOFF_ENABLED AndAlso cEvent.Duration = 1) Then
                        Return
                    End If
                Case Else : If Not ModRemind.IS_REMINDER_ENABLED Then Return
            End Select
            If Not IsValidEvent(cEvent) Then Exit Sub
            Dim cEventList As New List(Of OMDB.DTO.Reminder)
            cEventList.Add(cEvent)
            LoadCalendarEvents(cEventList)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Acts only when the signed-off user is the current user. Clicking Exit sets _exit, so
    ''' FormClosing closes the form instead of hiding it.
    ''' </summary>
    Public Sub OnUserSignOff(u As UserInfo)
        Try
            If Not Created OrElse IsDisposed Then Exit Sub
            BeginInvoke(DirectCast(Sub()
                                       Try
                                           If u.Key = UserServices.GetCurrentUser().Key Then
                                               ShowCalendarTrayIcon(False)
                                               mnuExit.PerformClick()
                                           End If
                                       Catch ex As Exception
                                           LogData("OnUserSignOff", ex)
                                       End Try
                                   End Sub, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the UI thread. The page body class and an extra stylesheet are applied again for the
    ''' new theme, and the form's own colours are set.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            If Not Created OrElse IsDisposed Then Exit Sub
            BeginInvoke(DirectCast(Sub()
                                       Try
                                           AppendStyleSheet(webCalendar)
                                           SetBackgroundColor()
                                       Catch ex As Exception
                                           LogData("OnThemeChange", ex)
                                       End Try
                                   End Sub, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Passes the template's theme flag and active and inactive colours to the base border form.
    ''' </summary>
    Private Sub SetBackgroundColor()
        Try
            MyBase.SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR, Template.INACTIVE_BG_COLOR, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only settings for the local server with a refresh request are taken up. They are reloaded
    ''' into _uLeaveSettings without redrawing the calendar.
    ''' </summary>
    Private Sub OnLeaveUserSettings(ByVal leaveSettings As UserLeaveSettings, ByVal needRefresh As Boolean, ByVal remoteServerID As Long)
        Try
            If IsDisposed OrElse Not needRefresh OrElse remoteServerID > 0 Then Return
            BeginInvoke(DirectCast(Sub()
                                       LoadLeaveSettings()
                                   End Sub, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The body class switches the page script's theme. The new sheet is created at index
    ''' styleSheets.length, so it comes after the month styles that AssignStyleSheet puts at index 0
    ''' and wins when rules have equal specificity. Dark-theme rules go before the scrollbar rules
    ''' in the same sheet.
    ''' </summary>
    Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            If wBrowser.IsDisposed Then Exit Sub
            If wBrowser.Document Is Nothing Then Return

            Dim themeClass As String = String.Empty
            If Template.IS_DARK_THEME Then themeClass = "dark-theme"

            wBrowser.Document.InvokeScript("setbodyclassname", New String() {themeClass})

            Dim htmlDoc As mshtml.IHTMLDocument = wBrowser.Document.DomDocument
            Dim sHead As mshtml.IHTMLStyleSheet = htmlDoc.createStyleSheet("", htmlDoc.styleSheets.length)
            Dim css As String = HtmlHelperMonth.GetSlimScrollBarCSS()
            If Template.IS_DARK_THEME Then
                css = HtmlHelperMonth.GetMonthlyDarkThemeCss() & vbCrLf & css
            End If
            sHead.cssText = css
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Function WebCalendar_MouseDoubleClick(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try

        Catch
        End Try

    End Function
    ''' <summary>
    ''' Records the point only for the right button, which is 2 in the mshtml event model, so the
    ''' context menus open where the user clicked.
    ''' </summary>
    Private Sub WebCalendar_mousedown(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            If pEvtObj.button <> 2 Then Exit Sub
            _xPoint = pEvtObj.clientX
            _yPoint = pEvtObj.clientY
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs only while there is no document yet. The blank page gives a document at once and the
    ''' markup is written straight into it (a DocumentText load would later replace it), which
    ''' AssignStyleSheet works on next within the same Load.
    ''' </summary>
    Public Sub BrowserControlDocumentWrite()
        Try
            If webCalendar.Document Is Nothing Then
                Dim htmlString As String = String.Format("<html><body>{0}</body></html>", GetCalendarHtml())
                webCalendar.Navigate("about:blank")
                webCalendar.Document.Write(htmlString)
            End If
            ' Set once and before any page handler can call window.external, since those calls
            ' need a scripting object.
            If webCalendar.ObjectForScripting Is Nothing Then webCalendar.ObjectForScripting = _calendarScript
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the left panel, the calendar container and the pop-out buttons. The "My" and "All"
    ''' options show their task count plus the active reminder count when the sum is above zero; a
    ''' count of 3 with 2 reminders shows " (5)". Room keys and names are HTML-encoded. All
    ''' checkboxes start checked until LoadDefaultSettings sends the saved state.
    ''' </summary>
    Private Function GetCalendarHtml()
        Try
            Dim otTask As New OTProjectTask, cnt1 As Long
            Dim myTaskCnt As String = "", allTaskCnt As String = ""
            Dim sb As New StringBuilder
            Dim chatRooms As List(Of ChatRoomInfo) = Nothing

            chatRooms = UserServices.GetChatRooms
            chatRooms = chatRooms.OrderBy(Function(c) c.ChatRoomName).ToList

            Dim tCount As List(Of OTTaskCountArgs) = otTask.GetProjectMeetingCount(ModRemind.OTDB, UserServices.GetCurrentUserID(), "")
            cnt1 = OMDB.GetActiveReminderCount(UserServices.GetCurrentUserID())
            Dim tCountTotal As Long
            HtmlHelper.EmbedImageToSourcePath(GetResourceImage("dot_vertical_b", "dot_vertical_g"), ModRemind.GetTemplateValue("dot_vertical_b.png", "dot_vertical_g.png"), True)

            For Each t As OTTaskCountArgs In tCount
                tCountTotal = t.Count + cnt1
                Select Case t.Type
                    Case "M" : If tCountTotal > 0 Then myTaskCnt = String.Format(" ({0})", tCountTotal)
                    Case "A" : If tCountTotal > 0 Then allTaskCnt = String.Format(" ({0})", tCountTotal)
                End Select
            Next
            HtmlHelper.EmbedImageToSourcePath(My.Resources.leave_management_18, "leave_management_18.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.settings_18, "settings_18.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.add_22, "add_22.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_g_18, "plus_g_18.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_b_18, "plus_b_18.png", True)

            HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_down, "arrow_down.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_down_b, "arrow_down_b.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_up, "arrow_up.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_up_b, "arrow_up_b.png", True)
            Dim loading_Img As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"), True)

            With sb
                .Append("<div id='leftcontainer' class='split leftcontainer'>")
                .Append("<div class='control-box noborder' onclick=""focustocontrol('cbochatroom')"">")
                .Append("<select tabindex='1' class='form-control action-select dropdown' id='cbochatroom' onchange='selectchatroom(this)'>")
                .AppendFormat("<option value='{0}'>{2}{1}</option>", "M", myTaskCnt, ModRemind.ChangeLanguageForText("My"))
                .AppendFormat("<option value='{0}'>{2}{1}</option>", "A", allTaskCnt, ModRemind.ChangeLanguageForText("All"))
                For Each cRoom As ChatRoomInfo In chatRooms
                    .AppendFormat("<option value='{0}'>{1}</option>", WebUtility.HtmlEncode(cRoom.ChatRoomKey), WebUtility.HtmlEncode(cRoom.ChatRoomName))
                Next
                .Append("</select>")
                .Append("</div>")
                ' The task filter appears only when the host supports tasks. GetCalendarEvents
                ' checks the same condition.
                If ModRemind.PHost.IsTaskEnabled() Then
                    .Append("<div class='control-box-task noborder task' onclick=""raisecheckboxchangeevent('chktask');"">")
                    .Append("<input tabindex='2' type='checkbox' class='checktasks' id='chktask' onclick='event.stopPropagation();' onchange='taskchange(this)' checked>")
                    .AppendFormat("<label class='taskcaption'>{0}</label>", ModRemind.ChangeLanguageForText("Tasks"))
                    .Append("</div>")
                End If
                .Append("<div class='control-box-task noborder meeting' onclick=""raisecheckboxchangeevent('chkmeeting');"">")
                .Append("<input tabindex='3' type='checkbox' class='checktasks' id='chkmeeting' onclick='event.stopPropagation();' onchange='meetingchange(this)' checked>")
                .AppendFormat("<label class='taskcaption'>{0}</label>", ModRemind.ChangeLanguageForText("Meeting"))
                .Append("</div>")
                .Append("<div class='control-box-task noborder reminder' onclick=""raisecheckboxchangeevent('chkreminder');"">")
                .Append("<input tabindex='4' type='checkbox' class='checktasks' id='chkreminder' onclick='event.stopPropagation();' onchange='reminderchange(this)' checked>")
                .AppendFormat("<label class='taskcaption' >{0}</label>", ModRemind.ChangeLanguageForText("Reminder"))
                .Append("</div>")
                .Append("<div class='control-box-task noborder leave' onclick=""raisecheckboxchangeevent('chkleave');"">")
                .Append("<input tabindex='5' type='checkbox' class='checktasks' id='chkleave' onclick='event.stopPropagation();' onchange='leavechange(this)' checked>")
                .AppendFormat("<label class='taskcaption'>{0}</label>", ModRemind.ChangeLanguageForText("Leave"))
                .Append("</div>")

                .Append("<div class='control-box-task noborder timeoff' onclick=""raisecheckboxchangeevent('chktimeoff');"">")
                .Append("<input tabindex='5' type='checkbox' class='checktasks' id='chktimeoff' onclick='event.stopPropagation();' onchange='timeoffchange(this)' checked>")
                .AppendFormat("<label class='taskcaption'>{0}</label>", ModRemind.ChangeLanguageForText("Time Off"))
                .Append("</div>")

                .Append("<div class='control-box-task noborder holiday' onclick=""raisecheckboxchangeevent('chkholiday');"">")
                .Append("<input tabindex='6' type='checkbox' class='checktasks' id='chkholiday' onclick='event.stopPropagation();' onchange='holidaychange(this)' checked>")
                .AppendFormat("<label class='taskcaption'>{0}</label>", ModRemind.ChangeLanguageForText("Holiday"))
                ' The holiday expand arrow is written only when leave settings hold holidays at
                ' the time of building, which is why Load reads leave settings before writing the
                ' document.
                If _uLeaveSettings IsNot Nothing AndAlso _uLeaveSettings.Calendar IsNot Nothing AndAlso _uLeaveSettings.Calendar.Holidays.Count > 0 Then
                    .Append("<span class='holiday-arrow' onclick='event.stopPropagation(); toggleholidays(this);'></span>")
                End If
                .Append("</div>")
                .Append("<div id='holiday-list' style='display:none;'>")
                .Append("</div>")
                .Append("<div class='other-calendars'>")
                .Append("<div class='sub-header'>")
                .AppendFormat("{0}", ModRemind.ChangeLanguageForText("Other Calendars"))
                .Append("<span class='oc-add' onclick=""window.external.AddOtherCalendar('');""></span>")
                .Append("</div>")
                .Append("<div id='other-calendars-holder'>")
                '' other calendar details goes here

                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                .Append("<div id='bottom-settings' class='left-bottom'>")
                .Append("<div class='left-bottom-add'>")
                .AppendFormat("<span class='lb-add' onclick='window.external.OpenNewMeetingInCalendarMonthView();' title='{0}'></span>", ModRemind.ChangeLanguageForText("New Event"))
                .Append("</div>")
                .Append("<ul>")
                .Append("<li id='leave-management' onclick='window.external.ShowLeaveManagement();'>")
                .AppendFormat("<span class='img-cover'></span> {0}", ModRemind.ChangeLanguageForText("Leave Management"))
                .Append("<div id='leave-badge' class='tab-badge tab-badge-new'><div class='tab-badge-num'></div></div>")
                .Append("</li>")
                .Append("<li id='le-settings' onclick='window.external.ShowCalendarSettings();'>")
                .AppendFormat("<span class='img-cover'></span> {0}", ModRemind.ChangeLanguageForText("Settings"))
                .Append("</li>")
                .Append("</ul>")
                .Append("</div>")
                .Append("<div class='split rightcontainer'>")
                .AppendFormat("<div id='calendar-loading' class='calendar-loading'><img src='{0}' /></div>", loading_Img)
                .Append("<div class='ui container'>")
                .Append("<div class='ui grid'>")
                .Append("<div class='ui sixteen column'>")
                .Append("<div class='fc fc-unthemed fc-ltr' id='calendar'>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")


                .Append("</div>")
                .Append("<div class='separate-window'>")
                .AppendFormat("<button id='btnshownewwindow' type='button' class='fc-sepwin-button fc-button fc-state-Default fc-corner-left fc-corner-right' onmouseover='addhoverclass(this, 1)' onmouseout='addhoverclass(this, 0)' onclick='showinnewwindow(this);'  title='{0}'><span class='ic-popout'></span><span class='ic-popin'></span></button>", ModRemind.ChangeLanguageForText("Show in new window"))
                .Append("</div>")
                .AppendFormat("<div class='more-settings' title='{0}' onclick='window.external.ShowMoreSettings();'></div>", ModRemind.ChangeLanguageForText("More"))
            End With
            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
            Return String.Empty
        End Try
    End Function
    Private Sub PrintHtml()
        Try
            Console.WriteLine(webCalendar.Document.Body.InnerHtml)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The month styles go in first at index 0. The calendar JavaScript is added as a script
    ''' element in the head, so every function called later through InvokeScript exists. Theme
    ''' styles are then layered on top. This must finish before Init uses the page.
    ''' </summary>
    Public Sub AssignStyleSheet()
        Try
            Dim htmlDoc As mshtml.IHTMLDocument = webCalendar.Document.DomDocument
            Dim docStyle As mshtml.IHTMLStyleSheet = htmlDoc.createStyleSheet("", 0)
            docStyle.cssText = HtmlHelperMonth.GetCalendarMonthStyles()

            Dim head As HtmlElement = webCalendar.Document.GetElementsByTagName("head")(0)
            Dim scriptEl As HtmlElement = webCalendar.Document.CreateElement("script")

            Dim element As mshtml.IHTMLScriptElement = scriptEl.DomElement
            element.text = HtmlHelperMonth.GetCalendarMonthViewJS
            head.AppendChild(scriptEl)

            AppendStyleSheet(webCalendar)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty stored key falls back to "M". "M" and "A" run in mode "D", and any other key is a
    ''' chat room in mode "C". The dropdown is set and calendarready is sent before the saved
    ''' filters and the first load, so the page is set up before it gets events.
    ''' </summary>
    Public Sub Init()
        Try
            Dim cKey As String
            Dim cMode As String
            Dim lastActivatedKey = (New OTSettings).GetSettingValue(ModRemind.OTDB, "calendar_selected_menu_key")
            If String.IsNullOrEmpty(lastActivatedKey) Then lastActivatedKey = "M"
            If lastActivatedKey = "M" OrElse lastActivatedKey = "A" Then
                cKey = lastActivatedKey
                cMode = "D"
            Else
                cMode = "C"
                cKey = lastActivatedKey
            End If
            SetProjectModeAndKey(cMode, cKey)
            webCalendar.Document.InvokeScript("setvaluetochatroom", New String() {cKey})
            webCalendar.Document.InvokeScript("calendarready")
            LoadDefaultSettings()
            LoadCalendarEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Both loading calls do nothing when the browser is gone or has no document, so they are
    ''' harmless during shutdown.
    ''' </summary>
    Public Sub ShowCalendarLoading()
        Try
            If webCalendar.IsDisposed OrElse webCalendar.Document Is Nothing Then Exit Sub
            webCalendar.Document.InvokeScript("showcalendarloading")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub HideCalendarLoading()
        Try
            If webCalendar.IsDisposed OrElse webCalendar.Document Is Nothing Then Exit Sub
            webCalendar.Document.InvokeScript("hidecalendarloading")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Lets the page script re-lay out the calendar whenever the client area changes size.
    ''' </summary>
    Private Sub CalendarMonthView_ClientSizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ClientSizeChanged
        Try
            If webCalendar.IsDisposed OrElse webCalendar.Document Is Nothing Then Exit Sub
            webCalendar.Document.InvokeScript("windowresize")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the editor with id 0 for the current mode and key, on _currentDate as a date-only
    ''' string.
    ''' </summary>
    Public Sub NewMeetingClick()
        Try
            ModRemind.PHost.SetCalendarMonthView(True)
            ReminderActions.OpenMeeting(0, 7, TaskMode, TaskKey, False, ModRemind.ConvertDate(_currentDate), Nothing, True, 0, 0, "", 0, "", False, Nothing, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuNewMeeting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewEvent.Click
        Try
            ModRemind.PHost.SetCalendarMonthView(True)
            NewMeetingClick()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub DuplicateMeeting()
        Try
            ReminderActions.DuplicateMeeting(_currentEventID, _currentEventType, "", "", True, "", Nothing, _currentRemoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Other-calendar entries open with id -1 and their key as notesKey. Other entries parse the
    ''' stored id, so a non-numeric id opens as 0.
    ''' </summary>
    Private Sub EditMeeting()
        Try
            ModRemind.PHost.SetCalendarMonthView(True)
            Dim meetingID As Long
            Dim nType As Short = _currentEventType, notesKey As String = String.Empty
            Select Case nType
                Case ModRemind.ReminderType.OtherCalendar
                    meetingID = -1 : notesKey = _currentEventID
                Case Else
                    Int64.TryParse(_currentEventID, meetingID)
            End Select
            ReminderActions.OpenMeeting(meetingID, _currentEventType, TaskMode, TaskKey, True, "", Nothing, True, 0, 0, notesKey, _currentRemoteServerID, "", False, Nothing, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuEditMeeting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenEvent.Click
        EditMeeting()
    End Sub
    ''' <summary>
    ''' Chooses the delete source code from the event type: "mt", "le", "ot" or "". All other types
    ''' are local reminders and go to DeleteReminder.
    ''' </summary>
    Private Sub munDeleteMeeting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteEvent.Click
        Try
            Dim meetingID As Long : Int64.TryParse(_currentEventID, meetingID)
            Select Case _currentEventType
                Case ModRemind.ReminderType.Meeting 'For Meeting Event
                    DeleteEventMeeting(meetingID, "mt")
                Case ModRemind.ReminderType.Leave
                    DeleteEventMeeting(meetingID, "le")
                Case ModRemind.ReminderType.OwnTask
                    DeleteEventMeeting(meetingID, "ot")
                Case ModRemind.ReminderType.Task
                    DeleteEventMeeting(meetingID, "")
                Case Else
                    DeleteReminder()
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Looks the reminder up by id, or else by the current user and title. It asks for confirmation
    ''' and deletes from the local store. It starts a note sync only when PHost.IsAbove1_9_33Server
    ''' is true, and then removes the entry from the page.
    ''' </summary>
    Private Sub DeleteReminder()
        Dim drawingImage As New Bitmap(1, 1)
        Try

            Dim cReminderid As Long = _currentEventID
            Dim cReminder As OMDB.DTO.Reminder = OMDB.GetReminder(cReminderid)
            If cReminder Is Nothing Then
                If Not String.IsNullOrEmpty(_currentEventTitle) Then
                    cReminder = OMDB.GetReminderforValue(UserServices.GetCurrentUserID(), _currentEventTitle)
                End If
                If cReminder Is Nothing Then Return
            End If
            If MsgBox(ModRemind.ChangeLanguageForText("Are you sure to delete this event?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question, Modcommon.PRODUCT_NAME) = vbYes Then
                OMDB.DeleteReminder(UserServices.GetCurrentUserID, cReminder.Key, cReminder.ReminderID)
                cReminder = Nothing
                If ModRemind.PHost.IsAbove1_9_33Server Then
                    ModRemind.ISYNC_SERVER.ThreadSynchronizeNotesWithServer(ModRemind.PHost, ModRemind.PLUGIN_ID, ModRemind.OM_DB_PATH, -1)
                End If
                RemoveCalendarEvent()
            End If
        Catch ex As Exception
            LogData(ex)
        Finally
            drawingImage.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the meeting key from the current event. An id that is not numeric becomes 0.
    ''' </summary>
    Private Sub RemoveCalendarEvent()
        Try
            Dim eventID As Long
            Int64.TryParse(_currentEventID, eventID)
            RemoveCalendarEvent(eventID, ModRemind.ConvertTypeToSource(_currentEventType), _currentRemoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub RemoveCalendarEvent(ByVal eventID As Long, ByVal source As String, Optional ByVal remoteServerID As Long = 0)
        Try
            webCalendar.Document.InvokeScript("removecalevent", New String() {ModRemind.ToMeetingKey(eventID, source, remoteServerID)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Ids of zero or below are ignored. For "mt", "le" and "", an admin-only chat project or a
    ''' failed HavePermissionToDelete stops the delete with a message. After confirmation, "ot"
    ''' deletes are sent as a message to the Task plugin, with rsid only for remote servers, and the
    ''' page is not changed here. Other sources are deleted through I_SYNC_TASK and removed from the
    ''' page at once.
    ''' </summary>
    Private Sub DeleteEventMeeting(ByVal meetingID As Long, ByVal source As String)
        Try
            If meetingID <= 0 Then Exit Sub
            Dim otMeeting As OTProjectTaskArgs = New OTProjectTask().GetProjectTask(ModRemind.OTDB, meetingID, source, _currentRemoteServerID)
            If otMeeting Is Nothing Then Exit Sub
            Dim chatLeaveType As String = New OTProjectTaskUsers().GetProjectTaskUserRole(ModRemind.OTDB, meetingID, UserServices.GetCurrentUserID(), _currentRemoteServerID)
            Select Case source
                Case "mt", "le", ""

                    If (otMeeting.ProjectID > 0 AndAlso ReminderActions.ValidateAdminOnlyChat(otMeeting.ProjectName)) OrElse Not ReminderActions.HavePermissionToDelete(otMeeting.AssigneeID, otMeeting.CreatedBy, otMeeting.Source, CShort(otMeeting.PercentageComplete), chatLeaveType) Then
                        MessageBox.Show(ModRemind.ChangeLanguageForText("Sorry! You don't have permission to delete"), Modcommon.PRODUCT_NAME, MessageBoxButtons.OK)
                        Exit Sub
                    End If


            End Select
            If MessageBox.Show(ModRemind.ChangeLanguageForText("Are you sure to delete this event?"), Modcommon.PRODUCT_NAME, MessageBoxButtons.YesNo) <> Windows.Forms.DialogResult.Yes Then Exit Sub
            Dim projectID As Long = otMeeting.ProjectID
            If source = "ot" Then
                Dim cMsg As New BELREDOR.Packet.protocol.client.Message
                cMsg.Id = meetingID
                cMsg.SetAttribute("deletetask", "1")
                cMsg.SetAttribute("source", source)
                cMsg.SetAttribute("projectid", projectID)
                If _currentRemoteServerID > 0 Then
                    cMsg.SetAttribute("rsid", _currentRemoteServerID)
                End If
                cMsg.Body = otMeeting.GroupChatKey
                ModRemind.PHost.SendMessageToMyPlugin("Task", cMsg)
            Else
                ModRemind.I_SYNC_TASK.DeleteTask(ModRemind.OTDB, UserServices.GetCurrentUserID(), meetingID, source, projectID, otMeeting.GroupChatKey, _currentRemoteServerID)
                RemoveCalendarEvent()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub AddEvents(ByVal eveList As List(Of OMDB.DTO.Reminder))
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Releases everything the form set up: the standalone flag, the tray icon, the host's
    ''' month-view flag, the global form reference, the embedded panels, the event handlers and the
    ''' other-calendar events.
    ''' </summary>
    Private Sub CalendarMonthView_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            OMDB.SaveSettingstoDB("CalendarMonthViewStandAlone", False)
            ShowCalendarTrayIcon(False)
            ModRemind.PHost.SetCalendarMonthView(False)
            ModRemind.CALENDAR_MONTH_VIEW_FORM = Nothing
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
            webCalendar.Document.InvokeScript("clearevents")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same as RefreshEventsOnly, but the other-calendar events are also cleared before the reload.
    ''' </summary>
    Public Sub RefreshReminder()
        Try
            ClearEvents()
            OtherCalendars.ClearEvents()
            LoadCalendarEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub DelayRefreshEventsOnly()
        Try
            If (ToDoIntervalTask.CheckTaskExists("DELAYREFRESHEVENTSONLY")) Then Return
            ToDoIntervalTask.Add("DELAYREFRESHEVENTSONLY", AddressOf BeginInvokeRefreshEventsOnly, 1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub BeginInvokeRefreshEventsOnly()
        Try
            If Not Created OrElse IsDisposed Then Exit Sub
            BeginInvoke(DirectCast(Sub() RefreshEventsOnly(), MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Any note-sync result schedules the delayed reload instead of reloading at once.
    ''' </summary>
    Public Sub OnRefreshReminder(ByVal resultArgNotes As SharedNotesResultArg)
        Try
            If Not Created OrElse IsDisposed Then Exit Sub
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
    Private Sub mnuRefreshReminder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRefreshReminder.Click
        RefreshReminder()
    End Sub

    Private Sub mnuSyncReminder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSyncReminder.Click
        Try
            ReminderActions.SyncAll()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
#Region "Window Events"

    ''' <summary>
    ''' Size and position are always saved. Only a close by the user, without Exit and with the tray
    ''' option on, is cancelled and turned into hiding. Other close reasons close the form.
    ''' </summary>
    Private Sub CalendarMonthView_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            SavePluginSizeLocation()
            If e.CloseReason = CloseReason.UserClosing AndAlso Not _exit AndAlso _isLoadEnabled Then
                ShowCalendarTrayIcon(True)
                e.Cancel = True
                Me.Hide()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A right click is left to the tray menu; any other button restores the window.
    ''' </summary>
    Private Sub NotifyIcon1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseClick
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then Exit Sub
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
    ''' <summary>
    ''' A minimized or hidden window is shown and restored to maximized or normal according to
    ''' lblMax.Tag. In both paths it is raised with MakeWindowTop and focused. Saved bounds are then
    ''' applied again.
    ''' </summary>
    Public Sub ShowCalendarWindow()
        Try
            If Me.WindowState = FormWindowState.Minimized OrElse Not Me.Visible Then
                Me.Visible = True
                If Me.WindowState <> FormWindowState.Maximized Then
                    If lblMax.Tag = "Max" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
                Me.Show()
                Me.Activate()
                Me.BringToFront()
                ModRemind.MakeWindowTop(CLng(Me.Handle))
                SetFocus(CInt(Me.Handle))
            Else
                Me.Activate()
                Me.BringToFront()
                ModRemind.MakeWindowTop(CLng(Me.Handle))
                SetFocus(CInt(Me.Handle))
            End If
            SetWindowSizeLocation()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The maximum size is capped to the screen working area. For a stored "M" the form is
    ''' maximized and the tag is set to "Max". Saved bounds are applied whenever width and height
    ''' are positive. Without them the form is centred on the virtual screen: a 1920-pixel-wide
    ''' screen and a 1000-pixel form give a left edge of 460.
    ''' </summary>
    Public Sub SetWindowSizeLocation()
        Try
            Me.MaximumSize = Modcommon.SystemScreenWorkingAreaSize(Me)
            If _windowState.Equals("M") Then
                Me.Location = New Point(0, 0)
                Me.Size = Me.MaximumSize
                Me.WindowState = FormWindowState.Maximized
                lblMax.Tag = "Max"
            Else
                lblMax.Tag = ""
            End If
            If _width > 0 AndAlso _height > 0 Then
                Width = _width : Height = _height
                Me.Location = New Drawing.Point(_left, _top)
            Else
                Me.Left = (Modcommon.SystemVirtualScreenWidth / 2) - (Me.Width / 2)
                Me.Top = (Modcommon.SystemVirtualScreenHeight / 2) - (Me.Height / 2)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' _exit must be set before Close so FormClosing does not turn the close into a hide.
    ''' </summary>
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Try
            _exit = True
            Me.Close()
            Me.Dispose(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpen.Click
        Try
            ShowCalendarWindow()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuDuplicateEvent_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDuplicateEvent.Click
        DuplicateMeeting()
    End Sub

    ''' <summary>
    ''' Flips the check mark first, so SetLoadChange gets the new state.
    ''' </summary>
    Private Sub mnuLoadStartup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLoadStartup.Click
        Try
            mnuLoadStartup.Checked = Not mnuLoadStartup.Checked
            SetLoadChange(mnuLoadStartup.Checked)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Converts the task records into reminder records for their server and passes them through
    ''' UpdateReminder, which filters them by type, range and project.
    ''' </summary>
    Private Sub OnReloadTasks(ByVal oMeetings As List(Of OTProjectTaskArgs), ByVal noNeedSorting As Boolean, ByVal remoteServerID As Long)
        Try
            If Not Created OrElse IsDisposed Then Exit Sub
            BeginInvoke(DirectCast(Sub()
                                       Try
                                           If oMeetings Is Nothing OrElse oMeetings.Count = 0 Then Exit Sub
                                           Dim cEventList As List(Of OMDB.DTO.Reminder) = Nothing
                                           Dim cUserID As Long = UserServices.GetCurrentUserID()
                                           cEventList = ReminderActions.ConvertToReminder(oMeetings, remoteServerID)
                                           If cEventList.Count = 0 Then Exit Sub
                                           UpdateReminder(cEventList)
                                       Catch ex As Exception
                                           LogData("OnReloadTasks", ex)
                                       End Try
                                   End Sub, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Also requires a created handle before queuing. Each id is removed with the same source and
    ''' remote server id.
    ''' </summary>
    Private Sub OnDeletedTasks(ByVal meetingIDs() As Long, ByVal source As String, ByVal remoteServerID As Long)
        Try
            If Not Created OrElse IsDisposed Then Exit Sub
            If IsHandleCreated Then
                BeginInvoke(DirectCast(Sub()
                                           Try
                                               For Each meetingID As Long In meetingIDs
                                                   RemoveCalendarEvent(meetingID, source, remoteServerID)
                                               Next
                                           Catch ex As Exception
                                               LogData("OnDeletedTasks", ex)
                                           End Try
                                       End Sub, MethodInvoker))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
#Region "Leave Management"

    ''' <summary>
    ''' The form is made non-top-level so it can sit inside pnlContainer as a child control. Its
    ''' FormClosed handler hides the panel again. ShowCalendarSettings below embeds the settings
    ''' form the same way.
    ''' </summary>
    Public Sub ShowLeaveManagement()
        Try
            Dim oLeaveManagement As New BELREDOR.Leave.Admin.LeaveManagement
            oLeaveManagement.TopLevel = False
            oLeaveManagement.Dock = DockStyle.Fill
            oLeaveManagement.FormBorderStyle = FormBorderStyle.None
            AddHandler oLeaveManagement.FormClosed, AddressOf OnFormClosed
            oLeaveManagement.Show()
            oLeaveManagement.ShowBorder(True, oLeaveManagement.lblTitle.Text)
            pnlContainer.Controls.Add(oLeaveManagement)
            pnlContainer.Visible = True
            pnlContainer.BringToFront()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ShowCalendarSettings()
        Try
            Dim oSetting As New CalendarSetting
            oSetting.TopLevel = False
            oSetting.Dock = DockStyle.Fill
            oSetting.FormBorderStyle = FormBorderStyle.None
            AddHandler oSetting.FormClosed, AddressOf OnFormClosed
            oSetting.Show()
            oSetting.ShowBorder(True, oSetting.lblTitle.Text)
            pnlContainer.Controls.Add(oSetting)
            pnlContainer.Visible = True
            pnlContainer.BringToFront()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The handler is removed before the panel is hidden, so a form closed this way is not handled
    ''' twice.
    ''' </summary>
    Private Sub OnFormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        Try
            RemoveHandler CType(sender, Form).FormClosed, AddressOf OnFormClosed
            HidePanelContainer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub ClearPanelCointainer()
        Try
            ' Only leave-management and settings forms are closed and disposed. Their handler is
            ' removed first so closing them does not also run HidePanelContainer. Any other
            ' controls are simply cleared.
            If Me.pnlContainer.Controls.Count = 0 Then Exit Sub
            ' Backwards: disposing a form takes it out of Controls.
            For i As Int16 = pnlContainer.Controls.Count - 1 To 0 Step -1
                Dim controlName As Type = Me.pnlContainer.Controls(i).GetType
                If controlName = GetType(BELREDOR.Leave.Admin.LeaveManagement) OrElse controlName = GetType(CalendarSetting) Then
                    Dim frm As Form = pnlContainer.Controls.Item(i)
                    RemoveHandler frm.FormClosed, AddressOf OnFormClosed
                    frm.Close()
                    frm.Dispose()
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
    ''' <summary>
    ''' Tells the page whether the current user approves leave for everyone, as a 0 or 1 bit.
    ''' </summary>
    Private Sub ShowLeaveManagementLeftPanel()
        Try

            Dim isApprover As Boolean = ModRemind.PHost.IsAmManagerForAll()
            webCalendar.Document.InvokeScript("toggleleavemanagement", New String() {Func.CBit(isApprover)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A positive count switches the tray icon and badge image to their alert forms. A zero count
    ''' restores them and refreshes the leave entry. A user who is not an approver but has
    ''' ApprovedUsers in the leave settings still gets the leave entry turned on when the count is
    ''' zero.
    ''' </summary>
    Private Sub OnLeaveCountNotify(ByVal cnt As Short)
        Try
            If Not Created OrElse IsDisposed Then Exit Sub
            BeginInvoke(DirectCast(Sub()
                                       Try
                                           Dim leav_new As String
                                           If (cnt > 0) Then
                                               NotifyIcon1.Icon = My.Resources.meeting_32_o
                                               leav_new = HtmlHelper.EmbedImageToSourcePath(My.Resources.leave_admin_new_o_b, "leave_admin_new_o_b.png", True)
                                           Else
                                               NotifyIcon1.Icon = My.Resources.meeting_32
                                               leav_new = HtmlHelper.EmbedImageToSourcePath(My.Resources.leave_admin_new, "leave_admin_new.png", True)
                                               ShowLeaveManagementLeftPanel()
                                           End If
                                           Dim isApprover As Boolean = ModRemind.PHost.IsAmManagerForAll()
                                           webCalendar.Document.InvokeScript("setalerleavemanagment", New String() {cnt, leav_new, Func.CBit(isApprover)})
                                           If Not isApprover AndAlso cnt = 0 AndAlso _uLeaveSettings IsNot Nothing AndAlso Not String.IsNullOrEmpty(_uLeaveSettings.ApprovedUsers) Then
                                               webCalendar.Document.InvokeScript("toggleleavemanagement", New String() {1})

                                           End If

                                       Catch ex As Exception
                                           LogData("OnLeaveCountNotify", ex)
                                       End Try
                                   End Sub, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Placeholder ends are filled from each other, and records outside the selected project are
    ''' rejected. Meetings, tasks, own tasks and leave use start and end and are rejected on hold;
    ''' other types use ReminderTime for both ends. Repeating events pass when they have no repeat
    ''' option or in month view; otherwise their first occurrence must overlap the range.
    ''' Non-repeating events need range start on or before their end date and range end on or after
    ''' their start date.
    ''' </summary>
    Public Function IsValidEvent(ByVal cEvent As OMDB.DTO.Reminder) As Boolean
        Try
            Dim eType As Short = Val(cEvent.Type), isValid As Boolean, stDate, enDate As DateTime
            If cEvent.EndTime.Year <= 1900 Then cEvent.EndTime = cEvent.StartTime
            If cEvent.StartTime.Year <= 1900 Then cEvent.StartTime = cEvent.EndTime
            'Validate Project Key, Projects.Key=remoteserver-key for Shared Project
            If ReminderActions.IsValidProject(TaskMode, TaskKey, eType, cEvent.ProjectName, cEvent.Organizer, cEvent.CreatedBy, Nothing) = False Then Return False
            Select Case eType
                Case ModRemind.ReminderType.Meeting, ModRemind.ReminderType.Task, ModRemind.ReminderType.OwnTask, ModRemind.ReminderType.Leave
                    stDate = cEvent.StartTime : enDate = cEvent.EndTime
                    If ReminderActions.IsTaskHoldStatus(_taskStatusList, eType, cEvent.TaskStatusID, cEvent.RemoteServerID) Then
                        'chat is paused(hold) so do not allow it for calendar view
                        Return False
                    End If
                Case Else : stDate = cEvent.ReminderTime : enDate = cEvent.ReminderTime
            End Select
            If cEvent.Repeat.Equals("1") Then
                Dim repeatOption As Short = Val(cEvent.Repeat_option)
                If repeatOption = 0 Then '' If the event is only for one day it will work
                    isValid = True
                Else
                    If _calendarType = "M" Then '' The reminder of the repeat event in month mode it will work
                        isValid = True
                    Else
                        Dim cStartDate, cEndDate As Date
                        ReminderActions.GetConvertedDates(repeatOption, _wcStartDate, stDate, enDate, cStartDate, cEndDate, False)
                        If _wcStartDate <= cEndDate.Date AndAlso _wcEndDate >= cStartDate.Date Then
                            isValid = True
                        End If
                    End If
                End If
            Else
                If _wcStartDate <= enDate.Date AndAlso _wcEndDate >= stDate.Date Then
                    isValid = True
                End If
            End If
            If isValid Then
                ' SortTime is moved onto the range start date with its hour and minute kept, so
                ' sorting by SortTime orders valid events by time of day only.
                cEvent.SortTime = New Date(_wcStartDate.Year, _wcStartDate.Month, _wcStartDate.Day, cEvent.SortTime.Hour, cEvent.SortTime.Minute, 0)
            End If
            Return isValid
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' True only at exactly 00:00 in hours and minutes; seconds are not checked, so 00:00:30 still
    ''' counts.
    ''' </summary>
    Private Function IsAllDayEvent(ByVal dt As DateTime) As Boolean
        Try
            If dt.Hour > 0 OrElse dt.Minute > 0 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Opens the settings menu near the browser's top-right corner. A 1200-pixel browser and a
    ''' 180-pixel menu put it at x 1005, y 35.
    ''' </summary>
    Public Sub ShowMoreSettings()
        Try
            mnuSettings.Show(Me.webCalendar, New Point(Me.webCalendar.Width - Me.mnuSettings.Width - 15, 35))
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
    ''' <summary>
    ''' Only one dialog exists at a time. A second request loads the new key into it and brings it
    ''' forward. A new dialog opens centred over this form; an empty key comes from the panel's add
    ''' icon.
    ''' </summary>
    Public Sub AddOtherCalendar(ByVal key As String)
        Try
            If _aOtherCalendar IsNot Nothing Then
                _aOtherCalendar.EditValues(key)

                _aOtherCalendar.Activate()
                Return
            End If
            _aOtherCalendar = New AddOtherCalendar(key)
            _aOtherCalendar.StartPosition = FormStartPosition.Manual
            AddHandler _aOtherCalendar.FormClosed, AddressOf AddOtherCalendar_FormClosed
            Dim locationP As New Point(Me.Left + (Me.Width / 2) - (_aOtherCalendar.Width / 2), Me.Top + (Me.Height / 2) - (_aOtherCalendar.Height / 2))
            _aOtherCalendar.Location = locationP
            _aOtherCalendar.Show(Me)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unsubscribes, disposes the dialog and clears the field, so the next request creates a fresh
    ''' dialog.
    ''' </summary>
    Private Sub AddOtherCalendar_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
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
    ''' <summary>
    ''' The key is encoded two ways: HtmlEncode for ids and attribute values, and JsStringEncode
    ''' where it sits inside a JavaScript string in a handler. The URL is only JS-encoded. Both the
    ''' loading and error images are written for every calendar, and the checkbox is checked when
    ''' the calendar is active.
    ''' </summary>
    Private Function GetOtherCalendarHtml(ByVal detailArgs As UserCalendarDetailArgs) As String
        Try

            Dim edit_g As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit_g, "edit_g.png", True)
            Dim edit_b As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit_b, "edit_b.png", True)
            Dim refresh_g As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.refresh_g, "refresh_g.png", True)
            Dim refresh_b As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.refresh_b, "refresh_b.png", True)
            Dim importStatusImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.exclamation_mark, "exclamation_mark.png", True)
            Dim loading_Img As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"), True)

            Dim sb As New StringBuilder
            Dim colClass As String = String.Empty
            If Not String.IsNullOrEmpty(detailArgs.Color) Then colClass = OtherCalendars.ConvertColorToClass(detailArgs.Color)

            Dim htmlKey As String = WebUtility.HtmlEncode(detailArgs.Key)
            Dim jsKey As String = JsStringEncode(detailArgs.Key)

            sb.AppendFormat("<div id='dv_{0}' class='control-box-task noborder {1}' onclick=""raisecheckboxchangeevent('chk_{2}');"" onmouseover='toggleothercalendaricons(this, 1)' onmouseout='toggleothercalendaricons(this, 0)' >", htmlKey, WebUtility.HtmlEncode(colClass), jsKey)
            sb.AppendFormat("<img id='img_{0}' class='chkboxoverimg' src='{1}' />", htmlKey, loading_Img)
            sb.AppendFormat("<img id='exmimg_{0}' class='chkboxoverimg hand' src='{1}' onclick='event.stopPropagation();displayerrormsg(this);' />", htmlKey, importStatusImg)
            sb.AppendFormat("<input tabindex='2' class='checktasks' id='chk_{0}' type='checkbox' onclick='event.stopPropagation();' onchange=""othercalendarchange(this,'{3}','{2}')"" {1}>", htmlKey, IIf(detailArgs.IsActive, "checked", ""), JsStringEncode(detailArgs.URL), jsKey)
            sb.AppendFormat("<label id='lbl_{1}' class='taskcaption'>{0}</label>", WebUtility.HtmlEncode(detailArgs.Name), htmlKey)

            sb.Append("<div class='other-calendars-icons'>")
            sb.AppendFormat("<img src='{0}' onmouseover='changeeditimg(this)' onmouseout='changeeditimg(this)' onclick=""event.stopPropagation();window.external.AddOtherCalendar('{1}');""  title='{2}' />", edit_g, jsKey, ModRemind.ChangeLanguageForText("Edit"))
            sb.AppendFormat("<img src='{0}' onmouseover='changerefreshimg(this)' onmouseout='changerefreshimg(this)' onclick=""event.stopPropagation();window.external.RefreshOtherCalendar('{1}');"" title='{2}' />", refresh_g, jsKey, ModRemind.ChangeLanguageForText("Refresh"))
            sb.Append("</div>")
            sb.Append("</div>")
            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Private Shared Function JsStringEncode(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Dim sb As New StringBuilder(value.Length)
        For Each c As Char In value
            If (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) Then
                sb.Append(c)
            Else
                sb.Append("\u").Append(Convert.ToInt32(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function
    Private Sub OnThreadMessageReceived(ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            If Not Created OrElse IsDisposed Then Exit Sub
            BeginInvoke(DirectCast(Sub() OnMessageReceived(msg), MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only GetUserCalendars commands are handled, using the "mode" attribute. LIST rebuilds the
    ''' panel, ADD inserts one calendar, and DELETE removes the calendar whose key is the message
    ''' id.
    ''' </summary>
    Private Sub OnMessageReceived(ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim cmd As CAD
            If msg.HasAttribute("cmd") Then cmd = CInt(msg.GetAttribute("cmd"))
            Select Case cmd
                Case CAD.GetUserCalendars
                    Select Case msg.GetAttribute("mode")
                        Case "LIST" : ProcessUserCalendarList(msg)
                        Case "ADD" : ProcessAddUserCalendar(msg)
                        Case "DELETE"
                            webCalendar.Document.InvokeScript("deleteothercalendar", New String() {msg.Id})
                    End Select
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The message body is used when present; otherwise the stored "user_calendars" setting is
    ''' read. Nothing is sent to the page when no calendars produce HTML.
    ''' </summary>
    Private Sub ProcessUserCalendarList(ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim userCalendarSettings As UserCalendarSettings = Nothing, calendarDetailArg As UserCalendarDetailArgs, settingValue As String
            If Not String.IsNullOrEmpty(msg.Body) Then
                settingValue = msg.Body
            Else
                settingValue = (New OTSettings).GetSettingValue(ModRemind.OTDB, "user_calendars")
            End If
            If Not String.IsNullOrEmpty(settingValue) Then userCalendarSettings = ModRemind.ToClassObject(Of UserCalendarSettings)(settingValue)
            If userCalendarSettings Is Nothing Then Exit Sub
            Dim sbUserCalendar As New StringBuilder

            For Each calendarDetailArg In userCalendarSettings.Calendars
                sbUserCalendar.Append(GetOtherCalendarHtml(calendarDetailArg))
            Next
            If sbUserCalendar.Length > 0 Then webCalendar.Document.InvokeScript("loadothercalendars", New String() {sbUserCalendar.ToString()})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The body must deserialize into one calendar. Its key, HTML, name and colour class go to the
    ''' page together.
    ''' </summary>
    Private Sub ProcessAddUserCalendar(ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim calendarDetailArg As UserCalendarDetailArgs = ModRemind.ToClassObject(Of UserCalendarDetailArgs)(msg.Body)
            If calendarDetailArg Is Nothing Then Exit Sub '' Add User Calendar
            webCalendar.Document.InvokeScript("addothercalendar", New String() {calendarDetailArg.Key, GetOtherCalendarHtml(calendarDetailArg), calendarDetailArg.Name, OtherCalendars.ConvertColorToClass(calendarDetailArg.Color)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Pending window messages are processed before the image toggle is queued on the UI thread.
    ''' </summary>
    Private Sub OnToggleOtherCalendarImage(ByVal key As String, ByVal val As Boolean, ByVal errorMessage As String)
        Try
            If Not Created OrElse IsDisposed Then Exit Sub
            Application.DoEvents()
            BeginInvoke(DirectCast(Sub()
                                       Try
                                           webCalendar.Document.InvokeScript("toggleothercalendarimgload", New String() {key, Func.CBit(val), errorMessage})
                                       Catch ex As Exception
                                           LogData("OnToggleOtherCalendarImage", ex)
                                       End Try
                                   End Sub, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lists every holiday as date and encoded name. Yearly holidays use the current year here,
    ''' while the grid uses the year of the displayed range. The method needs leave settings that
    ''' include a calendar.
    ''' </summary>
    Public Function GetHolidaysHtml() As String
        Try
            Dim sbHoliday As New StringBuilder
            With sbHoliday
                .Append("<ul>")
                Dim hDate As DateTime
                For Each h As HolidaysArgs In _uLeaveSettings.Calendar.Holidays
                    If h.IsEveryYear Then
                        Dim cHoliday As Date = ModRemind.ToDateTime(h.HolidayDate)
                        hDate = ModRemind.ConvertDate(New Date(Now.Year, cHoliday.Month, cHoliday.Day))
                    Else
                        hDate = h.HolidayDate
                    End If
                    .AppendFormat("<li><span class='h-date'>{0}</span> {1}</li>", ModRemind.ConvertDisplayLeaveDate(hDate), WebUtility.HtmlEncode(h.Name))
                Next
                .Append("</ul>")
            End With
            Return sbHoliday.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class
