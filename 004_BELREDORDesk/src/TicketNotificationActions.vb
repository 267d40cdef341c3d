' Auto-close rule shared by all five notification filters.
Imports BELREDOR.Common
Public Class TicketNotificationActions
    Public Shared Function IsValidForAutoClose(ByVal ticketId As String) As Boolean
        Try
            Dim tDetail As TicketDetail = CollectionHelper.GetDesk(ticketId)
            Dim tInfo As ServerTicket = TicketCollections.GetTicket(ticketId)

            ' Returns False when the ticket's detail exists and any of these holds: an active
            ' plugin in its detail window, text in the reply box, a new ticket, or an existing
            ' chat. With no detail it returns True.
            If (tDetail IsNot Nothing) AndAlso (((DeskModule.PLUGIN_HOST.IsActivePluginInDetail(ticketId)) AndAlso (DeskModule.PLUGIN_HOST.IsActivePluginWindow(tDetail.Handle))) OrElse (tDetail.ContainsContentInReplyBox()) OrElse ((tInfo IsNot Nothing) AndAlso (tInfo.IsNewTicket)) OrElse (DCLIENT.CheckChatTicketExists(ticketId))) Then
                Return False
            End If

            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class
