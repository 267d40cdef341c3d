' Turns free text from a reminder or leave request into start and end dates and times.
' GetStartEndTime first looks for clock times and durations such as "2h", "45m", "10am to 1pm" or
' "t9am", and stops there once one carries a unit or meridiem. Otherwise it scans again for day,
' month, day-count and half-day tokens and builds a date range. ConvertToFullTime, ConvertToDate,
' ConvertWordMonth and ConvertHalfToTime turn the captured text into Date values or fixed half-day
' times, while GetOfficeStartTime and GetFinishDateByNoOfDays use the user's calendar settings,
' read once at the start. Every helper catches its own exceptions, logs them and returns its
' type's default, so a bad token gives Nothing, 0 or the default Date rather than an error.
Imports System.Text.RegularExpressions
Imports BELREDOR.User.UserActionExtension
Imports Newtonsoft.Json
Imports BELREDOR.Plugin
Imports BELREDOR.Leave.Admin
Imports BELREDOR.Common
Imports System.Globalization
Partial Class ReminderActions

    ''' <summary>
    ''' Writes the result to the ByRef outputs: sDate and eDate as display dates, sTime and eTime as
    ''' display times (empty when there are none), and isStartHalf and isEndHalf as half-day flags.
    ''' The flags are only ever set to True here, never cleared, so they keep whatever value the
    ''' caller passes in.
    ''' </summary>
    Private Shared Sub GetStartEndTime(ByVal content As String, ByRef sDate As String, ByRef eDate As String,
                                      ByRef sTime As String, ByRef eTime As String,
                                      ByRef isStartHalf As Boolean, ByRef isEndHalf As Boolean)
        Try
            Dim rex As New Regex("(?<ftime>\d{1,2}([.|:]\d{1,2})?(am|pm)?)\s*(-|\s|to)\s*(?<etime>\d{1,2}([.|:]\d{1,2})?(am|pm)?)" &
                                  "|" &
                                  "(((?<fdate>today|tomorrow)|(?<fday>\d{1,2})/(?<fmonth>\d{1,2})(/(?<fyear>\d{1,4}))?)\s*(?<fhalf>(1st\s*half|2nd\s*half))?\s*(((-|\s|to)\s*((?<edate>today|tomorrow)|(?<eday>\d{1,2})/(?<emonth>\d{1,2})(/(?<eyear>\d{1,4}))?)?)\s*(?<ehalf>(1st\s*half|2nd\s*half))?)?)" &
                                  "|" &
                                  "(?<fhalf>(1st\s*half|2nd\s*half))?", RegexOptions.IgnoreCase)


            Dim matches As MatchCollection = rex.Matches(content)
            Dim sTimeX, sxmin, sxHr As String
            Dim eTimeX, exMin, exHr As String

            Dim finalHr, finalDay, finalMonth, finalYear,
            finalWordMonth, endHr, finalEndDay, finalEndMonth, finalEndWordMonth,
             finalPeriod, finalDayX, finalTotalDays, finalMinutes, finalMinutesType As String
            ' The user's calendar settings are stored as JSON under "calendar_user_settings". When
            ' no value is stored, userCalendarSettings stays Nothing and is passed on as Nothing
            ' to GetOfficeStartTime and GetFinishDateByNoOfDays.
            Dim currentDateSettingVal As String = (New OTSettings).GetSettingValue(ModRemind.OTDB, "calendar_user_settings")
            Dim dtCultureInfo As CultureInfo = DATE_CONVERTOR.GetCultureInfo()
            Dim officeTime As Date = Modcommon.ConvertDateString(dtCultureInfo, String.Format("{0} 09:00 am", Now.ToString("yyyy-MM-dd")))
            Dim userCalendarSettings As UserLeaveSettings = Nothing
            If Not String.IsNullOrEmpty(currentDateSettingVal) Then
                userCalendarSettings = ToClassObject(Of UserLeaveSettings)(currentDateSettingVal)
            End If
            ' Time parsing starts from the current moment, so "2h" means two hours from now.
            Dim startDateTime, endDateTime As Date
            startDateTime = Now
            endDateTime = startDateTime
            ' A match needs only an hour of one or two digits followed by a word boundary. The
            ' leading "t", the suffix h, m, am or pm, and the "to" end time (which must have am or
            ' pm) are all optional. As a result almost any number in the text matches, and whether
            ' this stage is final depends on a suffix being present.
            Dim rexTime As Regex = New Regex("((?<sdate>t)?)\s*(?<shr>\d{1,2})([.|:](?<smin>\d{1,2}))?\s*(?<sx>(h|m|am|pm)?\b)(\s*to\s*(?<ehr>\d{1,2})([.|:](?<emin>\d{1,2}))?\s*(?<ex>(am|pm)))?", RegexOptions.IgnoreCase)
            matches = rexTime.Matches(content)
            If matches.Count > 0 Then
                ' Each group keeps the last non-empty value it sees across all matches, so values
                ' from different matches can be combined, e.g. the hour from one match and the
                ' meridiem from a later one.
                For Each d As Match In matches
                    If Not String.IsNullOrEmpty(d.Groups("shr").Value) Then
                        sxHr = d.Groups("shr").Value
                    End If
                    If Not String.IsNullOrEmpty(d.Groups("smin").Value) Then
                        sxmin = d.Groups("smin").Value
                    End If
                    If Not String.IsNullOrEmpty(d.Groups("sx").Value) Then
                        sTimeX = d.Groups("sx").Value
                    End If
                    If Not String.IsNullOrEmpty(d.Groups("ehr").Value) Then
                        exHr = d.Groups("ehr").Value
                    End If
                    If Not String.IsNullOrEmpty(d.Groups("emin").Value) Then
                        exMin = d.Groups("emin").Value
                    End If
                    If Not String.IsNullOrEmpty(d.Groups("ex").Value) Then
                        eTimeX = d.Groups("ex").Value
                    End If
                    If Not String.IsNullOrEmpty(d.Groups("sdate").Value) Then
                        finalPeriod = d.Groups("sdate").Value

                    End If
                Next
                ' A leading "t" moves the start to tomorrow at the office start hour and minute
                ' from the user's settings, before any explicit time is applied.
                If finalPeriod = "t" Then
                    Dim tOfficeTime As Date = GetOfficeStartTime(userCalendarSettings)
                    startDateTime = Now.Date.AddDays(1)
                    startDateTime = New Date(startDateTime.Year, startDateTime.Month, startDateTime.Day, tOfficeTime.Hour, tOfficeTime.Minute, 0)
                    endDateTime = startDateTime
                End If
                ' When only the end carries a meridiem, as in "2 to 5pm", the end's suffix picks
                ' the branch, so the start time is still resolved.
                Dim ts = sTimeX
                If String.IsNullOrEmpty(sTimeX) AndAlso Not String.IsNullOrEmpty(eTimeX) Then
                    ts = eTimeX
                End If
                Select Case ts
                    ' "h" is a duration: "2.30h" gives an end 2 hours 30 minutes after the start.
                    Case "h"
                        endDateTime = startDateTime.AddHours(Val(sxHr))
                        If Not String.IsNullOrEmpty(sxmin) Then
                            endDateTime = endDateTime.AddMinutes(Val(sxmin))
                        End If
                    ' "m" also reads its count from the hour group, so "45m" ends 45 minutes after
                    ' the start; any minutes group is ignored in this case.
                    Case "m"
                        endDateTime = startDateTime.AddMinutes(Val(sxHr))
                    ' The end hour and meridiem are passed along so ConvertToFullTime can shift an
                    ' unmarked start, e.g. "12 to 3pm" becomes noon to 3 pm.
                    Case "am", "pm"
                        startDateTime = ConvertToFullTime(startDateTime, sxHr, sxmin, sTimeX, #1/1/1900#, exHr, eTimeX)
                End Select
                If Not String.IsNullOrEmpty(eTimeX) Then
                    ' The start is passed as startingTime so an end that would fall before it is
                    ' moved 12 hours later or onto the next day.
                    endDateTime = ConvertToFullTime(endDateTime.Date, exHr, exMin, eTimeX, startDateTime)
                End If

                sTime = TaskActions.DisplayRomeTimeFormat(startDateTime)
                eTime = TaskActions.DisplayRomeTimeFormat(endDateTime)
                sDate = TaskActions.DisplayRomeDateOnlyFormat(startDateTime)
                eDate = TaskActions.DisplayRomeDateOnlyFormat(endDateTime)

                ' A unit or meridiem marks the text as a time expression, so these outputs are
                ' final. Bare numbers fall through and are read again as days below, and that pass
                ' overwrites the outputs.
                If Not String.IsNullOrEmpty(sTimeX) OrElse Not String.IsNullOrEmpty(eTimeX) Then
                    Exit Sub
                End If
            End If
            ' - _ ) /  to 1st half 2nd half
            Dim rexx As Regex = New Regex("(?<fwmonth>\b[a-z]{3,})\s*(?<fday>\d{1,2}(.5)?)\s*to\s*(?<ewmonth>[a-z]{3,})\s*(?<eday>\d{1,2}(.5)?)" &
                                          "|" &
                                          "(?<fday>\d{1,2}(.5)?)\s*(?<fwmonth>[a-z]{3,})\s*to\s*(?<eday>\d{1,2}(.5)?)\s*(?<ewmonth>[a-z]{3,})" &
                                          "|" &
                                          "(?<fday>\d{1,2}(.5)?)(/(?<fmonth>\d{1,2}))?\s*to\s*(?<eday>\d{1,2}(.5)?)(/(?<emonth>\d{1,2}))?" &
                                          "|" &
                                          "(?<fwmonth>[a-z]{3,})\s*(?<fday>\d{1,2})\s*(?<fdayx>(.5|fh|sh)?)" &
                                          "|" &
                                          "(?<fday>\d{1,2})\s*(?<fdayx>(.5|fh|sh)?)\s*(?<fwmonth>[a-z]{3,})" &
                                          "|" &
                                          "(?<dayx>t)?(?<tdays>\d{1,2}(.5)?)(?<d>d)" &
                                          "|" &
                                          "(?<fday>\d{1,2})\s*(?<fdayx>(.5|fh|sh)?)(/(?<fmonth>\d{1,2}))?" &
                                          "|" &
                                          "(?<dayx>today|tomorrow|fh|sh|tsh|tfh|t|0.5|.5|0.5d|.5d)", RegexOptions.IgnoreCase)

            ' At each position the alternatives are tried in order: word-month ranges, numeric
            ' day/month ranges, a single day with an optional ".5", "fh" or "sh" marker, a day
            ' count ending in "d" with an optional "t" for tomorrow, and keywords such as "today",
            ' "tfh" or ".5d".
            matches = rexx.Matches(content)
            ' As in the time loop, the last non-empty capture of each group wins. finalHr holds
            ' the start day.
            For Each d As Match In matches
                If Not String.IsNullOrEmpty(d.Groups("fday").Value) Then
                    finalHr = d.Groups("fday").Value
                End If
                If Not String.IsNullOrEmpty(d.Groups("fmonth").Value) Then
                    finalMonth = d.Groups("fmonth").Value
                End If
                If Not String.IsNullOrEmpty(d.Groups("fwmonth").Value) Then
                    finalWordMonth = d.Groups("fwmonth").Value
                End If

                If Not String.IsNullOrEmpty(d.Groups("eday").Value) Then
                    finalEndDay = d.Groups("eday").Value
                End If
                If Not String.IsNullOrEmpty(d.Groups("emonth").Value) Then
                    finalEndMonth = d.Groups("emonth").Value
                End If
                If Not String.IsNullOrEmpty(d.Groups("ewmonth").Value) Then
                    finalEndWordMonth = d.Groups("ewmonth").Value
                End If

                If Not String.IsNullOrEmpty(d.Groups("fdayx").Value) Then
                    finalMinutesType = d.Groups("fdayx").Value
                End If

                If Not String.IsNullOrEmpty(d.Groups("dayx").Value) Then
                    finalDayX = d.Groups("dayx").Value
                End If
                If Not String.IsNullOrEmpty(d.Groups("tdays").Value) Then
                    finalTotalDays = d.Groups("tdays").Value
                End If
                If Not String.IsNullOrEmpty(d.Groups("d").Value) Then
                    finalMinutes = d.Groups("d").Value
                End If
            Next
            ' In a month-first culture such as M/d/yyyy, "3/25" was captured as day 3 and month
            ' 25; the swap turns it into day 25 of March. If no numeric month was captured,
            ' nothing is swapped.
            If IsMonthFirstInSystemDate() Then
                Dim dd = finalHr
                If Not String.IsNullOrEmpty(finalMonth) Then
                    finalHr = finalMonth
                    finalMonth = dd
                End If
                dd = finalEndDay
                If Not String.IsNullOrEmpty(finalEndMonth) Then
                    finalEndDay = finalEndMonth
                    finalEndMonth = dd
                End If
            End If

            ' Date parsing restarts from midnight today, and any times left over from the first
            ' stage are cleared.
            startDateTime = Now.Date
            endDateTime = startDateTime
            sTime = String.Empty
            eTime = String.Empty
            ' "0.5d" and ".5d" mean a half day, not a count of days, so they are sent to the
            ' half-day keyword handling below.
            If Not String.IsNullOrEmpty(finalTotalDays) Then
                If finalMinutes = "d" Then
                    If finalTotalDays = "0.5" OrElse finalTotalDays = ".5" Then
                        finalTotalDays = String.Empty
                        finalDayX = "0.5"
                    End If
                End If

            End If

            If Not String.IsNullOrEmpty(finalDayX) Then
                ' Example for ".5": at 10 am with a 9 am office start, it marks the second half of
                ' today; before 9 am it marks the first half.
                Select Case (finalDayX)
                    Case "today"
                        startDateTime = Now.Date
                    Case "tomorrow", "t"
                        startDateTime = Now.Date.AddDays(1)
                    Case "fh"
                        isStartHalf = True
                    Case "sh"
                        isEndHalf = True
                    Case "0.5", ".5", "0.5d", ".5d"
                        finalTotalDays = String.Empty
                        If GetOfficeStartTime(userCalendarSettings) < Now Then
                            isEndHalf = True
                        Else
                            isStartHalf = True
                        End If
                    Case "tfh"
                        startDateTime = Now.Date.AddDays(1)
                        isStartHalf = True
                    Case "tsh"
                        startDateTime = Now.Date.AddDays(1)
                        isEndHalf = True
                End Select
            End If
            ' Keeps the end from falling before a start that was moved to tomorrow.
            If startDateTime > endDateTime Then
                endDateTime = startDateTime
            End If
            ' The flags become fixed start times: 9 am for the first half and 3 pm for the second.
            ' When both flags are set, 3 pm wins because it is assigned last.
            If isStartHalf Then
                sTime = ConvertHalfToTime(isStartHalf)
            End If
            If isEndHalf Then
                sTime = ConvertHalfToTime(Not isEndHalf)
            End If

            ' The whole part of the count gives the number of days, and ".5" adds one more day
            ' that ends at 9 am. For example, "2.5d" asks GetFinishDateByNoOfDays for 3 days from
            ' the start and sets eTime to "9 am".
            If Not String.IsNullOrEmpty(finalTotalDays) AndAlso finalMinutes = "d" Then
                Dim numberOfdays As Int16 = Val(Split(finalTotalDays, ".")(0))
                If finalTotalDays.EndsWith(".5") Then
                    numberOfdays = numberOfdays + 1
                    isEndHalf = True
                    eTime = ConvertHalfToTime(isEndHalf)
                End If
                endDateTime = GetFinishDateByNoOfDays(userCalendarSettings, startDateTime, numberOfdays)
            End If

            ' An explicit day or day range replaces the keyword dates. The year still comes from
            ' startDateTime as set above, which is this year or tomorrow's year.
            If Not String.IsNullOrEmpty(finalHr) OrElse Not String.IsNullOrEmpty(finalEndDay) Then
                If finalEndDay Is Nothing Then finalEndDay = String.Empty
                Dim startDay, endDay As Int16
                ' ".5" is stripped before parsing. A value that fails to parse leaves 0, and an
                ' end day of 0 is treated below as "no end day given".
                Int16.TryParse(finalHr.Replace(".5", ""), startDay)
                If Not String.IsNullOrEmpty(finalEndDay) Then Int16.TryParse(finalEndDay.Replace(".5", ""), endDay)
                ' These markers are half-day suffixes, not month names, so they move to
                ' finalMinutesType and the month falls back to the numeric month or the current
                ' one.
                If finalWordMonth = "fh" OrElse finalWordMonth = "sh" OrElse finalWordMonth = ".5" Then
                    finalMinutesType = finalWordMonth
                    finalWordMonth = String.Empty
                End If
                If Not String.IsNullOrEmpty(finalWordMonth) Then
                    finalMonth = ConvertWordMonth(finalWordMonth)
                    ' ConvertWordMonth returns 0 when it fails, and the empty value then falls
                    ' back to the current month below.
                    If finalMonth = "0" Then finalMonth = String.Empty
                End If
                If Not String.IsNullOrEmpty(finalEndWordMonth) Then
                    finalEndMonth = ConvertWordMonth(finalEndWordMonth)
                End If
                If String.IsNullOrEmpty(finalMonth) Then
                    finalMonth = Now.Month
                End If
                If String.IsNullOrEmpty(finalEndMonth) Then
                    finalEndMonth = finalMonth
                    ' With no end month given and the end day smaller than the start day ("28 to 3"),
                    ' the end goes into the month after the start month. The year comes from that
                    ' date, so December rolls into January of next year.
                    If endDay > 0 AndAlso startDay > endDay Then
                        endDateTime = ConvertToDate(1, finalMonth, startDateTime.Year).AddMonths(1)
                        finalEndMonth = endDateTime.Month
                    End If
                End If

                ' ConvertToDate builds the date with New Date, so a day the month lacks, such as
                ' 31 in April, is logged and gives the default Date.
                startDateTime = ConvertToDate(startDay, finalMonth, startDateTime.Year)
                ' ".5" depends on the clock only when the date is today (see GetHalfTimeForDate);
                ' "fh" and "sh" map straight to 9 am and 3 pm.
                If Not String.IsNullOrEmpty(finalMinutesType) Then
                    Select Case (finalMinutesType)
                        Case ".5"
                            isStartHalf = True
                            sTime = GetHalfTimeForDate(userCalendarSettings, startDateTime)
                        Case "fh"
                            isStartHalf = True
                            sTime = ConvertHalfToTime(True)
                        Case "sh"
                            isStartHalf = True
                            sTime = ConvertHalfToTime(False)
                    End Select
                End If

                ' With no end day, the end keeps the date worked out above (today or the day-count
                ' finish) and is clamped to the start further down.
                If endDay > 0 Then
                    endDateTime = ConvertToDate(endDay, finalEndMonth, endDateTime.Year)
                End If
                ' A half start day on its own follows GetHalfTimeForDate. In a range such as "10.5
                ' to 12", the start is the second half of the 10th, which is 3 pm.
                If finalHr.EndsWith(".5") Then
                    If endDay = 0 Then
                        sTime = GetHalfTimeForDate(userCalendarSettings, startDateTime)
                    Else
                        sTime = ConvertHalfToTime(False)
                    End If
                    isStartHalf = True
                End If
                ' An end day with ".5" ends in the first half, at 9 am, so "10.5 to 12.5" runs
                ' from 3 pm on the 10th to 9 am on the 12th.
                If finalEndDay.EndsWith(".5") Then
                    eTime = ConvertHalfToTime(True)
                    isEndHalf = True
                End If
                ' An end before the start collapses to a single day. For example, in a day-first
                ' culture in May, "25 to 20/3" ends in March and becomes 25 May alone.
                If startDateTime > endDateTime Then
                    endDateTime = startDateTime
                End If
            End If
            ' A single-day request that ends in a half is also flagged as starting in a half, so
            ' both flags describe the same half day.
            If startDateTime.Date = endDateTime.Date Then
                If isEndHalf Then
                    isStartHalf = True
                End If
            End If

            sDate = TaskActions.DisplayRomeDateOnlyFormat(startDateTime)
            eDate = TaskActions.DisplayRomeDateOnlyFormat(endDateTime)

        Catch ex As Exception
            ' The exception is logged and swallowed, and the ByRef outputs keep whatever was set
            ' before the failure.
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the half for a ".5" date. For today it returns the second half ("3 pm") once the
    ''' office start from uLeaveSettings has passed, and the first half ("9 am") before that; any
    ''' other date gets the first half.
    ''' </summary>
    Private Shared Function GetHalfTimeForDate(uLeaveSettings As UserLeaveSettings, dt As Date) As String
        Try
            If dt.Date = Now.Date Then
                If GetOfficeStartTime(uLeaveSettings) < Now Then
                    Return ConvertHalfToTime(False)
                Else
                    Return ConvertHalfToTime(True)
                End If
            Else
                Return ConvertHalfToTime(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the last hour, minute and meridiem match in sTime, e.g. "10:30 pm", and formats that
    ''' time on sDate. Empty input gives an empty string.
    ''' </summary>
    Private Shared Function ConvertToTime(sDate As Date, sTime As String, Optional startingTime As Date = #1/1/1900#) As String
        Try
            If String.IsNullOrEmpty(sTime) Then
                Return String.Empty
            End If
            Dim rex As Regex = New Regex("(?<hr>\d{1,2})([.|:](?<min>\d{1,2}))?\s*((?<meridiem>am|pm))?", RegexOptions.IgnoreCase)
            Dim matches As MatchCollection = rex.Matches(sTime)
            Dim h, m, d As String
            For Each t As Match In matches
                h = t.Groups("hr").Value
                m = t.Groups("min").Value
                d = t.Groups("meridiem").Value
            Next
            Return ConvertToTime(sDate, h, m, d, startingTime)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Formats ConvertToFullTime's result with TaskActions.DisplayRomeTimeFormat. The default
    ''' startingTime of #1/1/1900# means there is no start to compare against.
    ''' </summary>
    Private Shared Function ConvertToTime(sDate As Date, hr As String, min As String, meridiem As String, Optional startingTime As Date = #1/1/1900#) As String
        Try
            Return TaskActions.DisplayRomeTimeFormat(ConvertToFullTime(sDate, hr, min, meridiem, startingTime))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a Date from sDate plus hour, minute and meridiem text. startingTime counts only when
    ''' its year is after 1900. eHr and eMeridiem describe the end of a range and are used only to
    ''' shift a start whose meridiem was guessed.
    ''' </summary>
    Private Shared Function ConvertToFullTime(sDate As Date, hr As String, min As String, meridiem As String, Optional startingTime As Date = #1/1/1900#, Optional eHr As String = "", Optional eMeridiem As String = "") As Date
        Try
            Dim currDate As Date
            ' This is the current culture's AM/PM designator, lowercased, and it is compared with
            ' "am" and "pm" below.
            Dim currentMeridiem As String = Now.ToString("tt").ToLower()
            If Not String.IsNullOrEmpty(meridiem) Then meridiem = meridiem.ToLower()
            If Not String.IsNullOrEmpty(eMeridiem) Then eMeridiem = eMeridiem.ToLower()
            Dim isReplaced As Boolean
            ' With no meridiem, hours up to 12 get "am" on a future date and the current half of
            ' the day otherwise. Hours of 13 and above keep no meridiem and are read as 24-hour
            ' times.
            If String.IsNullOrEmpty(meridiem) Then
                isReplaced = True
                If Val(hr) <= 12 Then
                    If sDate.Date > Now.Date Then
                        meridiem = "am"
                    Else
                        meridiem = Now.ToString("tt").ToLower()
                    End If
                End If
            ElseIf startingTime.Year > 1900 Then
                ' An "am" end today, when it is now "pm" or the start is "pm", is taken as the next
                ' day, e.g. "11pm to 1am" ends tomorrow.
                If sDate.Date = Now.Date AndAlso meridiem = "am" AndAlso (currentMeridiem = "pm" OrElse startingTime.Hour >= 12) Then
                    sDate = sDate.Date.AddDays(1)
                End If
            End If

            ' Empty parts become 0, so "9" with no minutes is parsed as "9:0 am".
            If String.IsNullOrEmpty(hr) Then hr = 0
            If String.IsNullOrEmpty(min) Then min = 0
            currDate = Modcommon.ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), String.Format("{0} {1}:{2} {3}", ConvertDate(sDate), hr, min, meridiem))
            Dim sHr, eHr2 As Int16
            Int16.TryParse(hr, sHr)
            If Not String.IsNullOrEmpty(eHr) Then
                Int16.TryParse(eHr, eHr2)
            End If
            ' A time that still falls before the start moves 12 hours later. For example, at 10 am
            ' with a 3 pm start, "5" is first read as 5 am and becomes 5 pm.
            If startingTime.Year > 1900 AndAlso currDate < startingTime Then
                currDate = currDate.AddHours(12)
            ElseIf isReplaced Then
                ' Example with a guessed meridiem: at 10 am, "2 to 5pm" first reads 2 am, which
                ' has already passed. The end is pm and 2 < 5 < 12, so the start becomes 2 pm.
                If currDate < Now AndAlso Not String.IsNullOrEmpty(eMeridiem) AndAlso currentMeridiem <> eMeridiem AndAlso Val(hr) < eHr2 AndAlso eHr2 < 12 Then
                    currDate = currDate.AddHours(12)
                ElseIf sHr = 12 AndAlso meridiem = "am" AndAlso eMeridiem = "pm" Then
                    currDate = currDate.AddHours(12)
                End If
            End If
            ' On failure the exception is logged and the default Date is returned.
            Return currDate
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps a half-day phrase: any text containing "1st" gives 9 am, and anything else gives 3 pm.
    ''' </summary>
    Private Shared Function ConvertToTime(halfDay As String) As String
        Try
            If halfDay.IndexOf("1st") > -1 Then
                Return "9 am"
            End If
            Return "3 pm"
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' The half-day times are fixed here; they are not read from the user's calendar settings.
    ''' </summary>
    Private Shared Function ConvertHalfToTime(isFirstHalf As Boolean) As String
        Try
            If isFirstHalf Then Return "9 am"
            Return "3 pm"
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Parses "year/word/1" with the application's date culture and takes the month from the
    ''' result. If parsing throws, the error is logged and 0 is returned, which the caller treats as
    ''' no month.
    ''' </summary>
    Private Shared Function ConvertWordMonth(wMonth As Object) As Int16
        Try
            Dim convertedMonth As Date = Modcommon.ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), String.Format("{0}/{1}/{2}", Now.Year, wMonth, 1))
            Return convertedMonth.Month
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Empty parts default to today's year, month or day, and Val turns the text into numbers. An
    ''' impossible date is logged and gives the default Date.
    ''' </summary>
    Private Shared Function ConvertToDate(day As String, month As String, year As String) As Date
        Try
            If String.IsNullOrEmpty(year) Then
                year = Now.Year
            End If
            If String.IsNullOrEmpty(month) Then
                month = Now.Month
            End If
            If String.IsNullOrEmpty(day) Then
                day = Now.Day
            End If
            Return New Date(Val(year), Val(month), Val(day))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' "tomorrow", in any letter case, gives tomorrow's date; any other text gives today. Both are
    ''' at midnight.
    ''' </summary>
    Private Shared Function ConvertToDate([date] As String) As Date
        Try
            Dim convertedDate As Date = Now.Date
            Select Case [date].ToLower()
                Case "tomorrow"
                    convertedDate = convertedDate.AddDays(1)
            End Select
            Return convertedDate
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns the Boolean isMonthFirst through a String return type, which the caller's If
    ''' converts back to a Boolean.
    ''' </summary>
    Private Shared Function IsMonthFirstInSystemDate() As String
        Try
            ' Reads the current culture's short date pattern. The first field decides, and the
            ' second is checked only when the first has neither d nor M.
            Dim format As String() = Split(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern, CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)
            Dim isMonthFirst, isDayFirst As Boolean
            If format(0).Contains("d") Then
                isDayFirst = True
            End If
            If format(0).Contains("M") Then
                isMonthFirst = True
            End If
            ' Examples: "M/d/yyyy" gives True and "dd/MM/yyyy" gives False from the first field
            ' alone. For "yyyy-MM-dd" the first field has neither letter, so the "MM" in the
            ' second field makes it True.
            If Not isDayFirst AndAlso Not isMonthFirst Then
                If format(1).Contains("d") Then
                    isDayFirst = True
                End If
                If format(1).Contains("M") Then
                    isMonthFirst = True
                End If
            End If
            Return isMonthFirst
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class
