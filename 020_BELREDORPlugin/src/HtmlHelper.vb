Namespace BELREDOR.Plugin
''' <summary>Page helpers of the plug-in library (LeaveActions' leave titles).</summary>
Public Class HtmlHelper
    ''' <summary>Saves img once as fileName in the folder path and returns its file URI for a page; "" when it fails.</summary>
    Public Shared Function EmbedImageToSourcePath(path As String, img As Image, fileName As String) As String
        Try
            Dim fullPath As String = IO.Path.Combine(path, fileName)
            If Not IO.File.Exists(fullPath) Then img.Save(fullPath)
            Return New Uri(fullPath, True).AbsoluteUri
        Catch ex As Exception
            DebugLog.Write(ex)
            Return ""
        End Try
    End Function
End Class
End Namespace
