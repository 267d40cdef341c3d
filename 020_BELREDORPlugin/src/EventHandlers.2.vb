' Shared events let sync and note code notify listeners about reloads, completed syncs, history
' replies, deletions and edits. Each Raise method runs its handlers synchronously on the caller's
' thread, which can be a thread-pool thread during sync. An exception thrown by a handler is
' logged and swallowed, so it never reaches the raiser. Because the events are Shared, handlers
' stay attached until they are removed explicitly.
Namespace BELREDOR.Plugin
Public Class EventHandlers
    Public Shared Event ReloadNotes(resultArgNotes As SharedNotesResultArg)
    Public Shared Event SyncCompleted()
    Public Shared Event ReadNotesHistory(nHistory As NotesHistoryResponse)
    Public Shared Event DeleteNotes(messageID As String)
    Public Shared Event UpdateNotes(type As String, isNew As Boolean, key As String, title As String, description As String, txtformat As String, lastModifiedBy As Long?)

    Public Shared Sub RaiseReloadNotes(resultArgNotes As SharedNotesResultArg)
        Try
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
    ''' <summary>
    ''' Called from GetNotesHistory, which supplies the deserialized reply. That reply can be
    ''' Nothing if the response body was empty.
    ''' </summary>
    Public Shared Sub RaiseReadNotesHistory(nHistory As NotesHistoryResponse)
        Try
            RaiseEvent ReadNotesHistory(nHistory)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub RaiseUpdateNotes(type As String, isNew As Boolean, key As String, title As String, description As String, txtformat As String, lastModifiedBy As Long?)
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
