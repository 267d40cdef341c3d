Imports BELREDOR.Common.Func

Public Class EventHandlers

    ''' <summary>
    ''' These events are Shared, so subscribers attach to the class itself and stay attached until
    ''' they remove their handler.
    ''' </summary>
    Public Shared Event ClosedTab(ByVal key As String)
    Public Shared Event SelectTab(ByVal key As String)
    Public Shared Event UnselectTab(ByVal key As String)
    Public Shared Event SentMail(ByVal messageID As String, ByVal errorMessage As String)


    ''' <summary>
    ''' The key passes through TrimKey before subscribers see it; if one handler throws, the
    ''' handlers after it are not called and the exception is only logged.
    ''' </summary>
    Public Shared Sub RaiseClosedTab(ByVal key As String)
        Try
            RaiseEvent ClosedTab(TrimKey(key))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseSelectTab(ByVal key As String)
        Try
            RaiseEvent SelectTab(TrimKey(key))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseUnselectTab(ByVal key As String)
        Try
            RaiseEvent UnselectTab(TrimKey(key))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Unlike the tab events, both values reach subscribers unchanged.
    ''' </summary>
    Public Shared Sub RaiseSentMail(ByVal messageID As String, ByVal errorMessage As String)
        Try
            RaiseEvent SentMail(messageID, errorMessage)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
