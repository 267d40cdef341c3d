' Annotation editor and screen-region grabber for a snipping tool. ImageEditor handlers swap
' toolbar icons on hover, open the crop and save menus, and copy the image plus its drawables to
' the clipboard. They also tint tool icons with a colour matrix. GrabScreen shows a frozen
' screenshot of one monitor, lets the user drag a dashed selection, saves that region as a PNG in
' the given folder, and passes the file to its ImageEditor through LoadImage. GrabScreen's
' constructor writes the drawing and font settings into the shared MiscGraphics fields, so those
' values are in place before the editor draws anything.
Imports System.Runtime.InteropServices
Imports BELREDOR.Plugin.SupportingClasses

Imports BELREDOR
Imports BELREDOR.OMDB
Imports BELREDOR.Common
Partial Public Class ImageEditor
    Inherits frmBorder
#Region " Delegate and Events "
    Public Delegate Sub SaveEventHandler()
    ''' <summary>
    ''' Carries the saved image's file name, a chat key and a send flag to whoever handles the send.
    ''' </summary>
    Public Delegate Sub SendImageEventHandler(ByVal filename As String, ByVal chatkey As String, ByVal send As Boolean)
    ''' <summary>
    ''' Carries every drawing and font setting as strings and flags, in the same order as
    ''' GrabScreen's constructor parameters, so saved values can be fed straight back into a new
    ''' grab.
    ''' </summary>
    Public Delegate Sub SaveFontColorEventHandler(ByVal linewidth As String, ByVal forecolor As String, ByVal fillcolor As String, ByVal textcolor As String, ByVal fontname As String, ByVal fontsize As String, ByVal fontbold As Boolean, ByVal fontitalic As Boolean, ByVal fontunderline As Boolean, ByVal selectedlabel As String)
    Public Delegate Sub NewScreenClipperEventHandler(ByVal chatkey As String)
#End Region

#Region " Controls "
#End Region

