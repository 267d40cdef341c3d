' Stand-in for the Apple push-notification (APNs) library: APNs is an outside service. The payload is built as
' the server fills it; sending reaches no service and answers nothing.
Namespace BELREDOR.IOSPushNotification
    Public Class NotificationPayload
        Public ReadOnly DeviceToken As String
        Public ReadOnly Alert As String
        Public ReadOnly Badge As Integer
        Public ReadOnly Sound As String
        Public ReadOnly Category As String
        Public ReadOnly ContentAvailable As Boolean
        Public ReadOnly CustomItems As New Dictionary(Of String, Object)
        Public ExpireMinutes As Integer
        Public IsVoiceCall As Boolean

        Public Sub New(deviceToken As String, alert As String, badge As Integer, sound As String, category As String, contentAvailable As Boolean)
            Me.DeviceToken = deviceToken
            Me.Alert = alert
            Me.Badge = badge
            Me.Sound = sound
            Me.Category = category
            Me.ContentAvailable = contentAvailable
        End Sub

        Public Sub AddCustom(key As String, value As Object)
            CustomItems(key) = value
        End Sub
    End Class

    Public Class PushNotification2
        ''' <summary>Sends nothing: the stand-in has no APNs connection.</summary>
        Public Sub sendMsg2(certificateFile As String, certificatePassword As String, payload As NotificationPayload)
        End Sub
    End Class
End Namespace
