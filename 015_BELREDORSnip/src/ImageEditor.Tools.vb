Imports System.Drawing.Imaging
Imports BELREDOR.Common

''' <summary>
''' The editor's tools: choosing one (labels on the left), drawing and dragging marks, the crop
''' region, whole-picture changes, colours and fonts, undo and redo, and the look of the tool labels.
''' </summary>
Partial Public Class ImageEditor
    Inherits frmBorder

#Region "Choosing a tool"

    Private Sub ToolLabel_Click(sender As Object, e As EventArgs) Handles lblPointer.Click, lblRectangle.Click, lblEllipse.Click,
            lblStar.Click, lblLine.Click, lblArrow.Click, lblFreeHand.Click, lblText.Click, lblBubble.Click, lblCounter.Click,
            lblHighlighter.Click, lblCrop.Click, lblEraser.Click
        SelectTool(DirectCast(sender, Label))
    End Sub

    ''' <summary>
    ''' Makes lbl the selected tool as Load does for the saved one: its Tag is "S" and
    ''' m_SelectedToolButton is its name without "lbl".
    ''' </summary>
    Private Sub SelectTool(ByVal lbl As Label)
        Try
            HideTextBox()
            If m_SelectedToolButton = "Crop" Then CancelCrop()
            If Selectedlabel IsNot Nothing Then
                Selectedlabel.Tag = Nothing
                Selectedlabel.Refresh()
            End If
            Selectedlabel = lbl
            Selectedlabel.Tag = "S"
            Selectedlabel.Refresh()
            m_SelectedToolButton = lbl.Name.Replace("lbl", "")
            PicImage.Cursor = Cursors.Cross
            PnlFont.Visible = lbl Is lblText OrElse lbl Is lblBubble
            TailRotationTracker.Visible = False
            lblTailRotate.Visible = False
            If lbl Is lblCrop Then
                croprect = New Rectangle
                InitializeCropRectangle()
            ElseIf lbl Is lblEraser Then
                Delete(lbl)
            ElseIf lbl Is lblPointer Then
                PointerSelect(lbl)
            End If
            PicImage.Invalidate()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>The eraser removes the mark clicked (picImage_MouseDown, DeleteDrawing).</summary>
    Private Sub Delete(ByVal lbl As Label)
        m_SelectedToolButton = lbl.Name.Replace("lbl", "")
        m_Picture.SelectedDrawable = Nothing
        PicImage.Cursor = Cursors.Hand
        PicImage.Invalidate()
    End Sub

    ''' <summary>The pointer selects the mark clicked and moves or resizes it (NewDrawable_*).</summary>
    Private Sub PointerSelect(ByVal lbl As Label)
        m_SelectedToolButton = lbl.Name.Replace("lbl", "")
        MiscGraphics.resizee = False
        PicImage.Cursor = Cursors.Default
    End Sub

    Private Sub DeleteDrawing()
        Try
            ' The erased mark is an undo step of its own, so Undo brings it back.
            undoredo.AddItem(New RestoreItem With {.NewDrawable = m_Picture.SelectedDrawable, .IsErased = True})
            m_Picture.Remove(m_Picture.SelectedDrawable)
            m_Picture.SelectedDrawable = Nothing
            ChangeUndoRedoIcon()
            _hasUnsavedChanges = True
            PicImage.Invalidate()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

#Region "Drawing and dragging marks"

    ''' <summary>A press on the selected mark starts a drag; the mark picks its handle on the first move.</summary>
    Private Sub NewDrawable_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        MiscGraphics.Dragstart = True
        MiscGraphics.dmousedown = True
    End Sub

    ''' <summary>The new mark follows the pointer while the button is down; else the selected mark is dragged.</summary>
    Private Sub NewDrawable_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        Try
            If m_NewDrawable IsNot Nothing Then
                If MiscGraphics.Hmousedown Then m_NewDrawable.NewPoint(e.X, e.Y)
            ElseIf m_Picture.SelectedDrawable IsNot Nothing Then
                m_Picture.SelectedDrawable.NewPointResize(e.X, e.Y)
            End If
            PicImage.Invalidate()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ends a drag of the selected mark, or finishes the new mark: an empty one is dropped, a text or
    ''' bubble opens its text box, a counter is counted.
    ''' </summary>
    Private Sub NewDrawable_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Try
            MiscGraphics.Dragstart = False
            MiscGraphics.nrect = 0
            MiscGraphics.nResizeLT = 0 : MiscGraphics.nResizeRT = 0 : MiscGraphics.nResizeBL = 0
            MiscGraphics.nResizeRB = 0 : MiscGraphics.nResizeRR = 0
            If m_NewDrawable Is Nothing Then Exit Try
            RemoveHandler PicImage.MouseMove, AddressOf Me.NewDrawable_MouseMove
            RemoveHandler PicImage.MouseUp, AddressOf Me.NewDrawable_MouseUp
            If TypeOf m_NewDrawable Is DrawableTextBox OrElse TypeOf m_NewDrawable Is DrawableBubble Then
                ShowTextBox()
            Else
                If m_NewDrawable.IsEmpty Then m_Picture.Remove(m_NewDrawable)
                If TypeOf m_NewDrawable Is DrawableCounter Then counterlist.Add(DirectCast(m_NewDrawable, DrawableCounter))
                m_NewDrawable = Nothing
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        PicImage.Invalidate()
    End Sub

#End Region

#Region "Crop"

    ''' <summary>
    ''' Drags out the crop region from pntStart (picImage_MouseDown), moves it by its body, or resizes
    ''' it by a corner, which then becomes a new drag from the opposite corner.
    ''' </summary>
    Private Sub PicImage_MouseMove(sender As Object, e As MouseEventArgs) Handles PicImage.MouseMove
        Try
            If m_SelectedToolButton <> "Crop" OrElse e.Button <> MouseButtons.Left Then Exit Sub
            If nResizeLT = 1 Then pntStart = New Point(croprect.Right, croprect.Bottom)
            If nResizeRT = 1 Then pntStart = New Point(croprect.Left, croprect.Bottom)
            If nResizeBL = 1 Then pntStart = New Point(croprect.Right, croprect.Top)
            If nResizeRB = 1 Then pntStart = New Point(croprect.Left, croprect.Top)
            If nResizeLT + nResizeRT + nResizeBL + nResizeRB > 0 Then
                nResizeLT = 0 : nResizeRT = 0 : nResizeBL = 0 : nResizeRB = 0
                MiscGraphics.newcrop = True
            End If
            If MiscGraphics.newcrop Then
                croprect = Rectangle.FromLTRB(Math.Min(pntStart.X, e.X), Math.Min(pntStart.Y, e.Y), Math.Max(pntStart.X, e.X), Math.Max(pntStart.Y, e.Y))
            ElseIf MiscGraphics.nrect = 1 Then
                croprect.Offset(e.X - ptOld.X, e.Y - ptOld.Y)
                ptOld = e.Location
            End If
            ' The region being dragged, whose size Resize takes (MouseUp reads it into ResizeWidth/Height).
            MiscGraphics.rectn = croprect
            DrawDragRect(e)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>Puts the four grab handles inside the corners of the crop region.</summary>
    Private Sub AdjustResizeRects()
        rcLT = New Rectangle(croprect.Left, croprect.Top, nSize, nSize)
        rcRT = New Rectangle(croprect.Right - nSize, croprect.Top, nSize, nSize)
        rcLB = New Rectangle(croprect.Left, croprect.Bottom - nSize, nSize, nSize)
        rcRB = New Rectangle(croprect.Right - nSize, croprect.Bottom - nSize, nSize, nSize)
    End Sub

    ''' <summary>OK and Cancel are shown while a crop region waits to be confirmed.</summary>
    Private Sub SetCropConfirmMode(ByVal confirm As Boolean)
        lblOk.Visible = confirm
        lblCancel.Visible = confirm
    End Sub

    ''' <summary>
    ''' The picture becomes the crop copy that PicImage_MouseUp made (Me.Image), with the marks drawn
    ''' into it at their place.
    ''' </summary>
    Private Sub OKCrop()
        Try
            ' A selected mark would draw its grab handles into the picture (as send does, the selection goes first).
            m_Picture.SelectedDrawable = Nothing
            Using g As Graphics = Graphics.FromImage(Me.Image)
                g.TranslateTransform(-croprect.X, -croprect.Y)
                m_Picture.Draw(g)
            End Using
            m_Picture.ClearDrawables(m_Picture)
            PicImage.Image = Me.Image
            _hasUnsavedChanges = True
            CancelCrop()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub CancelCrop()
        Try
            croprect = New Rectangle
            MiscGraphics.newcrop = False
            MiscGraphics.nrect = 0
            Me.Image = Nothing
            InitializeCropRectangle()
            SetCropConfirmMode(False)
            PicImage.Invalidate()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

