''' <summary>
''' Short codes for the five notification modes, matched to TicketNotificationTypeFullName by member
''' name.
''' </summary>
Public Class TicketNotificationType
    Public Const MyTickets As String = "MT"
    Public Const MyChatOnly As String = "MC"
    Public Const MyTicketAndUnassignedTickets As String = "TU"
    Public Const MyChatAndUnassignedTickets As String = "CU"
    Public Const AllTickets As String = "AL"
End Class
