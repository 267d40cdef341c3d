''' <summary>
''' Links a message identifier to its status, with sender and recipient, all as strings.
''' </summary>
Public Class MessageStatusResult
    Public Type As String
    Public MessageID As String
    Public From As String
    Public JKey As String
    Public [To] As String
    Public MessageStatus As String
End Class
