Imports System.Drawing

''' <summary>Fits images into a box, keeping their aspect ratio (plug-in icons of the logs, small profile photos).</summary>
Public NotInheritable Class ImageHandler

    ''' <summary>The image's size fitted into maxWidth x maxHeight, returned through them; a smaller image keeps its size.</summary>
    Public Shared Sub GetAvgSize(sourcePath As String, ByRef maxWidth As Integer, ByRef maxHeight As Integer)
        Try
            Using img = Image.FromFile(sourcePath)
                GetAvgSize(img.Width, img.Height, maxWidth, maxHeight)
            End Using
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Private Shared Sub GetAvgSize(width As Integer, height As Integer, ByRef maxWidth As Integer, ByRef maxHeight As Integer)
        If width > maxWidth OrElse height > maxHeight Then
            Dim r As Single = Math.Min(CSng(maxWidth) / width, CSng(maxHeight) / height)
            maxWidth = Math.Max(1, CInt(width * r))
            maxHeight = Math.Max(1, CInt(height * r))
        Else
            maxWidth = width
            maxHeight = height
        End If
    End Sub

    ''' <summary>Saves the image fitted into maxWidth x maxHeight as a JPEG at destPath.</summary>
    Public Shared Sub Resize(sourcePath As String, maxWidth As Integer, maxHeight As Integer, destPath As String)
        Try
            Using img = Image.FromFile(sourcePath)
                GetAvgSize(img.Width, img.Height, maxWidth, maxHeight)
                Using bmp As New Bitmap(maxWidth, maxHeight)
                    Using g = Graphics.FromImage(bmp)
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        g.DrawImage(img, 0, 0, maxWidth, maxHeight)
                    End Using
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(destPath))
                    bmp.Save(destPath, Imaging.ImageFormat.Jpeg)
                End Using
            End Using
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
End Class
