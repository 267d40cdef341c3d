Partial Class ImageEditor
    Inherits frmBorder

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.PnlCenter = New System.Windows.Forms.Panel()
        Me.PnlScroll = New System.Windows.Forms.Panel()
        Me.PnlPic = New System.Windows.Forms.Panel()
        Me.PicImage = New System.Windows.Forms.PictureBox()
        Me.PicTemp = New System.Windows.Forms.PictureBox()
        Me.PnlLeftTools = New System.Windows.Forms.Panel()
        Me.lblInsertPicture = New System.Windows.Forms.Label()
        Me.lblSendToBack = New System.Windows.Forms.Label()
        Me.lblBringToFront = New System.Windows.Forms.Label()
        Me.lblResize = New System.Windows.Forms.Label()
        Me.lblCounterclockwise = New System.Windows.Forms.Label()
        Me.lblRotateClockwise = New System.Windows.Forms.Label()
        Me.lblEraser = New System.Windows.Forms.Label()
        Me.lblCrop = New System.Windows.Forms.Label()
        Me.lblGrayScale = New System.Windows.Forms.Label()
        Me.lblHighlighter = New System.Windows.Forms.Label()
        Me.lblCounter = New System.Windows.Forms.Label()
        Me.lblBubble = New System.Windows.Forms.Label()
        Me.lblText = New System.Windows.Forms.Label()
        Me.lblFreeHand = New System.Windows.Forms.Label()
        Me.lblArrow = New System.Windows.Forms.Label()
        Me.lblLine = New System.Windows.Forms.Label()
        Me.lblStar = New System.Windows.Forms.Label()
        Me.lblEllipse = New System.Windows.Forms.Label()
        Me.lblRectangle = New System.Windows.Forms.Label()
        Me.lblPointer = New System.Windows.Forms.Label()
        Me.PnlTools = New System.Windows.Forms.Panel()
        Me.TailRotationTracker = New System.Windows.Forms.TrackBar()
        Me.lblTailRotate = New System.Windows.Forms.Label()
        Me.PnlFont = New System.Windows.Forms.Panel()
        Me.lblFontUnderline = New System.Windows.Forms.Label()
        Me.lblFontItalic = New System.Windows.Forms.Label()
        Me.lblFontBold = New System.Windows.Forms.Label()
        Me.lblFontColor = New System.Windows.Forms.Label()
        Me.cboFontSize = New BELREDOR.Common.Roundedcombobox()
        Me.cboFontFamily = New BELREDOR.Common.Roundedcombobox()
        Me.PnlColor = New System.Windows.Forms.Panel()
        Me.lblDropShadow = New System.Windows.Forms.Label()
        Me.cboLineThickness = New BELREDOR.Common.Roundedcombobox()
        Me.lblLineThickness = New System.Windows.Forms.Label()
        Me.lblLineColor = New System.Windows.Forms.Label()
        Me.lblFill = New System.Windows.Forms.Label()
        Me.lblPaint = New System.Windows.Forms.Label()
        Me.lblOk = New System.Windows.Forms.Label()
        Me.lblCancel = New System.Windows.Forms.Label()
        Me.lblRedo = New System.Windows.Forms.Label()
        Me.lblUndo = New System.Windows.Forms.Label()
        Me.lblSaveArrow = New System.Windows.Forms.Label()
        Me.lblSave = New System.Windows.Forms.Label()
        Me.lblNewSnip = New System.Windows.Forms.Label()
        Me.lblPrint = New System.Windows.Forms.Label()
        Me.lblSendWithCaption = New BELREDOR.Common.RoundedLabel()
        Me.lblSendArrow = New System.Windows.Forms.Label()
        Me.lblSend = New BELREDOR.Common.RoundedLabel()
        Me.pnlSendBtns = New System.Windows.Forms.Panel()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ofdImage = New System.Windows.Forms.OpenFileDialog()
        Me.ToolTip2 = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuCrop = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOkCrop = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCancelCrop = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnusend = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuSendd = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSendWithCaption = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnusave = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnusaveasfile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnusaveasclipboard = New System.Windows.Forms.ToolStripMenuItem()
        Me.PnlCenter.SuspendLayout()
        Me.PnlScroll.SuspendLayout()
        Me.PnlPic.SuspendLayout()
        CType(Me.PicImage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PicTemp, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PnlLeftTools.SuspendLayout()
        Me.PnlTools.SuspendLayout()
        CType(Me.TailRotationTracker, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PnlFont.SuspendLayout()
        Me.PnlColor.SuspendLayout()
        Me.mnuCrop.SuspendLayout()
        Me.mnusend.SuspendLayout()
        Me.mnusave.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblTitle.Size = New System.Drawing.Size(1258, 38)
        Me.lblTitle.Text = "Screen Clipper - Output Messenger"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(-1, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.OM_icon
        '
        'PnlCenter
        '
        Me.PnlCenter.BackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(249, Byte), Integer))
        Me.PnlCenter.Controls.Add(Me.PnlScroll)
        Me.PnlCenter.Controls.Add(Me.PnlLeftTools)
        Me.PnlCenter.Controls.Add(Me.PnlTools)
        Me.PnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlCenter.Location = New System.Drawing.Point(8, 38)
        Me.PnlCenter.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlCenter.Name = "PnlCenter"
        Me.PnlCenter.Size = New System.Drawing.Size(1468, 976)
        Me.PnlCenter.TabIndex = 2
        '
        'PnlScroll
        '
        Me.PnlScroll.BackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(249, Byte), Integer))
        Me.PnlScroll.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PnlScroll.Controls.Add(Me.PnlPic)
        Me.PnlScroll.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.PnlScroll.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlScroll.Location = New System.Drawing.Point(39, 44)
        Me.PnlScroll.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlScroll.Name = "PnlScroll"
        Me.PnlScroll.Size = New System.Drawing.Size(1429, 932)
        Me.PnlScroll.TabIndex = 2
        '
        'PnlPic
        '
        Me.PnlPic.BackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(249, Byte), Integer))
        Me.PnlPic.Controls.Add(Me.PicImage)
        Me.PnlPic.Controls.Add(Me.PicTemp)
        Me.PnlPic.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlPic.Location = New System.Drawing.Point(0, 0)
        Me.PnlPic.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlPic.Name = "PnlPic"
        Me.PnlPic.Padding = New System.Windows.Forms.Padding(8, 0, 8, 0)
        Me.PnlPic.Size = New System.Drawing.Size(1425, 928)
        Me.PnlPic.TabIndex = 2
        '
        'PicImage
        '
        Me.PicImage.BackColor = System.Drawing.Color.White
        Me.PicImage.Cursor = System.Windows.Forms.Cursors.Default
        Me.PicImage.Location = New System.Drawing.Point(0, 0)
        Me.PicImage.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PicImage.Name = "PicImage"
        Me.PicImage.Size = New System.Drawing.Size(200, 200)
        Me.PicImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PicImage.TabIndex = 0
        Me.PicImage.TabStop = False
        '
        'PicTemp
        '
        Me.PicTemp.BackColor = System.Drawing.Color.White
        Me.PicTemp.Location = New System.Drawing.Point(429, 54)
        Me.PicTemp.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PicTemp.MinimumSize = New System.Drawing.Size(600, 634)
        Me.PicTemp.Name = "PicTemp"
        Me.PicTemp.Size = New System.Drawing.Size(600, 634)
        Me.PicTemp.TabIndex = 3
        Me.PicTemp.TabStop = False
        Me.PicTemp.Visible = False
        '
        'PnlLeftTools
        '
        Me.PnlLeftTools.BackColor = System.Drawing.Color.White
        Me.PnlLeftTools.Controls.Add(Me.lblInsertPicture)
        Me.PnlLeftTools.Controls.Add(Me.lblSendToBack)
        Me.PnlLeftTools.Controls.Add(Me.lblBringToFront)
        Me.PnlLeftTools.Controls.Add(Me.lblResize)
        Me.PnlLeftTools.Controls.Add(Me.lblCounterclockwise)
        Me.PnlLeftTools.Controls.Add(Me.lblRotateClockwise)
        Me.PnlLeftTools.Controls.Add(Me.lblEraser)
        Me.PnlLeftTools.Controls.Add(Me.lblCrop)
        Me.PnlLeftTools.Controls.Add(Me.lblGrayScale)
        Me.PnlLeftTools.Controls.Add(Me.lblHighlighter)
        Me.PnlLeftTools.Controls.Add(Me.lblCounter)
        Me.PnlLeftTools.Controls.Add(Me.lblBubble)
        Me.PnlLeftTools.Controls.Add(Me.lblText)
        Me.PnlLeftTools.Controls.Add(Me.lblFreeHand)
        Me.PnlLeftTools.Controls.Add(Me.lblArrow)
        Me.PnlLeftTools.Controls.Add(Me.lblLine)
        Me.PnlLeftTools.Controls.Add(Me.lblStar)
        Me.PnlLeftTools.Controls.Add(Me.lblEllipse)
        Me.PnlLeftTools.Controls.Add(Me.lblRectangle)
        Me.PnlLeftTools.Controls.Add(Me.lblPointer)
        Me.PnlLeftTools.Dock = System.Windows.Forms.DockStyle.Left
        Me.PnlLeftTools.Location = New System.Drawing.Point(0, 44)
        Me.PnlLeftTools.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlLeftTools.Name = "PnlLeftTools"
        Me.PnlLeftTools.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.PnlLeftTools.Size = New System.Drawing.Size(39, 932)
        Me.PnlLeftTools.TabIndex = 2
        '
        'lblInsertPicture
        '
        Me.lblInsertPicture.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblInsertPicture.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblInsertPicture.Image = My.Resources.Resources.image_sel
        Me.lblInsertPicture.Location = New System.Drawing.Point(0, 877)
        Me.lblInsertPicture.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblInsertPicture.Name = "lblInsertPicture"
        Me.lblInsertPicture.Size = New System.Drawing.Size(39, 46)
        Me.lblInsertPicture.TabIndex = 13
        Me.lblInsertPicture.Visible = False
        '
        'lblSendToBack
        '
        Me.lblSendToBack.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSendToBack.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblSendToBack.Image = My.Resources.Resources.bring_to_back_sel
        Me.lblSendToBack.Location = New System.Drawing.Point(0, 831)
        Me.lblSendToBack.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSendToBack.Name = "lblSendToBack"
        Me.lblSendToBack.Size = New System.Drawing.Size(39, 46)
        Me.lblSendToBack.TabIndex = 12
        Me.lblSendToBack.Visible = False
        '
        'lblBringToFront
        '
        Me.lblBringToFront.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblBringToFront.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblBringToFront.Image = My.Resources.Resources.bring_to_front_sel
        Me.lblBringToFront.Location = New System.Drawing.Point(0, 785)
        Me.lblBringToFront.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblBringToFront.Name = "lblBringToFront"
        Me.lblBringToFront.Size = New System.Drawing.Size(39, 46)
        Me.lblBringToFront.TabIndex = 11
        Me.lblBringToFront.Visible = False
        '
        'lblResize
        '
        Me.lblResize.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblResize.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblResize.Image = My.Resources.Resources.resize_sel
        Me.lblResize.Location = New System.Drawing.Point(0, 739)
        Me.lblResize.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblResize.Name = "lblResize"
        Me.lblResize.Size = New System.Drawing.Size(39, 46)
        Me.lblResize.TabIndex = 5
        Me.lblResize.Visible = False
        '
        'lblCounterclockwise
        '
        Me.lblCounterclockwise.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCounterclockwise.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblCounterclockwise.Image = My.Resources.Resources.clock1_sel
        Me.lblCounterclockwise.Location = New System.Drawing.Point(0, 693)
        Me.lblCounterclockwise.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCounterclockwise.Name = "lblCounterclockwise"
        Me.lblCounterclockwise.Size = New System.Drawing.Size(39, 46)
        Me.lblCounterclockwise.TabIndex = 18
        Me.lblCounterclockwise.Visible = False
        '
        'lblRotateClockwise
        '
        Me.lblRotateClockwise.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRotateClockwise.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblRotateClockwise.Image = My.Resources.Resources.clock2_sel
        Me.lblRotateClockwise.Location = New System.Drawing.Point(0, 647)
        Me.lblRotateClockwise.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRotateClockwise.Name = "lblRotateClockwise"
        Me.lblRotateClockwise.Size = New System.Drawing.Size(39, 46)
        Me.lblRotateClockwise.TabIndex = 8
        Me.lblRotateClockwise.Visible = False
        '
        'lblEraser
        '
        Me.lblEraser.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblEraser.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblEraser.Image = My.Resources.Resources.eraser_sel
        Me.lblEraser.Location = New System.Drawing.Point(0, 601)
        Me.lblEraser.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblEraser.Name = "lblEraser"
        Me.lblEraser.Size = New System.Drawing.Size(39, 46)
        Me.lblEraser.TabIndex = 10
        '
        'lblCrop
        '
        Me.lblCrop.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCrop.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblCrop.Image = My.Resources.Resources.crop_sel
        Me.lblCrop.Location = New System.Drawing.Point(0, 555)
        Me.lblCrop.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCrop.Name = "lblCrop"
        Me.lblCrop.Size = New System.Drawing.Size(39, 46)
        Me.lblCrop.TabIndex = 6
        '
        'lblGrayScale
        '
        Me.lblGrayScale.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblGrayScale.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblGrayScale.Image = My.Resources.Resources.grayscale_sel
        Me.lblGrayScale.Location = New System.Drawing.Point(0, 509)
        Me.lblGrayScale.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblGrayScale.Name = "lblGrayScale"
        Me.lblGrayScale.Size = New System.Drawing.Size(39, 46)
        Me.lblGrayScale.TabIndex = 9
        Me.lblGrayScale.Visible = False
        '
        'lblHighlighter
        '
        Me.lblHighlighter.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblHighlighter.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblHighlighter.Image = My.Resources.Resources.highlight_sel
        Me.lblHighlighter.Location = New System.Drawing.Point(0, 463)
        Me.lblHighlighter.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblHighlighter.Name = "lblHighlighter"
        Me.lblHighlighter.Size = New System.Drawing.Size(39, 46)
        Me.lblHighlighter.TabIndex = 16
        '
        'lblCounter
        '
        Me.lblCounter.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCounter.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblCounter.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCounter.ForeColor = System.Drawing.Color.White
        Me.lblCounter.Location = New System.Drawing.Point(0, 417)
        Me.lblCounter.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCounter.Name = "lblCounter"
        Me.lblCounter.Size = New System.Drawing.Size(39, 46)
        Me.lblCounter.TabIndex = 19
        '
        'lblBubble
        '
        Me.lblBubble.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblBubble.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblBubble.Image = My.Resources.Resources.speech_bubble_sel
        Me.lblBubble.Location = New System.Drawing.Point(0, 371)
        Me.lblBubble.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblBubble.Name = "lblBubble"
        Me.lblBubble.Size = New System.Drawing.Size(39, 46)
        Me.lblBubble.TabIndex = 17
        '
        'lblText
        '
        Me.lblText.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblText.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblText.Image = My.Resources.Resources.add_textbox_sel
        Me.lblText.Location = New System.Drawing.Point(0, 325)
        Me.lblText.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblText.Name = "lblText"
        Me.lblText.Size = New System.Drawing.Size(39, 46)
        Me.lblText.TabIndex = 7
        '
        'lblFreeHand
        '
        Me.lblFreeHand.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFreeHand.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblFreeHand.Image = My.Resources.Resources.FreeHand2
        Me.lblFreeHand.Location = New System.Drawing.Point(0, 279)
        Me.lblFreeHand.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFreeHand.Name = "lblFreeHand"
        Me.lblFreeHand.Size = New System.Drawing.Size(39, 46)
        Me.lblFreeHand.TabIndex = 14
        '
        'lblArrow
        '
        Me.lblArrow.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblArrow.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblArrow.Image = My.Resources.Resources.arrow_sel
        Me.lblArrow.Location = New System.Drawing.Point(0, 233)
        Me.lblArrow.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblArrow.Name = "lblArrow"
        Me.lblArrow.Size = New System.Drawing.Size(39, 46)
        Me.lblArrow.TabIndex = 15
        '
        'lblLine
        '
        Me.lblLine.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblLine.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblLine.Image = My.Resources.Resources.line_sel_1
        Me.lblLine.Location = New System.Drawing.Point(0, 187)
        Me.lblLine.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLine.Name = "lblLine"
        Me.lblLine.Size = New System.Drawing.Size(39, 46)
        Me.lblLine.TabIndex = 3
        '
        'lblStar
        '
        Me.lblStar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblStar.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblStar.Image = My.Resources.Resources.star_sel
        Me.lblStar.Location = New System.Drawing.Point(0, 141)
        Me.lblStar.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStar.Name = "lblStar"
        Me.lblStar.Size = New System.Drawing.Size(39, 46)
        Me.lblStar.TabIndex = 1
        Me.lblStar.Visible = False
        '
        'lblEllipse
        '
        Me.lblEllipse.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblEllipse.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblEllipse.Image = My.Resources.Resources.draw_circle_sel
        Me.lblEllipse.Location = New System.Drawing.Point(0, 95)
        Me.lblEllipse.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblEllipse.Name = "lblEllipse"
        Me.lblEllipse.Size = New System.Drawing.Size(39, 46)
        Me.lblEllipse.TabIndex = 2
        '
        'lblRectangle
        '
        Me.lblRectangle.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRectangle.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblRectangle.Image = My.Resources.Resources.draw_rectangle_sel
        Me.lblRectangle.Location = New System.Drawing.Point(0, 49)
        Me.lblRectangle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRectangle.Name = "lblRectangle"
        Me.lblRectangle.Size = New System.Drawing.Size(39, 46)
        Me.lblRectangle.TabIndex = 4
        '
        'lblPointer
        '
        Me.lblPointer.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblPointer.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblPointer.Image = My.Resources.Resources.selection_tool_sel
        Me.lblPointer.Location = New System.Drawing.Point(0, 3)
        Me.lblPointer.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPointer.Name = "lblPointer"
        Me.lblPointer.Size = New System.Drawing.Size(39, 46)
        Me.lblPointer.TabIndex = 0
        '
        'PnlTools
        '
        Me.PnlTools.BackColor = System.Drawing.Color.White
        Me.PnlTools.Controls.Add(Me.TailRotationTracker)
        Me.PnlTools.Controls.Add(Me.lblTailRotate)
        Me.PnlTools.Controls.Add(Me.PnlFont)
        Me.PnlTools.Controls.Add(Me.PnlColor)
        Me.PnlTools.Controls.Add(Me.lblPaint)
        Me.PnlTools.Controls.Add(Me.lblOk)
        Me.PnlTools.Controls.Add(Me.lblCancel)
        Me.PnlTools.Controls.Add(Me.lblRedo)
        Me.PnlTools.Controls.Add(Me.lblUndo)
        Me.PnlTools.Controls.Add(Me.lblSaveArrow)
        Me.PnlTools.Controls.Add(Me.lblSave)
        Me.PnlTools.Controls.Add(Me.lblNewSnip)
        Me.PnlTools.Controls.Add(Me.lblPrint)
        Me.PnlTools.Controls.Add(Me.pnlSendBtns)
        '
        'pnlSendBtns
        '
        Me.pnlSendBtns.BackColor = System.Drawing.Color.White
        Me.pnlSendBtns.Controls.Add(Me.lblSendWithCaption)
        Me.pnlSendBtns.Controls.Add(Me.lblSendArrow)
        Me.pnlSendBtns.Controls.Add(Me.lblSend)
        Me.pnlSendBtns.Dock = DockStyle.Left
        Me.pnlSendBtns.Location = New System.Drawing.Point(0, 0)
        Me.pnlSendBtns.Name = "pnlSendBtns"
        Me.pnlSendBtns.Size = New System.Drawing.Size(290, 44)
        Me.pnlSendBtns.TabIndex = 100
        Me.PnlTools.Dock = System.Windows.Forms.DockStyle.Top
        Me.PnlTools.Location = New System.Drawing.Point(0, 0)
        Me.PnlTools.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlTools.MinimumSize = New System.Drawing.Size(1222, 44)
        Me.PnlTools.Name = "PnlTools"
        Me.PnlTools.Size = New System.Drawing.Size(1468, 44)
        Me.PnlTools.TabIndex = 1
        '
        'TailRotationTracker
        '
        Me.TailRotationTracker.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.TailRotationTracker.Dock = System.Windows.Forms.DockStyle.Left
        Me.TailRotationTracker.Location = New System.Drawing.Point(1041, 0)
        Me.TailRotationTracker.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.TailRotationTracker.Maximum = 360
        Me.TailRotationTracker.Minimum = -360
        Me.TailRotationTracker.Name = "TailRotationTracker"
        Me.TailRotationTracker.Size = New System.Drawing.Size(129, 44)
        Me.TailRotationTracker.TabIndex = 18
        Me.TailRotationTracker.TickStyle = System.Windows.Forms.TickStyle.None
        Me.TailRotationTracker.Visible = False
        '
        'lblTailRotate
        '
        Me.lblTailRotate.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTailRotate.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblTailRotate.Location = New System.Drawing.Point(930, 0)
        Me.lblTailRotate.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTailRotate.Name = "lblTailRotate"
        Me.lblTailRotate.Size = New System.Drawing.Size(111, 44)
        Me.lblTailRotate.TabIndex = 17
        Me.lblTailRotate.Text = "Tail Rotation:"
        Me.lblTailRotate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblTailRotate.Visible = False
        '
        'PnlFont
        '
        Me.PnlFont.Controls.Add(Me.lblFontUnderline)
        Me.PnlFont.Controls.Add(Me.lblFontItalic)
        Me.PnlFont.Controls.Add(Me.lblFontBold)
        Me.PnlFont.Controls.Add(Me.lblFontColor)
        Me.PnlFont.Controls.Add(Me.cboFontSize)
        Me.PnlFont.Controls.Add(Me.cboFontFamily)
        Me.PnlFont.Dock = System.Windows.Forms.DockStyle.Left
        Me.PnlFont.Location = New System.Drawing.Point(568, 0)
        Me.PnlFont.Margin = New System.Windows.Forms.Padding(0)
        Me.PnlFont.Name = "PnlFont"
        Me.PnlFont.Padding = New System.Windows.Forms.Padding(8, 3, 0, 3)
        Me.PnlFont.Size = New System.Drawing.Size(400, 44)
        Me.PnlFont.TabIndex = 14
        Me.PnlFont.Visible = False
        '
        'lblFontUnderline
        '
        Me.lblFontUnderline.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFontUnderline.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblFontUnderline.Image = My.Resources.Resources.underline2
        Me.lblFontUnderline.Location = New System.Drawing.Point(326, 3)
        Me.lblFontUnderline.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFontUnderline.Name = "lblFontUnderline"
        Me.lblFontUnderline.Size = New System.Drawing.Size(33, 38)
        Me.lblFontUnderline.TabIndex = 9
        '
        'lblFontItalic
        '
        Me.lblFontItalic.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFontItalic.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblFontItalic.Image = My.Resources.Resources.italic_sel2
        Me.lblFontItalic.Location = New System.Drawing.Point(293, 3)
        Me.lblFontItalic.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFontItalic.Name = "lblFontItalic"
        Me.lblFontItalic.Size = New System.Drawing.Size(33, 38)
        Me.lblFontItalic.TabIndex = 8
        '
        'lblFontBold
        '
        Me.lblFontBold.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFontBold.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblFontBold.Image = My.Resources.Resources.bold_sel2
        Me.lblFontBold.Location = New System.Drawing.Point(260, 3)
        Me.lblFontBold.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFontBold.Name = "lblFontBold"
        Me.lblFontBold.Size = New System.Drawing.Size(33, 38)
        Me.lblFontBold.TabIndex = 9
        '
        'lblFontColor
        '
        Me.lblFontColor.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFontColor.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblFontColor.Image = My.Resources.Resources.fontcolor_sela
        Me.lblFontColor.Location = New System.Drawing.Point(260, 3)
        Me.lblFontColor.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFontColor.Name = "lblFontColor"
        Me.lblFontColor.Size = New System.Drawing.Size(0, 38)
        Me.lblFontColor.TabIndex = 8
        Me.lblFontColor.Visible = False
        '
        'cboFontSize
        '
        Me.cboFontSize.BackColor = System.Drawing.Color.Transparent
        Me.cboFontSize.ComboBoxEnabled = True
        Me.cboFontSize.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.cboFontSize.Dock = System.Windows.Forms.DockStyle.Left
        Me.cboFontSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFontSize.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboFontSize.HideBottomBorder = False
        Me.cboFontSize.Location = New System.Drawing.Point(200, 3)
        Me.cboFontSize.Margin = New System.Windows.Forms.Padding(0)
        Me.cboFontSize.Name = "cboFontSize"
        Me.cboFontSize.Size = New System.Drawing.Size(80, 38)
        Me.cboFontSize.TabIndex = 2
        '
        'cboFontFamily
        '
        Me.cboFontFamily.BackColor = System.Drawing.Color.Transparent
        Me.cboFontFamily.ComboBoxEnabled = True
        Me.cboFontFamily.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.cboFontFamily.Dock = System.Windows.Forms.DockStyle.Left
        Me.cboFontFamily.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFontFamily.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboFontFamily.HideBottomBorder = False
        Me.cboFontFamily.Location = New System.Drawing.Point(8, 3)
        Me.cboFontFamily.Margin = New System.Windows.Forms.Padding(0)
        Me.cboFontFamily.Name = "cboFontFamily"
        Me.cboFontFamily.Padding = New System.Windows.Forms.Padding(0, 0, 14, 0)
        Me.cboFontFamily.Size = New System.Drawing.Size(206, 38)
        Me.cboFontFamily.TabIndex = 1
        '
        'PnlColor
        '
        Me.PnlColor.BackColor = System.Drawing.Color.White
        Me.PnlColor.Controls.Add(Me.lblDropShadow)
        Me.PnlColor.Controls.Add(Me.cboLineThickness)
        Me.PnlColor.Controls.Add(Me.lblLineThickness)
        Me.PnlColor.Controls.Add(Me.lblLineColor)
        Me.PnlColor.Controls.Add(Me.lblFill)
        Me.PnlColor.Dock = System.Windows.Forms.DockStyle.Left
        Me.PnlColor.Location = New System.Drawing.Point(271, 0)
        Me.PnlColor.Margin = New System.Windows.Forms.Padding(4, 7, 4, 6)
        Me.PnlColor.Name = "PnlColor"
        Me.PnlColor.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.PnlColor.Size = New System.Drawing.Size(297, 44)
        Me.PnlColor.TabIndex = 13
        '
        'lblDropShadow
        '
        Me.lblDropShadow.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblDropShadow.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblDropShadow.Image = My.Resources.Resources.fill_color_unsel
        Me.lblDropShadow.Location = New System.Drawing.Point(297, 3)
        Me.lblDropShadow.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblDropShadow.Name = "lblDropShadow"
        Me.lblDropShadow.Size = New System.Drawing.Size(45, 38)
        Me.lblDropShadow.TabIndex = 7
        Me.lblDropShadow.Text = "D"
        Me.lblDropShadow.Visible = False
        '
        'cboLineThickness
        '
        Me.cboLineThickness.BackColor = System.Drawing.Color.Transparent
        Me.cboLineThickness.ComboBoxEnabled = True
        Me.cboLineThickness.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.cboLineThickness.Dock = System.Windows.Forms.DockStyle.Left
        Me.cboLineThickness.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLineThickness.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboLineThickness.HideBottomBorder = False
        Me.cboLineThickness.Location = New System.Drawing.Point(225, 3)
        Me.cboLineThickness.Margin = New System.Windows.Forms.Padding(0)
        Me.cboLineThickness.Name = "cboLineThickness"
        Me.cboLineThickness.Size = New System.Drawing.Size(72, 38)
        Me.cboLineThickness.TabIndex = 12
        '
        'lblLineThickness
        '
        Me.lblLineThickness.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblLineThickness.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblLineThickness.Font = New System.Drawing.Font("Segoe UI", 7.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLineThickness.Location = New System.Drawing.Point(90, 3)
        Me.lblLineThickness.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLineThickness.Name = "lblLineThickness"
        Me.lblLineThickness.Size = New System.Drawing.Size(135, 38)
        Me.lblLineThickness.TabIndex = 11
        Me.lblLineThickness.Text = "Line Thickness"
        Me.lblLineThickness.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLineColor
        '
        Me.lblLineColor.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblLineColor.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblLineColor.Image = My.Resources.Resources.line_color_sels
        Me.lblLineColor.Location = New System.Drawing.Point(45, 3)
        Me.lblLineColor.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLineColor.Name = "lblLineColor"
        Me.lblLineColor.Size = New System.Drawing.Size(45, 38)
        Me.lblLineColor.TabIndex = 10
        '
        'lblFill
        '
        Me.lblFill.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFill.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblFill.Image = My.Resources.Resources.fill_color_sel
        Me.lblFill.Location = New System.Drawing.Point(0, 3)
        Me.lblFill.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFill.Name = "lblFill"
        Me.lblFill.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.lblFill.Size = New System.Drawing.Size(45, 38)
        Me.lblFill.TabIndex = 7
        '
        'lblPaint
        '
        Me.lblPaint.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblPaint.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblPaint.Image = My.Resources.Resources.paint_sel_1
        Me.lblPaint.Location = New System.Drawing.Point(226, 0)
        Me.lblPaint.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPaint.Name = "lblPaint"
        Me.lblPaint.Size = New System.Drawing.Size(45, 44)
        Me.lblPaint.TabIndex = 6
        Me.lblPaint.Visible = False
        '
        'lblOk
        '
        Me.lblOk.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblOk.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblOk.Image = My.Resources.Resources.ok_unsel
        Me.lblOk.Location = New System.Drawing.Point(1368, 0)
        Me.lblOk.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblOk.Name = "lblOk"
        Me.lblOk.Size = New System.Drawing.Size(60, 44)
        Me.lblOk.TabIndex = 5
        Me.lblOk.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblOk.Visible = False
        '
        'lblCancel
        '
        Me.lblCancel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCancel.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblCancel.Image = My.Resources.Resources.close_unsel
        Me.lblCancel.Location = New System.Drawing.Point(1428, 0)
        Me.lblCancel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCancel.Name = "lblCancel"
        Me.lblCancel.Size = New System.Drawing.Size(40, 44)
        Me.lblCancel.TabIndex = 4
        Me.lblCancel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCancel.Visible = False
        '
        'lblRedo
        '
        Me.lblRedo.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRedo.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblRedo.Image = My.Resources.Resources.redo_sel1
        Me.lblRedo.Location = New System.Drawing.Point(181, 0)
        Me.lblRedo.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRedo.Name = "lblRedo"
        Me.lblRedo.Size = New System.Drawing.Size(45, 44)
        Me.lblRedo.TabIndex = 16
        Me.ToolTip1.SetToolTip(Me.lblRedo, "Ctrl + Y")
        '
        'lblUndo
        '
        Me.lblUndo.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblUndo.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblUndo.Image = My.Resources.Resources.undo_sel1
        Me.lblUndo.Location = New System.Drawing.Point(136, 0)
        Me.lblUndo.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblUndo.Name = "lblUndo"
        Me.lblUndo.Size = New System.Drawing.Size(45, 44)
        Me.lblUndo.TabIndex = 15
        Me.ToolTip1.SetToolTip(Me.lblUndo, "Ctrl + Z")
        '
        'lblSaveArrow
        '
        Me.lblSaveArrow.BackColor = System.Drawing.Color.Transparent
        Me.lblSaveArrow.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSaveArrow.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSaveArrow.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblSaveArrow.Location = New System.Drawing.Point(116, 0)
        Me.lblSaveArrow.Margin = New System.Windows.Forms.Padding(0)
        Me.lblSaveArrow.Name = "lblSaveArrow"
        Me.lblSaveArrow.Size = New System.Drawing.Size(20, 44)
        Me.lblSaveArrow.TabIndex = 19
        '
        'lblSave
        '
        Me.lblSave.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSave.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSave.Image = My.Resources.Resources.save_sel
        Me.lblSave.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblSave.Location = New System.Drawing.Point(90, 0)
        Me.lblSave.Margin = New System.Windows.Forms.Padding(0)
        Me.lblSave.Name = "lblSave"
        Me.lblSave.Size = New System.Drawing.Size(26, 44)
        Me.lblSave.TabIndex = 3
        '
        'lblNewSnip
        '
        Me.lblNewSnip.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblNewSnip.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblNewSnip.Image = My.Resources.Resources.snip2
        Me.lblNewSnip.Location = New System.Drawing.Point(45, 0)
        Me.lblNewSnip.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblNewSnip.Name = "lblNewSnip"
        Me.lblNewSnip.Size = New System.Drawing.Size(45, 44)
        Me.lblNewSnip.TabIndex = 2
        '
        'lblPrint
        '
        Me.lblPrint.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblPrint.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblPrint.Image = My.Resources.Resources.print_sel1
        Me.lblPrint.Location = New System.Drawing.Point(0, 0)
        Me.lblPrint.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPrint.Name = "lblPrint"
        Me.lblPrint.Size = New System.Drawing.Size(45, 44)
        Me.lblPrint.TabIndex = 1
        Me.lblPrint.Visible = False
        '
        'lblSendWithCaption
        '
        Me.lblSendWithCaption.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblSendWithCaption.AutoSize = False
        Me.lblSendWithCaption.BackColor = System.Drawing.Color.Transparent
        Me.lblSendWithCaption.BorderColor = System.Drawing.Color.Transparent
        Me.lblSendWithCaption.BorderWidth = 0.0!
        Me.lblSendWithCaption.CornerRadius = 5
        Me.lblSendWithCaption.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSendWithCaption.FillColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblSendWithCaption.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(161, Byte))
        Me.lblSendWithCaption.ForeColor = System.Drawing.Color.White
        Me.lblSendWithCaption.Image = Nothing
        Me.lblSendWithCaption.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblSendWithCaption.Location = New System.Drawing.Point(96, 10)
        Me.lblSendWithCaption.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSendWithCaption.Name = "lblSendWithCaption"
        Me.lblSendWithCaption.Size = New System.Drawing.Size(180, 26)
        Me.lblSendWithCaption.TabIndex = 0
        Me.lblSendWithCaption.Text = "Send With Caption"
        Me.lblSendWithCaption.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblSendArrow
        '
        Me.lblSendArrow.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblSendArrow.BackColor = System.Drawing.Color.Transparent
        Me.lblSendArrow.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSendArrow.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblSendArrow.Location = New System.Drawing.Point(90, 10)
        Me.lblSendArrow.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSendArrow.Name = "lblSendArrow"
        Me.lblSendArrow.Size = New System.Drawing.Size(6, 26)
        Me.lblSendArrow.TabIndex = 19
        Me.lblSendArrow.Visible = False
        '
        'lblSend
        '
        Me.lblSend.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblSend.AutoSize = False
        Me.lblSend.BackColor = System.Drawing.Color.Transparent
        Me.lblSend.BorderColor = System.Drawing.Color.Transparent
        Me.lblSend.BorderWidth = 0.0!
        Me.lblSend.CornerRadius = 5
        Me.lblSend.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSend.FillColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblSend.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(161, Byte))
        Me.lblSend.ForeColor = System.Drawing.Color.White
        Me.lblSend.Image = Nothing
        Me.lblSend.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblSend.Location = New System.Drawing.Point(8, 10)
        Me.lblSend.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSend.Name = "lblSend"
        Me.lblSend.Size = New System.Drawing.Size(80, 26)
        Me.lblSend.TabIndex = 0
        Me.lblSend.Text = "Send"
        Me.lblSend.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ofdImage
        '
        Me.ofdImage.FileName = "OpenFileDialog1"
        Me.ofdImage.Filter = "Graphics Files|*.bmp;*.gif;*.jpg;*.jpeg;*.png;*.tif;*.tiff|All Files|*.*"
        '
        'mnuCrop
        '
        Me.mnuCrop.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuCrop.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOkCrop, Me.mnuCancelCrop})
        Me.mnuCrop.Name = "mnuStatus"
        Me.mnuCrop.Size = New System.Drawing.Size(136, 64)
        '
        'mnuOkCrop
        '
        Me.mnuOkCrop.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuOkCrop.Name = "mnuOkCrop"
        Me.mnuOkCrop.Size = New System.Drawing.Size(135, 30)
        Me.mnuOkCrop.Text = "Ok"
        '
        'mnuCancelCrop
        '
        Me.mnuCancelCrop.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCancelCrop.Name = "mnuCancelCrop"
        Me.mnuCancelCrop.Size = New System.Drawing.Size(135, 30)
        Me.mnuCancelCrop.Text = "Cancel"
        '
        'mnusend
        '
        Me.mnusend.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnusend.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSendd, Me.mnuSendWithCaption})
        Me.mnusend.Name = "mnuChatSend"
        Me.mnusend.ShowImageMargin = False
        Me.mnusend.Size = New System.Drawing.Size(209, 64)
        '
        'mnuSendd
        '
        Me.mnuSendd.Name = "mnuSendd"
        Me.mnuSendd.Size = New System.Drawing.Size(208, 30)
        Me.mnuSendd.Text = "Send"
        '
        'mnuSendWithCaption
        '
        Me.mnuSendWithCaption.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuSendWithCaption.Name = "mnuSendWithCaption"
        Me.mnuSendWithCaption.RightToLeftAutoMirrorImage = True
        Me.mnuSendWithCaption.Size = New System.Drawing.Size(208, 30)
        Me.mnuSendWithCaption.Text = "Send With Caption"
        '
        'mnusave
        '
        Me.mnusave.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnusave.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnusaveasfile, Me.mnusaveasclipboard})
        Me.mnusave.Name = "mnuChatSend"
        Me.mnusave.ShowImageMargin = False
        Me.mnusave.Size = New System.Drawing.Size(278, 64)
        '
        'mnusaveasfile
        '
        Me.mnusaveasfile.Name = "mnusaveasfile"
        Me.mnusaveasfile.Size = New System.Drawing.Size(277, 30)
        Me.mnusaveasfile.Text = "Save as File"
        '
        'mnusaveasclipboard
        '
        Me.mnusaveasclipboard.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnusaveasclipboard.Name = "mnusaveasclipboard"
        Me.mnusaveasclipboard.RightToLeftAutoMirrorImage = True
        Me.mnusaveasclipboard.ShortcutKeyDisplayString = "Ctrl + C"
        Me.mnusaveasclipboard.Size = New System.Drawing.Size(277, 30)
        Me.mnusaveasclipboard.Text = "Copy to ClipBoard"
        '
        'ImageEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1484, 1022)
        Me.Controls.Add(Me.PnlCenter)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(6)
        Me.MinimumSize = New System.Drawing.Size(1305, 785)
        Me.Name = "ImageEditor"
        Me.Padding = New System.Windows.Forms.Padding(8, 0, 8, 8)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Screen Clipper"
        Me.Controls.SetChildIndex(Me.PnlCenter, 0)
        Me.PnlCenter.ResumeLayout(False)
        Me.PnlScroll.ResumeLayout(False)
        Me.PnlPic.ResumeLayout(False)
        CType(Me.PicImage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PicTemp, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PnlLeftTools.ResumeLayout(False)
        Me.PnlTools.ResumeLayout(False)
        Me.PnlTools.PerformLayout()
        CType(Me.TailRotationTracker, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PnlFont.ResumeLayout(False)
        Me.PnlColor.ResumeLayout(False)
        Me.mnuCrop.ResumeLayout(False)
        Me.mnusend.ResumeLayout(False)
        Me.mnusave.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
