''' <summary>
''' Reply body for SEND_OUM_CHATROOMS; rooms stays Nothing when dates match.
''' </summary>
Public Class OboRoomsResponse
    Public rooms As Object
    Public chatrooms_last_updated_date As String
End Class