#Region " Properties "
    ''' <summary>
    ''' Undo/redo entry holding a bitmap snapshot, a drawable, and whether that drawable was erased
    ''' rather than drawn.
    ''' </summary>
    Public Class RestoreItem
        Public Property BitmapImage As Bitmap = Nothing
        Public Property NewDrawable As Drawable
        ''' <summary>The drawable was erased (not drawn): undo puts it back, redo erases it again.</summary>
        Public Property IsErased As Boolean
    End Class

    ''' <summary>
    ''' Text box that repaints its parent on every edit, so whatever the parent draws behind the box
    ''' is redrawn.
    ''' </summary>
    Public Class TransparentTextBox
        Inherits TextBox

        Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
            MyBase.OnTextChanged(e)

            ' Parent must be set before the text changes, or this line throws a
            ' NullReferenceException.
            Me.Parent.Refresh()
        End Sub

    End Class

#End Region

#Region "PicImageEvents"

    ''' <summary>
    ''' A right-click while the Crop tool is active opens the crop menu at the cursor; any other
    ''' click hides the text editor.
    ''' </summary>
    Private Sub PicImage_MouseClick(sender As Object, e As MouseEventArgs) Handles PicImage.MouseClick
        If e.Button = MouseButtons.Right AndAlso m_SelectedToolButton = "Crop" Then

            mnuCrop.Show(CType(sender, Control), e.X, e.Y)
        Else

            ' The text box stays open while the selected drawable or the one being created is a
            ' text box or speech bubble; it is hidden only when neither is.
            If ((TypeOf m_Picture.SelectedDrawable Is DrawableTextBox) = False AndAlso
               (TypeOf m_Picture.SelectedDrawable Is DrawableBubble) = False AndAlso
               (TypeOf m_NewDrawable Is DrawableTextBox) = False AndAlso
               (TypeOf m_NewDrawable Is DrawableBubble) = False) Then

                HideTextBox()

            End If

        End If


    End Sub
#End Region

#Region "mnuCrop Events"
    ''' <summary>
    ''' The crop menu item and the on-form OK label share this handler, and Cancel is wired the same
    ''' way, so both routes crop or cancel identically.
    ''' </summary>
    Private Sub mnuOkCrop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuOkCrop.Click, lblOk.Click
        OKCrop()
    End Sub

    Private Sub mnuCancelCrop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCancelCrop.Click, lblCancel.Click
        CancelCrop()
    End Sub


#End Region

#Region "mnusave Events"

    Private Sub mnuSendd_Click(sender As Object, e As EventArgs) Handles mnuSendd.Click
        ' The plain send passes True and both "with caption" entry points pass False.
        send(True)
    End Sub

    Private Sub mnuSendWithCaption_Click(sender As Object, e As EventArgs) Handles mnuSendWithCaption.Click
        send(False)
    End Sub

    Private Sub lblSaveArrow_Click(sender As Object, e As EventArgs) Handles lblSaveArrow.Click
        ' Positions the menu relative to lblSave, shifted 212 pixels left of the arrow's X and
        ' directly below the arrow.
        mnusave.Show(lblSave, New Point(lblSaveArrow.Location.X - 212, lblSaveArrow.Location.Y + lblSaveArrow.Height))
    End Sub

    Private Sub mnusaveasclipboard_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnusaveasclipboard.Click
        CopyClipBoard()
    End Sub

    ''' <summary>
    ''' Renders the picture and all its drawables into a separate bitmap, so the clipboard gets the
    ''' annotated image while PicImage.Image itself is left untouched.
    ''' </summary>
    Private Sub CopyClipBoard()
        Try
            Dim PicImageCopy As New PictureBox
            ' New Bitmap makes an independent copy, so drawing into it does not alter the
            ' displayed image.
            Dim bmp As New Bitmap(PicImage.Image)
            PicImageCopy.Image = CType(bmp, Image)

            m_PictureCopy = m_Picture

            ' Selection and text editing are cleared before rendering, and the picture box is
            ' invalidated so the on-screen view drops the selection too.
            m_Picture.SelectedDrawable = Nothing
            HideTextBox()
            PicImage.Invalidate()
            Dim bounds As Rectangle = m_PictureCopy.GetBounds

            If bounds.Width <= 0 Then
                bounds.Width = 1
            End If
            If bounds.Height <= 0 Then
                bounds.Height = 1
            End If

            ' Draws every drawable onto the copy. Any failure here or in SetImage is only logged,
            ' and the clipboard keeps its previous content.
            Using graphic As Graphics = Graphics.FromImage(PicImageCopy.Image)
                m_PictureCopy.Draw(graphic)
            End Using

            Clipboard.SetImage(PicImageCopy.Image)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub mnusaveasfile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnusaveasfile.Click
        savee()
    End Sub

    Private Sub lblSaveArrow_Paint(sender As Object, e As PaintEventArgs) Handles lblSaveArrow.Paint
        ' Draws the small drop-down arrow into a 6x4 area starting 11 pixels down. It uses the
        ' blue variant while _mousehover is set by the hover and leave handlers of this label.
        Dim myrect As New Rectangle(0, 11, 6, 4)
        If (True = _mousehover) Then
            e.Graphics.DrawImage(My.Resources.arrow1s_blue, myrect)
        Else
            e.Graphics.DrawImage(My.Resources.arrow1s, myrect)
        End If
    End Sub

#End Region

#Region "Tooltip"
    ''' <summary>
    ''' Each toolbar label swaps to a blue resource image on hover and back to its normal image on
    ''' leave.
    ''' </summary>
    Private Sub lblText_MouseHover(sender As Object, e As EventArgs) Handles lblText.MouseHover
        lblText.Image = My.Resources.add_textbox_sel_blue
    End Sub

    Private Sub lblPointer_MouseHover(sender As Object, e As EventArgs) Handles lblPointer.MouseHover
        lblPointer.Image = My.Resources.selection_tool_sel_blue
    End Sub

    Private Sub lblPointer_MouseLeave(sender As Object, e As EventArgs) Handles lblPointer.MouseLeave
        lblPointer.Image = My.Resources.selection_tool_sel
    End Sub

    Private Sub lblRectangle_MouseHover(sender As Object, e As EventArgs) Handles lblRectangle.MouseHover
        lblRectangle.Image = My.Resources.draw_rectangle_sel_blue
    End Sub

    Private Sub lblRectangle_MouseLeave(sender As Object, e As EventArgs) Handles lblRectangle.MouseLeave
        lblRectangle.Image = My.Resources.draw_rectangle_sel
    End Sub

    Private Sub lblEllipse_MouseHover(sender As Object, e As EventArgs) Handles lblEllipse.MouseHover
        lblEllipse.Image = My.Resources.draw_circle_sel_blue
    End Sub

    Private Sub lblEllipse_MouseLeave(sender As Object, e As EventArgs) Handles lblEllipse.MouseLeave
        lblEllipse.Image = My.Resources.draw_circle_sel
    End Sub

    Private Sub lblStar_MouseHover(sender As Object, e As EventArgs) Handles lblStar.MouseHover
        lblStar.Image = My.Resources.star_sel_blue
    End Sub

    Private Sub lblStar_MouseLeave(sender As Object, e As EventArgs) Handles lblStar.MouseLeave
        lblStar.Image = My.Resources.star_sel
    End Sub

    Private Sub lblLine_MouseHover(sender As Object, e As EventArgs) Handles lblLine.MouseHover
        lblLine.Image = My.Resources.line_sel_1_blue
    End Sub

    Private Sub lblLine_MouseLeave(sender As Object, e As EventArgs) Handles lblLine.MouseLeave
        lblLine.Image = My.Resources.line_sel_1
    End Sub

    Private Sub lblArrow_MouseHover(sender As Object, e As EventArgs) Handles lblArrow.MouseHover
        lblArrow.Image = My.Resources.arrow_sel_blue
    End Sub

    Private Sub lblArrow_MouseLeave(sender As Object, e As EventArgs) Handles lblArrow.MouseLeave
        lblArrow.Image = My.Resources.arrow_sel
    End Sub

    Private Sub lblFreeHand_MouseHover(sender As Object, e As EventArgs) Handles lblFreeHand.MouseHover
        lblFreeHand.Image = My.Resources.FreeHand2_blue
    End Sub

    Private Sub lblFreeHand_MouseLeave(sender As Object, e As EventArgs) Handles lblFreeHand.MouseLeave
        lblFreeHand.Image = My.Resources.FreeHand2
    End Sub

    Private Sub lblText_MouseLeave(sender As Object, e As EventArgs) Handles lblText.MouseLeave
        lblText.Image = My.Resources.add_textbox_sel
    End Sub

    Private Sub lblBubble_MouseHover(sender As Object, e As EventArgs) Handles lblBubble.MouseHover
        lblBubble.Image = My.Resources.speech_bubble_sel_blue
    End Sub

    Private Sub lblBubble_MouseLeave(sender As Object, e As EventArgs) Handles lblBubble.MouseLeave
        lblBubble.Image = My.Resources.speech_bubble_sel
    End Sub

    Private Sub lblHighlighter_MouseHover(sender As Object, e As EventArgs) Handles lblHighlighter.MouseHover
        lblHighlighter.Image = My.Resources.highlight_sel_blue
    End Sub

    Private Sub lblHighlighter_MouseLeave(sender As Object, e As EventArgs) Handles lblHighlighter.MouseLeave
        lblHighlighter.Image = My.Resources.highlight_sel
    End Sub

    Private Sub lblCrop_MouseHover(sender As Object, e As EventArgs) Handles lblCrop.MouseHover
        lblCrop.Image = My.Resources.crop_sel_blue
    End Sub

    Private Sub lblCrop_MouseLeave(sender As Object, e As EventArgs) Handles lblCrop.MouseLeave
        lblCrop.Image = My.Resources.crop_sel
    End Sub

    Private Sub lblEraser_MouseHover(sender As Object, e As EventArgs) Handles lblEraser.MouseHover
        lblEraser.Image = My.Resources.eraser_sel_blue
    End Sub

    Private Sub lblEraser_MouseLeave(sender As Object, e As EventArgs) Handles lblEraser.MouseLeave
        lblEraser.Image = My.Resources.eraser_sel
    End Sub

    Private Sub lblNewSnip_MouseHover(sender As Object, e As EventArgs) Handles lblNewSnip.MouseHover
        lblNewSnip.Image = My.Resources.snip2_blue_2_
    End Sub

    Private Sub lblNewSnip_MouseLeave(sender As Object, e As EventArgs) Handles lblNewSnip.MouseLeave
        lblNewSnip.Image = My.Resources.snip2
    End Sub

    Private Sub lblSave_MouseHover(sender As Object, e As EventArgs) Handles lblSave.MouseHover
        lblSave.Image = My.Resources.save_sel_blue
    End Sub

    Private Sub lblSave_MouseLeave(sender As Object, e As EventArgs) Handles lblSave.MouseLeave
        lblSave.Image = My.Resources.save_sel
    End Sub

    Private Sub lblUndo_MouseHover(sender As Object, e As EventArgs) Handles lblUndo.MouseHover
        lblUndo.Image = My.Resources.undo_sel1_blue
    End Sub

    Private Sub lblUndo_MouseLeave(sender As Object, e As EventArgs) Handles lblUndo.MouseLeave
        ' The leave image depends on history state, so the undo icon returns to its enabled look
        ' only when an undo is available.
        If undoredo.CanUndo Then
            lblUndo.Image = My.Resources.undob1
        Else
            lblUndo.Image = My.Resources.undo_sel1
        End If

    End Sub

    Private Sub lblRedo_MouseHover(sender As Object, e As EventArgs) Handles lblRedo.MouseHover
        lblRedo.Image = My.Resources.redo_sel1_blue
    End Sub

    Private Sub lblRedo_MouseLeave(sender As Object, e As EventArgs) Handles lblRedo.MouseLeave
        ' Same rule for redo: the enabled icon is used only when CanRedo is true.
        If undoredo.CanRedo Then
            lblRedo.Image = My.Resources.redob1
        Else
            lblRedo.Image = My.Resources.redo_sel1
        End If
    End Sub

    Private Sub lblPaint_MouseHover(sender As Object, e As EventArgs) Handles lblPaint.MouseHover
        lblPaint.Image = My.Resources.paint_sel_1_blue
    End Sub

    Private Sub lblPaint_MouseLeave(sender As Object, e As EventArgs) Handles lblPaint.MouseLeave
        lblPaint.Image = My.Resources.paint_sel_1
    End Sub

    Private Sub lblFill_MouseHover(sender As Object, e As EventArgs) Handles lblFill.MouseHover
        lblFill.Image = My.Resources.fill_color_sel_blue
    End Sub

    Private Sub lblFill_MouseLeave(sender As Object, e As EventArgs) Handles lblFill.MouseLeave
        lblFill.Image = My.Resources.fill_color_sel
    End Sub

    Private Sub lblLineColor_MouseHover(sender As Object, e As EventArgs) Handles lblLineColor.MouseHover
        lblLineColor.Image = My.Resources.line_color_sels_blue
    End Sub

    Private Sub lblLineColor_MouseLeave(sender As Object, e As EventArgs) Handles lblLineColor.MouseLeave
        lblLineColor.Image = My.Resources.line_color_sels
    End Sub

    Private Sub lblFontBold_MouseHover(sender As Object, e As EventArgs) Handles lblFontBold.MouseHover
        lblFontBold.Image = My.Resources.bold_sel2_blue
    End Sub

    Private Sub lblFontBold_MouseLeave(sender As Object, e As EventArgs) Handles lblFontBold.MouseLeave
        lblFontBold.Image = My.Resources.bold_sel2
    End Sub

    Private Sub lblFontItalic_MouseHover(sender As Object, e As EventArgs) Handles lblFontItalic.MouseHover
        lblFontItalic.Image = My.Resources.italic_sel2_blue
    End Sub

    Private Sub lblFontItalic_MouseLeave(sender As Object, e As EventArgs) Handles lblFontItalic.MouseLeave
        lblFontItalic.Image = My.Resources.italic_sel2
    End Sub


    Private Sub lblFontUnderline_MouseHover(sender As Object, e As EventArgs) Handles lblFontUnderline.MouseHover
        lblFontUnderline.Image = My.Resources.underline2
    End Sub

    Private Sub lblFontUnderline_MouseLeave(sender As Object, e As EventArgs) Handles lblFontUnderline.MouseLeave
        lblFontUnderline.Image = My.Resources.underline2_blue
    End Sub

    Private Sub lblSendWithCaption_Click(sender As Object, e As EventArgs) Handles lblSendWithCaption.Click
        send(False)
    End Sub

    Private Sub lblSaveArrow_MouseHover(sender As Object, e As EventArgs) Handles lblSaveArrow.MouseHover
        ' The paint handler reads this flag, so Refresh is needed to repaint the arrow at once.
        _mousehover = True
        lblSaveArrow.Refresh()
    End Sub

    Private Sub lblSaveArrow_MouseLeave(sender As Object, e As EventArgs) Handles lblSaveArrow.MouseLeave
        _mousehover = False
        lblSaveArrow.Refresh()
    End Sub

    Private Sub lblCounter_MouseHover(sender As Object, e As EventArgs) Handles lblCounter.MouseHover
        ' Counterpart flag for the counter label, cleared again on mouse leave.
        _countmousehover = True
        lblCounter.Refresh()
    End Sub

    Private Sub cboFontSize_Load(sender As Object, e As EventArgs) Handles cboFontSize.Load
    End Sub

    Private Sub cboFontFamily_Load(sender As Object, e As EventArgs) Handles cboFontFamily.Load
    End Sub

    Private Sub cboLineThickness_Load(sender As Object, e As EventArgs) Handles cboLineThickness.Load
    End Sub

    Private Sub lblCounter_MouseLeave(sender As Object, e As EventArgs) Handles lblCounter.MouseLeave
        _countmousehover = False
        lblCounter.Refresh()
    End Sub

    ''' <summary>
    ''' Wired to the form's KeyDown, so Ctrl+C copies whichever control has focus. Modifiers must
    ''' equal exactly Control, so Ctrl+Shift+C does not copy.
    ''' </summary>
    Private Sub PicImage_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            If e.KeyCode = Keys.C Then
                If e.Modifiers = Keys.Control AndAlso e.Alt = False Then
                    CopyClipBoard()
                End If

            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the image of every Label in the left tool panel with a tinted copy. Other controls
    ''' and labels without an image are skipped, and an error stops the loop and is only logged.
    ''' </summary>
    Private Sub RecolorLeftToolIcons(tint As Color)
        Try
            For Each ctl As Control In PnlLeftTools.Controls
                Dim lbl As Label = TryCast(ctl, Label)
                If lbl IsNot Nothing AndAlso lbl.Image IsNot Nothing Then
                    lbl.Image = TintImage(lbl.Image, tint)
                End If
            Next
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a new 32-bit ARGB bitmap of the same size, which the caller owns. The source is not
    ''' disposed.
    ''' </summary>
    Private Function TintImage(src As Image, tint As Color) As Image

        Dim bmp As New Bitmap(src.Width, src.Height, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            ' The first three rows are zero, so the source RGB contributes nothing; the alpha row
            ' keeps alpha unchanged, and the last row adds the tint as a constant. Each pixel
            ' therefore becomes the tint colour with its original transparency: tint (255,128,0)
            ' over a pixel (10,20,30, alpha 200) gives (255,128,0, alpha 200).
            Dim cm As New Imaging.ColorMatrix(New Single()() {
            New Single() {0, 0, 0, 0, 0},
            New Single() {0, 0, 0, 0, 0},
            New Single() {0, 0, 0, 0, 0},
            New Single() {0, 0, 0, 1, 0},
            New Single() {tint.R / 255.0F, tint.G / 255.0F, tint.B / 255.0F, 0, 1}
        })

            Using ia As New Imaging.ImageAttributes()
                ia.SetColorMatrix(cm)
                g.DrawImage(src, New Rectangle(0, 0, src.Width, src.Height), 0, 0, src.Width, src.Height, GraphicsUnit.Pixel, ia)
            End Using
        End Using
        Return bmp

    End Function


#End Region

End Class

''' <summary>
''' Borderless overlay form used to pick a rectangle on a frozen image of one screen.
''' </summary>
Public Class GrabScreen
    Inherits System.Windows.Forms.Form

