' Notification filter for the current user's own chat tickets. A ticket passes only when a chat
' exists for it and the user follows it or is its assignee. Any exception is logged and gives
' False.
Imports BELREDOR.Common
Public Class MyChatTicketsNotification
    Implements ITicketNotification

    Public Function IsValid(ByVal ticketId As String, ByVal assigneeID As String, ByVal content As String, ByVal followers As List(Of String)) As Boolean Implements ITicketNotification.IsValid
        Try
            Dim isFollower As Boolean
            Dim isAssignee As Boolean

            If (followers IsNot Nothing) AndAlso (followers.Contains(DCLIENT.UserID)) Then
                isFollower = True
            End If

            ' Unlike the unassigned variants, an empty or Nothing assignee never matches here, so
            ' an unassigned chat ticket passes only through the follower list.
            If (Not String.IsNullOrEmpty(assigneeID)) AndAlso (assigneeID = DCLIENT.UserID) Then
                isAssignee = True
            End If

            If (DCLIENT.CheckChatTicketExists(ticketId)) AndAlso (isFollower OrElse isAssignee) Then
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
