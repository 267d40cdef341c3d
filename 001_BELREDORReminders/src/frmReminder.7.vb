' Builds and drives the weekly calendar shown in an embedded WebBrowser control. GetWeeklyViewHtml
' produces the static page shell. LoadWeeklyEvents fills it by calling page scripts through
' InvokeScript. The week is held in _wcStartDate and _wcEndDate, a Monday-to-Sunday range that
' SetWeeklyStartEndDate and GoNextWeek keep date-only, and every later step reads it. For each of
' the seven days, IsValidEvent decides whether an event falls on that day, and it also moves the
' event's SortTime onto that day so the day's list can be ordered before its HTML is generated.
Imports DDay.iCal
Imports System.IO
Imports System.Text
Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports BELREDOR.Common.Func
Imports BELREDOR.Leave.Admin
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports System.Linq
Imports System.Xml.Linq
Imports System.Text.RegularExpressions
Partial Public Class frmReminder
  Inherits BELREDOR.Plugin.List
#Region "Weekly Schedule"
  ''' <summary>
  ''' Marks the page body with the theme class through a page script, then appends one new
  ''' stylesheet holding the scrollbar CSS, with the dark-theme CSS placed in front when the dark
  ''' theme is on. It does nothing until the browser has a document, so it must run after the page
  ''' loads.
  ''' </summary>
  Private Sub AppendStyleSheet(wBrowser As WebBrowser)
    Try
      If wBrowser.Document Is Nothing Then Return
      Dim themeClass As String = String.Empty
      If Template.IS_DARK_THEME Then
        themeClass = "dark-theme"
      End If
      wBrowser.Document.InvokeScript("setbodyclassname", New String() {themeClass})
      Dim doc As mshtml.IHTMLDocument2 = DirectCast(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2)

      ' Passing the current stylesheet count as the index adds the new sheet last, so its rules
      ' win over earlier sheets of equal specificity.
      Dim style As Object = DirectCast(doc.createStyleSheet("", doc.styleSheets.length), mshtml.IHTMLStyleSheet2)
      Dim stl = HtmlHelper.GetWeekSlimScrollBarCSS
      If Template.IS_DARK_THEME Then
        stl = HtmlHelper.GetWeeklyDarkThemeCss & vbCrLf & stl
      End If
      style.cssText = stl
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  'set the weekly date range for the weekly calendar 
  Private Sub SetWeeklyStartEndDate(dt As DateTime)
    Try
      ' Dropping the time part matters because IsValidEvent compares the derived day dates
      ' directly with event dates.
      dt = dt.Date()
      ' Weeks run Monday to Sunday, but DayOfWeek counts Sunday as 0, so Sunday is handled apart
      ' and steps back six days to its Monday.
      If dt.DayOfWeek = DayOfWeek.Sunday Then
        _wcStartDate = DateAdd(DateInterval.Day, (6) * -1, dt)
      Else
        ' Other days step back (DayOfWeek - 1) days; for example, Wednesday (3) moves by -3 + 1 =
        ' -2 to reach Monday.
        _wcStartDate = DateAdd(DateInterval.Day, ((CInt(dt.DayOfWeek) * -1) + 1), dt)
      End If
      ' The end is always six days after the start, so the range covers exactly seven dates,
      ' Monday through Sunday.
      _wcEndDate = DateAdd(DateInterval.Day, 6, _wcStartDate.Date)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Returns the page shell: a toolbar whose images call back into the host through
  ''' window.external, a hidden day view, and a week view with seven weekday headers and an empty
  ''' event container that LoadWeeklyEvents fills later. It resets the stored week to the one
  ''' containing today. On any error it logs and returns Nothing.
  ''' </summary>
  Private Function GetWeeklyViewHtml() As String
    Try
      SetWeeklyStartEndDate(Now.Date)
      Dim arrowLeft12 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.arrow_l_12, "arrow_l_12.png", True)
      Dim arrowRight12 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.arrow_r_12, "arrow_r_12.png", True)
      Dim detailsImage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.details, "details.png", False)
      Dim detailsSelectedImage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.details_sel, "details_sel.png", False)
      Dim currentListImage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.list, "list.png", False)
      Dim currentListSelectedImage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.list_sel, "list_sel.png", False)
      Dim currentSmallIcons As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.small_icons, "small_icons.png", False)
      Dim currentSmallIconsSelected As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.small_icons_sel, "small_icons_sel.png", False)
      Dim leaveAdmin As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.leave_admin_new, "leave_admin_new.png", True)
      Dim leaveAdmin_b As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.leave_admin_new_b, "leave_admin_new_b.png", True)
      Dim leaveAdminOrange_b As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.leave_admin_new_o_b, "leave_admin_new_o_b.png", True)
      ' The loading image and its file name are chosen through the template helpers rather than
      ' fixed resources like the other images.
      Dim loading As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"), True)
      Dim yellowthumbsup As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.thumbs_up_fill_o, "thumbs_up_fill_o.png", False)


      ' The markup sits inside a CDATA section, so html.Value returns it as raw text with no XML
      ' escaping applied.
      Dim html As New XElement("html")

      html.Add(New XCData(vbLf & "<div class=""calendar-view"">
  <ul>
    <li>
      <img id=""img-weekview"" src=""" & currentListImage & """ title=""" & ChangeLanguageForText("Week View") & """ onclick='window.external.OpenWeekView();' onmouseover='changeimgonmouseover(this);' onmouseout='changeimgonmouseover(this);' mouseinimg=""/" & Path.GetFileName(currentListSelectedImage) & """ mouseoutimg=""/" & Path.GetFileName(currentListImage) & """ />
    </li>
    <li>
      <img id=""img-dayview"" src=""" & detailsImage & """ title=""" & ChangeLanguageForText("Day View") & """ onclick='window.external.OpenDayView();'onmouseover='changeimgonmouseover(this);' onmouseout='changeimgonmouseover(this);' mouseinimg=""/" & Path.GetFileName(detailsSelectedImage) & """ mouseoutimg=""/" & Path.GetFileName(detailsImage) & """ />
    </li>
    <li class=""month"">
      <img id=""img-monthview"" src=""" & currentSmallIcons & """ title=""" & ChangeLanguageForText("Month View") & "..."" onclick='window.external.OpenMonthView();' onmouseover='changeimgonmouseover(this);' onmouseout='changeimgonmouseover(this);' mouseinimg=""/" & Path.GetFileName(currentSmallIconsSelected) & """ mouseoutimg=""/" & Path.GetFileName(currentSmallIcons) & """ />
    </li>
    <li id='lileaveapprove'>
      <img src=""" & yellowthumbsup & """ title=""" & ChangeLanguageForText("Leaves to approve") & "..."" onclick='window.external.OpenLeavesToApprove();' />
    </li>
    <li id=""liloading"" class=""loading"">
      <img src=""" & loading & """ />
    </li>
  </ul>
</div>
<div class=""day-view"" >
  <div class=""calendar"">
    <span class=""prev"" onclick=""previousday()""><img src=""" & arrowLeft12 & """ /></span>
    <span class=""next"" onclick=""nextday()""><img src=""" & arrowRight12 & """ /></span>
    <div class=""week-header"">
      <span class=""weektitle"" id=""daytitle"" onchange=""onchangeweektitle(this);"">16 Nov 2020</span>
      <input type=""text"" id=""txtdaycalendar"" class=""week-calendar-tbox middle no-delay"" onchange=""ondatechange(this);"" style='display:none;' />
    </div>
  </div>
</div>
<div class=""week-view"">
  <div class=""calendar"">
	  <span class=""prev"" onclick=""previousweek()""><img src=""" & arrowLeft12 & """ /></span>
	  <span class=""next"" onclick=""nextweek()""><img src=""" & arrowRight12 & """ /></span>
    <div class=""week-header"">
      <span class=""weektitle"" id=""weektitle""></span>
      <input type=""text"" id=""txtweekcalendar"" class=""week-calendar-tbox middle no-delay""  onchange=""ondatechange(this);"" />
	  </div>
    <ul class=""week-day week-day-max"">
		  <li onclick=""javascript: focustoday('day0')"">Mon<span class=""dot""></span></li>
		  <li onclick=""javascript: focustoday('day1')"">Tue<span class=""dot""></span></li>
		  <li onclick=""javascript: focustoday('day2')"">Wed<span class=""dot""></span></li>
		  <li onclick=""javascript: focustoday('day3')"">Thu<span class=""dot""></span></li>
		  <li onclick=""javascript: focustoday('day4')"">Fri<span class=""dot""></span></li>
		  <li onclick=""javascript: focustoday('day5')"">Sat<span class=""dot""></span></li>
		  <li onclick=""javascript: focustoday('day6')"">Sun<span class=""dot""></span></li>
	  </ul>
	  <ul class=""week-day week-day-small"">
		  <li onclick=""javascript: focustoday('day0')"">M<span class=""dot""></span></li>
		  <li onclick=""javascript: focustoday('day1')"">T<span class=""dot""></span></li>
		  <li onclick=""javascript: focustoday('day2')"">W<span class=""dot""></span></li>
		  <li onclick=""javascript: focustoday('day3')"">T<span class=""dot""></span></li>
		  <li onclick=""javascript: focustoday('day4')"">F<span class=""dot""></span></li>
		  <li onclick=""javascript: focustoday('day5')"">S<span class=""dot""></span></li>
		  <li onclick=""javascript: focustoday('day6')"">S<span class=""dot""></span></li>
	  </ul>
  </div>
  <div id=""event-holder"">
    <div id=""event-container"">
    </div>
  </div>
</div>
														 "))

      Return html.Value

    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  Private Function GetAddEventHtml() As String
    Try
      Dim bluepaper As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.add2_blue, "add2_blue.png", True)
      Dim yellowpaper As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.add2, "add2.png", True)
      ' Format slot {0} is the default image and {1} is the hover image; the mouse-out and
      ' mouse-over handlers swap between them.
      Return String.Format("<div title='{2} Ctrl+R+N' class='add-task-icon' onclick='javascript: window.external.OpenNewMeeting();'><img  onmouseout ='javascript:mouseoveroutimage(this,""{0}"");'  onmouseover='javascript:mouseoveroutimage(this,""{1}"");' src=""{0}""/></div>", yellowpaper, bluepaper, ChangeLanguageForText("New Event"))
    Catch ex As Exception
      LogData(ex)
    End Try

  End Function

  ''' <summary>
  ''' Joins two short dates with a dash; neither part includes the weekday or a relative label.
  ''' </summary>
  Private Function GetWeekHeader(startDate As DateTime, endDate As Date) As String
    Try
      Return $"{GetWeekHeaderDateFormat(startDate)} - {GetWeekHeaderDateFormat(endDate)}"
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Without needFullDate, a date in the current year gives "dd MMM" and any other year adds the
  ''' year. With needFullDate, the result always has year and weekday, and it gains a relative label
  ''' when the date is within one day of today.
  ''' </summary>
  Private Function GetWeekHeaderDateFormat(dt As DateTime, Optional needFullDate As Boolean = False) As String
    Try

      If Not needFullDate Then
        If dt.Year = Now.Year Then
          Return dt.ToString("dd MMM")
        End If
      End If
      If needFullDate Then
        Dim dayname As String = String.Empty
        ' daysDiff is today minus dt, so after adding 1 the cases work out as follows: 1 means dt
        ' is today, 2 means yesterday, and 0 means tomorrow. Any other distance gets no label.
        Dim daysDiff = DateDiff(DateInterval.Day, dt.Date, Now.Date)
        Select Case daysDiff + 1
          Case 1
            dayname = " (Today)"
          Case 2
            dayname = " (Yesterday)"
          Case 0
            dayname = " (Tomorrow)"
        End Select
        Return dt.ToString("dd MMM yyyy, ddd") & dayname
      Else
        Return dt.ToString("dd MMM yyyy")

      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function
  ''' <summary>
  ''' Needs _wcStartDate and _wcEndDate already set and the week page already loaded, since it ends
  ''' with several InvokeScript calls on webWeekCalendar.Document.
  ''' </summary>
  Private Sub LoadWeeklyEvents(Optional withFocus As Boolean = True)
    Try
      Dim weekinfo As New StringBuilder
      Dim daylabelinfo As String
      Dim weekeventsinfo As New StringBuilder
      Dim activeGroup As Short = -1
      Dim previousinfo As String = String.Empty
      ' When the shown week contains today, a control for showing finished events is added, and
      ' past day groups are hidden instead of only being marked finished.
      Dim isThisWeek As Boolean = IsCurrentWeek(_wcStartDate, _wcEndDate)
      Dim roomUsers = ReminderActions.GetRoomUsers(TaskMode, TaskKey)

      ' Events are fetched once for the whole range and then filtered again for each day, so one
      ' event can appear under several days.
      Dim myevents As List(Of OMDB.DTO.Reminder) = GetCalendarEvents(_wcStartDate, _wcEndDate)
      Dim currentdate As DateTime = Now
      Dim tempdate = currentdate.Date
      Dim tempeventList As List(Of OMDB.DTO.Reminder)
      Dim eventHtml As String

      If isThisWeek Then
        previousinfo = GetPreviousHtml()
      End If

      For k As Int16 = 0 To 6
        tempdate = DateAdd(DateInterval.Day, k, _wcStartDate)

        daylabelinfo = GetEventHeaderHtml(k, tempdate)
        tempeventList = New List(Of OMDB.DTO.Reminder)
        ' IsValidEvent rewrites cEvent.SortTime onto tempdate. The day's HTML is therefore built
        ' inside this same pass, before the next day's check overwrites that shared value.
        For Each cEvent In myevents
          If IsValidEvent(tempdate, cEvent, roomUsers) Then
            tempeventList.Add(cEvent)
          End If
        Next

        If tempeventList.Count > 0 Then
          If activeGroup = -1 Then
            If tempdate.Date >= Now.Date Then
              activeGroup = k
            End If
          End If
          AssignEventSortOrder(tempdate, tempeventList) 'calling just to assign the sortOrder 
          ' Events are ordered first by the SortOrder set just above, then by time of day.
          ' SortTime now carries tempdate's date, so only hour and minute decide ties.
          tempeventList = tempeventList.OrderBy(Function(e) e.SortOrder).ThenBy(Of DateTime)(Function(ee) ee.SortTime).ToList()
          For Each cEvent In tempeventList
            Dim eventHtmlResult = GetEventHtml(k, tempdate, cEvent)
            weekeventsinfo.Append(eventHtmlResult)
          Next
        End If
        ' Every day gets a wrapper div whose id is eg0 to eg6, even when empty, so the page can
        ' address groups by index. For days before today, the class gets "finished", plus "hide"
        ' when viewing the current week.
        weekinfo.AppendFormat("<div id='eg{0}' class='event-group {1}'>", k, IIf(tempdate.Date < Now.Date, IIf(isThisWeek, " hide ", "") & "finished", ""))
        ' The day label is written only when that day has at least one event.
        If weekeventsinfo.Length > 0 Then
          weekinfo.Append(daylabelinfo)
          weekinfo.Append(weekeventsinfo.ToString)
        End If
        weekinfo.Append("</div>")
        daylabelinfo = String.Empty
        weekeventsinfo.Clear()
        tempeventList = Nothing
      Next

      ' The previous-events control goes first, then the seven groups, then the add-event button,
      ' all in a single script call.
      webWeekCalendar.Document.InvokeScript("addmyevents", New String() {previousinfo + weekinfo.ToString() + GetAddEventHtml()})
      webWeekCalendar.Document.InvokeScript("updateweekheader", New String() {GetWeekHeader(_wcStartDate, _wcEndDate)})
      Dim activedayindex As Integer = -1
      ' activedayindex is today's offset from Monday, from 0 to 6, and -1 when today lies outside
      ' the shown week. For example, if today is the Thursday of this week, the index is 3.
      If Now.Date >= _wcStartDate.Date AndAlso Now.Date <= _wcEndDate.Date Then
        activedayindex = DateDiff(DateInterval.Day, _wcStartDate.Date, Now.Date)
      End If
      webWeekCalendar.Document.InvokeScript("updateweekdays", New String() {activedayindex.ToString()})

      If isThisWeek Then
        webWeekCalendar.Document.InvokeScript("checkpasteventsexists")
      End If
      SelectActiveRow(myevents)
      If withFocus Then OnFocusList()
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Asks the page script to move focus to the page body; errors are only logged.
  ''' </summary>
  Private Sub focusbodyinterval()
    Try
      webWeekCalendar.Document.InvokeScript("focusbody")
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Sends the week's start date, in the display format from TaskActions, to the page's date text
  ''' box.
  ''' </summary>
  Private Sub SetDateToRomeBox()
    Try
      Dim sdate = TaskActions.DisplayRomeDateOnlyFormat(_wcStartDate)
      webWeekCalendar.Document.InvokeScript("setdatetbox", New String() {sdate})
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Builds the clickable image that reveals finished events. LoadWeeklyEvents places it only when
  ''' the shown week contains today.
  ''' </summary>
  Private Function GetPreviousHtml() As String
    Try
      Dim previous_17 As String = PHost.GetEmbedImageToSourcePath("more2_18", "more2_18_g", "more2_18.png", "more2_18_g.png")
      Dim sb As New StringBuilder
      sb.Append("<div class='previous_message' id='prevmsg' onclick='showpastevents(this);'>")
      sb.AppendFormat("<img title='{1}' class='info' src='{0}' />", previous_17, ChangeLanguageForText("Show Finished Events"))
      sb.Append("</div>")
      Return sb.ToString
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Decides whether an event occurs on currentDate, which is expected to have no time part. When
  ''' it does, SortTime is moved to that day, keeping hour and minute with seconds at zero; for
  ''' example, 14:30 checked for Wednesday becomes Wednesday 14:30. It returns False when the
  ''' project check fails, and also after logging any error.
  ''' </summary>
  Public Function IsValidEvent(currentDate As DateTime, cEvent As OMDB.DTO.Reminder, Optional roomUsers As Long() = Nothing) As Boolean
    Try
      Dim type As Int16 = Val(cEvent.Type)
      If ReminderActions.IsValidProject(TaskMode, TaskKey, type, cEvent.ProjectName, cEvent.Organizer, cEvent.CreatedBy, roomUsers) = False Then
        Return False
      End If
      Dim b As Boolean
      Select Case type
        Case ReminderType.Meeting, ReminderType.Task, ReminderType.OwnTask, ReminderType.Leave
          ' For these types, an event whose task status counts as on hold is never shown, whatever
          ' its dates.
          If ReminderActions.IsTaskHoldStatus(_taskStatusList, type, cEvent.TaskStatusID, cEvent.RemoteServerID) Then
            Return False
          End If
          ' A repeating event never shows on days before both its start date and its end date.
          If cEvent.Repeat.Equals("1") Then
            If currentDate < cEvent.StartTime.Date AndAlso currentDate < cEvent.EndTime.Date Then
              b = False
            Else
              ' Repeat option 0 shows the event on every day from that point on. The other options
              ' first map the stored start and end onto the occurrence around currentDate.
              Dim repeat_option As Short = Val(cEvent.Repeat_option)
              If repeat_option = 0 Then
                b = True
              Else
                Dim startDate As Date
                Dim endDate As Date
                ReminderActions.GetConvertedDates(repeat_option, currentDate, cEvent.StartTime, cEvent.EndTime, startDate, endDate, False)

                ' A year of 1900 or earlier means the date is unset. With both dates set, the day
                ' must fall inside the span; with only one set, the day must equal that one date.
                If startDate.Year > 1900 AndAlso endDate.Year > 1900 AndAlso startDate.Date <= currentDate AndAlso endDate.Date >= currentDate Then
                  b = True
                ElseIf (startDate.Date = currentDate AndAlso endDate.Year <= 1900) OrElse (endDate.Date = currentDate AndAlso startDate.Year <= 1900) Then
                  b = True
                End If
                ' For option 4 the earlier range result is overwritten: the event shows only if
                ' LeaveActions.Weekdays, using CalendarSettings, counts at least one day in the
                ' converted range.
                If repeat_option = 4 Then
                  Dim cnt = Plugin.LeaveActions.Weekdays(CalendarSettings, startDate, endDate, False, False, #1/1/1900#, #1/1/1900#)
                  If cnt > 0 Then
                    b = True
                  Else
                    b = False
                  End If
                End If

              End If
            End If
          Else
            ' Non-repeating events use the same rule on their own start and end times: with both
            ' set, the span must cover the day; with only one set, the day must match it.
            If (cEvent.StartTime.Year > 1900 AndAlso cEvent.EndTime.Year > 1900 AndAlso cEvent.StartTime.Date <= currentDate AndAlso cEvent.EndTime.Date >= currentDate) OrElse
              (cEvent.StartTime.Date = currentDate AndAlso cEvent.EndTime.Year <= 1900) OrElse (cEvent.EndTime.Date = currentDate AndAlso cEvent.StartTime.Year <= 1900) Then
              b = True
            End If
          End If
          Exit Select
        Case Else
          ' Other types are timed by ReminderTime alone. A match on the same day always shows
          ' them; otherwise only a repeating reminder can show, and only on or after its first
          ' date.
          If ConvertDate(cEvent.ReminderTime) <> ConvertDate(currentDate) Then
            If cEvent.Repeat = "1" Then
              If currentDate < cEvent.ReminderTime.Date Then
                b = False
              Else
                ' Option 1 matches the weekday, 2 the day of the month, 3 the day and month, and 4
                ' depends on whether Weekdays counts currentDate itself.
                Select Case Val(cEvent.Repeat_option)
                  Case 0
                    b = True
                  Case 1
                    If cEvent.ReminderTime.DayOfWeek = currentDate.DayOfWeek Then b = True
                  Case 2
                    If cEvent.ReminderTime.Day = currentDate.Day Then b = True
                  Case 3
                    If cEvent.ReminderTime.Day = currentDate.Day AndAlso cEvent.ReminderTime.Month = currentDate.Month Then b = True
                  Case 4
                    Dim cnt = Plugin.LeaveActions.Weekdays(CalendarSettings, currentDate, currentDate, False, False, #1/1/1900#, #1/1/1900#)
                    If cnt > 0 Then
                      b = True
                    Else
                      b = False
                    End If
                End Select
              End If
            End If
          Else
            b = True
          End If

          Exit Select
      End Select
      If b Then
        cEvent.SortTime = New DateTime(currentDate.Year, currentDate.Month, currentDate.Day, cEvent.SortTime.Hour, cEvent.SortTime.Minute, 0)
      End If
      Return b

    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Loads the user's calendar settings that the Weekdays counts in IsValidEvent depend on. When
  ''' the stored value is empty, CalendarSettings keeps whatever it already held.
  ''' </summary>
  Private Sub LoadLeaveSettings()
    Try
      Dim value = New OTSettings().GetSettingValue(OTDB, "calendar_user_settings")
      If String.IsNullOrEmpty(value) Then Return
      Dim settings = ToClassObject(Of UserLeaveSettings)(value)
      CalendarSettings = settings.Calendar

    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' The check is inclusive at both ends and compares against today's date at midnight. It returns
  ''' False after logging an error.
  ''' </summary>
  Private Function IsCurrentWeek(startTime As DateTime, endTime As DateTime) As Boolean
    Try
      Dim nowDate As DateTime = Now.Date
      If startTime <= nowDate AndAlso nowDate <= endTime Then
        Return True
      End If

    Catch ex As Exception
      LogData(ex)
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Writes the rendered calendar body to the console.
  ''' </summary>
  Private Sub PrintCalendar()
    Console.WriteLine(webWeekCalendar.Document.Body.InnerHtml)
  End Sub

  Sub GoNextWeek()
    Try
      ' Both bounds move forward one week from the old end. For example, an end on Sunday the 22nd
      ' gives Monday the 23rd to Sunday the 29th, and the stored dates stay without a time part.
      _wcStartDate = DateAdd(DateInterval.Day, 1, _wcEndDate)
      _wcEndDate = DateAdd(DateInterval.Day, 7, _wcEndDate)
      ' Events are reloaded before the date box is updated, so the box shows the new week's start
      ' date.
      LoadWeeklyEvents()
      SetDateToRomeBox()
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
#End Region
End Class
