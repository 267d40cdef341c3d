' The drive pages' builders (styles, scripts, icons) that the list and the notification call; none stands in the first commit.
Imports System.Text.RegularExpressions

Namespace BELREDOR.Drive
Public Class HtmlHelper
    ''' <summary>Saves the image into the app's temp folder once and returns its file:// URI for the page.</summary>
    Public Shared Function EmbedImageToSourcePath(img As Image, fileName As String) As String
        Return BELREDOR.Plugin.HtmlHelper.EmbedImageToSourcePath(APP_TEMP_PATH, img, fileName)
    End Function

    Public Shared Function GetExtensionImgString(fileName As String) As String
        Return EmbedImageToSourcePath(My.Resources.shared_file, "shared_file.png")
    End Function

    ''' <summary>The local (file://) images a row of the list shows.</summary>
    Public Shared Function GetLocalImagPath(html As String) As String()
        If String.IsNullOrEmpty(html) Then Return Nothing
        Return Regex.Matches(html, "src=['""](file:///[^'""]+)['""]").Cast(Of Match)().Select(Function(m) New Uri(m.Groups(1).Value).LocalPath).ToArray()
    End Function

    Public Shared Function GetStyles() As String
        Return "body{margin:0;font-family:Segoe UI,Arial,sans-serif;font-size:13px;color:#333;background:#fff}" &
               ".circle-photo{width:24px;height:24px;border-radius:50%}.hide{display:none}"
    End Function

    Public Shared Function GetThemeCss() As String
        Return "body.dark-theme{color:#ddd;background:#1e1e1e}"
    End Function

    Public Shared Function GetJS() As String
        Return "function setbodyclassname(c){document.body.className=c;}"
    End Function

    Public Shared Function GetNotificationStyles() As String
        Return GetStyles()
    End Function

    Public Shared Function GetNotificationJS() As String
        Return GetJS()
    End Function
End Class
End Namespace
