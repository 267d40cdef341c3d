Imports System.Text.RegularExpressions

''' <summary>Text helpers of the plug-ins' pages (021 task list, 001 calendar).</summary>
Public NotInheritable Class StringHelper

    ''' <summary>True when a task item's html holds the overdue due-date label (span class "due overdue-text").</summary>
    Public Shared Function IsOverDueTask(html As String) As Boolean
        Return html IsNot Nothing AndAlso Regex.IsMatch(html, "class=['""]?[^'"">]*\boverdue-text\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>Html text as plain text: the entities (&amp;amp; &amp;lt; &amp;#8217; ...) become their characters.</summary>
    Public Shared Function ReplaceHtmlCodes(html As String) As String
        Return System.Net.WebUtility.HtmlDecode(html)
    End Function
End Class
