' Plain data holder for an acknowledgement entry; the constructor starts three string fields empty
' rather than Nothing, while CreatedTime and UserID stay unset.
Imports BELREDOR
Namespace OMDB.DTO
Public Class AcknowledgementRecentLog
#Region "Property"
    Public Property CreatedTime As String
    Public Property UserID As Long?
    Public Property MessageID As String
    Public Property GroupChatKey As String
    Public Property AcknowledgedUsers As String
#End Region

    Public Sub New()
        MessageID = String.Empty
        GroupChatKey = String.Empty
        AcknowledgedUsers = String.Empty
    End Sub
End Class
End Namespace
