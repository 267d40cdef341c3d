''' <summary>
''' Acts as a static event hub. Each Raise method raises the matching shared event and catches and
''' logs any exception from a handler, so a failing subscriber never reaches the caller, such as
''' ProcessStarNotes. Under .NET multicast rules, a handler that throws stops the handlers after it
''' for that raise. Because the events are Shared, a subscription lasts until it is removed with
''' RemoveHandler.
''' </summary>
Public Class EventHandlers

    Public Shared Event ClosedTab(ByVal key As String)
    Public Shared Event SelectTab(ByVal key As String)
    Public Shared Event UnselectTab(ByVal key As String)

    Public Shared Event CheckedStickyNote(ByVal messageID As String, ByVal isSticky As Boolean)
    Public Shared Event ClosedStickyNote(ByVal messageID As String, ByVal isStickyopen As Boolean)

    ''' <summary>
    ''' ProcessStarNotes raises this whether or not the star message came from this session.
    ''' </summary>
    Public Shared Event ChangedStarNote(ByVal messageID As String, ByVal isStar As Boolean)

    ''' <summary>
    ''' isShared is True only when the list held more than one user.
    ''' </summary>
    Public Shared Event SavedSharedNotes(ByVal messageID As String, ByVal isShared As Boolean, ByVal shareNotesUsers As List(Of BELREDOR.OMDB.DTO.NotesUser))
    ''' <summary>
    ''' Raised when the share dialog closes with any result other than OK.
    ''' </summary>
    Public Shared Event CanceledSharedNotes(ByVal messageID As String)

    Public Shared Sub RaiseClosedTab(ByVal key As String)
        Try
            RaiseEvent ClosedTab(key)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseSelectTab(ByVal key As String)
        Try
            RaiseEvent SelectTab(key)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseUnselectTab(ByVal key As String)
        Try
            RaiseEvent UnselectTab(key)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseCheckedStickyNote(ByVal messageID As String, ByVal isSticky As Boolean)
        Try
            RaiseEvent CheckedStickyNote(messageID, isSticky)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseClosedStickyNote(ByVal messageID As String, ByVal isStickyopen As Boolean)
        Try
            RaiseEvent ClosedStickyNote(messageID, isStickyopen)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseChangedStarNote(ByVal messageID As String, ByVal isStar As Boolean)
        Try
            RaiseEvent ChangedStarNote(messageID, isStar)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseSavedSharedNotes(ByVal messageID As String, ByVal isShared As Boolean, ByVal shareNotesUsers As List(Of BELREDOR.OMDB.DTO.NotesUser))
        Try
            RaiseEvent SavedSharedNotes(messageID, isShared, shareNotesUsers)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseCanceledSharedNotes(ByVal messageID As String)
        Try
            RaiseEvent CanceledSharedNotes(messageID)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

End Class
