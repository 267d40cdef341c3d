Imports System.Runtime.CompilerServices

' webTicket.IfNotNull(...) as TicketDetail calls it on 008's WebBrowserEx.
Module WebBrowserExExtensions
    ''' <summary>Runs the action only while the page is loaded (Document is Nothing before that, and always under Mono).</summary>
    <Extension>
    Public Sub IfNotNull(ByVal web As BELREDOR.Common.WebBrowserEx, ByVal action As Action(Of BELREDOR.Common.WebBrowserEx))
        If web IsNot Nothing AndAlso web.Document IsNot Nothing Then action(web)
    End Sub
End Module
