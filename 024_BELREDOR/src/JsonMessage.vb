''' <summary>
''' Holds a message with per-user details; only UsersMessages is created, empty, on construction.
''' </summary>
Friend NotInheritable Class JsonMessage
    Public Property Message As String
    Public UsersMessages As New List(Of JsonMessageDetails)
    Public Property FileID As String
    Public Property RoomID As String
End Class
