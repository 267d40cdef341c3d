Partial Class frmMailDisplay
    Inherits Plugin.Details

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.pnlDisplay = New System.Windows.Forms.Panel()
        Me.pnldisl = New System.Windows.Forms.Panel()
        Me.pnlDCenter = New System.Windows.Forms.Panel()
        Me.PnlToUsers = New System.Windows.Forms.Panel()
        Me.pnlrrUsers = New System.Windows.Forms.Panel()
        Me.pnllsvrusers = New System.Windows.Forms.Panel()
        Me.FLPanelUsers = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblSto = New System.Windows.Forms.Label()
        Me.pnlLine = New System.Windows.Forms.Panel()
        Me.pnlphotocenter = New System.Windows.Forms.Panel()
        Me.lblSubjd = New System.Windows.Forms.Label()
        Me.pnlDUsername = New System.Windows.Forms.Panel()
        Me.lblSender = New System.Windows.Forms.Label()
        Me.lblSenton1 = New System.Windows.Forms.Label()
        Me.lblReply = New System.Windows.Forms.Label()
        Me.lblDArrow = New System.Windows.Forms.Label()
        Me.lblPhoto = New System.Windows.Forms.Label()
        Me.pnlAnnline = New System.Windows.Forms.Panel()
        Me.PnlccToUsers = New System.Windows.Forms.Panel()
        Me.pnlccUsers = New System.Windows.Forms.Panel()
        Me.pnllsvccusers = New System.Windows.Forms.Panel()
        Me.FLPanelCCUsers = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblccSto = New System.Windows.Forms.Label()
        Me.pnlccLine = New System.Windows.Forms.Panel()
        Me.pnlHeaderTop = New System.Windows.Forms.Panel()
        Me.PnlTopArrow = New System.Windows.Forms.Panel()
        Me.pnlFileReceived = New System.Windows.Forms.Panel()
        Me.pnlSFiles = New System.Windows.Forms.Panel()
        Me.lsvFiles = New ListViewEx()
        Me.imlfiles = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlSaveAttachment = New System.Windows.Forms.Panel()
        Me.lnkSaveAttach = New System.Windows.Forms.LinkLabel()
        Me.pbarFileAttachment = New System.Windows.Forms.ProgressBar()
        Me.lblSAttach = New System.Windows.Forms.Label()
        Me.pnlPlayingRow = New System.Windows.Forms.Panel()
        Me.lblPlayingStatus = New System.Windows.Forms.Label()
        Me.btnPrevAudio = New System.Windows.Forms.Button()
        Me.btnStopAudio = New System.Windows.Forms.Button()
        Me.btnNextAudio = New System.Windows.Forms.Button()
        Me.btnPlayAudio = New System.Windows.Forms.Button()
        Me.pnlLineFiles = New System.Windows.Forms.Panel()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.tlpStatus = New System.Windows.Forms.TableLayoutPanel()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblHeaderTitle = New System.Windows.Forms.Label()
        Me.lblHeaderImage = New System.Windows.Forms.Label()
        Me.ctrlSvMoveTab = New BELREDOR.Common.SVMoveTab()
        Me.lblHeaderClose = New System.Windows.Forms.Label()
        Me.lblViewLog = New System.Windows.Forms.Label()
        Me.pnlcenter = New System.Windows.Forms.Panel()
        Me.PnlhtmMail = New System.Windows.Forms.Panel()
        Me.pnlhtml = New System.Windows.Forms.Panel()
        Me.lblnotifyRemind = New System.Windows.Forms.Label()
        Me.WebPrint = New System.Windows.Forms.WebBrowser()
        Me.webrMail = New System.Windows.Forms.WebBrowser()
        Me.pnlToolBar = New System.Windows.Forms.Panel()
        Me.pnlToolStripLine = New System.Windows.Forms.Panel()
        Me.tsMailDisplay = New System.Windows.Forms.ToolStrip()
        Me.tbrPause = New System.Windows.Forms.ToolStripButton()
        Me.tbrlbltmr = New System.Windows.Forms.ToolStripLabel()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.pnlccenter = New System.Windows.Forms.Panel()
        Me.sfdAttach = New System.Windows.Forms.SaveFileDialog()
        Me.sfdMailAttach = New System.Windows.Forms.SaveFileDialog()
        Me.tmrMailFile = New System.Windows.Forms.Timer(Me.components)
        Me.tmraClose = New System.Windows.Forms.Timer(Me.components)
        Me.sfdAnnounce = New System.Windows.Forms.SaveFileDialog()
        Me.mnuToolBar = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuPrint = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuReply = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuReplyAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuForward = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuclose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGroupAnnouncementsSep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuGroupAnnouncements = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAutoPlayAnnouncement = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuHistory = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuToday = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuYesterday = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLast3days = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLast7Days = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLast1Month = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLast3Months = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAllHistory = New System.Windows.Forms.ToolStripMenuItem()
        Me.PrintDocument1 = New System.Drawing.Printing.PrintDocument()
        Me.mnuReceive = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCopyReceive = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenfile = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlTitlebar.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.pnlDisplay.SuspendLayout()
        Me.pnldisl.SuspendLayout()
        Me.pnlDCenter.SuspendLayout()
        Me.PnlToUsers.SuspendLayout()
        Me.pnlrrUsers.SuspendLayout()
        Me.pnllsvrusers.SuspendLayout()
        Me.pnlphotocenter.SuspendLayout()
        Me.pnlDUsername.SuspendLayout()
        Me.PnlccToUsers.SuspendLayout()
        Me.pnlccUsers.SuspendLayout()
        Me.pnllsvccusers.SuspendLayout()
        Me.pnlFileReceived.SuspendLayout()
        Me.pnlSFiles.SuspendLayout()
        Me.pnlSaveAttachment.SuspendLayout()
        Me.pnlPlayingRow.SuspendLayout()
        Me.pnlHeader.SuspendLayout()
        Me.tlpStatus.SuspendLayout()
        Me.pnlcenter.SuspendLayout()
        Me.PnlhtmMail.SuspendLayout()
        Me.pnlhtml.SuspendLayout()
        Me.pnlToolBar.SuspendLayout()
        Me.tsMailDisplay.SuspendLayout()
        Me.pnlccenter.SuspendLayout()
        Me.mnuToolBar.SuspendLayout()
        Me.mnuHistory.SuspendLayout()
        Me.mnuReceive.SuspendLayout()
        Me.mnuOpenfile.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.lblTitle.Size = New System.Drawing.Size(418, 25)
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(478, 0)
        Me.lblMin.Size = New System.Drawing.Size(38, 25)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(516, 0)
        Me.lblMax.Size = New System.Drawing.Size(38, 25)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.mail_unsel3
        Me.lblOMicon.Size = New System.Drawing.Size(60, 25)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(554, 0)
        Me.lblClose.Size = New System.Drawing.Size(75, 25)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(5, 0)
        Me.pnlTitlebar.Size = New System.Drawing.Size(629, 25)
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.White
        Me.pnlTop.Controls.Add(Me.pnlDisplay)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 58)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(629, 200)
        Me.pnlTop.TabIndex = 13
        '
        'pnlDisplay
        '
        Me.pnlDisplay.BackColor = System.Drawing.Color.White
        Me.pnlDisplay.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlDisplay.Controls.Add(Me.pnldisl)
        Me.pnlDisplay.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlDisplay.Location = New System.Drawing.Point(0, 0)
        Me.pnlDisplay.Name = "pnlDisplay"
        Me.pnlDisplay.Size = New System.Drawing.Size(629, 200)
        Me.pnlDisplay.TabIndex = 13
        '
        'pnldisl
        '
        Me.pnldisl.BackColor = System.Drawing.Color.Transparent
        Me.pnldisl.Controls.Add(Me.pnlDCenter)
        Me.pnldisl.Controls.Add(Me.PnlTopArrow)
        Me.pnldisl.Controls.Add(Me.pnlFileReceived)
        Me.pnldisl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnldisl.Location = New System.Drawing.Point(0, 0)
        Me.pnldisl.Name = "pnldisl"
        Me.pnldisl.Size = New System.Drawing.Size(629, 200)
        Me.pnldisl.TabIndex = 11
        '
        'pnlDCenter
        '
        Me.pnlDCenter.BackColor = System.Drawing.Color.Transparent
        Me.pnlDCenter.Controls.Add(Me.PnlToUsers)
        Me.pnlDCenter.Controls.Add(Me.pnlphotocenter)
        Me.pnlDCenter.Controls.Add(Me.pnlAnnline)
        Me.pnlDCenter.Controls.Add(Me.PnlccToUsers)
        Me.pnlDCenter.Controls.Add(Me.pnlHeaderTop)
        Me.pnlDCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlDCenter.Location = New System.Drawing.Point(0, 0)
        Me.pnlDCenter.Name = "pnlDCenter"
        Me.pnlDCenter.Size = New System.Drawing.Size(629, 170)
        Me.pnlDCenter.TabIndex = 37
        '
        'PnlToUsers
        '
        Me.PnlToUsers.AutoScroll = True
        Me.PnlToUsers.BackColor = System.Drawing.Color.Transparent
        Me.PnlToUsers.Controls.Add(Me.pnlrrUsers)
        Me.PnlToUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlToUsers.Location = New System.Drawing.Point(0, 68)
        Me.PnlToUsers.Name = "PnlToUsers"
        Me.PnlToUsers.Size = New System.Drawing.Size(629, 75)
        Me.PnlToUsers.TabIndex = 43
        '
        'pnlrrUsers
        '
        Me.pnlrrUsers.BackColor = System.Drawing.Color.Transparent
        Me.pnlrrUsers.Controls.Add(Me.pnllsvrusers)
        Me.pnlrrUsers.Controls.Add(Me.lblSto)
        Me.pnlrrUsers.Controls.Add(Me.pnlLine)
        Me.pnlrrUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlrrUsers.Location = New System.Drawing.Point(0, 0)
        Me.pnlrrUsers.Name = "pnlrrUsers"
        Me.pnlrrUsers.Size = New System.Drawing.Size(629, 75)
        Me.pnlrrUsers.TabIndex = 46
        '
        'pnllsvrusers
        '
        Me.pnllsvrusers.AutoSize = True
        Me.pnllsvrusers.BackColor = System.Drawing.Color.Transparent
        Me.pnllsvrusers.Controls.Add(Me.FLPanelUsers)
        Me.pnllsvrusers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnllsvrusers.Location = New System.Drawing.Point(30, 0)
        Me.pnllsvrusers.Name = "pnllsvrusers"
        Me.pnllsvrusers.Size = New System.Drawing.Size(599, 74)
        Me.pnllsvrusers.TabIndex = 50
        '
        'FLPanelUsers
        '
        Me.FLPanelUsers.AutoScroll = True
        Me.FLPanelUsers.AutoSize = True
        Me.FLPanelUsers.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.FLPanelUsers.BackColor = System.Drawing.Color.Transparent
        Me.FLPanelUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FLPanelUsers.Location = New System.Drawing.Point(0, 0)
        Me.FLPanelUsers.MinimumSize = New System.Drawing.Size(0, 21)
        Me.FLPanelUsers.Name = "FLPanelUsers"
        Me.FLPanelUsers.Padding = New System.Windows.Forms.Padding(0, 0, 10, 0)
        Me.FLPanelUsers.Size = New System.Drawing.Size(599, 74)
        Me.FLPanelUsers.TabIndex = 20
        '
        'lblSto
        '
        Me.lblSto.AutoEllipsis = True
        Me.lblSto.BackColor = System.Drawing.Color.Transparent
        Me.lblSto.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSto.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSto.Location = New System.Drawing.Point(0, 0)
        Me.lblSto.Name = "lblSto"
        Me.lblSto.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.lblSto.Size = New System.Drawing.Size(46, 74)
        Me.lblSto.TabIndex = 48
        Me.lblSto.Text = "To :"
        Me.lblSto.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pnlLine
        '
        Me.pnlLine.BackColor = System.Drawing.Color.Transparent
        Me.pnlLine.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlLine.Location = New System.Drawing.Point(0, 74)
        Me.pnlLine.Name = "pnlLine"
        Me.pnlLine.Size = New System.Drawing.Size(629, 1)
        Me.pnlLine.TabIndex = 46
        '
        'pnlphotocenter
        '
        Me.pnlphotocenter.BackColor = System.Drawing.Color.Transparent
        Me.pnlphotocenter.Controls.Add(Me.lblSubjd)
        Me.pnlphotocenter.Controls.Add(Me.pnlDUsername)
        Me.pnlphotocenter.Controls.Add(Me.lblPhoto)
        Me.pnlphotocenter.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlphotocenter.Location = New System.Drawing.Point(0, 8)
        Me.pnlphotocenter.Name = "pnlphotocenter"
        Me.pnlphotocenter.Size = New System.Drawing.Size(629, 74)
        Me.pnlphotocenter.TabIndex = 45
        '
        'lblSubjd
        '
        Me.lblSubjd.AutoEllipsis = True
        Me.lblSubjd.BackColor = System.Drawing.Color.Transparent
        Me.lblSubjd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblSubjd.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSubjd.Location = New System.Drawing.Point(46, 40)
        Me.lblSubjd.Name = "lblSubjd"
        Me.lblSubjd.Size = New System.Drawing.Size(583, 34)
        Me.lblSubjd.TabIndex = 43
        Me.lblSubjd.Text = "subject"
        '
        'pnlDUsername
        '
        Me.pnlDUsername.BackColor = System.Drawing.Color.White
        Me.pnlDUsername.Controls.Add(Me.lblSender)
        Me.pnlDUsername.Controls.Add(Me.lblSenton1)
        Me.pnlDUsername.Controls.Add(Me.lblReply)
        Me.pnlDUsername.Controls.Add(Me.lblDArrow)
        Me.pnlDUsername.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlDUsername.Location = New System.Drawing.Point(46, 0)
        Me.pnlDUsername.Margin = New System.Windows.Forms.Padding(0, 0, 10, 0)
        Me.pnlDUsername.Name = "pnlDUsername"
        Me.pnlDUsername.Size = New System.Drawing.Size(583, 40)
        Me.pnlDUsername.TabIndex = 45
        '
        'lblSender
        '
        Me.lblSender.BackColor = System.Drawing.Color.Transparent
        Me.lblSender.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblSender.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblSender.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblSender.Location = New System.Drawing.Point(0, 0)
        Me.lblSender.Name = "lblSender"
        Me.lblSender.Size = New System.Drawing.Size(393, 40)
        Me.lblSender.TabIndex = 45
        Me.lblSender.Text = "Username"
        Me.lblSender.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSenton1
        '
        Me.lblSenton1.AutoEllipsis = True
        Me.lblSenton1.BackColor = System.Drawing.Color.Transparent
        Me.lblSenton1.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSenton1.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSenton1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(177, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.lblSenton1.Location = New System.Drawing.Point(393, 0)
        Me.lblSenton1.Name = "lblSenton1"
        Me.lblSenton1.Padding = New System.Windows.Forms.Padding(0, 1, 3, 1)
        Me.lblSenton1.Size = New System.Drawing.Size(147, 40)
        Me.lblSenton1.TabIndex = 46
        Me.lblSenton1.Text = "2013/22/11 5.50PM"
        Me.lblSenton1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblReply
        '
        Me.lblReply.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblReply.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblReply.Image = My.Resources.Resources.reply3
        Me.lblReply.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblReply.Location = New System.Drawing.Point(540, 0)
        Me.lblReply.Name = "lblReply"
        Me.lblReply.Padding = New System.Windows.Forms.Padding(1, 1, 2, 0)
        Me.lblReply.Size = New System.Drawing.Size(23, 40)
        Me.lblReply.TabIndex = 36
        '
        'lblDArrow
        '
        Me.lblDArrow.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblDArrow.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblDArrow.Image = My.Resources.Resources.dot_v
        Me.lblDArrow.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblDArrow.Location = New System.Drawing.Point(563, 0)
        Me.lblDArrow.Name = "lblDArrow"
        Me.lblDArrow.Size = New System.Drawing.Size(20, 40)
        Me.lblDArrow.TabIndex = 36
        '
        'lblPhoto
        '
        Me.lblPhoto.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblPhoto.Image = My.Resources.Resources.Male_online
        Me.lblPhoto.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblPhoto.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.lblPhoto.Location = New System.Drawing.Point(0, 0)
        Me.lblPhoto.Margin = New System.Windows.Forms.Padding(0)
        Me.lblPhoto.Name = "lblPhoto"
        Me.lblPhoto.Size = New System.Drawing.Size(46, 60)
        Me.lblPhoto.TabIndex = 44
        '
        'pnlAnnline
        '
        Me.pnlAnnline.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlAnnline.Location = New System.Drawing.Point(0, 143)
        Me.pnlAnnline.Name = "pnlAnnline"
        Me.pnlAnnline.Size = New System.Drawing.Size(629, 2)
        Me.pnlAnnline.TabIndex = 44
        Me.pnlAnnline.Visible = False
        '
        'PnlccToUsers
        '
        Me.PnlccToUsers.BackColor = System.Drawing.Color.Transparent
        Me.PnlccToUsers.Controls.Add(Me.pnlccUsers)
        Me.PnlccToUsers.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PnlccToUsers.Location = New System.Drawing.Point(0, 145)
        Me.PnlccToUsers.Name = "PnlccToUsers"
        Me.PnlccToUsers.Size = New System.Drawing.Size(629, 25)
        Me.PnlccToUsers.TabIndex = 43
        '
        'pnlccUsers
        '
        Me.pnlccUsers.BackColor = System.Drawing.Color.Transparent
        Me.pnlccUsers.Controls.Add(Me.pnllsvccusers)
        Me.pnlccUsers.Controls.Add(Me.lblccSto)
        Me.pnlccUsers.Controls.Add(Me.pnlccLine)
        Me.pnlccUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlccUsers.Location = New System.Drawing.Point(0, 0)
        Me.pnlccUsers.Name = "pnlccUsers"
        Me.pnlccUsers.Size = New System.Drawing.Size(629, 25)
        Me.pnlccUsers.TabIndex = 46
        '
        'pnllsvccusers
        '
        Me.pnllsvccusers.AutoScroll = True
        Me.pnllsvccusers.AutoSize = True
        Me.pnllsvccusers.BackColor = System.Drawing.Color.Transparent
        Me.pnllsvccusers.Controls.Add(Me.FLPanelCCUsers)
        Me.pnllsvccusers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnllsvccusers.Location = New System.Drawing.Point(30, 0)
        Me.pnllsvccusers.Margin = New System.Windows.Forms.Padding(0)
        Me.pnllsvccusers.Name = "pnllsvccusers"
        Me.pnllsvccusers.Size = New System.Drawing.Size(599, 24)
        Me.pnllsvccusers.TabIndex = 50
        '
        'FLPanelCCUsers
        '
        Me.FLPanelCCUsers.AutoScroll = True
        Me.FLPanelCCUsers.AutoSize = True
        Me.FLPanelCCUsers.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.FLPanelCCUsers.BackColor = System.Drawing.Color.Transparent
        Me.FLPanelCCUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FLPanelCCUsers.Location = New System.Drawing.Point(0, 0)
        Me.FLPanelCCUsers.MinimumSize = New System.Drawing.Size(0, 21)
        Me.FLPanelCCUsers.Name = "FLPanelCCUsers"
        Me.FLPanelCCUsers.Padding = New System.Windows.Forms.Padding(0, 0, 10, 0)
        Me.FLPanelCCUsers.Size = New System.Drawing.Size(599, 24)
        Me.FLPanelCCUsers.TabIndex = 20
        '
        'lblccSto
        '
        Me.lblccSto.AutoEllipsis = True
        Me.lblccSto.BackColor = System.Drawing.Color.Transparent
        Me.lblccSto.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblccSto.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblccSto.Location = New System.Drawing.Point(0, 0)
        Me.lblccSto.Name = "lblccSto"
        Me.lblccSto.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.lblccSto.Size = New System.Drawing.Size(46, 24)
        Me.lblccSto.TabIndex = 48
        Me.lblccSto.Text = "Cc :"
        Me.lblccSto.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pnlccLine
        '
        Me.pnlccLine.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlccLine.Location = New System.Drawing.Point(0, 24)
        Me.pnlccLine.Name = "pnlccLine"
        Me.pnlccLine.Size = New System.Drawing.Size(629, 1)
        Me.pnlccLine.TabIndex = 46
        '
        'pnlHeaderTop
        '
        Me.pnlHeaderTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeaderTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeaderTop.Name = "pnlHeaderTop"
        Me.pnlHeaderTop.Size = New System.Drawing.Size(629, 8)
        Me.pnlHeaderTop.TabIndex = 0
        '
        'PnlTopArrow
        '
        Me.PnlTopArrow.Dock = System.Windows.Forms.DockStyle.Top
        Me.PnlTopArrow.Location = New System.Drawing.Point(0, 0)
        Me.PnlTopArrow.Name = "PnlTopArrow"
        Me.PnlTopArrow.Size = New System.Drawing.Size(629, 0)
        Me.PnlTopArrow.TabIndex = 36
        Me.PnlTopArrow.Visible = False
        '
        'pnlFileReceived
        '
        Me.pnlFileReceived.Controls.Add(Me.pnlSFiles)
        Me.pnlFileReceived.Controls.Add(Me.pnlSaveAttachment)
        Me.pnlFileReceived.Controls.Add(Me.lblSAttach)
        Me.pnlFileReceived.Controls.Add(Me.pnlPlayingRow)
        Me.pnlFileReceived.Controls.Add(Me.pnlLineFiles)
        Me.pnlFileReceived.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlFileReceived.Location = New System.Drawing.Point(0, 170)
        Me.pnlFileReceived.Name = "pnlFileReceived"
        Me.pnlFileReceived.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.pnlFileReceived.Size = New System.Drawing.Size(629, 30)
        Me.pnlFileReceived.TabIndex = 33
        '
        'pnlSFiles
        '
        Me.pnlSFiles.Controls.Add(Me.lsvFiles)
        Me.pnlSFiles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSFiles.Location = New System.Drawing.Point(46, 3)
        Me.pnlSFiles.Name = "pnlSFiles"
        Me.pnlSFiles.Padding = New System.Windows.Forms.Padding(0, 0, 0, 0)
        Me.pnlSFiles.Size = New System.Drawing.Size(567, 4)
        Me.pnlSFiles.TabIndex = 25
        '
        'lsvFiles
        '
        Me.lsvFiles.AllowVerticalScroll = True
        Me.lsvFiles.BackColor = System.Drawing.Color.White
        Me.lsvFiles.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lsvFiles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lsvFiles.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lsvFiles.FullRowSelect = True
        Me.lsvFiles.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lsvFiles.Location = New System.Drawing.Point(5, 0)
        Me.lsvFiles.Margin = New System.Windows.Forms.Padding(0, 3, 3, 3)
        Me.lsvFiles.MultiSelect = False
        Me.lsvFiles.Name = "lsvFiles"
        Me.lsvFiles.OwnerDraw = True
        Me.lsvFiles.Scrollable = False
        Me.lsvFiles.Size = New System.Drawing.Size(562, 4)
        Me.lsvFiles.SmallImageList = Me.imlfiles
        Me.lsvFiles.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lsvFiles.TabIndex = 50
        Me.lsvFiles.TabStop = False
        Me.lsvFiles.UseCompatibleStateImageBehavior = False
        Me.lsvFiles.View = System.Windows.Forms.View.SmallIcon
        '
        'imlfiles
        '
        Me.imlfiles.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.imlfiles.ImageSize = New System.Drawing.Size(17, 16)
        Me.imlfiles.TransparentColor = System.Drawing.Color.Transparent
        '
        'pnlSaveAttachment
        '
        Me.pnlSaveAttachment.Controls.Add(Me.lnkSaveAttach)
        Me.pnlSaveAttachment.Controls.Add(Me.pbarFileAttachment)
        Me.pnlSaveAttachment.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlSaveAttachment.Location = New System.Drawing.Point(598, 3)
        Me.pnlSaveAttachment.Name = "pnlSaveAttachment"
        Me.pnlSaveAttachment.Padding = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.pnlSaveAttachment.Size = New System.Drawing.Size(31, 4)
        Me.pnlSaveAttachment.TabIndex = 30
        '
        'lnkSaveAttach
        '
        Me.lnkSaveAttach.AutoEllipsis = True
        Me.lnkSaveAttach.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lnkSaveAttach.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lnkSaveAttach.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkSaveAttach.Image = My.Resources.Resources.save3
        Me.lnkSaveAttach.Location = New System.Drawing.Point(0, -19)
        Me.lnkSaveAttach.Name = "lnkSaveAttach"
        Me.lnkSaveAttach.Size = New System.Drawing.Size(28, 23)
        Me.lnkSaveAttach.TabIndex = 27
        Me.lnkSaveAttach.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pbarFileAttachment
        '
        Me.pbarFileAttachment.BackColor = System.Drawing.Color.White
        Me.pbarFileAttachment.Dock = System.Windows.Forms.DockStyle.Top
        Me.pbarFileAttachment.Location = New System.Drawing.Point(0, 0)
        Me.pbarFileAttachment.Name = "pbarFileAttachment"
        Me.pbarFileAttachment.Size = New System.Drawing.Size(28, 10)
        Me.pbarFileAttachment.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbarFileAttachment.TabIndex = 28
        Me.pbarFileAttachment.Value = 100
        Me.pbarFileAttachment.Visible = False
        '
        'lblSAttach
        '
        Me.lblSAttach.BackColor = System.Drawing.Color.Transparent
        Me.lblSAttach.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSAttach.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSAttach.Image = My.Resources.Resources.attachment_black3
        Me.lblSAttach.Location = New System.Drawing.Point(0, 3)
        Me.lblSAttach.Name = "lblSAttach"
        Me.lblSAttach.Size = New System.Drawing.Size(46, 4)
        Me.lblSAttach.TabIndex = 28
        Me.lblSAttach.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlPlayingRow
        '
        Me.pnlPlayingRow.BackColor = System.Drawing.Color.Transparent
        Me.pnlPlayingRow.Controls.Add(Me.lblPlayingStatus)
        Me.pnlPlayingRow.Controls.Add(Me.btnNextAudio)
        Me.pnlPlayingRow.Controls.Add(Me.btnStopAudio)
        Me.pnlPlayingRow.Controls.Add(Me.btnPlayAudio)
        Me.pnlPlayingRow.Controls.Add(Me.btnPrevAudio)
        Me.pnlPlayingRow.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlPlayingRow.Location = New System.Drawing.Point(0, 7)
        Me.pnlPlayingRow.Name = "pnlPlayingRow"
        Me.pnlPlayingRow.Padding = New System.Windows.Forms.Padding(6, 0, 0, 0)
        Me.pnlPlayingRow.Size = New System.Drawing.Size(629, 14)
        Me.pnlPlayingRow.TabIndex = 36
        Me.pnlPlayingRow.Visible = False
        '
        'lblPlayingStatus
        '
        Me.lblPlayingStatus.AutoEllipsis = True
        Me.lblPlayingStatus.BackColor = System.Drawing.Color.Transparent
        Me.lblPlayingStatus.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblPlayingStatus.Font = New System.Drawing.Font("Segoe UI", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPlayingStatus.Location = New System.Drawing.Point(0, 0)
        Me.lblPlayingStatus.Name = "lblPlayingStatus"
        Me.lblPlayingStatus.Padding = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPlayingStatus.Size = New System.Drawing.Size(130, 14)
        Me.lblPlayingStatus.TabIndex = 0
        Me.lblPlayingStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnPrevAudio
        '
        Me.btnPrevAudio.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnPrevAudio.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnPrevAudio.FlatAppearance.BorderSize = 0
        Me.btnPrevAudio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPrevAudio.Font = New System.Drawing.Font("Segoe UI", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPrevAudio.Location = New System.Drawing.Point(130, 0)
        Me.btnPrevAudio.Name = "btnPrevAudio"
        Me.btnPrevAudio.Size = New System.Drawing.Size(13, 16)
        Me.btnPrevAudio.TabIndex = 1
        Me.btnPrevAudio.UseVisualStyleBackColor = False
        Me.ToolTip1.SetToolTip(Me.btnPrevAudio, "Previous")
        '
        'btnStopAudio
        '
        Me.btnStopAudio.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnStopAudio.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnStopAudio.FlatAppearance.BorderSize = 0
        Me.btnStopAudio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnStopAudio.Font = New System.Drawing.Font("Segoe UI", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStopAudio.Location = New System.Drawing.Point(146, 0)
        Me.btnStopAudio.Name = "btnStopAudio"
        Me.btnStopAudio.Size = New System.Drawing.Size(13, 14)
        Me.btnStopAudio.TabIndex = 2
        Me.btnStopAudio.UseVisualStyleBackColor = False
        Me.ToolTip1.SetToolTip(Me.btnStopAudio, "Stop")
        '
        'btnNextAudio
        '
        Me.btnNextAudio.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnNextAudio.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnNextAudio.FlatAppearance.BorderSize = 0
        Me.btnNextAudio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnNextAudio.Font = New System.Drawing.Font("Segoe UI", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnNextAudio.Location = New System.Drawing.Point(160, 0)
        Me.btnNextAudio.Name = "btnNextAudio"
        Me.btnNextAudio.Size = New System.Drawing.Size(13, 16)
        Me.btnNextAudio.TabIndex = 3
        Me.btnNextAudio.UseVisualStyleBackColor = False
        Me.ToolTip1.SetToolTip(Me.btnNextAudio, "Next")
        '
        'btnPlayAudio
        '
        Me.btnPlayAudio.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnPlayAudio.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnPlayAudio.FlatAppearance.BorderSize = 0
        Me.btnPlayAudio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPlayAudio.Font = New System.Drawing.Font("Segoe UI", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPlayAudio.Location = New System.Drawing.Point(0, 0)
        Me.btnPlayAudio.Name = "btnPlayAudio"
        Me.btnPlayAudio.Size = New System.Drawing.Size(13, 14)
        Me.btnPlayAudio.TabIndex = 4
        Me.btnPlayAudio.UseVisualStyleBackColor = False
        Me.btnPlayAudio.Visible = False
        Me.ToolTip1.SetToolTip(Me.btnPlayAudio, "Play")
        '
        'pnlLineFiles
        '
        Me.pnlLineFiles.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlLineFiles.Location = New System.Drawing.Point(0, 23)
        Me.pnlLineFiles.Name = "pnlLineFiles"
        Me.pnlLineFiles.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.pnlLineFiles.Size = New System.Drawing.Size(629, 4)
        Me.pnlLineFiles.TabIndex = 29
        '
        'pnlHeader
        '
        Me.pnlHeader.BackColor = System.Drawing.Color.Transparent
        Me.pnlHeader.Controls.Add(Me.tlpStatus)
        Me.pnlHeader.Controls.Add(Me.lblHeaderTitle)
        Me.pnlHeader.Controls.Add(Me.lblHeaderImage)
        Me.pnlHeader.Controls.Add(Me.ctrlSvMoveTab)
        Me.pnlHeader.Controls.Add(Me.lblHeaderClose)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(629, 58)
        Me.pnlHeader.TabIndex = 27
        '
        'tlpStatus
        '
        Me.tlpStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlpStatus.AutoSize = True
        Me.tlpStatus.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpStatus.ColumnCount = 1
        Me.tlpStatus.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpStatus.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpStatus.Controls.Add(Me.lblStatus, 0, 0)
        Me.tlpStatus.Location = New System.Drawing.Point(481, 18)
        Me.tlpStatus.Name = "tlpStatus"
        Me.tlpStatus.RowCount = 1
        Me.tlpStatus.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpStatus.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpStatus.Size = New System.Drawing.Size(106, 30)
        Me.tlpStatus.TabIndex = 47
        Me.tlpStatus.Visible = False
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.AutoSize = True
        Me.lblStatus.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(254, Byte), Integer), CType(CType(162, Byte), Integer))
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.Location = New System.Drawing.Point(3, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Padding = New System.Windows.Forms.Padding(2, 2, 2, 0)
        Me.lblStatus.Size = New System.Drawing.Size(100, 30)
        Me.lblStatus.TabIndex = 46
        Me.lblStatus.Text = "Sending..."
        '
        'lblHeaderTitle
        '
        Me.lblHeaderTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblHeaderTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblHeaderTitle.Font = New System.Drawing.Font("Segoe UI Semibold", 13.0!, System.Drawing.FontStyle.Bold)
        Me.lblHeaderTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(67, Byte), Integer), CType(CType(70, Byte), Integer), CType(CType(81, Byte), Integer))
        Me.lblHeaderTitle.Location = New System.Drawing.Point(75, 0)
        Me.lblHeaderTitle.Margin = New System.Windows.Forms.Padding(0)
        Me.lblHeaderTitle.Name = "lblHeaderTitle"
        Me.lblHeaderTitle.Padding = New System.Windows.Forms.Padding(6, 0, 0, 0)
        Me.lblHeaderTitle.Size = New System.Drawing.Size(512, 58)
        Me.lblHeaderTitle.TabIndex = 45
        Me.lblHeaderTitle.Text = "New Mail"
        Me.lblHeaderTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblHeaderImage
        '
        Me.lblHeaderImage.BackColor = System.Drawing.Color.Transparent
        Me.lblHeaderImage.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblHeaderImage.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblHeaderImage.Image = My.Resources.Resources.c_mail_1
        Me.lblHeaderImage.Location = New System.Drawing.Point(39, 0)
        Me.lblHeaderImage.Margin = New System.Windows.Forms.Padding(0)
        Me.lblHeaderImage.Name = "lblHeaderImage"
        Me.lblHeaderImage.Size = New System.Drawing.Size(36, 58)
        Me.lblHeaderImage.TabIndex = 44
        '
        'ctrlSvMoveTab
        '
        Me.ctrlSvMoveTab.ContainsMoreTab = False
        Me.ctrlSvMoveTab.Dock = System.Windows.Forms.DockStyle.Left
        Me.ctrlSvMoveTab.Location = New System.Drawing.Point(0, 0)
        Me.ctrlSvMoveTab.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.ctrlSvMoveTab.Name = "ctrlSvMoveTab"
        Me.ctrlSvMoveTab.NewTabCount = 0
        Me.ctrlSvMoveTab.Padding = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.ctrlSvMoveTab.Size = New System.Drawing.Size(39, 58)
        Me.ctrlSvMoveTab.TabIndex = 3
        '
        'lblHeaderClose
        '
        Me.lblHeaderClose.BackColor = System.Drawing.Color.Transparent
        Me.lblHeaderClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblHeaderClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblHeaderClose.Image = My.Resources.Resources.close_18_n2
        Me.lblHeaderClose.Location = New System.Drawing.Point(587, 0)
        Me.lblHeaderClose.Name = "lblHeaderClose"
        Me.lblHeaderClose.Size = New System.Drawing.Size(42, 58)
        Me.lblHeaderClose.TabIndex = 2
        '
        'lblViewLog
        '
        Me.lblViewLog.BackColor = System.Drawing.Color.Transparent
        Me.lblViewLog.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblViewLog.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblViewLog.Image = My.Resources.Resources.history
        Me.lblViewLog.Location = New System.Drawing.Point(517, 0)
        Me.lblViewLog.Margin = New System.Windows.Forms.Padding(3)
        Me.lblViewLog.Name = "lblViewLog"
        Me.lblViewLog.Size = New System.Drawing.Size(30, 20)
        Me.lblViewLog.TabIndex = 37
        Me.lblViewLog.Visible = False
        '
        'pnlcenter
        '
        Me.pnlcenter.BackColor = System.Drawing.Color.White
        Me.pnlcenter.Controls.Add(Me.PnlhtmMail)
        Me.pnlcenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlcenter.Location = New System.Drawing.Point(0, 258)
        Me.pnlcenter.Name = "pnlcenter"
        Me.pnlcenter.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.pnlcenter.Size = New System.Drawing.Size(629, 253)
        Me.pnlcenter.TabIndex = 14
        '
        'PnlhtmMail
        '
        Me.PnlhtmMail.Controls.Add(Me.pnlhtml)
        Me.PnlhtmMail.Controls.Add(Me.pnlToolBar)
        Me.PnlhtmMail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlhtmMail.Location = New System.Drawing.Point(0, 0)
        Me.PnlhtmMail.Name = "PnlhtmMail"
        Me.PnlhtmMail.Size = New System.Drawing.Size(629, 250)
        Me.PnlhtmMail.TabIndex = 41
        '
        'pnlhtml
        '
        Me.pnlhtml.BackColor = System.Drawing.Color.White
        Me.pnlhtml.Controls.Add(Me.lblnotifyRemind)
        Me.pnlhtml.Controls.Add(Me.WebPrint)
        Me.pnlhtml.Controls.Add(Me.webrMail)
        Me.pnlhtml.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlhtml.Location = New System.Drawing.Point(0, 28)
        Me.pnlhtml.Name = "pnlhtml"
        Me.pnlhtml.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.pnlhtml.Size = New System.Drawing.Size(629, 222)
        Me.pnlhtml.TabIndex = 20
        '
        'lblnotifyRemind
        '
        Me.lblnotifyRemind.AutoSize = True
        Me.lblnotifyRemind.BackColor = System.Drawing.Color.Transparent
        Me.lblnotifyRemind.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblnotifyRemind.ForeColor = System.Drawing.Color.Transparent
        Me.lblnotifyRemind.Location = New System.Drawing.Point(629, 2)
        Me.lblnotifyRemind.Name = "lblnotifyRemind"
        Me.lblnotifyRemind.Size = New System.Drawing.Size(0, 20)
        Me.lblnotifyRemind.TabIndex = 18
        Me.lblnotifyRemind.Visible = False
        '
        'WebPrint
        '
        Me.WebPrint.Location = New System.Drawing.Point(275, 75)
        Me.WebPrint.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebPrint.Name = "WebPrint"
        Me.WebPrint.ScriptErrorsSuppressed = True
        Me.WebPrint.Size = New System.Drawing.Size(27, 28)
        Me.WebPrint.TabIndex = 15
        Me.WebPrint.Visible = False
        '
        'webrMail
        '
        Me.webrMail.AllowNavigation = False
        Me.webrMail.AllowWebBrowserDrop = False
        Me.webrMail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webrMail.IsWebBrowserContextMenuEnabled = False
        Me.webrMail.Location = New System.Drawing.Point(0, 2)
        Me.webrMail.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webrMail.Name = "webrMail"
        Me.webrMail.ScriptErrorsSuppressed = True
        Me.webrMail.Size = New System.Drawing.Size(629, 220)
        Me.webrMail.TabIndex = 50
        Me.webrMail.WebBrowserShortcutsEnabled = False
        '
        'pnlToolBar
        '
        Me.pnlToolBar.BackColor = System.Drawing.Color.White
        Me.pnlToolBar.Controls.Add(Me.pnlToolStripLine)
        Me.pnlToolBar.Controls.Add(Me.tsMailDisplay)
        Me.pnlToolBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlToolBar.Location = New System.Drawing.Point(0, 0)
        Me.pnlToolBar.Name = "pnlToolBar"
        Me.pnlToolBar.Size = New System.Drawing.Size(629, 28)
        Me.pnlToolBar.TabIndex = 18
        '
        'pnlToolStripLine
        '
        Me.pnlToolStripLine.BackColor = System.Drawing.Color.Transparent
        Me.pnlToolStripLine.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlToolStripLine.Location = New System.Drawing.Point(0, 27)
        Me.pnlToolStripLine.Name = "pnlToolStripLine"
        Me.pnlToolStripLine.Size = New System.Drawing.Size(629, 1)
        Me.pnlToolStripLine.TabIndex = 47
        '
        'tsMailDisplay
        '
        Me.tsMailDisplay.AutoSize = False
        Me.tsMailDisplay.BackColor = System.Drawing.Color.White
        Me.tsMailDisplay.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tsMailDisplay.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsMailDisplay.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbrPause, Me.tbrlbltmr})
        Me.tsMailDisplay.Location = New System.Drawing.Point(0, 0)
        Me.tsMailDisplay.Name = "tsMailDisplay"
        Me.tsMailDisplay.Size = New System.Drawing.Size(629, 28)
        Me.tsMailDisplay.TabIndex = 11
        Me.tsMailDisplay.Visible = False
        '
        'tbrPause
        '
        Me.tbrPause.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbrPause.Image = My.Resources.Resources.Pause
        Me.tbrPause.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tbrPause.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbrPause.Name = "tbrPause"
        Me.tbrPause.Size = New System.Drawing.Size(23, 25)
        Me.tbrPause.Text = "Pause"
        Me.tbrPause.ToolTipText = "Pause"
        Me.tbrPause.Visible = False
        '
        'tbrlbltmr
        '
        Me.tbrlbltmr.Name = "tbrlbltmr"
        Me.tbrlbltmr.Size = New System.Drawing.Size(0, 25)
        Me.tbrlbltmr.Visible = False
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.Color.Transparent
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBottom.Location = New System.Drawing.Point(0, 0)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(629, 30)
        Me.pnlBottom.TabIndex = 19
        '
        'pnlccenter
        '
        Me.pnlccenter.BackColor = System.Drawing.Color.White
        Me.pnlccenter.Controls.Add(Me.pnlcenter)
        Me.pnlccenter.Controls.Add(Me.pnlTop)
        Me.pnlccenter.Controls.Add(Me.pnlHeader)
        Me.pnlccenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlccenter.Location = New System.Drawing.Point(5, 25)
        Me.pnlccenter.Name = "pnlccenter"
        Me.pnlccenter.Size = New System.Drawing.Size(629, 511)
        Me.pnlccenter.TabIndex = 14
        '
        'tmrMailFile
        '
        Me.tmrMailFile.Interval = 1000
        '
        'tmraClose
        '
        Me.tmraClose.Interval = 1000
        '
        'mnuToolBar
        '
        Me.mnuToolBar.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuToolBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPrint, Me.mnuSave, Me.mnuReply, Me.mnuReplyAll, Me.mnuForward, Me.mnuDelete, Me.mnuclose, Me.mnuGroupAnnouncementsSep, Me.mnuGroupAnnouncements, Me.mnuAutoPlayAnnouncement})
        Me.mnuToolBar.Name = "mnuToolBar"
        Me.mnuToolBar.ShowCheckMargin = True
        Me.mnuToolBar.ShowImageMargin = False
        Me.mnuToolBar.Size = New System.Drawing.Size(269, 280)
        '
        'mnuPrint
        '
        Me.mnuPrint.Name = "mnuPrint"
        Me.mnuPrint.Size = New System.Drawing.Size(268, 30)
        Me.mnuPrint.Text = "Print"
        '
        'mnuSave
        '
        Me.mnuSave.Name = "mnuSave"
        Me.mnuSave.Size = New System.Drawing.Size(268, 30)
        Me.mnuSave.Text = "Save"
        '
        'mnuReply
        '
        Me.mnuReply.Name = "mnuReply"
        Me.mnuReply.Size = New System.Drawing.Size(268, 30)
        Me.mnuReply.Text = "Reply"
        '
        'mnuReplyAll
        '
        Me.mnuReplyAll.Name = "mnuReplyAll"
        Me.mnuReplyAll.Size = New System.Drawing.Size(268, 30)
        Me.mnuReplyAll.Text = "Reply All"
        '
        'mnuForward
        '
        Me.mnuForward.Name = "mnuForward"
        Me.mnuForward.Size = New System.Drawing.Size(268, 30)
        Me.mnuForward.Text = "Forward"
        '
        'mnuDelete
        '
        Me.mnuDelete.Name = "mnuDelete"
        Me.mnuDelete.Size = New System.Drawing.Size(268, 30)
        Me.mnuDelete.Text = "Delete"
        '
        'mnuclose
        '
        Me.mnuclose.Name = "mnuclose"
        Me.mnuclose.Size = New System.Drawing.Size(268, 30)
        Me.mnuclose.Text = "Close"
        Me.mnuclose.Visible = False
        '
        'mnuGroupAnnouncementsSep
        '
        Me.mnuGroupAnnouncementsSep.Name = "mnuGroupAnnouncementsSep"
        Me.mnuGroupAnnouncementsSep.Size = New System.Drawing.Size(265, 6)
        Me.mnuGroupAnnouncementsSep.Visible = False
        '
        'mnuGroupAnnouncements
        '
        Me.mnuGroupAnnouncements.Name = "mnuGroupAnnouncements"
        Me.mnuGroupAnnouncements.Size = New System.Drawing.Size(268, 30)
        Me.mnuGroupAnnouncements.Text = "Group Announcements"
        Me.mnuGroupAnnouncements.Visible = False
        '
        'mnuAutoPlayAnnouncement
        '
        Me.mnuAutoPlayAnnouncement.Name = "mnuAutoPlayAnnouncement"
        Me.mnuAutoPlayAnnouncement.Size = New System.Drawing.Size(268, 30)
        Me.mnuAutoPlayAnnouncement.Text = "Auto Play"
        Me.mnuAutoPlayAnnouncement.Visible = False
        '
        'mnuHistory
        '
        Me.mnuHistory.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuHistory.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuHistory.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuToday, Me.mnuYesterday, Me.mnuLast3days, Me.mnuLast7Days, Me.mnuLast1Month, Me.mnuLast3Months, Me.mnuAllHistory})
        Me.mnuHistory.Name = "mnuHistory"
        Me.mnuHistory.ShowCheckMargin = True
        Me.mnuHistory.ShowImageMargin = False
        Me.mnuHistory.Size = New System.Drawing.Size(197, 214)
        '
        'mnuToday
        '
        Me.mnuToday.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuToday.Name = "mnuToday"
        Me.mnuToday.Size = New System.Drawing.Size(196, 30)
        Me.mnuToday.Text = "Today"
        '
        'mnuYesterday
        '
        Me.mnuYesterday.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuYesterday.Name = "mnuYesterday"
        Me.mnuYesterday.Size = New System.Drawing.Size(196, 30)
        Me.mnuYesterday.Text = "Yesterday"
        '
        'mnuLast3days
        '
        Me.mnuLast3days.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuLast3days.Name = "mnuLast3days"
        Me.mnuLast3days.Size = New System.Drawing.Size(196, 30)
        Me.mnuLast3days.Text = "Last 3 Days"
        '
        'mnuLast7Days
        '
        Me.mnuLast7Days.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuLast7Days.Name = "mnuLast7Days"
        Me.mnuLast7Days.Size = New System.Drawing.Size(196, 30)
        Me.mnuLast7Days.Text = "Last 7 Days"
        '
        'mnuLast1Month
        '
        Me.mnuLast1Month.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuLast1Month.Name = "mnuLast1Month"
        Me.mnuLast1Month.Size = New System.Drawing.Size(196, 30)
        Me.mnuLast1Month.Text = "Last 1 Month"
        '
        'mnuLast3Months
        '
        Me.mnuLast3Months.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuLast3Months.Name = "mnuLast3Months"
        Me.mnuLast3Months.Size = New System.Drawing.Size(196, 30)
        Me.mnuLast3Months.Text = "Last 3 Months"
        '
        'mnuAllHistory
        '
        Me.mnuAllHistory.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuAllHistory.Name = "mnuAllHistory"
        Me.mnuAllHistory.Size = New System.Drawing.Size(196, 30)
        Me.mnuAllHistory.Text = "All"
        '
        'mnuReceive
        '
        Me.mnuReceive.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuReceive.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopyReceive, Me.mnuSelectAll})
        Me.mnuReceive.Name = "mnuChatSend"
        Me.mnuReceive.Size = New System.Drawing.Size(156, 64)
        '
        'mnuCopyReceive
        '
        Me.mnuCopyReceive.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCopyReceive.Name = "mnuCopyReceive"
        Me.mnuCopyReceive.Size = New System.Drawing.Size(155, 30)
        Me.mnuCopyReceive.Text = "Copy"
        '
        'mnuSelectAll
        '
        Me.mnuSelectAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuSelectAll.Name = "mnuSelectAll"
        Me.mnuSelectAll.Size = New System.Drawing.Size(155, 30)
        Me.mnuSelectAll.Text = "Select All"
        '
        'mnuOpenfile
        '
        Me.mnuOpenfile.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuOpenfile.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpen, Me.mnuOpenFolder})
        Me.mnuOpenfile.Name = "mnuOpenfile"
        Me.mnuOpenfile.Size = New System.Drawing.Size(184, 64)
        '
        'mnuOpen
        '
        Me.mnuOpen.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuOpen.Name = "mnuOpen"
        Me.mnuOpen.Size = New System.Drawing.Size(183, 30)
        Me.mnuOpen.Text = "Open"
        '
        'mnuOpenFolder
        '
        Me.mnuOpenFolder.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuOpenFolder.Name = "mnuOpenFolder"
        Me.mnuOpenFolder.Size = New System.Drawing.Size(183, 30)
        Me.mnuOpenFolder.Text = "Open Folder"
        '
        'frmMailDisplay
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(639, 541)
        Me.Controls.Add(Me.pnlccenter)
        Me.Icon = My.Resources.Resources.mail2
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(5)
        Me.MinimumSize = New System.Drawing.Size(250, 250)
        Me.Name = "frmMailDisplay"
        Me.Padding = New System.Windows.Forms.Padding(5, 0, 5, 5)
        Me.Text = "New Mail"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlccenter, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlDisplay.ResumeLayout(False)
        Me.pnldisl.ResumeLayout(False)
        Me.pnlDCenter.ResumeLayout(False)
        Me.PnlToUsers.ResumeLayout(False)
        Me.pnlrrUsers.ResumeLayout(False)
        Me.pnlrrUsers.PerformLayout()
        Me.pnllsvrusers.ResumeLayout(False)
        Me.pnllsvrusers.PerformLayout()
        Me.pnlphotocenter.ResumeLayout(False)
        Me.pnlDUsername.ResumeLayout(False)
        Me.PnlccToUsers.ResumeLayout(False)
        Me.pnlccUsers.ResumeLayout(False)
        Me.pnlccUsers.PerformLayout()
        Me.pnllsvccusers.ResumeLayout(False)
        Me.pnllsvccusers.PerformLayout()
        Me.pnlFileReceived.ResumeLayout(False)
        Me.pnlSFiles.ResumeLayout(False)
        Me.pnlSaveAttachment.ResumeLayout(False)
        Me.pnlPlayingRow.ResumeLayout(False)
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        Me.tlpStatus.ResumeLayout(False)
        Me.tlpStatus.PerformLayout()
        Me.pnlcenter.ResumeLayout(False)
        Me.PnlhtmMail.ResumeLayout(False)
        Me.pnlhtml.ResumeLayout(False)
        Me.pnlhtml.PerformLayout()
        Me.pnlToolBar.ResumeLayout(False)
        Me.tsMailDisplay.ResumeLayout(False)
        Me.tsMailDisplay.PerformLayout()
        Me.pnlccenter.ResumeLayout(False)
        Me.mnuToolBar.ResumeLayout(False)
        Me.mnuHistory.ResumeLayout(False)
        Me.mnuReceive.ResumeLayout(False)
        Me.mnuOpenfile.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
