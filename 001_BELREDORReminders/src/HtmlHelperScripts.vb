Imports BELREDOR.Common

Partial Public Class HtmlHelper
    Private Shared _jqueryJS As String

    ''' <summary>
    ''' Saves a resource image once under the plug-in's temp folder and returns its file URI for a
    ''' page; with needApostropheConvert the URI is made safe inside a single-quoted script string.
    ''' "" when it fails.
    ''' </summary>
    Public Shared Function EmbedImageToSourcePath(img As Image, fileName As String, Optional needApostropheConvert As Boolean = True) As String
        Try
            Dim fullPath As String = IO.Path.Combine(APP_TEMP_PATH, fileName)
            If Not IO.File.Exists(fullPath) Then img.Save(fullPath)
            Dim uri As String = New Uri(fullPath, True).AbsoluteUri
            If needApostropheConvert Then uri = BELREDOR.Plugin.Func.ConvertApostrophe(uri)
            Return uri
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function ReplaceHtmlCodes(html As String) As String
        Return System.Net.WebUtility.HtmlDecode(html)
    End Function

    ' The date picker and its styles are the leave plug-in's (one copy, 005 HtmlHelper).
    Public Shared Function GetRomeJS() As String
        Return BELREDOR.Leave.Admin.HtmlHelper.GetRomeJS()
    End Function

    Public Shared Function GetRomeCss() As String
        Return BELREDOR.Leave.Admin.HtmlHelper.GetRomeCss()
    End Function

    Public Shared Function GetRomeDarkThemeCss() As String
        Return BELREDOR.Leave.Admin.HtmlHelper.GetRomeDarkThemeCss()
    End Function

    ''' <summary>jQuery (npm jquery 3.7.1, dist/jquery.min.js, MIT), shipped as the resource jquery.min.js.</summary>
    Public Shared Function GetJqueryJS() As String
        If _jqueryJS Is Nothing Then
            Using s = GetType(HtmlHelper).Assembly.GetManifestResourceStream("jquery.min.js"), r As New IO.StreamReader(s)
                _jqueryJS = r.ReadToEnd()
            End Using
        End If
        Return _jqueryJS
    End Function
End Class
