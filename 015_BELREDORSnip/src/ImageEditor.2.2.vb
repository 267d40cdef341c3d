' Sets up the screen clipper's editor form and handles its undo and redo, font and line choices,
' double-click text editing, mouse-up and painting. On load it translates the captions, fills the
' font and thickness lists, wires the undoredo and combo-box events, records the image size,
' resets the crop rectangle and restores the tool last chosen through MiscGraphics. Mouse-up marks
' the picture as changed and, for Crop, copies the chosen area into the Image property and enters
' confirm mode. It then clamps croprect to the picture and queues an undo snapshot for drawing
' tools. Undo and redo read undoredo.CurrentItem and either add or remove one drawable or swap the
' whole bitmap. Paint draws m_Picture and then the crop outline, so croprect, m_Picture,
' m_SelectedToolButton and the MiscGraphics fields are shared by all of these handlers.
#Region "Options"

Option Explicit On

#End Region

#Region "Imports"

Imports System.Drawing.Drawing2D
Imports BELREDOR.Common

#End Region

Partial Public Class ImageEditor
    Inherits frmBorder

#Region "Global_Variables"

#End Region

#Region "Form_Events"

    ''' <summary>
    ''' All setup runs in one Try block, so an exception part way through is logged and every step
    ''' after it is skipped. PicImage must already hold an image when the form loads, because its
    ''' size is read further down.
    ''' </summary>
    Private Sub ImageEditor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Lets form-level key events see keystrokes before the focused control gets them.
            KeyPreview = True

            Me.Icon = My.Resources.snipp

            lblSend.Text = ChangeLanguageForText("Send")
            lblSendWithCaption.Text = ChangeLanguageForText("Send With Caption")

            Me.Text = ChangeLanguageForText("Screen Clipper")

            mnuSendd.Text = ChangeLanguageForText("Send")
            mnuSendWithCaption.Text = ChangeLanguageForText("Send With Caption")
            mnusaveasclipboard.Text = ChangeLanguageForText("Copy to ClipBoard")
            mnusaveasfile.Text = ChangeLanguageForText("Save as File")

            lblLineThickness.Text = ChangeLanguageForText("Line Thickness").ToUpper()

            lblTitle.Text = ChangeLanguageForText("Screen Clipper") & " - " & MiscGraphics.PRODUCT_NAME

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

            ' With a parent name, both send labels show it as their tooltip. The title pads it
            ' with StrDup(40, " "), because the format puts argument 3 (the spaces) before
            ' argument 2 (the name): "Screen Clipper - product", then 40 spaces, then the name.
            If (Not String.IsNullOrEmpty(_parentName)) Then
                ToolTip1.SetToolTip(lblSend, _parentName)
                ToolTip1.SetToolTip(lblSendWithCaption, _parentName)
                lblTitle.Text = String.Format("{0} - {1} {3} {2}", ChangeLanguageForText("Screen Clipper"), MiscGraphics.PRODUCT_NAME, _parentName, StrDup(40, " "))
            End If

            ' Layout is suspended while every installed font family name is added, then resumed
            ' once the list is full.
            cboFontFamily.CBox.SuspendLayout()
            For Each ff As FontFamily In FontFamily.Families
                cboFontFamily.CBox.Items.Add(ff.Name)
            Next
            cboFontFamily.CBox.ResumeLayout()

            cboFontSize.CBox.SuspendLayout()
            ' Sizes are stored as strings, and the font-size handler turns the chosen one back
            ' into a number with CSng.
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

            ' Undo and redo are run by undoredo, and these handlers mirror each step onto
            ' m_Picture and PicImage.
            AddHandler undoredo.UndoHappened, AddressOf undohappened
            AddHandler undoredo.RedoHappened, AddressOf redohappened
            AddHandler cboLineThickness.CBox.SelectionChangeCommitted, AddressOf cboLineThickness_SelectionChangeCommitted
            AddHandler cboFontFamily.CBox.SelectionChangeCommitted, AddressOf cboFontFamily_SelectionChangeCommitted
            AddHandler cboFontSize.CBox.SelectionChangeCommitted, AddressOf cboFontSize_SelectionChangeCommitted

            ' These read PicImage.Image directly, so an empty picture box throws here and the
            ' Catch skips all remaining setup.
            imageWidth = PicImage.Image.Width
            imageHeight = PicImage.Image.Height

            InitializeCropRectangle()

            ' The lists show the font and thickness values stored in MiscGraphics rather than a
            ' fixed default.
            cboFontSize.CBox.Text = MiscGraphics.FONT_SIZE
            cboFontFamily.CBox.Text = MiscGraphics.FONT_NAME
            cboLineThickness.CBox.Text = MiscGraphics.m_CurrentLineWidth

            AutoScroll = False

            Dim fnt As Font = New Font("Comic Sans MS", 9)
            ' The style flags are added up by their FontStyle values: Bold = 1, Italic = 2,
            ' Underline = 4. Bold and underline give 5, which is Bold Or Underline.
            Dim fs As FontStyle
            If MiscGraphics.FONT_BOLD Then
                fs += 1
            End If

            If MiscGraphics.FONT_ITALIC Then
                fs += 2
            End If

            If MiscGraphics.FONT_UNDERLINE Then
                fs += 4
            End If

            ' This replaces the Comic Sans font created above, so only the MiscGraphics font
            ' settings take effect.
            fnt = New Font(MiscGraphics.FONT_NAME, CInt(MiscGraphics.FONT_SIZE), fs)
            ' The hidden single-line AutoSize box is never added to the form. It exists only so
            ' textheight gets the height of one line in the current font.
            Dim txt As New TextBox
            txt.Multiline = False
            txt.ForeColor = Me.ForeColor
            txt.Font = fnt
            txt.Text = "text"
            txt.AutoSize = True
            txt.Visible = False

            textheight = txt.Height

            ' Rectangle is the default tool. A label whose Tag is "S" is the selected one.
            m_SelectedToolButton = "Rectangle"
            Selectedlabel = lblRectangle
            Selectedlabel.Tag = "S"
            Cursor.Current = Cursors.Cross
            lblMin.Tag = "Cross"
            lblRectangle.Refresh()

            Me.StartPosition = FormStartPosition.CenterScreen

            PicImage.Cursor = Cursors.Cross
            Cursor = Cursors.Cross

            PnlPic.AutoScroll = True
            PicImage.SizeMode = PictureBoxSizeMode.AutoSize

            ' Looks for the left-panel label named in MiscGraphics.SELECTED_LABEL and takes the
            ' tool name from it by dropping "lbl", so "lblEllipse" becomes "Ellipse". The default
            ' label's "S" tag is cleared so only one label stays marked. Eraser and Pointer also
            ' need Delete or PointerSelect. The loop stops at the first match.
            For Each c As Control In PnlLeftTools.Controls
                If c.Name.Equals(MiscGraphics.SELECTED_LABEL) Then
                    m_SelectedToolButton = MiscGraphics.SELECTED_LABEL.Replace("lbl", "")
                    Selectedlabel.Tag = Nothing
                    Selectedlabel = DirectCast(c, Label)
                    Selectedlabel.Tag = "S"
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

#End Region

#Region "Functions"

    ''' <summary>
    ''' Chooses each button's image from whether undoredo still has a step in that direction.
    ''' </summary>
    Private Sub ChangeUndoRedoIcon()
        Try
            If (undoredo.CanRedo()) Then
                lblRedo.Image = My.Resources.redob1
            Else
                lblRedo.Image = My.Resources.redo_sel1
            End If

            If (undoredo.CanUndo()) Then
                lblUndo.Image = My.Resources.undob1
            Else
                lblUndo.Image = My.Resources.undo_sel1
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pushes the result of GetBitmap as one undo step. AddUndoRedoStack below does the same with
    ''' GetTempImage, and both refresh the button icons.
    ''' </summary>
    Public Sub AddUndoStack()
        Try
            undoredo.AddItem(GetBitmap())
            Call ChangeUndoRedoIcon()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub AddUndoRedoStack()
        Try
            undoredo.AddItem(GetTempImage())
            Call ChangeUndoRedoIcon()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A RestoreItem without a bitmap stands for one drawable. Undo removes it (puts an erased one back). An item with a
    ''' bitmap replaces the whole picture and drops every drawable.
    ''' </summary>
    Private Sub undohappened()
        Try
            Dim r As RestoreItem = undoredo.CurrentItem
            If (r.BitmapImage Is Nothing) Then
                ' An erased item is put back on undo. Any other item is removed.
                If r.IsErased Then m_Picture.Add(r.NewDrawable) Else m_Picture.Remove(r.NewDrawable)
            Else
                ' Every drawable is dropped before the bitmap swap, so the restored picture shows
                ' no drawables.
                m_Picture.ClearDrawables(m_Picture)
                ' The step keeps the picture it replaces, so a redo brings it back.
                Dim shown As Bitmap = CType(PicImage.Image, Bitmap)
                PicImage.Image = Nothing
                PicImage.Image = r.BitmapImage
                r.BitmapImage = shown
            End If

            ' Invalidate queues a repaint, and PicImage_Paint then draws the changed drawables.
            PicImage.Invalidate()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors undohappened: an erased item is removed again and any other item is added back. A
    ''' bitmap item swaps the same way, so after an undo the item holds the newer picture, a redo
    ''' shows it again and the item goes back to holding the older one.
    ''' </summary>
    Private Sub redohappened()
        Try
            Dim r As RestoreItem = undoredo.CurrentItem

            If (r.BitmapImage Is Nothing) Then
                If r.IsErased Then m_Picture.Remove(r.NewDrawable) Else m_Picture.Add(r.NewDrawable)
            Else
                m_Picture.ClearDrawables(m_Picture)
                Dim shown As Bitmap = CType(PicImage.Image, Bitmap)
                PicImage.Image = Nothing
                PicImage.Image = r.BitmapImage
                r.BitmapImage = shown
            End If

            PicImage.Invalidate()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A selected drawable's textbox comes before the one being created. The result is Nothing when
    ''' there is neither, and the font handlers then fail on it after they have already stored the
    ''' new MiscGraphics value, so the choice still applies to later text.
    ''' </summary>
    Private Function GetTextbox() As System.Windows.Forms.TextBox
        Try
            If (Not m_Picture.SelectedDrawable Is Nothing) Then
                Return m_Picture.SelectedDrawable._textbox
            ElseIf (Not m_NewDrawable Is Nothing) Then
                Return m_NewDrawable._textbox
            Else
                Return Nothing
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return Nothing
    End Function

    Private Sub cboFontFamily_SelectionChangeCommitted(sender As Object, e As System.EventArgs)
        Try
            MiscGraphics.FONT_NAME = cboFontFamily.CBox.Text
            ' The chosen family is combined with the stored size and the style from
            ' MiscGraphics.GetFontStyle.
            GetTextbox().Font = New System.Drawing.Font(cboFontFamily.CBox.Text, CSng(MiscGraphics.FONT_SIZE), MiscGraphics.GetFontStyle())
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub cboFontSize_SelectionChangeCommitted(sender As Object, e As System.EventArgs)
        Try
            MiscGraphics.FONT_SIZE = cboFontSize.CBox.Text
            GetTextbox().Font = New System.Drawing.Font(MiscGraphics.FONT_NAME, CSng(cboFontSize.CBox.Text), MiscGraphics.GetFontStyle())
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The width is kept in MiscGraphics for new drawables and also applied to the selected
    ''' drawable, if there is one, before the repaint.
    ''' </summary>
    Private Sub cboLineThickness_SelectionChangeCommitted(sender As Object, e As System.EventArgs)
        Try
            MiscGraphics.m_CurrentLineWidth = CInt(cboLineThickness.CBox.Text)

            If (Not m_Picture.SelectedDrawable Is Nothing) Then
                m_Picture.SelectedDrawable.LineWidth = MiscGraphics.m_CurrentLineWidth
            End If

            PicImage.Invalidate()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Zeroes the drag counters and sets all four corner handle rectangles to nSize squares at the
    ''' origin. rcOriginal becomes an empty rectangle, which mouse-up later uses as the fallback
    ''' crop.
    ''' </summary>
    Private Sub InitializeCropRectangle()
        Try
            nThatsIt = 0
            nResizeRT = 0
            nResizeBL = 0
            nResizeLT = 0
            nResizeRB = 0
            ptOld = New Point(0, 0)
            rcBegin = New Rectangle()

            rcOriginal = New Rectangle(0, 0, 0, 0)

            rcLT = New Rectangle(0, 0, nSize, nSize)
            rcRT = New Rectangle(0, 0, nSize, nSize)
            rcLB = New Rectangle(0, 0, nSize, nSize)
            rcRB = New Rectangle(0, 0, nSize, nSize)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' TypeOf on Nothing is False, so a double-click with no selection, or on any other kind of
    ''' drawable, does nothing.
    ''' </summary>
    Private Sub PicImage_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles PicImage.MouseDoubleClick
        Try
            If (TypeOf (m_Picture.SelectedDrawable) Is DrawableTextBox) OrElse (TypeOf (m_Picture.SelectedDrawable) Is DrawableBubble) Then
                Call ShowTextBox()
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

#Region "Events_Enclosed"

    ''' <summary>
    ''' Holds the cropped bitmap that mouse-up builds while crop confirm mode is waiting.
    ''' </summary>
    Public Property Image() As Image
        Get
            Return m_Image
        End Get
        Set(ByVal value As Image)
            m_Image = value
        End Set
    End Property

    ''' <summary>
    ''' Runs in this order: the changed flag, the crop copy, resetting and clamping croprect,
    ''' repositioning the handles, and last the queued undo snapshot.
    ''' </summary>
    Private Sub PicImage_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles PicImage.MouseUp
        Try
            MiscGraphics.Hmousedown = False
            ' The changed flag is set whenever any drawable exists, even if this mouse-up changed
            ' nothing.
            If (Not m_Picture Is Nothing AndAlso Not m_Picture.Drawables Is Nothing AndAlso
                m_Picture.Drawables.Count > 0) Then
                _hasUnsavedChanges = True
            End If


            If m_SelectedToolButton = "Crop" Then
                MiscGraphics.Hmousedown = False
                ' A crop of zero width or height leaves at once, so the counter reset, clamping
                ' and undo snapshot below are all skipped.
                If croprect.Width <= 0 OrElse croprect.Height <= 0 Then
                    Exit Sub
                End If
                MiscGraphics.newcrop = False
                SetCropConfirmMode(True)
                ' Copies the croprect area of the picture 1:1 into a new bitmap, once croprect is
                ' cut to the picture. Me.Image holds this result while confirm mode waits for the user.
                croprect.Intersect(New Rectangle(0, 0, PicImage.Image.Width, PicImage.Image.Height))
                Me.Image = New Bitmap(croprect.Width, croprect.Height)
                Using g As Graphics = Graphics.FromImage(Me.Image)
                    g.DrawImage(PicImage.Image, New Rectangle(0, 0, Me.Image.Width, Me.Image.Height),
                                croprect, GraphicsUnit.Pixel)
                End Using
            End If
            ' Zeroes the crop and four corner counters so the next drag starts fresh.
            nCropRect = 0
            nResizeRB = 0
            nResizeBL = 0
            nResizeRT = 0
            nResizeLT = 0

            ' An empty rectangle falls back to rcOriginal, which InitializeCropRectangle set to
            ' 0,0,0,0.
            If croprect.Width <= 0 OrElse croprect.Height <= 0 Then
                croprect = rcOriginal
            End If

            ' Trims the right and bottom edges to the picture. With X = 50, Width = 600 and a
            ' picture 500 wide, Width becomes 450 and Right becomes 500.
            If croprect.Right > PicImage.Image.Width Then
                croprect.Width = PicImage.Image.Width - croprect.X
            End If
            If croprect.Bottom > PicImage.Image.Height Then
                croprect.Height = PicImage.Image.Height - croprect.Y
            End If

            ' X and Y are clamped after the width and height are trimmed. A rectangle at X = -20
            ' with width 100 loses those 20 pixels of width and becomes 0..80.
            If croprect.X < 0 Then
                croprect.Width += croprect.X
                croprect.X = 0
            End If
            If croprect.Y < 0 Then
                croprect.Height += croprect.Y
                croprect.Y = 0
            End If

            ' The handle rectangles are moved to the clamped croprect first, then Refresh repaints
            ' at once instead of waiting for the queue.
            AdjustResizeRects()
            PicImage.Refresh()
            ' The resize size comes from MiscGraphics.rectn, not from croprect.
            ResizeWidth = MiscGraphics.rectn.Width
            ResizeHeight = MiscGraphics.rectn.Height

            rcBegin = rcNew
            ' The resize flag is cleared only while a drawable is selected.
            If (Not m_Picture.SelectedDrawable Is Nothing) AndAlso MiscGraphics.resizee = True Then
                MiscGraphics.resizee = False
            End If

            ' Only drawing tools push a snapshot here. Text, Image, Pointer and Eraser are
            ' excluded (the eraser pushes its step in DeleteDrawing).
            If (Not m_SelectedToolButton.Equals("Text")) AndAlso (Not m_SelectedToolButton.Equals("Image")) AndAlso (
                Not m_SelectedToolButton.Equals("Pointer")) AndAlso (Not m_SelectedToolButton.Equals("Eraser")) Then
                ' BeginInvoke runs the snapshot after this handler and the base OnMouseUp have
                ' returned, so the bitmap is taken after the drawing work of this mouse-up. Crop
                ' also pushes a snapshot here.
                Me.BeginInvoke(New MethodInvoker(Sub()
                                                     AddUndoStack()
                                                 End Sub))
            End If
            ' Raises the form's own MouseUp with the same arguments, whose coordinates are
            ' relative to PicImage.
            MyBase.OnMouseUp(e)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Drawables are painted first, so the crop outline and handles always lie on top of them.
    ''' </summary>
    Private Sub PicImage_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PicImage.Paint
        Try
            m_Picture.Draw(e.Graphics)

            If m_SelectedToolButton.Equals("Crop") Then
                Using p As New Pen(Color.Black, 2)
                    p.DashStyle = Drawing2D.DashStyle.Dot
                    e.Graphics.DrawRectangle(p, croprect)
                End Using
                ' Handles are hidden only while the mouse is down on a brand-new crop. At every
                ' other time they show whenever the crop has width.
                If MiscGraphics.Hmousedown = False OrElse MiscGraphics.newcrop = False Then
                    If croprect.Width > 0 Then
                        MiscGraphics.DrawGrabHandle(e.Graphics, rcLT.X, rcLT.Y)
                        MiscGraphics.DrawGrabHandle(e.Graphics, rcRT.X, rcRT.Y)
                        MiscGraphics.DrawGrabHandle(e.Graphics, rcLB.X, rcLB.Y)
                        MiscGraphics.DrawGrabHandle(e.Graphics, rcRB.X, rcRB.Y)

                        ' The handle positions are recomputed after they are drawn, so any change
                        ' shows on the next paint.
                        AdjustResizeRects()
                    End If
                End If
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

End Class
