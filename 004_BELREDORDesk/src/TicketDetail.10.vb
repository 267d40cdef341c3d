' TicketDetail members its pieces call but none holds (written from the callers in TicketDetail.vb, .2, .4).
Partial Public Class TicketDetail

    Private Sub AddMessageHandler()
        AddHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
        AddHandler ModCommon.DCLIENT.MessageReceived, AddressOf OnThreadMessageReceived
        AddHandler ModCommon.DCLIENT.VisitorOnline, AddressOf OnVisitorOnline
        AddHandler ModCommon.DCLIENT.AddFileToMessage, AddressOf OnAddFileToMessage
    End Sub

    Private Sub RemoveMessageHandler()
        RemoveHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
        RemoveHandler ModCommon.DCLIENT.MessageReceived, AddressOf OnThreadMessageReceived
        RemoveHandler ModCommon.DCLIENT.VisitorOnline, AddressOf OnVisitorOnline
        RemoveHandler ModCommon.DCLIENT.AddFileToMessage, AddressOf OnAddFileToMessage
    End Sub

    Private Sub ResetContactTags()
        webTicket.IfNotNull(Sub(web) web.Document.InvokeScript("clearcontacttags"))
    End Sub

    Private Sub AddContactTag(ByVal tag As String)
        webTicket.IfNotNull(Sub(web) web.Document.InvokeScript("addcontacttaghtml", New String() {tag}))
    End Sub

    Private Sub ResizeContactTags()
        webTicket.IfNotNull(Sub(web) web.Document.InvokeScript("resizeticketchat"))
    End Sub

End Class
