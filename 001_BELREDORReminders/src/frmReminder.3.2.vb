' Builds and drives the reminder form's day view. It is a 48-row grid of half-hour slots, and it
' also turns chat commands into reminders and opens, deletes and reads the reminder in the
' selected slot. Load creates the repository, inserts the lane column at index 2, starts timers
' and handlers, and loads settings and views. LoadGridFirst sets _dcDate to today and rebuilds the
' grid through LoadGrid, then fills reminders for that date. Chat requests go from
' OnAddReminderFromChat through AddReminderFromChatWindow and NewAction to
' ReminderActions.AddReminder. Slot methods share the grid's current cell and each row's column-0
' Tag of minutes since midnight, and most methods log exceptions and return a default.
Imports BELREDOR.Common
Imports BELREDOR.HostPluginCommon
Imports System.Runtime.InteropServices
Imports BELREDOR.Plugin
Imports System.Globalization
Imports System.Drawing.Drawing2D
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.User
Imports DDay.iCal
Imports BELREDOR.OMService
Imports BELREDOR.Packet
Imports BELREDOR.Login
Imports BELREDOR.Dialog
Imports System.Windows.Forms.VisualStyles
Imports System.Xml.Serialization
Imports System.Linq


Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List

#Region "Variable"
#End Region

    ''' <summary>
    ''' Clears the grid and adds one row per half hour, 48 in all. Even rows carry a bold hour label
    ''' and "00", and odd rows carry a blank label and "30". Column 0 of every row gets Tag = row
    ''' index * 30, so row 13 is tagged 390 (6:30).
    ''' </summary>
    Private Sub LoadGrid()
        Dim i As Integer, r As Integer
        Dim f As New Font("Tahoma", 8, FontStyle.Regular)
        Dim f1 As New Font("Tahoma", 8, FontStyle.Bold)
        Try
            dgvReminder.AllowUserToAddRows = False
            dgvReminder.Rows.Clear()
            dgvReminder.Refresh()

            ' r is the hour number written into the label of the next even row.
            r = 0
            ' A 1x1 bitmap serves as the empty lane image for every row.
            Dim bmpClear As New Bitmap(1, 1)
            dgvReminder.Columns(2).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            Tag = 0
            For i = 0 To 47
                If i Mod 2 > 0 Then
                    Dim arrRowValue() As String = {"", "30", ""}

                    dgvReminder.Rows.Add(arrRowValue)

                    dgvReminder.Rows(i).Height = 22

                    dgvReminder(0, i).ReadOnly = True

                    dgvReminder(0, i).Style.Font = f
                    dgvReminder(0, i).Style.BackColor = ROW_DISABLED_BG_COLOR
                    dgvReminder(0, i).Style.SelectionBackColor = ROW_DISABLED_BG_COLOR
                    dgvReminder(0, i).Style.SelectionForeColor = HEADER_FORE_COLOR
                    dgvReminder(1, i).Style.BackColor = ROW_DISABLED_BG_COLOR
                    dgvReminder(1, i).Style.SelectionForeColor = HEADER_FORE_COLOR
                    dgvReminder(1, i).Style.SelectionBackColor = ROW_DISABLED_BG_COLOR
                    ' cell style is same as active calendar, then mask as inactive Calendar
                    CType(dgvReminder(2, i), ReminderTextAndImageCell).priority = dgvReminder(1, i).Value
                    CType(dgvReminder(2, i), ReminderTextAndImageCell).Image = bmpClear
                    dgvReminder(0, i).Tag = i * 30
                Else
                    Dim arrRowValue() As String = {r.ToString(), "00", ""}
                    dgvReminder.Rows.Add(arrRowValue)

                    dgvReminder.Rows(i).Height = 22

                    dgvReminder(0, i).ReadOnly = True

                    dgvReminder(0, i).Style.BackColor = ROW_DISABLED_BG_COLOR
                    dgvReminder(0, i).Style.SelectionBackColor = ROW_DISABLED_BG_COLOR
                    dgvReminder(0, i).Style.SelectionForeColor = HEADER_FORE_COLOR

                    dgvReminder(1, i).Style.BackColor = ROW_DISABLED_BG_COLOR
                    dgvReminder(1, i).Style.SelectionForeColor = HEADER_FORE_COLOR
                    dgvReminder(1, i).Style.SelectionBackColor = ROW_DISABLED_BG_COLOR
                    ' Even rows pass "00" as the lane priority, so the two halves of an hour are
                    ' told apart.
                    CType(dgvReminder(2, i), ReminderTextAndImageCell).priority = dgvReminder(1, i).Value
                    CType(dgvReminder(2, i), ReminderTextAndImageCell).Image = bmpClear
                    dgvReminder(0, i).Style.Font = f1
                    r = r + 1

                    Dim timeFormat = String.Format("{0}", CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
                    ' The label resets only at row 24 under a 12-hour short time pattern. There r
                    ' has just become 13 after labelling noon "12", so row 26 shows "1". The
                    ' patterns "HH:mm" and "H:mm" keep counting on to 23.
                    If Not timeFormat.Equals("HH:mm") AndAlso Not timeFormat.Equals("H:mm") AndAlso i = 24 Then
                        r = 1
                    End If

                    dgvReminder(0, i).Tag = i * 30
                    ' Only even rows get a Tag on column 1; odd rows leave it unset.
                    dgvReminder(1, i).Tag = i * 30

                End If
            Next

            ' Row 0 is relabelled "12" under every pattern and marked AM. Row 46 (the 23:00 slot)
            ' gets "PM" in place of its "00".
            dgvReminder(0, 0).Value = "12"
            dgvReminder(1, 0).Value = "AM"
            dgvReminder(1, 46).Value = "PM"
            dgvReminder.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub OnOpenCalendarMonthView(ByVal st As Boolean)
        Try
            MonthViewClick(st, False)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a chat reminder request into a date and time, then adds it for the named recipient.
    ''' </summary>
    Private Sub OnAddReminderFromChat(ByVal displayName As String, ByVal msg As String, ByVal title As String, ByVal chatkey As String, ByVal MsgreminderOption As String)
        Dim lDate As DateTime
        Dim eType As Integer
        Try
            Dim d As DateTime = DateTime.Now

            ' A non-empty preset option is handled entirely here and returns. Free-text parsing of
            ' msg runs only when no option is given.
            If Not String.IsNullOrEmpty(MsgreminderOption) Then
                Select Case MsgreminderOption
                    Case "5mins"
                        d = d.AddMinutes(5)
                        ' Preset times drop seconds: at 10:07:45, "15mins" gives 10:22:00 today
                        ' or, past midnight, the next day.
                        lDate = New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0, 0)
                    Case "10mins"
                        d = d.AddMinutes(10)
                        lDate = New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0, 0)
                    Case "15mins"
                        d = d.AddMinutes(15)
                        lDate = New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0, 0)
                    Case "30mins"
                        d = d.AddMinutes(30)
                        lDate = New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0, 0)
                    Case "1hour"
                        d = d.AddHours(1)
                        lDate = New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0, 0)
                    Case "Custom"
                        Dim showCalendar As Boolean = False

                        PHost.SetCalendarMonthView(showCalendar)

                        ' Custom opens the reminder editor as a new entry (ID 0, type 1) on the
                        ' calendar's selected date, with msg as its text, instead of adding
                        ' directly.
                        DisplayReminder(_iCalendar.GetSelReminderDate, 0, 1, False, False, 0, msg)
                        Return

                End Select

                ' The preset path returns before the recipient check below, so eType is set here
                ' in the same way.
                eType = If(displayName.ToLower.Equals("me"), 0, 1)
                AddReminderFromChatWindow(lDate, eType, title, displayName, chatkey)

                Return
            End If

            ' Only "me" gives type 0; "all" and any other name both give type 1.
            If displayName.ToLower.Equals("me") Then
                eType = 0
            ElseIf displayName.ToLower.Equals("all") Then
                eType = 1
            Else
                eType = 1
            End If

            ' These are substring tests in this order ("at" only as a separate word), so the first
            ' keyword found in the text picks the branch.
            If msg.Contains("mins") Then
                Dim data As String
                ' Takes the two characters seven from the end, so the number must sit just before
                ' a closing " mins". For "in 20 mins" this gives "20", and the reminder falls 20
                ' minutes from now.
                data = msg.Substring(msg.Length - 7, 2)
                d = d.AddMinutes(CInt(data))
                lDate = New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0, 0)

            ElseIf (" " & msg & " ").Contains(" at ") Then
                Dim data As String
                Dim minu As String = "0"
                If msg.Contains(":") Then
                    ' With a colon, the time is the five characters before a closing AM/PM, so "at
                    ' 10:30PM" gives hour "10" and minute "30". Without one, "at 3PM" gives " 3",
                    ' trimmed to "3".
                    data = msg.Substring(msg.Length - 7, 5).Trim()
                    minu = Split(data, ":")(1)
                    data = Split(data, ":")(0)
                Else
                    data = msg.Substring(msg.Length - 4, 2).Trim()
                End If

                ' PM adds 12, so "at 3PM" becomes hour 15. "12PM" gives hour 12 and "12AM"
                ' gives hour 0.
                If (msg.Substring(msg.Length - 2, 2).Trim().ToUpper.Equals("PM")) Then
                    data = CStr(12 + CInt(data) Mod 12)
                ElseIf (msg.Substring(msg.Length - 2, 2).Trim().ToUpper.Equals("AM")) AndAlso CInt(data) = 12 Then
                    data = "0"
                End If

                ' The date is always today, even when the parsed time has already passed.
                lDate = New DateTime(d.Year, d.Month, d.Day, CInt(data), CInt(minu), 0, 0)
            ElseIf msg.Contains("on") Then 'on 17 Oct at 10AM
                ' The text after the first "on" (plus one separator) is split on spaces. values(0)
                ' is a month name, values(1) the day and values(2) the time.
                Dim data As String = msg.Substring(msg.IndexOf("on")).Trim
                data = data.Substring(3, data.Length - 3).Trim
                Dim values() As String = Split(data, " ")
                If values.Length < 3 Then
                    _host.ShowReminderNotification(chatkey, "Invalid Reminder")
                    Return
                End If

                ' Despite their names, hour holds the day, minute holds the hour and min holds the
                ' minutes.
                Dim hour As String = values(1)
                Dim minute As String
                Dim min As String = "0"
                If values(2).Contains(":") Then
                    ' For "10:30PM" the first five characters "10:30" give hour "10" and minutes
                    ' "30". Without a colon, "9AM" gives "9A", and stripping a/p leaves "9".
                    minute = values(2).Substring(0, 5).Trim
                    minute = minute.ToLower.Replace("p", "")
                    minute = minute.ToLower.Replace("a", "")
                    min = Split(minute, ":")(1)
                    minute = Split(minute, ":")(0)
                Else
                    minute = values(2).Substring(0, 2).ToLower.Replace("p", "").Replace("a", "").Trim
                End If

                ' Only the Month of the parsed "01-<month>-2011" string is used, so the fixed day
                ' and year do not matter.
                Dim month As Integer = ToDateTime("01-" & values(0) & "-2011").Month

                If values(2).ToUpper.Contains("PM") Then
                    ' "10PM" becomes 22 and "12PM" stays 12; the Integer result is stored back
                    ' into the String variable.
                    minute = 12 + CInt(minute) Mod 12
                ElseIf values(2).ToUpper.Contains("AM") AndAlso CInt(minute) = 12 Then
                    minute = "0"
                End If

                ' Always uses the current year, so "Jan 5" entered in December lands in the past.
                lDate = New DateTime(d.Year, month, CInt(hour), CInt(minute), CInt(min), 0, 0)
            Else
                _host.ShowReminderNotification(chatkey, "Invalid Reminder")
                Return
            End If

            AddReminderFromChatWindow(lDate, eType, title, displayName, chatkey)

        Catch ex As Exception
            ' Any parse failure ends here and tells the chat the reminder is invalid. Such
            ' failures include a too-short message for Substring, a non-numeric part or an
            ' impossible date.
            _host.ShowReminderNotification(chatkey, "Invalid Reminder")
            LogData(ex)
        End Try


    End Sub

    Private Sub SetMonthview()
        Try
            _host.SetCalendarMonthView(False)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Event handlers are detached first, then the day-view clock is stopped, the grid disposed and
    ''' the scrollbar timer ended.
    ''' </summary>
    Private Sub frmReminder_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            RemoveHandlers()

            EndDayViewClock()

            dgvReminder.Dispose()

            EndScrollbarTimer()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves semicolon-separated user IDs into "name1;name2;" with a trailing semicolon. IDs
    ''' with no user are skipped.
    ''' </summary>
    Private Function GetUsers(ByVal hip As String) As String
        Try
            Dim idList As New List(Of String)
            Dim UserName As String = ""
            idList = hip.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).ToList()
            ' Each string piece is converted to Long by the loop variable, so a non-numeric piece
            ' throws, is logged, and the function returns Nothing.
            For Each uid As Long In idList
                Dim user As UserInfo = UserServices.GetUser(uid)
                If Not user Is Nothing Then
                    UserName = UserName & user.Name & ";"
                End If
            Next
            Return UserName
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Records the grid's current row in CurrentRowIndex when a cell is selected. Otherwise it
    ''' returns the last stored value.
    ''' </summary>
    Public Function GetAndSetRowIndex() As Int16
        Try
            If Not dgvReminder.CurrentCell Is Nothing Then
                CurrentRowIndex = dgvReminder.CurrentCell.RowIndex
            End If

            Return CurrentRowIndex
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Collects the selected slot's date, reminder ID, type and remote server ID, then opens the
    ''' editor through the overload. With no row index (-1) the IDs stay 0.
    ''' </summary>
    Public Sub DisplayReminder(Optional ByVal isAddNew As Boolean = False)
        Try
            Dim stSDate As String = _iCalendar.GetSelReminderDate
            Dim intIndex As Int16 = _iCalendar.GetAndSetRowIndex

            Dim intID As Long, intType As Int16
            Dim rsID As Long
            If intIndex > -1 Then
                ' An empty lane in the disabled color opens with a start time five minutes from
                ' now instead of the slot's date.
                If dgvReminder(2, intIndex).Style.BackColor = _disabledColor AndAlso dgvReminder(2, intIndex).Value = Nothing Then
                    stSDate = ConvertFullDateWithoutSecond(DateAdd(DateInterval.Minute, 5, Now))
                End If
                intID = CType(dgvReminder(2, intIndex), ReminderTextAndImageCell).ReminderID
                intType = CType(dgvReminder(2, intIndex), ReminderTextAndImageCell).ReminderType
                rsID = CType(dgvReminder(2, intIndex), ReminderTextAndImageCell).RemoteServerID
            End If

            DisplayReminder(stSDate, intID, intType, isAddNew, False, rsID, "")


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the month view and then opens the meeting editor. isAddNew passes ID 0, so the editor
    ''' opens as new even when an ID is known.
    ''' </summary>
    Public Sub DisplayReminder(ByVal eventDate As String, ByVal eventID As Long, ByVal eventType As Short, _
                               Optional ByVal isAddNew As Boolean = False, Optional ByVal isEditMeeting As Boolean = False, Optional ByVal remoteServerID As Long = 0, Optional ByVal MsgReminder As String = "")
        Try
            PHost.SetCalendarMonthView(False)


            ReminderActions.OpenMeeting(If(isAddNew, 0, eventID), eventType, Me.TaskMode, Me.TaskKey, isEditMeeting, eventDate, Nothing, False, 0, 0, "", remoteServerID, MsgReminder, False, Nothing, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DeleteReminder()
        Dim bmpClear As New Bitmap(1, 1)
        Try
            Dim rmd As BELREDOR.OMDB.DTO.Reminder
            ' The reminder is looked up first by the calendar's event ID. When that finds nothing,
            ' the current user's reminder matching the selected lane text is used. If both fail,
            ' the method exits without asking.
            Dim eventId As Long = _iCalendar.GetEventID

            rmd = Me.OMDB.GetReminder(eventId)

            If rmd Is Nothing Then
                Dim evntText As String = _iCalendar.GetSelectedEventText
                If Not String.IsNullOrEmpty(evntText) Then
                    rmd = Me.OMDB.GetReminderforValue(UserServices.GetCurrentUserID, evntText)
                    If rmd Is Nothing Then
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If

            End If


            'message box 
            If MsgBox(ChangeLanguageForText("Are you sure to delete this event?"), MsgBoxStyle.Question + MsgBoxStyle.YesNo, PRODUCT_NAME) = MsgBoxResult.Yes Then
                ' After confirmation the event leaves the calendar and the database. The server is
                ' synced only when the host reports IsAbove1_9_33Server, and then the completion
                ' state is cleared.
                _iCalendar.DeleteEvent(eventId, rmd.Type)
                Me.OMDB.DeleteReminder(UserServices.GetCurrentUserID, rmd.Key, rmd.ReminderID)

                rmd = Nothing

                If PHost.IsAbove1_9_33Server Then
                    ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PHost, PLUGIN_ID, OM_DB_PATH, -1)
                End If
                _iCalendar.ClearEventCompleted()
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the lane text of the current row. With no current cell, the error is logged and
    ''' Nothing is returned.
    ''' </summary>
    Public Function GetSelectedEventText() As String
        Try
            Return dgvReminder(2, dgvReminder.CurrentCell.RowIndex).Value
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Blanks only the displayed image and text of the current lane; the stored reminder is not
    ''' touched.
    ''' </summary>
    Public Function ClearReminder()
        Try
            Dim bmpClear As New Bitmap(1, 1)
            CType(dgvReminder(2, dgvReminder.CurrentCell.RowIndex), ReminderTextAndImageCell).Image = bmpClear
            dgvReminder(2, dgvReminder.CurrentCell.RowIndex).Value = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns 0, the Long default, when there is no current cell.
    ''' </summary>
    Public Function GetDayViewReminderID() As Long
        Try
            Return CType(dgvReminder(2, dgvReminder.CurrentCell.RowIndex), ReminderTextAndImageCell).ReminderID
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetDayViewRemoteServerID() As Long
        Try
            Return CType(dgvReminder(2, dgvReminder.CurrentCell.RowIndex), ReminderTextAndImageCell).RemoteServerID
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Turns the current row's column-0 Tag (minutes since midnight) into "hh:mm:00 AM/PM" after
    ''' _dcDate. Tag 810 gives hours 13 and minutes 30, so "01:30:00 PM"; Tag 0 gives "12:00:00 AM"
    ''' and Tag 720 gives "12:00:00 PM".
    ''' </summary>
    Public Function GetDayViewReminderDate() As String
        Try

            Dim minutes As Long = CType(dgvReminder(0, dgvReminder.CurrentCell.RowIndex).Tag, Long)
            Dim timelane As Long = minutes \ 60
            Dim minutesleft As Long = minutes Mod 60

            Dim timeframe As String
            Dim ampm As String

            If timelane > 12 Then
                If timelane = 24 Then
                    timelane = 11
                Else
                    timelane = timelane - 12
                End If

                ampm = "PM" ' minutes >=720 And minutes < 1440

            ElseIf timelane = 12 Then
                ampm = "PM" 'minutes >=720 And minutes < 1440
            Else
                If timelane = 0 Then
                    timelane = 12
                End If

                ampm = "AM" 'minutes < 720
            End If

            If minutesleft = -1 Then
                minutesleft = 0
            End If

            timeframe = Format(timelane, "00") & ":" & Format(minutesleft, "00") & ":00 " & ampm
            Return ConvertDate(_dcDate) & " " & timeframe
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function IsRmdExist() As Boolean
        ' In a VB comparison an empty string equals Nothing, so a lane blanked by ClearReminder
        ' counts as having no reminder.
        Return dgvReminder(2, dgvReminder.CurrentCell.RowIndex).Value <> Nothing
    End Function


    ''' <summary>
    ''' Resolves the recipient and adds the reminder, then reports "Reminder added" to the chat.
    ''' </summary>
    Private Sub NewAction(Optional ByVal eDate As String = "", Optional ByVal mType As Integer = 0, Optional ByVal shortcut As Boolean = False, Optional ByVal msg As String = "", Optional ByVal displayname As String = "", Optional ByVal chatKey As String = "")
        Try

            Dim jid As String = String.Empty

            If Not String.IsNullOrEmpty(displayname) Then


                ' "all" sends to every user as a comma-joined ID list. "me", an empty name or an
                ' unknown name falls back to the current user.
                If displayname.ToLower.Equals("all") Then
                    jid = (String.Join(",", UserServices.GetUserList().Select(Function(u) u.UserId).ToArray()))
                Else
                    If Not displayname.ToLower.Equals("me") Then
                        Dim newUser As UserInfo = UserServices.GetUserByName(displayname)
                        If Not newUser Is Nothing Then
                            jid = newUser.UserId
                        End If
                    End If
                End If
            End If

            If String.IsNullOrEmpty(jid) Then
                jid = UserServices.GetCurrentUserID
            End If

            ReminderActions.AddReminder(String.Empty, 0, msg, eDate, jid, "", mType, 0, 0)

            _host.ShowReminderNotification(chatKey, "Reminder added")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The DateTime from OnAddReminderFromChat arrives here converted to a string and is passed on
    ''' unchanged.
    ''' </summary>
    Private Sub AddReminderFromChatWindow(Optional ByVal lDatee As String = "", Optional ByVal mtype As Integer = 0, Optional ByVal msgg As String = "", Optional ByVal displayname As String = "", Optional ByVal chatkey As String = "")
        Try
            NewAction(lDatee, mtype, True, msgg, displayname, chatkey)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Centres frm in the working area of the screen holding its current location. With Left 0,
    ''' Width 1920 and a 401-wide form, (1920 - 401) / 2 = 759.5 is rounded to even, giving x = 760.
    ''' </summary>
    Public Function GetCenterLocation(ByVal frm As Form) As Point


        frm.StartPosition = FormStartPosition.Manual
        Dim workScreen As Screen = Screen.FromPoint(frm.Location)
        Dim x As Integer = workScreen.WorkingArea.Left + (workScreen.WorkingArea.Width - frm.Width) / 2
        Dim y As Integer = workScreen.WorkingArea.Top + (workScreen.WorkingArea.Height - frm.Height) / 2

        Return New Point(x, y)

    End Function

    Private Sub frmReminder_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ChangeLanguage()

            ' A repository is created only when a database path is set and none exists yet.
            If Not OM_DB_PATH.Equals("") AndAlso Me.OMDB Is Nothing Then
                Me.OMDB = New BELREDOR.OMDB.OMRepository(OM_DB_PATH)
            End If

            dgvReminder.Columns(0).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dgvReminder.Tag = "R"

            Dim column As New TextAndImageColumn(TextAndImageType.Image)
            column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            column.ReadOnly = True
            column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

            ' The text-and-image column is inserted at index 2. LoadGrid's lane casts and the lane
            ' painting in CellPainting both address that index.
            dgvReminder.Columns.Insert(2, column)
            Dim f1 As New Font("Segoe UI", 9, FontStyle.Regular)

            dgvReminder.Columns(2).DefaultCellStyle.Font = f1


            Moddoublebuffer.DoubleBuffered(dgvReminder)

            StartDayViewClock()

            SetTemplateColor()
            AddHandler Plugin.List.HideTitle, AddressOf OnHideTitle

            HideReminderTitle()

            BrowserControlDocumentWrite()
            AssignStyleSheet(webWeekCalendar)

            AddHandlers()

            ' The sync menu item appears only when the host reports IsAbove1_9_33Server.
            mnuSyncReminder.Visible = PHost.IsAbove1_9_33Server

            ToolTip1.SetToolTip(lblAddReminder, ChangeLanguageForText("New Event") + " Ctrl+R+N")
            ToolTip1.SetToolTip(lblDeleteReminder, ChangeLanguageForText("Delete Reminder"))

            ' Leave-user settings are requested before default, task and leave settings load and
            ' the calendar view is built. The month view is hidden last.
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

    Private Sub HideReminderTitle()
        Try
            ' The title label is hidden whenever the host has its right-side plugin enabled.
            If _host.IsRightSidePluginEnabled Then
                lblReminder1.Visible = False
            Else
                lblReminder1.Visible = True
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handler for Plugin.List.HideTitle, attached in Load, that re-applies the title visibility.
    ''' </summary>
    Private Sub OnHideTitle()
        Try
            HideReminderTitle()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Day View"
    Private Sub LoadGridFirst()

        Try
            ' Resets the shown day to today before loading. If the grid has no current row
            ' afterwards, selecting it throws and is logged.
            _dcDate = Now.Date


            LoadDayViewCalendar()
            dgvReminder.CurrentRow.Selected = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadDayViewCalendar()
        Try

            ' LoadGrid clears all rows, so it must run before the reminders for _dcDate are placed
            ' into them.
            LoadGrid()
            LoadReminderforDate(_dcDate)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvReminder_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgvReminder.CellPainting
        Try
            ' Header cells (index -1) are left to default painting.
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then

                Return

            End If

            ' The palette is built lazily on the first painted cell, when _dvCaptionFont is still
            ' Nothing.
            If _dvCaptionFont Is Nothing Then
                BuildDayViewPalette()
            End If

            If e.ColumnIndex = 2 Then
                PaintDayViewLane(e)
            Else
                PaintDayViewGutter(e)
            End If

            ' Marking the event handled stops the grid's default painting over the custom lane and
            ' gutter drawing.
            e.Handled = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Blends two colors channel by channel, with weight1 clamped to 0..1. White mixed with black
    ''' at 0.25 gives 63.75, rounded to 64, and the result is fully opaque.
    ''' </summary>
    Private Shared Function DvMix(ByVal c1 As Color, ByVal c2 As Color, ByVal weight1 As Double) As Color
        Dim w1 As Double = Math.Max(0.0, Math.Min(1.0, weight1))
        Return Color.FromArgb(CInt((c1.R * w1) + (c2.R * (1.0 - w1))), CInt((c1.G * w1) + (c2.G * (1.0 - w1))), CInt((c1.B * w1) + (c2.B * (1.0 - w1))))
    End Function

    ''' <summary>
    ''' Weights the channels 299/587/114 per mille with integer division. Gray (128,128,128) gives
    ''' exactly 128, so it is not dark, while pure red gives 76, so it is dark.
    ''' </summary>
    Private Shared Function DvIsDark(ByVal c As Color) As Boolean
        Return ((((c.R * 299) + (c.G * 587)) + (c.B * 114)) \ 1000) < 128
    End Function
#End Region

End Class
