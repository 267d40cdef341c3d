' Shrinks an image file to fit inside a given width and height while keeping its aspect ratio,
' then saves it in a format picked from the destination file's extension. Resize_Image opens and
' decodes the source and passes it to GenerateThumbnail for scaling. It then saves and disposes
' the images and returns a message that is empty on success. GenerateThumbnail signals failure by
' returning Nothing and leaving its error text in mLog, which Resize_Image returns as its message.
' Non-empty messages and errors are appended to the log through Write_Log, but only once LogPath
' has been set.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO
Public Class SX_ResizeImage
    Private mLogPath As String
    ''' <summary>
    ''' Written only by GenerateThumbnail when it fails, and read by Resize_Image when no thumbnail
    ''' comes back.
    ''' </summary>
    Private mLog As String
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Function     : Resize_Image
    'Parameter    : strSourceFile - Image/Picture path
    '               strDestFile   - Destination path
    '               intWidth - Width of thumbnail image
    '               intHeight- Height of thumbnail image
    'Description  : Change Image Size 
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public WriteOnly Property LogPath() As String
        Set(ByVal Value As String)
            mLogPath = Value
        End Set
    End Property
    Public Function Resize_Image(ByVal strSourceFile As String, ByVal strDestFile As String, ByVal intWidth As Integer, ByVal intHeight As Integer) As String
        ' Jpeg is the fallback, so any extension not matched below keeps it, including "TIF" and
        ' names with no dot.
        Dim objImageFormat As System.Drawing.Imaging.ImageFormat = ImageFormat.Jpeg
        Dim objFileStream As System.IO.FileStream
        Dim objImageSource As System.Drawing.Image
        Dim objNewimage As System.Drawing.Image
        Dim strMessage As String
        Dim strImageType As String
        strMessage = ""
        strImageType = ""
        Try

            objFileStream = System.IO.File.Open(strSourceFile, FileMode.Open, FileAccess.Read)
            If Not IsNothing(objFileStream) Then
                If objFileStream.Length > 0 Then
                    objImageSource = Image.FromStream(objFileStream)
                    objNewimage = GenerateThumbnail(objImageSource, intWidth, intHeight)
                    If Not (IsNothing(objNewimage)) Then
                        ' Takes the text after the last dot and upper-cases it, so "out/pic.Png"
                        ' gives "PNG". With no dot, InStrRev returns 0 and the whole name is used.
                        strImageType = UCase(Mid(strDestFile, InStrRev(strDestFile, ".") + 1))
                        If strImageType = "JPEG" Or strImageType = "JPG" Then
                            objImageFormat = ImageFormat.Jpeg
                        ElseIf strImageType = "GIF" Then
                            objImageFormat = ImageFormat.Gif
                        ElseIf strImageType = "PNG" Then
                            objImageFormat = ImageFormat.Png
                        ElseIf strImageType = "BMP" Then
                            objImageFormat = ImageFormat.Bmp
                        ElseIf strImageType = "TIFF" Then
                            objImageFormat = ImageFormat.Tiff
                        End If
                        objNewimage.Save(strDestFile, objImageFormat)
                        objNewimage.Dispose()

                    Else
                        ' Passes on the error text that GenerateThumbnail stored.
                        strMessage = mLog
                    End If
                    objImageSource.Dispose()
                Else
                    strMessage = "File is empty!"
                End If
                objFileStream.Close()
            Else
                strMessage = "No such file!"
            End If
            objFileStream.Dispose()
            objFileStream = Nothing
            objImageSource = Nothing
            objNewimage = Nothing
            ' Write_Log skips empty text, so a successful resize writes nothing to the log and
            ' returns "".
            Me.Write_Log(strMessage)
            Return strMessage
        Catch exc As Exception
            ' Disposes whatever was created before the failure, then returns the exception text
            ' with a fixed prefix.
            If Not IsNothing(objNewimage) Then objNewimage.Dispose()
            If Not IsNothing(objImageSource) Then objImageSource.Dispose()
            If Not IsNothing(objFileStream) Then objFileStream.Close()
            Me.Write_Log("Error on resize image:" & exc.Message)
            Return "Error on resize image:" & exc.Message
        End Try
    End Function
    Private Function GenerateThumbnail(ByVal Original As Image, ByVal OutputWidth As Integer, _
                                  ByVal OutputHeight As Integer) As Bitmap
        Try
            Dim WidthProportion As Double
            Dim HeightProportion As Double
            Dim Proportion As Double
            Dim TheWidth As Integer
            Dim TheHeight As Integer
            ' Scales only when a side is too large, so smaller images keep their size. For
            ' example, 1000x500 into a 200x200 box gives ratios 5 and 2.5, and the larger one, 5,
            ' yields 200x100.
            If Original.Width > OutputWidth Or Original.Height > OutputHeight Then
                WidthProportion = CDbl(Original.Width) / CDbl(OutputWidth)
                HeightProportion = CDbl(Original.Height) / CDbl(OutputHeight)
                Proportion = Math.Max(WidthProportion, HeightProportion)
                ' Fix truncates toward zero, so a side can end up one pixel short of the limit.
                TheWidth = CInt(Fix(Original.Width / Proportion))
                TheHeight = CInt(Fix(Original.Height / Proportion))
                OutputWidth = TheWidth
                OutputHeight = TheHeight
            Else
                OutputWidth = Original.Width
                OutputHeight = Original.Height
            End If
            Dim Thumb As Image = New Bitmap(OutputWidth, OutputHeight)
            Dim g As Graphics = Graphics.FromImage(Thumb)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.SmoothingMode = SmoothingMode.HighQuality
            g.CompositingQuality = CompositingQuality.HighQuality
            ' Stretches the whole source over a rectangle that starts at -1,-1 and is one pixel
            ' larger, so the drawing overlaps the top and left edges by a pixel.
            g.DrawImage(Original, New Rectangle(-1, -1, OutputWidth + 1, OutputHeight + 1), _
                        New Rectangle(0, 0, Original.Width, Original.Height), GraphicsUnit.Pixel)
            'Dispose GDI+ resource
            g.Dispose()
            Return Thumb
        Catch exc As Exception
            ' No Return runs on this path, so the function yields Nothing, which Resize_Image
            ' checks for.
            mLog = "Error on generating thumbnail:" & exc.Message
            Me.Write_Log("Error on generating thumbnail:" & exc.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns False only when writing throws. An unset path or empty content is skipped and still
    ''' returns True.
    ''' </summary>
    Private Function Write_Log(ByVal strContent As String) As Boolean
        Try
            'Kiem tra xem cac gia tri mac dinh da co hay chua
            If Not mLogPath = "" Then
                If Not strContent = "" Then
                    'Them thong tin thoi gian vao noi dung
                    strContent = Now() & " :: " & strContent & vbCrLf
                    ' Appending with True adds to the end of the file and creates it if it does
                    ' not exist.
                    My.Computer.FileSystem.WriteAllText(mLogPath, strContent, True)
                End If
            End If

            Return True
        Catch exc As Exception
            Return False
        End Try
    End Function
End Class
