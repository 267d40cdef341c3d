' Provides one application-wide hub for task, sync, deletion, connection, login and messaging
' notifications. In Visual Basic, only the declaring class can raise its events, so other code
' fires these Shared events through the matching Raise methods. Each Raise method passes its
' arguments unchanged to RaiseEvent, which runs the subscribed handlers synchronously on the
' calling thread, in subscription order. An exception from a handler is caught and handed to
' DebugLog.Write instead of reaching the caller. Because the events are Shared, subscribers attach
' to the class rather than to an instance, and they stay referenced until they detach.
Option Strict On

Imports BELREDOR

Namespace BELREDOR.Plugin
''' <summary>
''' The class has no instance members, so every subscriber shares a single invocation list per
''' event.
''' </summary>
Public Class TaskEventHandlers

    ''' <summary>
    ''' When callers omit noNeedSorting and remoteServerID, RaiseReloadTasks sends False and 0 to
    ''' handlers.
    ''' </summary>
    Public Shared Event ReloadTasks(ByVal oTaskArgs As List(Of OTProjectTaskArgs), noNeedSorting As Boolean, ByVal remoteServerID As Long)
    Public Shared Event RefreshTasks()
    Public Shared Event DeletedTasks(taskIDs() As Long, source As String, remoteServerID As Long)
    Public Shared Event ChangeTaskType(ByVal pluginID As String, ByVal mode As String, ByVal key As String, name As String)
    Public Shared Event ChangeServerConnectionState(state As PluginConnectionState, errorMessage As String)
    Public Shared Event EnabledPlugin()
    Public Shared Event OTSignout()
    Public Shared Event AddResponse(success As Boolean, ByVal pTaskArg As PostTaskArg, errorMessage As String)
    Public Shared Event AfterAddEvent(pTaskArg As OTProjectTaskArgs)
    Public Shared Event UpdateEventStatus(source As String, eventID As Long, ByVal statusID As Long)
    ''' <summary>
    ''' AfterSyncTasks carries no key, so a handler that needs the key after a sync has to keep the
    ''' value it got from BeforeSyncTasks.
    ''' </summary>
    Public Shared Event BeforeSyncTasks(key As String)
    Public Shared Event AfterSyncTasks()
    ''' <summary>
    ''' This event has the same parameter list as DeletedTasks. Nothing in this class makes callers
    ''' raise BeforeDeletedTasks, DeletedTasks and AfterDeletedTasks in that order, so the sequence
    ''' depends on the callers.
    ''' </summary>
    Public Shared Event BeforeDeletedTasks(taskIDs() As Long, source As String, remoteServerID As Long)
    Public Shared Event AfterDeletedTasks()
    Public Shared Event BeforeTaskSendMessage(pluginID As String, type As String, ByVal msg As BELREDOR.Packet.protocol.client.Message)
    Public Shared Event TaskSendMessage(type As String, content As String, gKey As String, ByVal messageID As String)
    Public Shared Event UpdateOTOMUsers(otUsers As String)
    Public Shared Event TaskNotification(oTaskArgs As List(Of OTProjectTaskArgs), [source] As String, remoteServerID As Long)
    Public Shared Event EventDeletedFiles(files As String)
    Public Shared Event SelectTab(taskID As Long, remoteServerID As Long, arg1 As String)
    Public Shared Event UnselectTab(taskID As Long, remoteServerID As Long, arg1 As String)
    Public Shared Event UpdateSyncStatus(status As String)
    ''' <summary>
    ''' The response arrives as Object, so under Option Strict On a handler needs an explicit
    ''' conversion to read it as a specific type.
    ''' </summary>
    Public Shared Event OTLoginResponse(username As String, response As Object)

    ''' <summary>
    ''' If a handler throws, the handlers after it in the invocation list are skipped for this
    ''' raise, and the exception is only logged. With no subscribers, RaiseEvent does nothing.
    ''' </summary>
    Public Shared Sub RaiseReloadTasks(oTaskArgs As List(Of OTProjectTaskArgs), Optional noNeedSorting As Boolean = False, Optional remoteServerID As Long = 0)
        Try
            RaiseEvent ReloadTasks(oTaskArgs, noNeedSorting, remoteServerID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseRefreshTasks()
        Try
            RaiseEvent RefreshTasks()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseBeforeSyncTasks(key As String)
        Try
            RaiseEvent BeforeSyncTasks(key)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseAfterSyncTasks()
        Try
            RaiseEvent AfterSyncTasks()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Callers that omit remoteServerID send 0, so handlers cannot tell an omitted value from an
    ''' explicit 0.
    ''' </summary>
    Public Shared Sub RaiseBeforeDeletedTasks(taskIDs() As Long, [source] As String, Optional remoteServerID As Long = 0)
        Try
            RaiseEvent BeforeDeletedTasks(taskIDs, [source], remoteServerID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseAfterDeletedTasks()
        Try
            RaiseEvent AfterDeletedTasks()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseEventDeletedFiles(files As String)
        Try
            RaiseEvent EventDeletedFiles(files)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub


    ''' <summary>
    ''' This uses the same default of 0 as RaiseBeforeDeletedTasks, so both events in a deletion get
    ''' matching arguments when callers omit the server ID.
    ''' </summary>
    Public Shared Sub RaiseDeletedTasks(taskIDs() As Long, [source] As String, Optional remoteServerID As Long = 0)
        Try
            RaiseEvent DeletedTasks(taskIDs, [source], remoteServerID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseChangeTaskType(pluginID As String, mode As String, key As String, name As String)
        Try
            RaiseEvent ChangeTaskType(pluginID, mode, key, name)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The connection state and its error message travel together, and handlers get whatever the
    ''' caller passes for errorMessage, including Nothing.
    ''' </summary>
    Public Shared Sub RaiseChangeServerConnectionState(state As PluginConnectionState, errorMessage As String)
        Try
            RaiseEvent ChangeServerConnectionState(state, errorMessage)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseOTSignout()
        Try
            RaiseEvent OTSignout()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseEnabledPlugin()
        Try
            RaiseEvent EnabledPlugin()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Success and errorMessage are passed as separate values. The pairing between them is up to
    ''' the caller, because this method does not check it.
    ''' </summary>
    Public Shared Sub RaiseAddResponse(success As Boolean, ByVal pTaskArg As PostTaskArg, errorMessage As String)
        Try
            RaiseEvent AddResponse(success, pTaskArg, errorMessage)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseAfterAddEvent(pTaskArg As OTProjectTaskArgs)
        Try
            RaiseEvent AfterAddEvent(pTaskArg)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseUpdateEventStatus([source] As String, eventID As Long, statusID As Long)
        Try
            RaiseEvent UpdateEventStatus([source], eventID, statusID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When omitted, arg1 defaults to an empty string rather than Nothing, so handlers get a
    ''' non-null string unless the caller passes Nothing explicitly.
    ''' </summary>
    Public Shared Sub RaiseSelectTab(taskID As Long, Optional [remoteServerID] As Long = 0, Optional arg1 As String = "")
        Try
            RaiseEvent SelectTab(taskID, [remoteServerID], arg1)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This has the same defaults as RaiseSelectTab, so a select and its unselect can be raised
    ''' with matching arguments.
    ''' </summary>
    Public Shared Sub RaiseUnselectTab(taskID As Long, Optional [remoteServerID] As Long = 0, Optional arg1 As String = "")
        Try
            RaiseEvent UnselectTab(taskID, [remoteServerID], arg1)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseUpdateSyncStatus([status] As String)
        Try
            RaiseEvent UpdateSyncStatus([status])
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseBeforeTaskSendMessage(pluginID As String, type As String, ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            RaiseEvent BeforeTaskSendMessage(pluginID, type, msg)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' All four values are strings. A mistake in argument order would therefore compile without
    ''' error and reach handlers unnoticed.
    ''' </summary>
    Public Shared Sub RaiseTaskSendMessage(type As String, content As String, gKey As String, ByVal messageID As String)
        Try
            RaiseEvent TaskSendMessage(type, content, gKey, messageID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The list is passed by reference to every handler in turn, so a change one handler makes to
    ''' it is seen by the handlers after it and by the caller.
    ''' </summary>
    Public Shared Sub RaiseTaskNotification(oTaskArgs As List(Of OTProjectTaskArgs), [source] As String, Optional remoteServerID As Long = 0)
        Try
            RaiseEvent TaskNotification(oTaskArgs, [source], remoteServerID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseUpdateOTOMUsers(otUsers As String)
        Try
            RaiseEvent UpdateOTOMUsers(otUsers)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A failure in a login handler is only logged, so the caller continues as if every handler had
    ''' completed.
    ''' </summary>
    Public Shared Sub RaiseOTLoginResponse(username As String, response As Object)
        Try
            RaiseEvent OTLoginResponse(username, response)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
End Class
End Namespace
