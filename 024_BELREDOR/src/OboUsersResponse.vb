''' <summary>
''' Reply body for SEND_OUM_USERS; users stays Nothing when dates match.
''' </summary>
Public Class OboUsersResponse
    Public users As Object
    Public users_last_updated_date As String
End Class
