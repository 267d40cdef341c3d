' Hands note synchronization off to the thread pool and to NotesActions under the ISyncServer
' contract. The Thread* entry points set NotesActions' two refresh flags, pack their arguments
' into a SyncArg and queue SynchronizeNotesWithServer or SynchronizeSharedNotesWithServer, so the
' caller returns without waiting. Those workers do nothing when the host is unauthenticated or a
' peer client; otherwise they start the first request step in NotesActions. Exceptions go to
' DebugLog and are not rethrown.
Imports System.Threading

Namespace BELREDOR.Plugin
    Public Class SocketSyncServer
        Implements ISyncServer

#Region "ISyncServer"

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Queues shared sync always and normal sync only when remoteServerID is zero or below.
        ''' With the default -1 both sync the main server. With 5, only server 5's shared notes
        ''' sync. With 0, normal sync runs and shared sync targets remote server 0, because the
        ''' shared branch tests greater than -1.
        ''' </summary>
        Public Sub ThreadSynchronizeNotesWithServer(pluginHost As IPluginHost, pluginID As String, dbPath As String, Optional remoteServerID As Long = -1) Implements ISyncServer.ThreadSynchronizeNotesWithServer
            Try
                Dim sArg As New SyncArg With {
                    .PluginHost = pluginHost,
                    .PluginID = pluginID,
                    .DBPath = dbPath,
                    .RemoteServerID = remoteServerID
                }
                ' Both flags are set before anything is queued, so they are in place before a
                ' worker can run.
                NotesActions.SetNeedRefresh(True, True)
                If remoteServerID <= 0 Then
                    ThreadPool.QueueUserWorkItem(AddressOf SynchronizeNotesWithServer, sArg)
                End If
                ThreadPool.QueueUserWorkItem(AddressOf SynchronizeSharedNotesWithServer, sArg)
            Catch ex As Exception
                DebugLog.Write(ex)
            End Try
        End Sub

        Public Sub ThreadSynchronizeNormalNotesWithServer(pluginHost As IPluginHost, pluginID As String, dbPath As String, Optional needRefresh As Boolean = False) Implements ISyncServer.ThreadSynchronizeNormalNotesWithServer
            Try
                ' As the three entry points use it, the first flag goes with normal notes and the
                ' second with shared notes. Here only the normal flag follows needRefresh.
                NotesActions.SetNeedRefresh(needRefresh, False)
                ThreadPool.QueueUserWorkItem(AddressOf SynchronizeNotesWithServer, New SyncArg With {
                                             .PluginHost = pluginHost,
                                             .PluginID = pluginID,
                                             .DBPath = dbPath
                                             })
            Catch ex As Exception
                DebugLog.Write(ex)
            End Try
        End Sub

        Public Sub ThreadSynchronizeShareNotesWithServer(pluginHost As IPluginHost, pluginID As String, dbPath As String, Optional needRefresh As Boolean = False, Optional remoteServerID As Long = -1) Implements ISyncServer.ThreadSynchronizeShareNotesWithServer
            Try
                ' The normal-notes flag is cleared and only the shared flag follows needRefresh.
                NotesActions.SetNeedRefresh(False, needRefresh)
                ThreadPool.QueueUserWorkItem(AddressOf SynchronizeSharedNotesWithServer, New SyncArg With {
                                             .PluginHost = pluginHost,
                                             .PluginID = pluginID,
                                             .DBPath = dbPath,
                                             .RemoteServerID = remoteServerID
                                             })
            Catch ex As Exception
                DebugLog.Write(ex)
            End Try
        End Sub

        Public Function SynchronizeNotesWithServer(sArg As SyncArg) As Boolean Implements ISyncServer.SynchronizeNotesWithServer
            Try
                ' Every path returns False, so the result says nothing about whether sync started
                ' or succeeded.
                If Not sArg.PluginHost.IsAuthenticated OrElse sArg.PluginHost.IsPeerClient Then Return False
                NotesActions.RequestNotesStep1(sArg)
            Catch ex As Exception
                DebugLog.Write(ex)
            End Try
            Return False
        End Function

        Public Function SynchronizeSharedNotesWithServer(sArg As SyncArg) As SharedNotesResultArg Implements ISyncServer.SynchronizeSharedNotesWithServer
            Dim result As New SharedNotesResultArg
            Try
                ' A skipped call returns Nothing, but a call that fails inside the Try returns an
                ' empty result. Callers must handle both.
                If Not sArg.PluginHost.IsAuthenticated OrElse sArg.PluginHost.IsPeerClient Then Return Nothing
                If (sArg.RemoteServerID > -1) Then
                    NotesActions.SyncRemoteServerSharedNotes(sArg.PluginID, sArg.DBPath, sArg.RemoteServerID)
                Else
                    NotesActions.RequestSharedNotesStep1(sArg.PluginID, sArg.DBPath)
                End If
            Catch ex As Exception
                DebugLog.Write(ex)
            End Try
            ' The result is returned exactly as constructed; no field of it is set here.
            Return result
        End Function

        ''' <summary>
        ''' This only sends a history request for messageID and returns Nothing on every path. The
        ''' pluginHost and dbPath arguments are not used.
        ''' </summary>
        Public Function GetNotesHistory(pluginHost As IPluginHost, pluginID As String, dbPath As String, messageID As String) As NotesHistoryResponse Implements ISyncServer.GetNotesHistory
            Try
                NotesActions.RequestNotesHistory(pluginID, messageID)
            Catch ex As Exception
                DebugLog.Write(ex)
            End Try
            Return Nothing
        End Function

#End Region

    End Class

End Namespace
