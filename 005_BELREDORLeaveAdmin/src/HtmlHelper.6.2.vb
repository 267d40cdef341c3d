' Saves the image under the app temp folder only if no file with that name exists yet, then
' returns its file URI passed through ConvertApostrophe, or an empty string if any step throws.
Partial Public Class HtmlHelper

    ''' <summary>
    ''' Embed image to html <img src = 'path'/> element
    ''' </summary>
    Public Shared Function EmbedImageToSourcePath(ByVal img As Image, ByVal fileName As String) As String
        Try
            Dim imgPath As String = IO.Path.Combine(APP_TEMP_PATH, fileName)
            If Not IO.File.Exists(imgPath) Then img.Save(imgPath)
            Return BELREDOR.Plugin.Func.ConvertApostrophe(New Uri(imgPath, True).AbsoluteUri)
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
