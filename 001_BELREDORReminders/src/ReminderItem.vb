Imports BELREDOR.OMDB.DTO

''' <summary>
''' One due reminder in the ReminderNotification popup: title, time, and Snooze, Dismiss and (for
''' tasks) Status links. Snooze and Status open the popup's menus through OnSnoozeShow and
''' OnTaskStatus; Dismiss reports the reminder seen, clears its snooze time and closes the item.
''' </summary>
Public Class ReminderItem
    Inherits UserControl

    Public Event OnItemClosed(item As ReminderItem, closeMeOnly As Boolean)
    Public Event OnSnoozeShow(key As String, snoozeMin As Int16, reminderType As Int16, sender As Object, e As MouseEventArgs)
    Public Event OnTaskStatus(key As String, sender As Object, e As MouseEventArgs)

    Private ReadOnly _reminder As Reminder
    Private _snoozeMins As Int16
    Private ReadOnly lblTitle As New Label With {.AutoSize = False, .Dock = DockStyle.Top, .Height = 20, .Font = New Font("Segoe UI", 9.5!, FontStyle.Bold), .AutoEllipsis = True}
    Private ReadOnly lblTime As New Label With {.AutoSize = False, .Dock = DockStyle.Top, .Height = 18}
    Private ReadOnly pnlLinks As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 22, .FlowDirection = FlowDirection.RightToLeft}
    Private ReadOnly lblDismiss As New LinkLabel With {.AutoSize = True}
    Private ReadOnly lblSnooze As New LinkLabel With {.AutoSize = True}
    Private ReadOnly lblStatus As New LinkLabel With {.AutoSize = True}

    Public Sub New(reminder As Reminder)
        _reminder = reminder
        Height = 66
        Padding = New Padding(8, 4, 8, 4)
        lblTitle.Text = ReminderActions.GetEventDisplayTitle(ReminderType, reminder.Title, reminder.Details)
        ' One another user sent (ReminderActions.ReminderUser, with no title of its own) bears its sender as title and its name as details.
        If reminder.ReminderUserName IsNot Nothing AndAlso reminder.Title = reminder.ReminderUserName Then lblTitle.Text &= ": " & reminder.Details
        lblDismiss.Text = ChangeLanguageForText("Dismiss")
        lblSnooze.Text = ChangeLanguageForText("Snooze")
        lblStatus.Text = ChangeLanguageForText("Status")
        lblStatus.Visible = (ReminderType = ModRemind.ReminderType.Task OrElse ReminderType = ModRemind.ReminderType.OwnTask)
        pnlLinks.Controls.AddRange(New Control() {lblDismiss, lblSnooze, lblStatus})
        Controls.AddRange(New Control() {pnlLinks, lblTime, lblTitle})
        IsNotificationShowing = True
        CheckAndUpdateNotificationShowing()
        AddHandler lblDismiss.MouseClick, Sub(s, e) Dismiss()
        AddHandler lblSnooze.MouseClick, Sub(s, e) RaiseEvent OnSnoozeShow(ReminderKey, _snoozeMins, ReminderType, s, e)
        AddHandler lblStatus.MouseClick, Sub(s, e) RaiseEvent OnTaskStatus(ReminderKey, s, e)
    End Sub

    Public ReadOnly Property ReminderKey As String
        Get
            Return _reminder.Key
        End Get
    End Property

    Public ReadOnly Property ReminderType As Int16
        Get
            Return CShort(Val(_reminder.Type))
        End Get
    End Property

    Public ReadOnly Property EventID As Long
        Get
            Return _reminder.ReminderID
        End Get
    End Property

    Public ReadOnly Property RemoteServerID As Long
        Get
            Return _reminder.RemoteServerID
        End Get
    End Property

    Public ReadOnly Property IsRepeat As Boolean
        Get
            Return _reminder.Repeat = "1"
        End Get
    End Property

    ''' <summary>True while the time line still counts down to the event's start.</summary>
    Public Property IsNotificationShowing As Boolean

    ''' <summary>Rewrites the time line ("in 5 min", then the start time once it has come).</summary>
    Public Sub CheckAndUpdateNotificationShowing()
        Dim startTime As Date = If(_reminder.StartTime.Year > 1900, _reminder.StartTime, _reminder.ReminderTime)
        Dim mins As Long = CLng(Math.Ceiling((startTime - Now).TotalMinutes))
        If mins > 0 Then
            lblTime.Text = String.Format("{0} {1} {2}", ChangeLanguageForText("in"), mins, ChangeLanguageForText("min"))
        Else
            lblTime.Text = startTime.ToString("g")
            IsNotificationShowing = False
        End If
    End Sub

    Public Sub SetSnoozeMins(mins As Int16)
        _snoozeMins = mins
    End Sub

    Public Sub CloseMe(Optional closeMeOnly As Boolean = False)
        RaiseEvent OnItemClosed(Me, closeMeOnly)
    End Sub

    Private Sub Dismiss()
        Try
            ReminderActions.SendReminderSeenMessage(ReminderKey)
            ReminderActions.UpdateSnoozeTime(ReminderKey, ModRemind.MINDATE, ReminderType)
            If ReminderType <> 1 Then EventHandlers.RaiseDismissNotification(EventID, ReminderType, RemoteServerID)
            CloseMe()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
End Class
