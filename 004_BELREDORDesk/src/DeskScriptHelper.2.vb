' DeskScriptHelper's call into the ticket page that TicketDetail.DisplayContactMoreField makes (written from that caller).
Partial Public Class DeskScriptHelper

    ''' <summary>Fills the phone, country and local time of the page's contact header (updatecontactmoredetails).</summary>
    Public Sub SetHeaderInfo(ByVal name As String, ByVal phone As String, ByVal countryName As String, ByVal localTime As String)
        _tDetail.webTicket.Document.InvokeScript("updatecontactmoredetails", New Object() {phone, countryName, localTime})
    End Sub

End Class
