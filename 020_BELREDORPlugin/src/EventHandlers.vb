' Shared event hub that lets sync and note code notify the UI or other listeners without holding
' references to them. Each Raise method wraps its RaiseEvent in Try, so an exception thrown by a
' handler is logged instead of reaching the raising code, such as a thread-pool sync. Handlers run
' synchronously on whichever thread calls the Raise method.
Namespace BELREDOR.Plugin
Public Class EventHandlers

    Public Shared Event ReloadNotes(resultArgNotes As SharedNotesResultArg)
    Public Shared Event SyncCompleted()
    Public Shared Event ReadNotesHistory(nHistory As NotesHistoryResponse)
    Public Shared Event DeleteNotes(messageID As String)
    Public Shared Event UpdateNotes(type As String, isNew As Boolean, key As String, title As String, description As String, txtformat As String, lastModifiedBy As Nullable(Of Long))

    Public Shared Sub RaiseReloadNotes(resultArgNotes As SharedNotesResultArg)
        Try
            ' An exception from one handler stops later subscribers from running for this raise;
            ' it is then only logged.
            RaiseEvent ReloadNotes(resultArgNotes)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseSyncCompleted()
        Try
            RaiseEvent SyncCompleted()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseReadNotesHistory(nHistory As NotesHistoryResponse)
        Try
            RaiseEvent ReadNotesHistory(nHistory)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseUpdateNotes(type As String, isNew As Boolean, key As String, title As String, description As String, txtformat As String, lastModifiedBy As Nullable(Of Long))
        Try
            RaiseEvent UpdateNotes(type, isNew, key, title, description, txtformat, lastModifiedBy)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseDeleteNotes(messageID As String)
        Try
            RaiseEvent DeleteNotes(messageID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

End Class

End Namespace
