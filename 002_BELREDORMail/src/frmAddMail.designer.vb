Partial Class frmAddMail
    Inherits BELREDOR.Plugin.Details

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAddMail))
        Me.ofdMail = New System.Windows.Forms.OpenFileDialog()
        Me.mnuMail = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAllusers = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuToGroup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChatGroups = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectUsers = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCopyMail = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCopyUsers = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPasteMail = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuPasteUsers = New System.Windows.Forms.ToolStripMenuItem()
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
        Me.pnlLineFiles = New System.Windows.Forms.Panel()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.tlpStatus = New System.Windows.Forms.TableLayoutPanel()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblHeaderTitle = New System.Windows.Forms.Label()
        Me.lblHeaderImage = New System.Windows.Forms.Label()
        Me.ctrlSvMoveTab = New BELREDOR.Common.SVMoveTab()
        Me.lblHeaderClose = New System.Windows.Forms.Label()
        Me.pnlCompose = New System.Windows.Forms.Panel()
        Me.pnlAttach = New System.Windows.Forms.Panel()
        Me.pnlLsvAttach = New System.Windows.Forms.Panel()
        Me.lsvAttach = New ListViewEx()
        Me.lblAttach = New System.Windows.Forms.Label()
        Me.pnlTopAttach = New System.Windows.Forms.Panel()
        Me.pnlSubject = New System.Windows.Forms.Panel()
        Me.pnlTxSub = New System.Windows.Forms.Panel()
        Me.txtSubject = New System.Windows.Forms.TextBox()
        Me.lblSubject = New System.Windows.Forms.Label()
        Me.pnlCC = New System.Windows.Forms.Panel()
        Me.pnltxtcc = New System.Windows.Forms.Panel()
        Me.FLPanelCC = New System.Windows.Forms.FlowLayoutPanel()
        Me.txtMailUserCC2 = New FlatTextBox()
        Me.txtCCusers = New System.Windows.Forms.TextBox()
        Me.lblCc = New System.Windows.Forms.Label()
        Me.pnlto = New System.Windows.Forms.Panel()
        Me.pnltxtto = New System.Windows.Forms.Panel()
        Me.FLPanelTo = New System.Windows.Forms.FlowLayoutPanel()
        Me.txtMailUser2 = New FlatTextBox()
        Me.txtMailUsers = New System.Windows.Forms.TextBox()
        Me.lblSend = New System.Windows.Forms.Label()
        Me.lblTo = New System.Windows.Forms.Label()
        Me.imlrusers = New System.Windows.Forms.ImageList(Me.components)
        Me.lblViewLog = New System.Windows.Forms.Label()
        Me.pnlcenter = New System.Windows.Forms.Panel()
        Me.PnlhtmMail = New System.Windows.Forms.Panel()
        Me.pnlhtml = New System.Windows.Forms.Panel()
        Me.lblnotifyRemind = New System.Windows.Forms.Label()
        Me.txtMail = New System.Windows.Forms.TextBox()
        Me.WebPrint = New System.Windows.Forms.WebBrowser()
        Me.webrMail = New System.Windows.Forms.WebBrowser()
        Me.pnlToolBar = New System.Windows.Forms.Panel()
        Me.pnlToolStripLine = New System.Windows.Forms.Panel()
        Me.tsMailDisplay = New System.Windows.Forms.ToolStrip()
        Me.tbrPause = New System.Windows.Forms.ToolStripButton()
        Me.tbrlbltmr = New System.Windows.Forms.ToolStripLabel()
        Me.tsMailCompose = New System.Windows.Forms.ToolStrip()
        Me.tbrEmotion = New System.Windows.Forms.ToolStripDropDownButton()
        Me.tbrPresetMsg = New System.Windows.Forms.ToolStripButton()
        Me.tbrFont = New System.Windows.Forms.ToolStripButton()
        Me.tbrspellcheck = New System.Windows.Forms.ToolStripButton()
        Me.tbrPriority = New System.Windows.Forms.ToolStripButton()
        Me.tbrAttach = New System.Windows.Forms.ToolStripButton()
        Me.pnlbt = New System.Windows.Forms.Panel()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.pnlAutoClose = New System.Windows.Forms.Panel()
        Me.lblsec = New System.Windows.Forms.Label()
        Me.pnltxtAutoclose = New System.Windows.Forms.Panel()
        Me.txtClose = New System.Windows.Forms.TextBox()
        Me.chkAutoClose = New System.Windows.Forms.CheckBox()
        Me.pnlccenter = New System.Windows.Forms.Panel()
        Me.dgvUsers = New System.Windows.Forms.DataGridView()
        Me.sfdAttach = New System.Windows.Forms.SaveFileDialog()
        Me.fdMail = New System.Windows.Forms.FontDialog()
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
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuHistory = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuToday = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuYesterday = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLast3days = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLast7Days = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLast1Month = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLast3Months = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAllHistory = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPresetMsg = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuMailSend = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCutSend = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCopySend = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPasteSend = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteSend = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSelectAllSend = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemoveMailfile = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuRemoveFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.PrintDocument1 = New System.Drawing.Printing.PrintDocument()
        Me.mnuReceive = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCopyReceive = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenfile = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.NHunspellTextBoxExtender1 = New NHunspellExtender.NHunspellTextBoxExtender()
        Me.pnlTitlebar.SuspendLayout()
        Me.mnuMail.SuspendLayout()
        Me.mnuCopyMail.SuspendLayout()
        Me.mnuPasteMail.SuspendLayout()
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
        Me.pnlHeader.SuspendLayout()
        Me.tlpStatus.SuspendLayout()
        Me.pnlCompose.SuspendLayout()
        Me.pnlAttach.SuspendLayout()
        Me.pnlLsvAttach.SuspendLayout()
        Me.pnlSubject.SuspendLayout()
        Me.pnlTxSub.SuspendLayout()
        Me.pnlCC.SuspendLayout()
        Me.pnltxtcc.SuspendLayout()
        Me.FLPanelCC.SuspendLayout()
        Me.pnlto.SuspendLayout()
        Me.pnltxtto.SuspendLayout()
        Me.FLPanelTo.SuspendLayout()
        Me.pnlcenter.SuspendLayout()
        Me.PnlhtmMail.SuspendLayout()
        Me.pnlhtml.SuspendLayout()
        Me.pnlToolBar.SuspendLayout()
        Me.tsMailDisplay.SuspendLayout()
        Me.tsMailCompose.SuspendLayout()
        Me.pnlbt.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.pnlAutoClose.SuspendLayout()
        Me.pnltxtAutoclose.SuspendLayout()
        Me.pnlccenter.SuspendLayout()
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuToolBar.SuspendLayout()
        Me.mnuHistory.SuspendLayout()
        Me.mnuMailSend.SuspendLayout()
        Me.mnuRemoveMailfile.SuspendLayout()
        Me.mnuReceive.SuspendLayout()
        Me.mnuOpenfile.SuspendLayout()
        CType(Me.NHunspellTextBoxExtender1, System.ComponentModel.ISupportInitialize).BeginInit()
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
        'ofdMail
        '
        Me.ofdMail.FileName = "OpenFileDialog1"
        '
        'mnuMail
        '
        Me.mnuMail.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuMail.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAllusers, Me.mnuToGroup, Me.mnuChatGroups, Me.mnuSelectUsers})
        Me.mnuMail.Name = "mnuMail"
        Me.mnuMail.Size = New System.Drawing.Size(211, 124)
        '
        'mnuAllusers
        '
        Me.mnuAllusers.Name = "mnuAllusers"
        Me.mnuAllusers.Size = New System.Drawing.Size(210, 30)
        Me.mnuAllusers.Text = "All Users"
        '
        'mnuToGroup
        '
        Me.mnuToGroup.Name = "mnuToGroup"
        Me.mnuToGroup.Size = New System.Drawing.Size(210, 30)
        Me.mnuToGroup.Text = "Departments"
        '
        'mnuChatGroups
        '
        Me.mnuChatGroups.Name = "mnuChatGroups"
        Me.mnuChatGroups.Size = New System.Drawing.Size(210, 30)
        Me.mnuChatGroups.Text = "Groups"
        '
        'mnuSelectUsers
        '
        Me.mnuSelectUsers.Name = "mnuSelectUsers"
        Me.mnuSelectUsers.Size = New System.Drawing.Size(210, 30)
        Me.mnuSelectUsers.Text = "Selected Users..."
        '
        'mnuCopyMail
        '
        Me.mnuCopyMail.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuCopyMail.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopyUsers})
        Me.mnuCopyMail.Name = "mnuCopyMail"
        Me.mnuCopyMail.Size = New System.Drawing.Size(127, 34)
        '
        'mnuCopyUsers
        '
        Me.mnuCopyUsers.Name = "mnuCopyUsers"
        Me.mnuCopyUsers.Size = New System.Drawing.Size(126, 30)
        Me.mnuCopyUsers.Text = "Copy"
        '
        'mnuPasteMail
        '
        Me.mnuPasteMail.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuPasteMail.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPasteUsers})
        Me.mnuPasteMail.Name = "mnuPasteMail"
        Me.mnuPasteMail.Size = New System.Drawing.Size(126, 34)
        '
        'mnuPasteUsers
        '
        Me.mnuPasteUsers.Name = "mnuPasteUsers"
        Me.mnuPasteUsers.Size = New System.Drawing.Size(125, 30)
        Me.mnuPasteUsers.Text = "Paste"
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.White
        Me.pnlTop.Controls.Add(Me.pnlDisplay)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 58)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(629, 151)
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
        Me.pnlDisplay.Size = New System.Drawing.Size(629, 151)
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
        Me.pnldisl.Size = New System.Drawing.Size(629, 151)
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
        Me.pnlDCenter.Size = New System.Drawing.Size(629, 98)
        Me.pnlDCenter.TabIndex = 37
        '
        'PnlToUsers
        '
        Me.PnlToUsers.AutoScroll = True
        Me.PnlToUsers.BackColor = System.Drawing.Color.Transparent
        Me.PnlToUsers.Controls.Add(Me.pnlrrUsers)
        Me.PnlToUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlToUsers.Location = New System.Drawing.Point(0, 56)
        Me.PnlToUsers.Name = "PnlToUsers"
        Me.PnlToUsers.Size = New System.Drawing.Size(629, 15)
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
        Me.pnlrrUsers.Size = New System.Drawing.Size(629, 15)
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
        Me.pnllsvrusers.Size = New System.Drawing.Size(599, 14)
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
        Me.FLPanelUsers.Size = New System.Drawing.Size(599, 21)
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
        Me.lblSto.Size = New System.Drawing.Size(30, 14)
        Me.lblSto.TabIndex = 48
        Me.lblSto.Text = "To :"
        '
        'pnlLine
        '
        Me.pnlLine.BackColor = System.Drawing.Color.Transparent
        Me.pnlLine.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlLine.Location = New System.Drawing.Point(0, 14)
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
        Me.pnlphotocenter.Size = New System.Drawing.Size(629, 48)
        Me.pnlphotocenter.TabIndex = 45
        '
        'lblSubjd
        '
        Me.lblSubjd.AutoEllipsis = True
        Me.lblSubjd.BackColor = System.Drawing.Color.Transparent
        Me.lblSubjd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblSubjd.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSubjd.Location = New System.Drawing.Point(46, 18)
        Me.lblSubjd.Name = "lblSubjd"
        Me.lblSubjd.Size = New System.Drawing.Size(583, 30)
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
        Me.pnlDUsername.Size = New System.Drawing.Size(583, 18)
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
        Me.lblSender.Size = New System.Drawing.Size(393, 18)
        Me.lblSender.TabIndex = 45
        Me.lblSender.Text = "Username"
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
        Me.lblSenton1.Size = New System.Drawing.Size(147, 18)
        Me.lblSenton1.TabIndex = 46
        Me.lblSenton1.Text = "2013/22/11 5.50PM"
        Me.lblSenton1.TextAlign = System.Drawing.ContentAlignment.BottomRight
        '
        'lblReply
        '
        Me.lblReply.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblReply.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblReply.Image = My.Resources.Resources.reply3
        Me.lblReply.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblReply.Location = New System.Drawing.Point(540, 0)
        Me.lblReply.Name = "lblReply"
        Me.lblReply.Padding = New System.Windows.Forms.Padding(1, 1, 2, 0)
        Me.lblReply.Size = New System.Drawing.Size(23, 18)
        Me.lblReply.TabIndex = 36
        '
        'lblDArrow
        '
        Me.lblDArrow.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblDArrow.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblDArrow.Image = My.Resources.Resources.dot_v
        Me.lblDArrow.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblDArrow.Location = New System.Drawing.Point(563, 0)
        Me.lblDArrow.Name = "lblDArrow"
        Me.lblDArrow.Size = New System.Drawing.Size(20, 18)
        Me.lblDArrow.TabIndex = 36
        '
        'lblPhoto
        '
        Me.lblPhoto.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblPhoto.Image = My.Resources.Resources.Male_online
        Me.lblPhoto.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblPhoto.Location = New System.Drawing.Point(0, 0)
        Me.lblPhoto.Margin = New System.Windows.Forms.Padding(0)
        Me.lblPhoto.Name = "lblPhoto"
        Me.lblPhoto.Size = New System.Drawing.Size(46, 48)
        Me.lblPhoto.TabIndex = 44
        '
        'pnlAnnline
        '
        Me.pnlAnnline.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlAnnline.Location = New System.Drawing.Point(0, 71)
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
        Me.PnlccToUsers.Location = New System.Drawing.Point(0, 73)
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
        Me.lblccSto.Font = New System.Drawing.Font("Segoe UI", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblccSto.Location = New System.Drawing.Point(0, 0)
        Me.lblccSto.Name = "lblccSto"
        Me.lblccSto.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.lblccSto.Size = New System.Drawing.Size(30, 24)
        Me.lblccSto.TabIndex = 48
        Me.lblccSto.Text = "Cc :"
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
        Me.pnlFileReceived.Controls.Add(Me.pnlLineFiles)
        Me.pnlFileReceived.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlFileReceived.Location = New System.Drawing.Point(0, 98)
        Me.pnlFileReceived.Name = "pnlFileReceived"
        Me.pnlFileReceived.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.pnlFileReceived.Size = New System.Drawing.Size(629, 53)
        Me.pnlFileReceived.TabIndex = 33
        '
        'pnlSFiles
        '
        Me.pnlSFiles.Controls.Add(Me.lsvFiles)
        Me.pnlSFiles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSFiles.Location = New System.Drawing.Point(31, 3)
        Me.pnlSFiles.Name = "pnlSFiles"
        Me.pnlSFiles.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.pnlSFiles.Size = New System.Drawing.Size(567, 46)
        Me.pnlSFiles.TabIndex = 25
        '
        'lsvFiles
        '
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
        Me.lsvFiles.Size = New System.Drawing.Size(562, 46)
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
        Me.pnlSaveAttachment.Size = New System.Drawing.Size(31, 46)
        Me.pnlSaveAttachment.TabIndex = 30
        '
        'lnkSaveAttach
        '
        Me.lnkSaveAttach.AutoEllipsis = True
        Me.lnkSaveAttach.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lnkSaveAttach.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lnkSaveAttach.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkSaveAttach.Image = My.Resources.Resources.save3
        Me.lnkSaveAttach.Location = New System.Drawing.Point(0, 23)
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
        Me.lblSAttach.Size = New System.Drawing.Size(31, 46)
        Me.lblSAttach.TabIndex = 28
        Me.lblSAttach.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlLineFiles
        '
        Me.pnlLineFiles.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlLineFiles.Location = New System.Drawing.Point(0, 49)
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
        'pnlCompose
        '
        Me.pnlCompose.BackColor = System.Drawing.Color.White
        Me.pnlCompose.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlCompose.Controls.Add(Me.pnlAttach)
        Me.pnlCompose.Controls.Add(Me.pnlSubject)
        Me.pnlCompose.Controls.Add(Me.pnlCC)
        Me.pnlCompose.Controls.Add(Me.pnlto)
        Me.pnlCompose.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCompose.Location = New System.Drawing.Point(0, 209)
        Me.pnlCompose.Name = "pnlCompose"
        Me.pnlCompose.Size = New System.Drawing.Size(629, 121)
        Me.pnlCompose.TabIndex = 12
        '
        'pnlAttach
        '
        Me.pnlAttach.BackColor = System.Drawing.Color.White
        Me.pnlAttach.Controls.Add(Me.pnlLsvAttach)
        Me.pnlAttach.Controls.Add(Me.lblAttach)
        Me.pnlAttach.Controls.Add(Me.pnlTopAttach)
        Me.pnlAttach.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlAttach.Location = New System.Drawing.Point(0, 87)
        Me.pnlAttach.Name = "pnlAttach"
        Me.pnlAttach.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.pnlAttach.Size = New System.Drawing.Size(629, 34)
        Me.pnlAttach.TabIndex = 24
        Me.pnlAttach.Visible = False
        '
        'pnlLsvAttach
        '
        Me.pnlLsvAttach.BackColor = System.Drawing.Color.White
        Me.pnlLsvAttach.Controls.Add(Me.lsvAttach)
        Me.pnlLsvAttach.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlLsvAttach.Location = New System.Drawing.Point(31, 2)
        Me.pnlLsvAttach.Name = "pnlLsvAttach"
        Me.pnlLsvAttach.Size = New System.Drawing.Size(598, 30)
        Me.pnlLsvAttach.TabIndex = 29
        '
        'lsvAttach
        '
        Me.lsvAttach.BackColor = System.Drawing.Color.White
        Me.lsvAttach.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lsvAttach.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lsvAttach.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lsvAttach.FullRowSelect = True
        Me.lsvAttach.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lsvAttach.Location = New System.Drawing.Point(0, 0)
        Me.lsvAttach.MultiSelect = False
        Me.lsvAttach.Name = "lsvAttach"
        Me.lsvAttach.OwnerDraw = True
        Me.lsvAttach.ShowGroups = False
        Me.lsvAttach.Size = New System.Drawing.Size(598, 30)
        Me.lsvAttach.SmallImageList = Me.imlfiles
        Me.lsvAttach.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lsvAttach.TabIndex = 24
        Me.lsvAttach.TabStop = False
        Me.lsvAttach.UseCompatibleStateImageBehavior = False
        Me.lsvAttach.View = System.Windows.Forms.View.SmallIcon
        '
        'lblAttach
        '
        Me.lblAttach.BackColor = System.Drawing.Color.Transparent
        Me.lblAttach.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblAttach.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblAttach.Image = My.Resources.Resources.attachment_black3
        Me.lblAttach.Location = New System.Drawing.Point(0, 2)
        Me.lblAttach.Name = "lblAttach"
        Me.lblAttach.Size = New System.Drawing.Size(31, 30)
        Me.lblAttach.TabIndex = 28
        Me.lblAttach.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlTopAttach
        '
        Me.pnlTopAttach.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTopAttach.Location = New System.Drawing.Point(0, 2)
        Me.pnlTopAttach.Name = "pnlTopAttach"
        Me.pnlTopAttach.Size = New System.Drawing.Size(629, 0)
        Me.pnlTopAttach.TabIndex = 27
        '
        'pnlSubject
        '
        Me.pnlSubject.BackColor = System.Drawing.Color.Transparent
        Me.pnlSubject.Controls.Add(Me.pnlTxSub)
        Me.pnlSubject.Controls.Add(Me.lblSubject)
        Me.pnlSubject.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSubject.Location = New System.Drawing.Point(0, 59)
        Me.pnlSubject.Name = "pnlSubject"
        Me.pnlSubject.Size = New System.Drawing.Size(629, 28)
        Me.pnlSubject.TabIndex = 29
        '
        'pnlTxSub
        '
        Me.pnlTxSub.Controls.Add(Me.txtSubject)
        Me.pnlTxSub.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlTxSub.Location = New System.Drawing.Point(106, 0)
        Me.pnlTxSub.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlTxSub.Name = "pnlTxSub"
        Me.pnlTxSub.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.pnlTxSub.Size = New System.Drawing.Size(523, 28)
        Me.pnlTxSub.TabIndex = 21
        '
        'txtSubject
        '
        Me.txtSubject.BackColor = System.Drawing.Color.White
        Me.txtSubject.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSubject.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSubject.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSubject.Location = New System.Drawing.Point(0, 4)
        Me.txtSubject.Margin = New System.Windows.Forms.Padding(1, 0, 1, 1)
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(523, 26)
        Me.txtSubject.TabIndex = 2
        Me.txtSubject.Tag = ""
        '
        'lblSubject
        '
        Me.lblSubject.AutoEllipsis = True
        Me.lblSubject.AutoSize = True
        Me.lblSubject.BackColor = System.Drawing.Color.Transparent
        Me.lblSubject.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSubject.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSubject.ForeColor = System.Drawing.Color.FromArgb(CType(CType(95, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.lblSubject.Location = New System.Drawing.Point(0, 0)
        Me.lblSubject.Name = "lblSubject"
        Me.lblSubject.Size = New System.Drawing.Size(106, 32)
        Me.lblSubject.TabIndex = 20
        Me.lblSubject.Text = "Subject :"
        Me.lblSubject.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlCC
        '
        Me.pnlCC.Controls.Add(Me.pnltxtcc)
        Me.pnlCC.Controls.Add(Me.lblCc)
        Me.pnlCC.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCC.Location = New System.Drawing.Point(0, 28)
        Me.pnlCC.Name = "pnlCC"
        Me.pnlCC.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.pnlCC.Size = New System.Drawing.Size(629, 31)
        Me.pnlCC.TabIndex = 28
        '
        'pnltxtcc
        '
        Me.pnltxtcc.Controls.Add(Me.FLPanelCC)
        Me.pnltxtcc.Controls.Add(Me.txtCCusers)
        Me.pnltxtcc.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnltxtcc.Location = New System.Drawing.Point(37, 0)
        Me.pnltxtcc.Name = "pnltxtcc"
        Me.pnltxtcc.Size = New System.Drawing.Size(592, 28)
        Me.pnltxtcc.TabIndex = 24
        '
        'FLPanelCC
        '
        Me.FLPanelCC.AutoScroll = True
        Me.FLPanelCC.AutoSize = True
        Me.FLPanelCC.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.FLPanelCC.BackColor = System.Drawing.Color.Transparent
        Me.FLPanelCC.Controls.Add(Me.txtMailUserCC2)
        Me.FLPanelCC.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FLPanelCC.Location = New System.Drawing.Point(0, 0)
        Me.FLPanelCC.Name = "FLPanelCC"
        Me.FLPanelCC.Padding = New System.Windows.Forms.Padding(0, 0, 10, 0)
        Me.FLPanelCC.Size = New System.Drawing.Size(592, 28)
        Me.FLPanelCC.TabIndex = 30
        '
        'txtMailUserCC2
        '
        Me.txtMailUserCC2.BackColor = System.Drawing.Color.White
        Me.txtMailUserCC2.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtMailUserCC2.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMailUserCC2.Location = New System.Drawing.Point(1, 1)
        Me.txtMailUserCC2.Margin = New System.Windows.Forms.Padding(1)
        Me.txtMailUserCC2.Name = "txtMailUserCC2"
        Me.txtMailUserCC2.Padding = New System.Windows.Forms.Padding(1)
        Me.txtMailUserCC2.ReadOnly = False
        Me.txtMailUserCC2.Size = New System.Drawing.Size(326, 18)
        Me.txtMailUserCC2.TabIndex = 1
        Me.txtMailUserCC2.Tag = "CC"
        Me.txtMailUserCC2.WaterMarkText = ""
        '
        'txtCCusers
        '
        Me.txtCCusers.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtCCusers.Dock = System.Windows.Forms.DockStyle.Right
        Me.txtCCusers.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCCusers.Location = New System.Drawing.Point(592, 0)
        Me.txtCCusers.Name = "txtCCusers"
        Me.txtCCusers.Size = New System.Drawing.Size(0, 26)
        Me.txtCCusers.TabIndex = 30
        Me.txtCCusers.Tag = ""
        Me.txtCCusers.Visible = False
        '
        'lblCc
        '
        Me.lblCc.BackColor = System.Drawing.Color.Transparent
        Me.lblCc.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCc.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblCc.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCc.ForeColor = System.Drawing.Color.FromArgb(CType(CType(95, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.lblCc.Location = New System.Drawing.Point(0, 0)
        Me.lblCc.Name = "lblCc"
        Me.lblCc.Size = New System.Drawing.Size(37, 28)
        Me.lblCc.TabIndex = 23
        Me.lblCc.Text = "Cc :"
        Me.lblCc.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlto
        '
        Me.pnlto.BackColor = System.Drawing.Color.White
        Me.pnlto.Controls.Add(Me.pnltxtto)
        Me.pnlto.Controls.Add(Me.lblSend)
        Me.pnlto.Controls.Add(Me.lblTo)
        Me.pnlto.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlto.Location = New System.Drawing.Point(0, 0)
        Me.pnlto.Name = "pnlto"
        Me.pnlto.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.pnlto.Size = New System.Drawing.Size(629, 28)
        Me.pnlto.TabIndex = 27
        '
        'pnltxtto
        '
        Me.pnltxtto.Controls.Add(Me.FLPanelTo)
        Me.pnltxtto.Controls.Add(Me.txtMailUsers)
        Me.pnltxtto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnltxtto.Location = New System.Drawing.Point(37, 0)
        Me.pnltxtto.Name = "pnltxtto"
        Me.pnltxtto.Size = New System.Drawing.Size(558, 25)
        Me.pnltxtto.TabIndex = 24
        '
        'FLPanelTo
        '
        Me.FLPanelTo.AutoScroll = True
        Me.FLPanelTo.AutoSize = True
        Me.FLPanelTo.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.FLPanelTo.BackColor = System.Drawing.Color.Transparent
        Me.FLPanelTo.Controls.Add(Me.txtMailUser2)
        Me.FLPanelTo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FLPanelTo.Location = New System.Drawing.Point(0, 0)
        Me.FLPanelTo.Name = "FLPanelTo"
        Me.FLPanelTo.Padding = New System.Windows.Forms.Padding(0, 0, 10, 0)
        Me.FLPanelTo.Size = New System.Drawing.Size(558, 25)
        Me.FLPanelTo.TabIndex = 20
        '
        'txtMailUser2
        '
        Me.txtMailUser2.BackColor = System.Drawing.Color.White
        Me.txtMailUser2.ContextMenuStrip = Me.mnuCopyMail
        Me.txtMailUser2.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtMailUser2.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMailUser2.Location = New System.Drawing.Point(1, 1)
        Me.txtMailUser2.Margin = New System.Windows.Forms.Padding(1)
        Me.txtMailUser2.Name = "txtMailUser2"
        Me.txtMailUser2.Padding = New System.Windows.Forms.Padding(1)
        Me.txtMailUser2.ReadOnly = False
        Me.txtMailUser2.Size = New System.Drawing.Size(150, 18)
        Me.txtMailUser2.TabIndex = 0
        Me.txtMailUser2.WaterMarkText = ""
        '
        'txtMailUsers
        '
        Me.txtMailUsers.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMailUsers.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMailUsers.Location = New System.Drawing.Point(179, 5)
        Me.txtMailUsers.Name = "txtMailUsers"
        Me.txtMailUsers.Size = New System.Drawing.Size(150, 26)
        Me.txtMailUsers.TabIndex = 10
        Me.txtMailUsers.Tag = ""
        Me.txtMailUsers.Visible = False
        '
        'lblSend
        '
        Me.lblSend.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSend.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSend.Image = My.Resources.Resources.send5
        Me.lblSend.Location = New System.Drawing.Point(595, 0)
        Me.lblSend.Name = "lblSend"
        Me.lblSend.Size = New System.Drawing.Size(34, 25)
        Me.lblSend.TabIndex = 22
        '
        'lblTo
        '
        Me.lblTo.BackColor = System.Drawing.Color.Transparent
        Me.lblTo.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblTo.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblTo.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTo.ForeColor = System.Drawing.Color.FromArgb(CType(CType(95, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.lblTo.Location = New System.Drawing.Point(0, 0)
        Me.lblTo.Name = "lblTo"
        Me.lblTo.Size = New System.Drawing.Size(37, 25)
        Me.lblTo.TabIndex = 20
        Me.lblTo.Text = "To :"
        Me.lblTo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'imlrusers
        '
        Me.imlrusers.ImageStream = CType(resources.GetObject("imlrusers.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlrusers.TransparentColor = System.Drawing.Color.Transparent
        Me.imlrusers.Images.SetKeyName(0, "User_idle_16_1.png")
        Me.imlrusers.Images.SetKeyName(1, "User_offline_16_1.png")
        Me.imlrusers.Images.SetKeyName(2, "User_online_16_1.png")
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
        Me.pnlcenter.Location = New System.Drawing.Point(0, 330)
        Me.pnlcenter.Name = "pnlcenter"
        Me.pnlcenter.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.pnlcenter.Size = New System.Drawing.Size(629, 151)
        Me.pnlcenter.TabIndex = 14
        '
        'PnlhtmMail
        '
        Me.PnlhtmMail.Controls.Add(Me.pnlhtml)
        Me.PnlhtmMail.Controls.Add(Me.pnlToolBar)
        Me.PnlhtmMail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlhtmMail.Location = New System.Drawing.Point(0, 0)
        Me.PnlhtmMail.Name = "PnlhtmMail"
        Me.PnlhtmMail.Size = New System.Drawing.Size(629, 148)
        Me.PnlhtmMail.TabIndex = 41
        '
        'pnlhtml
        '
        Me.pnlhtml.BackColor = System.Drawing.Color.White
        Me.pnlhtml.Controls.Add(Me.lblnotifyRemind)
        Me.pnlhtml.Controls.Add(Me.txtMail)
        Me.pnlhtml.Controls.Add(Me.WebPrint)
        Me.pnlhtml.Controls.Add(Me.webrMail)
        Me.pnlhtml.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlhtml.Location = New System.Drawing.Point(0, 28)
        Me.pnlhtml.Name = "pnlhtml"
        Me.pnlhtml.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.pnlhtml.Size = New System.Drawing.Size(629, 120)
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
        'txtMail
        '
        Me.txtMail.AllowDrop = True
        Me.txtMail.BackColor = System.Drawing.Color.White
        Me.txtMail.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMail.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMail.Location = New System.Drawing.Point(0, 2)
        Me.txtMail.Multiline = True
        Me.txtMail.Name = "txtMail"
        Me.txtMail.ShortcutsEnabled = False
        Me.txtMail.Size = New System.Drawing.Size(629, 118)
        Me.txtMail.TabIndex = 3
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
        Me.webrMail.Size = New System.Drawing.Size(629, 118)
        Me.webrMail.TabIndex = 50
        Me.webrMail.Visible = False
        Me.webrMail.WebBrowserShortcutsEnabled = False
        '
        'pnlToolBar
        '
        Me.pnlToolBar.BackColor = System.Drawing.Color.White
        Me.pnlToolBar.Controls.Add(Me.pnlToolStripLine)
        Me.pnlToolBar.Controls.Add(Me.tsMailDisplay)
        Me.pnlToolBar.Controls.Add(Me.tsMailCompose)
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
        'tsMailCompose
        '
        Me.tsMailCompose.AccessibleRole = System.Windows.Forms.AccessibleRole.OutlineButton
        Me.tsMailCompose.AutoSize = False
        Me.tsMailCompose.BackColor = System.Drawing.Color.White
        Me.tsMailCompose.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tsMailCompose.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsMailCompose.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbrEmotion, Me.tbrPresetMsg, Me.tbrFont, Me.tbrspellcheck, Me.tbrPriority, Me.tbrAttach})
        Me.tsMailCompose.Location = New System.Drawing.Point(0, 0)
        Me.tsMailCompose.Name = "tsMailCompose"
        Me.tsMailCompose.Size = New System.Drawing.Size(629, 28)
        Me.tsMailCompose.TabIndex = 10
        Me.tsMailCompose.Text = "ToolStrip1"
        '
        'tbrEmotion
        '
        Me.tbrEmotion.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbrEmotion.Image = My.Resources.Resources.Emotion3
        Me.tbrEmotion.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tbrEmotion.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbrEmotion.Name = "tbrEmotion"
        Me.tbrEmotion.ShowDropDownArrow = False
        Me.tbrEmotion.Size = New System.Drawing.Size(23, 25)
        Me.tbrEmotion.ToolTipText = "Emotion"
        '
        'tbrPresetMsg
        '
        Me.tbrPresetMsg.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbrPresetMsg.Image = My.Resources.Resources.preset_message2
        Me.tbrPresetMsg.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tbrPresetMsg.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbrPresetMsg.Name = "tbrPresetMsg"
        Me.tbrPresetMsg.Size = New System.Drawing.Size(23, 25)
        Me.tbrPresetMsg.Text = "ToolStripButton1"
        Me.tbrPresetMsg.ToolTipText = "Preset Messages"
        Me.tbrPresetMsg.Visible = False
        '
        'tbrFont
        '
        Me.tbrFont.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbrFont.Image = My.Resources.Resources.text3
        Me.tbrFont.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tbrFont.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbrFont.Name = "tbrFont"
        Me.tbrFont.Size = New System.Drawing.Size(23, 25)
        Me.tbrFont.ToolTipText = "Font"
        '
        'tbrspellcheck
        '
        Me.tbrspellcheck.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbrspellcheck.Image = My.Resources.Resources.Spelling2
        Me.tbrspellcheck.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbrspellcheck.Name = "tbrspellcheck"
        Me.tbrspellcheck.Size = New System.Drawing.Size(28, 25)
        Me.tbrspellcheck.Text = "Spell Check"
        Me.tbrspellcheck.Visible = False
        '
        'tbrPriority
        '
        Me.tbrPriority.CheckOnClick = True
        Me.tbrPriority.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbrPriority.Image = My.Resources.Resources.priority3
        Me.tbrPriority.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tbrPriority.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbrPriority.Name = "tbrPriority"
        Me.tbrPriority.Size = New System.Drawing.Size(23, 25)
        Me.tbrPriority.ToolTipText = "Priority"
        '
        'tbrAttach
        '
        Me.tbrAttach.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbrAttach.Image = My.Resources.Resources.attachment_black3
        Me.tbrAttach.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tbrAttach.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbrAttach.Name = "tbrAttach"
        Me.tbrAttach.Size = New System.Drawing.Size(23, 25)
        Me.tbrAttach.Text = "ToolStripButton1"
        Me.tbrAttach.ToolTipText = "Attach Files"
        '
        'pnlbt
        '
        Me.pnlbt.BackColor = System.Drawing.Color.White
        Me.pnlbt.Controls.Add(Me.pnlBottom)
        Me.pnlbt.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlbt.Location = New System.Drawing.Point(0, 481)
        Me.pnlbt.Name = "pnlbt"
        Me.pnlbt.Size = New System.Drawing.Size(629, 30)
        Me.pnlbt.TabIndex = 40
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.Color.Transparent
        Me.pnlBottom.Controls.Add(Me.pnlAutoClose)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBottom.Location = New System.Drawing.Point(0, 0)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(629, 30)
        Me.pnlBottom.TabIndex = 19
        '
        'pnlAutoClose
        '
        Me.pnlAutoClose.BackColor = System.Drawing.Color.Transparent
        Me.pnlAutoClose.Controls.Add(Me.lblsec)
        Me.pnlAutoClose.Controls.Add(Me.pnltxtAutoclose)
        Me.pnlAutoClose.Controls.Add(Me.chkAutoClose)
        Me.pnlAutoClose.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlAutoClose.Location = New System.Drawing.Point(0, 0)
        Me.pnlAutoClose.Name = "pnlAutoClose"
        Me.pnlAutoClose.Padding = New System.Windows.Forms.Padding(2, 0, 0, 2)
        Me.pnlAutoClose.Size = New System.Drawing.Size(629, 30)
        Me.pnlAutoClose.TabIndex = 15
        Me.pnlAutoClose.Visible = False
        '
        'lblsec
        '
        Me.lblsec.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblsec.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblsec.Location = New System.Drawing.Point(249, 0)
        Me.lblsec.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.lblsec.Name = "lblsec"
        Me.lblsec.Size = New System.Drawing.Size(380, 28)
        Me.lblsec.TabIndex = 18
        Me.lblsec.Text = "Seconds"
        Me.lblsec.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblsec.Visible = False
        '
        'pnltxtAutoclose
        '
        Me.pnltxtAutoclose.Controls.Add(Me.txtClose)
        Me.pnltxtAutoclose.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnltxtAutoclose.Location = New System.Drawing.Point(218, 0)
        Me.pnltxtAutoclose.Name = "pnltxtAutoclose"
        Me.pnltxtAutoclose.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.pnltxtAutoclose.Size = New System.Drawing.Size(31, 28)
        Me.pnltxtAutoclose.TabIndex = 19
        '
        'txtClose
        '
        Me.txtClose.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtClose.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtClose.Location = New System.Drawing.Point(0, 5)
        Me.txtClose.Name = "txtClose"
        Me.txtClose.Size = New System.Drawing.Size(31, 26)
        Me.txtClose.TabIndex = 18
        Me.txtClose.TabStop = False
        Me.txtClose.Tag = ""
        Me.txtClose.Text = "5"
        Me.txtClose.Visible = False
        '
        'chkAutoClose
        '
        Me.chkAutoClose.AutoEllipsis = True
        Me.chkAutoClose.Dock = System.Windows.Forms.DockStyle.Left
        Me.chkAutoClose.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAutoClose.Location = New System.Drawing.Point(2, 0)
        Me.chkAutoClose.Name = "chkAutoClose"
        Me.chkAutoClose.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.chkAutoClose.Size = New System.Drawing.Size(216, 28)
        Me.chkAutoClose.TabIndex = 16
        Me.chkAutoClose.TabStop = False
        Me.chkAutoClose.Text = "Auto close this announcement after"
        Me.chkAutoClose.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkAutoClose.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.chkAutoClose.UseVisualStyleBackColor = True
        Me.chkAutoClose.Visible = False
        '
        'pnlccenter
        '
        Me.pnlccenter.BackColor = System.Drawing.Color.White
        Me.pnlccenter.Controls.Add(Me.pnlcenter)
        Me.pnlccenter.Controls.Add(Me.pnlCompose)
        Me.pnlccenter.Controls.Add(Me.pnlTop)
        Me.pnlccenter.Controls.Add(Me.pnlbt)
        Me.pnlccenter.Controls.Add(Me.pnlHeader)
        Me.pnlccenter.Controls.Add(Me.dgvUsers)
        Me.pnlccenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlccenter.Location = New System.Drawing.Point(5, 25)
        Me.pnlccenter.Name = "pnlccenter"
        Me.pnlccenter.Size = New System.Drawing.Size(629, 511)
        Me.pnlccenter.TabIndex = 14
        '
        'dgvUsers
        '
        Me.dgvUsers.AllowUserToAddRows = False
        Me.dgvUsers.AllowUserToDeleteRows = False
        Me.dgvUsers.AllowUserToResizeColumns = False
        Me.dgvUsers.AllowUserToResizeRows = False
        Me.dgvUsers.BackgroundColor = System.Drawing.Color.White
        Me.dgvUsers.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvUsers.ColumnHeadersVisible = False
        Me.dgvUsers.GridColor = System.Drawing.Color.White
        Me.dgvUsers.Location = New System.Drawing.Point(0, 4)
        Me.dgvUsers.MultiSelect = False
        Me.dgvUsers.Name = "dgvUsers"
        Me.dgvUsers.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.dgvUsers.RowHeadersVisible = False
        Me.dgvUsers.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvUsers.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvUsers.ShowCellErrors = False
        Me.dgvUsers.ShowCellToolTips = False
        Me.dgvUsers.ShowEditingIcon = False
        Me.dgvUsers.ShowRowErrors = False
        Me.dgvUsers.Size = New System.Drawing.Size(240, 150)
        Me.dgvUsers.TabIndex = 15
        '
        'fdMail
        '
        Me.fdMail.Color = System.Drawing.SystemColors.ControlText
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
        Me.mnuToolBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPrint, Me.mnuSave, Me.mnuReply, Me.mnuReplyAll, Me.mnuForward, Me.mnuDelete, Me.mnuclose, Me.mnuGroupAnnouncementsSep, Me.mnuGroupAnnouncements})
        Me.mnuToolBar.Name = "mnuToolBar"
        Me.mnuToolBar.Size = New System.Drawing.Size(269, 250)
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
        'mnuPresetMsg
        '
        Me.mnuPresetMsg.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuPresetMsg.Name = "mnuChatSend"
        Me.mnuPresetMsg.ShowImageMargin = False
        Me.mnuPresetMsg.Size = New System.Drawing.Size(36, 4)
        '
        'mnuMailSend
        '
        Me.mnuMailSend.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuMailSend.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCutSend, Me.mnuCopySend, Me.mnuPasteSend, Me.mnuDeleteSend, Me.ToolStripSeparator1, Me.mnuSelectAllSend})
        Me.mnuMailSend.Name = "mnuChatSend"
        Me.mnuMailSend.Size = New System.Drawing.Size(151, 160)
        '
        'mnuCutSend
        '
        Me.mnuCutSend.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCutSend.Name = "mnuCutSend"
        Me.mnuCutSend.Size = New System.Drawing.Size(150, 30)
        Me.mnuCutSend.Text = "Cut"
        '
        'mnuCopySend
        '
        Me.mnuCopySend.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCopySend.Name = "mnuCopySend"
        Me.mnuCopySend.Size = New System.Drawing.Size(150, 30)
        Me.mnuCopySend.Text = "Copy"
        '
        'mnuPasteSend
        '
        Me.mnuPasteSend.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuPasteSend.Name = "mnuPasteSend"
        Me.mnuPasteSend.Size = New System.Drawing.Size(150, 30)
        Me.mnuPasteSend.Text = "Paste"
        '
        'mnuDeleteSend
        '
        Me.mnuDeleteSend.Name = "mnuDeleteSend"
        Me.mnuDeleteSend.Size = New System.Drawing.Size(150, 30)
        Me.mnuDeleteSend.Text = "Delete"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(147, 6)
        '
        'mnuSelectAllSend
        '
        Me.mnuSelectAllSend.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuSelectAllSend.Name = "mnuSelectAllSend"
        Me.mnuSelectAllSend.Size = New System.Drawing.Size(150, 30)
        Me.mnuSelectAllSend.Text = "SelectAll"
        '
        'mnuRemoveMailfile
        '
        Me.mnuRemoveMailfile.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuRemoveMailfile.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRemoveFile})
        Me.mnuRemoveMailfile.Name = "mnuRemoveMailfile"
        Me.mnuRemoveMailfile.Size = New System.Drawing.Size(177, 34)
        '
        'mnuRemoveFile
        '
        Me.mnuRemoveFile.Name = "mnuRemoveFile"
        Me.mnuRemoveFile.Size = New System.Drawing.Size(176, 30)
        Me.mnuRemoveFile.Text = "Remove file"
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
        'NHunspellTextBoxExtender1
        '
        Me.NHunspellTextBoxExtender1.MaintainUserChoice = True
        Me.NHunspellTextBoxExtender1.ShortcutKey = System.Windows.Forms.Shortcut.F7
        Me.NHunspellTextBoxExtender1.SpellAsYouType = True
        '
        'frmAddMail
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(639, 541)
        Me.Controls.Add(Me.pnlccenter)
        Me.Icon = My.Resources.Resources.mail2
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(5)
        Me.MinimumSize = New System.Drawing.Size(250, 250)
        Me.Name = "frmAddMail"
        Me.Padding = New System.Windows.Forms.Padding(5, 0, 5, 5)
        Me.Text = "New Mail"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlccenter, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.mnuMail.ResumeLayout(False)
        Me.mnuCopyMail.ResumeLayout(False)
        Me.mnuPasteMail.ResumeLayout(False)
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
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        Me.tlpStatus.ResumeLayout(False)
        Me.tlpStatus.PerformLayout()
        Me.pnlCompose.ResumeLayout(False)
        Me.pnlAttach.ResumeLayout(False)
        Me.pnlLsvAttach.ResumeLayout(False)
        Me.pnlSubject.ResumeLayout(False)
        Me.pnlSubject.PerformLayout()
        Me.pnlTxSub.ResumeLayout(False)
        Me.pnlTxSub.PerformLayout()
        Me.pnlCC.ResumeLayout(False)
        Me.pnltxtcc.ResumeLayout(False)
        Me.pnltxtcc.PerformLayout()
        Me.FLPanelCC.ResumeLayout(False)
        Me.pnlto.ResumeLayout(False)
        Me.pnltxtto.ResumeLayout(False)
        Me.pnltxtto.PerformLayout()
        Me.FLPanelTo.ResumeLayout(False)
        Me.pnlcenter.ResumeLayout(False)
        Me.PnlhtmMail.ResumeLayout(False)
        Me.pnlhtml.ResumeLayout(False)
        Me.pnlhtml.PerformLayout()
        Me.pnlToolBar.ResumeLayout(False)
        Me.tsMailDisplay.ResumeLayout(False)
        Me.tsMailDisplay.PerformLayout()
        Me.tsMailCompose.ResumeLayout(False)
        Me.tsMailCompose.PerformLayout()
        Me.pnlbt.ResumeLayout(False)
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlAutoClose.ResumeLayout(False)
        Me.pnltxtAutoclose.ResumeLayout(False)
        Me.pnltxtAutoclose.PerformLayout()
        Me.pnlccenter.ResumeLayout(False)
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuToolBar.ResumeLayout(False)
        Me.mnuHistory.ResumeLayout(False)
        Me.mnuMailSend.ResumeLayout(False)
        Me.mnuRemoveMailfile.ResumeLayout(False)
        Me.mnuReceive.ResumeLayout(False)
        Me.mnuOpenfile.ResumeLayout(False)
        CType(Me.NHunspellTextBoxExtender1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
