' Sets up the snip editor form when it loads, and handles undo/redo, font and line-thickness
' choices, and the crop tool's mouse-up and painting. On load it translates captions and tooltips,
' fills the three combo boxes, wires their SelectionChangeCommitted handlers and the undoredo
' events, and restores the last tool named in MiscGraphics.SELECTED_LABEL. AddUndoStack and
' AddUndoRedoStack push snapshots into undoredo. Its UndoHappened and RedoHappened events either
' remove or add one drawable, or swap the whole PictureBox image. Shared state sits in
' MiscGraphics fields (font, line width, mouse-down flags) and in form fields such as croprect and
' the four corner rectangles, which PicImage_MouseUp clamps and PicImage_Paint draws. Each method
' except the Image property catches exceptions and passes them to DebugLog.Write.
Partial Public Class ImageEditor
    Inherits frmBorder

    Private Sub ImageEditor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' KeyPreview makes the form receive key events before the focused child control does.
            Me.KeyPreview = True
            Me.Icon = My.Resources.snipp
            lblSend.Text = ChangeLanguageForText("Send")
            lblSendWithCaption.Text = ChangeLanguageForText("Send With Caption")
            Me.Text = ChangeLanguageForText("Screen Clipper")
            mnuSendd.Text = ChangeLanguageForText("Send")
            mnuSendWithCaption.Text = ChangeLanguageForText("Send With Caption")
            mnusaveasclipboard.Text = ChangeLanguageForText("Copy to ClipBoard")
            mnusaveasfile.Text = ChangeLanguageForText("Save as File")
            lblLineThickness.Text = ChangeLanguageForText("Line Thickness").ToUpper
            lblTitle.Text = ChangeLanguageForText("Screen Clipper") + " - " + MiscGraphics.PRODUCT_NAME
            RecolorLeftToolIcons(Color.FromArgb(75, 85, 99))
            ToolTip1.SetToolTip(lblSave, ChangeLanguageForText("Save As"))
            ToolTip1.SetToolTip(lblNewSnip, ChangeLanguageForText("New"))
            ToolTip1.SetToolTip(lblPrint, ChangeLanguageForText("Print"))
            ToolTip1.SetToolTip(lblSend, ChangeLanguageForText("Send"))
            ToolTip1.SetToolTip(lblResize, ChangeLanguageForText("Resize"))
            ToolTip1.SetToolTip(lblRectangle, ChangeLanguageForText("Rectangle"))
            ToolTip1.SetToolTip(lblCounter, ChangeLanguageForText("Counter"))
            ToolTip1.SetToolTip(lblBubble, ChangeLanguageForText("Speech Bubble"))
            ToolTip1.SetToolTip(lblHighlighter, ChangeLanguageForText("Highlighter"))
            AddHandler TailRotationTracker.ValueChanged, AddressOf OnTailRotationValueChanged
            ToolTip1.SetToolTip(lblEllipse, ChangeLanguageForText("Circle"))
            ToolTip1.SetToolTip(lblArrow, ChangeLanguageForText("Arrow"))
            ToolTip1.SetToolTip(lblEraser, ChangeLanguageForText("Erase"))
            ToolTip1.SetToolTip(lblLine, ChangeLanguageForText("Line"))
            ToolTip1.SetToolTip(lblPointer, ChangeLanguageForText("Pointer"))
            ToolTip1.SetToolTip(lblFreeHand, ChangeLanguageForText("Draw Free Hand"))
            ToolTip1.SetToolTip(lblText, ChangeLanguageForText("Draw Text"))
            ToolTip1.SetToolTip(lblCrop, ChangeLanguageForText("Crop"))
            ToolTip1.SetToolTip(lblPaint, ChangeLanguageForText("Paint"))
            ToolTip1.SetToolTip(lblFill, ChangeLanguageForText("Fill Color"))
            ToolTip1.SetToolTip(lblFontBold, ChangeLanguageForText("Bold"))
            ToolTip1.SetToolTip(lblFontColor, ChangeLanguageForText("Color"))
            ToolTip1.SetToolTip(lblFontItalic, ChangeLanguageForText("Italic"))
            ToolTip1.SetToolTip(lblFontUnderline, ChangeLanguageForText("Underline"))
            ToolTip1.SetToolTip(lblLineColor, ChangeLanguageForText("Line Color"))
            ToolTip1.SetToolTip(lblInsertPicture, ChangeLanguageForText("Insert Picture"))
            ToolTip1.SetToolTip(lblUndo, ChangeLanguageForText("Undo Ctrl+Z"))
            ToolTip1.SetToolTip(lblRedo, ChangeLanguageForText("Redo Ctrl+Y"))
            ' When a parent name is set, both send tooltips show it. The title also gets it: the
            ' format places argument {3}, 40 spaces, before argument {2}, so the name appears
            ' after a gap.
            If (Not String.IsNullOrEmpty(_parentName)) Then
                ToolTip1.SetToolTip(lblSend, _parentName)
                ToolTip1.SetToolTip(lblSendWithCaption, _parentName)
                lblTitle.Text = String.Format("{0} - {1} {3} {2}", ChangeLanguageForText("Screen Clipper"), MiscGraphics.PRODUCT_NAME, _parentName, StrDup(40, " "))
            End If
            ' Suspending layout around the bulk Items.Add calls avoids a relayout for every
            ' installed font family.
            cboFontFamily.CBox.SuspendLayout()
            For Each ff As FontFamily In FontFamily.Families
                cboFontFamily.CBox.Items.Add(ff.Name)
            Next
            cboFontFamily.CBox.ResumeLayout()
            cboFontSize.CBox.SuspendLayout()
            cboFontSize.CBox.Items.Add("8")
            cboFontSize.CBox.Items.Add("9")
            cboFontSize.CBox.Items.Add("10")
            cboFontSize.CBox.Items.Add("11")
            cboFontSize.CBox.Items.Add("12")
            cboFontSize.CBox.Items.Add("14")
            cboFontSize.CBox.Items.Add("16")
            cboFontSize.CBox.Items.Add("18")
            cboFontSize.CBox.Items.Add("20")
            cboFontSize.CBox.Items.Add("22")
            cboFontSize.CBox.Items.Add("24")
            cboFontSize.CBox.Items.Add("26")
            cboFontSize.CBox.Items.Add("28")
            cboFontSize.CBox.Items.Add("36")
            cboFontSize.CBox.Items.Add("48")
            cboFontSize.CBox.Items.Add("72")
            cboFontSize.CBox.ResumeLayout()

            cboLineThickness.CBox.SuspendLayout()
            cboLineThickness.CBox.Items.Add("1")
            cboLineThickness.CBox.Items.Add("2")
            cboLineThickness.CBox.Items.Add("3")
            cboLineThickness.CBox.Items.Add("4")
            cboLineThickness.CBox.Items.Add("5")
            cboLineThickness.CBox.Items.Add("6")
            cboLineThickness.CBox.Items.Add("7")
            cboLineThickness.CBox.Items.Add("8")
            cboLineThickness.CBox.Items.Add("9")
            cboLineThickness.CBox.Items.Add("10")
            cboLineThickness.CBox.ResumeLayout()

            ' Undo and redo both end in undoredo.CurrentItem, which undohappened and redohappened
            ' read to restore the picture.
            AddHandler Me.undoredo.UndoHappened, AddressOf undohappened
            AddHandler Me.undoredo.RedoHappened, AddressOf redohappened
            AddHandler cboLineThickness.CBox.SelectionChangeCommitted, AddressOf cboLineThickness_SelectionChangeCommitted
            AddHandler cboFontFamily.CBox.SelectionChangeCommitted, AddressOf cboFontFamily_SelectionChangeCommitted
            AddHandler cboFontSize.CBox.SelectionChangeCommitted, AddressOf cboFontSize_SelectionChangeCommitted
            ' PicImage must already hold an image here. Otherwise this throws, the catch logs it,
            ' and every later setup step in Load is skipped.
            imageWidth = Me.PicImage.Image.Width
            imageHeight = Me.PicImage.Image.Height
            InitializeCropRectangle()
            ' The combo texts are taken from MiscGraphics rather than reset, so they show its
            ' current font and line width; line width is an Integer turned into text implicitly.
            cboFontSize.CBox.Text = MiscGraphics.FONT_SIZE
            cboFontFamily.CBox.Text = MiscGraphics.FONT_NAME
            cboLineThickness.CBox.Text = MiscGraphics.m_CurrentLineWidth
            Me.AutoScroll = False


            ' The Comic Sans font is replaced below; only the font built from MiscGraphics
            ' settings is used for measuring.
            Dim myFont As New Font("Comic Sans MS", 9)
            ' fontstyl starts as Regular (0), and each flag is added at most once, so + acts like
            ' Or: Bold (1) plus Italic (2) gives 3.
            Dim fontstyl As FontStyle
            If MiscGraphics.FONT_BOLD = True Then
                fontstyl = fontstyl + FontStyle.Bold
            End If
            If MiscGraphics.FONT_ITALIC = True Then
                fontstyl = fontstyl + FontStyle.Italic
            End If
            If MiscGraphics.FONT_UNDERLINE = True Then
                fontstyl = fontstyl + FontStyle.Underline
            End If
            myFont = New Font(MiscGraphics.FONT_NAME, CInt(MiscGraphics.FONT_SIZE), fontstyl)
            ' The TextBox is never added to the form; it exists only so textheight gets the
            ' single-line height WinForms picks for the current font.
            Dim textt As New TextBox
            textt.Multiline = False
            textt.ForeColor = Me.ForeColor
            textt.Font = myFont
            textt.Text = "text"
            textt.AutoSize = True
            textt.Visible = False
            textheight = textt.Height

            ' Rectangle is the default tool. The loop below overrides it when a control in
            ' PnlLeftTools has the name stored in SELECTED_LABEL, and the tool name is that name
            ' without "lbl", so "lblArrow" gives "Arrow".
            m_SelectedToolButton = "Rectangle"
            Selectedlabel = lblRectangle
            Selectedlabel.Tag = "S"
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Cross
            Me.lblMin.Tag = "Cross"
            lblRectangle.Refresh()
            Me.StartPosition = FormStartPosition.CenterScreen
            PicImage.Cursor = Cursors.Cross
            Me.Cursor = Cursors.Cross
            Me.PnlPic.AutoScroll = True
            ' AutoSize sizes the PictureBox to its image, so PnlPic shows scrollbars when the
            ' image is larger than the panel.
            Me.PicImage.SizeMode = PictureBoxSizeMode.AutoSize
            For Each ctrl As Control In PnlLeftTools.Controls
                If ctrl.Name.Equals(MiscGraphics.SELECTED_LABEL) Then
                    m_SelectedToolButton = MiscGraphics.SELECTED_LABEL.Replace("lbl", "")
                    Selectedlabel = CType(ctrl, Label)
                    Selectedlabel.Tag = "S"
                    ' Eraser and Pointer need their own setup through Delete and PointerSelect;
                    ' the other tools only need the name and the "S" tag.
                    If MiscGraphics.SELECTED_LABEL.Contains("Eraser") Then
                        Delete(Selectedlabel)
                    ElseIf MiscGraphics.SELECTED_LABEL.Contains("Pointer") Then
                        PointerSelect(Selectedlabel)
                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses each button image from CanRedo and CanUndo, so it must be called after every change
    ''' to the undoredo stack, as both Add methods do.
    ''' </summary>
    Private Sub ChangeUndoRedoIcon()
        Try
            If undoredo.CanRedo = True Then
                lblRedo.Image = My.Resources.redob1
            Else
                lblRedo.Image = My.Resources.redo_sel1
            End If
            If undoredo.CanUndo = True Then
                lblUndo.Image = My.Resources.undob1
            Else
                lblUndo.Image = My.Resources.undo_sel1
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Pushes a snapshot taken from GetBitmap, while AddUndoRedoStack below pushes one from
    ''' GetTempImage; otherwise the two are identical.
    ''' </summary>
    Public Sub AddUndoStack()
        Try
            undoredo.AddItem(GetBitmap())
            ChangeUndoRedoIcon()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Public Sub AddUndoRedoStack()
        Try
            undoredo.AddItem(GetTempImage())
            ChangeUndoRedoIcon()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' CurrentItem is read after the stack has moved. An item with no bitmap records one added
    ''' drawable, so undo removes just that drawable; an item with a bitmap replaces the whole
    ''' picture and clears all drawables.
    ''' </summary>
    Private Sub undohappened()
        Try
            Dim item As RestoreItem = Me.undoredo.CurrentItem
            If item.BitmapImage Is Nothing Then
                Me.m_Picture.Remove(item.NewDrawable)
            Else
                m_Picture.ClearDrawables(Me.m_Picture)
                PicImage.Image = Nothing
                PicImage.Image = item.BitmapImage
            End If
            PicImage.Invalidate()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors undohappened: a drawable-only item is added back, and a bitmap item again replaces
    ''' the image and clears the drawables.
    ''' </summary>
    Private Sub redohappened()
        Try
            Dim item As RestoreItem = Me.undoredo.CurrentItem
            If item.BitmapImage Is Nothing Then
                Me.m_Picture.Add(item.NewDrawable)
            Else
                m_Picture.ClearDrawables(Me.m_Picture)
                PicImage.Image = Nothing
                PicImage.Image = item.BitmapImage
            End If
            PicImage.Invalidate()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Prefers the selected drawable's textbox over the one being drawn, and returns Nothing when
    ''' there is neither.
    ''' </summary>
    Private Function GetTextbox() As TextBox
        Try
            If Me.m_Picture.SelectedDrawable IsNot Nothing Then
                Return Me.m_Picture.SelectedDrawable._textbox
            ElseIf Me.m_NewDrawable IsNot Nothing Then
                Return Me.m_NewDrawable._textbox
            Else
                Return Nothing
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return Nothing
    End Function
    Private Sub cboFontFamily_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' The MiscGraphics setting is stored first. If GetTextbox returns Nothing, the Font
            ' assignment throws and is logged, but the new family still applies to later text.
            MiscGraphics.FONT_NAME = Me.cboFontFamily.CBox.Text
            ' The new Font takes only family and size, so the textbox gets regular style whatever
            ' the bold, italic and underline settings are.
            Me.GetTextbox().Font = New System.Drawing.Font(Me.cboFontFamily.CBox.Text, CSng(MiscGraphics.FONT_SIZE))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Private Sub cboFontSize_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            MiscGraphics.FONT_SIZE = Me.cboFontSize.CBox.Text
            ' CSng fails on size text that is not a number; FONT_SIZE has already been set to that
            ' text by then.
            Me.GetTextbox().Font = New System.Drawing.Font(MiscGraphics.FONT_NAME, CSng(Me.cboFontSize.CBox.Text))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Private Sub cboLineThickness_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' The width becomes the default for new drawables, and is copied only to the selected
            ' drawable; Invalidate repaints so the change shows at once.
            MiscGraphics.m_CurrentLineWidth = CInt(Me.cboLineThickness.CBox.Text)
            If Me.m_Picture.SelectedDrawable IsNot Nothing Then
                Me.m_Picture.SelectedDrawable.LineWidth = MiscGraphics.m_CurrentLineWidth
            End If
            PicImage.Invalidate()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the crop drag counters and places the four corner rectangles as nSize squares at the
    ''' origin. rcOriginal becomes empty, and PicImage_MouseUp falls back to it when a crop
    ''' collapses.
    ''' </summary>
    Private Sub InitializeCropRectangle()
        Try
            nThatsIt = 0
            nResizeRT = 0
            nResizeBL = 0
            nResizeLT = 0
            nResizeRB = 0
            ptOld = New Point(0, 0)
            rcBegin = New Rectangle
            rcOriginal = New Rectangle(0, 0, 0, 0)
            rcLT = New Rectangle(0, 0, nSize, nSize)
            rcRT = New Rectangle(0, 0, nSize, nSize)
            rcLB = New Rectangle(0, 0, nSize, nSize)
            rcRB = New Rectangle(0, 0, nSize, nSize)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Private Sub PicImage_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            ' TypeOf on Nothing is False, so a double-click with nothing selected does nothing.
            If TypeOf (Me.m_Picture.SelectedDrawable) Is DrawableTextBox OrElse TypeOf (Me.m_Picture.SelectedDrawable) Is DrawableBubble Then
                ShowTextBox()
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Holds the cropped bitmap built in PicImage_MouseUp, separate from the image PicImage shows.
    ''' </summary>
    Public Property Image() As System.Drawing.Image
        Get
            Return m_Image
        End Get
        Set(ByVal value As System.Drawing.Image)
            m_Image = value
        End Set
    End Property
    Private Sub PicImage_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            MiscGraphics.Hmousedown = False
            ' MiscGraphics.Hmousedown is cleared for every tool because PicImage_Paint uses it to
            ' hide the crop handles while a new crop is dragged.
            If m_SelectedToolButton = "Crop" Then

                MiscGraphics.Hmousedown = False
                ' A zero or negative crop returns early, which also skips the handle resets and
                ' the undo snapshot below.
                If croprect.Width <= 0 OrElse croprect.Height <= 0 Then
                    Return
                End If
                MiscGraphics.newcrop = False
                SetCropConfirmMode(True)
                ' The new bitmap is exactly croprect's size, so pixels are copied 1:1. For
                ' example, croprect (10, 20, 100, 50) gives a 100x50 bitmap taken from x 10..109
                ' and y 20..69 of the picture, once croprect is cut to the picture.
                croprect.Intersect(New Rectangle(0, 0, PicImage.Image.Width, PicImage.Image.Height))
                ' If croprect lies wholly outside the picture, Intersect leaves it empty and New
                ' Bitmap(0, 0) throws, so the catch logs it and nothing is cropped.
                Me.Image = New Bitmap(croprect.Width, croprect.Height)
                Using g As Graphics = Graphics.FromImage(Me.Image)
                    g.DrawImage(PicImage.Image, New Rectangle(0, 0, Me.Image.Width, Me.Image.Height), croprect, GraphicsUnit.Pixel)
                End Using

            End If
            ' The corner drag flags are cleared on every mouse-up so the next drag starts without
            ' an active handle.
            nCropRect = 0
            nResizeRB = 0
            nResizeBL = 0
            nResizeRT = 0
            nResizeLT = 0
            ' An empty croprect falls back to rcOriginal, which InitializeCropRectangle leaves
            ' empty.
            If croprect.Width <= 0 OrElse croprect.Height <= 0 Then
                croprect = rcOriginal
            End If
            ' The width and height are trimmed before X and Y are raised to 0. With an
            ' 800-pixel-wide image, X = 750 and Width = 100 become Width = 50. A rectangle
            ' starting at X = -20 loses those 20 pixels of width and starts at 0.
            If croprect.Right > PicImage.Image.Width Then
                croprect.Width = PicImage.Image.Width - croprect.X
            End If
            If croprect.Bottom > PicImage.Image.Height Then
                croprect.Height = PicImage.Image.Height - croprect.Y
            End If
            If croprect.X < 0 Then
                croprect.Width += croprect.X
                croprect.X = 0
            End If
            If croprect.Y < 0 Then
                croprect.Height += croprect.Y
                croprect.Y = 0
            End If
            ' Called only after the clamping, so it works from the final croprect before the
            ' refresh paints it.
            AdjustResizeRects()
            PicImage.Refresh()

            nWd = MiscGraphics.rectn.Width
            nHt = MiscGraphics.rectn.Height
            rcBegin = rcNew
            If (Me.m_Picture.SelectedDrawable IsNot Nothing) Then
                If MiscGraphics.resizee = True Then
                    MiscGraphics.resizee = False
                End If
            End If

            ' Text, Image, Pointer and Eraser are excluded from this snapshot; every other tool,
            ' Crop included, gets one. BeginInvoke queues AddUndoStack on the message loop, so it
            ' runs after this handler and the Refresh above have finished.
            If Not m_SelectedToolButton.Equals("Text") AndAlso Not m_SelectedToolButton.Equals("Image") AndAlso Not m_SelectedToolButton.Equals("Pointer") AndAlso Not m_SelectedToolButton.Equals("Eraser") Then
                Me.BeginInvoke(New MethodInvoker(AddressOf AddUndoStack))
            End If
            ' Raises the form's own MouseUp with the PictureBox's event arguments, so the
            ' coordinates are relative to the picture.
            MyBase.OnMouseUp(e)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Draws all drawables first, then the crop overlay on top, so the dotted outline and handles
    ''' are never hidden by shapes.
    ''' </summary>
    Private Sub PicImage_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Try
            Me.m_Picture.Draw(e.Graphics)
            If m_SelectedToolButton.Equals("Crop") Then
                Using pen As Pen = New Pen(Color.Black, 2)
                    pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot
                    e.Graphics.DrawRectangle(pen, croprect)
                End Using
                ' The corner handles are hidden only while the mouse is down on a new crop; they
                ' show again once the drag ends.
                If MiscGraphics.Hmousedown AndAlso MiscGraphics.newcrop Then
                Else
                    If croprect.Width > 0 Then
                        MiscGraphics.DrawGrabHandle(e.Graphics, rcLT.X, rcLT.Y)
                        MiscGraphics.DrawGrabHandle(e.Graphics, rcRT.X, rcRT.Y)
                        MiscGraphics.DrawGrabHandle(e.Graphics, rcLB.X, rcLB.Y)
                        MiscGraphics.DrawGrabHandle(e.Graphics, rcRB.X, rcRB.Y)
                        ' AdjustResizeRects runs after the handles are drawn, so this paint uses
                        ' the corner positions from the previous call.
                        AdjustResizeRects()
                    End If
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
End Class
