Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Globalization

''' <summary>
''' Shared client helpers: product name, colour and date conversions, image helpers and the
''' screen size the pickers centre on.
''' </summary>
Public Module Modcommon

    Public Const PRODUCT_NAME As String = "BELREDOR"

    Public Enum TaskTypes
        EventMeetings = 1
        EventLeavesApplication = 2
    End Enum

    Public Sub LogData(ByVal ex As Exception)
        Func.LogData(ex)
    End Sub
    Public Sub LogData(ByVal title As String, ByVal ex As Exception)
        Func.LogData(title, ex)
    End Sub

    ''' <summary> Called as Common.X by the plug-ins; the work is Func's. </summary>
    Public Sub CreateDir(ByVal path As String)
        Func.CreateDir(path)
    End Sub
    Public Sub DeleteDir(ByVal path As String)
        Func.DeleteDir(path)
    End Sub
    Public Function HttpHtmlEncode(ByVal s As String) As String
        Return Func.HttpHtmlEncode(s)
    End Function
    Public Function CBoolean(ByVal val As Integer?) As Boolean
        Return Func.CBoolean(val)
    End Function

#Region "Colour"
    ''' <summary> Color to "#RRGGBB". </summary>
    Public Function FromColor(ByVal c As Color) As String
        Return String.Format("#{0:X2}{1:X2}{2:X2}", c.R, c.G, c.B)
    End Function
    ''' <summary> "#RRGGBB" (or a colour name) to Color. </summary>
    Public Function ToColor(ByVal html As String) As Color
        Return ColorTranslator.FromHtml(html)
    End Function
    ''' <summary> Color and opacity to "rgba(r, g, b, a)". </summary>
    Public Function ToRGB(ByVal c As Color, ByVal alpha As String) As String
        Return String.Format("rgba({0}, {1}, {2}, {3})", c.R, c.G, c.B, alpha)
    End Function
#End Region

#Region "Date"
    Public Function ConvertDateString(ByVal culture As CultureInfo, ByVal sdt As String) As Date
        Dim dt As Date
        If Date.TryParse(sdt, culture, DateTimeStyles.None, dt) Then Return dt
        Return ConvertDateString(sdt)
    End Function
    Public Function ConvertDateString(ByVal sdt As String) As Date
        Dim dt As Date
        If Date.TryParse(sdt, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt
        Return CDate(sdt)
    End Function
    ''' <summary> Reads a date written by ToFullDate (or any invariant or local date text). </summary>
    Public Function ToDateTime(ByVal sdt As String) As Date
        Return ConvertDateString(sdt)
    End Function
    Public Function ToFullDate(ByVal dt As Date) As String
        Return dt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function
#End Region

#Region "Image"
    Public Function ChangeOpacity(ByVal img As Image, ByVal opacity As Single) As Bitmap
        If img Is Nothing Then Return Nothing
        Dim bmp As New Bitmap(img.Width, img.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            Dim matrix As New ColorMatrix() With {.Matrix33 = opacity}
            Dim attributes As New ImageAttributes()
            attributes.SetColorMatrix(matrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)
            g.DrawImage(img, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, attributes)
        End Using
        Return bmp
    End Function

    ''' <summary> The image scaled to size x size and cut to a circle (user photos in lists). </summary>
    Public Function CropToCircle(ByVal img As Image, ByVal size As Integer) As Image
        Dim bmp As New Bitmap(size, size)
        If img Is Nothing Then Return bmp
        Using g As Graphics = Graphics.FromImage(bmp), path As New GraphicsPath()
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            path.AddEllipse(0, 0, size - 1, size - 1)
            g.SetClip(path)
            g.DrawImage(img, 0, 0, size, size)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Loads an image without keeping its file locked; optionally as a circle or in greys.
    ''' </summary>
    Public Function ImageFromFile(ByVal path As String, ByVal asCircle As Boolean, ByVal grayScale As Boolean) As Image
        Dim img As Image
        Using ms As New MemoryStream(File.ReadAllBytes(path))
            img = New Bitmap(Image.FromStream(ms))
        End Using
        If grayScale Then
            Dim gray As New Bitmap(img.Width, img.Height)
            Using g As Graphics = Graphics.FromImage(gray)
                Dim matrix As New ColorMatrix(New Single()() {
                    New Single() {0.3F, 0.3F, 0.3F, 0, 0}, New Single() {0.59F, 0.59F, 0.59F, 0, 0},
                    New Single() {0.11F, 0.11F, 0.11F, 0, 0}, New Single() {0, 0, 0, 1, 0}, New Single() {0, 0, 0, 0, 1}})
                Dim attributes As New ImageAttributes()
                attributes.SetColorMatrix(matrix)
                g.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, attributes)
            End Using
            img = gray
        End If
        If asCircle Then img = CropToCircle(img, Math.Min(img.Width, img.Height))
        Return img
    End Function

    ''' <summary>
    ''' GDI+ reports an unreadable image file as "Parameter is not valid". Such an error is claimed
    ''' (True), and the file is deleted when asked.
    ''' </summary>
    Public Function ParameterIsNotValid(ByVal ex As Exception, ByVal path As String, ByVal deleteFile As Boolean) As Boolean
        If Not (TypeOf ex Is ArgumentException AndAlso ex.Message.Contains("Parameter is not valid")) Then Return False
        If deleteFile Then Func.DeleteFile(path)
        Return True
    End Function
#End Region

#Region "Screen"
    Public Function SystemVirtualScreenWidth() As Long
        Return SystemInformation.VirtualScreen.Width
    End Function
    Public Function SystemVirtualScreenHeight() As Long
        Return SystemInformation.VirtualScreen.Height
    End Function
    ''' <summary> The working area of the screen that shows the form. </summary>
    Public Function SystemScreenWorkingAreaSize(ByVal frm As Form) As Size
        Return Screen.FromControl(frm).WorkingArea.Size
    End Function
#End Region

    Public Function IsFullRTL(ByVal content As String) As Boolean
        Return Func.IsFullRTL(content)
    End Function

    Public Sub SetSecurityProtocol()
        Net.ServicePointManager.Expect100Continue = True
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
    End Sub

End Module
