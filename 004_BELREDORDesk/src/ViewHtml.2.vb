' The handlers ViewHtml's Load and FormClosed call (written from those callers).
Partial Public Class ViewHtml

    Private Sub AddHandlers()
        AddHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
    End Sub

    Private Sub RemoveHandlers()
        RemoveHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
    End Sub

End Class
