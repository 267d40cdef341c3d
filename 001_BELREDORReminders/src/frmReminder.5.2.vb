' Drives a reminder list plugin: it shows and hides context menu items, marks past rows and sets
' the scroll position in the day grid, maps keyboard shortcuts to host actions, and fades an
' overlay label over the grid's edge control. Callbacks for refresh, sync completion and other
' events are posted to the form's UI thread with BeginInvoke. The fade uses shared state:
' _scrollbarTimer carries the direction in its Tag, and _scrollbarToggleValue counts the steps.
' EndScrollbarTimer resets the count to -1, so each new fade starts at step 0. Ctrl+R stores a key
' and a time that a later Ctrl+N reads.
Imports System.Drawing.Printing
Imports System.Globalization
Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports BELREDOR.File
Imports OM.Packet
Imports BELREDOR.OMDB
Imports BELREDOR.User
Imports BELREDOR.Leave.Admin
Imports DDay.iCal
Imports System.Threading
Imports System.Linq.Expressions
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports System.Runtime.InteropServices.ComTypes
Imports System.Security.AccessControl

Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List

    ' Current Parent PluginKey will be cached every time it changed
    ' To determine how many seconds are between pressing the key.


    Private Sub ShowDiscussMenu(eventType As Int16)
        ' This only ever sets the discuss item to visible and never hides it, so ResetContextMenus
        ' must run before it for event types outside the listed cases.
        Try
            Select Case eventType
                ' Discussion will now assigned only feedbacks. 27 Jan 2010
                Case 7, 8, 9
                    mnuDiscussEvent.Visible = True
            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowEditEventSepMenu(val As Boolean)
        Try
            ' separator next to edit event
            mnuEditEventSep.Visible = val
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides every event-specific item so that later Show* calls turn on only what applies to the
    ''' clicked event; the refresh and sync items are left alone.
    ''' </summary>
    Private Sub ResetContextMenus()
        Try
            mnuOpenEvent.Visible = False
            mnuDeleteEvent.Visible = False
            mnuDiscussEvent.Visible = False

            ' If No Users as options then also don't show the separator
            mnuEditEventSep.Visible = False
            mnuDuplicateEvent.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when _dcDate falls on today. It walks the rows top down and marks each row whose
    ''' start has passed, then scrolls to the current cell's row. CurrentCell must be set; otherwise
    ''' the exception is logged and nothing is scrolled.
    ''' </summary>
    Private Sub AssignGridColor(pbolAutomatic As Boolean)
        Try
            With dgvReminder
                Dim intTodayRowIndex As Integer
                Dim bolToday As Boolean
                ' DateDiff by day gives 0 exactly when _dcDate is on the same calendar day as
                ' today, whatever the time of day.
                bolToday = IIf(DateDiff(DateInterval.Day, Now.Date, _dcDate) = 0, True, False)

                Dim rowIndex As Integer
                rowIndex = .CurrentCell.RowIndex

                If bolToday Then
                    Dim i As Integer

                    For i = 0 To .RowCount - 1
                        ' Column 0's Tag is compared as minutes since midnight. At 10:30 the
                        ' threshold is 630, so rows tagged 540 and 600 are marked and the loop
                        ' stops at 660. This assumes the rows are sorted by time.
                        If (CInt(dgvReminder.Item(0, i).Tag) >= Hour(Now.ToLocalTime) * 60 + Minute(Now.ToLocalTime)) Then
                            Exit For
                        End If

                        ' Gives past rows a selection background equal to the grid background, so
                        ' selecting them shows no highlight.
                        dgvReminder.Item(2, i).Style.SelectionBackColor = Template.BACKGROUND_COLOR

                        intTodayRowIndex += 1
                        ' After the last row is marked, the counter equals RowCount, which is not
                        ' a valid row index, so the loop exits before scrolling there.
                        If intTodayRowIndex > .RowCount - 1 Then
                            Exit For
                        Else
                            .FirstDisplayedScrollingRowIndex = intTodayRowIndex
                        End If
                    Next

                    ' Both branches end by scrolling to the current cell's row, which overrides
                    ' the row chosen inside the loop.
                    If pbolAutomatic Then
                        .FirstDisplayedScrollingRowIndex = .CurrentCell.RowIndex
                    Else
                        .FirstDisplayedScrollingRowIndex = .CurrentCell.RowIndex
                    End If

                End If
            End With
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub mnuRefreshReminder_Click(sender As System.Object, e As System.EventArgs) Handles mnuRefreshReminder.Click
        RefreshReminder()
    End Sub

    Private Sub SyncReminder()
        Try
            UpdateCalendarStatus("Sync...")
            ReminderActions.SyncAll()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSyncReminder_Click(sender As System.Object, e As System.EventArgs) Handles mnuSyncReminder.Click
        SyncReminder()
    End Sub

    Private Sub RefreshReminder()
        Try
            ReloadEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Open particular meeting event
    Private Sub dgvReminder_CellMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvReminder.CellMouseDoubleClick
        Try
            If e.ColumnIndex <> 2 Then
                Exit Sub
            End If

            ' CurrentRowIndex is set before the calendar is queried, so that _iCalendar's Get*
            ' calls below refer to the clicked row.
            CurrentRowIndex = e.RowIndex

            Dim cellDetail As ReminderTextAndImageCell
            cellDetail = dgvReminder(2, e.RowIndex)

            ' Leaves month view before opening. An event ID of 0 opens with ID 0 and the fixed
            ' type 7; otherwise the calendar's event ID and type are passed. All other arguments
            ' are the same in both calls.
            PHost.SetCalendarMonthView(False)
            ' Open Event
            If _iCalendar.GetEventID() = 0 Then
                ' from specific month view
                ReminderActions.OpenMeeting(0, 7, TaskMode, TaskKey, False, "", Nothing, False, 0, 0, "", _iCalendar.GetRemoteServerID(), "", False, Nothing, 0)
            Else
                ReminderActions.OpenMeeting(_iCalendar.GetEventID(), _iCalendar.GetEventType(), TaskMode, TaskKey, False, "", Nothing, False, 0, 0, "", _iCalendar.GetRemoteServerID(), "", False, Nothing, 0)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The checks run in order: Alt+N, then Ctrl without Alt, then plain letters. Alt with any
    ''' other letter falls through to the letter search at the end.
    ''' </summary>
    Private Sub dgvReminder_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles dgvReminder.KeyDown
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.N
                        ' Meeting
                        DisplayReminder(True)
                        e.SuppressKeyPress = True
                        Exit Sub
                End Select
            End If

            If e.Control And Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.U
                        ' User List
                        PHost.ShowUserList()
                        e.SuppressKeyPress = True
                    Case Keys.I
                        ' Info
                        PHost.ShowPluginInformation()
                        e.SuppressKeyPress = True
                    Case Keys.S
                        ' Settings
                        PHost.ShowSettings()
                        e.SuppressKeyPress = True
                    ' Ctrl+R does nothing visible and does not suppress the key. It only records
                    ' the key and the time for the Ctrl+N check below.
                    Case Keys.R
                        _parentPluginKey = Keys.R
                        _parentPluginKeyTime = Now

                    Case Keys.P
                        ' Projects
                        PHost.ChangeReportListTab()
                        e.SuppressKeyPress = True
                    Case Keys.M
                        ' Messages
                        PHost.ChangeMailListTab()
                        e.SuppressKeyPress = True
                    Case Keys.D
                        ' Desk
                        PHost.ChangeDeskListTab()
                        e.SuppressKeyPress = True
                    Case Keys.E
                        ' Explorer
                        PHost.ChangeDriveListTab()
                        e.SuppressKeyPress = True
                    Case Keys.W
                        ' Wall
                        PHost.ChangeWallListTab()
                        e.SuppressKeyPress = True
                    Case Keys.T
                        ' Tasks
                        PHost.ChangeTaskListTab()
                        e.SuppressKeyPress = True
                    Case Keys.N
                        ' Notes
                        Dim durationSinceLastKeyPress As TimeSpan
                        ' _parentPluginKey is not cleared after use, so a second Ctrl+N within 600
                        ' ms of the same Ctrl+R also opens a new meeting.
                        durationSinceLastKeyPress = Now - _parentPluginKeyTime

                        ' Ctrl+R followed by Ctrl+N within the window opens a new meeting instead
                        ' of the Notes tab. The whole gap is checked: 0.4 s passes, 1.2 s does
                        ' not. The key press is not suppressed
                        ' on this path.
                        If durationSinceLastKeyPress.TotalMilliseconds < 600 AndAlso _parentPluginKey = Keys.R Then
                            ' Meeting
                            NewMeeting()
                        Else
                            PHost.ChangeNotesListTab()
                            e.SuppressKeyPress = True
                        End If
                    Case Else

                End Select

                ' Every Ctrl combination returns here, including unmatched ones, so Ctrl+letter
                ' never reaches the search box.
                Exit Sub
            End If

            ' Key codes A to Z equal the uppercase character codes 65 to 90. For example, Keys.F
            ' gives "F" as the first search character.
            Select Case e.KeyCode
                Case Keys.A To Keys.Z
                    _host.ShowSearchBox(ChrW(e.KeyCode))
            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnFocusList()
        Try
            ' Push Focus to late gotfocus (default)
            _iCalendar.FocusList()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The order matters: colors first, then the browser stylesheet, then a list reload. The script
    ''' call comes last, so if it fails (for example, no document is loaded), the exception is
    ''' logged after the grid has already been restyled.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetTemplateColor()
            AppendStyleSheet(webWeekCalendar)

            ' Refresh calendar
            mnuRefreshReminder_Click(Nothing, Nothing)

            webWeekCalendar.Document.InvokeScript("changecustomscrollbartheme", New String() {Func.GetCustomScrollbarTheme()})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' SuspendLayout is outside the Try and ResumeLayout is after it, so layout resumes even when
    ''' one of the color steps throws.
    ''' </summary>
    Private Sub SetTemplateColor()
        ' Set template color, use lists from Template Class
        SuspendLayout()

        Try
            _disabledColor = Template.ROW_DISABLED_BG_COLOR

            BuildDayViewPalette()

            dgvReminder.RowsDefaultCellStyle.SelectionBackColor = Template.ROW_SEL_BG_COLOR
            dgvReminder.RowsDefaultCellStyle.SelectionForeColor = Template.PLUGIN_FORE_COLOR
            dgvReminder.RowsDefaultCellStyle.ForeColor = Template.PLUGIN_FORE_COLOR

            dgvReminder.BackgroundColor = Template.BACKGROUND_COLOR
            dgvReminder.DefaultCellStyle.BackColor = Template.BACKGROUND_COLOR
            dgvReminder.GridColor = Template.PLUGIN_SEP_COLOR

            pnlTopReminder.BackColor = _host.GetLeftPanelBgColor
            lblHideScrollbar.BackColor = Template.BACKGROUND_COLOR

        Catch ex As Exception
            LogData(ex)
        End Try

        ResumeLayout()
    End Sub

    Private Sub OnDismissNotification(eventID As Long, eventType As Int16, remoteServerID As Int64)
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()

                                             End Sub))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hovering over the grid or the overlay label starts a fade-out of the label through the timer
    ''' path.
    ''' </summary>
    Private Sub dgvReminder_MouseHover(sender As System.Object, e As System.EventArgs) Handles dgvReminder.MouseHover, lblHideScrollbar.MouseHover
        Try

            ToggleHideScrollbarControl(False)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' MouseLeave also fires when the cursor moves from the grid onto the label that covers it. The
    ''' bounds test hides the edge again only when the cursor is truly outside; points exactly on
    ''' the border count as outside.
    ''' </summary>
    Private Sub dgvReminder_MouseLeave(sender As System.Object, e As System.EventArgs) Handles dgvReminder.MouseLeave, lblHideScrollbar.MouseLeave
        Try
            With dgvReminder
                Dim pnt As Point = .PointToClient(Cursor.Position)
                Dim w As Integer = .Width
                Dim h As Integer = .Height
                If pnt.X <= 0 OrElse pnt.X >= w OrElse pnt.Y <= 0 OrElse pnt.Y >= h Then
                    ToggleHideScrollbarControl(True)
                End If
            End With

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passing False fades the label out, and passing True fades it in. A fade-out that starts from
    ''' idle (counter -1) waits 150 ms before its first step, while other starts use 50 ms.
    ''' </summary>
    Public Sub StartScrollbarTimer(isShow As Boolean)
        Try
            Dim interval As Int16 = 50
            If isShow = False AndAlso _scrollbarToggleValue = -1 Then
                interval = 150
            ElseIf isShow Then
                ' If the label is already showing, a fade-in is not needed: the full color is
                ' restored and any running fade is stopped.
                If lblHideScrollbar.Visible Then
                    lblHideScrollbar.BackColor = Template.LEFT_BG_COLOR
                    EndScrollbarTimer()
                    Exit Sub
                End If
            End If


            ' While a fade is running, only the direction is changed and the step counter carries
            ' on. For example, a fade-in at step 1 (alpha 85) switched to a fade-out takes step 2,
            ' which gives arrColor(4-2-1) = 85, then step 3 gives 0 and hides the label.
            If _scrollbarTimer IsNot Nothing AndAlso _scrollbarTimer.Enabled Then
                _scrollbarTimer.Tag = isShow
                Exit Sub
            End If

            ' A new timer is created for each fade. EndScrollbarTimer disables it and drops the
            ' reference when the fade ends.
            _scrollbarTimer = New System.Windows.Forms.Timer
            _scrollbarTimer.Tag = isShow
            _scrollbarTimer.Enabled = True
            _scrollbarTimer.Interval = interval
            AddHandler _scrollbarTimer.Tick, AddressOf ScrollbarTimerElapsed

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The counter is reset even when no timer exists, so the next first tick increments it from -1
    ''' to step 0.
    ''' </summary>
    Public Sub EndScrollbarTimer()
        Try
            _scrollbarToggleValue = -1

            If _scrollbarTimer Is Nothing Then Return

            _scrollbarTimer.Enabled = False
            _scrollbarTimer = Nothing

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Posts a tick to the UI thread. BeginInvoke fails when the form has no handle, and such
    ''' errors are ignored rather than logged.
    ''' </summary>
    Private Sub ThreadScrollbarTimerElapsed()
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 ScrollbarTimerElapsed()
                                             End Sub))

        Catch ex As Exception
            ' do nothing

        End Try
    End Sub

    ''' <summary>
    ''' Each tick advances one of four alpha steps. Fading in uses 0, 85, 170, 255, and fading out
    ''' uses 255, 170, 85, 0. On step 3, visibility is set to the direction and the timer is ended.
    ''' </summary>
    Private Sub ScrollbarTimerElapsed()
        Try
            ' Sets the interval back to 50 ms after a possible 150 ms first delay.
            _scrollbarTimer.Interval = 50
            Dim isShow As Boolean = _scrollbarTimer.Tag

            Dim arrColor() As Int16 = {0, 85, 170, 255}
            Dim max As Int16 = arrColor.Length

            _scrollbarToggleValue += 1

            'reactivate lblHideScrollbar
            If isShow Then
                lblHideScrollbar.Visible = True
                lblHideScrollbar.BackColor = Color.FromArgb(arrColor(_scrollbarToggleValue), Template.LEFT_BG_COLOR)
            Else
                lblHideScrollbar.BackColor = Color.FromArgb(arrColor(max - _scrollbarToggleValue - 1), Template.LEFT_BG_COLOR)
            End If

            If _scrollbarToggleValue >= max - 1 Then
                lblHideScrollbar.Visible = isShow
                EndScrollbarTimer()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True asks for the label and False removes it. If the grid's child control at index 1 is
    ''' hidden, the label is hidden at once with no fade. When useTimer is False, the change happens
    ''' immediately.
    ''' </summary>
    Private Sub ToggleHideScrollbarControl(val As Boolean, Optional useTimer As Boolean = True)
        Try
            With dgvReminder
                If val AndAlso Not .Controls(1).Visible Then
                    lblHideScrollbar.Visible = False

                ElseIf Not useTimer Then
                    lblHideScrollbar.Visible = val

                Else
                    StartScrollbarTimer(val)

                End If
            End With

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An EventHandler-shaped entry point to CheckMouseInsideGrid, so it can be attached to events.
    ''' </summary>
    Private Sub ShowScrollBars(sender As System.Object, e As EventArgs)
        Try
            With dgvReminder

                CheckMouseInsideGrid()
            End With

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Brings the label back in line with the cursor without fading. Outside the grid, the label
    ''' follows the visibility of child control 1. Inside the grid, a visible label is hidden.
    ''' </summary>
    Private Sub CheckMouseInsideGrid()
        Try
            With dgvReminder
                Dim pnt As Point = .PointToClient(Cursor.Position)
                Dim w As Integer = .Width
                Dim h As Integer = .Height

                If pnt.X <= 0 OrElse pnt.X >= w OrElse pnt.Y <= 0 OrElse pnt.Y >= h Then
                    If .Controls(1).Visible AndAlso Not lblHideScrollbar.Visible Then
                        ToggleHideScrollbarControl(True, False)
                    ElseIf Not .Controls(1).Visible AndAlso lblHideScrollbar.Visible Then
                        ToggleHideScrollbarControl(False, False)
                    End If
                ElseIf lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(False, False)
                End If
            End With

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OnRefreshReminder(resultArgNotes As SharedNotesResultArg)
        Try
            ' BeginInvoke on a disposed form throws, so the call returns early. Otherwise
            ' RefreshReminder is queued on the form's UI thread, and the argument is not read.
            If Me.IsDisposed Then Exit Sub

            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 RefreshReminder()
                                             End Sub))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnSyncCompleted()
        Try
            ' Posting needs a window handle. The empty status tells UpdateCalendarStatus that sync
            ' has finished, which reverses the "Sync..." that SyncReminder set.
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New MethodInvoker(Sub()
                                                     UpdateCalendarStatus(String.Empty)
                                                 End Sub))
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub UpdateCalendarMonthView(eveList As List(Of BELREDOR.OMDB.DTO.Reminder))
        Try
            ' Only the "W" view type takes the list. With any other view type, the events are
            ' ignored.
            If _calendarViewType = "W" Then
                AddEvents(eveList, 0)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub UpdateCalendarStatus(status As String)
        Try
            ' A non-empty status turns the sync indicator on, and Nothing or "" turns it off.
            ToggleSyncStatus(Not String.IsNullOrEmpty(status))


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ToggleSyncStatus(val As Boolean)
        Try
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New MethodInvoker(Sub()
                                                 End Sub))
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblDeleteReminder_MouseHover(sender As Object, e As System.EventArgs) Handles lblDeleteReminder.MouseHover
        ' The delete icon changes on hover only while _opacityDeleteReminder is set, while the add
        ' icon always changes.
        If _opacityDeleteReminder Then
            lblDeleteReminder.Image = My.Resources.Resources.delete2_blue
        End If
    End Sub

    Private Sub lblDeleteReminder_MouseLeave(sender As Object, e As System.EventArgs) Handles lblDeleteReminder.MouseLeave
        If _opacityDeleteReminder Then
            lblDeleteReminder.Image = My.Resources.Resources.delete2
        End If
    End Sub

    Private Sub lblAddReminder_MouseHover(sender As Object, e As System.EventArgs) Handles lblAddReminder.MouseHover
        lblAddReminder.Image = My.Resources.Resources.add2_blue
    End Sub

    Private Sub lblAddReminder_MouseLeave(sender As Object, e As System.EventArgs) Handles lblAddReminder.MouseLeave
        lblAddReminder.Image = My.Resources.Resources.add2
    End Sub

    ''' <summary>
    ''' Room users are fetched once and reused for every reminder. Each valid reminder is placed in
    ''' the day view, and each invalid one is passed to ClearReminderByReminderID. LoadProjectMenus
    ''' runs once at the end. An exception on any reminder skips the rest of the list and the menu
    ''' reload.
    ''' </summary>
    Public Sub UpdateEventInDailyView(cEventList As List(Of BELREDOR.OMDB.DTO.Reminder), Optional remoteServerID As Int64 = 0)
        Try
            Dim dateMonth As Date = _dcDate

            Dim isEditable As Boolean
            Dim icsTypeInt As Int16
            Dim eventRoomUsers() As Int64

            eventRoomUsers = ReminderActions.GetRoomUsers(TaskMode, TaskKey)

            For Each eve As BELREDOR.OMDB.DTO.Reminder In cEventList
                ' When parsing fails, TryParse sets icsTypeInt to 0, so no value from the previous
                ' reminder carries over.
                Int16.TryParse(eve.Type, icsTypeInt)

                If IsValidEvent(dateMonth, eve, eventRoomUsers) Then


                    eve.ReminderTime = GetEventTime(dateMonth, eve.StartTime, eve.EndTime)

                    ' Only types 7 and 10 are checked for edit permission, and every other type is
                    ' shown as not editable. ModuleID is defaulted to 0 first, so the permission
                    ' call and the overload never receive Nothing.
                    isEditable = False
                    If eve.ModuleID Is Nothing Then eve.ModuleID = 0
                    If icsTypeInt = 7 OrElse icsTypeInt = 10 Then
                        isEditable = ReminderActions.HavePermissionToEdit(eve.Organizer,
                                                                    eve.CreatedBy,
                                                                    ConvertTypeToSource(icsTypeInt),
                                                                    eve.ModuleID,
                                                                    eve.UserRole,
                                                                    eve.OriginatedBy,
                                                                    "",
                                                                    0,
                                                                    0,
                                                                    False)
                    End If

                    ' Repeat counts as True only when it equals the string "1".
                    UpdateEventInDailyView(eve.ReminderID, eve.ReminderTime, eve.Title, eve.Details, icsTypeInt, eve.Repeat.Equals("1"), eve.Users, isEditable, eve.ProjectName, eve.Organizer, eve.CreatedBy, eve.TaskStatusID, eve.ModuleID, eve.Duration, remoteServerID, eve.CreatedName, eventRoomUsers)

                Else
                    ClearReminderByReminderID(eve.ReminderID, New Date(1900, 1, 1), icsTypeInt, True, 0)
                    Continue For
                End If

            Next

            LoadProjectMenus(TaskKey)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
