' Loads external iCalendar feeds that the user has configured and turns their occurrences in the
' current date range into Reminder objects, raised through EventHandlers. Each download is cached
' as a per-key .ics file for up to a day. GetThreadEvents sets the shared range, then either
' re-queries collections already parsed or starts GetEvents on the thread pool. GetEvents reads
' the "user_calendars" setting and runs ProcessICSFile for each active calendar. Parsed
' collections live in OTHER_CALENDAR_EVENTS, guarded by _eventsLock. Add, activate, delete and
' refresh requests update that list, and ClearEvents resets everything so the next call reloads.
Imports System.Net
Imports System.Threading
Imports DDay.iCal
Imports System.IO
Imports System.Text
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Common

Public Class OtherCalendars
    ''' <summary>
    ''' _startDate and _endDate form the query window shared by all workers; _endDate is already one
    ''' day past the requested end.
    ''' </summary>
    Private Shared _startDate As Date
    Private Shared _endDate As Date
    ''' <summary>
    ''' True once a full load has started; while set, GetThreadEvents only re-queries the cached
    ''' collections.
    ''' </summary>
    Private Shared _isSynced As Boolean
    ''' <summary>
    ''' Guards reads and writes of OTHER_CALENDAR_EVENTS, which thread-pool workers and callers
    ''' touch concurrently.
    ''' </summary>
    Private Shared ReadOnly _eventsLock As New Object()

    ''' <summary>
    ''' A color's position in this palette decides its style class in ConvertColorToClass, so
    ''' reordering or inserting entries changes the class of every later color.
    ''' </summary>
    Private Shared _colors() As String = New String() _
        {"#F44336", "#E91E63", "#9C27B0", "#673AB7", "#3F51B5", "#2196F3",
         "#039BE5", "#006064", "#1B5E20", "#827717", "#3E2723", "#616161",
         "#795548", "#263238", "#546E7A", "#ff7f50", "#dc143c", "#b8860b",
         "#556b2f", "#2f4f4f", "#cd5c5c", "#581845", "#900C3F", "#C70039",
         "#6DC8A4", "#AFB33E", "#de6800"}

    Public Shared Sub GetThreadEvents(startDate As Date, endDate As Date)
        Try
            ' The end is pushed one day forward so occurrences on the requested last day still
            ' fall inside the window; asking for the 1st to the 7th queries up to the start of the
            ' 8th.
            endDate = endDate.AddDays(1)
            _startDate = startDate
            _endDate = endDate
            ' After the first load, the downloaded collections are reused and only re-queried for
            ' the new range, with no network access.
            If _isSynced Then
                If OTHER_CALENDAR_EVENTS IsNot Nothing Then
                    RaiseCalendarEvents()
                End If

                Exit Sub
            End If

            ' On the first call the load runs off the caller's thread, and results arrive later
            ' through events.
            ThreadPool.QueueUserWorkItem(AddressOf GetEvents)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function GetCalendarEvents() As List(Of Reminder)
        Try
            Dim otherEvents As New List(Of Reminder)
            Dim snapshot As List(Of OtherCalendarDetails)
            SyncLock _eventsLock
                ' The list is copied under the lock so the loop below is not disturbed by workers
                ' adding or removing entries at the same time.
                snapshot = New List(Of OtherCalendarDetails)(OTHER_CALENDAR_EVENTS)
            End SyncLock
            For Each item In snapshot
                Dim calendarEvents As List(Of Reminder) = ReadCalendarCollection(item.Key, item.CalendarCollection, item.Color)
                If calendarEvents IsNot Nothing Then otherEvents.AddRange(calendarEvents)
            Next

            GetCalendarEvents = otherEvents
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function ConvertColorToClass(color As String) As String
        Try
            ' Matching is exact and case-sensitive: "#E91E63" sits at index 1 and becomes
            ' "style2", while a color not in the palette yields an empty string.
            Dim index As Short = CShort(Array.IndexOf(_colors, color))
            If index > -1 Then
                color = String.Format("style{0}", index + 1)
            Else
                color = String.Empty
            End If

            ConvertColorToClass = color
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Shared Sub RaiseCalendarEvents()
        Try
            Dim otherEvents As List(Of Reminder) = GetCalendarEvents()
            ' Events are raised only when at least one occurrence falls in the range.
            If otherEvents.Count > 0 Then EventHandlers.RaiseUserLeaves(otherEvents, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub GetEvents()
        Try
            Dim otSettings As New OTSettings()
            Dim calendars As UserCalendarSettings = Nothing

            ' The flag and a fresh list are set before any download, so a concurrent
            ' GetThreadEvents queues no second load and workers have a list to add to.
            _isSynced = True
            OTHER_CALENDAR_EVENTS = New List(Of OtherCalendarDetails)
            calendars = ToClassObject(Of UserCalendarSettings)(otSettings.GetSettingValue(OTDB, "user_calendars"))
            If calendars Is Nothing Then Exit Sub

            ' Calendars are processed one after another on this worker thread, and each
            ' ProcessICSFile call raises its own events.
            For Each item In calendars.Calendars
                If item.IsActive AndAlso Not String.IsNullOrEmpty(item.URL) Then
                    ProcessICSFile(item)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Function ProcessICSFile(key As String, url As String, color As String) As List(Of Reminder)
        Try
            color = ConvertColorToClass(color)
            ' The cache file is named after the calendar key; RefreshICSFile deletes the same path
            ' to force a new download.
            Dim clndrFile As String = Path.Combine(APP_TEMP_PATH, String.Format("{0}.ics", key))
            If IO.File.Exists(clndrFile) Then
                ' A cached copy older than one day is deleted so the feed is downloaded again.
                If New FileInfo(clndrFile).LastWriteTime < DateAdd(DateInterval.Day, -1, Now) Then
                    IO.File.Delete(clndrFile)
                End If
            End If

            Dim clndr As IICalendarCollection
            If Not IO.File.Exists(clndrFile) Then
                Try
                    'keep url temporary
                    Dim dlUrl As String = url
                    Dim username As String, password As String
                    ' Credentials in the URL are split off. The user info is everything before the
                    ' last "@", minus the scheme and "://"; its part before the first ":" is the
                    ' username and the rest is the password. The download URL is then rebuilt as
                    ' the scheme, "://" and the text after "@". Without a ":" the URL is used
                    ' unchanged.
                    If url.Contains("@") Then
                        Dim userinfo As String = url.Substring(0, url.LastIndexOf("@"))
                        Dim others As String = url.Substring(url.LastIndexOf("@") + 1)
                        Dim downloadUri As New Uri(url)
                        userinfo = userinfo.Replace(String.Format("{0}{1}", downloadUri.Scheme, Uri.SchemeDelimiter), "")
                        If userinfo.Contains(":") Then
                            username = userinfo.Substring(0, userinfo.IndexOf(":"))
                            password = userinfo.Substring(userinfo.IndexOf(":") + 1)
                            dlUrl = String.Format("{0}{1}{2}", downloadUri.Scheme, Uri.SchemeDelimiter, others)
                        End If
                    End If

                    SetSecurityProtocol()
                    Using wc As New WebClient()
                        wc.Headers.Add("user-agent", "OM")
                        ' Credentials are attached only when both username and password are
                        ' non-empty.
                        If Not String.IsNullOrEmpty(username) And Not String.IsNullOrEmpty(password) Then wc.Credentials = New NetworkCredential(username, password)
                        wc.DownloadFile(dlUrl, clndrFile)
                    End Using
                Catch ex As Exception
                    Dim exceptionBuilder As New StringBuilder()
                    exceptionBuilder.Append(ex.Message)
                    ' The error text sent with the False signal is the message, followed by the
                    ' inner exception on a new line.
                    If ex.InnerException IsNot Nothing Then exceptionBuilder.Append(ControlChars.NewLine).Append(ex.InnerException)

                    LogData(ex)
                    EventHandlers.RaiseToggleOtherCalendarImage(key, False, exceptionBuilder.ToString())
                End Try

                ' A failed download leaves no file, so this calendar yields Nothing.
                If Not IO.File.Exists(clndrFile) Then
                    Return Nothing
                End If
            End If

            ' The key is signalled True before parsing; each later path signals False again, with
            ' error text only when the download failed.
            EventHandlers.RaiseToggleOtherCalendarImage(key, True, "")
            clndr = DDay.iCal.iCalendar.LoadFromFile(clndrFile)
            SyncLock _eventsLock
                ' If ClearEvents ran while this worker was downloading, the list is gone, so the
                ' result is dropped rather than re-creating state.
                If OTHER_CALENDAR_EVENTS Is Nothing Then Return Nothing
                ' The collection is cached even when the current range holds none of its
                ' occurrences, so a later range change can still find events in it.
                OTHER_CALENDAR_EVENTS.Add(New OtherCalendarDetails() With {.Key = key, .Url = url, .CalendarCollection = clndr, .Color = color})
            End SyncLock

            Dim result As IList(Of Occurrence)
            result = clndr.GetOccurrences(_startDate, _endDate)

            ' This is the same empty check that ReadCalendarCollection makes; returning here skips
            ' building an empty list.
            If result.Count = 0 Then
                EventHandlers.RaiseToggleOtherCalendarImage(key, False, "")
                Return Nothing
            End If

            Return ReadCalendarCollection(key, clndr, color)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Converts each occurrence in the shared window that has a source component into a Reminder
    ''' tagged with the calendar key and style class; it returns Nothing when the window is empty.
    ''' </summary>
    Private Shared Function ReadCalendarCollection(key As String, calendars As IICalendarCollection, color As String) As List(Of Reminder)
        Try
            Dim result As IList(Of Occurrence)
            result = calendars.GetOccurrences(_startDate, _endDate)

            If result.Count = 0 Then
                EventHandlers.RaiseToggleOtherCalendarImage(key, False, "")
                Return Nothing
            End If

            Dim otherEvents As New List(Of Reminder)

            Dim icomp As IRecurringComponent
            Dim organizer As String
            For Each i In result
                Dim originalDate As Date = i.Period.StartTime.Local

                icomp = CType(i.Source, IRecurringComponent)
                organizer = String.Empty
                ' Occurrences without a source component are skipped.
                If icomp Is Nothing Then Continue For

                If icomp.Organizer IsNot Nothing Then organizer = icomp.Organizer.CommonName

                Dim dateStart As Date = i.Period.StartTime.Local
                Dim dateEnd As Date = i.Period.EndTime.Local
                ' This placeholder creation date is used when the component carries none.
                Dim dateCreated As Date = #1/1/1900#
                ' An event that starts and ends at midnight has its end pulled back one day: an all-day
                ' event on the 5th ending at 00:00 on the 6th is stored as ending on the 5th.
                If dateStart.Hour = 0 AndAlso dateStart.Minute = 0 AndAlso dateEnd.Hour = 0 AndAlso dateEnd.Minute = 0 Then dateEnd = DateAdd(DateInterval.Day, -1, dateEnd)
                If icomp.Created IsNot Nothing Then dateCreated = icomp.Created.Local

                ' The Key joins the component UID with the occurrence start, so each instance of a
                ' recurring event gets its own key; .StartTime there is the value just assigned.
                ' HostIp holds the calendar key, and Application holds the style class.
                otherEvents.Add(New Reminder() With {
                    .ReminderID = -1, .StartTime = i.Period.StartTime.Local, .EndTime = dateEnd,
                    .Key = String.Format("{0}_{1}", icomp.UID, ConvertDateWithoutSeparator(.StartTime)),
                    .Type = ReminderType.OtherCalendarEvents, .Repeat = "0",
                    .Title = icomp.Summary, .Details = icomp.Description, .ReminderTime = dateCreated, .ReminderUserName = organizer,
                    .Application = color, .HostIp = key
                })
            Next

            EventHandlers.RaiseToggleOtherCalendarImage(key, False, "")
            ReadCalendarCollection = otherEvents
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Queues a single-calendar load so the caller returns at once.
    ''' </summary>
    Private Shared Sub ThreadProcessICSFile(calendarArg As UserCalendarDetailArgs)
        Try
            ThreadPool.QueueUserWorkItem(AddressOf ProcessICSFile, calendarArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub ProcessICSFile(calendarArg As UserCalendarDetailArgs)
        Try
            ' Non-empty results are raised as soon as this one calendar is read.
            Dim otherEvents As List(Of Reminder) = ProcessICSFile(calendarArg.Key, calendarArg.URL, calendarArg.Color)

            If otherEvents IsNot Nothing AndAlso otherEvents.Count > 0 Then
                EventHandlers.RaiseUserLeaves(otherEvents, True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RefreshICSFile(calendarArg As UserCalendarDetailArgs)
        Try
            ' Deleting the cache forces the next ProcessICSFile to download the feed again; for an
            ' inactive calendar the file is removed and nothing is reloaded.
            Dim clndrFile As String = Path.Combine(APP_TEMP_PATH, String.Format("{0}.ics", calendarArg.Key))
            If IO.File.Exists(clndrFile) Then IO.File.Delete(clndrFile)
            If Not calendarArg.IsActive Then Exit Sub
            ThreadProcessICSFile(calendarArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RemoveUserCalendar(key As String)
        Try
            SyncLock _eventsLock
                ' Removes every entry with the key; nothing happens when none match.
                OTHER_CALENDAR_EVENTS.RemoveAll(Function(c) c.Key = key)
            End SyncLock
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddOrActiveUserCalendar(mode As String, uCalendarArg As UserCalendarDetailArgs)
        Try
            ' The modes are the literal strings "ADD", "ACTIVE" and "DELETE"; any other value does
            ' nothing.
            Select Case mode
                Case "ADD"
                    If Not uCalendarArg.IsActive Then Exit Sub
                    Dim calendarEvents As OtherCalendarDetails
                    SyncLock _eventsLock
                        calendarEvents = OTHER_CALENDAR_EVENTS.Where(Function(c) c.Key = uCalendarArg.Key).FirstOrDefault()
                    End SyncLock
                    ' When the calendar is already loaded with the same URL and color, nothing has
                    ' changed, so it is not reloaded.
                    If calendarEvents IsNot Nothing AndAlso calendarEvents.Url = uCalendarArg.URL AndAlso
                    calendarEvents.Color = uCalendarArg.Color Then Exit Sub

                    If uCalendarArg IsNot Nothing Then
                        ' Old entries for the key are dropped and the month view refreshed before
                        ' the new load, so stale occurrences do not linger.
                        RemoveUserCalendar(uCalendarArg.Key)
                        EventHandlers.RaiseRefreshMonthEvents()
                    End If
                    ToDoIntervalTask.Add("ToDoIntervalTask", New IntervalTaskArgDelegate(AddressOf ToDoProcessICSFile), 1, New String() {uCalendarArg.Key, uCalendarArg.URL, uCalendarArg.Color})
                Case "ACTIVE"
                    If uCalendarArg.IsActive Then
                        ThreadProcessICSFile(uCalendarArg)
                    Else
                        RemoveUserCalendar(uCalendarArg.Key)
                        EventHandlers.RaiseRefreshMonthEvents()
                    End If
                Case "DELETE"
                    RemoveUserCalendar(uCalendarArg.Key)
                    EventHandlers.RaiseRefreshMonthEvents()
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub ToDoProcessICSFile(args() As String)
        Try
            ' Rebuilds the argument object from the array built in AddOrActiveUserCalendar.
            ThreadProcessICSFile(New UserCalendarDetailArgs With {.Key = args(0), .URL = args(1), .Color = args(2)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the stored settings fresh on each call; it returns Nothing when the setting is empty,
    ''' cannot be converted, or holds no calendar with the key.
    ''' </summary>
    Public Shared Function GetCalendar(key As String) As BELREDOR.Reminders.UserCalendarDetailArgs
        Try
            Dim otSettings As New OTSettings()
            Dim calendarStr As String = otSettings.GetSettingValue(OTDB, "user_calendars")
            Dim calendars As BELREDOR.Reminders.UserCalendarSettings = Nothing

            If String.IsNullOrEmpty(calendarStr) Then
                Return Nothing
            End If

            calendars = ToClassObject(Of BELREDOR.Reminders.UserCalendarSettings)(calendarStr)
            If calendars Is Nothing Then Return Nothing
            Return calendars.Calendars.Where(Function(c) c.Key = key).FirstOrDefault()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function GetCalendarName(key As String) As String
        Try
            Dim calendar As UserCalendarDetailArgs = GetCalendar(key)
            If calendar IsNot Nothing Then Return calendar.Name

            ' An unknown key yields an empty name.
            Return String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub ClearEvents()
        Try
            ' Returns to the unsynced state: the next GetThreadEvents reloads everything, and
            ' workers still running drop their results because the list is Nothing.
            OTHER_CALENDAR_EVENTS = Nothing
            _startDate = Date.MinValue
            _endDate = Date.MinValue
            _isSynced = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
