Imports BELREDOR.ValvaTec.Commands

''' <summary>
''' Tells the administrators when a trial or partial licence nears its end or has ended (written from
''' its callers: the daily timer and the contact-server connect). The notice goes to the contact
''' server as command 77 ("Mode^Text"), which CSActions.SendExpireNotification hands on.
''' </summary>
Public Class LicenseKeyValidationInterval
    Private Const NOTIFY_DAYS As Long = 7

    Public Shared Sub SendExpireNotification()
        Try
            If Not (gIsTrailVersion OrElse gIsPartialVersion) Then Exit Sub
            Dim text As String
            If gIsExpired Then
                text = "Your licence has expired. Please renew it."
            ElseIf gLicenseRemainingDays <= NOTIFY_DAYS Then
                text = String.Format("Your licence expires in {0} day(s). Please renew it.", gLicenseRemainingDays)
            Else
                Exit Sub
            End If
            ASActions.SendToCS(XmppPack(MESSAGE_TYPE.NOTIFICATION, CType(77, CAD), "A^" & text))
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("SendExpireNotification", ex)
        End Try
    End Sub
End Class
