Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Http
Imports DDay.iCal
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.ValvaTec

''' <summary>
''' To provide iCal file access
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True)>
Public Class ICalController
    Inherits ApiController

    ''' <summary>
    ''' Get iCal file
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    <HttpGet>
    Public Function GetFile(ByVal id As String, ByVal key As String) As HttpResponseMessage
        ' resp is used only when no file is returned; each failure branch below sets logMsg, which
        ' becomes its message.
        Dim resp As New WebApiResponse
        Dim logMsg As String = String.Empty

        ' Any exception, including one thrown while reading or parsing settings, is caught and its
        ' message goes out through the same response path as the validation failures.
        Try
            Dim omUserCalendar As New OutputCalendar.OMUserCalendar
            Dim userCalendar As OutputCalendar.OMUserCalendarArgs
            Dim userSettings As OutputCalendar.UserCalendarSettings = Nothing

            Dim userId As Long
            ' A non-numeric id leaves userId at 0, and that value is then looked up like any other
            ' ID.
            Long.TryParse(id, userId)

            ' The user's calendar record keeps its settings as serialized text in Value, and
            ' ToClassObject turns that text into UserCalendarSettings.
            userCalendar = omUserCalendar.GetUserCalendarByUserID(userId)

            If userCalendar IsNot Nothing AndAlso Not String.IsNullOrEmpty(userCalendar.Value) Then
                userSettings = modCommon.ToClassObject(Of OutputCalendar.UserCalendarSettings)(userCalendar.Value)

                If userSettings IsNot Nothing Then
                    Dim fileUrl As String = userSettings.ICal.URL

                    ' The key must equal the name of the folder that holds the file in the stored
                    ' URL; a URL ending in ".../abc123/cal.ics" accepts only the key "abc123".
                    If Not String.IsNullOrEmpty(fileUrl) Then
                        ' check if the key in url is exists
                        If IO.Path.GetFileName(IO.Path.GetDirectoryName(fileUrl)) = key Then
                            ' Generate the calendar file
                            Dim filepath As String = CreateICSFile(userId, key, userSettings.ICal.Events)

                            ' CreateICSFile returns Nothing when it fails, and
                            ' File.Exists(Nothing) is False, so a failed build is reported here as
                            ' a missing file.
                            If File.Exists(filepath) Then
                                ' set the file content
                                Dim fileData = File.ReadAllBytes(filepath)
                                ' Reading the whole file into a MemoryStream keeps the response
                                ' from holding the temporary file open; the next request with the
                                ' same key deletes and rewrites that file.
                                Dim ms As New MemoryStream(fileData)

                                Dim response As HttpResponseMessage = Request.CreateResponse(HttpStatusCode.OK)

                                response.Content = New StreamContent(ms)
                                ' The attachment disposition, named "<key>.ics" after the
                                ' generated file, makes clients download it, and the content type
                                ' is plain binary.
                                response.Content.Headers.ContentDisposition = New ContentDispositionHeaderValue("attachment")
                                response.Content.Headers.ContentDisposition.FileName = Path.GetFileName(filepath)
                                response.Content.Headers.ContentType = New MediaTypeHeaderValue("application/octet-stream")

                                Return response
                            Else
                                logMsg = "File does not exists."
                            End If
                        Else
                            logMsg = "Invalid key."
                        End If
                    Else
                        logMsg = "Invalid empty."
                    End If
                Else
                    logMsg = "Invalid calendar."
                End If
            Else
                logMsg = "Calendar not exists."
            End If
        Catch ex As Exception
            logMsg = ex.Message
        End Try

        ' This point is reached only when no file was returned, and every such path has set
        ' logMsg.
        If Not String.IsNullOrEmpty(logMsg) Then
            resp.message = logMsg
        End If

        Return WebAPIHelper.ResponseResult(resp)
    End Function

    ''' <summary>
    ''' Create iCal file
    ''' </summary>
    ''' <param name="userID"></param>
    ''' <param name="key"></param>
    ''' <param name="events"></param>
    ''' <returns></returns>
    Private Function CreateICSFile(ByVal userID As Long, ByVal key As String, ByVal events As String()) As String
        Try
            ' The window runs from the first day of the month two months back to the last minute
            ' of the current month; on 15 May, sDate is 1 March 00:00 and eDate is 31 May 23:59.
            Dim startDate As Date = Now.Date.AddMonths(-2)
            Dim sDate As New Date(startDate.Year, startDate.Month, 1)

            Dim eDate As Date = New Date(Now.Year, Now.Month, 1).AddMonths(1).AddMinutes(-1)
            ' taskList collects the source codes passed to GetExportTasks: "TA" adds an empty
            ' string, "ME" adds "mt" and "LE" adds "le", while "RE" turns on reminders instead;
            ' unknown codes are ignored.
            Dim taskList As New List(Of String)
            Dim doLeave As Boolean

            Dim otSettings As New OutputCalendar.OTSettings
            Dim settings As OutputCalendar.CalendarSettings = Nothing
            ' When the global calendar settings exist, they are passed to the repeat helpers for
            ' working-day checks; when they are absent, those checks are skipped and no day is
            ' excluded.
            Dim strCalendarSettings As String = otSettings.GetSettingValue("CalendarSettings")

            If Not String.IsNullOrEmpty(strCalendarSettings) Then
                settings = modCommon.ToClassObject(Of OutputCalendar.CalendarSettings)(strCalendarSettings)
            End If

            ' A Nothing events array throws here, so the Catch logs the error and the function
            ' returns Nothing.
            For Each oEvent As String In events
                Select Case oEvent
                    Case "TA"
                        taskList.Add("")
                    Case "ME"
                        taskList.Add("mt")
                    Case "RE"
                        doLeave = True
                    Case "LE"
                        taskList.Add("le")
                End Select
            Next

            ' Create a calendar object
            Dim calendar = New iCalendar()
            ' The local time zone definition is added so that the local times written to the
            ' events below carry a matching zone.
            calendar.AddLocalTimeZone()

            ' Create Tasks Events
            If taskList.Count > 0 Then
                ' Tasks are filtered by the user's chat rooms and group name as well as by the
                ' window and the source codes; Nothing results are replaced with empty values
                ' before the call.
                Dim chatRoomKeys = gLS.GetChatRoomsByUserID(userID).Select(Function(room) room.RoomKey).ToArray
                Dim userGroupName = gLS.GetGroupNameByUserID(userID)
                Dim eTasks As List(Of OutputCalendar.OTProjectTaskArgs)

                If chatRoomKeys Is Nothing Then chatRoomKeys = New String() {}
                If userGroupName Is Nothing Then userGroupName = String.Empty

                eTasks = gICalendar.GetExportTasks(userID, sDate, eDate, taskList.ToArray, chatRoomKeys, userGroupName)

                ' Creator names are fetched once for all distinct creators, so leave summaries can
                ' show a display name without one lookup per task.
                Dim userList = gLS.GetUserNameList(eTasks.Select(Function(t) t.CreatedBy).Distinct.ToArray)

                For Each task In eTasks
                    Dim summaryText = String.Empty

                    Dim newTaskStart = task.StartDate.ToLocalTime
                    Dim newTaskFinish = task.FinishDate.ToLocalTime
                    Dim taskUser As User

                    Select Case task.Source
                        Case "le"
                            Dim leaveType As String
                            Dim accountName = String.Empty

                            taskUser = userList.FirstOrDefault(Function(u) u.UserID = task.CreatedBy)
                            If taskUser IsNot Nothing Then
                                accountName = taskUser.DisplayName
                            End If

                            ' A duration of 1 is labelled "Permission" and any other duration
                            ' "Leave"; an unknown creator leaves the name part empty.
                            If task.Duration = 1 Then
                                leaveType = "Permission"
                            Else
                                leaveType = "Leave"
                            End If

                            summaryText = String.Format("{0} - {1}", accountName, leaveType)

                            ' For leave, an hour of 9 marks a half-day edge. Start 3 Jun 13:00 and
                            ' finish 5 Jun 09:00 give "Start 2nd Half, Name - Leave, End 1st
                            ' Half". Both times are then reset to midnight, and the end rule below
                            ' moves the finish to 6 Jun 00:00.
                            If task.Duration <> 1 AndAlso (newTaskStart.Hour > 0 OrElse newTaskFinish.Hour > 0) Then
                                If newTaskStart.Hour > 0 Then
                                    If newTaskStart.Hour = 9 Then
                                        summaryText = String.Format("1st Half, {0}", summaryText)
                                    Else
                                        summaryText = String.Format("{1}2nd Half, {0}", summaryText, IIf(newTaskStart.Date <> newTaskFinish.Date, "Start ", ""))
                                    End If

                                    newTaskStart = newTaskStart.Date
                                End If

                                If newTaskStart.Date <> newTaskFinish.Date AndAlso newTaskFinish.Hour = 9 Then
                                    summaryText = String.Format("{0}, End 1st Half", summaryText)

                                    newTaskFinish = newTaskFinish.Date
                                End If
                            End If
                        Case Else
                            summaryText = task.TaskName
                    End Select

                    ' Repeating tasks are expanded by RepeatEvents into one event per occurrence
                    ' using the task name, so the leave summary and adjusted times are not used
                    ' for them.
                    If Not String.IsNullOrEmpty(task.Repeat) Then
                        ' Handle repeat events
                        RepeatEvents(sDate, eDate, task, calendar, settings)
                    Else
                        Dim todo As [Event] = calendar.Create(Of [Event])()

                        todo.Summary = summaryText
                        ' The task's group chat key is the event UID; repeated occurrences add
                        ' "_1", "_2" and so on to it.
                        todo.UID = task.GroupChatKey
                        todo.Description = task.Description
                        todo.Created = New iCalDateTime(task.CreatedDate.ToLocalTime)
                        todo.Start = New iCalDateTime(newTaskStart)
                        ' An end at midnight on a later day is pushed to the next midnight, so the
                        ' last day is covered in full; for example, 3 Jun 10:00 to 5 Jun 00:00
                        ' ends at 6 Jun 00:00.
                        If newTaskFinish.Date <> newTaskStart.Date AndAlso newTaskFinish.Hour = 0 AndAlso newTaskFinish.Minute = 0 Then
                            newTaskFinish = newTaskFinish.Date.AddDays(1)
                        End If
                        todo.End = New iCalDateTime(newTaskFinish)
                    End If
                Next
            End If

            If doLeave Then
                ' Reminders are type "R" notes in the window; an Arg1 of "1" marks one that
                ' repeats.
                Dim reminders = gLS.GetNotesListByType(userID, "R", sDate, eDate)

                For Each reminder In reminders
                    If reminder.Arg1 = "1" Then
                        RepeatReminder(sDate, eDate, reminder, calendar, settings)
                    Else
                        ' Handle regular events
                        Dim todo As [Event] = calendar.Create(Of [Event])()

                        todo.Summary = reminder.Title
                        todo.UID = reminder.MessageID
                        todo.Description = reminder.Description
                        ' A non-repeating reminder becomes a zero-length event at its created
                        ' time, so CreatedDate must have a value.
                        todo.Start = New iCalDateTime(reminder.CreatedDate.Value.ToLocalTime)
                        todo.End = todo.Start
                    End If
                Next
            End If

            ' The file is named after the key in the temporary folder, so each key maps to one
            ' file that is rebuilt on every request.
            Dim icsFilename = IO.Path.Combine(gTEMPPATH, String.Format("{0}.ics", key))

            ' Deleting first means that, if SaveToFile fails, no stale file remains and GetFile
            ' reports the file as missing.
            If IO.File.Exists(icsFilename) Then
                IO.File.Delete(icsFilename)
            End If

            ' Save the calendar
            SaveToFile(icsFilename, calendar)

            Return icsFilename
        Catch ex As Exception
            ' Any error is logged and the function falls through to return Nothing.
            Func.AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Set iCal Repeat events
    ''' </summary>
    ''' <param name="sDate">Start date</param>
    ''' <param name="eDate">End date</param>
    ''' <param name="oTask"></param>
    ''' <param name="ical"></param>
    ''' <param name="calSettings"></param>
    Private Sub RepeatEvents(ByVal sDate As Date, ByVal eDate As Date, ByVal oTask As OutputCalendar.OTProjectTaskArgs, ByVal ical As iCalendar, ByVal calSettings As OutputCalendar.CalendarSettings)
        Dim taskDateTime As Date
        Dim isStartDateHoliday As Boolean
        Dim isEndDateHoliday As Boolean

        Try
            ' id numbers the occurrences added, starting at 1, to make each UID unique.
            Dim id As Short = 1

            sDate = sDate.Date
            eDate = eDate.Date

            Dim iRepeat As Short
            ' iRepeat sets how the cursor steps: 0 and 4 by one day, 1 by seven days, 2 by a month
            ' and 3 by a year; text that won't parse gives 0.
            Short.TryParse(oTask.Repeat, iRepeat)

            ' A year of 1900 marks an unset date, so a missing start or finish takes the value of
            ' the other.
            If oTask.StartDate.Year = 1900 Then
                oTask.StartDate = oTask.FinishDate
            End If

            If oTask.FinishDate.Year = 1900 Then
                oTask.FinishDate = oTask.StartDate
            End If

            ' Expansion starts at the later of the window start and the task's start date.
            If sDate < oTask.StartDate.Date Then
                sDate = oTask.StartDate.Date
            End If

            While eDate >= sDate
                Dim IsCorrectDate As Boolean = True

                Dim convertedFirstTaskStartDate As Date = New Date(1900, 1, 1)  'If it's like repeatForMonth, send first start date..
                Dim convertedFirstTaskFinishDate As Date = New Date(1900, 1, 1)  'If it's like repeatForMonth, send first start date..
                ' After this call, the two converted dates are read as this occurrence's start and
                ' finish for the cursor date sDate.
                TaskActions.GetConvertedDates(iRepeat, sDate, oTask.StartDate.ToLocalTime, oTask.FinishDate.ToLocalTime, convertedFirstTaskStartDate, convertedFirstTaskFinishDate, True)

                ' An occurrence that falls before the cursor is skipped, but the cursor still
                ' advances.
                If convertedFirstTaskStartDate < sDate Then
                    IsCorrectDate = False
                End If

                Select Case iRepeat
                    Case 0
                        sDate = sDate.AddDays(1)
                    Case 4
                        sDate = sDate.AddDays(1)

                        ' For code 4, an occurrence that Weekdays counts as zero working days is
                        ' skipped.
                        If calSettings IsNot Nothing AndAlso LeaveActions.Weekdays(calSettings, convertedFirstTaskStartDate, convertedFirstTaskStartDate, isStartDateHoliday, isEndDateHoliday) = 0 Then
                            IsCorrectDate = False
                        End If
                    Case 1
                        sDate = sDate.AddDays(7)
                    Case 2
                        sDate = sDate.AddMonths(1)
                    Case 3
                        sDate = sDate.AddYears(1)
                    Case Else
                        sDate = sDate.AddDays(1)
                End Select

                If IsCorrectDate Then
                    taskDateTime = New Date(sDate.Year, sDate.Month, sDate.Day, taskDateTime.Hour, taskDateTime.Minute, 0)

                    Dim todo As [Event] = ical.Create(Of [Event])()

                    todo.Summary = oTask.TaskName
                    todo.UID = $"{oTask.GroupChatKey}_{id}"
                    todo.Description = oTask.Description
                    todo.Created = New iCalDateTime(oTask.CreatedDate.ToLocalTime)
                    ' Start and end come from the converted dates, not from the cursor; the
                    ' midnight end rule matches the one used in CreateICSFile.
                    todo.Start = New iCalDateTime(convertedFirstTaskStartDate)
                    If convertedFirstTaskFinishDate.Date <> convertedFirstTaskStartDate.Date AndAlso convertedFirstTaskFinishDate.Hour = 0 AndAlso convertedFirstTaskFinishDate.Minute = 0 Then
                        convertedFirstTaskFinishDate = convertedFirstTaskFinishDate.Date.AddDays(1)
                    End If
                    todo.End = New iCalDateTime(convertedFirstTaskFinishDate)

                    id += 1
                End If
            End While
        Catch ex As Exception
            ' An error stops the expansion, but occurrences already added stay in the calendar.
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set iCal Repeat events
    ''' </summary>
    ''' <param name="sDate">Start date</param>
    ''' <param name="eDate">End date</param>
    ''' <param name="reminder"></param>
    ''' <param name="calSettings"></param>
    ''' <param name="ical"></param>
    Private Sub RepeatReminder(ByVal sDate As Date, ByVal eDate As Date, ByVal reminder As Notes, ByVal ical As iCalendar, ByVal calSettings As OutputCalendar.CalendarSettings)
        Dim isStartDateHoliday As Boolean
        Dim isEndDateHoliday As Boolean

        Try
            Dim id As Short = 1
            ' Every occurrence reuses the hour and minute of the reminder's local created time.
            Dim reminderDateTime = reminder.CreatedDate.Value.ToLocalTime

            sDate = sDate.Date
            eDate = eDate.Date

            ' Iteration starts at the later of the window start and the reminder's own date.
            If sDate < reminderDateTime.Date Then
                sDate = reminderDateTime.Date
            End If

            ' Here each cursor day is tested directly: a day that fails steps the cursor by one
            ' day, and a day that matches jumps it by the full period.
            While sDate <= eDate
                Dim isCorrectDate As Boolean = True

                Dim sourceDateTime = sDate
                ' reminderDate is compared with the cursor's day of month, and it is worked out
                ' for the cursor's year and month.
                Dim reminderDate = TaskActions.CheckAndConvertToLastMonthDay(reminderDateTime, sourceDateTime.Year, sourceDateTime.Month)

                ' Val of empty or non-numeric Arg2 gives 0, which steps by one day.
                Select Case Val(reminder.Arg2)
                    Case 0
                        sDate = sDate.AddDays(1)
                    Case 4
                        ' A day that Weekdays counts as zero working days fails; without
                        ' calSettings every day passes.
                        If calSettings IsNot Nothing AndAlso LeaveActions.Weekdays(calSettings, sDate, sDate, isStartDateHoliday, isEndDateHoliday) = 0 Then isCorrectDate = False
                        If isCorrectDate Then sDate = sDate.AddDays(1)
                    Case 1
                        Dim sdDay As String
                        Dim tmpDay As String
                        ' Both day names come from the same culture, so this matches on weekday.
                        ' For a reminder set on a Tuesday with the window starting on a Sunday,
                        ' Sunday and Monday fail and step one day each; Tuesday matches and jumps
                        ' seven days.
                        sdDay = System.Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName(sDate.DayOfWeek)
                        tmpDay = System.Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName(reminderDateTime.DayOfWeek)
                        If sdDay <> tmpDay Then isCorrectDate = False
                        If isCorrectDate Then sDate = sDate.AddDays(7)
                    Case 2
                        If sDate.Day <> reminderDate Then isCorrectDate = False
                        If isCorrectDate Then sDate = sDate.AddMonths(1)
                    Case 3
                        ' A yearly reminder needs both the day and the month of the original
                        ' reminder.
                        If sDate.Day <> reminderDate OrElse sDate.Month <> reminderDateTime.Month Then isCorrectDate = False
                        If isCorrectDate Then sDate = sDate.AddYears(1)
                    Case Else
                        sDate = sDate.AddDays(1)
                End Select

                If isCorrectDate Then
                    ' The occurrence uses the cursor day as it was before the step, with the
                    ' reminder's hour and minute and zero seconds.
                    reminderDateTime = New Date(sourceDateTime.Year, sourceDateTime.Month, sourceDateTime.Day, reminderDateTime.Hour, reminderDateTime.Minute, 0)

                    Dim todo As [Event] = ical.Create(Of [Event])()

                    todo.Summary = reminder.Title
                    todo.UID = $"{reminder.MessageID}_{id}"
                    todo.Description = reminder.Description
                    todo.Start = New iCalDateTime(reminderDateTime)
                    todo.End = todo.Start

                    id += 1
                Else
                    sDate = sDate.AddDays(1)
                End If
            End While
        Catch ex As Exception
            ' An error stops the expansion, but reminders already added stay in the calendar.
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Save to file
    ''' </summary>
    ''' <param name="icsFilename">Filaname</param>
    ''' <param name="ical">Calendar object</param>
    Private Sub SaveToFile(ByVal icsFilename As String, ByVal ical As iCalendar)
        Try
            Dim context = New DDay.iCal.Serialization.SerializationContext()

            Dim serializerFactory = New DDay.iCal.Serialization.iCalendar.SerializerFactory()
            ' The factory builds a serializer for the calendar's runtime type, which is used as a
            ' string serializer to turn the whole calendar into one ICS text.
            Dim serializer = TryCast(serializerFactory.Build(ical.[GetType](), context), DDay.iCal.Serialization.IStringSerializer)

            ' Pass ANY object to current IStringSerializer
            Dim output = serializer.SerializeToString(ical)

            ' WriteAllText creates the file or overwrites it; any failure is logged, and GetFile
            ' then reports the file as missing.
            System.IO.File.WriteAllText(icsFilename, output)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
End Class
