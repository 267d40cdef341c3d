Partial Class TicketList
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.dgvTicket = New System.Windows.Forms.DataGridView()
        Me.lblNoTicket = New System.Windows.Forms.Label()
        Me.lblPending = New System.Windows.Forms.Label()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.flpDeskTab = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblOpen = New System.Windows.Forms.Label()
        Me.lblMentions = New System.Windows.Forms.Label()
        Me.lblClosed = New System.Windows.Forms.Label()
        Me.lblSpam = New System.Windows.Forms.Label()
        Me.lblTrash = New System.Windows.Forms.Label()
        Me.PnlDeskTop = New System.Windows.Forms.Panel()
        Me.flpDeskIconTab = New System.Windows.Forms.FlowLayoutPanel()
        Me.himgOpen = New BELREDOR.Desk.HeaderImage()
        Me.himgProgress = New BELREDOR.Desk.HeaderImage()
        Me.himgPending = New BELREDOR.Desk.HeaderImage()
        Me.lblMoreTabs = New System.Windows.Forms.Label()
        Me.lblLeftArrow = New System.Windows.Forms.Label()
        Me.lblRightArrow = New System.Windows.Forms.Label()
        Me.PnlDesk = New System.Windows.Forms.Panel()
        Me.TicketToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblSearchMail = New System.Windows.Forms.Label()
        Me.lblTicketHistory = New System.Windows.Forms.Label()
        Me.lblTicketHistoryBack = New System.Windows.Forms.Label()
        Me.dgvoperators = New System.Windows.Forms.DataGridView()
        Me.lblMore = New System.Windows.Forms.Label()
        Me.lblSearching = New System.Windows.Forms.Label()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.mnuDesk = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuNewTicket = New System.Windows.Forms.ToolStripMenuItem()
        Me.tssNewTicketSep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSignout = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlTicketbtn = New System.Windows.Forms.Panel()
        Me.lblDepartment = New BELREDOR.Common.PillDropDownLabel()
        Me.lblSettings = New System.Windows.Forms.Label()
        Me.lblSubTitle = New System.Windows.Forms.Label()
        Me.mnuDepartments = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMyTickets = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlSearchTicket = New System.Windows.Forms.Panel()
        Me.pnlSearch = New System.Windows.Forms.Panel()
        Me.txtSearch = New FlatTextBox()
        Me.lblCloseSearch = New System.Windows.Forms.Label()
        Me.TmrIncrease = New System.Windows.Forms.Timer(Me.components)
        Me.TmrDecrease = New System.Windows.Forms.Timer(Me.components)
        Me.dgvFilterTicket = New System.Windows.Forms.DataGridView()
        Me.TmrSearch = New System.Windows.Forms.Timer(Me.components)
        Me.mnuTicket = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOpenInNewTab = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenInBrowser = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNewTicketInList = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsepOpenTab = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.ttsRefreshSep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTicketSignin = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTicketSignout = New System.Windows.Forms.ToolStripMenuItem()
        Me.picLoading = New System.Windows.Forms.PictureBox()
        Me.mnuTabs = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuProgress = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPending = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMentions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClosed = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSpam = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTrash = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblHideScrollbar = New System.Windows.Forms.Label()
        Me.pnlGridContainer = New System.Windows.Forms.Panel()
        Me.pnlTicketSearchBox = New System.Windows.Forms.Panel()
        Me.lblConnectionStatus = New System.Windows.Forms.Label()
        Me.picBottomLoading = New System.Windows.Forms.PictureBox()
        CType(Me.dgvTicket, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.flpDeskTab.SuspendLayout()
        Me.PnlDeskTop.SuspendLayout()
        Me.flpDeskIconTab.SuspendLayout()
        CType(Me.dgvoperators, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlTop.SuspendLayout()
        Me.mnuDesk.SuspendLayout()
        Me.pnlTicketbtn.SuspendLayout()
        Me.mnuDepartments.SuspendLayout()
        Me.pnlSearchTicket.SuspendLayout()
        Me.pnlSearch.SuspendLayout()
        CType(Me.dgvFilterTicket, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuTicket.SuspendLayout()
        CType(Me.picLoading, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuTabs.SuspendLayout()
        Me.pnlGridContainer.SuspendLayout()
        CType(Me.picBottomLoading, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvTicket
        '
        Me.dgvTicket.AllowDrop = True
        Me.dgvTicket.AllowUserToAddRows = False
        Me.dgvTicket.AllowUserToResizeColumns = False
        Me.dgvTicket.AllowUserToResizeRows = False
        Me.dgvTicket.BackgroundColor = System.Drawing.Color.White
        Me.dgvTicket.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvTicket.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvTicket.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvTicket.ColumnHeadersVisible = False
        Me.dgvTicket.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvTicket.GridColor = System.Drawing.Color.White
        Me.dgvTicket.Location = New System.Drawing.Point(0, 0)
        Me.dgvTicket.MultiSelect = False
        Me.dgvTicket.Name = "dgvTicket"
        Me.dgvTicket.RowHeadersVisible = False
        Me.dgvTicket.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvTicket.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvTicket.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvTicket.Size = New System.Drawing.Size(750, 172)
        Me.dgvTicket.TabIndex = 7
        Me.dgvTicket.Tag = "U"
        '
        'lblNoTicket
        '
        Me.lblNoTicket.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblNoTicket.Font = New System.Drawing.Font(DEFAULT_FONT, 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNoTicket.ForeColor = System.Drawing.SystemColors.GrayText
        Me.lblNoTicket.Location = New System.Drawing.Point(0, 103)
        Me.lblNoTicket.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblNoTicket.Name = "lblNoTicket"
        Me.lblNoTicket.Padding = New System.Windows.Forms.Padding(10, 6, 7, 0)
        Me.lblNoTicket.Size = New System.Drawing.Size(750, 46)
        Me.lblNoTicket.TabIndex = 8
        Me.lblNoTicket.Text = "Empty !"
        Me.lblNoTicket.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblNoTicket.Visible = False
        '
        'lblPending
        '
        Me.lblPending.AutoSize = True
        Me.lblPending.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblPending.Font = New System.Drawing.Font(DEFAULT_FONT, 9.75!)
        Me.lblPending.ForeColor = System.Drawing.Color.Gray
        Me.lblPending.Location = New System.Drawing.Point(141, 0)
        Me.lblPending.MinimumSize = New System.Drawing.Size(55, 20)
        Me.lblPending.Name = "lblPending"
        Me.lblPending.Padding = New System.Windows.Forms.Padding(8, 0, 8, 3)
        Me.lblPending.Size = New System.Drawing.Size(71, 20)
        Me.lblPending.TabIndex = 1
        Me.lblPending.Text = "Pending"
        Me.lblPending.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblProgress
        '
        Me.lblProgress.AutoSize = True
        Me.lblProgress.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblProgress.Font = New System.Drawing.Font(DEFAULT_FONT, 9.75!)
        Me.lblProgress.ForeColor = System.Drawing.Color.Gray
        Me.lblProgress.Location = New System.Drawing.Point(62, 0)
        Me.lblProgress.Margin = New System.Windows.Forms.Padding(0)
        Me.lblProgress.MinimumSize = New System.Drawing.Size(60, 20)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Padding = New System.Windows.Forms.Padding(8, 0, 8, 3)
        Me.lblProgress.Size = New System.Drawing.Size(76, 20)
        Me.lblProgress.TabIndex = 1
        Me.lblProgress.Text = "Progress"
        Me.lblProgress.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'flpDeskTab
        '
        Me.flpDeskTab.BackColor = System.Drawing.Color.White
        Me.flpDeskTab.Controls.Add(Me.lblOpen)
        Me.flpDeskTab.Controls.Add(Me.lblProgress)
        Me.flpDeskTab.Controls.Add(Me.lblPending)
        Me.flpDeskTab.Controls.Add(Me.lblMentions)
        Me.flpDeskTab.Controls.Add(Me.lblClosed)
        Me.flpDeskTab.Controls.Add(Me.lblSpam)
        Me.flpDeskTab.Controls.Add(Me.lblTrash)
        Me.flpDeskTab.Dock = System.Windows.Forms.DockStyle.Fill
        Me.flpDeskTab.Location = New System.Drawing.Point(0, 10)
        Me.flpDeskTab.Margin = New System.Windows.Forms.Padding(0)
        Me.flpDeskTab.Name = "flpDeskTab"
        Me.flpDeskTab.Size = New System.Drawing.Size(588, 25)
        Me.flpDeskTab.TabIndex = 9
        Me.flpDeskTab.WrapContents = False
        '
        'lblOpen
        '
        Me.lblOpen.AutoSize = True
        Me.lblOpen.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblOpen.Font = New System.Drawing.Font(DEFAULT_FONT, 9.75!)
        Me.lblOpen.ForeColor = System.Drawing.Color.Gray
        Me.lblOpen.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblOpen.Location = New System.Drawing.Point(3, 0)
        Me.lblOpen.Name = "lblOpen"
        Me.lblOpen.Padding = New System.Windows.Forms.Padding(8, 0, 8, 3)
        Me.lblOpen.Size = New System.Drawing.Size(56, 20)
        Me.lblOpen.TabIndex = 0
        Me.lblOpen.Text = "Open"
        Me.lblOpen.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblMentions
        '
        Me.lblMentions.AutoSize = True
        Me.lblMentions.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblMentions.Font = New System.Drawing.Font(DEFAULT_FONT, 9.75!)
        Me.lblMentions.ForeColor = System.Drawing.Color.Gray
        Me.lblMentions.Location = New System.Drawing.Point(218, 0)
        Me.lblMentions.MinimumSize = New System.Drawing.Size(73, 20)
        Me.lblMentions.Name = "lblMentions"
        Me.lblMentions.Padding = New System.Windows.Forms.Padding(8, 0, 8, 3)
        Me.lblMentions.Size = New System.Drawing.Size(89, 20)
        Me.lblMentions.TabIndex = 1
        Me.lblMentions.Text = "@mentions"
        Me.lblMentions.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblClosed
        '
        Me.lblClosed.AutoSize = True
        Me.lblClosed.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblClosed.Font = New System.Drawing.Font(DEFAULT_FONT, 9.75!)
        Me.lblClosed.ForeColor = System.Drawing.Color.Gray
        Me.lblClosed.Location = New System.Drawing.Point(313, 0)
        Me.lblClosed.MinimumSize = New System.Drawing.Size(48, 20)
        Me.lblClosed.Name = "lblClosed"
        Me.lblClosed.Padding = New System.Windows.Forms.Padding(8, 0, 8, 3)
        Me.lblClosed.Size = New System.Drawing.Size(64, 20)
        Me.lblClosed.TabIndex = 1
        Me.lblClosed.Text = "Closed"
        Me.lblClosed.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblSpam
        '
        Me.lblSpam.AutoSize = True
        Me.lblSpam.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSpam.Font = New System.Drawing.Font(DEFAULT_FONT, 9.75!)
        Me.lblSpam.ForeColor = System.Drawing.Color.Gray
        Me.lblSpam.Location = New System.Drawing.Point(383, 0)
        Me.lblSpam.MinimumSize = New System.Drawing.Size(41, 20)
        Me.lblSpam.Name = "lblSpam"
        Me.lblSpam.Padding = New System.Windows.Forms.Padding(8, 0, 8, 3)
        Me.lblSpam.Size = New System.Drawing.Size(57, 20)
        Me.lblSpam.TabIndex = 1
        Me.lblSpam.Text = "Spam"
        Me.lblSpam.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblTrash
        '
        Me.lblTrash.AutoSize = True
        Me.lblTrash.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblTrash.Font = New System.Drawing.Font(DEFAULT_FONT, 9.75!)
        Me.lblTrash.ForeColor = System.Drawing.Color.Gray
        Me.lblTrash.Location = New System.Drawing.Point(446, 0)
        Me.lblTrash.MinimumSize = New System.Drawing.Size(39, 20)
        Me.lblTrash.Name = "lblTrash"
        Me.lblTrash.Padding = New System.Windows.Forms.Padding(8, 0, 8, 3)
        Me.lblTrash.Size = New System.Drawing.Size(55, 20)
        Me.lblTrash.TabIndex = 1
        Me.lblTrash.Text = "Trash"
        Me.lblTrash.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'PnlDeskTop
        '
        Me.PnlDeskTop.Controls.Add(Me.flpDeskTab)
        Me.PnlDeskTop.Controls.Add(Me.flpDeskIconTab)
        Me.PnlDeskTop.Controls.Add(Me.lblMoreTabs)
        Me.PnlDeskTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.PnlDeskTop.Location = New System.Drawing.Point(0, 62)
        Me.PnlDeskTop.Name = "PnlDeskTop"
        Me.PnlDeskTop.Padding = New System.Windows.Forms.Padding(0, 10, 0, 6)
        Me.PnlDeskTop.Size = New System.Drawing.Size(750, 41)
        Me.PnlDeskTop.TabIndex = 9
        '
        'flpDeskIconTab
        '
        Me.flpDeskIconTab.Controls.Add(Me.himgOpen)
        Me.flpDeskIconTab.Controls.Add(Me.himgProgress)
        Me.flpDeskIconTab.Controls.Add(Me.himgPending)
        Me.flpDeskIconTab.Dock = System.Windows.Forms.DockStyle.Right
        Me.flpDeskIconTab.Location = New System.Drawing.Point(588, 10)
        Me.flpDeskIconTab.Name = "flpDeskIconTab"
        Me.flpDeskIconTab.Size = New System.Drawing.Size(141, 25)
        Me.flpDeskIconTab.TabIndex = 13
        '
        'himgOpen
        '
        Me.himgOpen.AutoSize = True
        Me.himgOpen.BackColor = System.Drawing.Color.White
        Me.himgOpen.Cursor = System.Windows.Forms.Cursors.Hand
        Me.himgOpen.Location = New System.Drawing.Point(4, 5)
        Me.himgOpen.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.himgOpen.Name = "himgOpen"
        Me.himgOpen.Padding = New System.Windows.Forms.Padding(10, 0, 10, 3)
        Me.himgOpen.Size = New System.Drawing.Size(36, 22)
        Me.himgOpen.TabIndex = 0
        Me.TicketToolTip.SetToolTip(Me.himgOpen, "Open")
        '
        'himgProgress
        '
        Me.himgProgress.AutoSize = True
        Me.himgProgress.BackColor = System.Drawing.Color.White
        Me.himgProgress.Cursor = System.Windows.Forms.Cursors.Hand
        Me.himgProgress.Location = New System.Drawing.Point(48, 5)
        Me.himgProgress.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.himgProgress.Name = "himgProgress"
        Me.himgProgress.Padding = New System.Windows.Forms.Padding(10, 0, 10, 3)
        Me.himgProgress.Size = New System.Drawing.Size(36, 22)
        Me.himgProgress.TabIndex = 1
        Me.TicketToolTip.SetToolTip(Me.himgProgress, "Progress")
        '
        'himgPending
        '
        Me.himgPending.AutoSize = True
        Me.himgPending.BackColor = System.Drawing.Color.White
        Me.himgPending.Cursor = System.Windows.Forms.Cursors.Hand
        Me.himgPending.Location = New System.Drawing.Point(92, 5)
        Me.himgPending.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.himgPending.Name = "himgPending"
        Me.himgPending.Padding = New System.Windows.Forms.Padding(10, 0, 10, 3)
        Me.himgPending.Size = New System.Drawing.Size(36, 22)
        Me.himgPending.TabIndex = 2
        Me.TicketToolTip.SetToolTip(Me.himgPending, "Pending")
        '
        'lblMoreTabs
        '
        Me.lblMoreTabs.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblMoreTabs.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblMoreTabs.Font = New System.Drawing.Font(DEFAULT_FONT, 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMoreTabs.ForeColor = System.Drawing.Color.Gray
        Me.lblMoreTabs.Image = My.Resources.Resources.dot
        Me.lblMoreTabs.Location = New System.Drawing.Point(729, 10)
        Me.lblMoreTabs.Name = "lblMoreTabs"
        Me.lblMoreTabs.Padding = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.lblMoreTabs.Size = New System.Drawing.Size(21, 25)
        Me.lblMoreTabs.TabIndex = ROW_INSET_RIGHT
        Me.lblMoreTabs.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblMoreTabs.Visible = False
        '
        'lblLeftArrow
        '
        Me.lblLeftArrow.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblLeftArrow.Font = New System.Drawing.Font(DEFAULT_FONT, 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLeftArrow.ForeColor = System.Drawing.Color.Gray
        Me.lblLeftArrow.Location = New System.Drawing.Point(256, 0)
        Me.lblLeftArrow.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLeftArrow.Name = "lblLeftArrow"
        Me.lblLeftArrow.Padding = New System.Windows.Forms.Padding(0, 0, 0, 5)
        Me.lblLeftArrow.Size = New System.Drawing.Size(128, 37)
        Me.lblLeftArrow.TabIndex = 1
        Me.lblLeftArrow.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblRightArrow
        '
        Me.lblRightArrow.Location = New System.Drawing.Point(0, 0)
        Me.lblRightArrow.Name = "lblRightArrow"
        Me.lblRightArrow.Size = New System.Drawing.Size(100, 23)
        Me.lblRightArrow.TabIndex = 0
        '
        'PnlDesk
        '
        Me.PnlDesk.Dock = System.Windows.Forms.DockStyle.Top
        Me.PnlDesk.Location = New System.Drawing.Point(0, 0)
        Me.PnlDesk.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlDesk.Name = "PnlDesk"
        Me.PnlDesk.Padding = New System.Windows.Forms.Padding(0, 0, 0, 9)
        Me.PnlDesk.Size = New System.Drawing.Size(426, 46)
        Me.PnlDesk.TabIndex = 0
        '
        'lblSearchMail
        '
        Me.lblSearchMail.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSearchMail.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSearchMail.Image = My.Resources.Resources.search2
        Me.lblSearchMail.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblSearchMail.Location = New System.Drawing.Point(128, 0)
        Me.lblSearchMail.Name = "lblSearchMail"
        Me.lblSearchMail.Padding = New System.Windows.Forms.Padding(1, 0, 2, 0)
        Me.lblSearchMail.Size = New System.Drawing.Size(26, 23)
        Me.lblSearchMail.TabIndex = 5
        Me.TicketToolTip.SetToolTip(Me.lblSearchMail, "Search")
        '
        'lblTicketHistory
        '
        Me.lblTicketHistory.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblTicketHistory.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblTicketHistory.Image = My.Resources.Resources.ticket_history_light
        Me.lblTicketHistory.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.lblTicketHistory.Location = New System.Drawing.Point(646, 0)
        Me.lblTicketHistory.Name = "lblTicketHistory"
        Me.lblTicketHistory.Padding = New System.Windows.Forms.Padding(1, 0, 2, 0)
        Me.lblTicketHistory.Size = New System.Drawing.Size(26, 23)
        Me.lblTicketHistory.TabIndex = 9
        Me.TicketToolTip.SetToolTip(Me.lblTicketHistory, "Ticket History")
        '
        'lblTicketHistoryBack
        '
        Me.lblTicketHistoryBack.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblTicketHistoryBack.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblTicketHistoryBack.Image = My.Resources.Resources.arrow_back3
        Me.lblTicketHistoryBack.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblTicketHistoryBack.Location = New System.Drawing.Point(0, 0)
        Me.lblTicketHistoryBack.Name = "lblTicketHistoryBack"
        Me.lblTicketHistoryBack.Padding = New System.Windows.Forms.Padding(1, 0, 2, 0)
        Me.lblTicketHistoryBack.Size = New System.Drawing.Size(26, 23)
        Me.lblTicketHistoryBack.TabIndex = 10
        Me.TicketToolTip.SetToolTip(Me.lblTicketHistoryBack, "Search")
        Me.lblTicketHistoryBack.Visible = False
        '
        'dgvoperators
        '
        Me.dgvoperators.AllowDrop = True
        Me.dgvoperators.AllowUserToAddRows = False
        Me.dgvoperators.AllowUserToResizeColumns = False
        Me.dgvoperators.AllowUserToResizeRows = False
        Me.dgvoperators.BackgroundColor = System.Drawing.Color.White
        Me.dgvoperators.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvoperators.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvoperators.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvoperators.ColumnHeadersVisible = False
        DataGridViewCellStyle16.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle16.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle16.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle16.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle16.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle16.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle16.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvoperators.DefaultCellStyle = DataGridViewCellStyle16
        Me.dgvoperators.GridColor = System.Drawing.Color.White
        Me.dgvoperators.Location = New System.Drawing.Point(6, 102)
        Me.dgvoperators.MultiSelect = False
        Me.dgvoperators.Name = "dgvoperators"
        Me.dgvoperators.RowHeadersVisible = False
        Me.dgvoperators.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvoperators.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvoperators.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvoperators.Size = New System.Drawing.Size(113, 144)
        Me.dgvoperators.TabIndex = 10
        Me.dgvoperators.Tag = "U"
        Me.dgvoperators.Visible = False
        '
        'lblMore
        '
        Me.lblMore.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.lblMore.AutoSize = True
        Me.lblMore.BackColor = System.Drawing.Color.Transparent
        Me.lblMore.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblMore.Font = New System.Drawing.Font(DEFAULT_FONT, 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMore.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblMore.Image = My.Resources.Resources.more2_18
        Me.lblMore.Location = New System.Drawing.Point(351, 299)
        Me.lblMore.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.lblMore.Name = "lblMore"
        Me.lblMore.Size = New System.Drawing.Size(22, 15)
        Me.lblMore.TabIndex = 19
        Me.lblMore.Text = "     "
        Me.lblMore.Visible = False
        '
        'lblSearching
        '
        Me.lblSearching.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSearching.AutoSize = True
        Me.lblSearching.BackColor = System.Drawing.Color.White
        Me.lblSearching.Font = New System.Drawing.Font(DEFAULT_FONT, 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSearching.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblSearching.Location = New System.Drawing.Point(684, 304)
        Me.lblSearching.Name = "lblSearching"
        Me.lblSearching.Size = New System.Drawing.Size(67, 13)
        Me.lblSearching.TabIndex = 18
        Me.lblSearching.Text = "Searching..."
        Me.lblSearching.Visible = False
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.White
        Me.pnlTop.Controls.Add(Me.lblTicketHistory)
        Me.pnlTop.Controls.Add(Me.lblTitle)
        Me.pnlTop.Controls.Add(Me.pnlTicketbtn)
        Me.pnlTop.Controls.Add(Me.lblSearchMail)
        Me.pnlTop.Controls.Add(Me.lblSettings)
        Me.pnlTop.Controls.Add(Me.lblSubTitle)
        Me.pnlTop.Controls.Add(Me.lblTicketHistoryBack)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.MaximumSize = New System.Drawing.Size(0, 32)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.pnlTop.Size = New System.Drawing.Size(750, 30)
        Me.pnlTop.TabIndex = 20
        '
        'lblTitle
        '
        Me.lblTitle.AutoEllipsis = True
        Me.lblTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblTitle.ContextMenuStrip = Me.mnuDesk
        Me.lblTitle.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblTitle.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(159, Byte), Integer), CType(CType(213, Byte), Integer))
        Me.lblTitle.Location = New System.Drawing.Point(672, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(53, 23)
        Me.lblTitle.TabIndex = 7
        Me.lblTitle.Text = "Desk"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'mnuDesk
        '
        Me.mnuDesk.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuDesk.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNewTicket, Me.tssNewTicketSep, Me.mnuSignout})
        Me.mnuDesk.Name = "mnuInboxMail"
        Me.mnuDesk.ShowImageMargin = False
        Me.mnuDesk.Size = New System.Drawing.Size(108, 54)
        '
        'mnuNewTicket
        '
        Me.mnuNewTicket.Name = "mnuNewTicket"
        Me.mnuNewTicket.Size = New System.Drawing.Size(107, 22)
        Me.mnuNewTicket.Text = "New Ticket"
        '
        'tssNewTicketSep
        '
        Me.tssNewTicketSep.Name = "tssNewTicketSep"
        Me.tssNewTicketSep.Size = New System.Drawing.Size(104, 6)
        '
        'mnuSignout
        '
        Me.mnuSignout.Name = "mnuSignout"
        Me.mnuSignout.Size = New System.Drawing.Size(107, 22)
        Me.mnuSignout.Text = "Signout"
        '
        'pnlTicketbtn
        '
        Me.pnlTicketbtn.Controls.Add(Me.lblDepartment)
        Me.pnlTicketbtn.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlTicketbtn.Location = New System.Drawing.Point(154, 0)
        Me.pnlTicketbtn.Name = "pnlTicketbtn"
        Me.pnlTicketbtn.Size = New System.Drawing.Size(153, 23)
        Me.pnlTicketbtn.TabIndex = 6
        '
        'lblDepartment
        '
        Me.lblDepartment.AutoEllipsis = True
        Me.lblDepartment.BackColor = System.Drawing.Color.Transparent
        Me.lblDepartment.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblDepartment.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDepartment.Font = New System.Drawing.Font(DEFAULT_FONT, 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDepartment.ForeColor = System.Drawing.Color.White
        Me.lblDepartment.Image = My.Resources.Resources.inbox_arrow
        Me.lblDepartment.Location = New System.Drawing.Point(0, 0)
        Me.lblDepartment.Name = "lblDepartment"
        Me.lblDepartment.Padding = New System.Windows.Forms.Padding(0)
        Me.lblDepartment.PillColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.lblDepartment.Size = New System.Drawing.Size(153, 23)
        Me.lblDepartment.TabIndex = 9
        Me.lblDepartment.Text = "All"
        '
        'lblSettings
        '
        Me.lblSettings.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSettings.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSettings.Image = My.Resources.Resources.dot_vertical
        Me.lblSettings.Location = New System.Drawing.Point(725, 0)
        Me.lblSettings.Name = "lblSettings"
        Me.lblSettings.Size = New System.Drawing.Size(25, 23)
        Me.lblSettings.TabIndex = 8
        '
        'lblSubTitle
        '
        Me.lblSubTitle.AutoEllipsis = True
        Me.lblSubTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblSubTitle.ContextMenuStrip = Me.mnuDesk
        Me.lblSubTitle.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSubTitle.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSubTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSubTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(159, Byte), Integer), CType(CType(213, Byte), Integer))
        Me.lblSubTitle.Location = New System.Drawing.Point(26, 0)
        Me.lblSubTitle.Name = "lblSubTitle"
        Me.lblSubTitle.Size = New System.Drawing.Size(102, 23)
        Me.lblSubTitle.TabIndex = 11
        Me.lblSubTitle.Text = "Ticket History"
        Me.lblSubTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblSubTitle.Visible = False
        '
        'mnuDepartments
        '
        Me.mnuDepartments.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuDepartments.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAll, Me.mnuMyTickets})
        Me.mnuDepartments.Name = "mnuInboxMail"
        Me.mnuDepartments.ShowCheckMargin = True
        Me.mnuDepartments.ShowImageMargin = False
        Me.mnuDepartments.Size = New System.Drawing.Size(126, 48)
        '
        'mnuAll
        '
        Me.mnuAll.CheckOnClick = True
        Me.mnuAll.Name = "mnuAll"
        Me.mnuAll.Size = New System.Drawing.Size(125, 22)
        Me.mnuAll.Text = "All"
        '
        'mnuMyTickets
        '
        Me.mnuMyTickets.CheckOnClick = True
        Me.mnuMyTickets.Name = "mnuMyTickets"
        Me.mnuMyTickets.Size = New System.Drawing.Size(125, 22)
        Me.mnuMyTickets.Tag = "0"
        Me.mnuMyTickets.Text = "My Ticket"
        '
        'pnlSearchTicket
        '
        Me.pnlSearchTicket.BackColor = System.Drawing.Color.White
        Me.pnlSearchTicket.Controls.Add(Me.pnlSearch)
        Me.pnlSearchTicket.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSearchTicket.Location = New System.Drawing.Point(0, 26)
        Me.pnlSearchTicket.Name = "pnlSearchTicket"
        Me.pnlSearchTicket.Padding = New System.Windows.Forms.Padding(8)
        Me.pnlSearchTicket.Size = New System.Drawing.Size(750, 36)
        Me.pnlSearchTicket.TabIndex = 21
        '
        'pnlSearch
        '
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
        Me.pnlSearch.Size = New System.Drawing.Size(734, 20)
        Me.pnlSearch.TabIndex = 2
        '
        'txtSearch
        '
        Me.txtSearch.BackColor = System.Drawing.Color.White
        Me.txtSearch.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSearch.FlatPasswordChar = ChrW(0)
        Me.txtSearch.Location = New System.Drawing.Point(1, 1)
        Me.txtSearch.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Padding = New System.Windows.Forms.Padding(1)
        Me.txtSearch.ReadOnly = False
        Me.txtSearch.Size = New System.Drawing.Size(711, 18)
        Me.txtSearch.TabIndex = 8
        Me.txtSearch.WaterMarkText = Nothing
        '
        'lblCloseSearch
        '
        Me.lblCloseSearch.BackColor = System.Drawing.Color.White
        Me.lblCloseSearch.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblCloseSearch.Font = New System.Drawing.Font(DEFAULT_FONT, 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCloseSearch.Image = My.Resources.Resources.closegc
        Me.lblCloseSearch.Location = New System.Drawing.Point(712, 1)
        Me.lblCloseSearch.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblCloseSearch.Name = "lblCloseSearch"
        Me.lblCloseSearch.Size = New System.Drawing.Size(21, 18)
        Me.lblCloseSearch.TabIndex = 7
        Me.lblCloseSearch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCloseSearch.Visible = False
        '
        'TmrIncrease
        '
        Me.TmrIncrease.Interval = 50
        '
        'TmrDecrease
        '
        Me.TmrDecrease.Interval = 50
        '
        'dgvFilterTicket
        '
        Me.dgvFilterTicket.AllowUserToResizeColumns = False
        Me.dgvFilterTicket.AllowUserToResizeRows = False
        Me.dgvFilterTicket.BackgroundColor = System.Drawing.Color.White
        Me.dgvFilterTicket.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvFilterTicket.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvFilterTicket.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvFilterTicket.ColumnHeadersVisible = False
        Me.dgvFilterTicket.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvFilterTicket.GridColor = System.Drawing.Color.White
        Me.dgvFilterTicket.Location = New System.Drawing.Point(0, 0)
        Me.dgvFilterTicket.Margin = New System.Windows.Forms.Padding(10, 10, 30, 10)
        Me.dgvFilterTicket.Name = "dgvFilterTicket"
        Me.dgvFilterTicket.RowHeadersVisible = False
        Me.dgvFilterTicket.RowTemplate.Height = 70
        Me.dgvFilterTicket.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvFilterTicket.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvFilterTicket.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvFilterTicket.Size = New System.Drawing.Size(750, 172)
        Me.dgvFilterTicket.TabIndex = 22
        Me.dgvFilterTicket.Tag = """M"""
        Me.dgvFilterTicket.Visible = False
        '
        'TmrSearch
        '
        Me.TmrSearch.Interval = 2000
        '
        'mnuTicket
        '
        Me.mnuTicket.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuTicket.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpenInNewTab, Me.mnuOpenInBrowser, Me.mnuNewTicketInList, Me.tsepOpenTab, Me.mnuRefresh, Me.ttsRefreshSep, Me.mnuTicketSignin, Me.mnuTicketSignout})
        Me.mnuTicket.Name = "mnuReminder"
        Me.mnuTicket.ShowImageMargin = False
        Me.mnuTicket.Size = New System.Drawing.Size(144, 148)
        '
        'mnuOpenInNewTab
        '
        Me.mnuOpenInNewTab.Name = "mnuOpenInNewTab"
        Me.mnuOpenInNewTab.Size = New System.Drawing.Size(143, 22)
        Me.mnuOpenInNewTab.Text = "Open In new Tab"
        '
        'mnuOpenInBrowser
        '
        Me.mnuOpenInBrowser.Name = "mnuOpenInBrowser"
        Me.mnuOpenInBrowser.Size = New System.Drawing.Size(143, 22)
        Me.mnuOpenInBrowser.Text = "Open In Browser"
        '
        'mnuNewTicketInList
        '
        Me.mnuNewTicketInList.Name = "mnuNewTicketInList"
        Me.mnuNewTicketInList.Size = New System.Drawing.Size(143, 22)
        Me.mnuNewTicketInList.Text = "New Ticket"
        '
        'tsepOpenTab
        '
        Me.tsepOpenTab.Name = "tsepOpenTab"
        Me.tsepOpenTab.Size = New System.Drawing.Size(140, 6)
        '
        'mnuRefresh
        '
        Me.mnuRefresh.Name = "mnuRefresh"
        Me.mnuRefresh.Size = New System.Drawing.Size(143, 22)
        Me.mnuRefresh.Text = "Refresh"
        '
        'ttsRefreshSep
        '
        Me.ttsRefreshSep.Name = "ttsRefreshSep"
        Me.ttsRefreshSep.Size = New System.Drawing.Size(140, 6)
        '
        'mnuTicketSignin
        '
        Me.mnuTicketSignin.Name = "mnuTicketSignin"
        Me.mnuTicketSignin.Size = New System.Drawing.Size(143, 22)
        Me.mnuTicketSignin.Text = "Login as Operator"
        '
        'mnuTicketSignout
        '
        Me.mnuTicketSignout.Name = "mnuTicketSignout"
        Me.mnuTicketSignout.Size = New System.Drawing.Size(143, 22)
        Me.mnuTicketSignout.Text = "Signout"
        '
        'picLoading
        '
        Me.picLoading.Image = My.Resources.Resources.load_40
        Me.picLoading.Location = New System.Drawing.Point(0, 149)
        Me.picLoading.Name = "picLoading"
        Me.picLoading.Size = New System.Drawing.Size(295, 172)
        Me.picLoading.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picLoading.TabIndex = 23
        Me.picLoading.TabStop = False
        Me.picLoading.Visible = False
        '
        'mnuTabs
        '
        Me.mnuTabs.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuTabs.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuProgress, Me.mnuPending, Me.mnuMentions, Me.mnuClosed, Me.mnuSpam, Me.mnuTrash})
        Me.mnuTabs.Name = "mnuReminder"
        Me.mnuTabs.ShowImageMargin = False
        Me.mnuTabs.Size = New System.Drawing.Size(111, 136)
        '
        'mnuProgress
        '
        Me.mnuProgress.Name = "mnuProgress"
        Me.mnuProgress.Size = New System.Drawing.Size(110, 22)
        Me.mnuProgress.Text = "Progress"
        '
        'mnuPending
        '
        Me.mnuPending.Name = "mnuPending"
        Me.mnuPending.Size = New System.Drawing.Size(110, 22)
        Me.mnuPending.Text = "Pending"
        '
        'mnuMentions
        '
        Me.mnuMentions.Name = "mnuMentions"
        Me.mnuMentions.Size = New System.Drawing.Size(110, 22)
        Me.mnuMentions.Text = "@mentions"
        '
        'mnuClosed
        '
        Me.mnuClosed.Name = "mnuClosed"
        Me.mnuClosed.Size = New System.Drawing.Size(110, 22)
        Me.mnuClosed.Text = "Closed"
        '
        'mnuSpam
        '
        Me.mnuSpam.Name = "mnuSpam"
        Me.mnuSpam.Size = New System.Drawing.Size(110, 22)
        Me.mnuSpam.Text = "Spam"
        '
        'mnuTrash
        '
        Me.mnuTrash.Name = "mnuTrash"
        Me.mnuTrash.Size = New System.Drawing.Size(110, 22)
        Me.mnuTrash.Text = "Trash"
        '
        'lblHideScrollbar
        '
        Me.lblHideScrollbar.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblHideScrollbar.Location = New System.Drawing.Point(733, 149)
        Me.lblHideScrollbar.Name = "lblHideScrollbar"
        Me.lblHideScrollbar.Size = New System.Drawing.Size(17, 172)
        Me.lblHideScrollbar.TabIndex = 24
        Me.lblHideScrollbar.Visible = False
        '
        'pnlGridContainer
        '
        Me.pnlGridContainer.Controls.Add(Me.pnlTicketSearchBox)
        Me.pnlGridContainer.Controls.Add(Me.lblConnectionStatus)
        Me.pnlGridContainer.Controls.Add(Me.dgvFilterTicket)
        Me.pnlGridContainer.Controls.Add(Me.dgvTicket)
        Me.pnlGridContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlGridContainer.Location = New System.Drawing.Point(0, 149)
        Me.pnlGridContainer.Name = "pnlGridContainer"
        Me.pnlGridContainer.Size = New System.Drawing.Size(750, 172)
        Me.pnlGridContainer.TabIndex = 25
        '
        'pnlTicketSearchBox
        '
        Me.pnlTicketSearchBox.Location = New System.Drawing.Point(189, 3)
        Me.pnlTicketSearchBox.Name = "pnlTicketSearchBox"
        Me.pnlTicketSearchBox.Size = New System.Drawing.Size(200, 84)
        Me.pnlTicketSearchBox.TabIndex = 24
        Me.pnlTicketSearchBox.Visible = False
        '
        'lblConnectionStatus
        '
        Me.lblConnectionStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblConnectionStatus.Font = New System.Drawing.Font(DEFAULT_FONT, 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConnectionStatus.ForeColor = System.Drawing.SystemColors.GrayText
        Me.lblConnectionStatus.Location = New System.Drawing.Point(0, 136)
        Me.lblConnectionStatus.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblConnectionStatus.Name = "lblConnectionStatus"
        Me.lblConnectionStatus.Padding = New System.Windows.Forms.Padding(10, 0, 7, 5)
        Me.lblConnectionStatus.Size = New System.Drawing.Size(750, 36)
        Me.lblConnectionStatus.TabIndex = 23
        Me.lblConnectionStatus.Text = "Ticket not found"
        Me.lblConnectionStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblConnectionStatus.Visible = False
        '
        'picBottomLoading
        '
        Me.picBottomLoading.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.picBottomLoading.Image = My.Resources.Resources.dots_loading
        Me.picBottomLoading.Location = New System.Drawing.Point(351, 297)
        Me.picBottomLoading.Name = "picBottomLoading"
        Me.picBottomLoading.Size = New System.Drawing.Size(24, 24)
        Me.picBottomLoading.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picBottomLoading.TabIndex = 25
        Me.picBottomLoading.TabStop = False
        Me.picBottomLoading.Visible = False
        '
        'TicketList
        '
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(750, 321)
        Me.Controls.Add(Me.picBottomLoading)
        Me.Controls.Add(Me.lblMore)
        Me.Controls.Add(Me.lblHideScrollbar)
        Me.Controls.Add(Me.pnlGridContainer)
        Me.Controls.Add(Me.picLoading)
        Me.Controls.Add(Me.lblSearching)
        Me.Controls.Add(Me.dgvoperators)
        Me.Controls.Add(Me.lblNoTicket)
        Me.Controls.Add(Me.PnlDeskTop)
        Me.Controls.Add(Me.pnlSearchTicket)
        Me.Controls.Add(Me.pnlTop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "TicketList"
        Me.Text = "TicketList"
        CType(Me.dgvTicket, System.ComponentModel.ISupportInitialize).EndInit()
        Me.flpDeskTab.ResumeLayout(False)
        Me.flpDeskTab.PerformLayout()
        Me.PnlDeskTop.ResumeLayout(False)
        Me.flpDeskIconTab.ResumeLayout(False)
        Me.flpDeskIconTab.PerformLayout()
        CType(Me.dgvoperators, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlTop.ResumeLayout(False)
        Me.mnuDesk.ResumeLayout(False)
        Me.pnlTicketbtn.ResumeLayout(False)
        Me.mnuDepartments.ResumeLayout(False)
        Me.pnlSearchTicket.ResumeLayout(False)
        Me.pnlSearchTicket.PerformLayout()
        Me.pnlSearch.ResumeLayout(False)
        CType(Me.dgvFilterTicket, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuTicket.ResumeLayout(False)
        CType(Me.picLoading, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuTabs.ResumeLayout(False)
        Me.pnlGridContainer.ResumeLayout(False)
        CType(Me.picBottomLoading, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
