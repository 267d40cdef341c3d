' Shared reminder helpers for ReminderActions. They project a repeating reminder's start and end
' onto a given day, map a short source code to a reminder type, and create, update or delete task
' and other-calendar reminders in OMDB, starting a notes sync after each write. They also load OT
' settings to pick the task sync object and notify leave creators before tasks are deleted. Both
' save methods look up the existing reminder by key, delete it when no valid time is given, return
' early when the time is unchanged, and otherwise overwrite its fields and call AddReminder. Every
' method catches exceptions and only logs them, so callers never see a failure.
Imports BELREDOR.OMDB
Imports BELREDOR.Common.File
Imports DDay.iCal
Imports BELREDOR.Leave.Admin
Imports System.Drawing.Color
Imports System.Xml
Imports System.Linq
Imports BELREDOR.Common
Imports BELREDOR.Reminders.Form
Imports BELREDOR.Reminders.Modfile
Imports BELREDOR.Common.Modcommon
Imports Newtonsoft.Json
Imports BELREDOR.Plugin
Imports OM.Core
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Packet.IQ.vcard
Imports OM.Packet.protocol.server
Imports BELREDOR.User


Partial Class ReminderActions

#Region "Reminder Actions"

    ''' <summary>
    ''' Fits a reminder's start and end onto the day of currentDate for the given repeat option. A
    ''' year above 1900 marks a date as set. Each ByRef output is written only on the branches that
    ''' assign it, so otherwise it keeps the caller's value.
    ''' </summary>
    Public Shared Sub GetConvertedDates(repeatOption As Short, currentDate As Date, startDate As Date, endDate As Date, ByRef finalStartDate As Date, ByRef finalEndDate As Date, Optional wantTime As Boolean = False)
        Try

            Dim currentDateYear As Short
            Dim startDateYear As Short
            Dim endDateYear As Short

            Dim currentDateMonth As Short
            Dim startDateMonth As Short
            Dim endDateMonth As Short

            Dim currentDateDay As Short
            Dim startDateDay As Short
            Dim endDateDay As Short

            Dim currentDateDayWeek As Short
            Dim startDateDayWeek As Short
            Dim endDateDayWeek As Short

            Dim dayWeekDiff As Short

            startDateYear = CShort(startDate.Year)
            endDateYear = CShort(endDate.Year)
            currentDateYear = CShort(currentDate.Year)

            ' A repeatOption outside 0 to 4 assigns nothing here, and only the wantTime step can
            ' change the outputs.
            Select Case repeatOption

                ' Each set endpoint becomes currentDate, including its time of day.
                Case 0 'every day

                    If startDateYear > 1900 Then
                        finalStartDate = currentDate
                    End If

                    If endDateYear > 1900 Then
                        finalEndDate = currentDate
                    End If


                Case 1 'every week

                    startDateDayWeek = CShort(startDate.DayOfWeek)
                    endDateDayWeek = CShort(endDate.DayOfWeek)
                    currentDateDayWeek = CShort(currentDate.DayOfWeek)

                    If startDateYear > 1900 AndAlso endDateYear > 1900 Then
                        ' Counts whole calendar days between the two dates, ignoring time. It
                        ' stays 0 when either date is unset.
                        dayWeekDiff = CType(DateDiff(DateInterval.Day, startDate.Date, endDate.Date, vbSunday, vbFirstJan1), Short)
                    End If

                    ' With only one endpoint set, that endpoint moves to currentDate only if their
                    ' weekdays match; otherwise the output is left untouched.
                    If startDateYear <= 1900 OrElse endDateYear <= 1900 Then

                        If startDateYear > 1900 Then
                            If startDate.DayOfWeek = currentDate.DayOfWeek Then
                                finalStartDate = New Date(currentDateYear, currentDate.Month, currentDate.Day, startDate.Hour, startDate.Minute, 0)
                            End If
                        End If

                        If endDateYear > 1900 Then
                            If endDate.DayOfWeek = currentDate.DayOfWeek Then
                                finalEndDate = New Date(currentDateYear, currentDate.Month, currentDate.Day, endDate.Hour, endDate.Minute, 0)
                            End If
                        End If

                    Else

                        ' When the start weekday is later than today's, the span wraps over the
                        ' week end, so it is anchored on the end. Example: start Friday (5), end
                        ' the following Monday (1), diff 3, today Sunday (0): end = today + 1 =
                        ' Monday, start = Monday - 3 = Friday. Results here are dates at midnight.
                        If startDateDayWeek > currentDateDayWeek Then 'acrosss the days
                            finalEndDate = DateAdd(DateInterval.Day, endDateDayWeek - currentDateDayWeek, currentDate.Date)
                            finalStartDate = DateAdd(DateInterval.Day, CType((dayWeekDiff * -1), Short), finalEndDate)
                        Else
                            ' Non-wrapping spans are anchored on the start. Example: start Monday
                            ' (1), end Wednesday (3), diff 2, today Thursday (4): start = today -
                            ' 3 = Monday, end = start + 2 = Wednesday.
                            finalStartDate = DateAdd(DateInterval.Day, startDateDayWeek - currentDateDayWeek, currentDate.Date)
                            finalEndDate = DateAdd(DateInterval.Day, dayWeekDiff, finalStartDate)
                        End If
                    End If

                Case 2 'every month
                    startDateDay = CType(startDate.Day, Short)
                    endDateDay = CType(endDate.Day, Short)
                    currentDateDay = CType(currentDate.Day, Short)
                    If startDateYear > 1900 AndAlso endDateYear > 1900 Then
                        dayWeekDiff = CType(DateDiff(DateInterval.Day, startDate.Date, endDate.Date, vbSunday, vbFirstJan1), Short)
                    End If
                    If startDateYear <= 1900 OrElse endDateYear <= 1900 Then
                        If startDateYear > 1900 Then
                            ' Month days are compared directly, so a start on day 31 never matches
                            ' in a shorter month.
                            If startDate.Day = currentDate.Day Then
                                finalStartDate = New Date(currentDateYear, currentDate.Month, currentDate.Day, startDate.Hour, startDate.Minute, 0)
                            End If
                        End If
                        If endDateYear > 1900 Then
                            If endDate.Day = currentDate.Day Then
                                finalEndDate = New Date(currentDateYear, currentDate.Month, currentDate.Day, endDate.Hour, endDate.Minute, 0)
                            End If
                        End If
                    Else
                        ' This is a month-wrapping span (start day after end day) and today is
                        ' still on or before the end day, so it is anchored on the end. Example:
                        ' start 28 Jan, end 3 Feb, diff 6, today the 2nd: end = today + 1 = the
                        ' 3rd, start = end - 6.
                        If startDateDay > endDateDay AndAlso (endDateDay >= currentDateDay) Then
                            finalEndDate = DateAdd(DateInterval.Day, endDateDay - currentDateDay, currentDate.Date)
                            finalStartDate = DateAdd(DateInterval.Day, CType((dayWeekDiff * -1), Short), finalEndDate)
                        Else
                            ' Otherwise it is anchored on the start day. Example: start 10, end
                            ' 15, diff 5, today 12: start = today - 2 = the 10th, end = the 15th.
                            ' These offsets can fall in the previous or next month.
                            finalStartDate = DateAdd(DateInterval.Day, startDateDay - currentDateDay, currentDate.Date)
                            finalEndDate = DateAdd(DateInterval.Day, dayWeekDiff, finalStartDate)
                        End If
                    End If

                Case 3 'every year

                    startDateMonth = CType(startDate.Month, Short)
                    endDateMonth = CType(endDate.Month, Short)
                    currentDateMonth = CType(currentDate.Month, Short)

                    Dim yearDiff As Short = endDateYear - startDateYear

                    ' Both outputs are first reset to the inputs, so this case always overwrites
                    ' the caller's values.
                    finalStartDate = startDate
                    finalEndDate = endDate

                    ' A span inside one year, or with an unset endpoint, keeps its month and day
                    ' and is moved to the current year. It stays as given when it already lies in
                    ' the current year.
                    If startDateYear = endDateYear OrElse startDateYear <= 1900 OrElse endDateYear <= 1900 Then
                        If currentDateYear <> startDateYear Then 'for month

                            If startDateYear > 1900 Then
                                finalStartDate = New Date(currentDateYear, startDate.Month, startDate.Day, startDate.Hour, startDate.Minute, 0)
                            End If

                            If endDateYear > 1900 Then
                                finalEndDate = New Date(currentDateYear, endDate.Month, endDate.Day, endDate.Hour, endDate.Minute, 0)
                            End If

                        End If
                    Else

                        ' The span crosses a year end. While today's month is not past the end
                        ' month, the running period began last year. Example: 20 Dec to 5 Jan,
                        ' today in January 2024: start 20 Dec 2023, end 5 Jan 2024. Today in March
                        ' 2024: start 20 Dec 2024, end 5 Jan 2025.
                        If endDateMonth >= currentDateMonth Then

                            finalStartDate = New Date(currentDateYear - 1, startDate.Month, startDate.Day, startDate.Hour, startDate.Minute, 0)
                            finalEndDate = New Date(currentDateYear, endDate.Month, endDate.Day, endDate.Hour, endDate.Minute, 0)

                        Else


                            finalStartDate = New Date(currentDateYear, startDate.Month, startDate.Day, startDate.Hour, startDate.Minute, 0)
                            finalEndDate = New Date(currentDateYear + 1, endDate.Month, endDate.Day, endDate.Hour, endDate.Minute, 0)

                        End If

                    End If


                ' Handled the same as every day: set endpoints take currentDate.
                Case 4 'year after year

                    If startDateYear > 1900 Then
                        finalStartDate = currentDate
                    End If

                    If endDateYear > 1900 Then
                        finalEndDate = currentDate
                    End If

            End Select

            ' Puts back the original start and end hours and minutes, with seconds zeroed, on the
            ' computed days. This replaces the time of day that cases 0 and 4 copied from
            ' currentDate.
            If wantTime Then
                finalStartDate = New Date(finalStartDate.Year, finalStartDate.Month, finalStartDate.Day, startDate.Hour, startDate.Minute, 0)
                finalEndDate = New Date(finalEndDate.Year, finalEndDate.Month, finalEndDate.Day, endDate.Hour, endDate.Minute, 0)
            End If

        Catch ex As Exception
            ' Any exception is logged and swallowed, for example a Date constructor given a day
            ' that does not exist in the target month or year. Outputs keep whatever was assigned
            ' before the failure.
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps "mt", "le" and "ot" to Meeting, Leave and OwnTask. Any other value, Nothing included,
    ''' gives Task.
    ''' </summary>
    Public Shared Function ConvertSourceToType(source As String) As Short
        Dim type As Short = ModRemind.ReminderType.Meeting
        Try
            Select Case source
                Case "mt"
                    type = ModRemind.ReminderType.Meeting
                Case "le"
                    type = ModRemind.ReminderType.Leave
                Case "ot"
                    type = ModRemind.ReminderType.OwnTask
                Case Else
                    type = ModRemind.ReminderType.Task
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
        Return type
    End Function

    ''' <summary>
    ''' Keeps one non-repeating "TR" reminder per server task in sync with reminderTime. An empty
    ''' time deletes the reminder and a changed time rewrites it. A task ID of 0 is ignored.
    ''' </summary>
    Public Shared Sub SaveReminder(serverTaskID As Long, reminderTime As String, reminderTitle As String, Optional ByVal remoteServerID As Long = 0)

        Try

            If serverTaskID = 0 Then Return

            Dim reminderKey As String = TaskActions.GetReminderKey(serverTaskID, remoteServerID)

            Dim reminder As BELREDOR.OMDB.DTO.Reminder
            Dim reminderTimeDate As Date = New Date(599266080000000000L)
            If Not String.IsNullOrEmpty(reminderTime) Then
                ' Parses the text with the culture supplied by DATE_CONVERTOR.
                reminderTimeDate = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), reminderTime)
            End If

            reminder = OMDB.GetReminderByMessageID(reminderKey)

            If reminder Is Nothing Then

                ' No stored reminder and no time means there is nothing to create or delete.
                If String.IsNullOrEmpty(reminderTime) Then
                    Return
                End If

                reminder = New BELREDOR.OMDB.DTO.Reminder()

            Else

                If String.IsNullOrEmpty(reminderTime) Then
                    If reminder IsNot Nothing Then

                        If Not reminder.IsDeleted Then

                            ' Reminders that carry a module type are deleted by module "TR" plus
                            ' task ID, and others by their key.
                            If Not String.IsNullOrEmpty(reminder.ModuleType) Then
                                OMDB.DeleteReminderByModuleID(UserServices.GetCurrentUserID(), "TR", serverTaskID)
                            Else
                                OMDB.DeleteReminder(UserServices.GetCurrentUserID(), reminderKey, serverTaskID)
                            End If

                            ISYNC_SERVER.ThreadSynchronizeNotesWithServer(
                                   PHost,
                                   PLUGIN_ID,
                                   OM_DB_PATH,
                                   -1)

                        End If

                    End If

                    Return
                End If

                ' A live reminder with an identical time is left alone, with no write and no sync.
                ' A deleted one with the same time falls through and is written again.
                If Not reminder.IsDeleted AndAlso reminder.ReminderTime = reminderTimeDate Then
                    'EOF if its edit, update the date
                    Return
                End If

            End If

            'EOF update data

            reminder.Title = reminderTitle
            ' Every field is overwritten on new and existing reminders alike, so a task reminder
            ' is always type 0 with no repetition.
            reminder.Type = 0
            reminder.ReminderTime = reminderTimeDate
            reminder.Repeat = 0
            reminder.Repeat_option = 0
            reminder.Key = reminderKey
            reminder.ModuleType = "TR"
            reminder.ModuleID = serverTaskID

            ' The same call stores both newly created and existing reminders.
            OMDB.AddReminder(BELREDOR.User.UserServices.GetCurrentUserID(), reminder)

            ISYNC_SERVER.ThreadSynchronizeNotesWithServer(
                    PHost,
                    PLUGIN_ID,
                    OM_DB_PATH,
                    -1)

        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub


    ''' <summary>
    ''' Keeps the reminder for an other-calendar entry in sync. A time whose year is not above 1900
    ''' means "no reminder" and deletes any live one.
    ''' </summary>
    Public Shared Sub SaveOtherCalendarReminder(reminderKey As String, reminderTitle As String, reminderTime As DateTime)

        Try

            Dim reminder As BELREDOR.OMDB.DTO.Reminder

            Dim isValidReminder As Boolean = reminderTime.Year > 1900

            reminder = OMDB.GetReminderByArg1(reminderKey)

            If reminder Is Nothing Then

                If isValidReminder = False Then
                    Return
                End If

                reminder = New BELREDOR.OMDB.DTO.Reminder()
                ' A new reminder gets a generated key. The caller's reminderKey is stored in
                ' Repeat below, while lookup and deletion go through the Arg1 methods.
                reminder.Key = BELREDOR.Common.Func.GetUniqueAlphaNumericID()

            Else

                If isValidReminder = False Then
                    If reminder IsNot Nothing Then

                        If Not reminder.IsDeleted Then

                            OMDB.DeleteReminderByArg1(UserServices.GetCurrentUserID(), reminderKey)
                            ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PHost, PLUGIN_ID, OM_DB_PATH, -1)
                        End If

                    End If
                    Return
                End If

                ' An unchanged live reminder is skipped; a deleted one with the same time is
                ' written again.
                If Not reminder.IsDeleted AndAlso reminder.ReminderTime = reminderTime Then
                    'EOF if its edit, update the date
                    Return
                End If

            End If

            'EOF update data

            reminder.Title = reminderTitle
            reminder.Type = 0
            reminder.ReminderTime = reminderTime
            reminder.Repeat = reminderKey
            reminder.Repeat_option = 0
            ' "OC" reminders carry no module ID, unlike task reminders.
            reminder.ModuleType = "OC"
            reminder.ModuleID = 0

            OMDB.AddReminder(BELREDOR.User.UserServices.GetCurrentUserID(), reminder)

            ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PHost, PLUGIN_ID, OM_DB_PATH, -1)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Copies OT connection settings from OTDB into shared fields and picks the shared I_SYNC_TASK.
    ''' It returns early, leaving both unchanged, when OTDB or the settings are missing.
    ''' </summary>
    Public Shared Sub SetOTValues()
        Try
            If OTDB Is Nothing Then Return
            Dim otSettings As New OTSettings
            Dim settingValueList As List(Of OTSettingArgs) = otSettings.GetSettingValues(OTDB, New String() {"ot_url", "ot_token", "ot_user_id", "ot_user_name"})
            If settingValueList Is Nothing OrElse settingValueList.Count = 0 Then Return

            ' FirstOrDefault leaves a field as Nothing when that setting is absent.
            OT_URL = settingValueList.Where(Function(s) s.Type = "ot_url").Select(Function(s) s.Value).FirstOrDefault
            OT_TOKEN = settingValueList.Where(Function(s) s.Type = "ot_token").Select(Function(s) s.Value).FirstOrDefault
            OT_USER_ID = settingValueList.Where(Function(s) s.Type = "ot_user_id").Select(Function(s) s.Value).FirstOrDefault
            OT_NAME = settingValueList.Where(Function(s) s.Type = "ot_user_name").Select(Function(s) s.Value).FirstOrDefault

            ' A positive OT user ID selects OT task sync, and anything else selects the built-in
            ' socket sync. A new instance is built only when the current one is missing or of the
            ' other type, so an existing OTTaskSync is kept even after the URL or token change.
            If OT_USER_ID > 0 Then
                If I_SYNC_TASK Is Nothing OrElse Not I_SYNC_TASK.GetType.Equals(GetType(OTTaskSync)) Then
                    I_SYNC_TASK = TaskActions.GetOTSyncTask(PHost, PLUGIN_ID, OT_URL, OT_TOKEN, OT_USER_ID)
                End If
            Else
                If I_SYNC_TASK Is Nothing OrElse Not I_SYNC_TASK.GetType.Equals(GetType(BuiltInTaskSocketSync)) Then
                    I_SYNC_TASK = TaskActions.GetBuiltInSyncTask(PHost, PLUGIN_ID)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Reminder Actions"

    ''' <summary>
    ''' Runs before tasks are deleted. For leave tasks it notifies each leave's creator when the
    ''' current user is the assignee, then deletes the event files for the tasks of any source.
    ''' </summary>
    Public Shared Sub BeforeDeletedEvents(taskIDs As Long(), source As String, remoteServerID As Long)

        Try

            'if source is leave send a leave delete packet to assignee
            If source = "le" Then

                Dim otProjectTaskList As List(Of OTProjectTaskArgs) = New OTProjectTask().GetProjectTaskList(OTDB, taskIDs, source, 0)

                If otProjectTaskList.Count > 0 Then

                    Dim messageQueue As Queue(Of Message) = New Queue(Of Message)
                    Dim receiverKey As String
                    Dim fullJID As Jid = UserServices.GetCurrentUser().JKey
                    Dim uniqueID As String = fullJID.Server
                    ' The current user's numeric ID is taken from the user part of their JID and
                    ' compared with each assignee.
                    Dim userID As Long = CLng(fullJID.User)
                    For Each otProjectTaskArgs As OTProjectTaskArgs In otProjectTaskList
                        If otProjectTaskArgs.AssigneeID = userID Then
                            receiverKey = TaskActions.MakeUserKey(otProjectTaskArgs.CreatedBy)
                            Dim user As UserInfo = UserServices.GetUser(otProjectTaskArgs.CreatedBy)
                            If user IsNot Nothing Then
                                ' One "Leave Deleted" message per matching leave goes to its
                                ' creator, and only if the creator is a known user.
                                Dim m As Message = FormLeaveMessage(otProjectTaskArgs.ServerTaskID, receiverKey, fullJID, ChangeLanguageForText("Leave Deleted"), True, False, True)
                                If m IsNot Nothing Then
                                    messageQueue.Enqueue(m)
                                End If
                            End If
                        End If
                    Next
                    If messageQueue.Count > 0 Then
                        ' All messages are handed to the host in one batch.
                        PHost.SendMessage(messageQueue)
                    End If
                End If
            End If

            'delete events all files
            EventFileWorker.DeleteEventAllFiles(taskIDs, source)

        Catch ex As Exception
            ' An exception anywhere above, including in the leave notification, also skips the
            ' event-file deletion, because both share this Try.
            LogData(ex)
        End Try

    End Sub

#End Region

End Class
