''' <summary>Line breaks of a message as html, for the chat logs that ViewLog and EmailLogs write.</summary>
Public NotInheritable Class StringHelper

    ''' <summary>Plain text as html: line breaks become &lt;br /&gt; and runs of spaces keep their width.</summary>
    Public Shared Function ReplaceNewlineToBR(text As String) As String
        Return ReplaceNewlineToBROnly(text).Replace("  ", "&nbsp; ")
    End Function

    ''' <summary>Only the line breaks become &lt;br /&gt;, so html already in the text stays as it is.</summary>
    Public Shared Function ReplaceNewlineToBROnly(text As String) As String
        If text Is Nothing Then Return String.Empty
        Return text.Replace(vbCrLf, "<br />").Replace(vbLf, "<br />").Replace(vbCr, "<br />")
    End Function
End Class
