' The handlers CannedResponsePopup's Load and FormClosed call (written from those callers).
Partial Public Class CannedResponsePopup

    Private Sub AddMessageHandler()
        AddHandler ModCommon.DCLIENT.MessageReceived, AddressOf OnThreadMessageReceived
    End Sub

    Private Sub RemoveMessageHandler()
        RemoveHandler ModCommon.DCLIENT.MessageReceived, AddressOf OnThreadMessageReceived
    End Sub

End Class
