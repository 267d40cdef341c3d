' Provides the shared types behind reminders and calendars: plain settings holders for calendar
' configuration, fixed prompt text for a leave bot, month constants for leave retention, a
' background purge timer and a keyed registry of open reminder display forms. ReminderDeleteTimer
' runs one purge as soon as it starts and then repeats it every 12 hours, deleting finished
' meetings and their event folders, past leaves and finished workflows. ReminderDisplayCollection
' wraps the global REMINDER_DISPLAY_COLLECTION dictionary, logging any errors instead of throwing
' them.
Imports MainUI
Imports Microsoft.VisualBasic.CallType
Imports Newtonsoft.Json
Imports BELREDOR.File
Imports BELREDOR.Leave.Admin
Imports OM.Message
Imports BELREDOR.OMDB.BLL
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Plugin
Imports BELREDOR.Task.Admin
Imports System.Globalization
Imports BELREDOR
Imports BELREDOR.Common
Imports OM.Packet.protocol
Imports OM.Packet
Imports OM.Packet.protocol.calendar

Partial Class ReminderActions
    ''' <summary>
    ''' when a reminder added/edited
    ''' </summary>
    Public Delegate Sub AddReminderEventEventHandler(eveList As List(Of Reminder))
    ''' <summary>
    ''' when a reminder duplicated
    ''' </summary>
    Public Delegate Sub DuplicateReminderEventEventHandler(eveList As List(Of Reminder))
End Class

''' <summary>
''' Departments is never initialized here, so it stays Nothing until it is assigned and must be
''' checked before use; CalendarType defaults to "persian".
''' </summary>
Public Class UserCalendarMySettings
    Public Departments() As String
    Public ICal As New CalendarICalArgs
    Public CalendarType As String = "persian"
End Class

Public Class UserCalendarSettings
    Inherits UserCalendarMySettings
    Public Calendars As New List(Of UserCalendarDetailArgs)
End Class

Public Class UserCalendarDetailArgs
    Public Name As String = String.Empty
    Public Key As String = String.Empty
    Public URL As String = String.Empty
    Public IsActive As Boolean
    Public Color As String = String.Empty
End Class

Public Class CalendarICalArgs
    Public URL As String = String.Empty
    Public Events() As String
    Public LeaveAcceptNotify As Boolean = True
End Class

Public Class DeleteLeaveTypes
    ''' <summary>
    ''' Each value is a count of months; DeleteFinishedMeetings multiplies the chosen one by 30 to
    ''' get days, so SIX_MONTHS gives 180 days.
    ''' </summary>
    Public Const ONE_YEAR As Short = 12
    Public Const SIX_MONTHS As Short = 6
    Public Const THREE_MONTHS As Short = 3
    Public Const TWO_YEARS As Short = 24
End Class

Public Class LeaveBot
    Public Const Question1 As String = "When do you want leave/permission?"
    Public Const Question2 As String = "Please enter the reason for leave"
    ''' <summary>
    ''' Example answers shown to the user with Question1.
    ''' </summary>
    Public Const Question1Ex As String = "Ex: 30m | 1h | t30m | t1h | 5 to 7pm | 5:30 to 7:30pm | t10 to 12pm | fh | sh | today | 1d | 2d | 1.5d | tomorrow | t | t1d | t2d | tfh | tsh | Dec 20 | Dec 20.5 | Dec 20fh | Dec 20sh | Dec 20 to Dec 21 | 28/01 to 29/01"
    Public Const Question2Ex As String = ""
    Public Const Question3 As String = "Are you sure to submit?"
    Public Const Question3Ex As String = "ex: Y / N"
End Class

Public Class ReminderDeleteTimer
    ''' <summary>
    ''' Shared by all callers; Nothing means no timer is running.
    ''' </summary>
    Private Shared _deleteTimer As Timers.Timer

    Public Shared Sub StartTimer()
        Try
            ' A second call returns early, so a running timer never gets a duplicate Elapsed
            ' handler.
            If Not _deleteTimer Is Nothing Then
                Exit Sub
            End If
            _deleteTimer = New Timers.Timer

            _deleteTimer.Enabled = True
            ' 12 * 60 * 60 * 1000 = 43,200,000 milliseconds.
            _deleteTimer.Interval = 12 * 60 * 60 * 1000 '12 hours
            AddHandler _deleteTimer.Elapsed, AddressOf TimerElapsed
            ' Purges once right away instead of waiting for the first 12-hour tick.
            DeleteFinishedMeetings()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub StopTimer()
        If Not _deleteTimer Is Nothing Then
            _deleteTimer.Enabled = False
            ' Clearing the reference lets a later StartTimer build a new timer.
            _deleteTimer = Nothing
        End If
    End Sub

    Private Shared Sub TimerElapsed()
        Try
            DeleteFinishedMeetings()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Shared Sub DeleteFinishedMeetings()
        Try
            Dim t As New OTProjectTask
            Dim keys() As String = Nothing
            t.DeleteFinishedMeetings(OTDB, keys, 30, 0)
            ' Event folders are removed only when keys comes back with entries.
            If Not keys Is Nothing AndAlso keys.Count > 0 Then
                EventFileWorker.DeleteEventFolders(keys)
            End If

            Dim cs As String = New OTSettings().GetSettingValue(OTDB, "calendar_settings")
            ' Falls back to twelve months when the setting is empty or has no Calendar section.
            Dim month As Short = DeleteLeaveTypes.ONE_YEAR
            If Not String.IsNullOrEmpty(cs) Then
                Dim calendar As BELREDOR.Plugin.CalendarSettings = ToClassObject(Of LeaveSettings)(cs).Calendar
                If Not calendar Is Nothing Then month = calendar.DeleteLeave
            End If
            ' Converts months to days at 30 days each, so twelve months becomes 360 days.
            t.DeletePastLeaves(OTDB, month * 30)

            Call New OTWorkflow().DeleteFinishedWorkflows(OTDB, 30)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
End Class

Public Class ReminderDisplayCollection
    Public Shared Sub Add(key As String, rDisplay As frmReminderDisplay)
        Try
            ' If the key is already present, the call returns early and the form registered first
            ' is kept.
            If Exists(key) Then Exit Sub
            REMINDER_DISPLAY_COLLECTION.Add(key, rDisplay)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub Remove(key As String)
        Try
            ' A Nothing key returns early.
            If key Is Nothing Then Exit Sub
            REMINDER_DISPLAY_COLLECTION.Remove(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If the lookup throws, the function returns False, its default value.
    ''' </summary>
    Private Shared Function Exists(key As String) As Boolean
        Try
            Return REMINDER_DISPLAY_COLLECTION.ContainsKey(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the key is missing or the lookup fails.
    ''' </summary>
    Public Shared Function GetReminderDisplay(key As String) As frmReminderDisplay
        Try
            If Exists(key) Then
                Return REMINDER_DISPLAY_COLLECTION(key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class
