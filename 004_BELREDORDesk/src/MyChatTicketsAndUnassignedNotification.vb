' Notification filter for chat tickets. A ticket passes only when a chat exists for it and the
' current user follows it, is its assignee, or the ticket has no assignee. Auto-close uses the
' shared TicketNotificationActions rule.
Imports BELREDOR.Common
Public Class MyChatTicketsAndUnassignedNotification
    Implements ITicketNotification

    Public Function IsValid(ByVal ticketId As String, ByVal assigneeID As String, ByVal content As String, ByVal followers As List(Of String)) As Boolean Implements ITicketNotification.IsValid
        Try
            Dim isFollower As Boolean
            Dim isNoAssignee As Boolean

            If (followers IsNot Nothing) AndAlso (followers.Contains(DCLIENT.UserID)) Then
                isFollower = True
            End If

            ' This flag covers both the unassigned case (Nothing or empty) and the user's own
            ' tickets, so an assignee equal to DCLIENT.UserID passes without following.
            If (String.IsNullOrEmpty(assigneeID)) OrElse (assigneeID = DCLIENT.UserID) Then
                isNoAssignee = True
            End If

            ' A ticket with no chat is rejected even if the user follows it.
            If (DCLIENT.CheckChatTicketExists(ticketId)) AndAlso (isFollower OrElse isNoAssignee) Then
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
            Return TicketNotificationActions.IsValidForAutoClose(ticketId)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class
