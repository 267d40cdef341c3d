Partial Class frmMail
    Inherits BELREDOR.Plugin.List

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Me.pnlTop = New System.Windows.Forms.Panel()
    Me.tlpMail = New System.Windows.Forms.TableLayoutPanel()
    Me.lblMail1 = New System.Windows.Forms.Label()
    Me.pnlMailbtn = New System.Windows.Forms.Panel()
    Me.mnuMail = New System.Windows.Forms.ContextMenuStrip(Me.components)
    Me.mnuNewMail = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuViewMail = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuDeleteMail = New System.Windows.Forms.ToolStripMenuItem()
    Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
    Me.mnuPrintMail = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuReplymail = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuReplyAllMail = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuForwardMail = New System.Windows.Forms.ToolStripMenuItem()
    Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
    Me.mnuSelectAll = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuOpeninnewtab = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuInboxMail = New System.Windows.Forms.ContextMenuStrip(Me.components)
    Me.mnuInbox = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuSent = New System.Windows.Forms.ToolStripMenuItem()
    Me.dgvMailInbox = New System.Windows.Forms.DataGridView()
    Me.dgvMailSent = New System.Windows.Forms.DataGridView()
    Me.dgvFilterMail = New System.Windows.Forms.DataGridView()
    Me.pnlSearchMail = New System.Windows.Forms.Panel()
    Me.pnlSearch = New System.Windows.Forms.Panel()
    Me.TmrIncrease = New System.Windows.Forms.Timer(Me.components)
    Me.TmrDecrease = New System.Windows.Forms.Timer(Me.components)
    Me.lblLoading = New System.Windows.Forms.Label()
    Me.lblMore = New System.Windows.Forms.Label()
    Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
    Me.lblHideScrollbar = New System.Windows.Forms.Label()
    Me.lblCloseSearch = New System.Windows.Forms.Label()
    Me.lblSettings = New System.Windows.Forms.Label()
    Me.lblMailSent = New BELREDOR.Common.PillDropDownLabel()
    Me.lblSearchMail = New System.Windows.Forms.Label()
    Me.lblDeleteMail = New System.Windows.Forms.Label()
    Me.lblAddMail = New System.Windows.Forms.Label()
    Me.picBottomLoading = New System.Windows.Forms.PictureBox()
    Me.txtSearch = New BELREDOR.Common.FlatTextBox()
    Me.pnlTop.SuspendLayout()
    Me.tlpMail.SuspendLayout()
    Me.pnlMailbtn.SuspendLayout()
    Me.mnuMail.SuspendLayout()
    Me.mnuInboxMail.SuspendLayout()
    CType(Me.dgvMailInbox, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.dgvMailSent, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.dgvFilterMail, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.pnlSearchMail.SuspendLayout()
    Me.pnlSearch.SuspendLayout()
    CType(Me.picBottomLoading, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    'pnlTop
    Me.pnlTop.BackColor = System.Drawing.Color.White
    Me.pnlTop.Controls.Add(Me.tlpMail)
    Me.pnlTop.Controls.Add(Me.lblSettings)
    Me.pnlTop.Controls.Add(Me.pnlMailbtn)
    Me.pnlTop.Controls.Add(Me.lblSearchMail)
    Me.pnlTop.Controls.Add(Me.lblDeleteMail)
    Me.pnlTop.Controls.Add(Me.lblAddMail)
    Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
    Me.pnlTop.Location = New System.Drawing.Point(0, 0)
    Me.pnlTop.MaximumSize = New System.Drawing.Size(0, 28)
    Me.pnlTop.Name = "pnlTop"
    Me.pnlTop.Size = New System.Drawing.Size(336, 26)
    Me.pnlTop.TabIndex = 7
    'tlpMail
    Me.tlpMail.AutoSize = True
    Me.tlpMail.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
    Me.tlpMail.ColumnCount = 1
    Me.tlpMail.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.tlpMail.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.tlpMail.Controls.Add(Me.lblMail1, 0, 0)
    Me.tlpMail.Dock = System.Windows.Forms.DockStyle.Right
    Me.tlpMail.Location = New System.Drawing.Point(265, 0)
    Me.tlpMail.Name = "tlpMail"
    Me.tlpMail.RowCount = 1
    Me.tlpMail.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.tlpMail.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.tlpMail.Size = New System.Drawing.Size(46, 26)
    Me.tlpMail.TabIndex = 10
    'lblMail1
    Me.lblMail1.AutoEllipsis = True
    Me.lblMail1.AutoSize = True
    Me.lblMail1.BackColor = System.Drawing.Color.Transparent
    Me.lblMail1.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblMail1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(159, Byte), Integer), CType(CType(213, Byte), Integer))
    Me.lblMail1.Location = New System.Drawing.Point(3, 0)
    Me.lblMail1.Name = "lblMail1"
    Me.lblMail1.Padding = New System.Windows.Forms.Padding(5, 5, 0, 5)
    Me.lblMail1.Size = New System.Drawing.Size(40, 26)
    Me.lblMail1.TabIndex = 7
    Me.lblMail1.Text = "Mail"
    Me.lblMail1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    'pnlMailbtn
    Me.pnlMailbtn.Controls.Add(Me.lblMailSent)
    Me.pnlMailbtn.Dock = System.Windows.Forms.DockStyle.Left
    Me.pnlMailbtn.Location = New System.Drawing.Point(73, 0)
    Me.pnlMailbtn.Name = "pnlMailbtn"
    Me.pnlMailbtn.Padding = New System.Windows.Forms.Padding(0)
    Me.pnlMailbtn.Size = New System.Drawing.Size(80, 26)
    Me.pnlMailbtn.TabIndex = 6
    'mnuMail
    Me.mnuMail.ImageScalingSize = New System.Drawing.Size(20, 20)
    Me.mnuMail.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNewMail, Me.mnuViewMail, Me.mnuDeleteMail, Me.ToolStripSeparator2, Me.mnuPrintMail, Me.mnuReplymail, Me.mnuReplyAllMail, Me.mnuForwardMail, Me.ToolStripSeparator1, Me.mnuSelectAll, Me.mnuOpeninnewtab})
    Me.mnuMail.Name = "mnuReminder"
    Me.mnuMail.Size = New System.Drawing.Size(163, 214)
    'mnuNewMail
    Me.mnuNewMail.Name = "mnuNewMail"
    Me.mnuNewMail.Size = New System.Drawing.Size(162, 22)
    Me.mnuNewMail.Text = "New Mail"
    'mnuViewMail
    Me.mnuViewMail.Name = "mnuViewMail"
    Me.mnuViewMail.Size = New System.Drawing.Size(162, 22)
    Me.mnuViewMail.Text = "View Mail"
    'mnuDeleteMail
    Me.mnuDeleteMail.Name = "mnuDeleteMail"
    Me.mnuDeleteMail.Size = New System.Drawing.Size(162, 22)
    Me.mnuDeleteMail.Text = "Delete Mail"
    'ToolStripSeparator2
    Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
    Me.ToolStripSeparator2.Size = New System.Drawing.Size(159, 6)
    'mnuPrintMail
    Me.mnuPrintMail.Name = "mnuPrintMail"
    Me.mnuPrintMail.Size = New System.Drawing.Size(162, 22)
    Me.mnuPrintMail.Text = "Print Mail"
    'mnuReplymail
    Me.mnuReplymail.Name = "mnuReplymail"
    Me.mnuReplymail.Size = New System.Drawing.Size(162, 22)
    Me.mnuReplymail.Text = "Reply Mail"
    'mnuReplyAllMail
    Me.mnuReplyAllMail.Name = "mnuReplyAllMail"
    Me.mnuReplyAllMail.Size = New System.Drawing.Size(162, 22)
    Me.mnuReplyAllMail.Text = "Reply All Mail"
    'mnuForwardMail
    Me.mnuForwardMail.Name = "mnuForwardMail"
    Me.mnuForwardMail.Size = New System.Drawing.Size(162, 22)
    Me.mnuForwardMail.Text = "Forward Mail"
    'ToolStripSeparator1
    Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
    Me.ToolStripSeparator1.Size = New System.Drawing.Size(159, 6)
    'mnuSelectAll
    Me.mnuSelectAll.Name = "mnuSelectAll"
    Me.mnuSelectAll.Size = New System.Drawing.Size(162, 22)
    Me.mnuSelectAll.Text = "Select All"
    'mnuOpeninnewtab
    Me.mnuOpeninnewtab.Name = "mnuOpeninnewtab"
    Me.mnuOpeninnewtab.Size = New System.Drawing.Size(162, 22)
    Me.mnuOpeninnewtab.Text = "Open In new Tab"
    'mnuInboxMail
    Me.mnuInboxMail.ImageScalingSize = New System.Drawing.Size(20, 20)
    Me.mnuInboxMail.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuInbox, Me.mnuSent})
    Me.mnuInboxMail.Name = "mnuInboxMail"
    Me.mnuInboxMail.ShowCheckMargin = True
    Me.mnuInboxMail.ShowImageMargin = False
    Me.mnuInboxMail.Size = New System.Drawing.Size(105, 48)
    'mnuInbox
    Me.mnuInbox.CheckOnClick = True
    Me.mnuInbox.Name = "mnuInbox"
    Me.mnuInbox.Size = New System.Drawing.Size(104, 22)
    Me.mnuInbox.Text = "Inbox"
    'mnuSent
    Me.mnuSent.CheckOnClick = True
    Me.mnuSent.Name = "mnuSent"
    Me.mnuSent.Size = New System.Drawing.Size(104, 22)
    Me.mnuSent.Text = "Sent"
    'dgvMailInbox
    Me.dgvMailInbox.AllowUserToResizeColumns = False
    Me.dgvMailInbox.AllowUserToResizeRows = False
    Me.dgvMailInbox.BackgroundColor = System.Drawing.Color.White
    Me.dgvMailInbox.BorderStyle = System.Windows.Forms.BorderStyle.None
    Me.dgvMailInbox.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
    Me.dgvMailInbox.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
    Me.dgvMailInbox.ColumnHeadersVisible = False
    Me.dgvMailInbox.Dock = System.Windows.Forms.DockStyle.Fill
    Me.dgvMailInbox.GridColor = System.Drawing.Color.White
    Me.dgvMailInbox.Location = New System.Drawing.Point(0, 62)
    Me.dgvMailInbox.Margin = New System.Windows.Forms.Padding(10, 10, 30, 10)
    Me.dgvMailInbox.Name = "dgvMailInbox"
    Me.dgvMailInbox.RowHeadersVisible = False
    Me.dgvMailInbox.RowTemplate.Height = ROW_HEIGHT
    Me.dgvMailInbox.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
    Me.dgvMailInbox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    Me.dgvMailInbox.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
    Me.dgvMailInbox.Size = New System.Drawing.Size(336, 240)
    Me.dgvMailInbox.TabIndex = 9
    Me.dgvMailInbox.Tag = """M"""
    'dgvMailSent
    Me.dgvMailSent.AllowUserToResizeColumns = False
    Me.dgvMailSent.AllowUserToResizeRows = False
    Me.dgvMailSent.BackgroundColor = System.Drawing.Color.White
    Me.dgvMailSent.BorderStyle = System.Windows.Forms.BorderStyle.None
    Me.dgvMailSent.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
    Me.dgvMailSent.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
    Me.dgvMailSent.ColumnHeadersVisible = False
    Me.dgvMailSent.Dock = System.Windows.Forms.DockStyle.Fill
    Me.dgvMailSent.GridColor = System.Drawing.Color.LightGray
    Me.dgvMailSent.Location = New System.Drawing.Point(0, 62)
    Me.dgvMailSent.Name = "dgvMailSent"
    Me.dgvMailSent.RowHeadersVisible = False
    Me.dgvMailSent.RowTemplate.Height = ROW_HEIGHT
    Me.dgvMailSent.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
    Me.dgvMailSent.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    Me.dgvMailSent.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
    Me.dgvMailSent.Size = New System.Drawing.Size(336, 240)
    Me.dgvMailSent.TabIndex = 10
    Me.dgvMailSent.Tag = """M"""
    Me.dgvMailSent.Visible = False
    'dgvFilterMail
    Me.dgvFilterMail.AllowUserToResizeColumns = False
    Me.dgvFilterMail.AllowUserToResizeRows = False
    Me.dgvFilterMail.BackgroundColor = System.Drawing.Color.White
    Me.dgvFilterMail.BorderStyle = System.Windows.Forms.BorderStyle.None
    Me.dgvFilterMail.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
    Me.dgvFilterMail.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
    Me.dgvFilterMail.ColumnHeadersVisible = False
    Me.dgvFilterMail.Dock = System.Windows.Forms.DockStyle.Fill
    Me.dgvFilterMail.GridColor = System.Drawing.Color.White
    Me.dgvFilterMail.Location = New System.Drawing.Point(0, 62)
    Me.dgvFilterMail.Margin = New System.Windows.Forms.Padding(10, 10, 30, 10)
    Me.dgvFilterMail.Name = "dgvFilterMail"
    Me.dgvFilterMail.RowHeadersVisible = False
    Me.dgvFilterMail.RowTemplate.Height = ROW_HEIGHT
    Me.dgvFilterMail.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
    Me.dgvFilterMail.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    Me.dgvFilterMail.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
    Me.dgvFilterMail.Size = New System.Drawing.Size(336, 240)
    Me.dgvFilterMail.TabIndex = 11
    Me.dgvFilterMail.Tag = """M"""
    Me.dgvFilterMail.Visible = False
    'pnlSearchMail
    Me.pnlSearchMail.BackColor = System.Drawing.Color.White
    Me.pnlSearchMail.Controls.Add(Me.pnlSearch)
    Me.pnlSearchMail.Dock = System.Windows.Forms.DockStyle.Top
    Me.pnlSearchMail.Location = New System.Drawing.Point(0, 26)
    Me.pnlSearchMail.Name = "pnlSearchMail"
    Me.pnlSearchMail.Padding = New System.Windows.Forms.Padding(8)
    Me.pnlSearchMail.Size = New System.Drawing.Size(336, AVATAR_SIZE)
    Me.pnlSearchMail.TabIndex = 10
    'pnlSearch
    Me.pnlSearch.AutoSize = True
    Me.pnlSearch.BackColor = System.Drawing.Color.LightGray
    Me.pnlSearch.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
    Me.pnlSearch.Controls.Add(Me.txtSearch)
    Me.pnlSearch.Controls.Add(Me.lblCloseSearch)
    Me.pnlSearch.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlSearch.Location = New System.Drawing.Point(8, 8)
    Me.pnlSearch.Margin = New System.Windows.Forms.Padding(2)
    Me.pnlSearch.Name = "pnlSearch"
    Me.pnlSearch.Padding = New System.Windows.Forms.Padding(1)
    Me.pnlSearch.Size = New System.Drawing.Size(320, 20)
    Me.pnlSearch.TabIndex = 2
    'TmrIncrease
    Me.TmrIncrease.Interval = 50
    'TmrDecrease
    Me.TmrDecrease.Interval = 50
    'lblLoading
    Me.lblLoading.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.lblLoading.AutoSize = True
    Me.lblLoading.BackColor = System.Drawing.Color.White
    Me.lblLoading.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblLoading.ForeColor = System.Drawing.SystemColors.ControlDarkDark
    Me.lblLoading.Location = New System.Drawing.Point(260, 285)
    Me.lblLoading.Name = "lblLoading"
    Me.lblLoading.Size = New System.Drawing.Size(58, 13)
    Me.lblLoading.TabIndex = CARD_INSET_RIGHT
    Me.lblLoading.Text = "Loading..."
    Me.lblLoading.Visible = False
    'lblMore
    Me.lblMore.Anchor = System.Windows.Forms.AnchorStyles.Bottom
    Me.lblMore.AutoSize = True
    Me.lblMore.BackColor = System.Drawing.Color.Transparent
    Me.lblMore.Cursor = System.Windows.Forms.Cursors.Hand
    Me.lblMore.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblMore.ForeColor = System.Drawing.SystemColors.ControlDarkDark
    Me.lblMore.Image = My.Resources.Resources.more
    Me.lblMore.Location = New System.Drawing.Point(157, 280)
    Me.lblMore.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
    Me.lblMore.Name = "lblMore"
    Me.lblMore.Size = New System.Drawing.Size(22, 15)
    Me.lblMore.TabIndex = 17
    Me.lblMore.Text = "     "
    Me.ToolTip1.SetToolTip(Me.lblMore, "Load More Mails")
    Me.lblMore.Visible = False
    'lblHideScrollbar
    Me.lblHideScrollbar.BackColor = System.Drawing.Color.White
    Me.lblHideScrollbar.Dock = System.Windows.Forms.DockStyle.Right
    Me.lblHideScrollbar.Location = New System.Drawing.Point(319, 62)
    Me.lblHideScrollbar.Name = "lblHideScrollbar"
    Me.lblHideScrollbar.Size = New System.Drawing.Size(17, 240)
    Me.lblHideScrollbar.TabIndex = 18
    Me.lblHideScrollbar.Visible = False
    'lblCloseSearch
    Me.lblCloseSearch.BackColor = System.Drawing.Color.White
    Me.lblCloseSearch.Dock = System.Windows.Forms.DockStyle.Right
    Me.lblCloseSearch.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblCloseSearch.Image = My.Resources.Resources.closegc
    Me.lblCloseSearch.Location = New System.Drawing.Point(298, 1)
    Me.lblCloseSearch.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.lblCloseSearch.Name = "lblCloseSearch"
    Me.lblCloseSearch.Size = New System.Drawing.Size(21, 18)
    Me.lblCloseSearch.TabIndex = 7
    Me.lblCloseSearch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.lblCloseSearch.Visible = False
    'lblSettings
    Me.lblSettings.Cursor = System.Windows.Forms.Cursors.Hand
    Me.lblSettings.Dock = System.Windows.Forms.DockStyle.Right
    Me.lblSettings.Image = My.Resources.Resources.dot_v
    Me.lblSettings.Location = New System.Drawing.Point(311, 0)
    Me.lblSettings.Margin = New System.Windows.Forms.Padding(0)
    Me.lblSettings.Name = "lblSettings"
    Me.lblSettings.Size = New System.Drawing.Size(25, 26)
    Me.lblSettings.TabIndex = 9
    'lblMailSent
    Me.lblMailSent.AutoEllipsis = True
    Me.lblMailSent.BackColor = System.Drawing.Color.Transparent
    Me.lblMailSent.Cursor = System.Windows.Forms.Cursors.Hand
    Me.lblMailSent.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblMailSent.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblMailSent.ForeColor = System.Drawing.Color.White
    Me.lblMailSent.Image = My.Resources.Resources.inbox_arrow
    Me.lblMailSent.Location = New System.Drawing.Point(0, 0)
    Me.lblMailSent.Name = "lblMailSent"
    Me.lblMailSent.Padding = New System.Windows.Forms.Padding(0)
    Me.lblMailSent.PillColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(204, Byte), Integer))
    Me.lblMailSent.Size = New System.Drawing.Size(80, 26)
    Me.lblMailSent.TabIndex = 9
    Me.lblMailSent.Text = "Inbox"
    'lblSearchMail
    Me.lblSearchMail.Cursor = System.Windows.Forms.Cursors.Hand
    Me.lblSearchMail.Dock = System.Windows.Forms.DockStyle.Left
    Me.lblSearchMail.Image = My.Resources.Resources.search2
    Me.lblSearchMail.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.lblSearchMail.Location = New System.Drawing.Point(47, 0)
    Me.lblSearchMail.Name = "lblSearchMail"
    Me.lblSearchMail.Padding = New System.Windows.Forms.Padding(1, 0, 2, 0)
    Me.lblSearchMail.Size = New System.Drawing.Size(26, 26)
    Me.lblSearchMail.TabIndex = 5
    'lblDeleteMail
    Me.lblDeleteMail.Cursor = System.Windows.Forms.Cursors.Hand
    Me.lblDeleteMail.Dock = System.Windows.Forms.DockStyle.Left
    Me.lblDeleteMail.Image = My.Resources.Resources.delete2
    Me.lblDeleteMail.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.lblDeleteMail.Location = New System.Drawing.Point(25, 0)
    Me.lblDeleteMail.Name = "lblDeleteMail"
    Me.lblDeleteMail.Size = New System.Drawing.Size(22, 26)
    Me.lblDeleteMail.TabIndex = 5
    'lblAddMail
    Me.lblAddMail.Cursor = System.Windows.Forms.Cursors.Hand
    Me.lblAddMail.Dock = System.Windows.Forms.DockStyle.Left
    Me.lblAddMail.Image = My.Resources.Resources.add2
    Me.lblAddMail.Location = New System.Drawing.Point(0, 0)
    Me.lblAddMail.Name = "lblAddMail"
    Me.lblAddMail.Size = New System.Drawing.Size(25, 26)
    Me.lblAddMail.TabIndex = 0
    'picBottomLoading
    Me.picBottomLoading.Anchor = System.Windows.Forms.AnchorStyles.Bottom
    Me.picBottomLoading.Image = My.Resources.Resources.dots_loading
    Me.picBottomLoading.Location = New System.Drawing.Point(156, 278)
    Me.picBottomLoading.Name = "picBottomLoading"
    Me.picBottomLoading.Size = New System.Drawing.Size(24, 24)
    Me.picBottomLoading.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
    Me.picBottomLoading.TabIndex = 26
    Me.picBottomLoading.TabStop = False
    Me.picBottomLoading.Visible = False
    'txtSearch
    Me.txtSearch.BackColor = System.Drawing.Color.White
    Me.txtSearch.Dock = System.Windows.Forms.DockStyle.Fill
    Me.txtSearch.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
    Me.txtSearch.Location = New System.Drawing.Point(1, 1)
    Me.txtSearch.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
    Me.txtSearch.Name = "txtSearch"
    Me.txtSearch.Padding = New System.Windows.Forms.Padding(1)
    Me.txtSearch.ReadOnly = False
    Me.txtSearch.Size = New System.Drawing.Size(297, 18)
    Me.txtSearch.TabIndex = 8
    Me.txtSearch.WaterMarkText = ""
    'frmMail
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
    Me.ClientSize = New System.Drawing.Size(336, 302)
    Me.Controls.Add(Me.picBottomLoading)
    Me.Controls.Add(Me.lblHideScrollbar)
    Me.Controls.Add(Me.lblMore)
    Me.Controls.Add(Me.lblLoading)
    Me.Controls.Add(Me.dgvMailSent)
    Me.Controls.Add(Me.dgvMailInbox)
    Me.Controls.Add(Me.dgvFilterMail)
    Me.Controls.Add(Me.pnlSearchMail)
    Me.Controls.Add(Me.pnlTop)
    Me.Margin = New System.Windows.Forms.Padding(4)
    Me.Name = "frmMail"
    Me.Text = "frmMail"
    Me.pnlTop.ResumeLayout(False)
    Me.pnlTop.PerformLayout()
    Me.tlpMail.ResumeLayout(False)
    Me.tlpMail.PerformLayout()
    Me.pnlMailbtn.ResumeLayout(False)
    Me.mnuMail.ResumeLayout(False)
    Me.mnuInboxMail.ResumeLayout(False)
    CType(Me.dgvMailInbox, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.dgvMailSent, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.dgvFilterMail, System.ComponentModel.ISupportInitialize).EndInit()
    Me.pnlSearchMail.ResumeLayout(False)
    Me.pnlSearchMail.PerformLayout()
    Me.pnlSearch.ResumeLayout(False)
    CType(Me.picBottomLoading, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)
    Me.PerformLayout()

End Sub

    Friend WithEvents lblSearchMail As System.Windows.Forms.Label
    Friend WithEvents lblDeleteMail As System.Windows.Forms.Label
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents lblAddMail As System.Windows.Forms.Label
    Friend WithEvents mnuMail As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuNewMail As System.Windows.Forms.ToolStripMenuItem
End Class
