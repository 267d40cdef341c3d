' Schedules and delivers reminders for notes, meetings, tasks and workflows from one shared
' System.Timers.Timer. StartTimer asks GetTimerMinutes how long to wait until the next reminder
' minute, or until the next UTC midnight when nothing is due sooner, and then arms the timer. On
' each tick, TimerElapsed runs DoProcess, which sends whatever matches the current minute, and
' then calls StartTimer again to compute a new interval. ReStart lets callers force an early pass
' when a newly saved time falls before the pending tick. SendMissingWorkflowNotifications uses the
' saved PluginProcessDate to replay workflow times that passed while processing was not running.
Imports System.Text
Imports System.Threading
Imports TaskActions
Imports BELREDOR.ValvaTec.Constants
Imports BELREDOR.ValvaTec.Func
Imports BELREDOR.CALTANIA.DTO
Imports Newtonsoft.Json

Partial Public Class ToDoPlugin

  ''' <summary>
  ''' Values are stored as text in Notes.MsgFormat and read back with Val or Short.TryParse.
  ''' RemindMe is 0 and RemindUser is 1; numbering restarts at 7, so Meeting is 7, Task 8,
  ''' OutputTask 9 and Workflow 10.
  ''' </summary>
  Enum RemindType
    RemindMe
    RemindUser
    Meeting = 7
    Task
    OutputTask
    Workflow
  End Enum

  ''' <summary>
  ''' Numbered from 0: EveryDay 0, EveryWeek 1, EveryMonth 2, EveryYear 3, EveryWorkingDay 4. They
  ''' are compared with Val(Arg2) only when Arg1 is "1". GetConvertedDates tests the literals 2 and
  ''' 3, which are EveryMonth and EveryYear.
  ''' </summary>
  Enum RepeatActionType
    EveryDay
    EveryWeek
    EveryMonth
    EveryYear
    EveryWorkingDay
  End Enum

  ''' <summary>
  ''' Nothing means the reminder loop is stopped. StartTimer replaces this instance on every cycle
  ''' rather than adjusting the old one.
  ''' </summary>
  Private Shared _reminderTimer As System.Timers.Timer
  ''' <summary>
  ''' Starts as DateTime.MinValue (year 1), which fails the Year &gt; 1900 guard in DoProcess, so
  ''' the first call always runs.
  ''' </summary>
  Private Shared _lastExecutionTime As DateTime
  ''' <summary>
  ''' Serializes TimerElapsed and ReStart so a tick and a forced restart cannot both rebuild the
  ''' timer at once. Init calls StartTimer without taking it.
  ''' </summary>
  Private Shared ReadOnly _timerLock As New Object

  Private Shared Sub StartTimer()
    Try
      If gTrace Then TraceLog.Write("ToDoPlugin-StartTimer: " & Now)
      ' Drops any previous timer first, so the old instance and its Elapsed handler cannot keep
      ' firing beside the new one.
      If _reminderTimer IsNot Nothing Then StopTimer()
      Dim minutesInterval As Long = GetTimerMinutes()
      If gTrace Then TraceLog.Write("ToDoPlugin-StartTimer: " & minutesInterval)
      ' Zero means a reminder is due in the current minute. It is processed immediately, and the
      ' next check is scheduled one minute later.
      If minutesInterval = 0 Then
        DoProcess()
        minutesInterval = 1
      End If
      ' Falls back to an hourly check if the computed interval is still negative.
      If minutesInterval < 0 Then minutesInterval = 60
      _reminderTimer = New System.Timers.Timer()
      _reminderTimer.Enabled = True
      ' Minutes are converted to milliseconds; for example, 15 minutes becomes 1000 * 15 * 60 =
      ' 900,000 ms.
      _reminderTimer.Interval = 1000 * minutesInterval * 60
      ' A fresh handler is attached to each new timer. The old timer was stopped and released
      ' above, so it does not deliver further ticks.
      AddHandler _reminderTimer.Elapsed, AddressOf TimerElapsed
    Catch ex As Exception
      AppendLog("ToDoTimer-StartTimer", ex)
    End Try
  End Sub

  Public Shared Sub StopTimer()
    Try
      If gTrace Then TraceLog.Write("ToDoPlugin-StopTimer: " & Now)
      ' Calling StopTimer when already stopped is a no-op.
      If _reminderTimer Is Nothing Then Exit Sub
      _reminderTimer.Stop()
      _reminderTimer.Enabled = False
      ' Clearing the field is what ReStart checks to decide between a cold start and an interval
      ' comparison.
      _reminderTimer = Nothing
    Catch ex As Exception
      AppendLog("ToDoTimer-StopTimer", ex)
    End Try
  End Sub

  ''' <summary>
  ''' Runs one processing pass and then re-arms with a freshly computed interval, all under
  ''' _timerLock. StartTimer stops and replaces the timer that raised this tick.
  ''' </summary>
  Private Shared Sub TimerElapsed()
    Try
      SyncLock _timerLock
        DoProcess()
        StartTimer()
      End SyncLock
    Catch ex As Exception
      AppendLog("ToDoTimer-TimerElapsed", ex)
    End Try
  End Sub

  ''' <summary>
  ''' Entry point for the reminder loop. If a reminder is due this minute, StartTimer may run
  ''' DoProcess synchronously before returning.
  ''' </summary>
  Public Shared Sub Init()
    Try
      StartTimer()
    Catch ex As Exception
      AppendLog(ex)
    End Try
  End Sub

  ''' <summary>
  ''' 1900-01-01 lies far in the past, so ReStart's minute difference is hugely negative and always
  ''' below the current interval. A running timer is therefore always reprocessed and re-armed, and
  ''' a stopped one is simply started.
  ''' </summary>
  Public Shared Sub ReStartByNoDate()
    Try
      ReStart(#1/1/1900#)
    Catch ex As Exception
      AppendLog(ex)
    End Try
  End Sub

  ''' <summary>
  ''' dt is compared against Now.ToUniversalTime, so callers pass a UTC time. Example: with a
  ''' 60-minute interval and dt 20 minutes ahead, diffMinutes is 21, which is below 60, so DoProcess
  ''' runs and the timer is recomputed. With dt 90 minutes ahead, the existing timer is kept.
  ''' </summary>
  Public Shared Sub ReStart(ByVal dt As DateTime)
    Try
      SyncLock _timerLock
        If _reminderTimer Is Nothing Then
          StartTimer()
          Exit Sub
        End If
        ' Turns the timer's millisecond interval back into minutes; for example, 3,600,000 ms
        ' becomes 60.
        Dim intervalMinutes As Long = CLng(_reminderTimer.Interval / 60000)
        ' The +1 mirrors GetTimerMinutes, so a time in the current minute yields 1 rather than 0.
        Dim diffMinutes As Long = DateDiff(DateInterval.Minute, Now.ToUniversalTime, dt) + 1
        If diffMinutes < intervalMinutes Then
          'call process to check with new settings
          DoProcess()
          StartTimer()
        End If
      End SyncLock
    Catch ex As Exception
      AppendLog(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Returns the minutes until the earliest reminder that still falls today, plus one, or the
  ''' minutes to the next UTC midnight. The initial -1 marks "not found" and sends execution to the
  ''' midnight fallback at the end.
  ''' </summary>
  Private Shared Function GetTimerMinutes() As Long
    Dim minutesInterval As Long = -1
    Dim curTime As DateTime = Now.ToUniversalTime
    Dim currentDateTime As DateTime
    Try
      ' The date parts come from local Now, while the hour and minute come from UTC now.
      Dim reminderDate As DateTime = ConvertToTodayDate(Now.ToUniversalTime)
      Dim nextReminders As List(Of Notes) = gLS.GetNextNotesCreatedTime("R", reminderDate)
      ' Replaced with an empty list so the AddRange calls below always have a target.
      If nextReminders Is Nothing Then
        nextReminders = New List(Of Notes)
      End If
      ' Meeting and workflow entries are converted to Notes with TempDate set, so the single
      ' sorted loop below covers all three sources. If a lookup returns Nothing, AddRange throws
      ' and the Catch leaves the midnight fallback in effect.
      nextReminders.AddRange(ToDoPlugin.GetUpcomingMeetingsForDate(reminderDate))
      If gEnabledWorkflow Then
        nextReminders.AddRange(ToDoPlugin.GetUpcomingWorkflowsForDate(reminderDate))
      End If
      If nextReminders IsNot Nothing AndAlso nextReminders.Count > 0 Then
        ' Sorting by TempDate means each Exit For below stops at the earliest qualifying entry.
        nextReminders = nextReminders.OrderBy(Function(r) r.TempDate).ToList
        For Each note As Notes In nextReminders
          ' Entries whose TempDate is already past are skipped entirely and do not change
          ' currentDateTime.
          If curTime <= note.TempDate Then
            Dim reminderTime As String = String.Empty
            Dim currentTime As String = String.Empty
            ' The candidate fire time is the note's CreatedDate; only its hour and minute matter
            ' once it is moved to today.
            currentDateTime = note.CreatedDate
            'check compare day for weekly reminder or day by day for monthly
            Dim lastDay As Integer
            ' Arg1 is set to "1" by the converters whenever Repeat is non-empty, so it marks a
            ' repeating reminder.
            If note.Arg1 = "1" Then
              'get last day for primary date
              lastDay = TaskActions.CheckAndConvertToLastMonthDay(currentDateTime, curTime.Year, curTime.Month)
              'get converted time only
              reminderTime = ConvertTimeOnly(currentDateTime)
              currentTime = ConvertTimeOnly(curTime)
              ' Val reads the leading number of Arg2, so an empty or non-numeric value gives 0,
              ' which is treated as EveryDay.
              Dim nRepeatOption As Double = Val(note.Arg2)

              ' Daily and working-day repeats are both accepted here without a holiday check. The
              ' calendar filter is applied only in DoProcess, so the timer may wake on a
              ' non-working day and then send nothing.
              If nRepeatOption = RepeatActionType.EveryDay OrElse nRepeatOption = RepeatActionType.EveryWorkingDay Then
                currentDateTime = ConvertToTodayDate(currentDateTime)
                Exit For
              ElseIf nRepeatOption = RepeatActionType.EveryWeek Then
                'check whether the same day selected as current day
                Dim currentDay As String = System.Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName(curTime.DayOfWeek)
                ' Both names come from the same UI culture, so comparing them is equivalent to
                ' comparing the DayOfWeek values.
                Dim createdDay As String = System.Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName(currentDateTime.DayOfWeek)
                If currentDay = createdDay Then
                  currentDateTime = ConvertToTodayDate(currentDateTime)
                  Exit For
                End If
              ElseIf nRepeatOption = RepeatActionType.EveryMonth Then
                ' lastDay comes from TaskActions.CheckAndConvertToLastMonthDay for the created
                ' date in the current month. A monthly reminder is kept only when today's day
                ' matches it.
                If curTime.Day = lastDay Then
                  currentDateTime = ConvertToTodayDate(currentDateTime)
                  Exit For
                End If
              ElseIf nRepeatOption = RepeatActionType.EveryYear Then
                'check the day and month
                If curTime.Day = lastDay AndAlso curTime.Month = currentDateTime.Month Then
                  currentDateTime = ConvertToTodayDate(currentDateTime)
                  Exit For
                End If
              End If
            Else
              ' The earliest upcoming one-off reminder wins, and its full CreatedDate is used
              ' unchanged.
              Exit For
            End If
          End If
        Next

        ' A year-1900 placeholder, a candidate that is not on today's local date, or the default
        ' DateTime left when nothing matched all push the wake-up to the next UTC midnight.
        If currentDateTime.Year = 1900 OrElse DateDiff(DateInterval.Day, Today.Date, currentDateTime.Date) <> 0 Then
          currentDateTime = DateAdd(DateInterval.Day, 1, Now.ToUniversalTime).Date
        End If
        ' The +1 makes the timer fire just after the target minute begins. With now at 10:15 and a
        ' target of 10:20, the interval is 6 minutes.
        minutesInterval = DateDiff(DateInterval.Minute, curTime, currentDateTime) + 1
      End If
    Catch ex As Exception
      AppendLog(ex)
    End Try

    ' Reached when nothing qualified or an exception was logged. The method then waits until the
    ' next UTC midnight; for example, at 22:30 UTC it returns 90.
    If minutesInterval < 0 Then
      Dim nextDate As DateTime = DateAdd(DateInterval.Day, 1, Now.ToUniversalTime).Date
      minutesInterval = DateDiff(DateInterval.Minute, curTime, nextDate)
    End If

    Return minutesInterval
  End Function

  ''' <summary>
  ''' Sends every reminder whose scheduled minute equals the current minute, then saves the process
  ''' date. Several sources are merged into one list of Notes first, and each entry's MsgFormat
  ''' chooses how it is delivered.
  ''' </summary>
  Public Shared Sub DoProcess()
    Try
      'if timer is not stopped or another computer already run it
      If _lastExecutionTime.Year > 1900 AndAlso
        DateDiff(DateInterval.Minute, Now, _lastExecutionTime) = 0 Then
        If gTrace Then TraceLog.Write("ToDoPlugin-DoProcess-Already Executed: " & _lastExecutionTime)
        Exit Sub
      End If
      ' The time is recorded before any work. A second call within the same minute, such as a tick
      ' racing ReStart, is then caught by the guard above and exits.
      _lastExecutionTime = Now()
      If gTrace Then TraceLog.Write("ToDoPlugin-DoProcess-LastExecutionTime: " & _lastExecutionTime)
      'get today's reminder list
      Dim reminderDate As DateTime = ConvertToTodayDate(Now.ToUniversalTime)
      ' "R" notes for the day are the plain user reminders. The meeting and workflow lists are
      ' appended to them.
      Dim lstReminders As List(Of Notes) = gLS.GetNotesListByType("R", reminderDate)
      If lstReminders Is Nothing Then
        lstReminders = New List(Of Notes)
      End If
      ' If either helper returns Nothing, AddRange throws and the whole pass is logged without
      ' sending anything.
      lstReminders.AddRange(GetMeetingsForDate(reminderDate))
      If gEnabledWorkflow Then
        lstReminders.AddRange(GetWorkflowsForDate(reminderDate))
      End If

      ' With nothing scheduled for today, the timer is stopped. When this pass was started by
      ' TimerElapsed, StartTimer re-arms right afterwards; a direct call leaves the loop stopped
      ' until ReStart or Init.
      If lstReminders Is Nothing OrElse lstReminders.Count = 0 Then
        StopTimer()
        Exit Sub
      End If

      ' The current local minute with seconds cleared is converted to UTC, so the string
      ' comparisons below match at minute precision against the UTC reminder times.
      Dim curTime As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0).ToUniversalTime
      'check every minute and notify user to remember
      Dim taskNoticeList As New List(Of Long)
      'get calendar setting value
      Dim ots As New OutputCalendar.OTSettings
      ' The calendar settings are optional. When they are absent or empty, working-day reminders
      ' are treated like daily ones.
      Dim calSettings As OutputCalendar.CalendarSettings = Nothing
      Dim calSettingValue As String = ots.GetSettingValue("CalendarSettings")
      If Not String.IsNullOrEmpty(calSettingValue) Then
        calSettings = ToClassObject(Of OutputCalendar.CalendarSettings)(calSettingValue)
      End If

      For Each reminder As Notes In lstReminders
        Dim reminderTime As String = String.Empty
        Dim currentTime As String = String.Empty
        ' Each reminder fires at its CreatedDate unless a pending workflow repeat overrides it
        ' below.
        Dim currentDateTime As DateTime = reminder.CreatedDate
        Dim repeatMsg As Short
        ' If MsgFormat cannot be parsed, repeatMsg stays 0 and the workflow override is skipped.
        Short.TryParse(reminder.MsgFormat, repeatMsg)
        ' For workflows, TempDate holds RepeatDate and ModuleID holds RepeatBalance. A positive
        ' balance with a repeat time not yet passed moves the fire time to that repeat time.
        If repeatMsg = RemindType.Workflow Then
          Dim reminderTempDate As DateTime = reminder.TempDate
          If reminderTempDate.Year > 1900 AndAlso
            reminder.ModuleID > 0 AndAlso reminderTempDate >= curTime Then
            currentDateTime = reminder.TempDate
          End If
        End If
        'check compare day for weekly reminder or day by day for monthly
        Dim lastDay As Integer
        ' Repeating reminders compare only the HH:mm time of day once their repeat rule accepts
        ' today. One-off reminders compare the full date and minute.
        If reminder.Arg1 = "1" Then
          'get last day for primary date
          lastDay = TaskActions.CheckAndConvertToLastMonthDay(currentDateTime, curTime.Year, curTime.Month)
          'get converted time only
          reminderTime = ConvertTimeOnly(currentDateTime)
          currentTime = ConvertTimeOnly(curTime)
          Dim nRepeatOption As Double = Val(reminder.Arg2)

          ' Daily repeats need no extra filter.
          If nRepeatOption = RepeatActionType.EveryDay Then
          ElseIf nRepeatOption = RepeatActionType.EveryWorkingDay Then
            If calSettings IsNot Nothing Then
              Dim isStartDateHoliday As Boolean
              Dim isEndDateHoliday As Boolean
              ' A one-day range from curTime to curTime counts working days, so 0 means today is
              ' not a working day under the calendar settings and the reminder is skipped.
              Dim workingDays As Short = LeaveActions.Weekdays(calSettings, curTime, curTime, isStartDateHoliday, isEndDateHoliday)
              If workingDays = 0 Then
                Continue For
              End If
            End If
          ElseIf nRepeatOption = RepeatActionType.EveryWeek Then
            'check whether the same day selected as current day
            Dim currentDay As String = System.Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName(curTime.DayOfWeek)
            Dim createdDay As String = System.Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName(currentDateTime.DayOfWeek)
            ' Weekly reminders fire only on the weekday of their CreatedDate.
            If currentDay <> createdDay Then
              Continue For
            End If
          ElseIf nRepeatOption = RepeatActionType.EveryMonth Then
            ' Monthly reminders fire only on the day returned by CheckAndConvertToLastMonthDay for
            ' this month.
            If curTime.Day <> lastDay Then
              Continue For
            End If
          ElseIf nRepeatOption = RepeatActionType.EveryYear Then
            'check the day and month
            If curTime.Day <> lastDay OrElse Not curTime.Month = currentDateTime.Month Then
              ' Yearly reminders need both the matching day and the month of the reminder date.
              Continue For
            End If
          End If
        Else
          ' For one-off reminders, the full date and minute must match exactly; for example, a
          ' reminder at 09:30 UTC fires only in the pass whose curTime formats to the same date at
          ' 09:30.
          reminderTime = ConvertFullDateWithoutSecond(currentDateTime)
          currentTime = ConvertFullDateWithoutSecond(curTime)
        End If

        ' Delivery happens only when this pass runs during the reminder's own minute. A minute
        ' skipped by the timer is not retried here; missed workflows are handled separately by
        ' SendMissingWorkflowNotifications.
        If Not String.IsNullOrEmpty(currentTime) AndAlso
           Not String.IsNullOrEmpty(reminderTime) AndAlso
           reminderTime = currentTime Then
          'add to task notice list
          Select Case Val(reminder.MsgFormat)
            Case RemindType.RemindMe
              ' A RemindMe reminder notifies its owner, who is both the sender and the receiver of
              ' the push.
              taskNoticeList.Add(reminder.NoteID)
              'send push notification to user
              Call SendPushNotification(reminder.UserID, reminder.UserID, reminder.Title)
            Case RemindType.RemindUser
              ' A RemindUser reminder sends a push and a chat reminder to each listed user except
              ' the last modifier.
              RemindToUsers(reminder)
            Case RemindType.Meeting
              ' For a meeting, the assignee is notified first and then each attendee.
              RemindMeetingToUsers(reminder)
            Case RemindType.OutputTask, RemindType.Task
              If reminder.UserID > 0 Then
                ' IIf evaluates both arguments, but only the chosen value is used; the title is
                ' preferred and the description is the fallback.
                Dim reminderName As String = IIf(Not String.IsNullOrEmpty(reminder.Title), reminder.Title, reminder.Description)
                'for meeting, we'll encounter infinite loop as this process depends on the meeting message, no need to send message for now
                Call SendPushNotification(reminder.UserID, reminder.UserID, reminderName)
              End If
            Case RemindType.Workflow
              If gEnabledWorkflow Then
                ' The workflow is queued on a thread-pool thread, so this loop continues without
                ' waiting for its notification to finish.
                ThreadPool.QueueUserWorkItem(AddressOf SendWorkflowNotification, reminder)
              End If
          End Select
        End If
      Next

      'SavePluginLastProcessDate
      Call SavePluginLastProcessDate()
    Catch ex As Exception
      AppendFile(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Saves the current UTC time under the "PluginProcessDate" setting.
  ''' SendMissingWorkflowNotifications reads it back as the lower bound for workflow times it still
  ''' has to send.
  ''' </summary>
  Private Shared Sub SavePluginLastProcessDate()
    Try
      gLS.SaveSettings(gCOMPANYID, String.Empty, ToStandardDateString(Now.ToUniversalTime), "PluginProcessDate", "")
    Catch ex As Exception
      AppendFile(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Loads the meetings for the date, fetches all of their assigned users in a single call keyed by
  ''' a comma-joined ID list, and converts both into Notes. Returns Nothing when there are no
  ''' meetings or when an error is logged.
  ''' </summary>
  Private Shared Function GetMeetingsForDate(ByVal reminderDate As Date, Optional ByVal upcomingDateOnly As Boolean = False) As List(Of Notes)
    Try
      Dim itask As New OutputCalendar.OTProjectTask
      Dim iuser As New OutputCalendar.OTProjectTaskUsers

      Dim lstMeetings As List(Of OutputCalendar.OTProjectTaskArgs) = Nothing
      Dim lstReminders As List(Of Notes) = Nothing
      lstMeetings = itask.GetMeetingList(reminderDate, upcomingDateOnly)
      If lstMeetings IsNot Nothing Then
        ' The task IDs are joined for the user query; IDs 5 and 9, for example, become "5,9".
        Dim taskIDs As Long() = lstMeetings.Select(Function(m) m.TaskID).ToArray
        Dim lstUsers As List(Of OutputCalendar.OTProjectTaskUserArgs) = iuser.GetProjectTaskUserList(String.Join(",", taskIDs))
        lstReminders = ConvertToReminder(lstMeetings, lstUsers)
      End If
      Return lstReminders
    Catch ex As Exception
      AppendFile(ex)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' A lighter variant used for scheduling. Upcoming meetings are converted with TempDate set, and
  ''' no user lists are loaded.
  ''' </summary>
  Private Shared Function GetUpcomingMeetingsForDate(ByVal reminderDate As Date) As List(Of Notes)
    Try
      Dim itask As New OutputCalendar.OTProjectTask

      Dim lstMeetings As List(Of OutputCalendar.OTProjectTaskArgs) = Nothing
      Dim lstReminders As List(Of Notes) = Nothing
      lstMeetings = itask.GetMeetingList(reminderDate, True)
      If lstMeetings IsNot Nothing Then
        lstReminders = ConvertToUpcomingReminder(lstMeetings)
      End If
      Return lstReminders
    Catch ex As Exception
      AppendFile(ex)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Maps a meeting onto a Note: the start date becomes CreatedDate, the finish date becomes
  ''' LastModifiedDate, and PercentageComplete is stored in ModuleID. MsgFormat comes from the
  ''' source code, and Arg1 is "1" whenever Repeat is non-empty. Returns Nothing if any mapping
  ''' throws.
  ''' </summary>
  Public Shared Function ConvertToReminder(ByVal meetingList As List(Of OutputCalendar.OTProjectTaskArgs),
                                           ByVal meetingUsers As List(Of OutputCalendar.OTProjectTaskUserArgs)) As List(Of Notes)
    Try
      Return meetingList.Select(
        Function(m) New Notes() With {
          .NoteID = m.TaskID,
          .UserID = m.AssigneeID,
          .CreatedDate = m.StartDate,
          .LastModifiedDate = m.FinishDate,
          .MsgFormat = ConvertSourceToReminderType(m.Source),
          .Arg1 = IIf(Not String.IsNullOrEmpty(m.Repeat), "1", ""),
          .Arg2 = m.Repeat,
          .Title = m.TaskName,
          .Description = m.Description,
          .ModuleID = m.PercentageComplete,
          .NotesUserList = ConvertReminderUser(m.TaskID, meetingUsers)
        }).ToList
    Catch ex As Exception
      AppendFile(ex)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Keeps only the users whose TaskID equals the meeting ID and tags each with that ID. A Nothing
  ''' input list returns Nothing rather than an empty list.
  ''' </summary>
  Private Shared Function ConvertReminderUser(ByVal meetingID As Long,
                                              ByVal meetingUsers As List(Of OutputCalendar.OTProjectTaskUserArgs)) As List(Of NotesUser)
    If meetingUsers Is Nothing Then Return Nothing
    Return meetingUsers.Where(
      Function(mu) mu.TaskID = meetingID).Select(
      Function(mu) New NotesUser() With {
          .NoteID = meetingID,
          .UserID = mu.UserID}
      ).ToList
  End Function

  ''' <summary>
  ''' "mt" maps to Meeting (7) and "ot" to OutputTask (9). Any other source, including Nothing, maps
  ''' to Task (8). The Short result is converted implicitly to text when stored in MsgFormat.
  ''' </summary>
  Private Shared Function ConvertSourceToReminderType(ByVal source As String) As Short
    Select Case source
      Case "mt"
        Return ToDoPlugin.RemindType.Meeting
      Case "ot"
        Return ToDoPlugin.RemindType.OutputTask
      Case Else
        Return ToDoPlugin.RemindType.Task
    End Select
  End Function

  ''' <summary>
  ''' Adds a TempDate, computed once against a single UTC now, which GetTimerMinutes sorts and
  ''' filters on. Owner and users are not filled.
  ''' </summary>
  Public Shared Function ConvertToUpcomingReminder(ByVal meetingList As List(Of OutputCalendar.OTProjectTaskArgs)) As List(Of Notes)
    Try
      Dim curTime As DateTime = Now.ToUniversalTime
      Return meetingList.Select(
        Function(m) New Notes() With {
          .NoteID = m.TaskID,
          .CreatedDate = m.StartDate,
          .TempDate = ToDoPlugin.ConvertToTempDate(m.StartDate, curTime),
          .LastModifiedDate = m.FinishDate,
          .MsgFormat = ConvertSourceToReminderType(m.Source),
          .Arg1 = IIf(Not String.IsNullOrEmpty(m.Repeat), "1", ""),
          .Arg2 = m.Repeat
        }).ToList
    Catch ex As Exception
      AppendFile(ex)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Keeps a future time on its own date, truncated to the minute, and moves a past time to today
  ''' at the same hour and minute. An optional second time, used only when its year is after 1900,
  ''' is adjusted the same way, and the later of the two wins. Example: a start at 09:30 yesterday
  ''' with now at 10:00 becomes today at 09:30.
  ''' </summary>
  Private Shared Function ConvertToTempDate(ByVal dt As DateTime, ByVal curDate As DateTime,
                                            Optional ByVal dt2 As DateTime = #1900-1-1#) As DateTime
    Dim _dt As DateTime = dt
    Dim _dt2 As DateTime = dt2

    If _dt > curDate Then
      _dt = New DateTime(_dt.Year, _dt.Month, _dt.Day, _dt.Hour, _dt.Minute, 0)
    Else
      ' The date comes from local Now, while the hour and minute come from the original value.
      _dt = New DateTime(Now.Year, Now.Month, Now.Day, _dt.Hour, _dt.Minute, 0)
    End If

    If dt2.Year > 1900 Then
      If _dt2 > curDate Then
        _dt2 = New DateTime(_dt2.Year, _dt2.Month, _dt2.Day, _dt2.Hour, _dt2.Minute, 0)
      Else
        _dt2 = New DateTime(Now.Year, Now.Month, Now.Day, _dt2.Hour, _dt2.Minute, 0)
      End If

      ' When a pending workflow repeat is later than the regular start time, the repeat time
      ' becomes the scheduling time.
      If _dt2 > _dt Then
        _dt = _dt2
      End If
    End If

    Return _dt
  End Function

  ''' <summary>
  ''' Has the same filtering and mapping as ConvertReminderUser: users matching the meeting ID
  ''' become NotesUser entries, and a Nothing list returns Nothing.
  ''' </summary>
  Private Shared Function ConvertToReminderUser(ByVal meetingID As Long,
                                              ByVal meetingUsers As List(Of OutputCalendar.OTProjectTaskUserArgs)) As List(Of NotesUser)
    If meetingUsers Is Nothing Then Return Nothing
    Return meetingUsers.Where(
      Function(mu) mu.TaskID = meetingID).Select(
      Function(mu) New NotesUser() With {
          .NoteID = meetingID,
          .UserID = mu.UserID}
      ).ToList
  End Function

  ''' <summary>
  ''' Loads the upcoming workflows for the date and converts them to Notes for DoProcess and
  ''' SendMissingWorkflowNotifications. Returns Nothing when the lookup yields nothing or an error
  ''' is logged.
  ''' </summary>
  Private Shared Function GetWorkflowsForDate(ByVal reminderDate As Date) As List(Of Notes)
    Try
      Dim iTrigger As New OutputCalendar.OTWorkflow

      Dim lstWorkflows As List(Of OutputCalendar.OTWorkflowArgs) = Nothing
      Dim lstReminders As List(Of Notes) = Nothing
      lstWorkflows = iTrigger.GetUpcomingWorkflows(reminderDate)
      If lstWorkflows IsNot Nothing Then
        Dim workflowIDs As Long() = lstWorkflows.Select(Function(w) w.WorkflowID).ToArray
        ' The user list stays Nothing, so every converted workflow gets a Nothing NotesUserList.
        Dim lstUsers As List(Of OutputCalendar.OTWorkflowUserArgs) = Nothing
        lstReminders = ConvertWorkflowToReminder(lstWorkflows, lstUsers)
      End If
      Return lstReminders
    Catch ex As Exception
      AppendFile(ex)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' The scheduling variant of GetWorkflowsForDate. Its Notes carry TempDate and the effective
  ''' start time instead of the full workflow details.
  ''' </summary>
  Private Shared Function GetUpcomingWorkflowsForDate(ByVal reminderDate As Date) As List(Of Notes)
    Try
      Dim iTrigger As New OutputCalendar.OTWorkflow

      Dim lstWorkflows As List(Of OutputCalendar.OTWorkflowArgs) = Nothing
      Dim lstReminders As List(Of Notes) = Nothing
      lstWorkflows = iTrigger.GetUpcomingWorkflows(reminderDate)
      If lstWorkflows IsNot Nothing Then
        lstReminders = ConvertWorkflowToUpcomingReminder(lstWorkflows)
      End If
      Return lstReminders
    Catch ex As Exception
      AppendFile(ex)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Packs the workflow fields into generic Note slots: WhenType goes to Type, ActionType to
  ''' ModuleType, ConditionType to Arg3 and ConditionMessage to Arg4. RepeatDate goes to TempDate
  ''' and RepeatBalance to ModuleID, and DoProcess reads those last two to pick the repeat time.
  ''' </summary>
  Public Shared Function ConvertWorkflowToReminder(ByVal workflowList As List(Of OutputCalendar.OTWorkflowArgs),
                                                   ByVal workflowUsers As List(Of OutputCalendar.OTWorkflowUserArgs)) As List(Of Notes)
    Try
      Return workflowList.Select(
        Function(m) New Notes() With {
          .NoteID = m.WorkflowID,
          .UserID = m.CreatedBy,
          .CreatedDate = m.StartDate,
          .LastModifiedDate = m.ModifiedDate,
          .MsgFormat = RemindType.Workflow,
          .Arg1 = IIf(Not String.IsNullOrEmpty(m.Repeat), "1", ""),
          .Arg2 = m.Repeat,
          .Title = m.WorkflowName,
          .Description = m.ActionMessage,
          .Type = m.WhenType,
          .ModuleType = m.ActionType,
          .Arg3 = m.ConditionType,
          .Arg4 = m.ConditionMessage,
          .TempDate = m.RepeatDate,
          .ModuleID = m.RepeatBalance,
          .MessageID = m.MessageID,
          .NotesUserList = ConvertWorkflowUsersToReminderUser(m.WorkflowID, workflowUsers)
        }).ToList
    Catch ex As Exception
      AppendFile(ex)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' CreatedDate becomes RepeatDate only when a repeat is pending (balance &gt; 0) and still in the
  ''' future; otherwise it is StartDate. TempDate considers RepeatDate only when the balance is
  ''' positive, passing 1900-01-01 otherwise so ConvertToTempDate ignores it.
  ''' </summary>
  Public Shared Function ConvertWorkflowToUpcomingReminder(ByVal meetingList As List(Of OutputCalendar.OTWorkflowArgs)) As List(Of Notes)
    Try
      Dim curTime As DateTime = Now.ToUniversalTime
      Return meetingList.Select(
        Function(m) New Notes() With {
          .NoteID = m.WorkflowID,
          .CreatedDate = IIf(m.RepeatDate.Year > 1900 AndAlso m.RepeatBalance > 0 AndAlso m.RepeatDate > curTime, m.RepeatDate, m.StartDate),
          .TempDate = ToDoPlugin.ConvertToTempDate(m.StartDate, curTime, IIf(m.RepeatBalance > 0, m.RepeatDate, #1/1/1900#)),
          .LastModifiedDate = m.ModifiedDate,
          .MsgFormat = RemindType.Workflow,
          .Arg1 = IIf(Not String.IsNullOrEmpty(m.Repeat), "1", ""),
          .Arg2 = m.Repeat
          }).ToList
    Catch ex As Exception
      AppendFile(ex)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Like the meeting version, but it also copies Key and Type from each matching user entry. A
  ''' Nothing list returns Nothing.
  ''' </summary>
  Private Shared Function ConvertWorkflowUsersToReminderUser(ByVal workflowID As Long,
                                                             ByVal workflowUsers As List(Of OutputCalendar.OTWorkflowUserArgs)) As List(Of NotesUser)
    If workflowUsers Is Nothing Then Return Nothing
    Return workflowUsers.Where(
      Function(mu) mu.WorkflowID = workflowID).Select(
      Function(mu) New NotesUser() With {
          .NoteID = workflowID,
          .UserID = mu.UserID,
          .Key = mu.Key,
          .Type = mu.Type}
      ).ToList
  End Function

  ''' <summary>
  ''' Routes to a condition check by type. An empty type, "OFFLINEUSERS" and "LEAVEREPORT" always
  ''' pass. Any other type leaves the Select and returns the default False. On an exception,
  ''' errorMessage receives the message, inner exception and stack trace, and the result is False.
  ''' </summary>
  Public Shared Function CheckWorkflowCondition(ByVal userID As Long, ByVal conditonType As String,
                                                ByVal conditionMessage As String, ByRef errorMessage As String) As Boolean
    Try
      Select Case conditonType
        Case "", "OFFLINEUSERS", "LEAVEREPORT"
          Return True
        Case "API"
          Return CheckAPIWorkflowCondition(conditionMessage, errorMessage)
        Case "MSGCONTAINS"
          Return CheckMessageContainsWorkflowCondition(userID, conditionMessage, errorMessage)
      End Select
    Catch ex As Exception
      'failed log error message
      Dim strErrMsg As New StringBuilder
      strErrMsg.Append(ex.Message)

      ' The inner exception is appended through its ToString, which includes its own message and
      ' stack.
      If ex.InnerException IsNot Nothing Then strErrMsg.Append(vbNewLine).Append(ex.InnerException)
      If ex.StackTrace IsNot Nothing Then strErrMsg.Append(vbNewLine).Append(ex.StackTrace)
      errorMessage = strErrMsg.ToString()

      AppendFile(ex)
    End Try
  End Function

  ''' <summary>
  ''' Calls the web API described by conditionMessage and compares the response to the configured
  ''' expected value. Each argument goes to the request by its method: HEAD becomes a request
  ''' header, GET a query parameter and POST a JSON body field. If there is any POST argument, a
  ''' POST is sent with the body and the GET parameters are ignored; otherwise a GET is sent.
  ''' </summary>
  Public Shared Function CheckAPIWorkflowCondition(ByVal conditionMessage As String, ByRef errorMessage As String) As Boolean
    Dim wwa As WorkflowWebApi = ToClassObject(Of WorkflowWebApi)(conditionMessage)
    Dim qsChar As String = "?t="
    ' The query string always starts with t set to today's local date as yyyyMMdd, so GET
    ' parameters are appended after it with "&".
    Dim qs As String = qsChar & DateTime.Now.Date.ToString("yyyyMMdd")
    Dim result As String

    Using httpClient As New Net.Http.HttpClient
      httpClient.DefaultRequestHeaders.Accept.Clear()
      httpClient.DefaultRequestHeaders.Accept.Add(New Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
      Dim strJson As New StringBuilder
      For Each wwd As WorkflowWebApiDetails In wwa.args
        ' Arguments with an empty key are ignored whatever their method.
        If String.IsNullOrEmpty(wwd.key) Then Continue For
        Select Case wwd.method
          Case "HEAD"
            httpClient.DefaultRequestHeaders.Add(wwd.key, wwd.value)
          Case "GET"
            qs &= String.Format("&{0}={1}", wwd.key, Uri.EscapeDataString(If(wwd.value, String.Empty)))
          Case "POST"
            ' JsonConvert.ToString quotes and escapes the value, so every body field is sent as a
            ' JSON string; a Nothing value becomes "".
            strJson.AppendFormat("""{0}"":{1},", wwd.key, JsonConvert.ToString(If(wwd.value, String.Empty)))
        End Select
      Next
      Dim rm As Net.Http.HttpResponseMessage
      If strJson.Length > 0 Then
        ' The trailing comma is removed and the text is wrapped in braces; arguments a=1 and b=x
        ' produce {"a":"1","b":"x"}.
        strJson.Remove(strJson.Length - 1, 1)
        strJson.Insert(0, "{")
        strJson.Append("}")
        Dim hContent As New Net.Http.StringContent(strJson.ToString, System.Text.Encoding.UTF8, "application/json")

        ' .Result blocks the calling thread until the response arrives.
        rm = httpClient.PostAsync(wwa.url, hContent).Result
      Else
        ' The query string is appended directly to the configured URL.
        rm = httpClient.GetAsync(wwa.url & qs).Result
      End If
      If rm.IsSuccessStatusCode Then
        result = rm.Content.ReadAsStringAsync.Result
        'check result type
        Select Case wwa.resulttype
          ' The STRING result type requires the whole response body to equal resultkey exactly,
          ' with case significant.
          Case "STRING"
            Return (wwa.resultkey = result)
          Case Else 'json
            ' resultkey is a dotted path. For "data.count", GetVals steps into "data" and GetVal
            ' reads "count" from that level.
            Dim jsonR As Object = JsonConvert.DeserializeObject(Of Object)(result)
            Dim ResultArray As String() = Strings.Split(wwa.resultkey, ".")
            Dim totalLevels As Short = ResultArray.Length
            Dim resVal As String = String.Empty
            For idx As Integer = 0 To totalLevels - 1
              If idx = totalLevels - 1 Then 'get value
                resVal = GetVal(jsonR, ResultArray(idx))
                Exit For
              Else
                jsonR = GetVals(jsonR, ResultArray(idx))
              End If
            Next
            'check number or string
            If IsNumeric(wwa.resultvalue) Then
              ' Both sides are parsed as Long, and a failed parse gives 0. With a result of "12",
              ' an expected value of "10" and ">", the check is True, while a decimal result such
              ' as "2.5" is compared as 0. An unknown operator returns the default False.
              Dim nres As Long, nval As Long
              Long.TryParse(resVal, nres)
              Long.TryParse(wwa.resultvalue, nval)
              Select Case wwa.resultcondition
                Case "="
                  Return nres = nval
                Case "!="
                  Return nres <> nval
                Case ">"
                  Return nres > nval
                Case "<"
                  Return nres < nval
                Case ">="
                  Return nres >= nval
                Case "<="
                  Return nres <= nval
              End Select
            Else
              ' The string comparison is case-insensitive because both sides are lowercased. The
              ' ordering operators compare the text, not numbers.
              If Not String.IsNullOrEmpty(resVal) Then resVal = resVal.ToLower
              Dim sres As String = wwa.resultvalue
              If Not String.IsNullOrEmpty(sres) Then sres = sres.ToLower
              Select Case wwa.resultcondition
                Case "="
                  Return resVal = sres
                Case "!="
                  Return resVal <> sres
                Case ">"
                  Return resVal > sres
                Case "<"
                  Return resVal < sres
                Case ">="
                  Return resVal >= sres
                Case "<="
                  Return resVal <= sres
              End Select
            End If
        End Select
      Else
        ' On a non-success status, the reason phrase is reported and the function returns the
        ' default False.
        errorMessage = rm.ReasonPhrase
      End If
    End Using
  End Function

  ''' <summary>
  ''' Checks whether conversations between the workflow user and the listed users or groups contain
  ''' the configured text within today's start–end window. The scan stops at the first match. The
  ''' result is True when "found" agrees with the wanted outcome: "=" wants a match and "!=" wants
  ''' none.
  ''' </summary>
  Public Shared Function CheckMessageContainsWorkflowCondition(ByVal userID As Long,
                                                               ByVal conditionMessage As String,
                                                               ByRef errorMessage As String) As Boolean
    Try
      Dim wwa As WorkflowMessageContainsDetails = ToClassObject(Of WorkflowMessageContainsDetails)(conditionMessage)
      Dim msgStartTime As DateTime = ConvertDateString(wwa.starttime)
      Dim msgEndTime As DateTime = ConvertDateString(wwa.endtime)
      'convert time to today
      msgStartTime = New DateTime(Now.Year, Now.Month, Now.Day, msgStartTime.Hour, msgStartTime.Minute, 0)
      ' Only the hour and minute of the configured times are kept, placed on today's local date.
      msgEndTime = New DateTime(Now.Year, Now.Month, Now.Day, msgEndTime.Hour, msgEndTime.Minute, 0)
      Dim userList As List(Of OutputCalendar.OTWorkflowUserArgs) = CalendarActions.ConvertWorkflowUsers(wwa.users)
      ' With no users to check, the function exits with the default False.
      If userList Is Nothing OrElse userList.Count = 0 Then
        Exit Function
      End If

      Dim msgContainsResult As Boolean

      Dim periodStartTime As String = String.Empty
      Dim periodEndTime As Long
      Dim isUser As Boolean

      Dim userFullname As String = gLS.GetUserDisplayName(userID)

      Dim checkConversation As Boolean
      ' Any type other than "=" or "!=" leaves checkConversation False, which behaves like "!=".
      Select Case wwa.type
        Case "="
          checkConversation = True
        Case "!="
          checkConversation = False
      End Select

      'check each user whether conversation contain conditional text based on self convseration or group conversation
      For Each u As OutputCalendar.OTWorkflowUserArgs In userList
        isUser = False
        ' These two variables carry conversation identifiers, not times. A user entry pairs the
        ' workflow user with that user, while a group entry passes the group Key with isUser set.
        If u.UserID > 0 Then
          ' The Long user ID is converted implicitly to text here.
          periodStartTime = userID
          periodEndTime = u.UserID
        Else
          periodStartTime = u.Key
          periodEndTime = userID
          isUser = True
        End If
        msgContainsResult = CsvLog.CheckMessageContains(gCOMPANYID, periodStartTime, wwa.message, msgStartTime, msgEndTime,
                                                        periodEndTime, isUser, userFullname)
        If msgContainsResult Then
          Exit For
        End If
      Next

      ' Example: with type "!=" (checkConversation False) and no match found (False), the
      ' condition holds and the function returns True.
      If msgContainsResult = checkConversation Then
        Return True
      Else
        Return False
      End If
    Catch ex As Exception
      'failed log error message
      Dim strErrMsg As New StringBuilder
      strErrMsg.Append(ex.Message)

      If ex.InnerException IsNot Nothing Then strErrMsg.Append(vbNewLine).Append(ex.InnerException)
      If ex.StackTrace IsNot Nothing Then strErrMsg.Append(vbNewLine).Append(ex.StackTrace)
      errorMessage = strErrMsg.ToString()

      AppendFile(ex)
    End Try
  End Function

  ''' <summary>
  ''' Resolves the department keys under "users" in the condition JSON to user IDs and drops those
  ''' reported as online on desktop. The remaining users' names go one per line into a UTF-8 text
  ''' file in gTEMPPATH, which is sent to each action user or room and then deleted.
  ''' </summary>
  Private Shared Sub SendOfflineUsersAsFile(ByVal userID As Long, ByVal conditionMessage As String, ByVal actionUsers As String)
    Try
      'get users
      Dim userList As List(Of OutputCalendar.OTWorkflowUserArgs) =
        CalendarActions.ConvertWorkflowUsers(GetVal(JsonConvert.DeserializeObject(Of Object)(conditionMessage), "users"))
      Dim actionUserList As List(Of OutputCalendar.OTWorkflowUserArgs) = CalendarActions.ConvertWorkflowUsers(actionUsers)
      'get offline users
      Dim onlineOfflineJIDs As Long() = gOnlineUser.GetDesktopOnlineUserIDs

      Dim offlineUserIDs As Long() =
        gLS.GetUserIdsByDepartment(userList.Select(Function(d) d.Key).ToArray).Where(
          Function(u) Not onlineOfflineJIDs.Contains(u)).ToArray

      Dim offlineUsers As String() = gLS.GetUsersName(gCOMPANYID, offlineUserIDs)

      'save word file to ComputerFile User
      Dim workflowCreator As String = gLS.GetUserDisplayName(userID)
      Dim detailsString As String = String.Join(vbCrLf, offlineUsers)
      ' The name is stamped with the local date and time to the second, so two runs within the
      ' same second produce the same path.
      Dim fileName As String = String.Format("OfflineUsers_{0}_{1}.txt", Now.ToString("yyyyMMdd"), Now.ToString("HHmmss"))
      Dim fullFilePath As String = System.IO.Path.Combine(gTEMPPATH, fileName)
      System.IO.File.WriteAllText(fullFilePath, detailsString, System.Text.Encoding.UTF8)

      'send file to computerfile user
      For Each otwua As OutputCalendar.OTWorkflowUserArgs In actionUserList
        Call APIActions.SendFileToUserOrRoom(userID, fullFilePath, otwua.UserID, otwua.Key, "", False,
                                           workflowCreator, "",
                                           "5")
      Next
      'delete file after done upload
      System.IO.File.Delete(fullFilePath)
    Catch ex As Exception
      AppendFile(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Builds a leave report for the departments in the condition JSON, either in detail or as a
  ''' summary. For a repeating workflow, the stored date range is shifted to the current period
  ''' first. The report is written as CSV to gTEMPPATH, sent to each action user or room, and
  ''' deleted.
  ''' </summary>
  Private Shared Sub SendLeaveReportAsFile(ByVal reminder As Notes, ByVal userID As Long,
                                           ByVal conditionMessage As String, ByVal actionUsers As String)
    Try
      'get users
      Dim bodyMsg As Object = JsonConvert.DeserializeObject(Of Object)(conditionMessage)
      Dim userList As List(Of OutputCalendar.OTWorkflowUserArgs) =
        CalendarActions.ConvertWorkflowUsers(GetVal(bodyMsg, "users"))
      Dim actionUserList As List(Of OutputCalendar.OTWorkflowUserArgs) = CalendarActions.ConvertWorkflowUsers(actionUsers)

      Dim userIDs As List(Of Long) = gLS.GetUserIdsByDepartment(userList.Select(Function(d) d.Key).ToArray).ToList
      Dim workflowCreator As String = gLS.GetUserDisplayName(userID)
      ' The start and end dates are read as UTC strings and converted to local time before any
      ' shifting.
      Dim startDate As DateTime = UTCFormatDate(GetVal(bodyMsg, "startdate").ToString()).ToLocalTime
      Dim endDate As DateTime = UTCFormatDate(GetVal(bodyMsg, "enddate").ToString()).ToLocalTime
      Dim clientTimeZone As String = GetVal(bodyMsg, "timezone")
      Dim reportType As String = GetVal(bodyMsg, "reporttype")
      'convert dates based on repeat case
      Dim finalStartDate As DateTime = startDate
      Dim finalEndDate As DateTime = endDate
      Dim leaveSummary As New LeaveSummaryDetails
      Dim leaveDetails As New ExportLeaveSummaryDetails
      ' For a repeating reminder, the range keeps its offset from the workflow's CreatedDate but
      ' moves relative to today, as computed by GetConvertedDates.
      If reminder.Arg1 = "1" Then
        GetConvertedDates(Val(reminder.Arg2), Now.Date, reminder.CreatedDate.Value, startDate, endDate,
                        finalStartDate, finalEndDate)
      End If
      'get leave details without repeat date
      leaveSummary.StartDate = UTCFormatDate2(finalStartDate)
      leaveSummary.EndDate = UTCFormatDate2(finalEndDate)
      leaveSummary.LeaveStatus = 1
      leaveSummary.Followers = userIDs
      leaveSummary.ClientTimeZone = clientTimeZone
      Dim report As String
      Dim reportName As String
      ' "D" selects the detail report, and any other value selects the summary.
      If reportType = "D" Then
        report = CalendarActions.GetLeaveDetailsReport(leaveSummary)
        reportName = "Detail"
      Else
        report = CalendarActions.GetLeaveSummaryReport(leaveSummary)
        reportName = "Summary"
      End If
      ' "MMM" uses the current culture's month abbreviations, so the file name depends on the
      ' server culture.
      Dim fileName As String = String.Format("Leave{0}Report_{1}_{2}.csv", reportName, finalStartDate.ToString("ddMMMyyyy"), finalEndDate.ToString("ddMMMyyyy"))
      Dim fullFilePath As String = System.IO.Path.Combine(gTEMPPATH, fileName)
      ' The report JSON is deserialized, and the summary list is checked before the detail list.
      ' The first non-empty list becomes CSV, and if both are empty the file holds a plain-text
      ' notice.
      leaveDetails = ToClassObject(Of ExportLeaveSummaryDetails)(report)
      If leaveDetails.LeaveReports IsNot Nothing AndAlso leaveDetails.LeaveReports.Count > 0 Then
        Dim csvExport As New CSVImportExport()
        report = csvExport.CsvFromDatatable(leaveDetails.LeaveReports.ToArray)
      ElseIf leaveDetails.LeaveDetailReports IsNot Nothing AndAlso leaveDetails.LeaveDetailReports.Count > 0 Then
        Dim csvExport As New CSVImportExport()
        report = csvExport.CsvFromDatatable(leaveDetails.LeaveDetailReports.ToArray)
      Else
        report = "No leaves are available"
      End If

      System.IO.File.WriteAllText(fullFilePath, report, System.Text.Encoding.UTF8)

      'send leave file to computerfile user
      For Each otwua As OutputCalendar.OTWorkflowUserArgs In actionUserList
        Call APIActions.SendFileToUserOrRoom(userID, fullFilePath, otwua.UserID, otwua.Key, "", False,
                                           workflowCreator, "",
                                           "5")
      Next
      'delete file after done upload
      System.IO.File.Delete(fullFilePath)
    Catch ex As Exception
      AppendFile(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Shifts a date range so it sits at the same distance before currentDate as the original
  ''' startDate sat before repeatDate, keeping the range's length. Example: a start 10 days before
  ''' repeatDate with a 3-day leave gives finalStart = currentDate − 10 days and finalEnd =
  ''' finalStart + 3 days. For monthly and yearly repeats (2 and 3), the start is re-aligned to the
  ''' original day of month.
  ''' </summary>
  Private Shared Sub GetConvertedDates(ByVal repeatOption As Short, ByVal currentDate As DateTime, ByVal repeatDate As DateTime,
                                       ByVal startDate As DateTime, ByVal endDate As DateTime,
                                       ByRef finalStartDate As DateTime, ByRef finalEndDate As DateTime,
                                       Optional ByVal wantTime As Boolean = False)
    Try
      Dim startYear As Short = startDate.Year
      Dim endYear As Short = endDate.Year
      Dim currentYear As Short = currentDate.Year
      ' diffDays is the gap from the original start to the repeat date, and leaveDays is the
      ' original span. Both are taken from the values as passed in.
      Dim diffDays As Integer = DateDiff(DateInterval.Day, startDate.Date, repeatDate.Date)
      Dim leaveDays As Short = DateDiff(DateInterval.Day, startDate.Date, endDate.Date)
      Dim diffMonths As Integer = DateDiff(DateInterval.Month, startDate.Date, endDate.Date)
      Dim diffYears As Integer = DateDiff(DateInterval.Year, startDate.Date, endDate.Date)
      ' A year at or below 1900 marks a missing date, which is filled from the other date. Only
      ' the later reads of Day, Hour and Minute see the substitution.
      If startYear <= 1900 Then
        startDate = endDate
      End If
      If endYear <= 1900 Then
        endDate = startDate
      End If
      finalStartDate = DateAdd(DateInterval.Day, diffDays * -1, currentDate)
      finalEndDate = DateAdd(DateInterval.Day, leaveDays, finalStartDate)

      Dim diffMonths2 As Integer = DateDiff(DateInterval.Month, finalStartDate.Date, finalEndDate.Date)
      Dim diffYears2 As Integer = DateDiff(DateInterval.Year, finalStartDate.Date, finalEndDate.Date)

      Select Case repeatOption
        Case 2, 3
          'For Monthly, yearly, need to check whether converted start date is the same month of converted end date, otherwise minus 1
          If diffMonths2 > diffMonths Then
            ' If shifting made the range cross more month boundaries than the original, the start
            ' moves forward a month before its day is reset.
            finalStartDate = finalStartDate.AddMonths(1)
          End If
          ' The original start day must exist in the target month; otherwise the constructor
          ' throws and the Catch logs the error with the outputs left as computed so far.
          finalStartDate = New DateTime(finalStartDate.Year, finalStartDate.Month, startDate.Day, startDate.Hour, startDate.Minute, 0)
          finalEndDate = DateAdd(DateInterval.Day, leaveDays, finalStartDate)
          diffMonths2 = DateDiff(DateInterval.Month, finalStartDate.Date, finalEndDate.Date)

          ' If the end now spans more months than the original, it is pulled back one month. The
          ' day is then fixed through CheckAndConvertToLastMonthDay using the original end date.
          If diffMonths2 > diffMonths Then
            finalEndDate = finalEndDate.AddMonths(-1)
          End If
          'to avoid issue such as start date is 30 Jan and end date is 30 Apr, February has no 30 Feb but luckily it has been avoided by AddMonth()
          finalEndDate = New DateTime(finalEndDate.Year, finalEndDate.Month, CheckAndConvertToLastMonthDay(endDate, finalEndDate.Year, finalEndDate.Month), startDate.Hour, startDate.Minute, 0)
      End Select

      ' When requested, the start keeps the original start time and the end keeps the original end
      ' time.
      If wantTime Then
        finalStartDate = New DateTime(finalStartDate.Year, finalStartDate.Month, finalStartDate.Day, startDate.Hour, startDate.Minute, 0)
        finalEndDate = New DateTime(finalEndDate.Year, finalEndDate.Month, finalEndDate.Day, endDate.Hour, endDate.Minute, 0)
      End If
    Catch ex As Exception
      AppendFile(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Stores the workflow's next repeat time. With checkTask set and the project task for the
  ''' MessageID still open, the time comes from "autoclosehour" in the Description JSON. In every
  ''' other case, 1900-01-01 is stored, which DoProcess and ConvertWorkflowToUpcomingReminder treat
  ''' as no pending repeat.
  ''' </summary>
  Private Shared Sub UpdateWorkflowRepeatDate(ByVal reminder As Notes, ByVal Optional checkTask As Boolean = False)
    Try
      Dim repeatedTime As DateTime = #1/1/1900#
      Dim iTrigger As New OutputCalendar.OTWorkflow
      If checkTask Then
        Dim pta As OutputCalendar.OTProjectTaskArgs = (New OutputCalendar.OTProjectTask).GetProjectTaskByMessageID(reminder.MessageID)
        If pta IsNot Nothing AndAlso Not pta.IsClosed Then
          repeatedTime = GetRepeatTime(JsonConvert.DeserializeObject(Of Object)(reminder.Description))
        End If
      End If
      iTrigger.UpdateWorkflowRepeatDate(reminder.NoteID, repeatedTime)
    Catch ex As Exception
      AppendFile(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Reads "autoclosehour" as either "H" or "H:mm" and adds it to local now. The text parts are
  ''' converted to numbers implicitly. Example: "2:30" adds 30 minutes and then 2 hours, and the
  ''' result is returned in UTC. On an exception, the default DateTime is returned.
  ''' </summary>
  Private Shared Function GetRepeatTime(jsonResponse As Object) As DateTime
    Try
      Dim repeatedTimeStr As String = GetVal(jsonResponse, "autoclosehour", 1)
      Dim repeatedTime As DateTime = Now
      Dim repeatedHour As String() = Strings.Split(repeatedTimeStr, ":")
      If repeatedHour.Count > 1 Then
        repeatedTime = repeatedTime.AddMinutes(repeatedHour(1))
        repeatedTimeStr = repeatedHour(0)
      End If
      Return repeatedTime.AddHours(repeatedTimeStr).ToUniversalTime
    Catch ex As Exception
      AppendFile(ex)
    End Try
  End Function

  Private Shared Sub CallRestartToDoPluginInterval()
    Try
      Dim taskName As String = "RESTARTTODOPLUGIN"
      Dim delA As IntervalTaskDelegate = AddressOf ReStartByNoDate
      Const waitSec As Integer = 30
      ToDoIntervalTask.Add(taskName, delA, waitSec)
    Catch ex As Exception
      AppendFile(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Sends workflows whose scheduled time fell after the saved PluginProcessDate but before now,
  ''' then saves a new process date. It returns early when no date was ever saved. Repeating
  ''' workflows are judged by IsMissedWorkflow; a one-off workflow qualifies when its CreatedDate
  ''' lies strictly between the last process date and now.
  ''' </summary>
  Public Shared Sub SendMissingWorkflowNotifications()
    Try
      'get PluginProcessDate
      Dim pdate As BELREDOR.CALTANIA.DTO.Settings = gLS.GetSettingsByBigType(gCOMPANYID, "PluginProcessDate")
      If pdate Is Nothing Then Exit Sub
      'convert string to date
      Dim lastProcessDate As DateTime = ConvertDateString(pdate.Value)

      ' Workflows are loaded for the last process date rather than today.
      Dim lstWorkflows As List(Of Notes) = GetWorkflowsForDate(lastProcessDate)
      Dim workflowTime As DateTime

      'get calendar setting value
      Dim ots As New OutputCalendar.OTSettings
      Dim calSettings As OutputCalendar.CalendarSettings = Nothing
      Dim curTime As DateTime = Now.ToUniversalTime
      Dim calSettingValue As String = ots.GetSettingValue("CalendarSettings")
      If Not String.IsNullOrEmpty(calSettingValue) Then
        calSettings = ToClassObject(Of OutputCalendar.CalendarSettings)(calSettingValue)
      End If
      Dim isMissedWorkflow As Boolean
      For Each w As Notes In lstWorkflows
        ' CreatedDate is nullable, and .Value throws if it is empty, so the whole pass is logged
        ' and stops.
        workflowTime = w.CreatedDate.Value
        isMissedWorkflow = False
        If w.Arg1 = "1" Then
          isMissedWorkflow = Me_IsMissedWorkflow(calSettings, Val(w.Arg2), lastProcessDate, workflowTime)
        Else
          If workflowTime > curTime Then
            'no repeat, today's notification but workflow date > now, no need to notify now
            isMissedWorkflow = False
          ElseIf workflowTime > lastProcessDate AndAlso
                 workflowTime < curTime Then
            'no repeat, today's notification but workflow date < now >= lastprocessdate, need to notify since not sent yet
            isMissedWorkflow = True
          End If
        End If

        If isMissedWorkflow Then
          ' Unlike DoProcess, which queues workflow sends on the thread pool, this call sends each
          ' missed workflow synchronously, one after another.
          SendWorkflowNotification(w)
        End If
      Next

      'SavePluginLastProcessDate
      Call SavePluginLastProcessDate()
    Catch ex As Exception
      AppendFile(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Passes its arguments unchanged to IsMissedWorkflow.
  ''' </summary>
  Private Shared Function Me_IsMissedWorkflow(ByVal calSettings As OutputCalendar.CalendarSettings, ByVal repeatOption As Short,
                                              ByVal lastWFDate As DateTime, ByVal startDate As DateTime) As Boolean
    Return IsMissedWorkflow(calSettings, repeatOption, lastWFDate, startDate)
  End Function

  ''' <summary>
  ''' Returns True when the most recent occurrence of a repeating workflow, either in the current
  ''' period or one period back, lies strictly after lastWFDate and before now (UTC). Any path that
  ''' does not reach Return True yields the default False.
  ''' </summary>
  Private Shared Function IsMissedWorkflow(ByVal calSettings As OutputCalendar.CalendarSettings, ByVal repeatOption As Short,
                                           ByVal lastWFDate As DateTime, ByVal startDate As DateTime) As Boolean
    Try
      Dim workflowTime As DateTime = startDate
      Dim curTime As DateTime = Now.ToUniversalTime
      Dim startYear As Short = startDate.Year
      Dim currentYear As Short = curTime.Year
      Dim lastDay As Integer = TaskActions.CheckAndConvertToLastMonthDay(startDate, currentYear, curTime.Month)
      Select Case repeatOption
        Case RepeatActionType.EveryDay
          ' The candidate is today at the workflow's hour and minute. If that is still ahead of
          ' now, nothing is missed yet.
          workflowTime = New DateTime(curTime.Year, curTime.Month, curTime.Day, startDate.Hour, startDate.Minute, 0)
          'today's notification but workflow date > now, no need to notify now
          If workflowTime <= curTime Then
            If workflowTime > lastWFDate AndAlso
               workflowTime < curTime Then
              'workflow date < now >= lastprocessdate, need to notify since not sent yet
              Return True
            Else
              'failed log
              workflowTime = DateAdd(DateInterval.Day, -1, workflowTime)
              ' Otherwise yesterday's occurrence is checked, which covers gaps that spanned
              ' midnight.
              If workflowTime > lastWFDate AndAlso
                 workflowTime < curTime Then
                'workflow date < now >= lastprocessdate, need to notify since not sent yet
                Return True
              End If
            End If
          End If
        Case RepeatActionType.EveryWorkingDay
          workflowTime = New DateTime(curTime.Year, curTime.Month, curTime.Day, startDate.Hour, startDate.Minute, 0)
          'today's notification but workflow date > now, no need to notify now
          If workflowTime <= curTime Then
            If workflowTime > lastWFDate AndAlso
               workflowTime < curTime Then
              'workflow date < now >= lastprocessdate, need to notify since not sent yet
              Return True
            ElseIf calSettings IsNot Nothing Then
              'failed log, adjust previous day then check is working day, then check range
              workflowTime = DateAdd(DateInterval.Day, -1, workflowTime)
              ' The fallback uses the working day before yesterday's date, as returned by
              ' LeaveActions.GetPreviousWorkingDay, at the workflow's time. Without calendar
              ' settings, only today's occurrence is considered.
              workflowTime = LeaveActions.GetPreviousWorkingDay(calSettings, workflowTime)
              workflowTime = New DateTime(workflowTime.Year, workflowTime.Month, workflowTime.Day, startDate.Hour, startDate.Minute, 0)
              If workflowTime > lastWFDate AndAlso
                 workflowTime < curTime Then
                'workflow date < now >= lastprocessdate, need to notify since not sent yet
                Return True
              End If
            End If
          End If
        Case RepeatActionType.EveryWeek
          'first of all, adjust workday first to current week
          Dim startWdi As Short = startDate.DayOfWeek
          Dim currentWdi As Short = curTime.DayOfWeek
          ' On the same weekday, today's time is used. If it is still ahead, the Select is left
          ' and the result is False.
          If startDate.DayOfWeek = curTime.DayOfWeek Then
            workflowTime = New DateTime(currentYear, curTime.Month, curTime.Day, startDate.Hour, startDate.Minute, 0)
            If workflowTime > curTime Then
              'workflow date > now, no need to notify now
              Exit Select
            End If
          Else
            ' Moves to the workflow's weekday within the current week. With the start on Wednesday
            ' (3) and today Friday (5), the date moves back 2 days; with the start on Friday and
            ' today Wednesday, it moves forward 2 days. That later date fails the range test, so
            ' the check 7 days earlier decides.
            workflowTime = DateAdd(DateInterval.Day, startWdi - currentWdi, curTime.Date)
          End If
          workflowTime = New DateTime(workflowTime.Year, workflowTime.Month, workflowTime.Day, startDate.Hour, startDate.Minute, 0)
          'workday of week is < than workflow date < now
          If workflowTime > lastWFDate AndAlso
             workflowTime < curTime Then
            Return True
          Else
            'failed log, last week time
            workflowTime = DateAdd(DateInterval.Day, -7, workflowTime)
            If workflowTime > lastWFDate AndAlso
               workflowTime < curTime Then
              Return True
            End If
          End If
        Case RepeatActionType.EveryMonth
          ' The candidate is this month's occurrence on the day from
          ' CheckAndConvertToLastMonthDay. A time still ahead today means nothing is due;
          ' otherwise the same day last month is tried.
          workflowTime = New DateTime(currentYear, curTime.Month, lastDay, startDate.Hour, startDate.Minute, 0)
          If workflowTime.Date = curTime.Date AndAlso
             workflowTime > curTime Then
            'workflow date > now, no need to notify now
          ElseIf workflowTime > lastWFDate AndAlso
                 workflowTime < curTime Then
            Return True
          Else
            'failed log, adjust to last month
            workflowTime = DateAdd(DateInterval.Month, -1, workflowTime)
            If workflowTime > lastWFDate AndAlso
               workflowTime < curTime Then
              Return True
            End If
          End If
        Case RepeatActionType.EveryYear
          ' The candidate is this year's occurrence in the start month, with the day adjusted for
          ' that month. If it has not passed today, nothing is due; otherwise the same date last
          ' year is checked.
          workflowTime = New DateTime(currentYear, startDate.Month, TaskActions.CheckAndConvertToLastMonthDay(startDate, currentYear, startDate.Month), startDate.Hour, startDate.Minute, 0)
          If workflowTime.Date = curTime.Date AndAlso
             workflowTime > curTime Then
            'workflow date > now, no need to notify now
          ElseIf workflowTime > lastWFDate AndAlso
                 workflowTime < curTime Then
            Return True
          Else
            'failed log, adjust to previous year
            workflowTime = DateAdd(DateInterval.Year, -1, workflowTime)
            If workflowTime > lastWFDate AndAlso
               workflowTime < curTime Then
              Return True
            End If
          End If
      End Select
    Catch ex As Exception
      AppendFile(ex)
    End Try
  End Function

  ''' <summary>
  ''' The assignee, when set, is notified first, then every user in NotesUserList. A user who is
  ''' both the assignee and on the list receives two pushes.
  ''' </summary>
  Private Shared Sub RemindMeetingToUsers(ByVal reminder As Notes)
    Try
      Dim reminderName As String = IIf(Not String.IsNullOrEmpty(reminder.Title), reminder.Title, reminder.Description)
      If reminder.UserID > 0 Then
        SendPushNotification(reminder.UserID, reminder.UserID, reminderName)
      End If
      If reminder.NotesUserList Is Nothing OrElse reminder.NotesUserList.Count = 0 Then Exit Sub
      For Each nu As NotesUser In reminder.NotesUserList
        SendPushNotification(nu.UserID, nu.UserID, reminderName)
      Next
    Catch ex As Exception
      AppendFile(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Sends each listed user a push and a chat reminder on behalf of LastModifiedBy, skipping the
  ''' modifier themselves. A Nothing NotesUserList throws at the loop, and the exception is logged.
  ''' </summary>
  Private Shared Sub RemindToUsers(ByVal reminder As Notes)
    Try
      Dim reminderName As String
      For Each nu As NotesUser In reminder.NotesUserList
        'check user is assigning to his own, no need to send reminder here
        If reminder.LastModifiedBy = nu.UserID Then Continue For

        reminderName = reminder.Title
        If String.IsNullOrEmpty(reminderName) Then reminderName = reminder.Description

        'send push notification to user
        Call SendPushNotification(reminder.LastModifiedBy, nu.UserID, reminderName)
        'send message inside user chat
        SendReminderToUser(reminder.LastModifiedBy, nu.UserID, reminderName, reminder.CreatedDate.Value)
      Next
    Catch ex As Exception
      AppendFile(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Sends a push-style message whose body is prefixed with "Reminder: ". A remindUserID of 0 or an
  ''' unknown receiver is skipped silently.
  ''' </summary>
  Private Shared Sub SendPushNotification(ByVal userID As Long, ByVal remindUserID As Long, ByVal reminderName As String)
    Try
      If remindUserID = 0 Then Exit Sub
      Dim sender As MultiUser = LSUserCollection.GetUserByID(userID)
      Dim receiver As MultiUser = LSUserCollection.GetUserByID(remindUserID)
      If receiver Is Nothing Then Exit Sub

      Dim reportMessage As New BELREDOR.Packet.protocol.client.Message
      With reportMessage
        .From = CreateJID(String.Format("{0}@{1}", userID, gASKEY))
        .Type = 4  ' not set will default to normal and show in our message list
        .SetAttribute("cmd", 253)
        .Body = String.Format("Reminder: {0}", reminderName)
      End With
      receiver.Send(reportMessage)
    Catch ex As Exception
      AppendFile(ex)
    End Try
  End Sub

  Private Shared Sub SendReminderToUser(ByVal userID As Long, ByVal remindUserID As Long, ByVal reminderName As String, ByVal reminderTime As DateTime)
    Try
      Dim sender As MultiUser = LSUserCollection.GetUserByID(userID)
      ' The chat reminder goes out only when the sender is unknown or has no open connections; a
      ' connected sender suppresses it.
      If sender IsNot Nothing AndAlso sender.GetConnectionCount("") > 0 Then
        Exit Sub
      End If
      Dim receiver As MultiUser = LSUserCollection.GetUserByID(remindUserID)
      If receiver Is Nothing Then Exit Sub

      Dim reportMessage As New BELREDOR.Packet.protocol.client.Message
      With reportMessage
        .Body = reminderName
        .Type = 4  ' not set will default to normal and show in our message list
        .SetAttribute("cmd", 47)
        ' The reminder time is sent in local time, formatted to the minute.
        .SetAttribute("rtime", ConvertFullDateWithoutSecond(reminderTime.ToLocalTime))
        .SetAttribute("pluginid", PluginAction.GetPluginID("BELREDOR.Reminders"))
        .From = CreateJID(String.Format("{0}@{1}", userID, gASKEY))
        .To = receiver.Jid
      End With
      receiver.Send(reportMessage)
    Catch ex As Exception
      AppendFile(ex)
    End Try
  End Sub

  Private Shared Function ConvertTimeOnly(ByVal dt As DateTime) As String
    ' The colon is escaped so it is written literally instead of as the culture's time separator;
    ' 14:05 always formats as "14:05".
    Return dt.ToString("HH\:mm", System.Globalization.CultureInfo.InvariantCulture)
  End Function

  Private Shared Function ConvertDateOnly(ByVal dt As DateTime) As String
    Return dt.ToString("yyyy\-MM\-dd", System.Globalization.CultureInfo.InvariantCulture)
  End Function

  Private Shared Function ConvertFullDateWithoutSecond(ByVal dt As DateTime) As String
    ' The output has a fixed, sortable shape such as "yyyy-MM-dd 14:05", so the string equality in
    ' DoProcess compares at minute precision.
    Return dt.ToString("yyyy\-MM\-dd HH\:mm", System.Globalization.CultureInfo.InvariantCulture)
  End Function

  Private Shared Function ConvertToTodayDate(ByVal dt As DateTime) As DateTime
    ' Combines today's local date with dt's hour and minute and drops the seconds; a dt at
    ' 14:05:37 becomes today at 14:05:00.
    Return New DateTime(Now.Year, Now.Month, Now.Day, dt.Hour, dt.Minute, 0)
  End Function

End Class
