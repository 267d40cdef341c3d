' Offers one shared RefreshServer event. RaiseRefreshServer raises it and logs any exception a
' handler throws instead of passing it on.
Imports BELREDOR.Plugin

Public Class RSEventHandlers

    Public Shared Event RefreshServer()

    Public Shared Sub RaiseRefreshServer()
        Try
            RaiseEvent RefreshServer()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

End Class
