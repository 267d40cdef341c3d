' Holds the shared state of the reminders and calendar code as public module-level globals. It
' also provides helpers that turn dates into fixed text forms used as keys and stored values, map
' event keys and sources to and from reminder type codes, and adjust native windows through user32
' calls. The plugin host, database handle, date converter and feature flags are plain public
' fields, so other code must set them before calling helpers that read them; for example,
' ChangeLanguageForText reads PHost and DisplayRomeDateOnlyFormatCurrentCulture reads
' DATE_CONVERTOR. ToMeetingKey builds event keys, and ToMeetingID and ToEventSource read them
' back, so the three must change together. Several helpers log and swallow exceptions instead of
' throwing.
#Region "Imports"
Imports BELREDOR.Common
Imports DDay.iCal
Imports BELREDOR.User
Imports BELREDOR.File
Imports BELREDOR.Plugin
Imports OM.Packet
Imports System.IO
Imports System.Drawing
Imports Newtonsoft.Json
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Windows.Forms.Control
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.Threading.Thread
Imports BELREDOR.Reminders.ModRemind
Imports System.IO.Path
Imports System.Text.Encoding
Imports Microsoft.VisualBasic.FileIO
Imports BELREDOR.Common.Func
Imports BELREDOR.Common.Template
Imports BELREDOR.Plugin.Func
Imports BELREDOR.Plugin.SettingsService
Imports BELREDOR.Plugin.TaskActions
Imports BELREDOR.File.DatabaseSettingsService
#End Region

Public Module ModRemind
#Region "Globals"

#Region "Plugin"
    Public PLUGIN_ID As String

    '' - earlier whole database classes was loaded in synctask plugin now here we usign database classes.
    Public OTDB As OTDatabase
    Public OT_TOKEN As String
    Public OT_USER_ID As Long
    Public OT_NAME As String
    Public OT_URL As String
    Public CALENDAR_MONTH_VIEW_FORM As CalendarMonthView
    Public PHost As IPluginHost
    Public ISYNC_SERVER As ISyncServer
    Public I_SYNC_TASK As ITaskSync
    Public APP_TEMP_PATH As String
    ' Year 1900 stands for "no date" throughout the calendar.
    Public ReadOnly MINDATE As Date = New Date(1900, 1, 1)
    ' Source of OutputTime project tasks ("mt" meetings, "le" leaves, "" built-in tasks).
    Public Const OT_PLUGIN_ID As String = "ot"
    ' Date keys (DateKeyFormat) separate their parts with a space.
    Public Const Seperator_Space As String = " "

    Public APP_DATA_PATH As String
    Public IS_MODULE_READY As Boolean
#End Region

#End Region

#Region "Class Object"
    Public REMINDER_NOTIFICATION As ReminderNotification
    Public AM_NEW_USER As Boolean
#End Region

#Region "Reminder Configuration"
    ''' <summary>
    ''' Every reminder feature flag starts True, so each kind of event is shown until configuration
    ''' code turns it off.
    ''' </summary>
    Public IS_REMINDER_ENABLED As Boolean = True
    Public IS_MEETING_ENABLED As Boolean = True
    Public IS_LEAVE_ENABLED As Boolean = True
    Public IS_TIMEOFF_ENABLED As Boolean = True
    Public IS_HOLIDAY_ENABLED As Boolean = True
    Public IS_TASK_ENABLED As Boolean = True
    Public IS_SEPARATE_WINDOW_ENABLED As Boolean = True
    Public IS_LEAVE_ACCEPT_NOTIFY As Boolean = True
