' Drives the calendar filter menu for the reminder list. Each of five filter items toggles its own
' check mark, copies it into a matching ModRemind flag, saves it under a string key and reloads
' the events. The open month view is then told about the change. When a toggle arrives with
' isFromMonthView set, the save and the month view update are skipped and only the reload runs. A
' ToolStripMenuItem subclass is also defined that builds an item from a name, caption, mode tag,
' check state and click handler.
Imports BELREDOR.Common
Imports BELREDOR.Common.Func
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO

Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List

#Region "Class"
    Private Class ProjectMenuArgs
        Public Name, Key, Mode As String
        Public Checked As Boolean
    End Class

    Public Class ProjectToolStripMenuItem
        Inherits ToolStripMenuItem
        ''' <summary>
        ''' value becomes the item's Name and mode is kept in Tag. CheckOnClick is off, so whatever
        ''' handler is passed must set Checked itself.
        ''' </summary>
        Public Sub New(ByVal value As String, ByVal text As String, ByVal mode As String, checked As Boolean, handler As EventHandler)
            Me.Text = text
            Me.Visible = True
            Me.Name = value
            Me.Tag = mode
            Me.Margin = New Padding(0)
            Me.Padding = New Padding(0)
            Me.Checked = checked
            Me.CheckOnClick = False
            ' Only an item captioned exactly "None" is disabled, so clicking it never raises the
            ' handler.
            If Me.Text = "None" Then
                Me.Enabled = False
            End If
            AddHandler Me.Click, handler
        End Sub
    End Class
#End Region

#Region "Menu Events"
    ''' <summary>
    ''' type must be one of the five keys below. Any other value leaves enabled False, and unless
    ''' isFromMonthView is set, "False" is still saved under that key before the reload.
    ''' </summary>
    Private Sub MenuEventClicked(ByVal type As String, Optional ByVal isFromMonthView As Boolean = False)
        Dim enabled As Boolean
        Try
            Select Case type
                Case "TaskInCalendar"
                    mnuFilterTask.Checked = Not (mnuFilterTask.Checked)
                    ' The check mark is flipped first and then copied, so the menu, the flag and
                    ' enabled all hold the same value after each branch.
                    ModRemind.IS_TASK_ENABLED = mnuFilterTask.Checked
                    enabled = mnuFilterTask.Checked

                Case "MeetingInCalendar"
                    mnuFilterMeeting.Checked = Not (mnuFilterMeeting.Checked)
                    ModRemind.IS_MEETING_ENABLED = mnuFilterMeeting.Checked
                    enabled = mnuFilterMeeting.Checked

                Case "ReminderInCalendar"
                    mnuFilterReminder.Checked = Not (mnuFilterReminder.Checked)
                    ModRemind.IS_REMINDER_ENABLED = mnuFilterReminder.Checked
                    enabled = mnuFilterReminder.Checked

                Case "LeaveInCalendar"
                    mnuFilterLeave.Checked = Not (mnuFilterLeave.Checked)
                    ModRemind.IS_LEAVE_ENABLED = mnuFilterLeave.Checked
                    enabled = mnuFilterLeave.Checked

                Case "TimeOffInCalendar"
                    mnuFilterTimeOff.Checked = Not (mnuFilterTimeOff.Checked)
                    ModRemind.IS_TIMEOFF_ENABLED = mnuFilterTimeOff.Checked
                    enabled = mnuFilterTimeOff.Checked
            End Select
            If Not isFromMonthView Then
                ' CStr turns the Boolean into "True" or "False" for storage.
                OMDB.SaveSettingstoDB(type, CStr(enabled))
            End If
            ' Runs whether or not the change came from the month view, so the list always reflects
            ' the new flag.
            ReloadEvents()
            If Not isFromMonthView Then
                ' The month view is updated only when one is open.
                If ModRemind.CALENDAR_MONTH_VIEW_FORM IsNot Nothing Then
                    ModRemind.CALENDAR_MONTH_VIEW_FORM.SetEventCheckboxInMonthview(type, enabled)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' isFromMonthView defaults to False here, so a click on this menu both saves the setting and
    ''' updates the month view.
    ''' </summary>
    Private Sub mnuFilterTask_Click(sender As Object, e As EventArgs) Handles mnuFilterTask.Click
        Try
            MenuEventClicked("TaskInCalendar")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuFilterMeeting_Click(sender As Object, e As EventArgs) Handles mnuFilterMeeting.Click
        Try
            MenuEventClicked("MeetingInCalendar")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuFilterReminder_Click(sender As Object, e As EventArgs) Handles mnuFilterReminder.Click
        Try
            MenuEventClicked("ReminderInCalendar")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuFilterLeave_Click(sender As Object, e As EventArgs) Handles mnuFilterLeave.Click
        Try
            MenuEventClicked("LeaveInCalendar")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuFilterTimeOff_Click(sender As Object, e As EventArgs) Handles mnuFilterTimeOff.Click
        Try
            MenuEventClicked("TimeOffInCalendar")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

End Class