#Region "Whole picture"

    Private Sub lblRotate_Click(sender As Object, e As EventArgs) Handles lblRotateClockwise.Click, lblCounterclockwise.Click
        Dim turn As RotateFlipType = If(sender Is lblRotateClockwise, RotateFlipType.Rotate90FlipNone, RotateFlipType.Rotate270FlipNone)
        ChangePicture("Rotate", Function(img)
                                    Dim bmp As New Bitmap(img)
                                    bmp.RotateFlip(turn)
                                    Return bmp
                                End Function)
    End Sub

    ''' <summary>Scales the picture to the size of the last region dragged (ResizeWidth x ResizeHeight).</summary>
    Private Sub lblResize_Click(sender As Object, e As EventArgs) Handles lblResize.Click
        If ResizeWidth <= 0 OrElse ResizeHeight <= 0 Then Exit Sub
        ChangePicture("Resize", Function(img) ResizeImage(PicImage.Tag, img, New Size(ResizeWidth, ResizeHeight), False))
    End Sub

    Private Sub lblGrayScale_Click(sender As Object, e As EventArgs) Handles lblGrayScale.Click
        ChangePicture("GrayScale", Function(img)
                                       cmPicture = New ColorMatrix(New Single()() {
                                           New Single() {0.299F, 0.299F, 0.299F, 0, 0},
                                           New Single() {0.587F, 0.587F, 0.587F, 0, 0},
                                           New Single() {0.114F, 0.114F, 0.114F, 0, 0},
                                           New Single() {0, 0, 0, 1, 0},
                                           New Single() {0, 0, 0, 0, 1}})
                                       iaPicture = New ImageAttributes()
                                       iaPicture.SetColorMatrix(cmPicture)
                                       bmpPicture = New Bitmap(img.Width, img.Height)
                                       rctPicture = New Rectangle(0, 0, img.Width, img.Height)
                                       Using gfx As Graphics = Graphics.FromImage(bmpPicture)
                                           gfx.DrawImage(img, rctPicture, 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, iaPicture)
                                       End Using
                                       Return bmpPicture
                                   End Function)
    End Sub

    ''' <summary>
    ''' The marks are drawn into the picture and saved (saveimage), the flattened picture is recorded
    ''' for undo, and the changed picture is written to Tag and reloaded (ReloadNewImage).
    ''' </summary>
    Private Sub ChangePicture(ByVal tool As String, ByVal change As Converter(Of Image, Image))
        Dim current As String = m_SelectedToolButton
        Try
            m_Picture.SelectedDrawable = Nothing
            HideTextBox()
            saveimage()
            m_Picture.ClearDrawables(m_Picture)
            AddUndoStack()
            change(PicImage.Image).Save(PicImage.Tag, ImageFormat.Png)
            m_SelectedToolButton = tool
            ReloadNewImage()
            _hasUnsavedChanges = True
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        m_SelectedToolButton = current
    End Sub

    Private Sub lblUndoRedo_Click(sender As Object, e As EventArgs) Handles lblUndo.Click, lblRedo.Click
        Try
            HideTextBox()
            If sender Is lblUndo Then undoredo.Undo() Else undoredo.Redo()
            ChangeUndoRedoIcon()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

#Region "Marks: picture, order, shadow, colours, font"

    ''' <summary>Picks the picture that the Image tool then places with a click or a drag.</summary>
    Private Sub lblInsertPicture_Click(sender As Object, e As EventArgs) Handles lblInsertPicture.Click
        Try
            If ofdImage.ShowDialog() <> DialogResult.OK Then Exit Sub
            DrawableImage.NewImage = New Bitmap(Image.FromFile(ofdImage.FileName))
            SelectTool(lblInsertPicture)
            m_SelectedToolButton = "Image"
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub lblOrder_Click(sender As Object, e As EventArgs) Handles lblBringToFront.Click, lblSendToBack.Click
        Dim d As Drawable = m_Picture.SelectedDrawable
        If d Is Nothing Then Exit Sub
        m_Picture.Drawables.Remove(d)
        If sender Is lblBringToFront Then m_Picture.Drawables.Add(d) Else m_Picture.Drawables.Insert(0, d)
        PicImage.Invalidate()
    End Sub

    Private Sub lblDropShadow_Click(sender As Object, e As EventArgs) Handles lblDropShadow.Click
        Try
            m_Picture.SelectedDrawable.IsShadow = Not m_Picture.SelectedDrawable.IsShadow
            PicImage.Invalidate()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>Fill (and Paint) set the fill colour; Line Color and Font Color the pen and text colour.</summary>
    Private Sub lblColor_Click(sender As Object, e As EventArgs) Handles lblFill.Click, lblPaint.Click, lblLineColor.Click, lblFontColor.Click
        Try
            Dim fill As Boolean = sender Is lblFill OrElse sender Is lblPaint
            Using cd As New ColorDialog With {.Color = If(fill, MiscGraphics.m_CurrentFillColor, MiscGraphics.m_CurrentForeColor)}
                If cd.ShowDialog() <> DialogResult.OK Then Exit Sub
                If fill Then MiscGraphics.m_CurrentFillColor = cd.Color Else MiscGraphics.m_CurrentForeColor = cd.Color
            End Using
            DirectCast(sender, Label).Refresh()
            Dim d As Drawable = m_Picture.SelectedDrawable
            If d IsNot Nothing AndAlso fill Then d.FillColor = MiscGraphics.m_CurrentFillColor
            If d IsNot Nothing AndAlso Not fill Then d.ForeColor = MiscGraphics.m_CurrentForeColor
            Dim txt As TextBox = GetTextbox()
            If txt IsNot Nothing AndAlso Not fill Then txt.ForeColor = MiscGraphics.m_CurrentForeColor
            PicImage.Invalidate()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub lblFontStyle_Click(sender As Object, e As EventArgs) Handles lblFontBold.Click, lblFontItalic.Click, lblFontUnderline.Click
        Try
            If sender Is lblFontBold Then MiscGraphics.FONT_BOLD = Not MiscGraphics.FONT_BOLD
            If sender Is lblFontItalic Then MiscGraphics.FONT_ITALIC = Not MiscGraphics.FONT_ITALIC
            If sender Is lblFontUnderline Then MiscGraphics.FONT_UNDERLINE = Not MiscGraphics.FONT_UNDERLINE
            DirectCast(sender, Label).Refresh()
            GetTextbox().Font = New Font(GetTextbox().Font, MiscGraphics.GetFontStyle())
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub cboFont_KeyDown(sender As Object, e As KeyEventArgs) Handles cboFontFamily.KeyDown, cboFontSize.KeyDown
        If e.KeyCode <> Keys.Enter Then Exit Sub
        If sender Is cboFontFamily Then cboFontFamily_SelectionChangeCommitted(sender, e) Else cboFontSize_SelectionChangeCommitted(sender, e)
    End Sub

    Private Sub cboFontFamily_Resize(sender As Object, e As EventArgs) Handles cboFontFamily.Resize
        ReseatComboBox(cboFontFamily, _reseatingFontFamily)
    End Sub

    Private Sub cboFontSize_Resize(sender As Object, e As EventArgs) Handles cboFontSize.Resize
        ReseatComboBox(cboFontSize, _reseatingFontSize)
    End Sub

    ''' <summary>Keeps the inner combo box as wide as its rounded frame; busy stops the re-entry.</summary>
    Private Sub ReseatComboBox(ByVal cbo As Roundedcombobox, ByRef busy As Boolean)
        If busy Then Exit Sub
        busy = True
        Try
            cbo.CBox.Width = cbo.ClientSize.Width - cbo.Padding.Horizontal
        Catch ex As Exception
            DebugLog.Write(ex)
        Finally
            busy = False
        End Try
    End Sub

#End Region

#Region "Form and label looks"

    Private Sub ImageEditor_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Activate()
        PicImage.Focus()
    End Sub

    ''' <summary>PicTemp is the hidden scratch picture of GetTempImage; a click on it does nothing.</summary>
    Private Sub PicTemp_Click(sender As Object, e As EventArgs) Handles PicTemp.Click
    End Sub

    Private Sub PnlTools_Paint(sender As Object, e As PaintEventArgs) Handles PnlTools.Paint
        Using p As New Pen(Color.FromArgb(229, 231, 235))
            e.Graphics.DrawLine(p, 0, PnlTools.Height - 1, PnlTools.Width, PnlTools.Height - 1)
        End Using
    End Sub

    ''' <summary>
    ''' The selected tool (Tag "S") and the font styles that are on look pressed; the colour labels
    ''' show their colour in a bar, and the counter label draws its numbered disc.
    ''' </summary>
    Private Sub ToolLabel_Paint(sender As Object, e As PaintEventArgs) Handles lblArrow.Paint, lblBringToFront.Paint, lblBubble.Paint,
            lblCounter.Paint, lblCounterclockwise.Paint, lblCrop.Paint, lblEllipse.Paint, lblEraser.Paint, lblFill.Paint,
            lblFontBold.Paint, lblFontColor.Paint, lblFontItalic.Paint, lblFontUnderline.Paint, lblFreeHand.Paint, lblGrayScale.Paint,
            lblHighlighter.Paint, lblInsertPicture.Paint, lblLine.Paint, lblLineColor.Paint, lblPointer.Paint, lblRectangle.Paint,
            lblResize.Paint, lblRotateClockwise.Paint, lblSendToBack.Paint, lblStar.Paint, lblText.Paint
        Try
            Dim lbl As Label = DirectCast(sender, Label)
            Dim g As Graphics = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            If lbl Is lblCounter Then
                Dim disc As New Rectangle(lbl.Width \ 2 - 10, lbl.Height \ 2 - 10, 20, 20)
                Using b As New SolidBrush(If(_countmousehover, Color.FromArgb(0, 120, 215), Color.FromArgb(75, 85, 99)))
                    g.FillEllipse(b, disc)
                End Using
                TextRenderer.DrawText(g, "1", lbl.Font, disc, lbl.ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            End If
            If lbl Is lblFill OrElse lbl Is lblLineColor OrElse lbl Is lblFontColor Then
                Using b As New SolidBrush(If(lbl Is lblFill, MiscGraphics.m_CurrentFillColor, MiscGraphics.m_CurrentForeColor))
                    g.FillRectangle(b, 12, lbl.Height - 8, lbl.Width - 24, 4)
                End Using
            End If
            If "S".Equals(lbl.Tag) OrElse (lbl Is lblFontBold AndAlso MiscGraphics.FONT_BOLD) OrElse
               (lbl Is lblFontItalic AndAlso MiscGraphics.FONT_ITALIC) OrElse (lbl Is lblFontUnderline AndAlso MiscGraphics.FONT_UNDERLINE) Then
                Dim r As New Rectangle(3, 3, lbl.Width - 7, lbl.Height - 7)
                Using b As New SolidBrush(Color.FromArgb(40, 0, 120, 215)), p As New Pen(Color.FromArgb(0, 120, 215))
                    g.FillRectangle(b, r)
                    g.DrawRectangle(p, r)
                End Using
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

End Class
