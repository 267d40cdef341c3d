Imports BELREDOR.Common

''' <summary>
''' Shared events let any code announce ticket changes without a reference to the listeners. With no
''' subscribers, RaiseEvent does nothing.
''' </summary>
Public Class EventHandlers
    Public Delegate Sub ChangeNewTicketNotificationEventHandler(ByVal ticketID As String, ByVal isNewTicket As Boolean)
    Public Shared Event ChangeNewTicketNotification As ChangeNewTicketNotificationEventHandler
    Public Delegate Sub ClosedTicketEventHandler(ByVal ticketID As String)
    Public Shared Event ClosedTicket As ClosedTicketEventHandler
    Public Delegate Sub UnselectTicketEventHandler(ByVal ticketID As String)
    Public Shared Event UnselectTicket As UnselectTicketEventHandler


    ''' <summary>
    ''' Handlers run in subscription order. If one throws, the later handlers are skipped, and the
    ''' exception is logged here instead of reaching the caller.
    ''' </summary>
    Public Shared Sub RaiseChangeNewTicketNotification(ByVal ticketID As String, ByVal isNewTicket As Boolean)
        Try
            RaiseEvent ChangeNewTicketNotification(ticketID, isNewTicket)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseClosedTicket(ByVal ticketID As String)
        Try
            RaiseEvent ClosedTicket(ticketID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseUnselectTicket(ByVal ticketID As String)
        Try
            RaiseEvent UnselectTicket(ticketID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
