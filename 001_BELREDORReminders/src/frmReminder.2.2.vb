' Sets up a calendar plugin list form and wires it to reminder sources. The constructor makes the
' form and its controls double-buffered and sets the tooltip, icons and plugin name. When the host
' raises Initiate, the form opens the reminder repository if a database path is set, then
' subscribes to the base form's calendar and chat events and to the shared ReminderActions events.
' Added or duplicated reminder lists both go to the calendar interface through AddMeetings.
' ChangeLanguage relabels the menus through ModRemind's translation lookup.
Imports DDay.iCal
Imports BELREDOR.Common
Imports System.Security.Cryptography
Imports BELREDOR.OMDB.DTO
Imports System.Globalization
Imports BELREDOR.Reminders.DTO
Imports dto = BELREDOR.OMDB.DTO
Imports Newtonsoft.Json
Imports System.Diagnostics.Eventing
Imports BELREDOR.OMDB

Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List

    Private _opacityDeleteReminder As Boolean = False
    Private _scrollbarToggleValue As Short = -1
    ''' <summary>
    ''' VB runs field initializers after MyBase.New and before InitializeComponent, so the helper
    ''' receives this form before its controls exist.
    ''' </summary>
    Private _calendarScript As New MeetingScriptHelper(Me)
    Private _dvLastTick As DateTime = DateTime.MinValue
#Region "Properties"
    ''' <summary>
    ''' Both reminder event handlers below pass their lists through this property to the _iCalendar
    ''' field kept elsewhere in the class.
    ''' </summary>
    Public ReadOnly Property CalendarInterface As ICalendar
        Get
            Return Me._iCalendar
        End Get
    End Property

    Public ReadOnly Property WcStartDate As Date
        Get
            Return (Me._wcStartDate)
        End Get
    End Property
#End Region
#Region "Form Events "
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
        Me.DoubleBuffered = True
        ' The whole form is double-buffered first, then the grid and top panel are set again
        ' explicitly, to reduce flicker when they repaint.
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
        Moddoublebuffer.DoubleBuffered(dgvReminder)
        Moddoublebuffer.DoubleBuffered(Me.pnlTopReminder)
        Me.ToolTipText = ChangeLanguageForText("Calendar")
        Me.Icon = My.Resources.calendar_unsel_light
        Me.DarkIcon = My.Resources.calendar_unsel
        Me.SelectedIcon = My.Resources.calendar_sel

        Me.Name = "Reminder"
        ' Name is set first because PluginName copies it, so both end up as "Reminder".
        Me.PluginName = Me.Name
    End Sub

    Private Sub frmReminder_Initiate() Handles MyBase.Initiate
        Try
            Me.ToggleDeleteReminderImage(False)
            ' The repository is created only for a non-empty path. A Nothing path makes Equals
            ' throw, and the Catch then logs it and skips the AddHandler lines below.
            If ModRemind.OM_DB_PATH.Equals("") = False Then
                Me.OMDB = New BELREDOR.OMDB.OMRepository(ModRemind.OM_DB_PATH)
            End If
            AddHandler MyBase.OpenCalendarMonthView, AddressOf Me.OnOpenCalendarMonthView
            AddHandler MyBase.AddReminderFromChat, AddressOf Me.OnAddReminderFromChat

            ' These handlers are attached to the ReminderActions events rather than to this form's
            ' own events.
            AddHandler ReminderActions.DuplicateReminderEvent, AddressOf OnDuplicateReminderEvent
            AddHandler ReminderActions.AddReminderEvent, AddressOf OnAddReminderEvent
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnAddReminderEvent(eveList As List(Of Reminder))
        Try
            ' Calendar errors are logged here and are not passed back to whoever raised the event.
            Me.CalendarInterface.AddMeetings(eveList, 0L)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnDuplicateReminderEvent(eveList As List(Of OMDB.DTO.Reminder))
        Try
            Me.CalendarInterface.AddMeetings(eveList, 0L)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

    Private Sub ChangeLanguage()
        Try
            ' With no host, or a host with no languages loaded, the menus keep their designer
            ' text.
            If PHost Is Nothing Then Exit Sub
            If PHost.LanguageCount = 0 Then Exit Sub
            Me.lblReminder1.Text = ChangeLanguageForText("Calendar")
            Me.mnuFilterTask.Text = ModRemind.ChangeLanguageForText("Task")
            Me.mnuFilterReminder.Text = ModRemind.ChangeLanguageForText("Reminder")
            Me.mnuFilterMeeting.Text = ModRemind.ChangeLanguageForText("Meeting")
            Me.mnuFilterLeave.Text = ModRemind.ChangeLanguageForText("Leave")
            Me.mnuFilterTimeOff.Text = ModRemind.ChangeLanguageForText("Time Off")
            Me.mnuRefresh.Text = ModRemind.ChangeLanguageForText("Refresh")
            Me.mnuNewEvent.Text = ModRemind.ChangeLanguageForText("New Event")
            Me.mnuOpenEvent.Text = ModRemind.ChangeLanguageForText("Open Event")
            Me.mnuDeleteEvent.Text = ModRemind.ChangeLanguageForText("Delete Event")
            Me.mnuDiscussEvent.Text = ModRemind.ChangeLanguageForText("Discuss")
            Me.mnuDuplicateEvent.Text = ModRemind.ChangeLanguageForText("Duplicate Event")
            Me.mnuRefreshReminder.Text = ModRemind.ChangeLanguageForText("Refresh Calendar")
            Me.mnuSyncReminder.Text = ModRemind.ChangeLanguageForText("Sync Calendar")
            Me.mnuLeaveNew.Text = ModRemind.ChangeLanguageForText("Leave")
            Me.mnuTimeOffNew.Text = ModRemind.ChangeLanguageForText("Time Off")
            Me.mnuReminderNew.Text = ModRemind.ChangeLanguageForText("Reminder")
            Me.mnuMeetingNew.Text = ModRemind.ChangeLanguageForText("Meeting")

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


End Class