#End Region

    Public OM_DB_PATH As String = String.Empty
    Public CALENDAR_PATH As String = String.Empty
    Public REMINDER_DISPLAY_COLLECTION As New Hashtable

    Public IS_PERSIAN_CALENDAR As Boolean
    Public DATE_CONVERTOR As IDateConvertor
    ''' <summary>
    ''' Starts as Nothing until it is assigned, so code that reads it must allow for that.
    ''' </summary>
    Public OTHER_CALENDAR_EVENTS As List(Of OtherCalendarDetails)

#Region "Convert value to user customise format"
    ''' <summary>
    ''' Returns the text unchanged while PHost is not set, so it can be called before the plugin
    ''' host is attached. If the host's conversion throws, the error is logged and the function
    ''' returns Nothing.
    ''' </summary>
    Public Function ChangeLanguageForText(ByVal str As String) As String
        Try
            If PHost Is Nothing Then Return str
            Return PHost.ConvertTextLanguage(str)
        Catch ex As Exception
            LogData("ChangeLanguageForText", ex)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' These are Win32 values: GWL_EXSTYLE selects the extended window style for GetWindowLong and
    ''' SetWindowLong, and the SWP_ flags choose which parts of a window SetWindowPos may change.
    ''' </summary>
    Private Const GWL_EXSTYLE As Integer = -20
    Private Const WS_EX_CLIENTEDGE As Integer = &H200
    Private Const WS_EX_STATICEDGE As Integer = &H20000
    Private Const SWP_FRAMECHANGED As Integer = &H20
    Private Const SWP_NOACTIVATE As Integer = &H10
    Private Const SWP_NOMOVE As Integer = &H2
    Private Const SWP_NOOWNERZORDER As Integer = &H200
    Private Const SWP_NOREDRAW As Integer = &H8
    Private Const SWP_NOSIZE As Integer = &H1
    Private Const SWP_NOZORDER As Integer = &H4
    Private Const SWP_SHOWWINDOW As Integer = &H40

    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Private Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer) As Integer
    Private Declare Function SetWindowPos Lib "user32" Alias "SetWindowPos" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cY As Integer, ByVal wFlags As Integer) As Integer
    Private Declare Function FlashWindow Lib "user32.dll" Alias "FlashWindow" (ByVal hwnd As Integer, ByVal bInvert As Integer) As Integer


    Public Sub ThinBorder(ByVal hWnd As Integer)
        Dim nOldExStyle As Integer
        nOldExStyle = GetWindowLong(hWnd, GWL_EXSTYLE)
        ' Only the client-edge bit is cleared; every other extended style bit the window already
        ' has is kept.
        nOldExStyle = nOldExStyle And (Not WS_EX_CLIENTEDGE)
        SetWindowLong(hWnd, GWL_EXSTYLE, nOldExStyle)

        ' Changing the style alone does not redraw the border. SWP_FRAMECHANGED makes Windows
        ' recompute the frame, while NOSIZE, NOMOVE and the z-order flags leave position, size and
        ' stacking as they are.
        SetWindowPos(New IntPtr(hWnd), New IntPtr(0), 0, 0, 0, 0, _
            SWP_NOSIZE Or SWP_NOMOVE Or SWP_NOZORDER Or _
            SWP_NOOWNERZORDER Or _
            SWP_FRAMECHANGED)

    End Sub

    ''' <summary>
    ''' Reads the number before the first '@', so "15@host" gives 15. A part that is not a number
    ''' gives 0, and returning Nothing from this Long function also yields 0.
    ''' </summary>
    Public Function UserID(ByVal data As String) As Long
        If data Is Nothing Then Return Nothing
        Dim index As Long
        Long.TryParse(data.Split("@"c)(0), index)
        Return index
    End Function

    ''' <summary>
    ''' Builds the date key from the invariant yyyy-MM-dd date, a space, then a 12-hour time with
    ''' seconds fixed at 00 and AM or PM. This is the same shape ConvertFullDateWithoutSecond
    ''' produces. The Select maps hour 0 to 12 AM, keeps 12 as PM, and drops 13 to 23 by 12, so
    ''' 13:05 becomes "01:05:00 PM". If formatting fails, the CStr text of the date is returned
    ''' instead.
    ''' </summary>
    Public Function DateKeyFormat(ByVal dt As Date) As String
        Dim convertedDate As String = CStr(dt)
        Try
            Dim hour As Short = CShort(dt.Hour), minute As Short = CShort(dt.Minute)
            Dim convertedAmPm As String
            Select Case hour
                Case 0
                    hour = 12
                    convertedAmPm = "AM"
                Case 12
                    convertedAmPm = "PM"
                Case Is > 12
                    hour -= 12
                    convertedAmPm = "PM"
                Case Else
                    convertedAmPm = "AM"
            End Select

            convertedDate = String.Format("{0} {1}", ConvertDate(dt), _
                                          Format(hour, "00") & ":" & Format(minute, "00") & ":00 " & convertedAmPm)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return convertedDate
    End Function

    ''' <summary>
    ''' Tries invariant-culture parsing first, then CDate with the current culture. If both fail, no
    ''' Return runs, and the caller gets the default Date value rather than an exception.
    ''' </summary>
    Public Function ToDateTime(ByVal dt As String) As Date
        Try
            Return System.Convert.ToDateTime(dt, CultureInfo.InvariantCulture)
        Catch ex As Exception
        End Try
        Try
            Return CDate(dt)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Convert date into remind format have '\'
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertExactDate(ByVal dt As Date) As String
        ' The backslashes make '-' and ':' literal, so these separators appear whatever the
        ' culture. A time of 9:05 always comes out as 09:05 on the 24-hour clock, with no seconds.
        Return dt.ToString("yyyy\-MM\-dd HH\:mm", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Convert date into remind format have '\'
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertDate(ByVal dt As Date) As String
        Return dt.ToString("yyyy\-MM\-dd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Convert date into remind format without separator
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertDateWithoutSeparator(ByVal dt As Date) As String
        ' The result is eight digits only, so comparing two of these strings orders them the same
        ' way as their dates.
        Return dt.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' To convert full date into desire format.
    ''' </summary>
    ''' <param name="dt">Value to convert</param>
    ''' <returns>Formatted String</returns>
    ''' <remarks></remarks>
    Public Function ConvertFullDate(ByVal dt As Date) As String
        Return dt.ToString("yyyy\-MM\-dd HH\:mm\:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' To convert full date into desire format.
    ''' </summary>
    ''' <param name="dt">Value to convert</param>
    ''' <returns>Formatted String</returns>
    ''' <remarks></remarks>
    Public Function ConvertFullDateTime(ByVal dt As Date) As String
        ' Writes the date followed by the fixed text 24:00:00, whatever the time of dt, giving an
        ' end-of-day value for that date.
        Return dt.ToString("yyyy\-MM\-dd 24:00:00", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' To convert full date into desire format that save in database.
    ''' </summary>
    ''' <param name="dt">Value to convert</param>
    ''' <returns>Formatted String</returns>
    ''' <remarks></remarks>
    Public Function ConvertFullDateWithoutSecond(ByVal dt As Date) As String
        ' hh and tt give a 12-hour time with AM or PM, and the seconds are always written as 00,
        ' matching the keys from DateKeyFormat.
        Return dt.ToString("yyyy\-MM\-dd hh\:mm\:00 tt", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Convert time into remind format have '\'
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertTime(ByVal dt As Date) As String
        Return dt.ToString("HH\:mm\:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' To show to user in calendar based on user system config settings.
    ''' </summary>
    ''' <param name="dt">Date to convert in format</param>
    ''' <returns>system time format</returns>
    ''' <remarks></remarks>
    Public Function ConvertSystemTime(ByVal dt As Date) As String
        ' Unlike the invariant helpers above, this follows the current culture's short time
        ' pattern, so the text differs between machines and is meant for display.
        Return dt.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
    End Function

    Public Function ToFullDateTimeFormat(ByVal dt As Date) As String
        Dim fullDate As String
        ' Counts calendar days from dt to today. A count of 0 gives only the time and 1 gives
        ' "Yesterday" plus the time. Anything else, including future dates whose count is
        ' negative, gives "MMM dd," with the year in front when it is not the current year.
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                fullDate = dt.ToShortTimeString
            Case 1
                fullDate = String.Format("Yesterday {0}", dt.ToShortTimeString)
            Case Else
                fullDate = String.Format("{0} {1}", IIf(dt.Year <> Now.Year, dt.Year & " ", "") & dt.ToString("MMM dd,"), dt.ToShortTimeString)
        End Select
        Return fullDate
    End Function
    Public Function ToFullDateTimeFormat2(ByVal dt As Date) As String
        Try
            Dim fullDate As String
            ' Years up to 1900 are the calendar's no-date value and give an empty string. Unlike
            ' ToFullDateTimeFormat, the current day is prefixed with "Today". On an error the
            ' function logs it and returns Nothing.
            If dt.Year <= 1900 Then Return String.Empty
            Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
                Case 0
                    fullDate = String.Format("Today {0}", dt.ToShortTimeString)
                Case 1
                    fullDate = String.Format("Yesterday {0}", dt.ToShortTimeString)
                Case Else
                    fullDate = String.Format("{0} {1}", IIf(dt.Year <> Now.Year, dt.Year & " ", "") & dt.ToString("MMM dd,"), dt.ToShortTimeString)
            End Select
            Return fullDate
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The year is left out for dates in the current year; month names follow the current culture.
    ''' </summary>
    Public Function ConvertDisplayLeaveDate(ByVal dt As Date) As String
        If dt.Year = Now.Year Then
            Return dt.ToString("MMM dd")
        Else
            Return dt.ToString("MMM dd, yyyy")
        End If
    End Function

    ''' <summary>
    ''' Prefixes the key with the current user's server, so "g1" becomes "&lt;server&gt;_g1". This
    ''' needs a current user from UserServices; empty input gives an empty string.
    ''' </summary>
    Public Function ToGroupChatKey(ByVal gKey As String) As String
        If String.IsNullOrEmpty(gKey) Then Return String.Empty
        Return String.Format("{0}_{1}", UserServices.GetCurrentUser.JKey.Server, gKey)
    End Function

    Public Function EscapeSingleQuotes(ByVal content As String) As String
        If content Is Nothing Then Return ""
        ' Text that already contains \' is treated as escaped and skips both steps below.
        ' Otherwise ConvertHTMLToCharacter runs first, and then every single quote gets a
        ' backslash.
        If Not content.Contains("\'") Then
            content = ConvertHTMLToCharacter(content)
            content = content.Replace("'", "\'")
        End If
        ' Double quotes are always turned into &quot;, whether or not the text was already
        ' escaped.
        content = content.Replace("""", "&quot;")
        Return content
    End Function

    Public Function ToAbsolutePath(ByVal fPath) As String
        ' Empty or Nothing input skips the URI step and is returned as given.
        Dim absPath As String = fPath
        ' Convert relative full path to full absolute path in case URI name contain relative link
        ' for eg: <img alt="" src="../Resources/22939_65_3.jpg" style="width: 148px; height: 152px" />
        If Not String.IsNullOrEmpty(fPath) Then absPath = Plugin.ConvertApostrophe(New Uri(CStr(fPath), True).AbsoluteUri)
        If Not String.IsNullOrEmpty(absPath) Then
            '' - replace the sql query text to normal
            If absPath.Contains("'") OrElse absPath.Contains("%E2%80%99") OrElse absPath.Contains("’") Then
                absPath = absPath.Replace("'", "\'")
                absPath = absPath.Replace("’", "&#8217;")
                absPath = absPath.Replace("%E2%80%99", "&#8217;") ' Used to handle URL with apostrophe
            End If
        End If
        Return absPath
    End Function

    ''' <summary>
    ''' A key is a source letter and the ID, plus an underscore and the server ID for a remote
    ''' server. ("mt", 15, 3) gives "M15_3" and ("ot", 8) gives "OT8". Any other source, such as ""
    ''' for built-in tasks, gives the letter "T".
    ''' </summary>
    Public Function ToMeetingKey(ByVal meetingID As Long, ByVal source As String, Optional ByVal remoteServerID As Long = 0) As String
        Dim meetingKey As String, sourceKey As String
        Select Case source
            Case "mt" : sourceKey = "M"
            Case "le" : sourceKey = "L"
            Case "ot" : sourceKey = "OT"
            Case Else : sourceKey = "T"
        End Select
        If remoteServerID > 0 Then
            meetingKey = String.Format("{0}{1}_{2}", sourceKey, meetingID, remoteServerID)
        Else
            meetingKey = String.Format("{0}{1}", sourceKey, meetingID)
        End If
        Return meetingKey
    End Function

    Public Function ToMeetingID(ByVal meetingKey As String, ByRef remoteServerID As Long) As Long
        Dim result As Long
        Try
            ' "OT" must be removed before "T"; otherwise "OT8" would become "O8" and fail to
            ' parse. After stripping, "OT8_3" becomes "8_3", giving ID 8 and remoteServerID 3.
            meetingKey = meetingKey.Replace("OT", "").Replace("M", "").Replace("L", "").Replace("T", "")
            Dim values() As String = Split(meetingKey, "_")
            Dim meetingID As Long
            Long.TryParse(values(0), meetingID)
            ' With no underscore, remoteServerID keeps the value the caller passed in. A key of
            ' Nothing throws inside the Try, is logged, and gives 0.
            If values.Length > 1 Then Long.TryParse(values(1), remoteServerID)
            result = meetingID
        Catch ex As Exception
            LogData(ex)
        End Try
        Return result
    End Function

    Public Function ToEventSource(ByVal key As String) As String
        Dim eSource As String = String.Empty
        ' Only the first character of the key is compared. Keys that do not start with M, L or O give
        ' an empty source.
        Select Case Mid(key, 1, 1)
            Case "M" : eSource = "mt"
            Case "L" : eSource = "le"
            ' OT keys from ToMeetingKey map to "ot" through their first letter, and the T keys of
            ' built-in tasks end up as the empty source.
            Case "O" : eSource = "ot"
        End Select
        Return eSource
    End Function

    Public Function ConvertTypeToSource(ByVal eType As Short) As String
        ' Any code not matched below, Meeting included, falls back to "mt". Because General,
        ' OneTrust and WorkLeave are aliases, these cases also match Task, OwnTask and Leave.
        Dim eSource As String = "mt"
        Select Case eType
            Case ReminderType.General
                eSource = String.Empty
            Case ReminderType.OneTrust
                eSource = "ot"
            Case ReminderType.WorkLeave
                eSource = "le"
        End Select

        Return eSource
    End Function

    Public Function ConvertSourceToType(ByVal source As String) As Short
        ' This is the inverse of ConvertTypeToSource for the three named sources; anything else,
        ' including the empty built-in source, gives the Task code. Task goes to "" and back to
        ' Task, while a code such as Reminder becomes "mt" and comes back as Meeting.
        Dim eType As Short = ReminderType.General
        Select Case source
            Case "mt"
                eType = ReminderType.Meeting
            Case "ot"
                eType = ReminderType.OneTrust
            Case "le"
                eType = ReminderType.WorkLeave
        End Select
        Return eType
    End Function


    ''' <summary>
    ''' Copies each property of S into the property of T with the same name, using reflection and
    ''' comparing every pair of names. A type mismatch, or a property with no public getter or
    ''' setter, throws. The exception is logged and ends the copy, and properties already copied
    ''' stay in place.
    ''' </summary>
    Public Sub CopyTo(S As Object, T As Object)
        Dim pS As PropertyInfo, pT As PropertyInfo
        Try
            For Each pS In S.GetType.GetProperties()
                For Each pT In T.GetType.GetProperties()
                    If pT.Name = pS.Name Then pT.GetSetMethod.Invoke(T, New Object(0) {pS.GetGetMethod.Invoke(S, Nothing)})
                Next pT
            Next pS
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function IsOTTask(ByVal source As String) As Boolean
        Return BELREDOR.Plugin.TaskActions.IsOTTask(source)
    End Function

    Public Function ToClassObject(Of T)(ByVal s As String) As T
        Return JsonConvert.DeserializeObject(Of T)(s)
    End Function

    Public Function ToObjectToString(ByVal obj As Object) As String
        Return JsonConvert.SerializeObject(obj)
    End Function

    Public Sub FlashWindow(ByVal hwnd As Long)
        ' Calls the user32 FlashWindow with bInvert set to 1, which toggles the caption once. The
        ' handle is narrowed to Integer to fit the Win32 declaration.
        FlashWindow(CInt(hwnd), 1)
    End Sub

    Public Function GetResourceImage(imgName As String, ByVal darkImgName As String) As Image
        ' Swaps in the dark-theme resource name when IS_DARK_THEME is set. A name missing from the
        ' resources gives Nothing.
        If IS_DARK_THEME Then imgName = darkImgName
        Return My.Resources.ResourceManager.GetObject(imgName)
    End Function
    Public Function GetTemplateValue(ByVal val1 As String, ByVal val2 As String) As String
        ' Returns val2 under the dark theme and val1 otherwise.
        If IS_DARK_THEME Then Return val2
        Return val1
    End Function

    Private ReadOnly HWND_TOPMOST As New IntPtr(-1)
    Private ReadOnly HWND_NOTOPMOST As New IntPtr(-2)
    ''' <summary>
    ''' The value 3 is SWP_NOSIZE Or SWP_NOMOVE, so neither call changes the window's size or
    ''' position.
    ''' </summary>
    Private Const FLAGS As Integer = 3
    Public Sub MakeWindowTop(ByVal hwnd As Long)
        ' Raising the window to topmost and then straight back to not-topmost brings it in front
        ' of other windows without pinning it above them afterward.
        SetWindowPos(hwnd, HWND_TOPMOST, 0, 0, 0, 0, FLAGS)
        SetWindowPos(hwnd, HWND_NOTOPMOST, 0, 0, 0, 0, FLAGS)
    End Sub

    Public Function GetMeetingFileName()
        ' The result is always "Meeting.png".
        Return String.Format("{0}.png", "Meeting")
    End Function

    Public Function GetSyncKey(ByVal source As String, Optional ByVal remoteServerID As Long = 0) As String
        Return BELREDOR.Plugin.TaskActions.GetSyncKey(source, remoteServerID)
    End Function

    Public Sub DeleteDir(ByVal path As String)
        Try
            ' Deletes recursively. Errors such as a locked file are swallowed, so the folder may
            ' still exist afterward.
            If Directory.Exists(path) Then Directory.Delete(path, True)
        Catch ex As Exception

        End Try
    End Sub
    Public Sub CreateDir(ByVal path As String)
        ' Unlike DeleteDir, this lets any exception reach the caller.
        If Not Directory.Exists(path) Then Directory.CreateDirectory(path)
    End Sub

    Friend NotInheritable Class WebbrowserExpandMethodType
        Public Const CHARACTER As String = "character"
        Public Const WORD As String = "word"
        Public Const SENTENCE As String = "sentence"
        Public Const TEXTEDIT As String = "textedit"
    End Class


#Region "Calender related code"

    Friend NotInheritable Class CalendarTypes
        Public Const Daily As String = "D"
        Public Const Weekly As String = "W"
        Public Const Monthly As String = "M"
    End Class

    Public Enum RepeatOptions
        Daily
        Weekly
        Monthly
        Yearly
        WorkingDays
        ''' <summary>
        ''' Weekdays shares the WorkingDays value 4, so the two names are interchangeable in
        ''' comparisons.
        ''' </summary>
        Weekdays = WorkingDays
    End Enum

    ''' <summary>
    ''' The one event/reminder type of the calendar: the stored codes are those of
    ''' BELREDOR.OMDB.DTO.ReminderType (0-11); the other names are the ones the screens use for them.
    ''' </summary>
    Public Enum ReminderType As Short
        Reminder = BELREDOR.OMDB.DTO.ReminderType.REMIND_ME
        Message = BELREDOR.OMDB.DTO.ReminderType.REMIND_USER
        RunApp = BELREDOR.OMDB.DTO.ReminderType.RUN_APPLICATION
        Application = RunApp
        RunWebsite = BELREDOR.OMDB.DTO.ReminderType.OPEN_WEBSITE
        Url = RunWebsite
        LogOffComputer = BELREDOR.OMDB.DTO.ReminderType.LOG_OFF_COMPUTER
        ShutdownComputer = BELREDOR.OMDB.DTO.ReminderType.SHUT_DOWN_COMPUTER
        RebootComputer = BELREDOR.OMDB.DTO.ReminderType.REBOOT_COMPUTER
        Meeting = BELREDOR.OMDB.DTO.ReminderType.MEETING
        ''' <summary>
        ''' Each alias carries the same value as its target, so a Select Case on Holiday also
        ''' matches Meeting, Event and QuickEvent. The value alone cannot tell which of those names
        ''' was meant.
        ''' </summary>
        [Event] = Meeting
        Holiday = Meeting
        QuickEvent = Meeting
        Task = BELREDOR.OMDB.DTO.ReminderType.TASK
        TaskComment = Task
        General = Task
        OwnTask = BELREDOR.OMDB.DTO.ReminderType.OUTPUT_TASK
        ProjectTaskComment = OwnTask
        Work = OwnTask
        OneTrust = OwnTask
        Leave = BELREDOR.OMDB.DTO.ReminderType.LEAVE
        ProjectTask = Leave
        LeaveEvent = Leave
        WorkLeave = Leave
        OtherCalendar = BELREDOR.OMDB.DTO.ReminderType.OTHER_CALENDAR
        OtherCalendarEvents = OtherCalendar
        OwnCalendar = OtherCalendar
        ' Requests that open an event from a contact list or a group chat (no stored reminder has them).
        ContactListRequest = 12
        GroupChatRequest = 13
    End Enum

    ''' <summary>The event types frmReminder's menus tell apart, by their ReminderType codes.</summary>
    Public Enum TaskTypes As Short
        ''' <summary>
        ''' Each member is a ReminderType code, so a stored type compares directly with it.
        ''' EventLeaves holds the Task code and EventLeavesApplication holds the Leave code.
        ''' </summary>
        EventMeetings = ReminderType.Meeting
        EventLeaves = ReminderType.Task
        EventOKR = ReminderType.OwnTask
        EventLeavesApplication = ReminderType.Leave
    End Enum

    ''' <summary>Start hours of the two halves of a half-day leave.</summary>
    ''' <summary>Display order of a day's all-day events (Reminder.SortOrder): the user's own before
    ''' others', events ending at midnight on a second line after them.</summary>
    Public Enum SortOrder
        CreatedByOwnerAllDayEvent = 1
        CreatedByOtherUserAllDayEvent = 2
        CreatedByOwnerAllDayEventSecondLine = 3
        CreatedByOtherUserAllDayEventSecondLine = 4
    End Enum

    Public Enum LeaveDayTime
        ''' <summary>
        ''' The values are hours on the 24-hour clock: 9 for the morning half and 15 for the
        ''' afternoon half.
        ''' </summary>
        Morning = 9
        Afternoon = 15
    End Enum



    ''' <summary>
    ''' Holds one external calendar's key, URL, display color and parsed DDay.iCal calendar
    ''' collection; OTHER_CALENDAR_EVENTS keeps a list of these.
    ''' </summary>
    Public NotInheritable Class OtherCalendarDetails
        Public Property Key As String
        Public Property Url As String
        Public Property Color As String
        Public Property CalendarCollection As IICalendarCollection
    End Class
#End Region


    Public Function GetLocaleCode() As String
        ' Returns "fa" when the Persian calendar is on and an empty string otherwise.
        Return IIf(IS_PERSIAN_CALENDAR, "fa", "") 'used to convert user system calendar
    End Function

    Public Function IsPersianLanguage() As Boolean
        Try
            ' Returns True when either the current culture or the active keyboard input language
            ' is fa-IR. If reading them throws, the error is logged and the function returns
            ' False.
            Dim currentInput As InputLanguage = InputLanguage.CurrentInputLanguage
            Return CultureInfo.CurrentCulture.Name = "fa-IR" OrElse _
                currentInput.Culture.Name = "fa-IR"
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Used to show date based on current selected in given format
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DisplayRomeDateOnlyFormatCurrentCulture(ByVal dt As Date) As String
        Try
            ' If DATE_CONVERTOR is not yet set, the exception is logged and Nothing is returned.
            Return DATE_CONVERTOR.DisplayRomeDateOnlyFormat(dt)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Module
