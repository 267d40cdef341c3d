' Handlers for the reminder form's toolbar and menus: creating a reminder, popping up the add
' menu, refreshing the week calendar and toggling which event kinds the calendar shows. The filter
' flags live in shared IS_*_ENABLED globals. LoadDefaultSettings copies stored values into those
' globals and then onto the menu checkmarks. Each filter click goes through MenuEventClicked,
' which flips the menu item and its global, persists it, reloads events and mirrors the change to
' the month view form. A nested menu-item class stores a key in Name and a mode in Tag.
Imports BELREDOR.User
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Plugin
Imports BELREDOR.Common.Func
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json

Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List



    Private Sub mnuReminderNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuReminderNew.Click
        Try
            ' Leaves month view before the reminder editor opens on the date currently selected in
            ' the calendar.
            PHost.SetCalendarMonthView(False)
            DisplayReminder(_iCalendar.GetSelReminderDate(), 0, 1, False, False, 0, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblAddReminder_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblAddReminder.MouseDown

        ' The y offset of 23 pixels drops the menu just below the label's top edge instead of
        ' covering it.
        mnuAddNew.Show(lblAddReminder, New Point(0, 23))

    End Sub
    Private Sub mnuRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefresh.Click
        Try

            ' Asks the hosted page's script to show its loading indicator (argument "1") before
            ' the notes are requested again.
            webWeekCalendar.Document.InvokeScript("togglelodingimg", New String() {CStr(1)})
            ReminderActions.RequestNotesAsFile()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Filter Menu"
    Public Sub LoadDefaultSettings()
        Try
            Dim types() = {"TaskInCalendar", "ReminderInCalendar", _
                          "MeetingInCalendar", "LeaveInCalendar", "TimeOffInCalendar", "HolidayInCalendar", "LoadStartupInCalendar", "SeparateWindowCalendar"}
            ' Only types with a stored value come back, so a missing setting keeps the flag's
            ' current value.
            Dim settings = OMDB.GetSettingsValue(types, False)

            If settings IsNot Nothing AndAlso settings.Count > 0 Then
                For Each item In settings
                    Select Case item.Type
                        Case "TaskInCalendar"
                            ' Values are read with CBool, so the "True"/"False" strings written by
                            ' MenuEventClicked through CStr round-trip cleanly.
                            IS_TASK_ENABLED = CBool(item.Value)
                        Case "ReminderInCalendar"
                            IS_REMINDER_ENABLED = CBool(item.Value)
                        Case "MeetingInCalendar"
                            IS_MEETING_ENABLED = CBool(item.Value)
                        Case "LeaveInCalendar"
                            IS_LEAVE_ENABLED = CBool(item.Value)
                        Case "TimeOffInCalendar"
                            IS_TIMEOFF_ENABLED = CBool(item.Value)
                        ' This flag is loaded but has no matching filter menu item below, so it is
                        ' never shown as a checkmark.
                        Case "HolidayInCalendar"
                            IS_HOLIDAY_ENABLED = CBool(item.Value)
                    End Select
                Next
            End If

            ' Runs even when nothing was stored, so the menus always reflect the globals' current
            ' values.
            mnuFilterTask.Checked = IS_TASK_ENABLED
            mnuFilterReminder.Checked = IS_REMINDER_ENABLED
            mnuFilterMeeting.Checked = IS_MEETING_ENABLED
            mnuFilterLeave.Checked = IS_LEAVE_ENABLED
            mnuFilterTimeOff.Checked = IS_TIMEOFF_ENABLED

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' type must be one of the five filter keys; an unrecognised key changes no flag, leaves
    ''' checked False, and (unless isFromMonthView) still saves "False" under that key.
    ''' isFromMonthView is True when the month view started the change: then nothing is saved and
    ''' nothing is pushed back, because the month view already holds the new state.
    ''' </summary>
    Private Sub MenuEventClicked(ByVal type As String, Optional ByVal isFromMonthView As Boolean = False)
        Try
            Dim checked As Boolean
            ' Order matters in each case: the menu check is toggled first, and the global and
            ' local copies are read from it.
            Select Case type
                Case "TaskInCalendar"
                    mnuFilterTask.Checked = Not mnuFilterTask.Checked
                    IS_TASK_ENABLED = mnuFilterTask.Checked
                    checked = mnuFilterTask.Checked
                Case "MeetingInCalendar"
                    mnuFilterMeeting.Checked = Not mnuFilterMeeting.Checked
                    IS_MEETING_ENABLED = mnuFilterMeeting.Checked
                    checked = mnuFilterMeeting.Checked
                Case "ReminderInCalendar"
                    mnuFilterReminder.Checked = Not mnuFilterReminder.Checked
                    IS_REMINDER_ENABLED = mnuFilterReminder.Checked
                    checked = mnuFilterReminder.Checked
                Case "LeaveInCalendar"
                    mnuFilterLeave.Checked = Not mnuFilterLeave.Checked
                    IS_LEAVE_ENABLED = mnuFilterLeave.Checked
                    checked = mnuFilterLeave.Checked
                Case "TimeOffInCalendar"
                    mnuFilterTimeOff.Checked = Not mnuFilterTimeOff.Checked
                    IS_TIMEOFF_ENABLED = mnuFilterTimeOff.Checked
                    checked = mnuFilterTimeOff.Checked
            End Select

            If Not isFromMonthView Then
                OMDB.SaveSettingstoDB(type, CStr(checked))
            End If

            ' Reload happens in both directions so the week calendar always redraws with the new
            ' filter.
            ReloadEvents()

            If Not isFromMonthView AndAlso CALENDAR_MONTH_VIEW_FORM IsNot Nothing Then
                CALENDAR_MONTH_VIEW_FORM.SetEventCheckboxInMonthview(type, checked)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuFilterTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFilterTask.Click
        Try
            MenuEventClicked("TaskInCalendar", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuFilterMeeting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFilterMeeting.Click
        Try
            MenuEventClicked("MeetingInCalendar", False)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub mnuFilterReminder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFilterReminder.Click
        Try
            MenuEventClicked("ReminderInCalendar", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuFilterLeave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFilterLeave.Click
        Try
            MenuEventClicked("LeaveInCalendar", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuFilterTimeOff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFilterTimeOff.Click
        Try
            MenuEventClicked("TimeOffInCalendar", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Carries the name, key, mode and checked state of a project menu entry.
    ''' </summary>
    Private Class ProjectMenuArgs
        Public Name As String
        Public Key As String
        Public Mode As String
        Public [Checked] As Boolean
    End Class

    ''' <summary>
    ''' Menu item whose Name holds the value key and whose Tag holds the mode, for the shared click
    ''' handler to read back.
    ''' </summary>
    Public Class ProjectToolStripMenuItem
        Inherits ToolStripMenuItem
        Public Sub New(ByVal value As String, ByVal text As String, ByVal mode As String, ByVal checked As Boolean, ByVal handler As EventHandler)
            Me.Text = text
            Me.Visible = True
            Me.Name = value
            Me.Tag = mode
            Me.Margin = New Padding(0)
            Me.Padding = New Padding(0)
            Me.Checked = checked
            ' Clicking does not toggle the check by itself; the checked state only changes when
            ' code sets it.
            Me.CheckOnClick = False

            ' An entry labelled "None" is shown but cannot be clicked.
            If Me.Text = "None" Then
                Me.Enabled = False
            End If

            AddHandler Me.Click, handler
        End Sub

    End Class
End Class
