''' <summary>
''' Settings record that TicketConfigHelper writes to and reads from XML, with each public field
''' being a persisted value.
''' </summary>
Public Class TicketConfig
    Public NotificationType As String
    Public IsAutoClose As Boolean
    Public AutoCloseMinutes As String
    Public VisitorInfoWidth As String
    Public AppearOfflineAlways As Boolean
    Public IsSignature As Boolean
    Public IsImproveReplyForEmail As Boolean
End Class
