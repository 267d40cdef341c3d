' Writes an image into the app temp folder once and returns its file URI, passed through
' ConvertApostrophe, or an empty string on any failure.
Imports Newtonsoft.Json
Imports BELREDOR.Plugin
Imports BELREDOR.Common

Partial Public Class HtmlHelper

    ''' <summary>
    ''' Convert uri path
    ''' </summary>
    Public Shared Function EmbedImageToSourcePath(ByVal img As Image, ByVal fileName As String) As String
        Try
            Dim imgPath As String = IO.Path.Combine(APP_TEMP_PATH, fileName)
            ' A file already saved under this name is reused as it is, even if the image differs.
            If Not IO.File.Exists(imgPath) Then
                img.Save(imgPath)
            End If
            Return BELREDOR.Plugin.Func.ConvertApostrophe(New Uri(imgPath, True).AbsoluteUri)
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
