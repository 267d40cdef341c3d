Imports System.Drawing

''' <summary>
''' Static helpers that scale images down to fit a box, keep the aspect ratio, and save as JPEG or
''' PNG.
''' </summary>
Public Class ImageHelper

    Private Shared _executionCount As Short

    ''' <summary>
    ''' Returns True only when the file opened as an image. The fitted size comes back through
    ''' maxWidth and maxHeight.
    ''' </summary>
    Public Shared Function GetAvgSize(sourcePath As String, ByRef maxWidth As Integer, ByRef maxHeight As Integer) As Boolean
        Try
            If Not IO.File.Exists(sourcePath) Then Return False
            ' The stream stays open until the bitmap is finished with, because GDI+ may keep
            ' reading from it after loading.
            Using fileStream = New IO.FileStream(sourcePath, IO.FileMode.Open, IO.FileAccess.Read)
                Using img = Bitmap.FromStream(fileStream, False, False)
                    GetAvgSize(img, maxWidth, maxHeight)
                End Using
            End Using

            _executionCount += 1
            If _executionCount >= 10 Then
                _executionCount = 0
            End If
            Return True
        Catch eMemory As OutOfMemoryException
            Plugin.Func.FlushMemory()
            LogData(eMemory)
        Catch ex As Exception
            If Not ParameterIsNotValid(ex, sourcePath, False) Then
                LogData(ex)
            End If
        End Try

        Return False
    End Function

    Public Shared Sub GetAvgSize(image As Bitmap, ByRef maxWidth As Integer, ByRef maxHeight As Integer)
        Try
            Dim originalWidth As Integer = image.Width
            Dim originalHeight As Integer = image.Height

            GetAvgSize(originalWidth, originalHeight, maxWidth, maxHeight)
        Catch ex As Exception
            LogData("GetAvgSize", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both max values are inputs and outputs. For example, 3000x1000 into 800x800 gives ratios
    ''' 0.267 and 0.8. The smaller ratio wins, giving 800x267.
    ''' </summary>
    Public Shared Sub GetAvgSize(originalWidth As Integer, originalHeight As Integer, ByRef maxWidth As Integer, ByRef maxHeight As Integer)
        Try
            ' Images already inside the box keep their own size, so nothing is ever enlarged.
            If originalWidth > maxWidth OrElse originalHeight > maxHeight Then

                Dim r = CSng(maxWidth) / CSng(originalWidth)
                Dim r2 = CSng(maxHeight) / CSng(originalHeight)

                Dim rr = Math.Min(r, r2)

                ' Converting the Single result to Integer rounds to nearest, so 266.67 becomes
                ' 267.
                maxWidth = (originalWidth * rr)
                maxHeight = (originalHeight * rr)
            Else
                maxWidth = originalWidth
                maxHeight = originalHeight
            End If
        Catch ex As Exception
            LogData("GetAvgSize2", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The flag is only handed on to ParameterIsNotValid. Errors that it does not claim are logged.
    ''' </summary>
    Public Shared Sub Resize(sourcePath As String, maxWidth As Integer, maxHeight As Integer, destPath As String, Optional deleteFileOnInvalidParameterError As Boolean = False)
        Try
            Using fileStream = New IO.FileStream(sourcePath, IO.FileMode.Open, IO.FileAccess.Read)
                Using img = Bitmap.FromStream(fileStream, False, False)
                    Resize(img, maxWidth, maxHeight, destPath)
                End Using
            End Using
        Catch ex As Exception
            If Not ParameterIsNotValid(ex, sourcePath, deleteFileOnInvalidParameterError) Then
                LogData(ex)
            End If
        End Try
    End Sub

    Public Shared Sub ResizePng(image As Image, maxWidth As Integer, maxHeight As Integer, destPath As String)
        If image Is Nothing OrElse String.IsNullOrWhiteSpace(destPath) Then Return

        Try
            Dim resizeWidth = maxWidth
            Dim resizeHeight = maxHeight

            GetAvgSize(image.Width, image.Height, resizeWidth, resizeHeight)

            Dim dir = IO.Path.GetDirectoryName(destPath)
            ' A bare file name has no directory part, so no folder is created in that case.
            If Not String.IsNullOrEmpty(dir) AndAlso Not IO.Directory.Exists(dir) Then
                IO.Directory.CreateDirectory(dir)
            End If

            ' 32-bit ARGB plus the transparent clear keeps the source alpha in the saved PNG.
            Using bmp = New Bitmap(resizeWidth, resizeHeight, Imaging.PixelFormat.Format32bppArgb)
                ' Copies the source DPI so the saved file reports the same resolution.
                bmp.SetResolution(image.HorizontalResolution, image.VerticalResolution)
                Using graph = Graphics.FromImage(bmp)
                    graph.CompositingMode = Drawing2D.CompositingMode.SourceOver
                    graph.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                    graph.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    graph.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                    graph.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                    graph.Clear(Color.Transparent)
                    graph.DrawImage(image, New Rectangle(0, 0, resizeWidth, resizeHeight), New Rectangle(0, 0, image.Width, image.Height), GraphicsUnit.Pixel)
                End Using
                bmp.Save(destPath, Imaging.ImageFormat.Png)
            End Using
          
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes JPEG at quality 90. Unlike ResizePng, this does not create the destination folder. A
    ''' missing folder ends in the logged exception.
    ''' </summary>
    Public Shared Sub Resize(image As Bitmap, maxWidth As Integer, maxHeight As Integer, destPath As String)
        If image Is Nothing OrElse String.IsNullOrWhiteSpace(destPath) Then Return
        Try
            Dim resizeWidth = maxWidth
            Dim resizeHeight = maxHeight

            GetAvgSize(image, resizeWidth, resizeHeight)
            ' 24-bit RGB carries no alpha channel, which JPEG cannot store anyway.
            Using bmp = New Bitmap(resizeWidth, resizeHeight, Imaging.PixelFormat.Format24bppRgb)
                bmp.SetResolution(image.HorizontalResolution, image.VerticalResolution)

                Using graph = Graphics.FromImage(bmp)
                    graph.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                    graph.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    graph.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                    graph.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality


                    graph.DrawImage(image, New Rectangle(0, 0, resizeWidth, resizeHeight), New Rectangle(0, 0, image.Width, image.Height), GraphicsUnit.Pixel)
                End Using
                Dim ImageCodecInfo = GetEncoderInfo(Imaging.ImageFormat.Jpeg)

                Using eP As New Imaging.EncoderParameters(1)
                    Using eP2 As New Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 90L)
                        eP.Param(0) = eP2
                        bmp.Save(destPath, ImageCodecInfo, eP)
                    End Using
                End Using

            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Function GetEncoderInfo(format As Imaging.ImageFormat) As Imaging.ImageCodecInfo
        Return Imaging.ImageCodecInfo.GetImageDecoders().SingleOrDefault(Function(c) c.FormatID = format.Guid)
    End Function

    Public Shared Sub Rotate(bmp As Bitmap)
        Try
            ' 274 is the EXIF Orientation tag.
            Const exifOrientationID As Integer = 274

            Dim idMatch = bmp.PropertyItems.[Select](Function(x) x).FirstOrDefault(Function(x) x.Id = exifOrientationID)
            ' Without an orientation tag the image is left as stored.
            If idMatch Is Nothing Then Return

            ' Only the first byte of the tag value is read. Values outside 2 to 8 leave the bitmap
            ' untouched.
            Dim propertyValue As Byte = idMatch.Value(0)
            If propertyValue = 2 Then
                bmp.RotateFlip(RotateFlipType.RotateNoneFlipX)
            End If
            If propertyValue = 3 Then
                bmp.RotateFlip(RotateFlipType.Rotate180FlipNone)
            End If
            If propertyValue = 4 Then
                bmp.RotateFlip(RotateFlipType.Rotate180FlipX)
            End If
            If propertyValue = 5 Then
                bmp.RotateFlip(RotateFlipType.Rotate90FlipX)
            End If
            If propertyValue = 6 Then
                bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
            End If
            If propertyValue = 7 Then
                bmp.RotateFlip(RotateFlipType.Rotate270FlipX)
            End If
            If propertyValue = 8 Then
                bmp.RotateFlip(RotateFlipType.Rotate270FlipNone)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
