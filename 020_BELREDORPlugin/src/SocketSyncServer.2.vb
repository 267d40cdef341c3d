' Starts note synchronization with the server on thread-pool threads, for both normal notes and
' shared notes. The Thread* entry points set the NotesActions refresh flags, wrap their inputs in
' a SyncArg, and queue SynchronizeNotesWithServer or SynchronizeSharedNotesWithServer. Those
' workers skip the work unless the host is authenticated and not a peer client, then hand off to
' the NotesActions request steps. Exceptions are logged through DebugLog and never rethrown.
Imports System.Threading
Imports BELREDOR.User

Namespace BELREDOR.Plugin
Public Class SocketSyncServer
    Implements ISyncServer

    Public Sub ThreadSynchronizeNotesWithServer(pluginHost As IPluginHost, pluginID As String, dbPath As String, Optional remoteServerID As Long = -1) Implements ISyncServer.ThreadSynchronizeNotesWithServer
        Try
            Dim syncOps As New SyncArg With {.PluginHost = pluginHost, .PluginID = pluginID, .DBPath = dbPath, .RemoteServerID = remoteServerID}
            ' The first flag goes with normal notes and the second with shared notes, as the two
            ' single-kind entry points below show.
            NotesActions.SetNeedRefresh(True, True)

            ' The default of -1 queues both the normal sync and a full shared sync, while 5 queues
            ' only the shared sync for remote server 5; 0 passes this test and also selects the
            ' remote-server branch in the shared worker.
            If (remoteServerID <= 0) Then
                ThreadPool.QueueUserWorkItem(AddressOf SynchronizeNotesWithServer, syncOps)
            End If

            ThreadPool.QueueUserWorkItem(AddressOf SynchronizeSharedNotesWithServer, syncOps)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub ThreadSynchronizeNormalNotesWithServer(pluginHost As IPluginHost, pluginID As String, dbPath As String, Optional needRefresh As Boolean = False) Implements ISyncServer.ThreadSynchronizeNormalNotesWithServer
        Try
            NotesActions.SetNeedRefresh(needRefresh, False)
            ThreadPool.QueueUserWorkItem(AddressOf SynchronizeNotesWithServer, New SyncArg With {.PluginHost = pluginHost, .PluginID = pluginID, .DBPath = dbPath})
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub ThreadSynchronizeShareNotesWithServer(pluginHost As IPluginHost, pluginID As String, dbPath As String, Optional needRefresh As Boolean = False, Optional remoteServerID As Long = -1) Implements ISyncServer.ThreadSynchronizeShareNotesWithServer
        Try
            NotesActions.SetNeedRefresh(False, needRefresh)
            ThreadPool.QueueUserWorkItem(AddressOf SynchronizeSharedNotesWithServer, New SyncArg With {.PluginHost = pluginHost, .PluginID = pluginID, .DBPath = dbPath, .RemoteServerID = remoteServerID})
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Function SynchronizeNotesWithServer(sArg As SyncArg) As Boolean Implements ISyncServer.SynchronizeNotesWithServer
        Try

            ' Unauthenticated hosts and peer clients make no server request.
            If Not sArg.PluginHost.IsAuthenticated OrElse sArg.PluginHost.IsPeerClient Then
                Return False
            End If

            NotesActions.RequestNotesStep1(sArg)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        ' The method returns False on every path, so its result does not report success.
        Return False
    End Function

    Public Function SynchronizeSharedNotesWithServer(sArg As SyncArg) As SharedNotesResultArg Implements ISyncServer.SynchronizeSharedNotesWithServer
        Dim mArg As New SharedNotesResultArg()
        Try

            If Not sArg.PluginHost.IsAuthenticated OrElse sArg.PluginHost.IsPeerClient Then
                ' A skipped sync returns Nothing rather than the empty mArg returned after a
                ' request.
                Return Nothing
            End If

            If (sArg.RemoteServerID > -1) Then
                NotesActions.SyncRemoteServerSharedNotes(sArg.PluginID, sArg.DBPath, sArg.RemoteServerID)
            Else
                NotesActions.RequestSharedNotesStep1(sArg.PluginID, sArg.DBPath)
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return mArg
    End Function

    Public Function GetNotesHistory(pluginHost As IPluginHost, pluginID As String, dbPath As String, messageID As String) As NotesHistoryResponse Implements ISyncServer.GetNotesHistory
        Try
            ' Only pluginID and messageID reach the request, and the method returns Nothing either
            ' way.
            NotesActions.RequestNotesHistory(pluginID, messageID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return Nothing
    End Function
End Class
End Namespace
