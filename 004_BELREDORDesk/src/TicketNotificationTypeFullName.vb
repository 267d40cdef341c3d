''' <summary>
''' Display labels for the five notification modes, paired with the short codes in
''' TicketNotificationType through identical member names.
''' </summary>
Public Class TicketNotificationTypeFullName
    Public Const MyTickets As String = "My Tickets"
    Public Const MyChatOnly As String = "My Chat Tickets Only"
    Public Const MyTicketAndUnassignedTickets As String = "My Tickets & Unassigned Tickets"
    Public Const MyChatAndUnassignedTickets As String = "My Chat Tickets & Unassigned Chat Tickets"
    Public Const AllTickets As String = "All Tickets"
End Class
