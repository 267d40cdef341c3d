' Notification filter that lets every ticket through, since IsValid returns True whatever its
' arguments are, while auto-close eligibility comes from the shared TicketNotificationActions
' rule.
Imports BELREDOR.Common
Public Class AllTicketsNotification
    Implements ITicketNotification

    Public Function IsValid(ByVal ticketId As String, ByVal assigneeID As String, ByVal content As String, ByVal followers As List(Of String)) As Boolean Implements ITicketNotification.IsValid
        Return True
    End Function

    Public Function IsValidForAutoClose(ByVal ticketId As String) As Boolean Implements ITicketNotification.IsValidForAutoClose
        Try
            Return TicketNotificationActions.IsValidForAutoClose(ticketId)
        Catch ex As Exception
            ' The exception is logged and the function falls through, returning the Boolean
            ' default False.
            LogData(ex)
        End Try
    End Function
End Class
