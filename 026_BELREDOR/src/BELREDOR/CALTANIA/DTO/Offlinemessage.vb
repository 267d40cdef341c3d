' Holds a message queued between two user IDs, with its delivery flag and client key.
Namespace BELREDOR.CALTANIA.DTO
Public Class OfflineMessage
    Public Sub New()
        Me.Message = String.Empty
        ' The date is held as text, so this default is the string "1/1/1900" and not a Date value.
        Me.MessageDate = "1/1/1900"
    End Sub
    Public Property OfflineMessageID As Long
    ''' <summary>
    ''' Both sender and recipient IDs can be Nothing.
    ''' </summary>
    Public Property FromID As Nullable(Of Long)
    Public Property ToID As Nullable(Of Long)
    Public Property Message As String
    Public Property MessageDate As String
    Public Property IsUpdateClient As Nullable(Of Boolean)
    Public Property ClientKey As String
End Class
End Namespace
