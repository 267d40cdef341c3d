' Builds the HTML for the weekly calendar view: a header per day and one event block per reminder,
' meeting, task or leave shown on that day. The public navigation handlers shift or reset the week
' range, then reload the week, and each event block is assembled by the detailed GetEventHtml
' overload from smaller helpers for the time cell, icon tint, room or project label, description
' and remote-server tag. "Finished" styling comes from two checks: IsTodayFinishedEvent for
' today's column, and IsFinishedEvent as a fallback with repeat occurrences already moved to the
' viewed day. Errors are logged through LogData and not rethrown.
#Region "Imports"

Imports OMDB
Imports BELREDOR
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Common.Func
Imports BELREDOR.Plugin

Imports System.Text
Imports System.Text.RegularExpressions
Imports mshtml

#End Region

Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List

#Region "Weekly Calendar Events"

    ''' <summary>
    ''' Steps back one week. The new end date must be computed from the old start before the start
    ''' is moved: if the week starts on day 8, the end becomes day 7 and the start becomes day 1.
    ''' The week is then reloaded and the date box is synced.
    ''' </summary>
    Public Sub GoPreviousWeek()
        Try
            _wcEndDate = DateAdd(DateInterval.Day, -1, _wcStartDate)
            _wcStartDate = DateAdd(DateInterval.Day, -7, _wcStartDate)
            LoadWeeklyEvents(True)
            SetDateToRomeBox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Drops the time of day before the week bounds are derived, so any moment on a day selects the
    ''' same week, and then reloads the events.
    ''' </summary>
    Public Sub OnWeeklyDateChange(ByVal dt As DateTime)
        Try
            SetWeeklyStartEndDate(dt.Date)
            LoadWeeklyEvents(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the day column header. dIndx becomes the element id suffix, and the day number goes
    ''' into the dchip span.
    ''' </summary>
    Private Function GetEventHeaderHtml(ByVal dIndx As Short, ByVal dt As DateTime) As String
        Try
            Dim sHeader As String = GetWeekHeaderDateFormat(dt, True)

            ' If the formatted header starts with a numeric token, that token is removed because
            ' the chip already shows dt.Day. For example, "12 Mon" becomes "Mon". A header with no
            ' space, or with a non-numeric first word, is kept whole.
            Dim spaceIndex As Integer = sHeader.IndexOf(" "c)
            If spaceIndex > 0 AndAlso IsNumeric(sHeader.Substring(0, spaceIndex)) Then
                sHeader = sHeader.Substring(spaceIndex + 1)
            End If

            Dim sToday As String = String.Empty
            If dt.Date = Now.Date Then
                sToday = " istoday"
            End If

            ' The istoday class is added only when dt falls on the machine's current date.
            Return String.Format("<div id='day{0}' class='event-header{3}'><span class='dchip'>{2}</span>{1}</div>", dIndx, sHeader, dt.Day, sToday)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Flattens a Reminder into the detailed overload. It changes the object in place: Title is
    ''' overwritten with the GetDetails result, a null Repeat becomes empty, and a missing ModuleID
    ''' becomes 0. That way Repeat.Equals("1") and ModuleID.Value below cannot fail on nulls.
    ''' </summary>
    Private Function GetEventHtml(ByVal weekID As Short,
                                  ByVal currentDate As DateTime,
                                  ByVal cEvent As Reminder) As String
        Try
            cEvent.Title = GetDetails(cEvent, cEvent.Type)
            If cEvent.Repeat Is Nothing Then
                cEvent.Repeat = String.Empty
            End If
            If Not cEvent.ModuleID.HasValue Then
                cEvent.ModuleID = 0
            End If

            Return GetEventHtml(weekID, currentDate,
                                cEvent.ReminderID, CShort(cEvent.Type), cEvent.Title, cEvent.Details,
                                cEvent.StartTime, cEvent.EndTime, cEvent.SortTime, cEvent.ModuleType,
                                cEvent.Users, cEvent.Organizer, cEvent.CreatedBy, cEvent.Repeat.Equals("1"),
                                cEvent.Repeat_option, cEvent.ProjectName, cEvent.IsAllDay,
                                cEvent.TaskStatusID, cEvent.Duration, cEvent.ModuleID.Value,
                                cEvent.UserRole, cEvent.RemoteServerID, cEvent.OriginatedBy, cEvent)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Produces one event block for the day currentDate. Parameters are adjusted per type, repeat
    ''' occurrences are moved to the viewed day, the finished mark is decided, and everything is
    ''' formatted into the clickable div that the page scripts use through its attributes.
    ''' </summary>
    Private Function GetEventHtml(ByVal weekID As Short,
                                  ByVal currentDate As DateTime,
                                  ByVal eventID As Long, ByVal eventType As Short,
                                  ByVal eventName As String, ByVal eventDescription As String,
                                  ByVal startTime As DateTime,
                                  ByVal endTime As DateTime, ByVal sortTime As DateTime,
                                  Optional ByVal moduleType As String = "",
                                  Optional ByVal reminderUsers As String = "",
                                  Optional ByVal organizer As Long = 0,
                                  Optional ByVal createdBy As Long = 0,
                                  Optional ByVal isRepeat As Boolean = False,
                                  Optional ByVal repeatOption As String = "",
                                  Optional ByVal projectName As String = "",
                                  Optional ByVal isAllDay As Boolean = False,
                                  Optional ByVal taskStatusID As Long = 0,
                                  Optional ByVal duration As Long = 0,
                                  Optional ByVal moduleID As Long = 0,
                                  Optional ByVal userRole As String = "",
                                  Optional ByVal remoteServerID As Long = 0,
                                  Optional originatedBy As Long = 0,
                                  Optional cEvent As Reminder = Nothing) As String
        Try

            ' eType is a separate copy because it is used only to choose the icon, while eventType
            ' still drives ids, permissions, timing and the etype attribute.
            Dim eType As Short = eventType
            Select Case eventType
                Case ReminderType.Meeting, ReminderType.Task, ReminderType.OwnTask
                    ' Every type except Leave has its moduleID cleared. Leave keeps it because it
                    ' is later passed in the percentageCompleted position of the finished checks.
                    moduleID = 0
                Case ReminderType.Leave
                    ' Leave is never drawn as all-day here, so GetEventTimeHtml can show half-day
                    ' or start/end text instead of "All".
                    isAllDay = False
                Case Else
                    moduleID = 0
                    ' For other types an empty name falls back to the description. When the user
                    ' list holds only the current user, eType becomes 0, which changes only the
                    ' icon.
                    If String.IsNullOrEmpty(eventName) AndAlso Not String.IsNullOrEmpty(eventDescription) Then
                        eventName = eventDescription
                    End If
                    If Not String.IsNullOrEmpty(reminderUsers) Then
                        If ContainsCurrentUserOnly(reminderUsers) Then
                            eType = 0
                        End If
                    End If
            End Select

            Dim dvID As String = GetEventDivID(weekID, eventID, eventType, remoteServerID)
            Dim eventDate As String = ConvertFullDateWithoutSecond(sortTime)
            Dim sortOrder As String = GetSortOrder(sortTime)

            ' Assigning Nothing gives 0 and False here. These defaults are used when no Reminder
            ' object was passed.
            Dim rLastModifiedBy As Long = Nothing
            Dim isApprovalRequested As Boolean = False
            Dim hasEditPermission As Boolean = Nothing
            Dim convertedStartTime As DateTime
            Dim convertedEndTime As DateTime

            If cEvent IsNot Nothing Then
                rLastModifiedBy = cEvent.LastModifiedBy
                isApprovalRequested = cEvent.IsApprovalRequested
            End If

            If String.IsNullOrEmpty(moduleType) Then
                moduleType = String.Empty
            End If

            ' Name and description are passed through ReplaceHtmlTags before they are inserted
            ' into the markup below.
            eventName = ReplaceHtmlTags(eventName)
            eventDescription = ReplaceHtmlTags(eventDescription)

            Dim imgSource As String = EmbedImageToSourcePath(GetEventImage(eType, moduleType, CShort(moduleID)),
                                            GetActionImageName(eType, moduleType, moduleID), True)

            ' Edit permission decides the permission attribute. organizer is passed twice, as both
            ' owner and organizer arguments.
            hasEditPermission = HavePermissionToEdit(organizer, createdBy, ConvertTypeToSource(eventType),
                                                         CShort(moduleID), userRole, originatedBy, "",
                                                         rLastModifiedBy, organizer, isApprovalRequested)

            ' This first check uses the stored start and end before any repeat conversion, and it
            ' only applies when currentDate is today.
            Dim eMark As String = CStr(
                    IIf(IsTodayFinishedEvent(eventID, eventType, currentDate, startTime,
                                                 endTime, isRepeat, duration, moduleID),
                                                 " finished", ""))

            ' For repeating events other than OwnTask and Leave, the occurrence's times on
            ' currentDate replace the stored ones. A repeatOption that fails to parse leaves
            ' repeatType at 0.
            If isRepeat AndAlso eventType <> ReminderType.OwnTask AndAlso eventType <> ReminderType.Leave Then
                Dim repeatType As Short
                Short.TryParse(repeatOption, repeatType)
                GetConvertedDates(repeatType, currentDate, startTime, endTime, convertedStartTime, convertedEndTime, True)
                ' For WorkingDays repeats, the converted times are adopted only when
                ' LeaveActions.Weekdays counts at least one working day in the converted span.
                ' Otherwise the original times are kept.
                If repeatType = RepeatOptions.WorkingDays Then
                    If LeaveActions.Weekdays(CalendarSettings, convertedStartTime, convertedEndTime, False, False, #1/1/1900#, #1/1/1900#) > 0 Then
                        startTime = convertedStartTime
                        endTime = convertedEndTime
                    End If
                Else
                    startTime = convertedStartTime
                    endTime = convertedEndTime
                End If
            End If

            Select Case eventType
                Case ReminderType.Task, ReminderType.OwnTask
                    ' The task end falls back in order: converted end, then converted start, then
                    ' the viewed day. A year of 1900 or less means the value was never set,
                    ' including when no repeat conversion ran.
                    If convertedEndTime.Year <= 1900 Then
                        convertedEndTime = convertedStartTime
                    End If
                    If convertedEndTime.Year <= 1900 Then
                        convertedEndTime = currentDate
                    End If
                    ' A closed status marks the task finished when it does not repeat, when it is
                    ' an OwnTask, or when this occurrence's end date is today or earlier. Future
                    ' occurrences of a repeating Task stay unmarked.
                    If Not isRepeat OrElse eventType <> ReminderType.Task OrElse convertedEndTime.Date <= Now.Date Then
                        If IsTaskClosedStatus(eventType, taskStatusID) Then
                            eMark = "finished"
                        End If
                    End If
            End Select

            ' Only if nothing marked it yet is the general check used, against Now and with the
            ' possibly converted times. For Task and OwnTask this check always returns False.
            If String.IsNullOrEmpty(eMark) Then
                eMark = CStr(IIf(IsFinishedEvent(eventID, eventType, Now, startTime, endTime, isRepeat, duration, moduleID),
                                 " finished", ""))
            End If

            ' selfapproval is 1 when the creator is also the organizer.
            Dim isAssignerAndOrganizerSame As Boolean = (createdBy = organizer)
            ' Placeholder order matters: {6} is both the div id and the name span suffix, {3} is
            ' used for both etype and the title class, and {18} and {19} supply the icon tint and
            ' the 12-hour time class.
            Return String.Format("<div id='{6}' onclick='selecteventandassign(this.id)' ondblclick='openevent(this, event)' wid='{7}' eid='{2}' rsid='{16}' etype='{3}' mtype='{9}' edate='{4}' sorder='{8}' permission='{10}' selfapproval='{15}' class='event {11}'><div class='time{19}'>{0}</div><div class='iccell'><span class='ictile' style='background:{18}'><img src='{5}'/></span></div><div class='event-title e{3}'><span id='et{6}' class='event-name'><pre>{1}</pre></span>{12}{17}{13}{14}</div></div>",
                                             GetEventTimeCellHtml(GetEventTimeHtml(eventType, currentDate, startTime, endTime, isAllDay, duration)),
                                             eventName, eventID, eventType, eventDate, imgSource, dvID, weekID, sortOrder, moduleType,
                                             CBit(hasEditPermission), eMark, GetRoomNameHtml(eventType, projectName, ""), GetEventMouseOverHtml(dvID),
                                             GetDescriptionHtml(eventType, eventDescription, currentDate, startTime, endTime),
                                             CBit(isAssignerAndOrganizerSame), remoteServerID, GetRSHtml(remoteServerID), GetEventTypeTint(eventType), GetEventTimeCellClass())

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Turns a time string with br separators into styled spans. The first non-empty piece gets
    ''' class t1 and later pieces get t2. For example, "Start &lt;br/&gt; 10:00" becomes a t1
    ''' "Start" span followed by a t2 "10:00" span. If an error occurs, the raw input is returned.
    ''' </summary>
    Private Function GetEventTimeCellHtml(ByVal timeHtml As String) As String
        Try
            If String.IsNullOrEmpty(timeHtml) Then
                Return String.Empty
            End If

            ' The pattern matches br, br/ and br / in any letter case.
            Dim parts() As String = Regex.Split(timeHtml, "<br\s*/?>", RegexOptions.IgnoreCase)
            Dim htmlBuilder As New StringBuilder()
            Dim cssClass As String = "t1"
            For Each part As String In parts
                part = part.Trim()
                If Not String.IsNullOrEmpty(part) Then
                    htmlBuilder.AppendFormat("<span class='{0}'>{1}</span>", cssClass, part)
                    cssClass = "t2"
                End If
            Next

            ' An input made only of separators and spaces yields an empty cell rather than empty
            ' markup.
            If htmlBuilder.Length = 0 Then
                Return String.Empty
            End If

            Return htmlBuilder.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
        Return timeHtml
    End Function

    ''' <summary>
    ''' Returns " time12" when the current culture's short time pattern contains the AM/PM
    ''' designator "tt", so the time cell can be styled for the longer 12-hour text.
    ''' </summary>
    Private Function GetEventTimeCellClass() As String
        Try
            If System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.
                ShortTimePattern.Contains("tt") Then
                Return " time12"
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Maps the numeric event type to an RGB triple for the icon tile background, always with 0.18
    ''' alpha. Types 8 and 9 share one colour, and any unlisted type gets the amber default.
    ''' </summary>
    Private Function GetEventTypeTint(ByVal eventType As Short) As String
        Try
            Dim rgb As String
            Select Case eventType
                Case 3   'Memo
                    rgb = "79,193,255"
                Case 2   'Phone
                    rgb = "156,220,254"
                Case 7   'Messages
                    rgb = "55,148,255"
                Case 8, 9 'Task/Project Task
                    rgb = "78,201,176"
                Case 10   'Leave approval remainder
                    rgb = "106,168,105"
                Case 11   'Appointment
                    rgb = "138,138,138"
                Case Else
                    rgb = "229,181,103"
            End Select
            Return String.Format("rgba({0},0.18)", rgb)
        Catch ex As Exception
            LogData(ex)
        End Try
        ' Reached only when formatting throws. It falls back to the same grey as type 11.
        Return "rgba(138,138,138,0.18)"
    End Function

    ''' <summary>
    ''' Reads a DOM attribute as text through the mshtml interface, with flag 0. A null element, a
    ''' null or DBNull value, or any exception all give an empty string.
    ''' </summary>
    Private Function GetElementAttribute(ByVal el As IHTMLElement, ByVal attrName As String) As String
        Try
            If el Is Nothing Then
                Return String.Empty
            End If
            Dim val As Object = el.getAttribute(attrName, 0)
            If val Is Nothing OrElse TypeOf (val) Is DBNull Then
                Return String.Empty
            End If
            Return val.ToString()
        Catch
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds the hover edit icon. Clicking it passes the event's div id to the page's editevent
    ''' script, so this id must match the one in the event div.
    ''' </summary>
    Private Function GetEventMouseOverHtml(ByVal dvID As String) As String
        Try
            Dim sImagePath As String = EmbedImageToSourcePath(My.Resources.edit1, "edit1.png", True)
            Dim builder As New StringBuilder()
            builder.Append("<div class='event-mouse-over'>")
            builder.AppendFormat("<img src='{0}' onclick=""editevent('{1}', event)"">", sImagePath, dvID)
            builder.Append("</div>")
            Return builder.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Only Leave events show their description text. Any event spanning several days also gets a
    ''' "Till" note unless the viewed day is its last day. For example, an event from day 3 to day 5
    ''' shows the note on days 3 and 4 but not on day 5.
    ''' </summary>
    Public Function GetDescriptionHtml(ByVal eventType As Short,
                                       ByVal description As String,
                                       ByVal currentDate As DateTime,
                                       ByVal startTime As DateTime,
                                       ByVal endTime As DateTime) As String
        Try

            Dim sdesc As String = String.Empty
            Dim tillmsg As String = String.Empty

            If Not String.IsNullOrEmpty(description) Then

                Select Case eventType
                    Case ReminderType.Leave
                        sdesc = String.Format("<span class='description'>{0}</span>", description)
                End Select
            End If

            ' An end year of 1900 or earlier means there is no end date, so no till note is built.
            If endTime.Year > 1900 Then
                If Not (DateDiff(DateInterval.Day, startTime.Date, endTime.Date) = 0) Then
                    If Not (DateDiff(DateInterval.Day, currentDate.Date, endTime.Date) = 0) Then
                        tillmsg = String.Format("<span class='tillmsg'>Till {0}</span>", ConvertExpandDisplayLeaveDate(endTime, False))
                    End If
                End If
            End If

            sdesc = String.Format("{0}{1}", sdesc, tillmsg)

            Return sdesc
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Builds the project or room label. It is empty when projectName is empty or equals TaskKey.
    ''' </summary>
    Public Function GetRoomNameHtml(ByVal eventType As Short, ByVal projectName As String, Optional ByVal description As String = "") As String
        Try
            If String.IsNullOrEmpty(projectName) _
            OrElse (Not String.IsNullOrEmpty(projectName) AndAlso TaskKey = projectName) Then
                Return String.Empty
            End If
            Dim sprj As String = String.Empty
            Dim projName As String = String.Empty
            Dim img As String = String.Empty
            Dim cls As String = String.Empty
            ' Meeting and Task resolve the stored value to a chat room name. OwnTask shows the
            ' value as is, with an icon and the ot-project-name class. Other types get no label.
            Select Case eventType
                Case ReminderType.Meeting, ReminderType.Task
                    projName = BELREDOR.User.UserServices.GetChatRoomName(projectName)
                Case ReminderType.OwnTask 'OT   
                    projName = projectName
                    img = String.Format("<img src=""{0}"">", EmbedImageToSourcePath(My.Resources.ot_16_w, "ot_16_w.png", True))
                    cls = "ot-project-name"
            End Select
            If Not String.IsNullOrEmpty(projName) Then
                ' The resolved name is escaped with ReplaceHtmlTags. The image markup is inserted
                ' before the name inside the span.
                sprj = String.Format("<span class='project-name {2}'>{1}{0}</span>", ReplaceHtmlTags(projName), img, cls)
            End If

            Return sprj
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Adds a translated Remote Server tag, but only for events from a remote server (id above 0)
    ''' and only while IsAllTab() is true.
    ''' </summary>
    Private Function GetRSHtml(Optional ByVal remoteServerID As Long = Nothing) As String
        Try
            If remoteServerID > 0 AndAlso IsAllTab() Then
                Return String.Format("<span class='project-name remote-server'>{0}</span>", ChangeLanguageForText("Remote Server"))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Id without a week part. Meetings use the m_ prefix and all other types use r_, followed by
    ''' event id and remote server id. For example, event 42 from no remote server gives "r_42_0".
    ''' </summary>
    Public Function GetEventDivID(ByVal eventID As Long, ByVal eventType As Short, Optional ByVal remoteServerID As Long = Nothing) As String
        Try
            Select Case eventType
                Case ReminderType.Meeting
                    Return String.Format("m_{0}_{1}", eventID, remoteServerID)
                Case Else
                    Return String.Format("r_{0}_{1}", eventID, remoteServerID)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same as the public form with weekID appended, so the same event drawn in several columns
    ''' gets distinct ids. For example, event 42 with weekID 3 gives "r_42_0_3". The GetEventHtml
    ''' call picks this overload because of its four arguments.
    ''' </summary>
    Private Function GetEventDivID(ByVal weekID As Short, ByVal eventID As Long, ByVal eventType As Short, Optional ByVal remoteServerID As Long = Nothing) As String
        Try
            Select Case eventType
                Case ReminderType.Meeting
                    Return String.Format("m_{0}_{1}_{2}", eventID, remoteServerID, weekID)
                Case Else
                    Return String.Format("r_{0}_{1}_{2}", eventID, remoteServerID, weekID)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Produces the time text for the event cell, with parts separated by br for
    ''' GetEventTimeCellHtml. All-day events give "All". A time of exactly 00:00 counts as no time
    ''' and gives an empty part.
    ''' </summary>
    Private Function GetEventTimeHtml(ByVal eventType As Short, ByVal currentDate As DateTime, ByVal startTime As DateTime, ByVal endTime As DateTime,
                                      Optional ByVal isAllDay As Boolean = False, Optional ByVal duration As Long = Nothing) As String
        Try
            If isAllDay Then
                Return "All"
            End If

            Dim shortDatePattern As String = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.ShortDatePattern
            Dim shortTimePattern As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern

            Dim timeHtml As String
            Dim sStartTime As String = String.Empty
            Dim sEndTime As String = String.Empty
            Dim isDayLeave As Boolean

            If startTime.Hour > 0 OrElse startTime.Minute > 0 Then
                sStartTime = startTime.ToString(shortTimePattern)
            End If

            If endTime.Hour > 0 OrElse endTime.Minute > 0 Then
                sEndTime = endTime.ToString(shortTimePattern)
            End If

            ' On one calendar day only the start is shown; otherwise start and end are both
            ' listed.
            If ConvertFullDate(startTime) = ConvertFullDate(endTime) Then
                timeHtml = sStartTime
            Else
                timeHtml = String.Format("{0} <br/> {1}", sStartTime, sEndTime)
            End If

            ' Leave uses 1900 to mean a missing bound, so that bound takes the other's value. A
            ' leave covering different dates is flagged as a multi-day leave.
            If eventType = ReminderType.Leave Then
                If startTime.Year = 1900 Then
                    startTime = endTime
                End If
                If endTime.Year = 1900 Then
                    endTime = startTime
                End If
                If startTime.Date <> endTime.Date Then
                    isDayLeave = True
                End If
                ' A single-day leave with duration 2 shows "All" when the start hour is 0, "1st
                ' Half" when it equals LeaveDayTime.Morning, and "2nd Half" for any other hour.
                Select Case duration
                    Case 2 'HalfDay
                        If Not isDayLeave Then
                            timeHtml = "All"
                            If startTime.Hour > 0 Then
                                If startTime.Hour = LeaveDayTime.Morning Then
                                    timeHtml = "1st Half"
                                Else
                                    timeHtml = "2nd Half"
                                End If
                            End If
                            Return timeHtml
                        End If

                End Select
            End If

            'Flexi html
            If DateDiff(DateInterval.Day, startTime.Date, endTime.Date) <> 0 Then
                ' For a multi-day span, the first day shows "Start" with its time, the last day
                ' shows "End" with its time, and days between show "All". For example, 09:30 on
                ' day 3 to 17:00 on day 5 in a 24-hour culture gives "Start <br/> 09:30", then
                ' "All", then "End <br/> 17:00".
                If DateDiff(DateInterval.Day, currentDate.Date, startTime.Date) = 0 Then
                    If Not String.IsNullOrEmpty(sStartTime) Then
                        timeHtml = String.Format("Start <br/> {0}", sStartTime)
                    Else
                        timeHtml = "All"
                    End If
                    'split leave 2nd oof tid in half day #3
                    If eventType = ReminderType.Leave Then
                        ' On the first day of a multi-day leave, only a start hour equal to
                        ' LeaveDayTime.Afternoon shows "2nd Half". Any other start shows "All".
                        If isDayLeave Then
                            Dim halfDayType As String = String.Empty
                            If startTime.Hour > 0 Then
                                If startTime.Hour = LeaveDayTime.Afternoon Then
                                    halfDayType = "2nd Half"
                                End If
                            End If
                            If Not String.IsNullOrEmpty(halfDayType) Then
                                timeHtml = halfDayType
                            Else
                                timeHtml = "All"
                            End If
                        End If
                    End If
                ElseIf DateDiff(DateInterval.Day, currentDate.Date, endTime.Date) = 0 Then
                    If Not String.IsNullOrEmpty(sEndTime) Then
                        timeHtml = String.Format("End <br/> {0}", sEndTime)
                    Else
                        timeHtml = "All"
                    End If
                    If eventType = ReminderType.Leave Then
                        ' On the last day, only an end hour equal to LeaveDayTime.Morning shows
                        ' "1st Half". Any other end shows "All".
                        If isDayLeave Then
                            Dim halfDayType As String = String.Empty
                            If endTime.Hour > 0 Then
                                If endTime.Hour = LeaveDayTime.Morning Then
                                    halfDayType = "1st Half"
                                End If
                            End If
                            If Not String.IsNullOrEmpty(halfDayType) Then
                                timeHtml = halfDayType
                            Else
                                timeHtml = "All"
                            End If
                        End If
                    End If
                Else
                    timeHtml = "All"
                End If
            End If

            Return timeHtml
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' percentageCompleted 3 is always finished. Values 1 or 2 are finished only once the leave has
    ''' passed: for duration 1 when the end moment is before now, and for duration 2 when the end
    ''' date is before today. Any other duration, or any other percentageCompleted value, returns
    ''' False.
    ''' </summary>
    Private Function IsLeaveFinished(ByVal startTime As DateTime, ByVal endTime As DateTime,
                                     Optional ByVal duration As Long = Nothing,
                                     Optional ByVal percentageCompleted As Long = Nothing) As Boolean
        Try

            ' A 1900 end year means no end, so the start is used as the end.
            If endTime.Year = 1900 Then
                endTime = startTime
            End If

            Select Case percentageCompleted
                Case 1, 2
                    Select Case duration
                        Case 1
                            If endTime >= Now Then
                                Return False
                            End If
                        Case 2
                            If endTime.Date >= Now.Date Then
                                Return False
                            End If
                        Case Else
                            Return False
                    End Select
                    Return True
                Case 3
                    Return True
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Decides the finished mark when today's check did not set it. Tasks always return False here
    ''' because the caller marks them from status. Leave is delegated to IsLeaveFinished, with the
    ''' caller's moduleID arriving as percentageCompleted.
    ''' </summary>
    Private Function IsFinishedEvent(ByVal eventid As Long, ByVal eventType As Short, ByVal currentdate As DateTime,
                                     ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal isRepeat As Boolean,
                                     Optional ByVal duration As Long = Nothing,
                                     Optional ByVal percentageCompleted As Long = Nothing) As Boolean
        Try
            Dim isFinished As Boolean

            Select Case eventType
                Case ReminderType.Task, ReminderType.OwnTask
                    Return isFinished
                Case ReminderType.Leave
                    Return IsLeaveFinished(startTime, endTime, duration, percentageCompleted)
                Case Else
                    ' For other types, an end with a time of day that is already past marks the
                    ' event finished. Only when no end year after 1900 exists is the start
                    ' considered, and then it must have a time, be past and fall on or before
                    ' today.
                    If endTime.Year > 1900 Then
                        If endTime.Hour > 0 OrElse endTime.Minute > 0 Then
                            If endTime < Now Then
                                isFinished = True
                            End If
                        End If
                    ElseIf startTime.Year > 0 Then
                        If startTime.Hour > 0 OrElse startTime.Minute > 0 Then
                            If startTime < Now Then
                                'mark finished when event is today
                                If startTime.Date <= Now.Date Then
                                    isFinished = True
                                End If
                            End If
                        End If
                    End If
                    Return isFinished
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same rule as IsFinishedEvent, but it only applies to the column for today; every other day
    ''' returns False.
    ''' </summary>
    Private Function IsTodayFinishedEvent(ByVal eventid As Long, ByVal eventType As Short, ByVal currentDate As DateTime,
                                     ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal isRepeat As Boolean,
                                     Optional ByVal duration As Long = Nothing,
                                     Optional ByVal percentageCompleted As Long = Nothing) As Boolean
        Try
            If Not (currentDate.Date = Now.Date) Then
                Return False
            End If
            Select Case eventType
                Case ReminderType.Leave
                    Return IsLeaveFinished(startTime, endTime, duration, percentageCompleted)
                Case Else

                    ' Repeating non-meeting events have their time of day moved onto the viewed
                    ' day. For example, a 09:00 to 10:00 repeat first set weeks ago, checked today
                    ' at 11:00, becomes today 10:00, which is past, so it is finished. Seconds are
                    ' dropped.
                    If isRepeat AndAlso eventType <> ReminderType.Meeting Then
                        startTime = New Date(currentDate.Year, currentDate.Month, currentDate.Day, startTime.Hour, startTime.Minute, 0)
                        endTime = New Date(currentDate.Year, currentDate.Month, currentDate.Day, endTime.Hour, endTime.Minute, 0)
                    End If

                    Dim isFinished As Boolean
                    If endTime.Year > 1900 Then
                        If endTime.Hour > 0 OrElse endTime.Minute > 0 Then
                            If endTime < Now Then
                                isFinished = True
                            End If
                        End If
                    ElseIf startTime.Year > 0 Then
                        If startTime.Hour > 0 OrElse startTime.Minute > 0 Then
                            If startTime < Now Then
                                isFinished = True
                            End If
                        End If
                    End If

                    Return isFinished

            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the viewed day combined with the event's start time. For a multi-day event viewed on
    ''' its end date, the end time is used instead. Seconds are always zero.
    ''' </summary>
    Private Function GetEventTime(ByVal currentDate As DateTime,
                                  ByVal startTime As DateTime, ByVal endTime As DateTime) As DateTime
        Try

            Dim stm As DateTime = New Date(currentDate.Year, currentDate.Month,
                                               currentDate.Day, startTime.Hour, startTime.Minute, 0)
            If DateDiff(DateInterval.Day, startTime.Date, endTime.Date) <> 0 Then
                If DateDiff(DateInterval.Day, currentDate.Date, endTime.Date) = 0 Then
                    stm = New Date(currentDate.Year, currentDate.Month,
                                               currentDate.Day, endTime.Hour, endTime.Minute, 0)
                End If
            End If
            Return stm
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region
End Class
