' Passes notifications between parts of the program through shared events, so senders and
' receivers never hold references to each other. Each Raise method fires one event with its
' arguments. It also catches any exception a handler throws and logs it through Func.LogData
' instead of passing it back to the caller. Because the events are Shared, handlers attach to the
' class itself and stay attached until RemoveHandler is called.
Imports DDay.iCal
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Common
Imports System.String

''' <summary>
''' Raising an event with no handlers does nothing. If one handler throws, the exception ends that
''' raise, so handlers later in the invocation list are not called.
''' </summary>
Public Class EventHandlers
    Public Shared Event NewReminder(ByVal reminder As Reminder)
    Public Shared Event DismissNotification(eventID As Long, eventType As Int16, remoteServerID As Long)
    Public Shared Event LeaveUserSettings(uLeaveSettings As Plugin.UserLeaveSettings, needRefresh As Boolean, remoteServerID As Long)
    Public Shared Event LeaveCountNotify(cnt As Int16)
    Public Shared Event UserLeaves(eLst As List(Of BELREDOR.OMDB.DTO.Reminder), isCompleted As Boolean)
    Public Shared Event UserLeave(eDetail As OTProjectTaskArgs)
    Public Shared Event RefreshMonthEvents()
    Public Shared Event ToggleOtherCalendarImage(key As String, val As Boolean, errorMessage As String)
    Public Shared Event ModuleReady()

    ''' <summary>
    ''' The beep sounds before the event is raised, so it plays even when no handler is attached or
    ''' a handler throws.
    ''' </summary>
    Public Shared Sub RaiseNewReminder(reminder As Reminder)
        Try
            Beep()
            RaiseEvent NewReminder(reminder)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When omitted, remoteServerID is 0, and that 0 reaches handlers unchanged.
    ''' </summary>
    Public Shared Sub RaiseDismissNotification(eventID As Long, eventType As Int16, Optional remoteServerID As Long = 0)
        Try
            RaiseEvent DismissNotification(eventID, eventType, remoteServerID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseLeaveUserSettings(uLeaveSettings As Plugin.UserLeaveSettings, needRefresh As Boolean, Optional remoteServerID As Long = 0)
        Try
            RaiseEvent LeaveUserSettings(uLeaveSettings, needRefresh, remoteServerID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseLeaveCountNotify(cnt As Int16)
        Try
            RaiseEvent LeaveCountNotify(cnt)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When omitted, isCompleted is True, so callers that leave it out report the list as complete.
    ''' </summary>
    Public Shared Sub RaiseUserLeaves(eLst As List(Of BELREDOR.OMDB.DTO.Reminder), Optional isCompleted As Boolean = True)
        Try
            RaiseEvent UserLeaves(eLst, isCompleted)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseUserLeave(eDetail As OTProjectTaskArgs)
        Try
            RaiseEvent UserLeave(eDetail)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseRefreshMonthEvents()
        Try
            RaiseEvent RefreshMonthEvents()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When omitted, errorMessage is an empty string.
    ''' </summary>
    Public Shared Sub RaiseToggleOtherCalendarImage(key As String, val As Boolean, Optional errorMessage As String = "")
        Try
            RaiseEvent ToggleOtherCalendarImage(key, val, errorMessage)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' As in the other Raise methods, exceptions from ModuleReady handlers are logged and
    ''' swallowed, so the caller carries on regardless.
    ''' </summary>
    Public Shared Sub RaiseModuleReady()
        Try
            RaiseEvent ModuleReady()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
