' Notification filter that accepts a ticket when the current user is in its follower list or is
' its non-empty assignee, without checking for a chat. Exceptions are logged and give False.
Imports BELREDOR.Common
Public Class MyTicketsNotification
    Implements ITicketNotification


    Public Function IsValid(ByVal ticketId As String, ByVal assigneeID As String, ByVal content As String, ByVal followers As List(Of String)) As Boolean Implements ITicketNotification.IsValid
        Try
            Dim isFollower As Boolean
            Dim isAssignee As Boolean

            If (followers IsNot Nothing) AndAlso (followers.Contains(DCLIENT.UserID)) Then
                isFollower = True
            End If

            ' The empty check keeps unassigned tickets from matching; for example, assignee ""
            ' with no followers gives False.
            If (Not String.IsNullOrEmpty(assigneeID)) AndAlso (assigneeID = DCLIENT.UserID) Then
                isAssignee = True
            End If

            If (isFollower OrElse isAssignee) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function IsValidForAutoClose(ByVal ticketId As String) As Boolean Implements ITicketNotification.IsValidForAutoClose
        Try
            ' Auto-close uses the same shared rule as the other filters.
            Return TicketNotificationActions.IsValidForAutoClose(ticketId)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class
