Imports BELREDOR.Common
' The calendar forms call AddHandlers when they open and RemoveHandlers when they close; these
' join each form's On... methods to the events they answer.

Partial Public Class CalendarMonthView
    Private Sub AddHandlers()
        AddHandler Template.OnThemeChange, AddressOf OnThemeChange
        AddHandler EventHandlers.DismissNotification, AddressOf OnDismissNotification
        AddHandler EventHandlers.LeaveCountNotify, AddressOf OnLeaveCountNotify
        AddHandler EventHandlers.LeaveUserSettings, AddressOf OnLeaveUserSettings
        AddHandler EventHandlers.UserLeaves, AddressOf ThreadLoadCalendarEvents
        AddHandler EventHandlers.ToggleOtherCalendarImage, AddressOf OnToggleOtherCalendarImage
        AddHandler CalendarSettingsEventHandlers.MessageReceived, AddressOf OnThreadMessageReceived
        AddHandler BELREDOR.Plugin.TaskEventHandlers.ReloadTasks, AddressOf OnReloadTasks
        AddHandler BELREDOR.Plugin.TaskEventHandlers.DeletedTasks, AddressOf OnDeletedTasks
    End Sub

    Private Sub RemoveHandlers()
        RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
        RemoveHandler EventHandlers.DismissNotification, AddressOf OnDismissNotification
        RemoveHandler EventHandlers.LeaveCountNotify, AddressOf OnLeaveCountNotify
        RemoveHandler EventHandlers.LeaveUserSettings, AddressOf OnLeaveUserSettings
        RemoveHandler EventHandlers.UserLeaves, AddressOf ThreadLoadCalendarEvents
        RemoveHandler EventHandlers.ToggleOtherCalendarImage, AddressOf OnToggleOtherCalendarImage
        RemoveHandler CalendarSettingsEventHandlers.MessageReceived, AddressOf OnThreadMessageReceived
        RemoveHandler BELREDOR.Plugin.TaskEventHandlers.ReloadTasks, AddressOf OnReloadTasks
        RemoveHandler BELREDOR.Plugin.TaskEventHandlers.DeletedTasks, AddressOf OnDeletedTasks
    End Sub
End Class

Partial Class frmReminder
    ' First shown grid row, kept by frmAddReminder across a reload of the list.
    Public ScrollRowIndex As Integer

    ' frmAddReminder moves the day view to a date (the older screens had a date picker for it).
    Public Sub SetValueToDatePicker(dt As Date)
        LoadReminderforDate(dt)
    End Sub

    Private Sub AddHandlers()
        AddHandler Template.OnThemeChange, AddressOf OnThemeChange
        AddHandler MyBase.FocusList, AddressOf OnFocusList
        AddHandler EventHandlers.DismissNotification, AddressOf OnDismissNotification
        AddHandler EventHandlers.LeaveCountNotify, AddressOf OnLeaveCountNotify
        AddHandler EventHandlers.LeaveUserSettings, AddressOf OnLeaveUserSettings
        AddHandler BELREDOR.Plugin.EventHandlers.SyncCompleted, AddressOf OnSyncCompleted
        AddHandler BELREDOR.Plugin.TaskEventHandlers.DeletedTasks, AddressOf OnDeletedTasks
        AddHandler BELREDOR.Plugin.TaskEventHandlers.UpdateSyncStatus, AddressOf OnUpdateSyncStatus
    End Sub

    Private Sub RemoveHandlers()
        RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
        RemoveHandler MyBase.FocusList, AddressOf OnFocusList
        RemoveHandler EventHandlers.DismissNotification, AddressOf OnDismissNotification
        RemoveHandler EventHandlers.LeaveCountNotify, AddressOf OnLeaveCountNotify
        RemoveHandler EventHandlers.LeaveUserSettings, AddressOf OnLeaveUserSettings
        RemoveHandler BELREDOR.Plugin.EventHandlers.SyncCompleted, AddressOf OnSyncCompleted
        RemoveHandler BELREDOR.Plugin.TaskEventHandlers.DeletedTasks, AddressOf OnDeletedTasks
        RemoveHandler BELREDOR.Plugin.TaskEventHandlers.UpdateSyncStatus, AddressOf OnUpdateSyncStatus
    End Sub
End Class

Partial Public Class AddMeeting
    Private Sub AddHandlers()
        AddHandler Template.OnThemeChange, AddressOf OnThemeChange
        AddHandler EventHandlers.LeaveUserSettings, AddressOf OnLeaveUserSettings
        AddHandler BELREDOR.Plugin.EventHandlers.DeleteNotes, AddressOf OnDeleteReminders
        AddHandler BELREDOR.Plugin.TaskEventHandlers.ReloadTasks, AddressOf OnReloadTasks
        AddHandler BELREDOR.Plugin.TaskEventHandlers.BeforeDeletedTasks, AddressOf OnBeforeDeletedTasks
        AddHandler BELREDOR.Plugin.TaskEventHandlers.DeletedTasks, AddressOf OnDeletedTasks
        AddHandler BELREDOR.Plugin.TaskEventHandlers.AddResponse, AddressOf OnAddResponse
    End Sub

    Private Sub RemoveHandlers()
        RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
        RemoveHandler EventHandlers.LeaveUserSettings, AddressOf OnLeaveUserSettings
        RemoveHandler BELREDOR.Plugin.EventHandlers.DeleteNotes, AddressOf OnDeleteReminders
        RemoveHandler BELREDOR.Plugin.TaskEventHandlers.ReloadTasks, AddressOf OnReloadTasks
        RemoveHandler BELREDOR.Plugin.TaskEventHandlers.BeforeDeletedTasks, AddressOf OnBeforeDeletedTasks
        RemoveHandler BELREDOR.Plugin.TaskEventHandlers.DeletedTasks, AddressOf OnDeletedTasks
        RemoveHandler BELREDOR.Plugin.TaskEventHandlers.AddResponse, AddressOf OnAddResponse
    End Sub
End Class

Partial Class AddOtherCalendar
    Private Sub AddHandlers()
        AddHandler Template.OnThemeChange, AddressOf OnThemeChange
    End Sub

    Private Sub RemoveHandlers()
        RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
    End Sub
End Class
