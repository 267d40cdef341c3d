' The handlers NewTicket's Load and FormClosed call (written from those callers).
Partial Public Class NewTicket

    Private Sub AddHandlers()
        AddHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
        AddHandler ModCommon.DCLIENT.MessageReceived, AddressOf OnThreadMessageReceived
    End Sub

    Private Sub RemoveHandlers()
        RemoveHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
        RemoveHandler ModCommon.DCLIENT.MessageReceived, AddressOf OnThreadMessageReceived
    End Sub

End Class
