' Report helpers on the partial BuiltInTask class that turn task and leave records into display
' strings for exported reports. Follower entries are resolved against user and chat-room lookups
' into one comma-separated list. For leave rows, ConvertEventDetalis calls
' GetLeaveOnHtmlForReport, which returns the date label and writes the day or hour total through a
' ByRef argument. ConvertEventDetalis then moves that total into the permission slot for hour-type
' leave and resolves the leave type and approver names. Apart from GetExportFollowers, each method
' catches its own exceptions, logs them through AppendFile, and then returns Nothing or leaves its
' ByRef outputs as they stood.
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports BELREDOR
Imports OM.FileReader
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMLS
Imports BELREDOR.CALTANIA
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.CALTANIA.OMLSWebDBClient
Imports OM.OMLSWebClient
Imports System.Net.Http
Imports System.Net.Http.Formatting

Partial Class BuiltInTask
    Implements ITask

#Region "Report Helpers"

    'Report Tasks
    Private Function GetExportFollowers(taskID As Long, oTaskUserArgs As List(Of OutputCalendar.OTProjectTaskUserArgs)) As String

        Dim listFollower As String

        ' When the argument list is Nothing or empty, nothing is assigned and the function returns
        ' Nothing rather than an empty string.
        If Not oTaskUserArgs Is Nothing AndAlso oTaskUserArgs.Count > 0 Then

            ' Distinct only trims the ID sets sent to the lookups; the join below still walks
            ' every original entry, duplicates included.
            Dim userIDs As Long() = oTaskUserArgs.Where(Function(tu) tu.Type = "").[Select](Function(tu) tu.UserID).Distinct().ToArray()

            Dim roomIDs As String() = oTaskUserArgs.Where(Function(tu) tu.Type = "C").[Select](Function(tu) tu.Key).Distinct().ToArray()

            Dim userListByTask As DTO.User() = gLS.GetUserNameList(userIDs)

            ' In the join that follows, each entry is left-joined to its user by UserID and to its
            ' room by Key against RoomKey. An entry is kept when no room matches, or when the
            ' matched room has a Members list that lacks the entry's UserID. Kept entries are
            ' ordered by Type and named through GetFollowerName.
            Dim roomListByTask As DTO.ChatRoom() = gLS.GetChatRoomList(gCOMPANYID, roomIDs)

            'add user not in room
            listFollower = String.Join(",", oTaskUserArgs.GroupJoin(userListByTask, Function(tu) tu.UserID, Function(u) u.UserID, Function(tu, u) New With {Key .tu = tu, Key .userGroup = u}).SelectMany(Function(a) a.userGroup.DefaultIfEmpty(), Function(a, u2) New With {Key .a = a, Key .u2 = u2}).GroupJoin(roomListByTask, Function(a) a.a.tu.Key, Function(c) c.RoomKey, Function(a, c) New With {Key .a = a, Key .roomGroup = c}).SelectMany(Function(a) a.roomGroup.DefaultIfEmpty(), Function(a, c2) New With {Key .a = a, Key .c2 = c2}).Where(Function(a) a.c2 Is Nothing OrElse Not a.c2.Members Is Nothing AndAlso Not a.c2.Members.Contains(a.a.a.a.tu.UserID)).OrderBy(Function(a) a.a.a.a.tu.Type).[Select](Function(a) GetFollowerName(a.a.a.a.tu, a.a.a.u2, a.c2)).ToArray())
        End If

        Return listFollower

    End Function

    Private Function ConvertPriority(priority As Short) As String

        Try

            ' 0 maps to "High" and 2 to "Low"; any other value, including 1 or out-of-range
            ' numbers, gives "Normal".
            Select Case priority
                Case 0
                    Return "High"
                Case 2
                    Return "Low"
                Case Else
                    Return "Normal"
            End Select

        Catch ex As Exception
            AppendFile(ex)
        End Try

    End Function

    Private Function GetSummaryHtmlRow(displayName As String, leaveTypeName As String, sumDays As Decimal, sumPermission As TimeSpan) As LeaveSummaryReport
        Try

            Dim totalToDisplay As String = String.Empty
            ' The day total is formatted to one decimal and then ".0" is stripped, so 3 gives "3"
            ' while 2.5 stays "2.5".
            Dim lDays As String = sumDays.ToString("0.0").Replace(".0", "")

            ' TotalHours rather than Hours keeps whole days in the hour count, so 1 day 2 h 5 min
            ' gives "26:05". A zero span leaves TimeOff empty.
            If sumPermission.TotalHours > 0 OrElse sumPermission.Minutes > 0 Then
                totalToDisplay = String.Format("{0}:{1}", Math.Floor(sumPermission.TotalHours), sumPermission.ToString("mm"))
            End If

            Return New LeaveSummaryReport With {.Name = displayName, .Type = leaveTypeName, .Days = lDays, .TimeOff = totalToDisplay}

        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

    Private Sub ConvertEventDetalis(allUsers As DTO.User(), ByVal calSettings As OutputCalendar.CalendarSettings, ByVal leaveTypes As List(Of OutputCalendar.LeaveTypeArgs), ByVal detailArg As OutputCalendar.OTProjectTaskArgs, ByRef leaveTypeName As String, ByRef eventOn As String, ByRef totalWorkingDays As String, ByRef totPermission As String, ByRef approverName As String, Optional ByVal reportStartDate As Date = #1/1/1900#, Optional ByVal reportEndDate As Date = #1/1/1900#, Optional ByVal clientTimeZone As String = "")

        Try

            ' The leave type is matched by Id against the event's Flag; the first match wins.
            Dim leaveType As OutputCalendar.LeaveTypeArgs = leaveTypes.Where(Function(l) l.Id = detailArg.Flag).FirstOrDefault()
            ' The callee writes the total into totalWorkingDays by reference, so this call must
            ' run before the Duration check below reads that value.
            eventOn = GetLeaveOnHtmlForReport(detailArg, calSettings, totalWorkingDays, reportStartDate, reportEndDate, clientTimeZone)

            ' For hour-type leave the total is an hours string such as "2:30", so it moves to
            ' totPermission and the days field is cleared.
            If detailArg.Duration = 1 Then
                totPermission = totalWorkingDays
                totalWorkingDays = String.Empty
            End If

            ' leaveTypeName and approverName are only assigned on a match; otherwise the caller's
            ' values stand.
            If Not leaveType Is Nothing Then
                leaveTypeName = leaveType.Name
            End If

            ' The approver is looked up by the event's BeneficiaryID in allUsers.
            Dim approver As DTO.User = allUsers.Where(Function(u) u.UserID = detailArg.BeneficiaryID).FirstOrDefault()

            If Not approver Is Nothing Then
                approverName = approver.DisplayName
            End If

        Catch ex As Exception
            AppendFile(ex)
        End Try

    End Sub

    Private Function GetLeaveOnHtmlForReport(eventArg As OutputCalendar.OTProjectTaskArgs, calSettings As OutputCalendar.CalendarSettings, ByRef totalWorkingDays As String, Optional ByVal reportStartDate As Date = #1/1/1900#, Optional ByVal reportEndDate As Date = #1/1/1900#, Optional ByVal clientTimeZone As String = "") As String
        Try
            Dim leaveOn As String : leaveOn = String.Empty
            Dim dur As Long : dur = eventArg.Duration
            Dim sdate As DateTime = eventArg.StartDate
            Dim fdate As DateTime = eventArg.FinishDate
            Dim firstHalf As String = "1st Half"
            Dim secondHalf As String = "2nd Half"

            ' Both dates are shifted to the client time zone before any formatting or counting.
            If Not String.IsNullOrEmpty(clientTimeZone) Then
                OutputCalendar.DbCommon.ConvertToZoneDate(clientTimeZone, sdate, fdate, True, False)
            End If

            ' Year 1900 marks an unset date, so the other date is copied and a one-sided event
            ' collapses to a single point.
            If sdate.Year = 1900 Then
                sdate = fdate
            End If

            If fdate.Year = 1900 Then
                fdate = sdate
            End If

            ' The total uses the span's Hours component (0 to 23) plus minutes. For example, 09:00
            ' to 11:30 gives "2:30" and 09:00 to 11:00 gives "2".
            If dur = 1 Then 'hour type
                leaveOn = String.Format("{0}, {1} - {2}", sdate.ToShortDateString, sdate.ToShortTimeString, fdate.ToShortTimeString)
                Dim tSpan As TimeSpan = (fdate - sdate)
                Dim totalHours As Integer = tSpan.Hours
                Dim totalMinutes As Integer = tSpan.Minutes
                totalWorkingDays = String.Format("{0}", totalHours)

                If totalMinutes > 0 Then
                    totalWorkingDays = String.Format("{1}:{0}", tSpan.ToString("mm"), totalWorkingDays)
                End If

            ElseIf dur = 2 Then
                Dim sHalf As String = String.Empty

                ' For single-day leave, a midnight start counts as a full day (1). A start at hour
                ' 9 labels the first half and any other non-zero hour the second half, each
                ' counting 0.5, so 15:00 gives "date (2nd Half)" and "0.5".
                If sdate.Date = fdate.Date Then
                    Dim dayCopiedMulti As Decimal = 1.0

                    'HDV Leave
                    If sdate.Hour > 0 Then
                        If sdate.Hour = 9 Then
                            sHalf = firstHalf
                        Else
                            sHalf = secondHalf
                        End If

                        dayCopiedMulti = 0.5
                    End If

                    If Not String.IsNullOrEmpty(sHalf) Then
                        sHalf = String.Format(" ({0})", sHalf)
                    End If

                    leaveOn = String.Format("{0}{1}", sdate.ToShortDateString, sHalf)
                    totalWorkingDays = dayCopiedMulti
                Else
                    Dim isSecondHalfstartDate As Boolean
                    Dim isFirstHalfFinishDate As Boolean
                    Dim isStartDateHoliday As Boolean
                    Dim isFinishDateHoliday As Boolean

                    ' Only a start at hour 15 marks a second-half start, and only a finish at hour
                    ' 9 marks a first-half finish.
                    If sdate.Hour > 0 AndAlso sdate.Hour = 15 Then
                        sHalf = String.Format(" ({0})", secondHalf)
                        isSecondHalfstartDate = True
                    End If

                    ' The label's dates are taken before clipping to the report range, so the
                    ' label shows the full leave span while the count below covers only the
                    ' clipped part.
                    Dim toDate As String = fdate.ToShortDateString
                    leaveOn = String.Format("{0}{1}", sdate.ToShortDateString, sHalf)
                    sHalf = String.Empty

                    If fdate.Hour > 0 AndAlso fdate.Hour = 9 Then
                        sHalf = String.Format("({0})", firstHalf)
                        isFirstHalfFinishDate = True
                    End If

                    ' A report bound whose year is 1900 means no bound on that side.
                    If reportStartDate.Year > 1900 Then
                        If sdate < reportStartDate Then
                            sdate = reportStartDate
                        End If
                    End If

                    If reportEndDate.Year > 1900 Then
                        If fdate > reportEndDate Then
                            fdate = reportEndDate
                        End If
                    End If

                    ' Half a day comes off for a half-day start or end only when that day is no
                    ' holiday, i.e. the matching isStartDateHoliday or isFinishDateHoliday flag is
                    ' False after this call.
                    Dim dayCopiedMulti As Decimal = CDec(LeaveActions.Weekdays(calSettings, sdate, fdate, isStartDateHoliday, isFinishDateHoliday, reportStartDate, reportEndDate))
                    Dim daysDiff As Int16 = CShort(DateDiff(DateInterval.Day, sdate, fdate) + 1)
                    Dim totalDays As Int16 = daysDiff - dayCopiedMulti

                    ' For example, if Weekdays counts 3 days for leave from 15:00 on its first day
                    ' to 09:00 on its last, and neither end is a holiday, 3 - 0.5 - 0.5 gives 2.
                    If Not isStartDateHoliday Then
                        If isSecondHalfstartDate Then
                            dayCopiedMulti -= 0.5
                        End If

                    End If

                    If Not isFinishDateHoliday Then
                        If isFirstHalfFinishDate Then
                            dayCopiedMulti -= 0.5
                        End If
                    End If

                    ' The result looks like "start (2nd Half) to end(1st Half)"; the finish suffix
                    ' is appended with no leading space.
                    leaveOn = String.Format("{0} to {1}{2}", leaveOn, toDate, sHalf)
                    totalWorkingDays = dayCopiedMulti
                End If

            End If

            ' For durations other than 1 or 2, the label is empty and totalWorkingDays keeps its
            ' incoming value. On an exception the function logs it and returns Nothing.
            Return leaveOn
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

#End Region


End Class
