Partial Class frmMailCompose
    Inherits BELREDOR.Plugin.Details

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMailCompose))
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
        Me.imlfiles = New System.Windows.Forms.ImageList(Me.components)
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
        Me.pnlcenter = New System.Windows.Forms.Panel()
        Me.PnlhtmMail = New System.Windows.Forms.Panel()
        Me.pnlhtml = New System.Windows.Forms.Panel()
        Me.txtMail = New System.Windows.Forms.TextBox()
        Me.pnlToolBar = New System.Windows.Forms.Panel()
        Me.pnlToolStripLine = New System.Windows.Forms.Panel()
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
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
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
        Me.NHunspellTextBoxExtender1 = New NHunspellExtender.NHunspellTextBoxExtender()
        Me.pnlTitlebar.SuspendLayout()
        Me.mnuMail.SuspendLayout()
        Me.mnuCopyMail.SuspendLayout()
        Me.mnuPasteMail.SuspendLayout()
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
        Me.tsMailCompose.SuspendLayout()
        Me.pnlbt.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.pnlAutoClose.SuspendLayout()
        Me.pnltxtAutoclose.SuspendLayout()
        Me.pnlccenter.SuspendLayout()
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuMailSend.SuspendLayout()
        Me.mnuRemoveMailfile.SuspendLayout()
        CType(Me.NHunspellTextBoxExtender1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.lblTitle.Size = New System.Drawing.Size(416, 25)
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(476, 0)
        Me.lblMin.Size = New System.Drawing.Size(38, 25)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(514, 0)
        Me.lblMax.Size = New System.Drawing.Size(38, 25)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.mail_unsel3
        Me.lblOMicon.Size = New System.Drawing.Size(60, 25)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(552, 0)
        Me.lblClose.Size = New System.Drawing.Size(75, 25)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(5, 0)
        Me.pnlTitlebar.Size = New System.Drawing.Size(627, 25)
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
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 58)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(627, 0)
        Me.pnlTop.TabIndex = 13
        Me.pnlTop.Visible = False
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
        Me.pnlHeader.Size = New System.Drawing.Size(627, 58)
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
        Me.tlpStatus.Location = New System.Drawing.Point(479, 18)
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
        Me.lblHeaderTitle.Size = New System.Drawing.Size(510, 58)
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
        Me.lblHeaderClose.Location = New System.Drawing.Point(585, 0)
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
        Me.pnlCompose.Location = New System.Drawing.Point(0, 58)
        Me.pnlCompose.Name = "pnlCompose"
        Me.pnlCompose.Size = New System.Drawing.Size(627, 121)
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
        Me.pnlAttach.Size = New System.Drawing.Size(627, 34)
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
        Me.pnlLsvAttach.Size = New System.Drawing.Size(596, 30)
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
        Me.lsvAttach.Size = New System.Drawing.Size(596, 30)
        Me.lsvAttach.SmallImageList = Me.imlfiles
        Me.lsvAttach.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lsvAttach.TabIndex = 24
        Me.lsvAttach.TabStop = False
        Me.lsvAttach.UseCompatibleStateImageBehavior = False
        Me.lsvAttach.View = System.Windows.Forms.View.SmallIcon
        '
        'imlfiles
        '
        Me.imlfiles.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.imlfiles.ImageSize = New System.Drawing.Size(17, 16)
        Me.imlfiles.TransparentColor = System.Drawing.Color.Transparent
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
        Me.pnlTopAttach.Size = New System.Drawing.Size(627, 0)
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
        Me.pnlSubject.Size = New System.Drawing.Size(627, 28)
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
        Me.pnlTxSub.Size = New System.Drawing.Size(521, 28)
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
        Me.txtSubject.Size = New System.Drawing.Size(521, 26)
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
        Me.pnlCC.Size = New System.Drawing.Size(627, 31)
        Me.pnlCC.TabIndex = 28
        '
        'pnltxtcc
        '
        Me.pnltxtcc.Controls.Add(Me.FLPanelCC)
        Me.pnltxtcc.Controls.Add(Me.txtCCusers)
        Me.pnltxtcc.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnltxtcc.Location = New System.Drawing.Point(37, 0)
        Me.pnltxtcc.Name = "pnltxtcc"
        Me.pnltxtcc.Size = New System.Drawing.Size(590, 28)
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
        Me.FLPanelCC.Size = New System.Drawing.Size(590, 28)
        Me.FLPanelCC.TabIndex = 30
        '
        'txtMailUserCC2
        '
        Me.txtMailUserCC2.BackColor = System.Drawing.Color.White
        Me.txtMailUserCC2.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMailUserCC2.Location = New System.Drawing.Point(1, 1)
        Me.txtMailUserCC2.Margin = New System.Windows.Forms.Padding(1)
        Me.txtMailUserCC2.Name = "txtMailUserCC2"
        Me.txtMailUserCC2.Padding = New System.Windows.Forms.Padding(1)
        Me.txtMailUserCC2.Size = New System.Drawing.Size(326, 18)
        Me.txtMailUserCC2.TabIndex = 1
        Me.txtMailUserCC2.Tag = "CC"
        '
        'txtCCusers
        '
        Me.txtCCusers.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtCCusers.Dock = System.Windows.Forms.DockStyle.Right
        Me.txtCCusers.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCCusers.Location = New System.Drawing.Point(590, 0)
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
        Me.pnlto.Size = New System.Drawing.Size(627, 28)
        Me.pnlto.TabIndex = 27
        '
        'pnltxtto
        '
        Me.pnltxtto.Controls.Add(Me.FLPanelTo)
        Me.pnltxtto.Controls.Add(Me.txtMailUsers)
        Me.pnltxtto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnltxtto.Location = New System.Drawing.Point(37, 0)
        Me.pnltxtto.Name = "pnltxtto"
        Me.pnltxtto.Size = New System.Drawing.Size(556, 25)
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
        Me.FLPanelTo.Size = New System.Drawing.Size(556, 25)
        Me.FLPanelTo.TabIndex = 20
        '
        'txtMailUser2
        '
        Me.txtMailUser2.BackColor = System.Drawing.Color.White
        Me.txtMailUser2.ContextMenuStrip = Me.mnuCopyMail
        Me.txtMailUser2.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMailUser2.Location = New System.Drawing.Point(1, 1)
        Me.txtMailUser2.Margin = New System.Windows.Forms.Padding(1)
        Me.txtMailUser2.Name = "txtMailUser2"
        Me.txtMailUser2.Padding = New System.Windows.Forms.Padding(1)
        Me.txtMailUser2.Size = New System.Drawing.Size(150, 18)
        Me.txtMailUser2.TabIndex = 0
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
        Me.lblSend.Location = New System.Drawing.Point(593, 0)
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
        'pnlcenter
        '
        Me.pnlcenter.BackColor = System.Drawing.Color.White
        Me.pnlcenter.Controls.Add(Me.PnlhtmMail)
        Me.pnlcenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlcenter.Location = New System.Drawing.Point(0, 179)
        Me.pnlcenter.Name = "pnlcenter"
        Me.pnlcenter.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.pnlcenter.Size = New System.Drawing.Size(627, 302)
        Me.pnlcenter.TabIndex = 14
        '
        'PnlhtmMail
        '
        Me.PnlhtmMail.Controls.Add(Me.pnlhtml)
        Me.PnlhtmMail.Controls.Add(Me.pnlToolBar)
        Me.PnlhtmMail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlhtmMail.Location = New System.Drawing.Point(0, 0)
        Me.PnlhtmMail.Name = "PnlhtmMail"
        Me.PnlhtmMail.Size = New System.Drawing.Size(627, 299)
        Me.PnlhtmMail.TabIndex = 41
        '
        'pnlhtml
        '
        Me.pnlhtml.BackColor = System.Drawing.Color.White
        Me.pnlhtml.Controls.Add(Me.txtMail)
        Me.pnlhtml.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlhtml.Location = New System.Drawing.Point(0, 28)
        Me.pnlhtml.Name = "pnlhtml"
        Me.pnlhtml.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.pnlhtml.Size = New System.Drawing.Size(627, 271)
        Me.pnlhtml.TabIndex = 20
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
        Me.txtMail.Size = New System.Drawing.Size(627, 269)
        Me.txtMail.TabIndex = 3
        '
        'pnlToolBar
        '
        Me.pnlToolBar.BackColor = System.Drawing.Color.White
        Me.pnlToolBar.Controls.Add(Me.pnlToolStripLine)
        Me.pnlToolBar.Controls.Add(Me.tsMailCompose)
        Me.pnlToolBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlToolBar.Location = New System.Drawing.Point(0, 0)
        Me.pnlToolBar.Name = "pnlToolBar"
        Me.pnlToolBar.Size = New System.Drawing.Size(627, 28)
        Me.pnlToolBar.TabIndex = 18
        '
        'pnlToolStripLine
        '
        Me.pnlToolStripLine.BackColor = System.Drawing.Color.Transparent
        Me.pnlToolStripLine.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlToolStripLine.Location = New System.Drawing.Point(0, 27)
        Me.pnlToolStripLine.Name = "pnlToolStripLine"
        Me.pnlToolStripLine.Size = New System.Drawing.Size(627, 1)
        Me.pnlToolStripLine.TabIndex = 47
        '
        'tsMailCompose
        '
        Me.tsMailCompose.BackColor = System.Drawing.Color.White
        Me.tsMailCompose.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tsMailCompose.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsMailCompose.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbrEmotion, Me.tbrPresetMsg, Me.tbrFont, Me.tbrspellcheck, Me.tbrPriority, Me.tbrAttach})
        Me.tsMailCompose.Location = New System.Drawing.Point(0, 0)
        Me.tsMailCompose.Name = "tsMailCompose"
        Me.tsMailCompose.Size = New System.Drawing.Size(627, 28)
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
        Me.pnlbt.Size = New System.Drawing.Size(627, 30)
        Me.pnlbt.TabIndex = 40
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.Color.Transparent
        Me.pnlBottom.Controls.Add(Me.pnlAutoClose)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBottom.Location = New System.Drawing.Point(0, 0)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(627, 30)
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
        Me.pnlAutoClose.Size = New System.Drawing.Size(627, 30)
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
        Me.lblsec.Size = New System.Drawing.Size(378, 28)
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
        Me.pnlccenter.Size = New System.Drawing.Size(627, 511)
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
        'mnuPresetMsg
        '
        Me.mnuPresetMsg.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuPresetMsg.Name = "mnuChatSend"
        Me.mnuPresetMsg.Size = New System.Drawing.Size(61, 4)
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
        'NHunspellTextBoxExtender1
        '
        Me.NHunspellTextBoxExtender1.MaintainUserChoice = True
        Me.NHunspellTextBoxExtender1.ShortcutKey = System.Windows.Forms.Shortcut.None
        Me.NHunspellTextBoxExtender1.SpellAsYouType = False
        '
        'frmMailCompose
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(637, 541)
        Me.Controls.Add(Me.pnlccenter)
        Me.Icon = My.Resources.Resources.mail2
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(5)
        Me.MinimumSize = New System.Drawing.Size(250, 250)
        Me.Name = "frmMailCompose"
        Me.Padding = New System.Windows.Forms.Padding(5, 0, 5, 5)
        Me.Text = "New Mail"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlccenter, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.mnuMail.ResumeLayout(False)
        Me.mnuCopyMail.ResumeLayout(False)
        Me.mnuPasteMail.ResumeLayout(False)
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
        Me.pnlToolBar.PerformLayout()
        Me.tsMailCompose.ResumeLayout(False)
        Me.tsMailCompose.PerformLayout()
        Me.pnlbt.ResumeLayout(False)
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlAutoClose.ResumeLayout(False)
        Me.pnltxtAutoclose.ResumeLayout(False)
        Me.pnltxtAutoclose.PerformLayout()
        Me.pnlccenter.ResumeLayout(False)
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuMailSend.ResumeLayout(False)
        Me.mnuRemoveMailfile.ResumeLayout(False)
        CType(Me.NHunspellTextBoxExtender1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
