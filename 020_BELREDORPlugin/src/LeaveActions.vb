Imports BELREDOR.OMDB
Imports BELREDOR.User
Imports BELREDOR.Packet.protocol.client

Namespace BELREDOR.Plugin
    Public Class LeaveActions
        ''' <summary>
        ''' Builds the display title for a leave, with half-day icons unless isLightDisplay is set,
        ''' and returns the duration text through totalWorkingDays. On an exception the error is
        ''' logged and the function returns Nothing.
        ''' </summary>
        Public Shared Function GetLeaveOnHtml(ByVal appTempPath As String, ByVal eventArg As OTProjectTaskArgs, ByVal calSettings As CalendarSettings, ByRef totalWorkingDays As String, Optional ByVal isLightDisplay As Boolean = False) As String
            Try
                Dim taskTitle As String = String.Empty
                Dim img As String = String.Empty
                Dim fHI As String = HtmlHelper.EmbedImageToSourcePath(appTempPath, My.Resources.first_half, "first_half.png")
                Dim sHI As String = HtmlHelper.EmbedImageToSourcePath(appTempPath, My.Resources.second_half, "second_half.png")
                Dim duration As Long = eventArg.Duration
                Dim st As DateTime = eventArg.StartDate
                Dim ft As DateTime = eventArg.FinishDate
                Dim fhLbl As String = "1st Half"
                Dim shLbl As String = "2nd Half"
                ' A year of 1900 or earlier means the date is unset, so it takes the other end's
                ' value. The same rule applies to every 1900 check in this class.
                If st.Year <= 1900 Then
                    st = ft
                End If

                If ft.Year <= 1900 Then
                    ft = st
                End If

                ' Duration 1 is hourly leave within one day and 2 is leave counted in days. Any
                ' other value returns an empty title and leaves totalWorkingDays unchanged.
                Select Case duration
                    Case DTO.LeaveDuration.PERMISSION
                        If isLightDisplay Then
                            taskTitle = String.Format("{0} - {1}", Func.ConvertSystemTime(st), Func.ConvertSystemTime(ft))
                        Else
                            taskTitle = String.Format("{0} - {1}, {2}", Func.ConvertSystemTime(st), Func.ConvertSystemTime(ft), ConvertExpandDisplayLeaveDate(st, False))
                        End If

                        ' Hours and Minutes ignore any whole-day part of the span, so this only
                        ' suits leave within one day. For example, 09:00 to 10:30 gives "1 hr 30
                        ' mins".
                        Dim time As TimeSpan = ft.Subtract(st)
                        Dim numOfHrs As Integer = time.Hours
                        Dim numOfMins As Integer = time.Minutes
                        totalWorkingDays = String.Empty

                        If numOfHrs > 0 Then
                            totalWorkingDays = String.Format("{0} {1}", numOfHrs, IIf(numOfHrs > 1, "hrs", "hr"))
                        End If

                        If numOfMins > 0 Then
                            If numOfHrs > 0 Then
                                totalWorkingDays = String.Format("{0} ", totalWorkingDays)
                            End If

                            ' Placeholder {2} puts the existing hours text in front of the
                            ' minutes.
                            totalWorkingDays = String.Format("{2}{0} {1}", numOfMins, IIf(numOfMins > 1, "mins", "min"), totalWorkingDays)
                        End If
                    Case DTO.LeaveDuration.Leave
                        Dim leaveDuration As String = String.Empty

                        If st.Date = ft.Date Then
                            Dim totDays As Decimal = 1D

                            ' On a single-day leave, a start hour of 0 means a full day. A start
                            ' at 9 is the first half, and any other non-zero hour is the second
                            ' half.
                            If st.Hour > 0 Then
                                If st.Hour = 9 Then
                                    img = fHI
                                    leaveDuration = fhLbl
                                Else
                                    leaveDuration = shLbl
                                    img = sHI
                                End If

                                ' The img tag's title repeats the half-day label for hover text.
                                img = String.Format("<img class='hday-img' src='{0}' title='{1}'>", img, leaveDuration)
                                totDays = 0.5D
                            End If

                            totalWorkingDays = String.Empty

                            If Not String.IsNullOrEmpty(leaveDuration) Then
                                leaveDuration = String.Format("{0}, ", leaveDuration)
                            End If

                            ' In light display, a full-day single-date leave leaves both the title
                            ' and totalWorkingDays empty. A half day shows only its label.
                            If isLightDisplay Then
                                If Not String.IsNullOrEmpty(leaveDuration) Then
                                    taskTitle = leaveDuration.Replace(", ", "")
                                End If
                            Else
                                ' Format order is the icon, then the label, then the date.
                                taskTitle = String.Format("{1} {2}{0}", ConvertExpandDisplayLeaveDate(st, False), img, leaveDuration)
                                totalWorkingDays = String.Format("{0} day", totDays)
                            End If
                        Else
                            Dim st_1stHalf As Boolean
                            Dim st_2ndHalf As Boolean

                            ' On a multi-day leave, only a start at 15:00 marks a half day. Any
                            ' other start hour counts the first day in full.
                            If st.Hour > 0 Then
                                If st.Hour = 15 Then
                                    img = String.Format("<img class='hday-img' src='{0}' title='{1}'>", sHI, shLbl)
                                    leaveDuration = String.Format("{0}, ", shLbl)
                                    st_2ndHalf = True
                                End If
                            End If

                            If isLightDisplay Then
                                taskTitle = String.Format("{1}{0}", ConvertExpandDisplayLeaveDate(st, True), leaveDuration.Replace(", ", " "))
                            Else
                                taskTitle = String.Format("{1} {2}{0}", ConvertExpandDisplayLeaveDate(st, False), img, leaveDuration)
                            End If

                            img = String.Empty
                            leaveDuration = String.Empty
                            Dim ft_1stHalf As Boolean
                            Dim ft_2ndHalf As Boolean

                            ' Only an end at 09:00 marks the last day as a first-half day.
                            If ft.Hour > 0 Then
                                If ft.Hour = 9 Then
                                    img = String.Format("<img class='hday-img' src='{0}' title='{1}'>", fHI, fhLbl)
                                    leaveDuration = String.Format("{0}, ", fhLbl)
                                    ft_1stHalf = True
                                End If
                            End If

                            ' st_1stHalf and ft_2ndHalf are passed ByRef as Weekdays'
                            ' isStartDateHoliday and isEndDateHoliday, so they come back True when
                            ' an end of the leave is a non-working day or a holiday. The half-day
                            ' deductions below are skipped in that case, so a day that was never
                            ' counted does not lose another half.
                            Dim totalDays As Decimal = Weekdays(calSettings, st, ft, st_1stHalf, ft_2ndHalf)
                            Dim numOfDays As Int16 = DateDiff(DateInterval.Day, st, ft) + 1
                            Dim lastHoliday As Int16 = numOfDays - totalDays

                            ' A start at 15:00 means the first day is only an afternoon. For
                            ' example, Monday 15:00 to Wednesday 09:00 with weekends off gives 3
                            ' working days, minus 0.5 and 0.5, which is "2 days".
                            If Not st_1stHalf Then
                                If st_2ndHalf Then
                                    totalDays = totalDays - 0.5
                                End If
                            End If

                            If Not ft_2ndHalf Then
                                If ft_1stHalf Then
                                    totalDays = totalDays - 0.5
                                End If
                            End If

                            If isLightDisplay Then
                                taskTitle = String.Format("{0} - {2}{1}", taskTitle, ConvertExpandDisplayLeaveDate(ft, True), leaveDuration.Replace(", ", " "))
                            Else
                                taskTitle = String.Format("{0} - {2} {3}{1}", taskTitle, ConvertExpandDisplayLeaveDate(ft, False), img, leaveDuration)
                            End If

                            totalWorkingDays = String.Format("{0} days", totalDays)
                        End If
                    Case Else
                End Select

                Return taskTitle
            Catch ex As Exception
                DebugLog.Write(ex)
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Plain-text version of GetLeaveOnHtml for reports. The day count is clipped to the report
        ''' period when reportStartDate or reportEndDate is later than 1900.
        ''' </summary>
        Public Shared Function GetLeaveOnHtmlForReport(ByVal appTempPath As String, ByVal eventArg As OTProjectTaskArgs, ByVal calSettings As CalendarSettings, ByRef totalWorkingDays As String, Optional ByVal reportStartDate As DateTime = #1/1/1900#, Optional ByVal reportEndDate As DateTime = #1/1/1900#) As String
            Try
                Dim taskTitle As String = String.Empty
                Dim duration As Long = eventArg.Duration
                Dim st As DateTime = eventArg.StartDate
                Dim ft As DateTime = eventArg.FinishDate
                Dim fhLbl As String = "1st Half"
                Dim shLbl As String = "2nd Half"
                If st.Year <= 1900 Then
                    st = ft
                End If

                If ft.Year <= 1900 Then
                    ft = st
                End If

                Select Case duration
                    Case DTO.LeaveDuration.PERMISSION
                        taskTitle = String.Format("{0}, {1} - {2}", st.ToShortDateString(), st.ToShortTimeString(), ft.ToShortTimeString())
                        Dim time As TimeSpan = ft.Subtract(st)
                        Dim numOfHrs As Integer = time.Hours
                        Dim numOfMins As Integer = time.Minutes
                        totalWorkingDays = String.Format("{0}", numOfHrs)

                        If numOfMins > 0 Then
                            ' "mm" pads minutes to two digits, so 2 hours 5 minutes is shown as
                            ' "2:05". Whole hours are shown as "2".
                            totalWorkingDays = String.Format("{1}:{0}", time.ToString("mm"), totalWorkingDays)
                        End If
                    Case DTO.LeaveDuration.Leave
                        Dim leaveOn As String = String.Empty

                        If st.Date = ft.Date Then
                            Dim totDays As Decimal = 1D

                            If st.Hour > 0 Then
                                ''FirstHalf
                                If st.Hour = 9 Then
                                    leaveOn = fhLbl
                                Else
                                    leaveOn = shLbl
                                End If

                                totDays = 0.5D
                            End If

                            If Not String.IsNullOrEmpty(leaveOn) Then
                                leaveOn = String.Format(" ({0})", leaveOn)
                            End If

                            taskTitle = String.Format("{0}{1}", st.ToShortDateString(), leaveOn)
                            ' The Decimal is converted to text with the current culture, for
                            ' example "0.5" or "1".
                            totalWorkingDays = totDays
                        Else
                            Dim st_1stHalf As Boolean
                            Dim st_2ndHalf As Boolean

                            If st.Hour > 0 Then
                                ''SecondHalf
                                If st.Hour = 15 Then
                                    leaveOn = String.Format(" ({0})", shLbl)
                                    st_2ndHalf = True
                                End If
                            End If

                            ' The end date text is taken here, before ft can be clipped to
                            ' reportEndDate below.
                            Dim ftText As String = ft.ToShortDateString()
                            taskTitle = String.Format("{0}{1}", st.ToShortDateString(), leaveOn)
                            leaveOn = String.Empty
                            Dim ft_1stHalf As Boolean
                            Dim ft_2ndHalf As Boolean

                            If ft.Hour > 0 Then
                                ''FirstHalf
                                If ft.Hour = 9 Then
                                    leaveOn = String.Format("({0})", fhLbl)
                                    ft_1stHalf = True
                                End If
                            End If

                            ' Clipping happens after the title and ftText are built. The title
                            ' always shows the whole leave range, while the day count covers only
                            ' the part inside the report period.
                            If reportStartDate.Year > 1900 AndAlso st < reportStartDate Then
                                st = reportStartDate
                            End If

                            If reportEndDate.Year > 1900 AndAlso ft > reportEndDate Then
                                ft = reportEndDate
                            End If

                            Dim totalDays As Decimal = Weekdays(calSettings, st, ft, st_1stHalf, ft_2ndHalf, reportStartDate, reportEndDate)
                            Dim numOfDays As Int16 = DateDiff(DateInterval.Day, st, ft) + 1
                            Dim lastHoliday As Int16 = numOfDays - totalDays

                            If Not st_1stHalf Then
                                If st_2ndHalf Then
                                    totalDays = totalDays - 0.5
                                End If
                            End If

                            If Not ft_2ndHalf Then
                                If ft_1stHalf Then
                                    totalDays = totalDays - 0.5
                                End If
                            End If

                            taskTitle = String.Format("{0} to {1}{2}", taskTitle, ftText, leaveOn)
                            totalWorkingDays = totalDays
                        End If
                    Case Else
                End Select

                Return taskTitle
            Catch ex As Exception
                DebugLog.Write(ex)
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Counts the days from startDate to endDate, both included, that are not listed in
        ''' NonWorkingDays, then takes away each holiday in that range that falls on a working
        ''' weekday. For example, Monday to Friday with Saturday and Sunday off gives 5, or 4 if one
        ''' of those days is a holiday. On any exception the error is logged and 0 is returned,
        ''' since Nothing converts to 0 for Int16.
        ''' </summary>
        Public Shared Function Weekdays(ByVal calSettings As CalendarSettings,
                                        ByVal startDate As DateTime, _
                                        ByVal endDate As DateTime, _
                                        ByRef isStartDateHoliday As Boolean, _
                                        ByRef isEndDateHoliday As Boolean, _
                                        Optional ByVal reportStartDate As DateTime = #1/1/1900#, _
                                        Optional ByVal reportEndDate As DateTime = #1/1/1900#) As Int16
            Try
                If startDate.Year <= 1900 Then
                    startDate = endDate
                End If

                If endDate.Year <= 1900 Then
                    endDate = startDate
                End If

                ' This is the gap between calendar dates, so the loop covers totalDays + 1 dates
                ' and a same-day range checks one date.
                Dim totalDays As Long = DateDiff(DateInterval.Day, startDate.Date, endDate.Date)
                Dim sampleDate As DateTime
                Dim wkDays As Long
                Dim daysOfWkList As New List(Of DayOfWeek)

                ' Weekday names are matched without regard to case. Names that are not English
                ' weekday names are ignored.
                If Not calSettings Is Nothing AndAlso calSettings.NonWorkingDays.Count > 0 Then
                    For Each weekDay As String In calSettings.NonWorkingDays
                        Select Case weekDay.ToLower
                            Case "sunday"
                                daysOfWkList.Add(DayOfWeek.Sunday)
                            Case "monday"
                                daysOfWkList.Add(DayOfWeek.Monday)
                            Case "tuesday"
                                daysOfWkList.Add(DayOfWeek.Tuesday)
                            Case "wednesday"
                                daysOfWkList.Add(DayOfWeek.Wednesday)
                            Case "thursday"
                                daysOfWkList.Add(DayOfWeek.Thursday)
                            Case "friday"
                                daysOfWkList.Add(DayOfWeek.Friday)
                            Case "saturday"
                                daysOfWkList.Add(DayOfWeek.Saturday)
                        End Select
                    Next
                End If

                For inx As Integer = 0 To totalDays
                    sampleDate = startDate.AddDays(inx)

                    ''New enhancement to check only working days(not weekends)
                    If Not daysOfWkList.Contains(sampleDate.DayOfWeek) Then
                        wkDays += 1
                    ElseIf sampleDate = startDate Then
                        isStartDateHoliday = True
                    ElseIf sampleDate = endDate Then
                        isEndDateHoliday = True
                    End If
                Next

                If Not calSettings Is Nothing Then
                    If calSettings.Holidays.Count > 0 Then
                        Dim isReportDate As Boolean = reportStartDate.Year > 1900
                        Dim holidayDate As DateTime
                        ' Holidays marked IsEveryYear are moved onto the report start year when a
                        ' report period is given, otherwise onto the current year. A range that
                        ' crosses a year end only matches repeating holidays in that one year.
                        Dim yr As Integer = IIf(isReportDate, reportStartDate.Year, Now.Year)

                        For Each hd As HolidaysArgs In calSettings.Holidays
                            holidayDate = Func.ConvertDateString(hd.HolidayDate)

                            If hd.IsEveryYear Then
                                holidayDate = New DateTime(yr, holidayDate.Month, holidayDate.Day)

                            End If

                            ''Check only Working days(not weekends)
                            If Not daysOfWkList.Contains(holidayDate.DayOfWeek) Then
                                If startDate.Year > 1900 AndAlso endDate.Year > 1900 Then
                                    If startDate.Date <= holidayDate.Date AndAlso endDate.Date >= holidayDate.Date Then
                                        wkDays -= 1
                                    End If
                                ElseIf startDate.Year > 1900 Then
                                    If startDate.Date = holidayDate.Date Then
                                        wkDays -= 1
                                    End If
                                Else
                                    If endDate.Year > 1900 AndAlso holidayDate.Date = endDate.Date Then
                                        wkDays -= 1
                                    End If
                                End If

                                If holidayDate.Date = startDate.Date Then
                                    isStartDateHoliday = True
                                ElseIf holidayDate.Date = endDate.Date Then
                                    isEndDateHoliday = True
                                End If
                            End If
                        Next
                    End If
                End If

                Return wkDays
            Catch ex As Exception
                DebugLog.Write(ex)
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Writes the new status and comments to the local database first, then sends the plugin
        ''' message. If the database update throws, no message is sent.
        ''' </summary>
        Public Shared Sub UpdateLeaveStatusAndComments(ByVal OTDB As OTDatabase, ByVal pluginID As String, ByVal mt As Short, ByVal cmd As Short, ByVal eventID As Long, ByVal statusID As Long, ByVal comments As String, Optional ByVal remoteServerID As Long = 0)
            Try
                Dim settings As New OTSettings()
                Dim msg As New Message
                msg.Type = BELREDOR.Packet.protocol.client.MessageType.Plugin
                msg.Id = eventID
                msg.From = UserServices.GetCurrentUser.JKey
                msg.SetAttribute("mt", mt)
                msg.SetAttribute("cmd", cmd)
                msg.SetAttribute("pluginid", pluginID)
                msg.SetAttribute("leavemode", "UPDATESTATUSCOMMENTS")
                msg.SetAttribute("statusid", statusID)

                ' The rsid attribute is only added for a positive remote server ID, so a value of
                ' 0 leaves the message without it.
                If remoteServerID > 0 Then
                    msg.SetAttribute("rsid", remoteServerID)
                End If

                msg.Body = comments
                Dim ot As New OTProjectTask
                ot.UpdateLeaveStatusAndComments(OTDB, eventID, "le", UserServices.GetCurrentUserID(), statusID, comments, remoteServerID)
                UserServices.SendMessage(msg)
            Catch ex As Exception
                DebugLog.Write(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the first date, starting at workingDay, that Weekdays counts as a working day.
        ''' At most 5 dates are checked. If none of them qualifies, the date 5 days later is
        ''' returned without a check. With no calendar settings, workingDay comes back unchanged. On
        ''' an exception the result is DateTime.MinValue.
        ''' </summary>
        Public Shared Function GetNextWorkingDay(ByVal calSettings As CalendarSettings, ByVal workingDay As DateTime) As DateTime
            Try
                Dim newDay As DateTime = workingDay

                If Not calSettings Is Nothing Then
                    ''let check next 5 days
                    Dim isStartDateHoliday, isEndDateHoliday As Boolean

                    For i = 0 To 4
                        If Weekdays(calSettings, newDay, newDay, isStartDateHoliday, isEndDateHoliday) > 0 Then
                            ''check if working day
                            Exit For
                        End If

                        ' The first date checked keeps workingDay's time of day. Every later date
                        ' is set to midnight.
                        newDay = newDay.Date.AddDays(1D)
                    Next
                End If

                Return newDay
            Catch ex As Exception
                DebugLog.Write(ex)
            End Try

            Return Nothing
        End Function

    End Class
End Namespace
