' Builds and drives a reminder day view: a grid of 48 half-hour rows for the date in _dcDate, plus
' accessors that read the selected row's reminder cell and time. Chat commands reach
' OnAddReminderFromChat, which works out a DateTime and passes it through
' AddReminderFromChatWindow and NewAction to ReminderActions.AddReminder. Form loading can be
' deferred: if the module is not ready, _loadPending is set and ModuleReady later runs
' LoadReminderList on the UI thread via BeginInvoke. The selection helpers rely on column 2
' holding ReminderTextAndImageCell cells. They also rely on column 0's Tag holding the row's
' minutes from midnight, both of which LoadGrid sets up.
Imports Microsoft.VisualBasic.Strings
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Common
Imports BELREDOR
Imports DDay.iCal
Imports System.Windows.Forms
Imports BELREDOR.OMDB
Imports BELREDOR.Leave.Admin
Imports System.Runtime.InteropServices
Partial Public Class frmReminder
    Inherits Plugin.List

    ''' <summary>
    ''' Rebuilds dgvReminder as 48 rows, one per half hour. Even RC values are hour rows and odd
    ''' ones are half-hour rows marked "30". Column 0's Tag stores RC * 30 minutes from midnight, so
    ''' RC 27 gets Tag 810 (13:30), which GetDayViewReminderDate turns back into a time. The casts
    ''' need column 2 to hold ReminderTextAndImageCell cells, as the column inserted by
    ''' LoadReminderList does. Otherwise the cast throws, the catch logs it, and the grid stays
    ''' partly filled.
    ''' </summary>
    Private Sub LoadGrid()
        'clear all item & refill grid
        Dim cL, RC As Integer
        Dim font_css, font_cssBold As System.Drawing.Font
        font_css = New System.Drawing.Font("Tahoma", 8, FontStyle.Regular)
        font_cssBold = New System.Drawing.Font("Tahoma", 8, FontStyle.Bold)
        Try
            dgvReminder.AllowUserToAddRows = False
            dgvReminder.Rows.Clear()
            dgvReminder.Refresh()
            cL = 0
            Dim oClocktemp As Bitmap
            ' One 1x1 bitmap is shared as the blank image for every reminder cell, so no clock
            ' icon shows until a reminder is placed on a row.
            oClocktemp = New Bitmap(1, 1)
            dgvReminder.Columns(2).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            Me.Tag = 0
            For RC = 0 To 47
                If (RC Mod 2 > 0) Then

                    Dim row As String() = New String() {"", "30", ""}
                    dgvReminder.Rows.Add(row)
                    dgvReminder.Rows(RC).Height = 22
                    dgvReminder.Item(0, RC).ReadOnly = True
                    dgvReminder.Item(0, RC).Style.Font = font_css
                    dgvReminder.Item(0, RC).Style.BackColor = Common.Template.ROW_DISABLED_BG_COLOR
                    dgvReminder.Item(0, RC).Style.SelectionBackColor = Common.Template.ROW_DISABLED_BG_COLOR
                    dgvReminder.Item(0, RC).Style.SelectionForeColor = Common.Template.HEADER_FORE_COLOR

                    dgvReminder.Item(1, RC).Style.BackColor = Common.Template.ROW_DISABLED_BG_COLOR
                    dgvReminder.Item(1, RC).Style.SelectionForeColor = Common.Template.HEADER_FORE_COLOR
                    dgvReminder.Item(1, RC).Style.SelectionBackColor = Common.Template.ROW_DISABLED_BG_COLOR
                    ' Copies the row's column 1 value into the cell's priority: "30" on half-hour
                    ' rows and "00" on hour rows.
                    CType(dgvReminder.Item(2, RC), ReminderTextAndImageCell).priority = CStr(dgvReminder.Item(1, RC).Value)
                    CType(dgvReminder.Item(2, RC), ReminderTextAndImageCell).Image = oClocktemp
                    dgvReminder.Item(0, RC).Tag = RC * 30
                Else
                    ' The hour label comes from cL, which counts up once per hour row. For RC 0,
                    ' 2, 4 the labels are 0, 1, 2, and RC 24 shows 12.
                    Dim row As String() = New String() {cL.ToString, "00", ""}
                    dgvReminder.Rows.Add(row)
                    dgvReminder.Rows(RC).Height = 22
                    dgvReminder.Item(0, RC).ReadOnly = True
                    dgvReminder.Item(0, RC).Style.BackColor = Common.Template.ROW_DISABLED_BG_COLOR
                    dgvReminder.Item(0, RC).Style.SelectionBackColor = Common.Template.ROW_DISABLED_BG_COLOR
                    dgvReminder.Item(0, RC).Style.SelectionForeColor = Common.Template.HEADER_FORE_COLOR

                    dgvReminder.Item(1, RC).Style.BackColor = Common.Template.ROW_DISABLED_BG_COLOR
                    dgvReminder.Item(1, RC).Style.SelectionForeColor = Common.Template.HEADER_FORE_COLOR
                    dgvReminder.Item(1, RC).Style.SelectionBackColor = Common.Template.ROW_DISABLED_BG_COLOR
                    CType(dgvReminder.Item(2, RC), ReminderTextAndImageCell).priority = CStr(dgvReminder.Item(1, RC).Value)
                    CType(dgvReminder.Item(2, RC), ReminderTextAndImageCell).Image = oClocktemp
                    dgvReminder.Item(0, RC).Style.Font = font_cssBold
                    cL += 1
                    Dim timeFormat As String
                    ' Reads the current culture's short time pattern to decide whether afternoon
                    ' labels restart at 1.
                    timeFormat = String.Format("{0}", Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)

                    ' Only the exact patterns "HH:mm" and "H:mm" count as 24-hour. With any other
                    ' pattern, cL resets to 1 after row 24, so RC 26 shows 1 and RC 46 shows 11.
                    ' With a 24-hour pattern the labels continue 13 to 23.
                    If (timeFormat.Equals("HH:mm") OrElse timeFormat.Equals("H:mm")) = False AndAlso RC = 24 Then 'Added H:mm To Fix 24-Hour Time Format
                        cL = 1
                    End If
                    dgvReminder.Item(0, RC).Tag = RC * 30
                    ' Only hour rows carry a Tag in column 1; column 0 is tagged on every row.
                    dgvReminder.Item(1, RC).Tag = RC * 30
                End If
            Next
            ' Row 0 was labelled "0" by the loop and is relabelled 12 AM. Row 46 (the 23:00 row)
            ' gets "PM" in place of its "00".
            dgvReminder.Item(0, 0).Value = "12"
            dgvReminder.Item(1, 0).Value = "AM"
            dgvReminder.Item(1, 46).Value = "PM"
            dgvReminder.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards st to MonthViewClick with False as its second argument; any failure is only logged.
    ''' </summary>
    Private Sub OnOpenCalendarMonthView(ByVal st As Boolean)
        Try
            MonthViewClick(st, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works out the reminder time in one of two ways. A preset MsgreminderOption adds a fixed
    ''' offset to now. Otherwise the time is parsed from fixed positions at the end of msg, or from
    ''' the words after "on". The result is passed on as CStr(nextDate), so it is formatted with the
    ''' current culture. Any parsing or conversion failure lands in the catch, which sends "Invalid
    ''' Reminder" back to the chat.
    ''' </summary>
    Private Sub OnAddReminderFromChat(ByVal displayName As String, ByVal msg As String, ByVal title As String, ByVal chatkey As String, ByVal MsgreminderOption As String)
        Try
            Dim nextDate As DateTime
            Dim eType As Integer
            Dim currentDate As DateTime = Date.Now
            If Not String.IsNullOrEmpty(MsgreminderOption) Then
                ' Preset options add a fixed offset and drop seconds and milliseconds: at
                ' 10:07:42, "15mins" gives 10:22:00. eType is set from displayName as below.
                If MsgreminderOption = "5mins" Then
                    currentDate = currentDate.AddMinutes(5)
                    nextDate = New DateTime(currentDate.Year, currentDate.Month, currentDate.Day, currentDate.Hour, currentDate.Minute, 0, 0)
                ElseIf MsgreminderOption = "10mins" Then
                    currentDate = currentDate.AddMinutes(10)
                    nextDate = New DateTime(currentDate.Year, currentDate.Month, currentDate.Day, currentDate.Hour, currentDate.Minute, 0, 0)
                ElseIf MsgreminderOption = "15mins" Then
                    currentDate = currentDate.AddMinutes(15)
                    nextDate = New DateTime(currentDate.Year, currentDate.Month, currentDate.Day, currentDate.Hour, currentDate.Minute, 0, 0)
                ElseIf MsgreminderOption = "30mins" Then
                    currentDate = currentDate.AddMinutes(30)
                    nextDate = New DateTime(currentDate.Year, currentDate.Month, currentDate.Day, currentDate.Hour, currentDate.Minute, 0, 0)
                ElseIf MsgreminderOption = "1hour" Then
                    currentDate = currentDate.AddHours(1)
                    nextDate = New DateTime(currentDate.Year, currentDate.Month, currentDate.Day, currentDate.Hour, currentDate.Minute, 0, 0)
                ElseIf MsgreminderOption = "Custom" Then
                    ' "Custom" only opens the reminder editor with the calendar's selected date,
                    ' type 1 and msg prefilled. Nothing is added here.
                    PHost.SetCalendarMonthView(False)
                    DisplayReminder(_iCalendar.GetSelReminderDate(), 0, 1, False, False, 0, msg)
                    Exit Sub
                End If
                ' A displayName of "me", in any case, gives type 0; every other name gives type 1.
                eType = If(displayName.ToLower().Equals("me"), 0, 1)
                AddReminderFromChatWindow(CStr(nextDate), eType, title, displayName, chatkey)
                Exit Sub
            End If
            ' Same mapping as the preset path: "all" and any other name both end up as type 1.
            If displayName.ToLower().Equals("me") Then
                eType = 0
            ElseIf displayName.ToLower().Equals("all") Then
                eType = 1
            Else
                eType = 1
            End If
            ' These are case-sensitive substring tests taken in this order ("at" only as a
            ' separate word), so a message containing both "mins" and "at" is read as a relative
            ' time.
            If msg.Contains("mins") Then
                ' Takes two characters starting seven from the end, which fits a message ending in
                ' a two-digit count such as "in 15 mins": "15" adds 15 minutes. Text that does not
                ' convert to an integer throws and is reported as Invalid Reminder.
                Dim min As String = msg.Substring(msg.Length - 7, 2)
                currentDate = currentDate.AddMinutes(CType(min, Integer))
                nextDate = New DateTime(currentDate.Year, currentDate.Month, currentDate.Day, currentDate.Hour, currentDate.Minute, 0, 0)
            ElseIf (" " & msg & " ").Contains(" at ") Then
                Dim hor, minu As String
                minu = "0"
                If msg.Contains(":") Then
                    ' With a colon, reads five characters starting seven from the end. For "at
                    ' 9:15 PM" these are "9:15 " and trim to "9:15", giving hour 9 and minute 15.
                    hor = msg.Substring(msg.Length - 7, 5)
                    hor = hor.Trim()
                    minu = Split(hor, ":")(1)

                    hor = Split(hor, ":")(0)

                Else
                    ' Without a colon, reads the two characters four from the end. For "at 9 PM"
                    ' that is "9 ", so the hour is 9 and the minute stays 0.
                    hor = msg.Substring(msg.Length - 4, 2)
                    hor = hor.Trim()
                End If

                ' The last two characters decide AM or PM. If they are neither, the hour is used
                ' as a 24-hour value.
                Dim ss = msg.Substring(msg.Length - 2, 2)
                ss = ss.Trim()
                ' PM adds 12 to hours 1 to 11 and 12 AM becomes 0. An hour outside 0 to 23 makes
                ' the DateTime constructor throw, and the catch reports Invalid Reminder.
                If ss.ToUpper().Equals("PM") = True Then
                    hor = CStr(12 + (CInt(hor) Mod 12))
                ElseIf ss.ToUpper().Equals("AM") = True Then
                    hor = CStr(CInt(hor) Mod 12)
                End If
                ' Always uses today's date, so a time already past still gives today, not
                ' tomorrow. For example, "at 9:15 PM" gives 21:15 today.
                nextDate = New DateTime(currentDate.Year, currentDate.Month, currentDate.Day, CType(hor, Integer), CType(minu, Integer), 0, 0)

            ElseIf msg.Contains("on") Then

                ' Drops everything before the first "on" and the three characters "on ". The rest
                ' is split on spaces into month text, day and time. For example, "on Mar 5 3:30pm"
                ' gives {"Mar", "5", "3:30pm"}.
                Dim dateText = msg.Substring(msg.IndexOf("on")).Trim()
                dateText = dateText.Substring(3, dateText.Length - 3).Trim()
                Dim data = Split(dateText, " ")
                ' Fewer than three parts cannot give a month, day and time, so the user is told
                ' the reminder is invalid.
                If data.Length < 3 Then
                    _host.ShowReminderNotification(chatkey, "Invalid Reminder")
                    Exit Sub
                End If
                Dim hor, minuteText, days As String
                minuteText = "0"
                days = data(1)
                If data(2).Contains(":") Then
                    ' Takes the first five characters and strips "a" and "p", so "3:30pm" becomes
                    ' "3:30", giving hour 3 and minute 30. A colon time shorter than five
                    ' characters, such as "3:30", makes Substring throw.
                    hor = data(2).Substring(0, 5)

                    hor = hor.Trim()
                    hor = hor.ToLower().Replace("p", "")
                    hor = hor.ToLower().Replace("a", "")

                    minuteText = Split(hor, ":")(1)

                    hor = Split(hor, ":")(0)

                Else
                    ' Without a colon, only the first two characters are used, so "9pm" gives hour
                    ' 9.
                    hor = data(2).Substring(0, 2).ToLower().Replace("p", "").Replace("a", "").Trim()
                End If
                ' Only the month of the parsed date is kept. The fixed day and year just give
                ' ToDateTime a complete date to read, and the reminder itself uses the current
                ' year.
                Dim lDate As Date = ToDateTime("01-" + data(0) + "-2011")
                Dim mnth As Integer = lDate.Month

                If data(2).ToUpper().Contains("PM") = True Then
                    hor = CStr(12 + (CInt(hor) Mod 12))
                ElseIf data(2).ToUpper().Contains("AM") = True Then
                    hor = CStr(CInt(hor) Mod 12)
                End If
                ' For "on Mar 5 3:30pm" the PM suffix turns 3 into 15, giving 5 March of the
                ' current year at 15:30. A day that does not exist in that month makes the
                ' constructor throw.
                nextDate = New DateTime(currentDate.Year, mnth, CType(days, Integer), CType(hor, Integer), CType(minuteText, Integer), 0, 0)
            Else
                _host.ShowReminderNotification(chatkey, "Invalid Reminder")
                Exit Sub
            End If
            AddReminderFromChatWindow(CStr(nextDate), eType, title, displayName, chatkey)
        Catch ex As Exception
            _host.ShowReminderNotification(chatkey, "Invalid Reminder")
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Switches the host out of month view; failures are only logged.
    ''' </summary>
    Private Sub SetMonthview()
        Try
            _host.SetCalendarMonthView(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clearing _loadPending makes a FinishPendingLoad already queued by BeginInvoke do nothing.
    ''' Removing the ModuleReady handler stops the event from calling back into a closed form.
    ''' Handlers and timers are torn down before the grid they work on is disposed.
    ''' </summary>
    Private Sub frmReminder_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            _loadPending = False
            RemoveHandler EventHandlers.ModuleReady, AddressOf OnModuleReady
            RemoveHandlers()
            EndDayViewClock()
            If _slimScrollDay IsNot Nothing Then
                _slimScrollDay.Dispose()
            End If
            dgvReminder.Dispose()
            EndScrollbarTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Splits the ids on ';' and drops empty entries. Each id is looked up and the names are joined
    ''' with a trailing ';'. Ids with no user are skipped, so "3;;7" with only user 3 found gives
    ''' "Name;". A non-numeric id makes CLng throw, and the function then returns Nothing after
    ''' logging.
    ''' </summary>
    Private Function GetUsers(ByVal userIDs As String) As String
        Try
            Dim Names As New List(Of String)
            Dim userNames As String = ""
            Names = userIDs.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).ToList()
            Dim foundUser As BELREDOR.User.UserInfo
            For Each s As String In Names
                foundUser = BELREDOR.User.UserServices.GetUser(CLng(s))
                If foundUser IsNot Nothing Then
                    userNames = userNames + foundUser.Name + ";"
                End If
            Next
            Return userNames
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Refreshes CurrentRowIndex from the current cell and keeps the last stored value when no cell
    ''' is current. After an exception it returns 0, the default for Short.
    ''' </summary>
    Public Function GetAndSetRowIndex() As Short
        Try
            If dgvReminder.CurrentCell IsNot Nothing Then
                CurrentRowIndex = Me.dgvReminder.CurrentCell.RowIndex
            End If
            Return CType(CurrentRowIndex, Short)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Takes the date and row from _iCalendar, not from this grid's current cell. For a row whose
    ''' reminder cell has the disabled colour and no value, the date becomes now plus five minutes,
    ''' without seconds. With no row (-1), the id, type and server id stay 0, so the editor opens
    ''' without an existing reminder.
    ''' </summary>
    Public Sub DisplayReminder(Optional ByVal isAddNew As Boolean = False)
        Try
            Dim eventDate As String = ""
            eventDate = _iCalendar.GetSelReminderDate()
            Dim iRo As Short = _iCalendar.GetAndSetRowIndex()
            Dim remid As Long
            Dim remtype As Short
            Dim remServerid As Long
            If iRo > -1 Then
                If dgvReminder(2, CInt(iRo)).Style.BackColor = _disabledColor AndAlso dgvReminder(2, CInt(iRo)).Value = Nothing Then
                    eventDate = ConvertFullDateWithoutSecond(DateAdd(DateInterval.Minute, 5, Now))
                End If
                remid = CType(dgvReminder(2, CInt(iRo)), ReminderTextAndImageCell).ReminderID
                remtype = CType(dgvReminder(2, CInt(iRo)), ReminderTextAndImageCell).ReminderType
                remServerid = CType(dgvReminder(2, CInt(iRo)), ReminderTextAndImageCell).RemoteServerID
            End If
            DisplayReminder(eventDate, remid, remtype, isAddNew, , remServerid)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves month view before opening the editor. isAddNew forces id 0 so an empty reminder opens
    ''' even when eventID is set. MsgReminder prefills the text for chat-created reminders.
    ''' </summary>
    Public Sub DisplayReminder(ByVal eventDate As String, ByVal eventID As Long, ByVal eventType As Short, Optional ByVal isAddNew As Boolean = False, Optional ByVal isEditMeeting As Boolean = False, Optional ByVal remoteServerID As Long = 0, Optional ByVal MsgReminder As String = "")
        Try
            PHost.SetCalendarMonthView(False)
            ReminderActions.OpenMeeting(If(isAddNew, 0, eventID), eventType, TaskMode, TaskKey, isEditMeeting, eventDate, Nothing, False, 0, 0, "", remoteServerID, MsgReminder, False, Nothing, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Finds the reminder by the calendar's selected event id. If that fails, it matches the
    ''' selected text against the current user's reminders. With no match, or no text, it returns
    ''' without asking. After a Yes, the event is removed from the calendar view and then from the
    ''' database by key and id. A server sync starts only when PHost.IsAbove1_9_33Server is true.
    ''' </summary>
    Private Sub DeleteReminder()
        Dim oClocktemp As Bitmap
        oClocktemp = New Bitmap(1, 1)
        Try
            Dim [rem] As DTO.Reminder
            Dim id As Long = _iCalendar.GetEventID()
            [rem] = OMDB.GetReminder(id)
            Dim eventText As String
            If [rem] Is Nothing Then
                eventText = _iCalendar.GetSelectedEventText
                If Not (String.IsNullOrEmpty(eventText)) Then
                    [rem] = OMDB.GetReminderforValue(BELREDOR.User.UserServices.GetCurrentUserID(), eventText)
                    If [rem] Is Nothing Then
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
            End If
            Dim chkDel As Object
            chkDel = MsgBox(ChangeLanguageForText("Are you sure to delete this event?"), MsgBoxStyle.Question + MsgBoxStyle.YesNo, Common.Modcommon.PRODUCT_NAME)
            If chkDel = vbYes Then
                _iCalendar.DeleteEvent(id, CShort([rem].Type))
                OMDB.DeleteReminder(BELREDOR.User.UserServices.GetCurrentUserID, [rem].Key, [rem].ReminderID)
                [rem] = Nothing
                If PHost.IsAbove1_9_33Server() Then
                    ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PHost, PLUGIN_ID, OM_DB_PATH, -1)
                End If
                _iCalendar.ClearEventCompleted()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the reminder text on the current row. With no current cell the access throws, and
    ''' Nothing is returned after logging.
    ''' </summary>
    Public Function GetSelectedEventText() As String
        Try
            Return CStr(dgvReminder.Item(2, Me.dgvReminder.CurrentCell.RowIndex).Value)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Puts back the blank 1x1 image and empty text, so the row looks like a free slot. IsRmdExist
    ''' then treats it as having no reminder.
    ''' </summary>
    Public Function ClearReminder()
        Try
            Dim oClocktemp As Bitmap
            oClocktemp = New Bitmap(1, 1)
            CType(dgvReminder.Item(2, Me.dgvReminder.CurrentCell.RowIndex), ReminderTextAndImageCell).Image = CType(oClocktemp, Image)
            dgvReminder.Item(2, Me.dgvReminder.CurrentCell.RowIndex).Value = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns 0, the default Long, if there is no current cell or the cell is not a reminder cell.
    ''' </summary>
    Public Function GetDayViewReminderID() As Long
        Try
            Return CType(dgvReminder.Item(2, Me.dgvReminder.CurrentCell.RowIndex), ReminderTextAndImageCell).ReminderID
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Public Function GetDayViewRemoteServerID() As Long
        Try
            Return CType(dgvReminder.Item(2, Me.dgvReminder.CurrentCell.RowIndex), ReminderTextAndImageCell).RemoteServerID
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Turns column 0's minute Tag into a 12-hour time appended to _dcDate. For example, Tag 810
    ''' gives hours 13 and minutes 30, which becomes "01:30:00 PM". Tag 0 gives "12:00:00 AM" and
    ''' Tag 720 gives "12:00:00 PM". An exception returns Nothing after logging.
    ''' </summary>
    Public Function GetDayViewReminderDate() As String
        Try
            Dim min As Long = CType(dgvReminder.Item(0, Me.dgvReminder.CurrentCell.RowIndex).Tag, Long)
            Dim hours As Long = min \ 60
            Dim minuteValue As Long = min Mod 60
            Dim t, pms As String
            If hours > 12 Then
                If hours = 24 Then
                    hours = 11
                Else
                    hours = hours - 12
                End If

                pms = "PM"

            Else
                If hours = 12 Then
                    pms = "PM"
                Else
                    If hours = 0 Then
                        hours = 12
                    End If
                    pms = "AM"
                End If
            End If
            If minuteValue = -1 Then
                minuteValue = 0
            End If
            t = Format(hours, "00") + ":" + Format(minuteValue, "00") + ":" + "00" + " " + pms
            GetDayViewReminderDate = (ConvertDate(_dcDate) & " " & t)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' There is no exception handling, so this throws when no cell is current. VB compares Nothing
    ''' equal to an empty string, so a cell cleared by ClearReminder counts as having no reminder.
    ''' </summary>
    Public Function IsRmdExist() As Boolean
        Return (dgvReminder.Item(2, Me.dgvReminder.CurrentCell.RowIndex).Value <> Nothing)
    End Function
    ''' <summary>
    ''' Picks who receives the reminder. "all" gives a comma-joined list of every user id, and any
    ''' other name gives that user's id. "me", an empty name or a name that matches no user falls
    ''' back to the current user. "Reminder added" is sent only if AddReminder returns without
    ''' throwing.
    ''' </summary>
    Private Sub NewAction(Optional ByVal eDate As String = "", Optional ByVal mType As Integer = 0, Optional ByVal shortcut As Boolean = False, Optional ByVal msg As String = "", Optional ByVal displayname As String = "", Optional ByVal chatKey As String = "")
        Try
            Dim uid As String = String.Empty
            If Not String.IsNullOrEmpty(displayname) Then
                If displayname.ToLower().Equals("all") Then
                    Dim users = BELREDOR.User.UserServices.GetUserList()
                    uid = String.Join(",", users.Select(Function(u) u.UserId).ToArray())
                ElseIf displayname.ToLower().Equals("me") Then

                Else
                    Dim foundUser As BELREDOR.User.UserInfo = BELREDOR.User.UserServices.GetUserByName(displayname)
                    If foundUser IsNot Nothing Then
                        uid = CStr(foundUser.UserId)
                    End If
                End If
            End If
            If String.IsNullOrEmpty(uid) Then
                uid = CStr(BELREDOR.User.UserServices.GetCurrentUserID)
            End If
            ReminderActions.AddReminder(String.Empty, 0, msg, eDate, uid, "", mType, 0, 0)
            _host.ShowReminderNotification(chatKey, "Reminder added")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Thin wrapper that passes the chat values to NewAction with shortcut set to True.
    ''' </summary>
    Private Sub AddReminderFromChatWindow(Optional ByVal lDatee As String = "", Optional ByVal mtype As Integer = 0, Optional ByVal msgg As String = "", Optional ByVal displayname As String = "", Optional ByVal chatkey As String = "")
        Try
            NewAction(lDatee, mtype, True, msgg, displayname, chatkey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets StartPosition to Manual as a side effect, so the returned point is honoured. It centres
    ''' the form in the working area of the screen under its current location. For example, an
    ''' 800x600 form on a 1920x1040 area at (0,0) gives (560, 220).
    ''' </summary>
    Public Function GetCenterLocation(ByVal frm As Form) As Point
        frm.StartPosition = FormStartPosition.Manual
        Dim screen1 As Screen = Screen.FromPoint(frm.Location)
        Dim x As Integer = CType(((screen1.WorkingArea.Width - frm.Width) / 2 + screen1.WorkingArea.Left), Integer)
        Dim y As Integer = CType(((screen1.WorkingArea.Height - frm.Height) / 2 + screen1.WorkingArea.Top), Integer)
        Return New Point(x, y)
    End Function

    ''' <summary>
    ''' If the module is not ready yet, the load is postponed. The flag and handler let
    ''' OnModuleReady finish it later.
    ''' </summary>
    Private Sub frmReminder_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            If Not ModRemind.IS_MODULE_READY Then
                _loadPending = True
                AddHandler EventHandlers.ModuleReady, AddressOf OnModuleReady
                Exit Sub
            End If

            LoadReminderList()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unsubscribes first, so the load is finished at most once. BeginInvoke needs a window handle,
    ''' hence the IsHandleCreated check. It runs FinishPendingLoad on the form's UI thread.
    ''' </summary>
    Private Sub OnModuleReady()
        Try
            RemoveHandler EventHandlers.ModuleReady, AddressOf OnModuleReady
            If Not _loadPending OrElse IsDisposed OrElse Not IsHandleCreated Then
                Exit Sub
            End If

            BeginInvoke(DirectCast(AddressOf FinishPendingLoad, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks again, because the form can be closed between queueing and running. The flag is
    ''' cleared before loading, so a second queued call does nothing.
    ''' </summary>
    Private Sub FinishPendingLoad()
        Try
            If Not _loadPending OrElse IsDisposed Then
                Exit Sub
            End If

            _loadPending = False
            LoadReminderList()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each call inserts another column at index 2, so this must run only once per form. The early
    ''' exit in frmReminder_Load and the pending flag make sure only one of the direct and deferred
    ''' paths calls it. The repository is created only when a database path is set and none exists
    ''' yet.
    ''' </summary>
    Private Sub LoadReminderList()
        Try
            ChangeLanguage()
            If Not OM_DB_PATH.Equals("") AndAlso OMDB Is Nothing Then
                OMDB = New BELREDOR.OMDB.OMRepository(OM_DB_PATH)
            End If

            dgvReminder.Columns(0).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            dgvReminder.Tag = "R"
            Dim typeColumn = New TextAndImageColumn(TextAndImageType.Reminder)
            typeColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            typeColumn.ReadOnly = True
            typeColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgvReminder.Columns.Insert(2, typeColumn)

            Dim gridFont As New Font("Segoe UI", 9, FontStyle.Regular)
            dgvReminder.Columns(2).DefaultCellStyle.Font = gridFont

            modDoubleBuffer.DoubleBuffered(dgvReminder)
            StartDayViewClock()


            SetTemplateColor()
            InitSlimScrollBar()
            AddHandler Plugin.List.HideTitle, AddressOf OnHideTitle
            HideReminderTitle()
            BrowserControlDocumentWrite()
            AssignStyleSheet(webWeekCalendar)
            AddHandlers()
            mnuSyncReminder.Visible = PHost.IsAbove1_9_33Server()
            ToolTip1.SetToolTip(lblAddReminder, ChangeLanguageForText("New Event") & " Ctrl+R+N")
            ToolTip1.SetToolTip(lblDeleteReminder, ChangeLanguageForText("Delete Reminder"))
            ReminderActions.RequestLeaveUserSettings(0, True)
            LoadDefaultSettings()
            LoadTaskStatus()
            LoadLeaveSettings()
            LoadCalendarView()
            ReminderActions.CheckNotification()
            HideMonthview()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The title label is hidden while the host shows the right-side plugin. It is rechecked
    ''' whenever HideTitle is raised.
    ''' </summary>
    Private Sub HideReminderTitle()
        Try
            If _host.IsRightSidePluginEnabled() Then
                lblReminder1.Visible = False
            Else
                lblReminder1.Visible = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnHideTitle()
        Try
            HideReminderTitle()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the shown day to today and rebuilds it. If the grid has no current row, the selection
    ''' line throws and is only logged.
    ''' </summary>
    Private Sub LoadGridFirst()
        Try
            _dcDate = Now.Date
            LoadDayViewCalendar()
            dgvReminder.CurrentRow.Selected = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' LoadGrid clears and rebuilds the empty half-hour rows first, so LoadReminderforDate fills a
    ''' fresh grid for _dcDate.
    ''' </summary>
    Private Sub LoadDayViewCalendar()
        Try

            LoadGrid()
            LoadReminderforDate(_dcDate)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


End Class
