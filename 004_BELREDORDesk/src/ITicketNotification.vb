Imports OM.UserServiceSharedLibrary
Imports OM.Packet
Imports BELREDOR.Common.Func

Public Interface ITicketNotification
    ''' <summary>
    ''' Checks a ticket notification given the ticket, assignee, content and follower IDs; returns
    ''' true when valid.
    ''' </summary>
    Function IsValid(ByVal ticketId As String, ByVal assigneeID As String, ByVal content As String, ByVal followers As List(Of String)) As Boolean
    Function IsValidForAutoClose(ByVal ticketId As String) As Boolean
End Interface
