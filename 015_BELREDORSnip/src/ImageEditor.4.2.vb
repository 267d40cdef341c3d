' Part of the image editor form: clipboard copy, icon tinting, toolbar hover feedback and two
' small nested types. Most of the code swaps each tool label's icon between a normal and a blue
' highlighted resource as the mouse enters and leaves. The undo and redo labels instead pick their
' resting icon from the undo state. Ctrl+C on the picture renders the current drawables over a
' copy of the picture image and places the result on the clipboard. TintImage builds a
' single-colour copy of an icon, and RecolorLeftToolIcons applies it across the left tool panel.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports BELREDOR.OMDB
Partial Public Class ImageEditor
    Inherits BELREDOR.Snip.frmBorder

#Region "Background Events"

    ''' <summary>
    ''' Handler signatures. SaveFontColorEventHandler carries the same line, colour and font
    ''' settings, as strings and flags, that GrabScreen's constructor accepts, plus the selected
    ''' tool label.
    ''' </summary>
    Public Delegate Sub NewScreenClipperEventHandler(ByVal chatkey As String)
    Public Delegate Sub SaveEventHandler()
    Public Delegate Sub SaveFontColorEventHandler(ByVal linewidth As String, ByVal forecolor As String, ByVal fillcolor As String, ByVal textcolor As String, ByVal fontname As String, ByVal fontsize As String, ByVal fontbold As Boolean, ByVal fontitalic As Boolean, ByVal fontunderline As Boolean, ByVal selectedlabel As String)
    Public Delegate Sub SendImageEventHandler(ByVal filename As String, ByVal chatkey As String, ByVal send As Boolean)
#End Region

    ''' <summary>
    ''' Builds the clipboard image from a copy of PicImage.Image, so the control's own image is left
    ''' untouched.
    ''' </summary>
    Private Sub CopyClipBoard()
        Try
            Dim pb As New PictureBox
            Dim x As Bitmap
            ' New Bitmap needs PicImage to hold an image; if it is empty this throws, and the
            ' exception is logged instead of copying.
            x = New Bitmap(PicImage.Image)
            pb.Image = x
            Me.m_PictureCopy = Me.m_Picture
            ' The selection is cleared and the text box hidden before the drawables are rendered,
            ' so the copy reflects the unselected state.
            m_Picture.SelectedDrawable = Nothing
            HideTextBox()
            PicImage.Invalidate()

            Dim b As Rectangle = Me.m_PictureCopy.GetBounds

            If b.Width <= 0 Then b.Width = 1
            If b.Height <= 0 Then b.Height = 1
            ' The drawables are painted onto the copied bitmap in its own coordinates, and the
            ' combined image then goes to the clipboard.
            Using g As Graphics = Drawing.Graphics.FromImage(CType(pb.Image, Image))
                m_PictureCopy.Draw(g)
            End Using
            Clipboard.SetImage(pb.Image)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub mnusaveasfile_Click(sender As Object, e As System.EventArgs)
       savee()
    End Sub

    ''' <summary>
    ''' Paints the small drop-down arrow in a 6 by 4 area at (0,11). The blue variant is used while
    ''' the arrow's hover handlers have set _mousehover.
    ''' </summary>
    Private Sub lblSaveArrow_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs)

        Dim rec1 As New Rectangle(0, 11, 6, 4)
        If _mousehover Then
            e.Graphics.DrawImage(My.Resources.arrow1s_blue, rec1)
        Else
            e.Graphics.DrawImage(My.Resources.arrow1s, rec1)
        End If
    End Sub

 ''' <summary>
 ''' Each tool label has a hover handler that swaps in the blue highlighted icon and a MouseLeave
 ''' handler that restores the normal one. The pairs are independent, so a new tool needs both.
 ''' </summary>
 Private Sub lblText_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblText.MouseHover

        lblText.Image = My.Resources.add_textbox_sel_blue

    End Sub

    Private Sub lblPointer_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblPointer.MouseHover

        lblPointer.Image = My.Resources.selection_tool_sel_blue

    End Sub

    Private Sub lblPointer_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblPointer.MouseLeave

        lblPointer.Image = My.Resources.selection_tool_sel

    End Sub

    Private Sub lblRectangle_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblRectangle.MouseHover

        lblRectangle.Image = My.Resources.draw_rectangle_sel_blue

    End Sub

    Private Sub lblRectangle_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblRectangle.MouseLeave

        lblRectangle.Image = My.Resources.draw_rectangle_sel

    End Sub

    Private Sub lblEllipse_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblEllipse.MouseHover

        lblEllipse.Image = My.Resources.draw_circle_sel_blue

    End Sub

    Private Sub lblEllipse_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblEllipse.MouseLeave

        lblEllipse.Image = My.Resources.draw_circle_sel

    End Sub


    Private Sub lblStar_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblStar.MouseHover

        lblStar.Image = My.Resources.star_sel_blue

    End Sub

    Private Sub lblStar_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblStar.MouseLeave

        lblStar.Image = My.Resources.star_sel

    End Sub

    Private Sub lblLine_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblLine.MouseHover

        lblLine.Image = My.Resources.line_sel_1_blue

    End Sub

    Private Sub lblLine_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblLine.MouseLeave

        lblLine.Image = My.Resources.line_sel_1

    End Sub

    Private Sub lblArrow_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblArrow.MouseHover

        lblArrow.Image = My.Resources.arrow_sel_blue

    End Sub

    Private Sub lblArrow_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblArrow.MouseLeave

        lblArrow.Image = My.Resources.arrow_sel

    End Sub

    Private Sub lblFreeHand_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs)

        lblFreeHand.Image = My.Resources.FreeHand2_blue

    End Sub

    Private Sub lblFreeHand_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)

        lblFreeHand.Image = My.Resources.FreeHand2

    End Sub

    Private Sub lblText_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblText.MouseLeave

        lblText.Image = My.Resources.add_textbox_sel

    End Sub

    Private Sub lblBubble_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs)

        lblBubble.Image = My.Resources.speech_bubble_sel_blue

    End Sub

    Private Sub lblBubble_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)

        lblBubble.Image = My.Resources.speech_bubble_sel

    End Sub

    Private Sub lblHighlighter_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs)

        lblHighlighter.Image = My.Resources.highlight_sel_blue

    End Sub

    Private Sub lblHighlighter_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)

        lblHighlighter.Image = My.Resources.highlight_sel

    End Sub

    Private Sub lblCrop_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblCrop.MouseHover

        lblCrop.Image = My.Resources.crop_sel_blue

    End Sub

    Private Sub lblCrop_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblCrop.MouseLeave

        lblCrop.Image = My.Resources.crop_sel

    End Sub

    Private Sub lblEraser_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblEraser.MouseHover

        lblEraser.Image = My.Resources.eraser_sel_blue

    End Sub

    Private Sub lblEraser_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblEraser.MouseLeave

        lblEraser.Image = My.Resources.eraser_sel

    End Sub


    Private Sub lblNewSnip_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblNewSnip.MouseHover

        lblNewSnip.Image = My.Resources.snip2_blue_2_

    End Sub

    Private Sub lblNewSnip_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblNewSnip.MouseLeave

        lblNewSnip.Image = My.Resources.snip2

    End Sub

    Private Sub lblSave_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSave.MouseHover

        lblSave.Image = My.Resources.save_sel_blue

    End Sub

    Private Sub lblSave_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSave.MouseLeave

        lblSave.Image = My.Resources.save_sel

    End Sub

    Private Sub lblUndo_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs)

        lblUndo.Image = My.Resources.undo_sel1_blue

    End Sub

    Private Sub lblUndo_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Leaving the label restores an icon chosen by whether an undo is available, so the
        ' resting image keeps showing the undo state instead of a fixed picture.
        If undoredo.CanUndo Then
            lblUndo.Image = My.Resources.undob1
        Else
            lblUndo.Image = My.Resources.undo_sel1
        End If
    End Sub

    Private Sub lblRedo_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs)

        lblRedo.Image = My.Resources.redo_sel1_blue

    End Sub

    Private Sub lblRedo_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Same rule as undo: the resting icon depends on whether a redo is available.
        If undoredo.CanRedo Then
            lblRedo.Image = My.Resources.redob1
        Else
            lblRedo.Image = My.Resources.redo_sel1
        End If
    End Sub

    Private Sub lblPaint_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblPaint.MouseHover

        lblPaint.Image = My.Resources.paint_sel_1_blue

    End Sub

    Private Sub lblPaint_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblPaint.MouseLeave

        lblPaint.Image = My.Resources.paint_sel_1

    End Sub

    Private Sub lblFill_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblFill.MouseHover

        lblFill.Image = My.Resources.fill_color_sel_blue

    End Sub

    Private Sub lblFill_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblFill.MouseLeave

        lblFill.Image = My.Resources.fill_color_sel

    End Sub

    Private Sub lblLineColor_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblLineColor.MouseHover

        lblLineColor.Image = My.Resources.line_color_sels_blue

    End Sub

    Private Sub lblLineColor_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblLineColor.MouseLeave

        lblLineColor.Image = My.Resources.line_color_sels

    End Sub

    Private Sub lblFontBold_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs)

        lblFontBold.Image = My.Resources.bold_sel2_blue

    End Sub

    Private Sub lblFontBold_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)

        lblFontBold.Image = My.Resources.bold_sel2

    End Sub

    Private Sub lblFontItalic_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs)

        lblFontItalic.Image = My.Resources.italic_sel2_blue

    End Sub

    Private Sub lblFontItalic_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)

        lblFontItalic.Image = My.Resources.italic_sel2

    End Sub

    Private Sub lblFontUnderline_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs)

        lblFontUnderline.Image = My.Resources.underline2

    End Sub

    Private Sub lblFontUnderline_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)

        lblFontUnderline.Image = My.Resources.underline2_blue

    End Sub


    Private Sub lblSendWithCaption_Click(sender As Object, e As System.EventArgs) Handles lblSendWithCaption.Click
        send(False)
    End Sub

#Region "Arrows"


    Private Sub lblSaveArrow_MouseHover(sender As Object, e As System.EventArgs)
        ' lblSaveArrow_Paint reads this flag; Refresh repaints at once so the arrow colour changes
        ' immediately.
        _mousehover = True
        lblSaveArrow.Refresh()
    End Sub

    Private Sub lblSaveArrow_MouseLeave(sender As Object, e As System.EventArgs)
        _mousehover = False
        lblSaveArrow.Refresh()
    End Sub


#End Region

    Private Sub lblCounter_MouseHover(sender As Object, e As System.EventArgs)
        ' Sets the counter's hover flag and repaints immediately so painting that reads the flag
        ' sees the new value.
        _countmousehover = True
        lblCounter.Refresh()
    End Sub

    Private Sub cboFontSize_Load(sender As Object, e As System.EventArgs)

    End Sub

    Private Sub cboFontFamily_Load(sender As Object, e As System.EventArgs)

    End Sub

    Private Sub cboLineThickness_Load(sender As Object, e As System.EventArgs)

    End Sub

    Private Sub lblCounter_MouseLeave(sender As Object, e As System.EventArgs)
        _countmousehover = False
        lblCounter.Refresh()
    End Sub

    Private Sub PicImage_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles PicImage.KeyDown
        Try
            ' Modifiers must equal Control exactly, so combinations such as Ctrl+Shift+C do not
            ' copy.
            If e.KeyCode = Keys.C AndAlso e.Modifiers = Keys.Control AndAlso e.Alt = False Then
                CopyClipBoard()
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only Label children that already have an image are recoloured; other controls and empty
    ''' labels are skipped. TintImage replaces the colour channels outright, so tinting again with a
    ''' new colour gives that colour rather than a blend.
    ''' </summary>
    Private Sub RecolorLeftToolIcons(ByVal tint As Color)
        Try
            For Each ctrl As Control In PnlLeftTools.Controls
                Dim lbl As Label = TryCast(ctrl, Label)
                If lbl IsNot Nothing AndAlso lbl.Image IsNot Nothing Then
                    ' Use TintImage to recolor every icon on the tool panel.
                    lbl.Image = TintImage(lbl.Image, tint)
                End If
            Next
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Private Function TintImage(ByVal src As Image, ByVal tint As Color) As Image
        ' The output is always 32-bit ARGB at the source size, so transparency survives whatever
        ' the source's pixel format.
        Dim output As New Bitmap(src.Width, src.Height, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(output)
            ' The matrix zeroes every red, green and blue input, passes alpha through, and adds
            ' the tint as a constant offset. Example: tint (0,120,215) becomes roughly (0, 0.47,
            ' 0.84) in 0 to 1 terms, so every pixel takes that colour with its own alpha, and the
            ' icon keeps its shape while only its colour changes.
            Dim m As New Imaging.ColorMatrix(New Single()() { _
                New Single() {0, 0, 0, 0, 0}, _
                New Single() {0, 0, 0, 0, 0}, _
                New Single() {0, 0, 0, 0, 0}, _
                New Single() {0, 0, 0, 1, 0}, _
                New Single() {tint.R / 255.0F, tint.G / 255.0F, tint.B / 255.0F, 0, 1}})
            ' Preserve alpha so transparent backgrounds aren't removed.
            Using attrs As New Imaging.ImageAttributes()
                attrs.SetColorMatrix(m)
                ' Drawing the full source rectangle onto an equal-sized destination applies the
                ' matrix without any scaling.
                g.DrawImage(src, New Rectangle(0, 0, src.Width, src.Height), 0, 0, src.Width, src.Height, GraphicsUnit.Pixel, attrs)
            End Using
        End Using
        ' The caller owns the returned bitmap; the source image itself is not modified.
        Return output
    End Function

    ''' <summary>
    ''' Pairs a bitmap with a drawable as one restorable entry; both start as Nothing until set.
    ''' </summary>
    Public Class RestoreItem
        Private _BitmapImage As Bitmap
        Private _NewDrawable As Drawable

        Public Sub New()
            BitmapImage = Nothing
        End Sub

        Public Property BitmapImage As Bitmap
            Get
                Return _BitmapImage
            End Get
            Set(ByVal value As Bitmap)
                _BitmapImage = value
            End Set
        End Property

        Public Property NewDrawable As Drawable
            Get
                Return _NewDrawable
            End Get
            Set(ByVal value As Drawable)
                _NewDrawable = value
            End Set
        End Property
    End Class

    Public Class TransparentTextBox
        Inherits TextBox

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Repaints the parent after every text change so the area behind the box is redrawn. The
        ''' box must already have a parent, since Parent is used without a check.
        ''' </summary>
        Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
            MyBase.OnTextChanged(e)
            Me.Parent.Refresh()
        End Sub
    End Class

End Class
