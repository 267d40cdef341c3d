''' <summary>
''' Holds four strings: a type tag, a token, a ticket id and an assignee id.
''' </summary>
Public Class AssigneeOnlineDetails
    Public Property type As String
    Public Property token As String
    Public Property ticketid As String
    Public Property assigneeid As String

End Class
