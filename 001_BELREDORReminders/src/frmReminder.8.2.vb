' Builds the HTML for the reminder form's weekly calendar view: day headers, event tiles, time
' cells, colour tints, descriptions and "finished" markers, plus week navigation and sort keys.
' Navigation moves _wcStartDate/_wcEndDate and then calls LoadWeeklyEvents. The Reminder overload
' of GetEventHtml normalizes a reminder and hands its fields to the long overload. The long
' overload works out the div id, sort key, edit permission, finished class and dates for repeating
' events, then fills one div template from the smaller helpers. Nearly every method catches and
' logs exceptions, so a function with no Return after its Catch yields Nothing or False on
' failure.
Imports DDay.iCal
Imports System.Text
Imports BELREDOR.Common
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.User
Imports BELREDOR.Plugin
Imports BELREDOR.Leave.Admin

Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List

    ''' <summary>
    ''' The end date is computed from the old start before the start moves back, so the order
    ''' matters. For example, with a start of Monday the 8th, the end becomes Sunday the 7th and the
    ''' start becomes Monday the 1st. Swapping the two lines would put the end eight days before the
    ''' old start.
    ''' </summary>
    Public Sub GoPreviousWeek()
        Try
            _wcEndDate = DateAdd(DateInterval.Day, -1, _wcStartDate)
            _wcStartDate = DateAdd(DateInterval.Day, -7, _wcStartDate)
            ' The events are reloaded for the new range first, and SetDateToRomeBox runs only
            ' after that reload.
            LoadWeeklyEvents(True)
            SetDateToRomeBox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the date part of dt is passed on, so any time of day is dropped before
    ''' SetWeeklyStartEndDate sets the week's start and end.
    ''' </summary>
    Public Sub OnWeeklyDateChange(dt As Date)
        Try
            SetWeeklyStartEndDate(dt.Date)
            LoadWeeklyEvents(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The day number is rendered separately in the dchip span. So a leading numeric token in the
    ''' formatted header is removed to avoid showing it twice: "5 Tuesday" becomes "Tuesday" with 5
    ''' in the chip.
    ''' </summary>
    Private Function GetEventHeaderHtml(dIndx As Short, dt As Date) As String
        Try
            Dim sDate As String = GetWeekHeaderDateFormat(dt, True)
            Dim ind As Integer = sDate.IndexOf(" "c)
            ' ind > 0 requires a space after at least one character, and IsNumeric limits the cut
            ' to a numeric first token; a header like "Mon 5" is left unchanged.
            If ind > 0 AndAlso IsNumeric(sDate.Substring(0, ind)) Then
                sDate = sDate.Substring(ind + 1)
            End If

            Dim isToday As String = String.Empty
            If dt.Date = Now.Date Then
                ' The leading space lets the value be appended directly to the event-header class
                ' attribute.
                isToday = " istoday"
            End If

            Return String.Format("<div id='day{0}' class='event-header{3}'><span class='dchip'>{2}</span>{1}</div>", dIndx, sDate, dt.Day, isToday)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' GetDetails overwrites Title on the caller's Reminder object, so the list entry itself is
    ''' changed, not a copy. Nothing in Repeat becomes empty and Nothing in ModuleID becomes 0, so
    ''' the later Repeat.Equals and ModuleID.Value calls don't throw on a missing value.
    ''' </summary>
    Private Function GetEventHtml(weekID As Short, currentDate As Date, cEvent As Reminder) As String
        Try

            cEvent.Title = GetDetails(cEvent, cEvent.Type)
            If cEvent.Repeat Is Nothing Then cEvent.Repeat = String.Empty
            If cEvent.ModuleID Is Nothing Then cEvent.ModuleID = 0

            ' An event counts as repeating only when Repeat is exactly "1"; any other text,
            ' including the empty default, means not repeating.
            Return GetEventHtml(weekID, currentDate, cEvent.ReminderID, cEvent.Type, cEvent.Title, cEvent.Details, _
                            cEvent.StartTime, cEvent.EndTime, cEvent.SortTime, cEvent.ModuleType, cEvent.Users, cEvent.Organizer, _
                            cEvent.CreatedBy, cEvent.Repeat.Equals("1"), cEvent.Repeat_option, cEvent.ProjectName, cEvent.IsAllDay, cEvent.TaskStatusID, _
                            cEvent.Duration, cEvent.ModuleID.Value, cEvent.UserRole, cEvent.RemoteServerID, cEvent.OriginatedBy, cEvent)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function GetEventHtml(weekID As Short, currentDate As Date, eventID As Long, eventType As Short, eventName As String, eventDescription As String, startTime As DateTime, endTime As DateTime, sortTime As DateTime, _
                              Optional moduleType As String = "", Optional reminderUsers As String = "", Optional organizer As Long = 0, Optional createdBy As Long = 0, Optional isRepeat As Boolean = False, _
                              Optional repeatOption As String = "", Optional projectName As String = "", Optional isAllDay As Boolean = False, Optional taskStatusID As Long = 0, Optional duration As Long = 0, _
                              Optional moduleID As Long = 0, Optional userRole As String = "", Optional remoteServerID As Long = 0, Optional originatedBy As Long = 0, Optional cEvent As Reminder = Nothing) As String
        Try

            ' A separate copy of the type is kept for the icon lookups only. It can be set to 0
            ' for events whose users are only the current user, while the real eventType still
            ' drives the div id, permission source, tint and finished checks.
            Dim orignalEventType As Short = eventType
            ' Only leaves keep their moduleID; every other branch resets it to 0. That matters
            ' later, because moduleID is passed as the completion/approval argument of the
            ' finished checks. Leaves are also forced out of all-day mode so GetEventTimeHtml can
            ' produce half-day captions for them.
            Select Case eventType
                Case EntityType.MEETINGS, EntityType.TODO_REMINDER, EntityType.PROJECT_TASKS
                    moduleID = 0
                Case EntityType.LEAVES
                    isAllDay = False
                Case Else
                    moduleID = 0
                    ' For the remaining types, an empty name falls back to the description so the
                    ' tile is not blank.
                    If String.IsNullOrEmpty(eventName) AndAlso Not String.IsNullOrEmpty(eventDescription) Then
                        eventName = eventDescription
                    End If
                    If Not String.IsNullOrEmpty(reminderUsers) AndAlso ContainsCurrentUserOnly(reminderUsers) Then
                        orignalEventType = 0 'careful to apply EmbedImage
                    End If

            End Select

            ' weekID is part of the id, so the same reminder rendered more than once in the week
            ' view gets distinct element ids. For example, meeting 42 with no remote server on
            ' weekID 3 becomes m_42_0_3.
            Dim eventDivID As String = GetEventDivID(weekID, eventID, eventType, remoteServerID)
            ' Both values are derived from sortTime and rendered as the edate and sorder
            ' attributes, which the client script uses to order tiles.
            Dim sDate As String = ConvertFullDateWithoutSecond(sortTime)
            Dim sOrder As String = GetSortOrder(sortTime)

            Dim lastModifiedBy As Long
            Dim isApprovalRequested As Boolean
            ' Only the Reminder overload supplies cEvent; other callers leave lastModifiedBy at 0
            ' and isApprovalRequested at False.
            If cEvent IsNot Nothing Then
                lastModifiedBy = cEvent.LastModifiedBy
                isApprovalRequested = cEvent.IsApprovalRequested
            End If

            If String.IsNullOrEmpty(moduleType) Then moduleType = String.Empty
            ' Name and description pass through ReplaceHtmlTags before they are inserted into the
            ' markup.
            eventName = ReplaceHtmlTags(eventName)
            eventDescription = ReplaceHtmlTags(eventDescription)
            Dim actionImage As String = HtmlHelper.EmbedImageToSourcePath(GetEventImage(orignalEventType, moduleType, moduleID), GetActionImageName(orignalEventType, moduleType, moduleID), True)

            Dim canEdit = HavePermissionToEdit(organizer, createdBy,
                                               ConvertTypeToSource(eventType),
                                               moduleID,
                                               userRole,
                                               originatedBy,
                                               "",
                                               lastModifiedBy,
                                               organizer,
                                               isApprovalRequested)

            ' This first check only marks events drawn on today's column; for any other date
            ' IsTodayFinishedEvent returns False and the fallback further down decides.
            Dim isFinishedClass As String = IIf(IsTodayFinishedEvent(eventID, eventType, currentDate, startTime, endTime, isRepeat, duration, moduleID), " finished", "")

            Dim cStartDate As Date
            Dim cEndDate As Date
            ' Repeating events, other than project tasks and leaves, have their dates projected
            ' onto currentDate by GetConvertedDates. A repeatOption that does not parse leaves
            ' repeatOpt at 0. With option 4, the converted dates are adopted only when
            ' CalendarSettings.Weekdays reports at least one weekday between them; otherwise the
            ' stored times stay.
            If isRepeat AndAlso eventType <> EntityType.PROJECT_TASKS AndAlso eventType <> EntityType.LEAVES Then
                Dim repeatOpt As Short
                Short.TryParse(repeatOption, repeatOpt)
                GetConvertedDates(repeatOpt, currentDate, startTime, endTime, cStartDate, cEndDate, True)

                If repeatOpt = 4 Then
                    If CalendarSettings.Weekdays(cStartDate, cEndDate) > 0 Then
                        startTime = cStartDate
                        endTime = cEndDate
                    End If

                Else
                    startTime = cStartDate
                    endTime = cEndDate
                End If

            End If

            Select Case eventType
                Case EntityType.TODO_REMINDER, EntityType.PROJECT_TASKS
                    ' For non-repeating events, cStartDate and cEndDate are still DateTime
                    ' defaults (year 1). So these two checks first fall back to the start date and
                    ' then to currentDate, leaving the end date on the rendered day.
                    If cEndDate.Year <= 1900 Then
                        cEndDate = cStartDate
                    End If

                    If cEndDate.Year <= 1900 Then
                        cEndDate = currentDate
                    End If

                    ' A repeating to-do whose converted end lies after today skips the
                    ' closed-status check. Every other to-do and project task is shown finished
                    ' when its status counts as closed.
                    If Not (isRepeat AndAlso eventType = EntityType.TODO_REMINDER AndAlso cEndDate.Date > Now.Date) Then
                        'if task is not finished so we have to check status for being closed
                        If IsTaskClosedStatus(eventType, taskStatusID) Then
                            isFinishedClass = "finished"
                        End If
                    End If

            End Select

            ' This is a fallback against the current moment when nothing marked the event yet.
            ' IsFinishedEvent always returns False for to-dos and project tasks, so for them only
            ' the status check above applies.
            If String.IsNullOrEmpty(isFinishedClass) Then
                isFinishedClass = IIf(IsFinishedEvent(eventID, eventType, Now, startTime, endTime, isRepeat, duration, moduleID), " finished", "")
            End If

            ' With both values left at their default of 0 this is True, so callers that omit
            ' organizer and createdBy render selfapproval as set.
            Dim selfApproval As Boolean = (createdBy = organizer)

            ' Placeholders map as follows: {0} time cell, {1} name, {2} id, {3} type (also the
            ' e{3} title class), {4} sort date, {5} icon, {6} div id, {7} weekID, {8} sort order,
            ' {9} module type, {10} edit permission, {11} finished class, {12} room name, {13}
            ' edit overlay, {14} description, {15} self-approval, {16} remote server id, {17}
            ' remote label and {18} tile tint. Click and double-click call selecteventandassign
            ' and openevent with this div.
            Return String.Format("<div id='{6}' onclick='selecteventandassign(this.id)' ondblclick='openevent(this, event)' wid='{7}' eid='{2}' rsid='{16}' etype='{3}' mtype='{9}' edate='{4}' sorder='{8}' permission='{10}' selfapproval='{15}' class='event {11}'><div class='time'>{0}</div><div class='iccell'><span class='ictile' style='background:{18}'><img src='{5}'/></span></div><div class='event-title e{3}'><span id='et{6}' class='event-name'><pre>{1}</pre></span>{12}{17}{13}{14}</div></div>",
                                 GetEventTimeCellHtml(GetEventTimeHtml(eventType, currentDate, startTime, endTime, isAllDay, duration)),
                                 eventName, eventID, eventType, sDate, actionImage, eventDivID, weekID, sOrder, moduleType, CBit(canEdit), isFinishedClass, GetRoomNameHtml(eventType, projectName, ""), GetEventMouseOverHtml(eventDivID),
                                 GetDescriptionHtml(eventType, eventDescription, currentDate, startTime, endTime), CBit(selfApproval), remoteServerID, GetRSHtml(remoteServerID), GetEventTypeTint(eventType))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The time text is split on any &lt;br&gt; form, case-insensitively, and blank pieces are
    ''' skipped. The first remaining piece gets class t1 and later ones t2, so "Start &lt;br/&gt;
    ''' 14:30" becomes a t1 span "Start" followed by a t2 span "14:30". If an exception occurs, the
    ''' input is returned unchanged.
    ''' </summary>
    Private Function GetEventTimeCellHtml(timeHtml As String) As String
        Try
            If String.IsNullOrEmpty(timeHtml) Then Return String.Empty
            Dim tokens = System.Text.RegularExpressions.Regex.Split(timeHtml, "<br\s*/?>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim html As New System.Text.StringBuilder
            Dim classname = "t1"
            For Each seg In tokens
                seg = seg.Trim() : If String.IsNullOrEmpty(seg) Then Continue For
                html.AppendFormat("<span class='{0}'>{1}</span>", classname, seg)
                classname = "t2"
            Next
            If html.Length = 0 Then Return String.Empty
            Return html.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
        Return timeHtml
    End Function

    ''' <summary>
    ''' Each type maps to an RGB triple rendered at 0.18 opacity as the icon tile background. To-dos
    ''' and project tasks share one colour, and unlisted types get the amber default.
    ''' </summary>
    Private Function GetEventTypeTint(eventType As Short) As String
        Try
            Dim rgb As String
            Select Case eventType
                Case EntityType.APPOINTMENTS : rgb = "79,193,255"
                Case EntityType.CALL_REMINDER : rgb = "156,220,254" 'use skyblue for CALLS
                Case EntityType.MEETINGS : rgb = "55,148,255"
                Case EntityType.TODO_REMINDER, EntityType.PROJECT_TASKS : rgb = "78,201,176"
                Case EntityType.LEAVES : rgb = "106,168,105"
                Case EntityType.BIRTHDAYS : rgb = "138,138,138"
                Case Else : rgb = "229,181,103"
            End Select

            Return String.Format("rgba({0},0.18)", rgb)
        Catch ex As Exception
            LogData(ex)
        End Try
        ' Only reached after an exception; it returns the same grey used for birthdays.
        Return "rgba(138,138,138,0.18)"
    End Function

    ''' <summary>
    ''' Returns an empty string for a missing element, a Nothing or DBNull attribute value, or any
    ''' exception, so callers never have to check for Nothing.
    ''' </summary>
    Private Function GetElementAttribute(el As mshtml.IHTMLElement, attrName As String) As String
        Try
            If el Is Nothing Then Return String.Empty
            Dim v = el.getAttribute(attrName, 0)
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return String.Empty
            Return v.ToString
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' The overlay icon calls editevent with the tile's div id, tying the edit action to the same
    ''' id built by GetEventDivID.
    ''' </summary>
    Private Function GetEventMouseOverHtml(dvID As String) As String
        Try
            Dim ex1 = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit1, "edit1.png", True)
            Dim html As New System.Text.StringBuilder
            html.Append("<div class='event-mouse-over'>")
            html.AppendFormat("<img src='{0}' onclick=""editevent('{1}', event)"">", ex1, dvID)
            html.Append("</div>")

            Return html.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' A description line is produced only for leaves; all other types show no description text
    ''' here. A "Till" note is added when the event spans several dates and the rendered day is not
    ''' its end date. For example, a leave from the 3rd to the 5th shows "Till" plus the 5th on the
    ''' 3rd and 4th, but not on the 5th.
    ''' </summary>
    Public Function GetDescriptionHtml(eventType As Short, description As String, currentDate As Date, startTime As Date, endTime As Date) As String
        Try
            Dim descHtml As String = String.Empty
            Dim tillMsgHtml As String = String.Empty

            If Not String.IsNullOrEmpty(description) Then
                Select Case eventType
                    Case EntityType.LEAVES
                        descHtml = String.Format("<br /><span class='description'>{0}</span>", description)

                End Select
            End If

            ' The year check keeps placeholder end dates of 1900 or earlier from producing a
            ' "Till" note.
            If endTime.Year > 1900 AndAlso DateDiff(DateInterval.Day, startTime.Date, endTime.Date) <> 0 _
                            AndAlso DateDiff(DateInterval.Day, currentDate.Date, endTime.Date) <> 0 Then
                tillMsgHtml = String.Format("<span class='tillmsg'>Till {0}</span>", ConvertExpandDisplayLeaveDate(endTime, False))
            End If

            descHtml = String.Format("{0}{1}", descHtml, tillMsgHtml)

            Return descHtml
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetRoomNameHtml(eventType As Short, projectName As String, Optional description As String = "") As String
        Try
            ' Nothing is rendered when there is no project name, or when it equals TaskKey.
            If String.IsNullOrEmpty(projectName) OrElse (Not String.IsNullOrEmpty(projectName) AndAlso TaskKey = projectName) Then Return String.Empty

            Dim html As String = String.Empty
            Dim text As String = String.Empty

            Dim nameClass As String = String.Empty
            Dim imgHtml As String = String.Empty

            ' Meetings and to-dos show a chat room name looked up from projectName; project tasks
            ' show the name itself with an icon and the ot-project-name class. Every other type
            ' yields an empty string.
            Select Case eventType
                Case EntityType.MEETINGS, EntityType.TODO_REMINDER
                    text = UserServices.GetChatRoomName(projectName)
                Case EntityType.PROJECT_TASKS
                    text = projectName
                    imgHtml = String.Format("<img src=""{0}"">", HtmlHelper.EmbedImageToSourcePath(My.Resources.ot_16_w, "ot_16_w.png", True))
                    nameClass = "ot-project-name"
            End Select

            If Not String.IsNullOrEmpty(text) Then
                text = ReplaceHtmlTags(text)
                html = String.Format("<span class='project-name {2}'>{1}{0}</span>", text, imgHtml, nameClass)
            End If

            Return html
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function

    Private Function GetRSHtml(Optional remoteServerID As Long = 0) As String
        Try

            ' The remote-server label appears only for events with a positive remote server id,
            ' and only when IsAllTab is true; the text goes through ChangeLanguageForText.
            If remoteServerID > 0 AndAlso IsAllTab() Then
                Return String.Format("<span class='project-name remote-server'>{0}</span>", ChangeLanguageForText("Remote Server"))
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Same prefix scheme as the weekID overload below but without the week suffix: meetings use
    ''' m_, all other types r_, then the event id and the remote server id.
    ''' </summary>
    Public Function GetEventDivID(eventID As Long, eventType As Short, Optional remoteServerID As Long = 0) As String
        Try
            Select Case eventType
                Case EntityType.MEETINGS
                    Return String.Format("m_{0}_{1}", eventID, remoteServerID)
                Case Else
                    Return String.Format("r_{0}_{1}", eventID, remoteServerID)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function GetEventDivID(weekID As Short, eventID As Long, eventType As Short, Optional remoteServerID As Long = 0) As String
        Try
            Select Case eventType
                Case EntityType.MEETINGS
                    Return String.Format("m_{0}_{1}_{2}", eventID, remoteServerID, weekID)
                Case Else
                    Return String.Format("r_{0}_{1}_{2}", eventID, remoteServerID, weekID)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Produces the raw time text that GetEventTimeCellHtml splits into spans. Times use the
    ''' invariant short time pattern HH:mm, and a clock of exactly 00:00 counts as no time and is
    ''' left blank.
    ''' </summary>
    Private Function GetEventTimeHtml(eventType As Short, currentDate As Date, startTime As DateTime, endTime As DateTime, _
                             Optional isAllDay As Boolean = False, Optional duration As Long = 0) As String
        Try

            'html for all day status
            If isAllDay Then
                Return "All"
            End If

            Dim shortDatePattern As String = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.ShortDatePattern
            Dim shortTimePattern As String = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.ShortTimePattern

            Dim htmlTime As String
            Dim sTime As String = String.Empty
            Dim eTime As String = String.Empty

            If startTime.Hour > 0 OrElse startTime.Minute > 0 Then sTime = startTime.ToString(shortTimePattern)
            If endTime.Hour > 0 OrElse endTime.Minute > 0 Then eTime = endTime.ToString(shortTimePattern)

            ' When ConvertFullDate renders start and end identically, only the start time is
            ' shown; otherwise both are shown, separated by a <br/>.
            If ConvertFullDate(startTime) = ConvertFullDate(endTime) Then
                htmlTime = sTime
            Else
                htmlTime = String.Format("{0} <br/> {1}", sTime, eTime)
            End If

            Dim isSingleDate As Boolean
            Dim halfDayCaption As String
            ' For leaves, a 1900 placeholder on either end is copied from the other end. Note that
            ' isSingleDate holds True when start and end fall on different dates.
            If eventType = EntityType.LEAVES Then
                If startTime.Year = 1900 Then
                    startTime = endTime
                End If

                If endTime.Year = 1900 Then
                    endTime = startTime
                End If

                isSingleDate = startTime.Date <> endTime.Date

                ' A half-day leave (duration 2) on one date is captioned by its start hour: 9
                ' gives "1st Half", any other non-zero hour gives "2nd Half", and hour 0 gives
                ' "All". The method returns early with that caption.
                Select Case duration
                    Case 2 'LeaveTime.Half_Day
                        If Not isSingleDate Then
                            htmlTime = "All"
                            If startTime.Hour > 0 Then
                                If startTime.Hour = 9 Then 'this with finishHour
                                    htmlTime = "1st Half"
                                Else
                                    htmlTime = "2nd Half"
                                End If
                            End If
                            Return htmlTime
                        End If
                End Select

            End If

            ' A multi-day event shows "Start" with its start time on its first day and "End" with
            ' its end time on its last day. It shows "All" on the days between, and also on the
            ' first or last day when that day's time is 00:00.
            If DateDiff(DateInterval.Day, startTime.Date, endTime.Date) <> 0 Then
                If DateDiff(DateInterval.Day, currentDate.Date, startTime.Date) = 0 Then
                    If Not String.IsNullOrEmpty(sTime) Then
                        htmlTime = String.Format("Start <br/> {0}", sTime)
                    Else
                        htmlTime = "All"
                    End If

                    ' A multi-date leave starting at hour 15 is captioned "2nd Half" on its first
                    ' day; any other start hour shows "All".
                    If eventType = EntityType.LEAVES Then
                        If isSingleDate Then
                            halfDayCaption = String.Empty
                            If startTime.Hour > 0 AndAlso startTime.Hour = 15 Then
                                halfDayCaption = "2nd Half"
                            End If

                            If Not String.IsNullOrEmpty(halfDayCaption) Then
                                htmlTime = halfDayCaption
                            Else
                                htmlTime = "All"
                            End If
                        End If
                    End If

                ElseIf DateDiff(DateInterval.Day, currentDate.Date, endTime.Date) = 0 Then
                    If Not String.IsNullOrEmpty(eTime) Then
                        htmlTime = String.Format("End <br/> {0}", eTime)
                    Else
                        htmlTime = "All"
                    End If

                    ' A multi-date leave ending at hour 9 is captioned "1st Half" on its last day;
                    ' any other end hour shows "All".
                    If eventType = EntityType.LEAVES Then
                        If isSingleDate Then ' start.date<>end.date
                            halfDayCaption = String.Empty
                            If endTime.Hour > 0 AndAlso endTime.Hour = 9 Then
                                'this with startHour
                                halfDayCaption = "1st Half"
                            End If

                            If Not String.IsNullOrEmpty(halfDayCaption) Then
                                htmlTime = halfDayCaption
                            Else
                                htmlTime = "All"
                            End If
                        End If
                    End If


                Else
                    htmlTime = "All"
                End If

            End If

            Return htmlTime

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The caller passes moduleID as percentageCompleted. Leaves are the only type whose moduleID
    ''' is not zeroed, so for a leave this value carries the approval status that IsLeaveFinished
    ''' checks.
    ''' </summary>
    Private Function IsTodayFinishedEvent(eventid As Long, eventType As Short, currentDate As Date, startTime As DateTime, endTime As DateTime, _
                                          isRepeat As Boolean, Optional duration As Long = 0, Optional percentageCompleted As Long = 0) As Boolean
        Try
            If currentDate.Date <> Now.Date Then Return False
            Select Case eventType
                Case EntityType.LEAVES
                    Return IsLeaveFinished(startTime, endTime, duration, percentageCompleted)
            End Select

            ' Repeating events other than meetings are moved onto currentDate, keeping only hour
            ' and minute. For example, a daily 09:00–09:30 reminder from last month becomes today
            ' 09:00–09:30 before comparing with Now.
            If isRepeat AndAlso eventType <> EntityType.MEETINGS Then
                startTime = New DateTime(currentDate.Year, currentDate.Month, currentDate.Day, startTime.Hour, startTime.Minute, 0)
                endTime = New DateTime(currentDate.Year, currentDate.Month, currentDate.Day, endTime.Hour, endTime.Minute, 0)
            End If

            ' The end time decides when it is a real date with a non-midnight clock. Without a
            ' real end date, the start time is used instead, again only when its clock is not
            ' midnight.
            If endTime.Year > 1900 Then
                If endTime.Hour > 0 OrElse endTime.Minute > 0 Then
                    If endTime < Now Then Return True
                End If

            ElseIf startTime.Year > 0 Then
                If startTime.Hour > 0 OrElse startTime.Minute > 0 Then
                    If startTime < Now Then
                        Return True
                    End If
                End If

            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Unlike IsTodayFinishedEvent, this one does not restrict to today and does not move repeating
    ''' events onto the current date; it compares the stored times with Now directly. Falling
    ''' through any branch returns False.
    ''' </summary>
    Private Function IsFinishedEvent(eventid As Long, eventType As Short, currentdate As Date, startTime As DateTime, endTime As DateTime, _
                                     isRepeat As Boolean, Optional duration As Long = 0, Optional percentageCompleted As Long = 0) As Boolean
        Try

            Select Case eventType
                Case EntityType.PROJECT_TASKS, EntityType.TODO_REMINDER
                    Return False
                Case EntityType.LEAVES
                    Return IsLeaveFinished(startTime, endTime, duration, percentageCompleted)
                Case Else
                    'all other events besides leaves and tasks
                    If endTime.Year > 1900 Then
                        If endTime.Hour > 0 OrElse endTime.Minute > 0 Then
                            If endTime < Now Then Return True

                        End If

                    ElseIf startTime.Year > 0 Then
                        If startTime.Hour > 0 OrElse startTime.Minute > 0 Then
                            If startTime < Now Then
                                If startTime.Date <= Now.Date Then
                                    Return True
                                End If

                            End If
                        End If

                    End If
            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function IsLeaveFinished(startTime As DateTime, endTime As DateTime, Optional duration As Long = 0, Optional percentageCompleted As Long = 0) As Boolean
        Try
            ' A 1900 placeholder end date is replaced by the start time, so a one-day leave is
            ' judged by its start.
            If endTime.Year = 1900 Then
                endTime = startTime
            End If

            ' An approved or system-approved full-day leave is finished once its end moment
            ' passes. A half-day leave is finished only after its end date is before today. A
            ' rejected leave always counts as finished, and any other status returns False.
            Select Case percentageCompleted
                Case LeaveApprovalStatus.Approved, LeaveApprovalStatus.SystemApproved
                    Select Case duration
                        Case LeaveTime.FullDay
                            'times are default
                            If endTime < Now Then Return True
                        Case LeaveTime.HalfDay
                            If endTime.Date < Now.Date Then
                                Return True
                            End If
                    End Select
                Case LeaveApprovalStatus.Rejected
                    Return True
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Puts the start clock onto currentDate, seconds dropped. On the end day of a multi-day event
    ''' it uses the end clock instead: an event from the 1st 10:00 to the 3rd 16:00 gives 16:00 when
    ''' currentDate is the 3rd.
    ''' </summary>
    Private Function GetEventTime(currentDate As Date, startTime As DateTime, endTime As DateTime) As DateTime
        Try
            Dim newTime As New DateTime(currentDate.Year, currentDate.Month, currentDate.Day, startTime.Hour, startTime.Minute, 0)
            If DateDiff(DateInterval.Day, startTime.Date, endTime.Date) <> 0 AndAlso DateDiff(DateInterval.Day, currentDate.Date, endTime.Date) = 0 Then
                'If div is for end date
                newTime = New DateTime(currentDate.Year, currentDate.Month, currentDate.Day, endTime.Hour, endTime.Minute, 0)
            End If

            Return newTime
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Changes the Reminder objects in the list in place. Events created by someone other than the
    ''' current user get the Chat sort groups, and the user's own events get the Calendar groups.
    ''' Events with 00:00 at both start and end move to the matching AllDay group.
    ''' </summary>
    Private Sub AssignEventSortOrder(eventDate As Date, cEventList As List(Of Reminder))
        Try
            'date sorting is done on coming cEventList
            'now set sort order for showing events on calendar, date time information are not so much modified
            'this sorting order is used in JS to sort event divs on same time & date
            Dim shortDatePattern As String = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.ShortDatePattern
            Dim shortTimePattern As String = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.ShortTimePattern
            Dim currentUserID As Long = UserServices.GetCurrentUserID()
            Dim showToChat As Boolean

            For Each cEvent In cEventList
                'sort order initialize
                showToChat = cEvent.CreatedBy <> currentUserID
                If showToChat Then
                    cEvent.SortOrder = EventSort.Chat
                Else
                    cEvent.SortOrder = EventSort.Calendar
                End If

                ' On the last day of a multi-day event, SortTime becomes that day at the end
                ' clock. For example, an event from the 1st 10:00 to the 3rd 16:00 sorts at 16:00
                ' on the 3rd, while on the 1st and 2nd SortTime is left as it came.
                If DateDiff(DateInterval.Day, cEvent.StartTime.Date, cEvent.EndTime.Date) <> 0 Then
                    If DateDiff(DateInterval.Day, eventDate.Date, cEvent.StartTime.Date) <> 0 _
                    AndAlso DateDiff(DateInterval.Day, eventDate.Date, cEvent.EndTime.Date) = 0 Then
                        'if the event for particular date is end date & multiple days duration of event
                        'checking for end date only
                        cEvent.SortTime = New DateTime(eventDate.Year, eventDate.Month, eventDate.Day, cEvent.EndTime.Hour, cEvent.EndTime.Minute, 0)
                    End If
                End If

                If cEvent.StartTime.Hour = 0 AndAlso cEvent.StartTime.Minute = 0 AndAlso cEvent.EndTime.Hour = 0 AndAlso cEvent.EndTime.Minute = 0 Then
                    'for sort all day events in starting
                    If showToChat Then
                        cEvent.SortOrder = EventSort.ChatAllDay
                    Else
                        cEvent.SortOrder = EventSort.CalendarAllDay
                    End If

                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