#Region " Delegate and Events "
    Public Delegate Sub CloseWindowEventHandler(ByVal gs As GrabScreen)
    ''' <summary>
    ''' Raised after the form has been closed and disposed on Escape; handlers receive the disposed
    ''' instance.
    ''' </summary>
    Public Event CloseWindow As CloseWindowEventHandler
#End Region
#Region " Private Variables Members "
    ''' <summary>
    ''' Drag origin in client coordinates. Nothing (Point.Empty) means no drag is in progress, which
    ''' is how MouseMove decides whether to draw.
    ''' </summary>
    Private _startPos As Point
    ''' <summary>
    ''' Untouched screenshot taken on Load. Every mouse move clones it, and it is disposed only in
    ''' FormClosed.
    ''' </summary>
    Private _img2 As Bitmap
    Private _sc As New ScreenCapture
    Private _regionDrawn As Boolean = False
    ''' <summary>
    ''' Last selection in client coordinates. It is offset by the form's Left/Top when captured from
    ''' the desktop.
    ''' </summary>
    Private _boundsRect As Rectangle
    Private _filepath As String
#End Region
    ''' <summary>
    ''' Set after the first drawn mouse move; MouseDown only checks it to pump pending messages.
    ''' </summary>
    Public Property regionDrawn() As Boolean
        Get
            Return _regionDrawn
        End Get
        Set(ByVal newValue As Boolean)
            _regionDrawn = newValue
        End Set
    End Property

    Public Property boundsRect() As Rectangle
        Get
            Return _boundsRect
        End Get
        Set(ByVal newValue As Rectangle)
            _boundsRect = newValue
        End Set
    End Property

    Private fileName As String = ""
    ''' <summary>
    ''' Created together with the grab form; it receives the saved file through LoadImage.
    ''' </summary>
    Public frmImageEditor As New ImageEditor
    Private openimage As Boolean = False

    Private Sub GrabScreen_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        OpenImageEditor()
    End Sub
    ''' <summary>
    ''' Saves the selected region as a PNG named after the current time, hides the overlay, and
    ''' opens the editor. It is reached from both a double-click and MouseUp.
    ''' </summary>
    Private Sub OpenImageEditor()
        Try

            ' Now.ToString is culture-formatted, so "/" becomes "-" and ":" becomes ".",
            ' characters a file name cannot hold. A time such as 10:05:07 becomes 10.05.07.
            fileName = Path.Combine(_filepath, Replace(Now.ToString.Replace("/", "-"), ":", ".") & ".png")

            ' The clip is disposed as soon as it is written; only the file on disk is passed on.
            Using clip As Image = _sc.CaptureDeskTopRectangle(boundsRect, Me.Left, Me.Top)
                clip.Save(fileName, Imaging.ImageFormat.Png)
            End Using
            Hide()
            ' BeginInvoke queues LoadImage to run after the current mouse handler returns, once
            ' the overlay is hidden.
            BeginInvoke(New MethodInvoker(Sub()
                                              frmImageEditor.LoadImage(_filepath, fileName)
                                          End Sub))

        Catch ex As Exception
            ' On any failure the overlay is still hidden and the message is shown to the user, so
            ' it never stays over the screen.
            DebugLog.Write(ex.StackTrace)
            Hide()
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private pt As Point

    ''' <summary>
    ''' Stores the output folder and pushes all drawing and font settings into MiscGraphics' shared
    ''' fields before any editing starts.
    ''' </summary>
    Public Sub New(ByVal filepath As String, ByVal linewidth As String, ByVal forecolor As String, ByVal fillcolor As String, ByVal textcolor As String, ByVal fontname As String, ByVal fontsize As String, ByVal fontbold As Boolean, ByVal fontitalic As Boolean, ByVal fontunderline As Boolean)
        InitializeComponent()
        _filepath = filepath
        ' An empty fill colour leaves the current MiscGraphics fill colour as it was; non-empty
        ' values are parsed by ColorTranslator.FromHtml, so "#FF0000" becomes red.
        If fillcolor.Equals("") Then
        Else
            MiscGraphics.m_CurrentFillColor = ColorTranslator.FromHtml(fillcolor)
        End If
        MiscGraphics.m_CurrentForeColor = ColorTranslator.FromHtml(forecolor)
        ' CType from String to Integer throws on text that is not numeric, which aborts
        ' construction.
        MiscGraphics.m_CurrentLineWidth = CType(linewidth, Integer)

        MiscGraphics.FONT_BOLD = fontbold
        MiscGraphics.FONT_ITALIC = fontitalic
        MiscGraphics.FONT_UNDERLINE = fontunderline
        MiscGraphics.FONT_NAME = fontname
        MiscGraphics.FONT_SIZE = fontsize
    End Sub

    Private Sub GrabScreen_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Releases the base screenshot; the per-move frames have already been disposed as they
        ' were replaced.
        If _img2 IsNot Nothing Then _img2.Dispose()
        Func.FlushMemory()
    End Sub

    Private Sub GrabScreen_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If (e.KeyCode = Keys.Escape) Then
            ' Close and Dispose run before the event, so listeners must not use the form's
            ' controls.
            Me.Close()
            Me.Dispose()
            RaiseEvent CloseWindow(Me)
        End If
    End Sub

    Private Sub GrabScreen_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            ' The form covers the primary screen when the cursor is on it. For any other
            ' cursor position it covers the screen under the cursor (or the nearest one).
            If (Screen.PrimaryScreen.Bounds.Contains(Cursor.Position)) Then
                Me.Bounds = Screen.PrimaryScreen.Bounds
            Else
                Me.Bounds = Screen.FromPoint(Cursor.Position).Bounds
            End If

            ' The snapshot is sized to the chosen screen and copied from that screen's top-left
            ' desktop point. Used as the background, it makes the screen look frozen.
            _img2 = New Bitmap(Me.Bounds.Width, Me.Bounds.Height)
            Using gg As Graphics = Graphics.FromImage(_img2)
                gg.CopyFromScreen(New Point(Me.Bounds.Left, Me.Bounds.Top), New Point(0, 0), Me.Size)
                Me.BackgroundImage = _img2
            End Using


            ' Double buffering limits flicker, because the background image is replaced on every
            ' mouse move.
            Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Catch ex As Exception
            DebugLog.Write(ex.StackTrace)
        End Try
    End Sub

    Private Sub GrabScreen_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
        Try
            If regionDrawn Then

                ' On a second or later drag, pending messages are processed before the new origin
                ' is recorded.
                Application.DoEvents()
            End If
            _startPos = e.Location
        Catch ex As Exception
            DebugLog.Write(ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Redraws the dashed selection on a fresh clone of the base screenshot, so earlier rectangles
    ''' never accumulate.
    ''' </summary>
    Private Sub GrabScreen_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
        Try
            If (_startPos <> Nothing) Then
                Dim bmp As Bitmap = CType(_img2.Clone, Bitmap)
                    ' Draw the image
                    Using g As Graphics = Graphics.FromImage(bmp)
                        g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                        ' Draw the bounds Rectangle
                        Dim brush As New SolidBrush(Color.Black)
                        Dim myPen As New Pen(brush)
                        myPen.Width = 1
                        myPen.DashStyle = Drawing2D.DashStyle.Dash

                        ' One branch per drag direction keeps width and height positive. For
                        ' example, start (100,100) and cursor (40,160) take the second branch and
                        ' give the rectangle (40,100,60,60). A cursor exactly on the start row or
                        ' column matches no branch, so boundsRect keeps its previous value.
                        If (e.X > _startPos.X And e.Y > _startPos.Y) Then
                            g.DrawRectangle(myPen, New Rectangle(_startPos.X, _startPos.Y, (e.X - _startPos.X), (e.Y - _startPos.Y)))
                            boundsRect = New Rectangle(_startPos.X, _startPos.Y, (e.X - _startPos.X), (e.Y - _startPos.Y))
                        ElseIf (e.X < _startPos.X And e.Y > _startPos.Y) Then
                            g.DrawRectangle(myPen, New Rectangle(e.X, _startPos.Y, _startPos.X - e.X, e.Y - _startPos.Y))
                            boundsRect = New Rectangle(e.X, _startPos.Y, _startPos.X - e.X, e.Y - _startPos.Y)
                        ElseIf (e.X > _startPos.X And e.Y < _startPos.Y) Then
                            g.DrawRectangle(myPen, New Rectangle(_startPos.X, e.Y, e.X - _startPos.X, _startPos.Y - e.Y))
                            boundsRect = New Rectangle(_startPos.X, e.Y, e.X - _startPos.X, _startPos.Y - e.Y)
                        ElseIf (e.X < _startPos.X And e.Y < _startPos.Y) Then
                            g.DrawRectangle(myPen, New Rectangle(e.X, e.Y, _startPos.X - e.X, _startPos.Y - e.Y))
                            boundsRect = New Rectangle(e.X, e.Y, _startPos.X - e.X, _startPos.Y - e.Y)
                        End If

                        ' The previous frame is disposed unless it is _img2, because disposing the
                        ' base would break every later clone.
                        Dim oldImg As Image = Me.BackgroundImage
                        Me.BackgroundImage = bmp
                        If oldImg IsNot Nothing AndAlso oldImg IsNot _img2 Then oldImg.Dispose()
                        myPen.Dispose()
                        brush.Dispose()
                        g.Dispose()

                        pt = New Point(e.X, e.Y)
                        ' Invalidate followed by DoEvents repaints at once instead of waiting for
                        ' the mouse messages to drain.
                        Me.Invalidate()
                        Application.DoEvents()
                        regionDrawn = True

                    End Using
            End If
        Catch ex As Exception
            DebugLog.Write(ex.StackTrace)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Ends the drag, saves and opens the last boundsRect, then disposes the final drawn frame.
    ''' _img2 is left for FormClosed.
    ''' </summary>
    Private Sub GrabScreen_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
        Try
            ' Clearing the origin stops further mouse moves from drawing until the next MouseDown.
            _startPos = Nothing
            OpenImageEditor()
            Dim lastImg As Image = Me.BackgroundImage
            Me.BackgroundImage = Nothing
            If lastImg IsNot Nothing AndAlso lastImg IsNot _img2 Then lastImg.Dispose()
        Catch ex As Exception
            DebugLog.Write(ex.StackTrace)
        End Try
    End Sub

End Class
