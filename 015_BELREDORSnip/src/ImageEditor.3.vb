' Loads a screenshot or image file into PicImage, lets drawables kept in m_Picture be painted over
' it, and then sends, saves or prints the result. Images come in through either LoadImage
' overload, which size the form around the picture and push the first undo state. Edits stay as
' drawables until saveimage, savee or GetTempImage draw m_Picture onto PicImage.Image. The path in
' PicImage.Tag is shared state: saveimage rewrites that file, the parameterless LoadImage rereads
' it, and send hands it on. _openchat decides whether sending and new snips go through PLUGIN_HOST
' or through raised events.
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports BELREDOR.Common
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Partial Public Class ImageEditor
    Inherits frmBorder

    Private croprect As Drawing.Rectangle = New Rectangle
    Private _mousehover As Boolean = False
    Private _countmousehover As Boolean = False
    Private _openchat As String = ""

    Friend WithEvents prntDoc As New Printing.PrintDocument
    Private m_close As Boolean = False
    Private _imageEdited As Boolean = False

    Private m_PictureCopy As New DrawablePicture(Me.BackColor)
    Private m_Picture As New DrawablePicture(Me.BackColor)
    Private m_Picturetemp As New DrawablePicture(Me.BackColor)
    Private saverotate As Boolean = False
    Private undoredo As New UndoRedoClass(Of RestoreItem)
    Public formclose As Boolean = False
    Private emptytextbox As Boolean = False
    Private textheight As Integer = 25
    Private nSize As Integer = 8
    Dim counterlist As New List(Of DrawableCounter)

    ''' <summary>
    ''' Wraps the handle returned by LoadCursorFromFile in a managed Cursor.
    ''' </summary>
    Public Shared Function ActuallyLoadCursor(ByVal path As String) As System.Windows.Forms.Cursor
        Return New System.Windows.Forms.Cursor(LoadCursorFromFile(path))
    End Function
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Double buffering is switched on for the form and, through DoubleBufferedToAllControls, for
    ''' its child controls, which reduces flicker while drawables are repainted.
    ''' </summary>
    Public Sub New(ByVal pluginHost As Plugin.IPluginHost, ByVal chatkey As String, ByVal parentName As String)

        InitializeComponent()
        PLUGIN_HOST = pluginHost
        _chatkey = chatkey
        DoubleBuffered = True
        DoubleBufferedToAllControls(Me)

        _parentName = parentName
    End Sub
    ''' <summary>
    ''' On an exception the error is logged and the function falls through, so callers get Nothing
    ''' instead of text.
    ''' </summary>
    Public Function ChangeLanguageForText(ByVal str As String) As String
        Try
            Return PLUGIN_HOST.ConvertTextLanguage(str)
        Catch ex As Exception
            Func.LogData("ChangeLanguageForText", ex)
        End Try
    End Function

    Public ReadOnly Property ChatKey() As String
        Get
            Return _chatkey
        End Get
    End Property
    ''' <summary>
    ''' The key is kept only when it equals this editor's own chat key. Once it is set, send and
    ''' lblNewSnip_Click call PLUGIN_HOST.OpenChatForm instead of raising SendImage or
    ''' NewScreenClipper.
    ''' </summary>
    Public Sub OpenChat(ByVal chatkey As String)
        Try
            If String.Equals(_chatkey, chatkey) Then
                _openchat = chatkey
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The file is read from filename; filepath1 is only stored in Filepath.
    ''' </summary>
    Public Sub LoadImage(ByVal filepath1 As String, ByVal filename As String)
        Try
            Me.SuspendLayout()
            Filepath = filepath1
            FileNameImg = filename
            Dim localStream As FileStream
            localStream = New FileStream(filename, FileMode.Open, FileAccess.Read)
            PicImage.Tag = filename
            ' The pixels are copied into a new Bitmap so the displayed image no longer depends on
            ' the stream. That lets the stream be closed and lets saveimage later delete and
            ' rewrite the same file.
            Using loadedImage As Image = Image.FromStream(localStream)
                PicImage.Image = New Bitmap(loadedImage)
            End Using
            localStream.Close()

            ' MaximumSize is set before Me.Size, so the later size request is clamped to the
            ' working area. For example, with a 1920-pixel-wide working area, a 1900-pixel picture
            ' box asks for 2000 and gets 1920.
            MaximumSize = New System.Drawing.Size(Screen.PrimaryScreen.WorkingArea.Width, Screen.PrimaryScreen.WorkingArea.Height)
            AddUndoStack()

            Me.Size = New Size(PicImage.Width + 100, PicImage.Height + 100)
            Me.CenterToScreen()
            Me.ResumeLayout()
            Activate()
            Me.Show()
            Me.BringToFront()

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With preserveAspectRatio, the smaller of the two scale factors is used so the result fits
    ''' inside size. For example, 2000x1000 into 1720x980 gives factors 0.86 and 0.98, so it uses
    ''' 0.86 and returns 1720x860. Without it, the image is stretched to size exactly. On an
    ''' exception the error is logged and Nothing is returned.
    ''' </summary>
    Public Function ResizeImage(ByVal originalImageFileName As String, ByVal image As Image, ByVal size As Size, Optional ByVal preserveAspectRatio As Boolean = True) As Image
        Try
            Dim newWidth As Integer
            Dim newHeight As Integer
            If preserveAspectRatio Then
                Dim originalWidth As Integer = image.Width
                Dim originalHeight As Integer = image.Height
                Dim percentWidth As Single = CSng(size.Width) / CSng(originalWidth)
                Dim percentHeight As Single = CSng(size.Height) / CSng(originalHeight)
                Dim percent As Single = If(percentHeight < percentWidth, percentHeight, percentWidth)
                newWidth = CInt((originalWidth * percent))
                newHeight = CInt((originalHeight * percent))
            Else
                newWidth = size.Width
                newHeight = size.Height
            End If
            Dim newImage As Image = New Bitmap(newWidth, newHeight)
            Using graphicsHandle As Graphics = Graphics.FromImage(newImage)
                graphicsHandle.InterpolationMode = InterpolationMode.HighQualityBicubic
                graphicsHandle.DrawImage(image, 0, 0, newWidth, newHeight)
            End Using
            Return newImage
        Catch ex As Exception
            Func.LogData(ex)

        End Try
    End Function
    Public Sub LoadImage(ByVal img As Image, ByVal screenShotPath As String)
        Try
            ' Slashes and colons are removed from the current time so the text can be used in a
            ' file name. Only the path is recorded here; the file itself is first written by
            ' saveimage.
            Dim fname As String = Path.Combine(screenShotPath, String.Format("SS_{0}.png", Replace(Now.ToString().Replace("/", "-"), ":", "")))
            Me.SuspendLayout()
            Dim newImage As Image = img

            ' Leaves a 200-pixel horizontal and a 100-pixel vertical margin. An image that is too
            ' large in either direction is shrunk proportionally to fit both limits.
            Dim maxW = Screen.PrimaryScreen.WorkingArea.Width - 200
            Dim maxH = Screen.PrimaryScreen.WorkingArea.Height - 100

            If (newImage.Width > maxW OrElse newImage.Height > maxH) Then
                newImage = ResizeImage(fname, newImage, New Size(maxW, maxH))
            End If

            PicImage.Image = newImage
            PicImage.Tag = fname
            MaximumSize = New System.Drawing.Size(Screen.PrimaryScreen.WorkingArea.Width, Screen.PrimaryScreen.WorkingArea.Height)
            AddUndoStack()

            Me.Size = New Size(newImage.Width + 100, newImage.Height + 100)
            Me.CenterToScreen()
            Me.ResumeLayout()
            Me.BringToFront()
            Activate()
            Me.Show()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Centres the form on the screen that contains its current location: for a working area 1920
    ''' wide starting at 0 and a form 800 wide, x = 560. Setting StartPosition to Manual makes a
    ''' later Location assignment take effect.
    ''' </summary>
    Private Function GetCenterLocation(ByVal frm As Form) As System.Drawing.Point
        Try

        
        frm.StartPosition = FormStartPosition.Manual

        'Assuming you want to center it on the screen where it is.
        Dim currentScreen As System.Windows.Forms.Screen = System.Windows.Forms.Screen.FromPoint(frm.Location)
        Dim x As Integer = (CDbl((currentScreen.WorkingArea.Width - frm.Width)) / 2) + currentScreen.WorkingArea.Left
        Dim y As Integer = (CDbl((currentScreen.WorkingArea.Height - frm.Height)) / 2) + currentScreen.WorkingArea.Top
        Return New Point(x, y)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' The selection is cleared and the text box hidden before flattening, so no drawable is still
    ''' selected when m_Picture is drawn into the image.
    ''' </summary>
    Private Sub send(ByVal send As Boolean)
        Try
            m_Picture.SelectedDrawable = Nothing
            HideTextBox()
            PicImage.Invalidate()
            ' If saveimage fails, nothing is sent and the form stays open.
            If Not saveimage() Then
                Return
            End If

            If Not _openchat.Equals("") Then
                ' PicImage.Tag is the path saveimage has just written. The send flag is passed
                ' through unchanged on both paths.
                PLUGIN_HOST.OpenChatForm(_openchat, PicImage.Tag, send, "", "", #1/1/1900#)
            Else
                RaiseEvent SendImage(PicImage.Tag, _chatkey, send)
            End If


            m_close = True
            Me.Close()

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub
    Private Sub lblSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSend.Click
        Try
            send(True)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With an open chat, the host opens the chat without an image and this editor closes.
    ''' Otherwise NewScreenClipper is raised and the editor stays open. Application.DoEvents handles
    ''' the pending messages left by HideTextBox before either happens.
    ''' </summary>
    Private Sub lblNewSnip_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblNewSnip.Click
        Try
            HideTextBox()
            Application.DoEvents()
            If Not _openchat.Equals("") Then
                PLUGIN_HOST.OpenChatForm(_openchat, "", False, "", "", #1/1/1900#)
                m_close = True
                Me.Close()

            Else
                RaiseEvent NewScreenClipper(_chatkey)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' PicTemp.Image is assigned the same Image object as PicImage.Image, so drawing m_Picturetemp
    ''' here also draws onto the displayed picture. The new Bitmap b2 is a separate copy, so later
    ''' edits do not change the stored RestoreItem.
    ''' </summary>
    Private Function GetTempImage() As RestoreItem
        Try

        
        Dim info As RestoreItem = New RestoreItem()
        m_Picturetemp = m_Picture

        Dim bounds As Rectangle = m_Picturetemp.GetBounds

        If (bounds.Width <= 0) Then
            bounds.Width = 1
        End If
        If (bounds.Height <= 0) Then
            bounds.Height = 1
        End If

        PicTemp.Visible = False
        PicTemp.Image = Nothing
        PicTemp.Image = PicImage.Image

        Using g As Graphics = Graphics.FromImage(PicTemp.Image)
            m_Picturetemp.Draw(g)
        End Using
        Dim b2 As Bitmap = New Bitmap(PicTemp.Image)
        info.BitmapImage = b2
        Return info
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' A full flattened bitmap is stored when there are no drawables or when Crop or Resize is the
    ''' selected tool. Otherwise the RestoreItem holds only the most recent drawable. The Count = 0
    ''' test also keeps Drawables(Count - 1) from being read with index -1.
    ''' </summary>
    Private Function GetBitmap() As RestoreItem
        Try

        
        Dim info As RestoreItem = New RestoreItem()
        If ((m_Picture.Drawables.Count = 0) OrElse (m_SelectedToolButton.Equals("Crop") OrElse (m_SelectedToolButton.Equals("Resize")))) Then
            info = Me.GetTempImage
            Return info
        End If
        info.NewDrawable = m_Picture.Drawables(m_Picture.Drawables.Count - 1)
        Return info
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Draws all drawables onto PicImage.Image permanently and writes it as PNG to the path in Tag.
    ''' The image is encoded into memory before the old file is deleted, so a failed encode leaves
    ''' the existing file in place. Returns False on any exception, which send uses to stop.
    ''' </summary>
    Private Function saveimage() As Boolean
        Try

        Dim bounds As Rectangle = m_Picture.GetBounds

        If (bounds.Width <= 0) Then
            bounds.Width = 1
        End If
        If (bounds.Height <= 0) Then
            bounds.Height = 1
        End If
        Dim b1 As Bitmap = New Bitmap(bounds.Width, bounds.Height)
        Using g As Graphics = Graphics.FromImage(PicImage.Image)
            m_Picture.Draw(g)

        End Using
        Using pngStream As New MemoryStream()
            PicImage.Image.Save(pngStream, ImageFormat.Png)
            Func.DeleteFile(PicImage.Tag)
            File.WriteAllBytes(CStr(PicImage.Tag), pngStream.ToArray())
        End Using
        Return True
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return False
    End Function

    Private Sub ReloadNewImage()
        Try

        
        ' Every other tool leaves the image and the drawables unchanged.
        If m_SelectedToolButton.Equals("Rotate") OrElse m_SelectedToolButton.Equals("Resize") OrElse m_SelectedToolButton.Equals("GrayScale") Then

            ' Rotate, resize and grayscale work on the saved file, so the drawables are dropped and
            ' the image is reloaded from Tag.
            m_Picture.ClearDrawables(m_Picture)
            ' saverotate is set only for Rotate, not for Resize or GrayScale.
            If m_SelectedToolButton.Equals("Rotate") Then
                saverotate = True
            End If
            LoadImage()
        End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Replaces the displayed image with the file at PicImage.Tag. The old image is detached from
    ''' the PictureBox before it is disposed, so the control is never left showing a disposed image.
    ''' </summary>
    Private Sub LoadImage()
        Try

            Dim localStream As FileStream

            localStream = New FileStream(PicImage.Tag, System.IO.FileMode.Open, System.IO.FileAccess.Read)

            Dim oldImage As Image = PicImage.Image
            PicImage.Image = Nothing
            If oldImage IsNot Nothing Then
                oldImage.Dispose()
            End If
            PicImage.Invalidate()
            Using loadedImage As Image = Image.FromStream(localStream)
                PicImage.Image = New Bitmap(loadedImage)
            End Using
            localStream.Close()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub lblSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSave.Click
        savee()
    End Sub
    ''' <summary>
    ''' Draws the drawables onto PicImage.Image and saves it to the path the user picks. The file at
    ''' Tag is not rewritten here. If the dialog is cancelled, the image and the drawables are left
    ''' untouched.
    ''' </summary>
    Private Sub savee()
        Try
        m_Picture.SelectedDrawable = Nothing
        HideTextBox()
        PicImage.Invalidate()
        Me.SaveFileDialog1.Filter = "PNG Files|*.png"
        SaveFileDialog1.FilterIndex = 2
        Me.SaveFileDialog1.DefaultExt = "png"
        Me.SaveFileDialog1.RestoreDirectory = True
        If Me.SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then

            Dim bounds As Rectangle = m_Picture.GetBounds

            If (bounds.Width <= 0) Then
                bounds.Width = 1
            End If
            If (bounds.Height <= 0) Then
                bounds.Height = 1
            End If
            Dim bitmap1 As Bitmap = New Bitmap(bounds.Width, bounds.Height)
            Using g As Graphics = Graphics.FromImage(PicImage.Image)
                m_Picture.Draw(g)
            End Using
            PicImage.Image.Save(SaveFileDialog1.FileName, ImageFormat.Png)
        End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Only PicImage.Image is printed, drawn at the page origin without scaling to fit. Drawables
    ''' that have not yet been drawn onto it do not appear.
    ''' </summary>
    Private Sub prntDoc_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles prntDoc.PrintPage
        e.Graphics.DrawImage(PicImage.Image, 0, 0)
    End Sub

    Private Sub lblPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblPrint.Click
        Try

        
        HideTextBox()
        Dim pd As New PrintDialog

        pd.Document = prntDoc

        Dim dr As DialogResult = pd.ShowDialog()
        If dr = Windows.Forms.DialogResult.OK Then
            prntDoc.Print()
        End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When formclose is True, everything is skipped, including Dispose. Otherwise the current
    ''' line, colour, font and selected-label settings are passed out through SaveFontColor. The
    ''' combo box handlers are removed before the form is disposed.
    ''' </summary>
    Private Sub ImageEditor_FormClosed(ByVal sender As Object, ByVal e As Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            If formclose Then
                Return
            End If
            MiscGraphics.SELECTED_LABEL = Selectedlabel.Name
            RaiseEvent SaveFontColor(MiscGraphics.m_CurrentLineWidth, ColorTranslator.ToHtml(MiscGraphics.m_CurrentForeColor), ColorTranslator.ToHtml(MiscGraphics.m_CurrentFillColor), ColorTranslator.ToHtml(MiscGraphics.m_CurrentForeColor), MiscGraphics.FONT_NAME, MiscGraphics.FONT_SIZE, MiscGraphics.FONT_BOLD, MiscGraphics.FONT_ITALIC, MiscGraphics.FONT_UNDERLINE, Selectedlabel.Name)
            RemoveHandler cboLineThickness.CBox.SelectedValueChanged, AddressOf cboLineThickness_SelectionChangeCommitted
            RemoveHandler cboFontFamily.CBox.SelectedValueChanged, AddressOf cboFontFamily_SelectionChangeCommitted
            RemoveHandler cboFontSize.CBox.SelectedValueChanged, AddressOf cboFontSize_SelectionChangeCommitted
            Me.Dispose(True)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If no drawable is selected, the resulting exception is caught and logged and the picture is
    ''' not repainted.
    ''' </summary>
    Private Sub OnTailRotationValueChanged(sender As Object, e As EventArgs)
        Try
            m_Picture.SelectedDrawable.TailRotation = TailRotationTracker.Value
            PicImage.Invalidate()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

End Class
