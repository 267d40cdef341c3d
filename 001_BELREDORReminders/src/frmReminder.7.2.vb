' Builds an HTML week calendar for the reminder form inside a WebBrowser control and keeps it in
' step with a Monday-to-Sunday range held in _wcStartDate and _wcEndDate. SetWeeklyStartEndDate
' sets that range. GetWeeklyViewHtml resets it to the current week and returns the page markup.
' LoadWeeklyEvents fetches the range's events, filters each day through IsValidEvent, sorts them,
' and pushes the result into the page with InvokeScript calls. GoNextWeek moves the range forward
' and reloads. Every method logs exceptions through LogData and swallows them, so a string
' function can return Nothing when it fails.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports DDay.iCal
Imports Newtonsoft.Json
Imports BELREDOR.Common
Imports BELREDOR.Leave.Admin
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Plugin
Imports BELREDOR.User

Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List

#Region "Public Variables"

#End Region

#Region "Private Variables"
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Tells the page script which body class to use (an empty string in the light theme), then
    ''' adds an extra stylesheet that receives the dark CSS only when the dark theme is on.
    ''' </summary>
    Private Sub AppendStyleSheet(wBrowser As WebBrowser)
        Try
            ' Before a page has loaded, Document is Nothing and there is nothing to style.
            If wBrowser.Document Is Nothing Then Exit Sub
            Dim s As String = String.Empty
            If Template.IS_DARK_THEME Then s = "dark-theme"

            wBrowser.Document.InvokeScript("setbodyclassname", New [String]() {s})
            Dim domDoc = CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2)
            ' Passing the current styleSheets length as the index puts the new sheet last, so its
            ' rules follow every existing sheet. In the light theme it stays empty.
            Dim stylesheet As Object = CType(domDoc.createStyleSheet("", domDoc.styleSheets.length), mshtml.IHTMLStyleSheet2)
            If Template.IS_DARK_THEME Then stylesheet.cssText = HtmlHelper.GetWeeklyDarkThemeCss()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' DayOfWeek counts Sunday as 0, Monday as 1 and so on up to Saturday as 6. For a Wednesday (3)
    ''' the offset is -3 + 1 = -2, which lands on Monday. Sunday is handled separately because the
    ''' formula would give +1, the next Monday, instead of -6.
    ''' </summary>
    Private Sub SetWeeklyStartEndDate(dt As Date)
        Try
            ' Removes the time part so the range bounds are midnight values and compare by day
            ' only.
            dt = dt.Date
            If dt.DayOfWeek = DayOfWeek.Sunday Then
                _wcStartDate = DateAdd(DateInterval.Day, -6, dt)
            Else
                _wcStartDate = DateAdd(DateInterval.Day, (dt.DayOfWeek) * (-1) + 1, dt)
            End If

            ' The end is six days after the start, so the inclusive range covers seven days and
            ' ends on Sunday.
            _wcEndDate = DateAdd(DateInterval.Day, 6, _wcStartDate.Date)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the static page: view-switch icons, day and week navigation, and the Mon–Sun strip.
    ''' The strip's 'day0'..'day6' ids match the weekDateSeq offsets that LoadWeeklyEvents uses for
    ''' its event groups.
    ''' </summary>
    Private Function GetWeeklyViewHtml() As String
        Dim ret As String
        Try
            ' Side effect: the range is reset to the week containing today whenever the page
            ' markup is rebuilt.
            SetWeeklyStartEndDate(Now.Date)

            Dim lob = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_l_12, "arrow_l_12.png", True)
            Dim rob = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_r_12, "arrow_r_12.png", True)
            Dim od = HtmlHelper.EmbedImageToSourcePath(My.Resources.details, "details.png", False)
            Dim odh = HtmlHelper.EmbedImageToSourcePath(My.Resources.details_sel, "details_sel.png", False)
            Dim ol = HtmlHelper.EmbedImageToSourcePath(My.Resources.list, "list.png", False)
            Dim olh = HtmlHelper.EmbedImageToSourcePath(My.Resources.list_sel, "list_sel.png", False)
            Dim os = HtmlHelper.EmbedImageToSourcePath(My.Resources.small_icons, "small_icons.png", False)
            Dim osh = HtmlHelper.EmbedImageToSourcePath(My.Resources.small_icons_sel, "small_icons_sel.png", False)

            Dim nalB = HtmlHelper.EmbedImageToSourcePath(My.Resources.leave_admin_new, "leave_admin_new.png", True)
            Dim nalH = HtmlHelper.EmbedImageToSourcePath(My.Resources.leave_admin_new_b, "leave_admin_new_b.png", True)
            Dim nalOB = HtmlHelper.EmbedImageToSourcePath(My.Resources.leave_admin_new_o_b, "leave_admin_new_o_b.png", True)

            Dim lImg = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"), True)
            Dim toBB = HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_up_fill_o, "thumbs_up_fill_o.png", False)

            ' Each <%= %> expression between the CDATA sections splices a value into the markup.
            ' The CDATA keeps the HTML from being parsed as XML. The hover attributes carry only
            ' the file name with a leading slash, while src carries the full embedded path.
            Dim xhtml = <html><![CDATA[
<div class="calendar-view">
  <ul>
    <li>
      <img id="img-weekview" src="]]><%= ol %><![CDATA[" title="]]><%= ChangeLanguageForText("Week View") %><![CDATA[" onclick='window.external.OpenWeekView();' onmouseover='changeimgonmouseover(this);' onmouseout='changeimgonmouseover(this);' mouseinimg="/]]><%= Path.GetFileName(olh) %><![CDATA[" mouseoutimg="/]]><%= Path.GetFileName(ol) %><![CDATA[" />
    </li>
    <li>
      <img id="img-dayview" src="]]><%= od %><![CDATA[" title="]]><%= ChangeLanguageForText("Day View") %><![CDATA[" onclick='window.external.OpenDayView();'onmouseover='changeimgonmouseover(this);' onmouseout='changeimgonmouseover(this);' mouseinimg="/]]><%= Path.GetFileName(odh) %><![CDATA[" mouseoutimg="/]]><%= Path.GetFileName(od) %><![CDATA[" />
    </li>
    <li class="month">
      <img id="img-monthview" src="]]><%= os %><![CDATA[" title="]]><%= ChangeLanguageForText("Month View") %><![CDATA[..." onclick='window.external.OpenMonthView();' onmouseover='changeimgonmouseover(this);' onmouseout='changeimgonmouseover(this);' mouseinimg="/]]><%= Path.GetFileName(osh) %><![CDATA[" mouseoutimg="/]]><%= Path.GetFileName(os) %><![CDATA[" />
    </li>
    <li id='lileaveapprove'>
      <img src="]]><%= toBB %><![CDATA[" title="]]><%= ChangeLanguageForText("Leaves to approve") %><![CDATA[..." onclick='window.external.OpenLeavesToApprove();' />
    </li>
    <li id="liloading" class="loading">
      <img src="]]><%= lImg %><![CDATA[" />
    </li>
  </ul>
</div>
<div class="day-view" >
  <div class="calendar">
    <span class="prev" onclick="previousday()"><img src="]]><%= lob %><![CDATA[" /></span>
    <span class="next" onclick="nextday()"><img src="]]><%= rob %><![CDATA[" /></span>
    <div class="week-header">
      <span class="weektitle" id="daytitle" onchange="onchangeweektitle(this);">16 Nov 2020</span>
      <input type="text" id="txtdaycalendar" class="week-calendar-tbox middle no-delay" onchange="ondatechange(this);" style='display:none;' />
    </div>
  </div>
</div>
<div class="week-view">
  <div class="calendar">
	  <span class="prev" onclick="previousweek()"><img src="]]><%= lob %><![CDATA[" /></span>
	  <span class="next" onclick="nextweek()"><img src="]]><%= rob %><![CDATA[" /></span>
    <div class="week-header">
      <span class="weektitle" id="weektitle"></span>
      <input type="text" id="txtweekcalendar" class="week-calendar-tbox middle no-delay"  onchange="ondatechange(this);" />
	  </div>
    <ul class="week-day week-day-max">
		  <li onclick="javascript: focustoday('day0')">Mon<span class="dot"></span></li>
		  <li onclick="javascript: focustoday('day1')">Tue<span class="dot"></span></li>
		  <li onclick="javascript: focustoday('day2')">Wed<span class="dot"></span></li>
		  <li onclick="javascript: focustoday('day3')">Thu<span class="dot"></span></li>
		  <li onclick="javascript: focustoday('day4')">Fri<span class="dot"></span></li>
		  <li onclick="javascript: focustoday('day5')">Sat<span class="dot"></span></li>
		  <li onclick="javascript: focustoday('day6')">Sun<span class="dot"></span></li>
	  </ul>
	  <ul class="week-day week-day-small">
		  <li onclick="javascript: focustoday('day0')">M<span class="dot"></span></li>
		  <li onclick="javascript: focustoday('day1')">T<span class="dot"></span></li>
		  <li onclick="javascript: focustoday('day2')">W<span class="dot"></span></li>
		  <li onclick="javascript: focustoday('day3')">T<span class="dot"></span></li>
		  <li onclick="javascript: focustoday('day4')">F<span class="dot"></span></li>
		  <li onclick="javascript: focustoday('day5')">S<span class="dot"></span></li>
		  <li onclick="javascript: focustoday('day6')">S<span class="dot"></span></li>
	  </ul>
  </div>
  <div id="event-holder">
    <div id="event-container">
    </div>
  </div>
</div>
														 ]]></html>
            ' Value concatenates the element's text, which yields the raw HTML without the outer
            ' html element. On an exception ret stays Nothing.
            ret = xhtml.Value
        Catch ex As Exception
            LogData(ex)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Builds the floating "new event" button. Clicking it calls the host's OpenNewMeeting through
    ''' window.external, and the mouse events swap between the two embedded images. The doubled
    ''' quotes produce literal double quotes inside the single-quoted attributes.
    ''' </summary>
    Private Function GetAddEventHtml() As String
        Dim ret As String
        Try
            Dim b = HtmlHelper.EmbedImageToSourcePath(My.Resources.add2_blue, "add2_blue.png", True)
            Dim nb = HtmlHelper.EmbedImageToSourcePath(My.Resources.add2, "add2.png", True)
            ret = $"<div title='{ChangeLanguageForText("New Event")} Ctrl+R+N' class='add-task-icon' onclick='javascript: window.external.OpenNewMeeting();'><img  onmouseout ='javascript:mouseoveroutimage(this,""{nb}"");'  onmouseover='javascript:mouseoveroutimage(this,""{b}"");' src=""{nb}""/></div>"
        Catch ex As Exception
            LogData(ex)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Produces "start - end", with each date shortened by GetWeekHeaderDateFormat. A week that
    ''' crosses into another year therefore shows the year only on the date that falls outside the
    ''' current year.
    ''' </summary>
    Private Function GetWeekHeader(startDate As Date, endDate As Date) As String
        Dim ret As String
        Try
            ret = $"{GetWeekHeaderDateFormat(startDate)} - {GetWeekHeaderDateFormat(endDate)}"
        Catch ex As Exception
            LogData(ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' In short mode, a date in the current year returns early as "dd MMM", and any other date gets
    ''' "dd MMM yyyy". In full mode the weekday is always added, plus a relative suffix. Month and
    ''' day names follow the current culture.
    ''' </summary>
    Private Function GetWeekHeaderDateFormat(dt As Date, Optional needFullDate As Boolean = False) As String
        Dim ret As String
        Try
            If Not needFullDate Then
                If dt.Year = Now.Year Then
                    ret = dt.ToString("dd MMM")
                    Return ret
                End If
            End If

            If needFullDate Then
                Dim today = String.Empty
                ' DateDiff gives today minus dt in days. A value of 1 means dt was yesterday and
                ' -1 means tomorrow. Any other value adds no suffix.
                Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
                    Case 0
                        today = " (Today)"
                    Case 1
                        today = " (Yesterday)"
                    Case -1
                        today = " (Tomorrow)"
                End Select
                ret = dt.ToString("dd MMM yyyy, ddd") & today
            Else
                ret = dt.ToString("dd MMM yyyy")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Renders the seven day groups of the current range and sends them to the page together with
    ''' the header and today's highlight. roomUsers and the event list are each fetched once and
    ''' then reused for every day.
    ''' </summary>
    Private Sub LoadWeeklyEvents(Optional withFocus As Boolean = True)
        Try
            Dim html As New StringBuilder
            Dim title As String
            Dim hSorter As New StringBuilder
            Dim upcommingDay As Short = -1
            Dim cString = String.Empty
            ' When the range contains today, past days are hidden and a "show finished events"
            ' toggle is put in front of the groups.
            Dim isCurrent = IsCurrentWeek(_wcStartDate, _wcEndDate)

            Dim roomUsers = ReminderActions.GetRoomUsers(TaskMode, TaskKey)

            ' One fetch covers the whole week. The per-day filtering below tests every event
            ' against every day.
            Dim allEvents As List(Of Reminder) = GetCalendarEvents(_wcStartDate, _wcEndDate)
            Dim ssD As Date = Now.Date
            If isCurrent Then cString = GetPreviousHtml()

            For weekDateSeq As Short = 0 To 6
                ' weekDateSeq 0 is Monday, because _wcStartDate is always a Monday.
                ssD = DateAdd(DateInterval.Day, weekDateSeq, _wcStartDate)
                title = GetEventHeaderHtml(weekDateSeq, ssD)

                Dim dayEvents As List(Of Reminder) = New List(Of Reminder)()

                For Each cEvent In allEvents

                    ' An event that spans or repeats over several days is added to each of those
                    ' days. IsValidEvent rewrites SortTime to this day's date, and the list is
                    ' sorted before the next day's check, so each day's order uses its own values.
                    If IsValidEvent(ssD, cEvent, roomUsers) Then
                        dayEvents.Add(cEvent)
                    End If
                Next

                If dayEvents.Count > 0 Then
                    If upcommingDay = -1 Then
                        If ssD.Date >= Now.Date Then upcommingDay = weekDateSeq
                    End If
                    ' SortOrder comes from AssignEventSortOrder and is the primary key. The
                    ' rebased SortTime breaks ties.
                    AssignEventSortOrder(ssD, dayEvents)
                    dayEvents = dayEvents.OrderBy(Function(e) e.SortOrder).ThenBy(Function(e) e.SortTime).ToList()

                    For Each cEvent In dayEvents
                        hSorter.Append(GetEventHtml(weekDateSeq, ssD, cEvent))
                    Next
                End If

                ' Every day gets a group div eg0..eg6 even when it is empty, so the page can
                ' address groups by offset. Past days are marked "finished". Only in the current
                ' week are they also marked "hide"; in past weeks they stay visible.
                html.AppendFormat("<div id='eg{0}' class='event-group {1}'>", weekDateSeq, IIf(ssD.Date < Now.Date, IIf(isCurrent, " hide ", "") & "finished", ""))

                ' The day title is written only when the day has events, so an empty day leaves an
                ' empty group div.
                If hSorter.Length > 0 Then
                    html.Append(title)
                    html.Append(hSorter.ToString())
                End If

                html.Append("</div>")
                ' Clears the per-day buffers before the next day.
                title = String.Empty
                hSorter.Clear()
                dayEvents = Nothing
            Next

            ' A single string carries the toggle, the seven groups and the add button. The header
            ' and the weekday highlight are updated after the events have been inserted.
            webWeekCalendar.Document.InvokeScript("addmyevents", New [String]() {cString + html.ToString() + GetAddEventHtml()})
            webWeekCalendar.Document.InvokeScript("updateweekheader", New [String]() {GetWeekHeader(_wcStartDate, _wcEndDate)})

            Dim tIndex As Integer = -1

            ' tIndex is today's offset from Monday when today falls inside the range, for example
            ' 3 on a Thursday. Otherwise it stays -1, so no weekday is highlighted.
            If Now.Date >= _wcStartDate.Date AndAlso Now.Date <= _wcEndDate.Date Then
                tIndex = DateDiff(DateInterval.Day, _wcStartDate.Date, Now.Date)
            End If

            webWeekCalendar.Document.InvokeScript("updateweekdays", New [String]() {tIndex.ToString()})
            ' Runs only when the toggle exists, which is only in the current week.
            If isCurrent Then webWeekCalendar.Document.InvokeScript("checkpasteventsexists")
            SelectActiveRow(allEvents)
            If withFocus Then OnFocusList()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the page script to move focus to the document body.
    ''' </summary>
    Private Sub focusbodyinterval()
        Try
            webWeekCalendar.Document.InvokeScript("focusbody")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Puts only the range's start date, in the display format from TaskActions, into the page's
    ''' date box.
    ''' </summary>
    Private Sub SetDateToRomeBox()
        Try
            Dim stringDate = TaskActions.DisplayRomeDateOnlyFormat(_wcStartDate)
            webWeekCalendar.Document.InvokeScript("setdatetbox", New [String]() {stringDate})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the clickable "show finished events" toggle (id prevmsg), which calls the page's
    ''' showpastevents. On failure it returns Nothing.
    ''' </summary>
    Private Function GetPreviousHtml() As String
        Dim nextHtml As String
        Try
            Dim moreLinkRef = PHost.GetEmbedImageToSourcePath("more2_18", "more2_18_g", "more2_18.png", "more2_18_g.png")
            Dim sbPrevious As StringBuilder = New StringBuilder()
            sbPrevious.Append("<div class='previous_message' id='prevmsg' onclick='showpastevents(this);'>")
            sbPrevious.AppendFormat("<img title='{1}' class='info' src='{0}' />", moreLinkRef, ChangeLanguageForText("Show Finished Events"))
            sbPrevious.Append("</div>")
            nextHtml = sbPrevious.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try

        Return nextHtml
    End Function

    ''' <summary>
    ''' Decides whether cEvent appears on currentDate. Types 7–10 are tested against their start and
    ''' end times, and every other type against its single ReminderTime. A year of 1900 or earlier
    ''' counts as "not set". On a match, SortTime is moved to currentDate, keeping its hour and
    ''' minute.
    ''' </summary>
    Public Function IsValidEvent(currentDate As Date, cEvent As Reminder, Optional roomUsers As Long() = Nothing) As Boolean
        Dim ret As Boolean

        Try
            Dim stp As Short
            ' Val parses the leading number, so a non-numeric Type gives 0 and falls into Case
            ' Else.
            stp = Val(cEvent.Type)

            ' The project, organizer and room filter runs first. A failure there rejects the event
            ' for every date.
            Dim IsValidProject = ReminderActions.IsValidProject(TaskMode, TaskKey, stp, cEvent.ProjectName, cEvent.Organizer, cEvent.CreatedBy, roomUsers)

            If IsValidProject = False Then
                ret = False
                Return ret
            End If

            Select Case stp
                Case 7, 8, 9, 10
                    ' Events whose task is on hold are never shown.
                    If ReminderActions.IsTaskHoldStatus(_taskStatusList, stp, cEvent.TaskStatusID, cEvent.RemoteServerID) Then
                        ret = False
                        Exit Function
                    End If

                    Dim repeatOptions As Short

                    If cEvent.Repeat.Equals("1") Then
                        ' A repeating event is not shown on days before its start date.
                        If currentDate < cEvent.StartTime.Date AndAlso currentDate < cEvent.EndTime.Date Then
                            ret = False
                        Else
                            repeatOptions = Val(cEvent.Repeat_option)
                            ' Option 0 shows the event on every day from its start onward.
                            If repeatOptions = 0 Then
                                ret = True
                            Else
                                Dim convertedSDate As Date, convertedEDate As Date
                                ' Projects the start and end onto the occurrence that corresponds
                                ' to currentDate. The span test below then checks the projected
                                ' dates.
                                ReminderActions.GetConvertedDates(repeatOptions, currentDate, cEvent.StartTime, cEvent.EndTime, convertedSDate, convertedEDate, False)

                                ' AndAlso binds tighter than OrElse, which gives three cases: both
                                ' dates set and currentDate inside the span, only the start set
                                ' and equal to currentDate, or only the end set and equal to
                                ' currentDate. For example, a projected Mon–Wed span matches on
                                ' Tuesday.
                                If convertedSDate.Year > 1900 AndAlso convertedEDate.Year > 1900 AndAlso convertedSDate.Date <= currentDate AndAlso convertedEDate.Date >= currentDate OrElse convertedSDate.Date = currentDate AndAlso convertedEDate.Year <= 1900 OrElse convertedEDate.Date = currentDate AndAlso convertedSDate.Year <= 1900 Then
                                    ret = True
                                End If

                                ' For option 4 the result is overridden: the event is shown only
                                ' when LeaveActions.Weekdays counts more than zero over the
                                ' projected span, even if the span test already matched.
                                If repeatOptions = 4 Then
                                    If LeaveActions.Weekdays(CalendarSettings, convertedSDate, convertedEDate, False, False, #1/1/1900#, #1/1/1900#) > 0 Then
                                        ret = True
                                    Else
                                        ret = False
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' A non-repeating ranged event uses the same three-case test on its
                        ' original times.
                        If cEvent.StartTime.Year > 1900 AndAlso cEvent.EndTime.Year > 1900 AndAlso cEvent.StartTime.Date <= currentDate AndAlso cEvent.EndTime.Date >= currentDate OrElse cEvent.StartTime.Date = currentDate AndAlso cEvent.EndTime.Year <= 1900 OrElse cEvent.EndTime.Date = currentDate AndAlso cEvent.StartTime.Year <= 1900 Then
                            ret = True
                        End If
                    End If
                Case Else
                    ' A reminder always matches on its own date. On any other date it can match
                    ' only through repetition.
                    If ConvertDate(cEvent.ReminderTime) <> ConvertDate(currentDate) Then
                        If cEvent.Repeat = "1" Then
                            If currentDate < cEvent.ReminderTime.Date Then
                                ret = False
                            Else
                                Dim rOption As Double
                                rOption = Val(cEvent.Repeat_option)
                                ' Options 1, 2 and 3 require the same weekday, the same day of the
                                ' month, or the same day and month respectively. A day that does
                                ' not exist in a given month produces no match there.
                                If rOption = 0 Then ' All days selected
                                    ret = True
                                ElseIf rOption = 1 Then ' if weeks only selected and if current day is of selected weekday
                                    If cEvent.ReminderTime.DayOfWeek = currentDate.DayOfWeek Then ret = True
                                ElseIf rOption = 2 Then
                                    If cEvent.ReminderTime.Day = currentDate.Day Then
                                        ret = True
                                    End If
                                ElseIf rOption = 3 Then
                                    If cEvent.ReminderTime.Day = currentDate.Day AndAlso cEvent.ReminderTime.Month = currentDate.Month Then
                                        ret = True
                                    End If
                                ElseIf rOption = 4 Then
                                    ' Option 4 matches when LeaveActions.Weekdays, using
                                    ' CalendarSettings, counts the single day as more than zero.
                                    If LeaveActions.Weekdays(CalendarSettings, currentDate, currentDate, False, False, #1/1/1900#, #1/1/1900#) > 0 Then
                                        ret = True
                                    Else
                                        ret = False
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ret = True
                    End If
            End Select

            If ret Then
                ' Rebasing SortTime onto the checked day lets events from different original dates
                ' sort by time of day. The seconds are set to zero.
                cEvent.SortTime = New DateTime(currentDate.Year, currentDate.Month, currentDate.Day, cEvent.SortTime.Hour, cEvent.SortTime.Minute, 0)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        ' An exception leaves ret False, so the event is hidden.
        Return ret
    End Function

    ''' <summary>
    ''' Reads the "calendar_user_settings" value, deserializes it and keeps its Calendar part. When
    ''' the value is empty, CalendarSettings keeps whatever it held before. The option-4 checks in
    ''' IsValidEvent use whatever this method last loaded.
    ''' </summary>
    Private Sub LoadLeaveSettings()
        Try
            Dim settings As New OTSettings
            Dim userSettings = settings.GetSettingValue(OTDB, "calendar_user_settings")

            If String.IsNullOrEmpty(userSettings) Then Exit Sub
            Dim leaveSettings = ToClassObject(Of UserLeaveSettings)(userSettings)
            CalendarSettings = leaveSettings.Calendar
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both bounds are inclusive. Because SetWeeklyStartEndDate stores midnight dates, comparing
    ''' them with today's date works day by day.
    ''' </summary>
    Private Function IsCurrentWeek(startTime As Date, endTime As Date) As Boolean
        Try
            Dim nowd = Now.Date
            If startTime <= nowd AndAlso nowd <= endTime Then
                Return True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Writes the page body's current HTML to the console.
    ''' </summary>
    Private Sub PrintCalendar()
        Console.WriteLine(webWeekCalendar.Document.Body.InnerHtml)
    End Sub

#End Region

#Region "Public Method"

    ''' <summary>
    ''' The new start is the day after the old end, which is the next Monday, and the new end is old
    ''' end + 7, the next Sunday. The start must be computed before _wcEndDate is overwritten. The
    ''' method then reloads with focus and refreshes the date box.
    ''' </summary>
    Public Sub GoNextWeek()
        Try
            _wcStartDate = DateAdd(DateInterval.Day, 1, _wcEndDate)
            _wcEndDate = DateAdd(DateInterval.Day, 7, _wcEndDate)
            LoadWeeklyEvents()
            SetDateToRomeBox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
