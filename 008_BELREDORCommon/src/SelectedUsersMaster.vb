' Relays a user selection or a close request to subscribers as events, passing this instance as
' the sender.
Imports BELREDOR.User

Public Class SelectedUsersMaster

    Public Event OnSelectedUsers(self As SelectedUsersMaster, displayNames As String, userKeys As String)
    Public Event OnClose(self As SelectedUsersMaster)

    Public Sub RaiseOnSelectedUsers(displayNames As String, userKeys As String)
        ' A Nothing argument throws NullReferenceException here before any handler runs.
        RaiseEvent OnSelectedUsers(Me, displayNames.ToString(), userKeys.ToString())
    End Sub
    Public Sub RaiseOnclose()
        RaiseEvent OnClose(Me)
    End Sub

End Class
