' Notification filter that accepts a ticket when the current user follows it or is assigned to it,
' or when it has no assignee, with no chat required. Auto-close comes from
' TicketNotificationActions.
Imports BELREDOR.Common
Public Class MyTicketsAndUnassignedNotification
    Implements ITicketNotification

    Public Function IsValid(ByVal ticketId As String, ByVal assigneeID As String, ByVal content As String, ByVal followers As List(Of String)) As Boolean Implements ITicketNotification.IsValid
        Try
            Dim isFollower As Boolean
            Dim isNoAssignee As Boolean

            If (followers IsNot Nothing) AndAlso (followers.Contains(DCLIENT.UserID)) Then
                isFollower = True
            End If

            ' This covers both an empty assignee and the current user; for example, assignee
            ' Nothing with followers Nothing still returns True.
            If (String.IsNullOrEmpty(assigneeID)) OrElse (assigneeID = DCLIENT.UserID) Then
                isNoAssignee = True
            End If

            If (isFollower OrElse isNoAssignee) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' The exception is logged and the function returns False.
            LogData(ex)
        End Try

    End Function

    Public Function IsValidForAutoClose(ByVal ticketId As String) As Boolean Implements ITicketNotification.IsValidForAutoClose
        Try
            Return TicketNotificationActions.IsValidForAutoClose(ticketId)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class
