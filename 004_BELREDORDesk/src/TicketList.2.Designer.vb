Partial Class TicketList
    Inherits System.Windows.Forms.Form

    Friend WithEvents dgvTicket As System.Windows.Forms.DataGridView
    Friend WithEvents lblNoTicket As System.Windows.Forms.Label
    Friend WithEvents lblPending As System.Windows.Forms.Label
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents lblClosed As System.Windows.Forms.Label
    Friend WithEvents lblSpam As System.Windows.Forms.Label
    Friend WithEvents lblTrash As System.Windows.Forms.Label
    Friend WithEvents lblMentions As System.Windows.Forms.Label
    Friend WithEvents PnlDesk As System.Windows.Forms.Panel
    Friend WithEvents flpDeskTab As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents PnlDeskTop As System.Windows.Forms.Panel
    Friend WithEvents lblOpen As System.Windows.Forms.Label
    Friend WithEvents lblLeftArrow As System.Windows.Forms.Label
    Friend WithEvents lblRightArrow As System.Windows.Forms.Label
    Friend WithEvents TicketToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents dgvoperators As System.Windows.Forms.DataGridView
    Friend WithEvents lblMore As System.Windows.Forms.Label
    Friend WithEvents lblSearching As System.Windows.Forms.Label
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents pnlTicketbtn As System.Windows.Forms.Panel
    Friend WithEvents lblDepartment As BELREDOR.Common.PillDropDownLabel
    Friend WithEvents lblSearchMail As System.Windows.Forms.Label
    Friend WithEvents mnuDepartments As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMyTickets As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlSearchTicket As System.Windows.Forms.Panel
    Friend WithEvents pnlSearch As System.Windows.Forms.Panel
    Friend WithEvents lblCloseSearch As System.Windows.Forms.Label
    Friend WithEvents TmrIncrease As System.Windows.Forms.Timer
    Friend WithEvents TmrDecrease As System.Windows.Forms.Timer
    Friend WithEvents dgvFilterTicket As System.Windows.Forms.DataGridView
    Friend WithEvents TmrSearch As System.Windows.Forms.Timer
    Friend WithEvents mnuDesk As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuSignout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTicket As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuOpenInNewTab As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents picLoading As System.Windows.Forms.PictureBox
    Friend WithEvents mnuOpenInBrowser As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsepOpenTab As System.Windows.Forms.ToolStripSeparator
End Class
