' Fills an embedded web page form with a stored reminder by passing values to page script
' functions through InvokeScript. The action options and selected action are sent first. A new
' reminder (server ID 0) only gets a project header and default values and skips the database
' read. Otherwise the reminder is fetched, its text fields, attendees and an elapsed check are
' pushed to the page, and either the edit form or the event display is shown. Any exception is
' logged and not rethrown.
Imports System.ComponentModel
Imports System.Text

Imports BELREDOR.Common
Imports BELREDOR.Reminders.ModRemind
Imports clsDirectory = OM.IO.FileSystem.Directory
Imports OM.IO
Imports OM.IO.FileSystem
Imports BELREDOR.User
Imports BELREDOR.Plugin
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB

Partial Public Class AddMeeting
    Inherits BELREDOR.Plugin.Details

#Region "Data Load Methods"
    ''' <summary>
    ''' get reminder by reminderID, bind to form and load info
    ''' </summary>
    Private Sub LoadReminder()
        Try

            ' Sent before setactionvalue, which then passes the current reminder type and remote
            ' server ID as strings.
            webMeeting.Document.InvokeScript("setactionshtml", New String() {GetActionSelectBoxHtml()})

            'Get Meeting Actions, select appropriate option.
            webMeeting.Document.InvokeScript("setactionvalue", New String() {CStr(_reminderType), CStr(_remoteServerID)})

            'If it's new...then just return right away...
            If _serverMeetingID = 0 Then
                Dim projectHeader As String = ""
                Dim projectHeaderDetail As String = ""
                SetProjectHeader(projectHeader, projectHeaderDetail)
                SetNewTaskValues()

                ' Exit Try leaves the whole Try block, so a new reminder never reaches the
                ' database read or the ResetFormHeight call at the end.
                Exit Try
            End If

            Dim reminder As Reminder = ReminderActions.OMDB.GetReminder(_serverMeetingID)


            ' dateTime2, dateTime3 and the four Short counters below are still empty or zero when
            ' assigntaskvalues receives them, because the counters are only assigned after that
            ' call.
            Dim dateTime As String = String.Empty
            Dim dateTime1 As String = String.Empty
            Dim dateTime2 As String = String.Empty
            Dim dateTime3 As String = String.Empty

            Dim reminderHours As Short = 0
            Dim reminderMinutes As Short = 0
            Dim durationMinute As Short = 0
            Dim durationHour As Short = 0

            Dim bname As String = String.Empty

            Dim repeatOption As Short

            Dim eachIndexFollower As New List(Of Long)


            MessageID = reminder.Key

            ' Type 0 counts as unset: the reminder becomes type "1" with the current user as its
            ' only user, and the page's action value is updated to match.
            If reminder.Type = 0 Then
                reminder.Type = CStr(1) 'by default it is meeting
                reminder.Users = CStr(UserServices.GetCurrentUserID)
                'make it save actions
                webMeeting.Document.InvokeScript("setactionvalue", New String() {CStr(CInt(reminder.Type)), CStr(_remoteServerID)})
            End If

            ' The year guard leaves both date strings empty for default dates, such as
            ' DateTime.MinValue with year 1.
            If reminder.ReminderTime.Year > 1900 Then
                dateTime = BELREDOR.Reminders.ModRemind.DATE_CONVERTOR.DisplayRomeDateOnlyFormatFromGregorian(reminder.ReminderTime)
                dateTime1 = BELREDOR.Plugin.TaskActions.DisplayRomeTimeFormat(reminder.ReminderTime)
            End If

            ' Normalised so ReplaceHtmlTags and the script argument array get a string rather than
            ' Nothing.
            If reminder.Details Is Nothing Then reminder.Details = String.Empty

            ' On empty or non-numeric input TryParse leaves repeatOption at 0.
            Short.TryParse(reminder.Repeat_option, repeatOption)

            reminder.Title = ReminderActions.ReplaceHtmlTags(reminder.Title)
            reminder.Details = ReminderActions.ReplaceHtmlTags(reminder.Details)

            webMeeting.Document.InvokeScript("assigntaskvalues", New String() {reminder.Type, reminder.Title, _
                                     dateTime, dateTime1, dateTime2, dateTime3, _
                                     CType(reminderHours, String), CType(reminderMinutes, String), CType(durationMinute, String), _
                                     ProjectName, bname, reminder.Details, reminder.Repeat, CType(repeatOption, String), CType(durationHour, String), ""})

            If reminder.Users IsNot Nothing Then
                ' Users holds semicolon-separated IDs, so "3;7;;12" gives {3, 7, 12}. A
                ' non-numeric entry makes CType throw, which ends up in the Catch below.
                eachIndexFollower = reminder.Users.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(id) CType(id, Long)).ToList
            End If

            Dim _strAttendeeList As New StringBuilder

            If eachIndexFollower IsNot Nothing AndAlso eachIndexFollower.Count > 0 Then
                ' Only IDs that match a user returned by GetAllUsers are shown as attendees.
                Dim _users() As UserInfo = UserServices.GetAllUsers.Where(Function(u) eachIndexFollower.Contains(u.UserId)).Select(Function(u) u).ToArray

                If _users IsNot Nothing AndAlso _users.Count > 0 Then
                    For Each u As BELREDOR.User.UserInfo In _users
                        webMeeting.Document.InvokeScript("addfollowertolist", New String() {u.Name, CStr(u.UserId), UserServices.GetUserPhotoPath(u, ""), String.Empty, CStr(0)})

                        Dim userName As String = u.Name
                        If u.UserId = UserServices.GetCurrentUserID Then userName = ChangeLanguageForText("Me")

                        Dim userPhotoPath As String = UserServices.GetUserPhotoPath(u, "")
                        _strAttendeeList.AppendFormat("<img class='circle-photo approved' src='{1}' /> {0}, ", userName, userPhotoPath)
                    Next

                    ' Each attendee adds a trailing ", ", so the last two characters are cut: "A,
                    ' B, " becomes "A, B".
                    If _strAttendeeList.Length > 0 Then _strAttendeeList.Remove(_strAttendeeList.Length - 2, 2)
                End If

                'deny user...
                Dim _usersDenied() As Long = eachIndexFollower.Where(Function(id) Not _users.Any(Function(usr) usr.UserId = id)).ToArray
                ' IDs from Users that matched no known user are passed to RequestDeniedUser.
                If _usersDenied IsNot Nothing AndAlso _usersDenied.Count > 0 Then
                    RequestDeniedUser(_usersDenied, False)
                End If
            End If

            FocusEventName()

            reminderHours = CShort(reminder.ReminderTime.Hour)
            reminderMinutes = CShort(reminder.ReminderTime.Year)
            durationMinute = CShort(reminder.ReminderTime.Minute)


            Dim _hasElapsed As Boolean
            ' Only non-repeating reminders ("0") with a nonzero time of day are checked. They are
            ' compared against the current time with seconds dropped.
            If reminder.Repeat.Equals("0") Then
                If reminderHours > 0 OrElse (reminderHours = 0 AndAlso durationMinute > 0) Then
                    'Check if date/time has elapsed already...
                    If reminderMinutes > 0 Then
                        If reminder.ReminderTime < ToDateTime(ConvertFullDateWithoutSecond(Now)) Then _hasElapsed = True
                    End If
                End If
            End If

            ' Saving stays enabled only when the reminder has not elapsed; the flag is converted
            ' with CBit before being sent as a string.
            webMeeting.Document.InvokeScript("togglesave", New String() {CStr(CBit(Not _hasElapsed))})

            ' A direct edit that is not from the month view and has not elapsed opens the edit
            ' form. Every other case shows the event display with the attendee HTML and a flag
            ' saying whether the event can still be edited.
            If _isDirectEdit AndAlso Not _isFromMonthView AndAlso Not _hasElapsed Then
                SetHeaderTitle()
                webMeeting.Document.InvokeScript("toggleeventdisplay", New String() {CStr(0)})
            Else
                ShowReminderEventDisplay(reminder, _strAttendeeList.ToString(), Not _hasElapsed)
            End If

            ResetFormHeight()

        Catch ex As Exception
            ' A failure part-way leaves the page partly filled.
            LogData(ex)
        End Try

    End Sub

#End Region

#Region "Designer"

#End Region

End Class
