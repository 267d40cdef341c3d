<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNotes
    Inherits BELREDOR.Plugin.List

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblSearch = New System.Windows.Forms.Label()
        Me.lblNotes = New System.Windows.Forms.Label()
        Me.lblDeleteNote = New System.Windows.Forms.Label()
        Me.lblAddNote = New System.Windows.Forms.Label()
        Me.dgvNotes = New System.Windows.Forms.DataGridView()
        Me.mnuNotes = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuSendNotes = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuNewNote = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuShareNote = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteNote = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSyncNote = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStickyNote = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStarNote = New System.Windows.Forms.ToolStripMenuItem()
        Me.dgvFilterNotes = New System.Windows.Forms.DataGridView()
        Me.pnlSearchNote = New System.Windows.Forms.Panel()
        Me.pnlSearch = New System.Windows.Forms.Panel()
        Me.lblCloseSearch = New System.Windows.Forms.Label()
        Me.NotesToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.TmrIncrease = New System.Windows.Forms.Timer(Me.components)
        Me.TmrDecrease = New System.Windows.Forms.Timer(Me.components)
        Me.lblHideScrollbar = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tlpNotes = New System.Windows.Forms.TableLayoutPanel()
        Me.lblViewToggle = New System.Windows.Forms.Label()
        Me.tileNotes = New BELREDOR.Notes.NotesTileView()
        Me.lblSyncStatus = New BELREDOR.Common.StatusLabel(Me.components)
        Me.txtSearch = New BELREDOR.Common.FlatTextBox()
        Me.pnlTop.SuspendLayout()
        CType(Me.dgvNotes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuNotes.SuspendLayout()
        CType(Me.dgvFilterNotes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSearchNote.SuspendLayout()
        Me.pnlSearch.SuspendLayout()
        Me.tlpNotes.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.White
        Me.pnlTop.Controls.Add(Me.lblViewToggle)
        Me.pnlTop.Controls.Add(Me.tlpNotes)
        Me.pnlTop.Controls.Add(Me.lblSearch)
        Me.pnlTop.Controls.Add(Me.lblDeleteNote)
        Me.pnlTop.Controls.Add(Me.lblAddNote)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.MaximumSize = New System.Drawing.Size(0, 28)
        Me.pnlTop.MinimumSize = New System.Drawing.Size(0, 28)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.pnlTop.Size = New System.Drawing.Size(266, 28)
        Me.pnlTop.TabIndex = 5
        '
        'lblSearch
        '
        Me.lblSearch.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSearch.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSearch.Image = My.Resources.Resources.search2
        Me.lblSearch.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblSearch.Location = New System.Drawing.Point(47, 0)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Padding = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.lblSearch.Size = New System.Drawing.Size(24, 26)
        Me.lblSearch.TabIndex = 7
        '
        'lblViewToggle
        '
        Me.lblViewToggle.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblViewToggle.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblViewToggle.Location = New System.Drawing.Point(151, 0)
        Me.lblViewToggle.Name = "lblViewToggle"
        Me.lblViewToggle.Size = New System.Drawing.Size(56, 26)
        Me.lblViewToggle.TabIndex = 23
        '
        'tileNotes
        '
        Me.tileNotes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tileNotes.Location = New System.Drawing.Point(0, 60)
        Me.tileNotes.Name = "tileNotes"
        Me.tileNotes.Size = New System.Drawing.Size(266, 202)
        Me.tileNotes.TabIndex = 24
        Me.tileNotes.Visible = False
        '
        'lblNotes
        '
        Me.lblNotes.AutoEllipsis = True
        Me.lblNotes.AutoSize = True
        Me.lblNotes.BackColor = System.Drawing.Color.Transparent
        Me.lblNotes.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNotes.ForeColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(159, Byte), Integer), CType(CType(213, Byte), Integer))
        Me.lblNotes.Location = New System.Drawing.Point(3, 0)
        Me.lblNotes.Name = "lblNotes"
        Me.lblNotes.Padding = New System.Windows.Forms.Padding(5, 5, 0, 5)
        Me.lblNotes.Size = New System.Drawing.Size(53, 26)
        Me.lblNotes.TabIndex = 6
        Me.lblNotes.Text = "Notes"
        Me.lblNotes.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDeleteNote
        '
        Me.lblDeleteNote.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblDeleteNote.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblDeleteNote.Image = My.Resources.Resources.delete2
        Me.lblDeleteNote.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblDeleteNote.Location = New System.Drawing.Point(25, 0)
        Me.lblDeleteNote.Name = "lblDeleteNote"
        Me.lblDeleteNote.Size = New System.Drawing.Size(22, 26)
        Me.lblDeleteNote.TabIndex = 5
        '
        'lblAddNote
        '
        Me.lblAddNote.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAddNote.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblAddNote.Image = My.Resources.Resources.add2
        Me.lblAddNote.Location = New System.Drawing.Point(0, 0)
        Me.lblAddNote.Name = "lblAddNote"
        Me.lblAddNote.Size = New System.Drawing.Size(25, 26)
        Me.lblAddNote.TabIndex = 0
        '
        'dgvNotes
        '
        Me.dgvNotes.AllowUserToAddRows = False
        Me.dgvNotes.AllowUserToDeleteRows = False
        Me.dgvNotes.AllowUserToResizeColumns = False
        Me.dgvNotes.AllowUserToResizeRows = False
        Me.dgvNotes.BackgroundColor = System.Drawing.Color.White
        Me.dgvNotes.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvNotes.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvNotes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvNotes.ColumnHeadersVisible = False
        Me.dgvNotes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvNotes.GridColor = System.Drawing.Color.White
        Me.dgvNotes.Location = New System.Drawing.Point(0, 60)
        Me.dgvNotes.MultiSelect = False
        Me.dgvNotes.Name = "dgvNotes"
        Me.dgvNotes.RowHeadersVisible = False
        Me.dgvNotes.RowTemplate.Height = 24
        Me.dgvNotes.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvNotes.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvNotes.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvNotes.Size = New System.Drawing.Size(266, 202)
        Me.dgvNotes.TabIndex = 6
        '
        'mnuNotes
        '
        Me.mnuNotes.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuNotes.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSendNotes, Me.ToolStripSeparator1, Me.mnuNewNote, Me.mnuShareNote, Me.mnuDeleteNote, Me.ToolStripSeparator2, Me.mnuStarNote, Me.mnuStickyNote, Me.mnuSyncNote})
        Me.mnuNotes.Name = "mnuNotes"
        Me.mnuNotes.Size = New System.Drawing.Size(142, 126)
        '
        'mnuSendNotes
        '
        Me.mnuSendNotes.Name = "mnuSendNotes"
        Me.mnuSendNotes.Size = New System.Drawing.Size(141, 22)
        Me.mnuSendNotes.Text = "&Send to..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(138, 6)
        '
        'mnuNewNote
        '
        Me.mnuNewNote.Name = "mnuNewNote"
        Me.mnuNewNote.Size = New System.Drawing.Size(141, 22)
        Me.mnuNewNote.Text = "&New Note"
        '
        'mnuShareNote
        '
        Me.mnuShareNote.Name = "mnuShareNote"
        Me.mnuShareNote.Size = New System.Drawing.Size(141, 22)
        Me.mnuShareNote.Text = "S&hare Note..."
        '
        'mnuDeleteNote
        '
        Me.mnuDeleteNote.Name = "mnuDeleteNote"
        Me.mnuDeleteNote.Size = New System.Drawing.Size(141, 22)
        Me.mnuDeleteNote.Text = "&Delete Note"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(138, 6)
        '
        'mnuSyncNote
        '
        Me.mnuSyncNote.Name = "mnuSyncNote"
        Me.mnuSyncNote.Size = New System.Drawing.Size(141, 22)
        Me.mnuSyncNote.Text = "Sync Note"
        '
        'mnuStickyNote
        '
        Me.mnuStickyNote.Name = "mnuStickyNote"
        Me.mnuStickyNote.Size = New System.Drawing.Size(141, 22)
        Me.mnuStickyNote.Text = "Sticky Note"
        '
        'mnuStarNote
        '
        Me.mnuStarNote.Name = "mnuStarNote"
        Me.mnuStarNote.Size = New System.Drawing.Size(141, 22)
        Me.mnuStarNote.Text = "Star Note"
        '
        'dgvFilterNotes
        '
        Me.dgvFilterNotes.AllowUserToAddRows = False
        Me.dgvFilterNotes.AllowUserToDeleteRows = False
        Me.dgvFilterNotes.AllowUserToResizeColumns = False
        Me.dgvFilterNotes.AllowUserToResizeRows = False
        Me.dgvFilterNotes.BackgroundColor = System.Drawing.Color.White
        Me.dgvFilterNotes.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvFilterNotes.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvFilterNotes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvFilterNotes.ColumnHeadersVisible = False
        Me.dgvFilterNotes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvFilterNotes.GridColor = System.Drawing.Color.White
        Me.dgvFilterNotes.Location = New System.Drawing.Point(0, 60)
        Me.dgvFilterNotes.Margin = New System.Windows.Forms.Padding(0)
        Me.dgvFilterNotes.MultiSelect = False
        Me.dgvFilterNotes.Name = "dgvFilterNotes"
        Me.dgvFilterNotes.RowHeadersVisible = False
        Me.dgvFilterNotes.RowTemplate.Height = 24
        Me.dgvFilterNotes.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvFilterNotes.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvFilterNotes.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvFilterNotes.Size = New System.Drawing.Size(266, 202)
        Me.dgvFilterNotes.TabIndex = 7
        Me.dgvFilterNotes.Visible = False
        '
        'pnlSearchNote
        '
        Me.pnlSearchNote.BackColor = System.Drawing.Color.White
        Me.pnlSearchNote.Controls.Add(Me.pnlSearch)
        Me.pnlSearchNote.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSearchNote.Location = New System.Drawing.Point(0, 28)
        Me.pnlSearchNote.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlSearchNote.Name = "pnlSearchNote"
        Me.pnlSearchNote.Padding = New System.Windows.Forms.Padding(8, 8, 8, 8)
        Me.pnlSearchNote.Size = New System.Drawing.Size(266, 32)
        Me.pnlSearchNote.TabIndex = 10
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
        Me.pnlSearch.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.pnlSearch.Name = "pnlSearch"
        Me.pnlSearch.Padding = New System.Windows.Forms.Padding(1, 1, 1, 1)
        Me.pnlSearch.Size = New System.Drawing.Size(250, 16)
        Me.pnlSearch.TabIndex = 1
        '
        'lblCloseSearch
        '
        Me.lblCloseSearch.BackColor = System.Drawing.Color.White
        Me.lblCloseSearch.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblCloseSearch.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCloseSearch.Image = My.Resources.Resources.closegc
        Me.lblCloseSearch.Location = New System.Drawing.Point(228, 1)
        Me.lblCloseSearch.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblCloseSearch.Name = "lblCloseSearch"
        Me.lblCloseSearch.Size = New System.Drawing.Size(21, 14)
        Me.lblCloseSearch.TabIndex = 7
        Me.lblCloseSearch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCloseSearch.Visible = False
        '
        'NotesToolTip
        '
        Me.NotesToolTip.AutoPopDelay = 5000
        Me.NotesToolTip.InitialDelay = 100
        Me.NotesToolTip.ReshowDelay = 100
        '
        'TmrIncrease
        '
        Me.TmrIncrease.Interval = 50
        '
        'TmrDecrease
        '
        Me.TmrDecrease.Interval = 50
        '
        'lblHideScrollbar
        '
        Me.lblHideScrollbar.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblHideScrollbar.Location = New System.Drawing.Point(249, 60)
        Me.lblHideScrollbar.Name = "lblHideScrollbar"
        Me.lblHideScrollbar.Size = New System.Drawing.Size(17, 202)
        Me.lblHideScrollbar.TabIndex = 22
        Me.lblHideScrollbar.Visible = False
        '
        'tlpNotes
        '
        Me.tlpNotes.AutoSize = True
        Me.tlpNotes.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpNotes.ColumnCount = 1
        Me.tlpNotes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpNotes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpNotes.Controls.Add(Me.lblNotes, 0, 0)
        Me.tlpNotes.Dock = System.Windows.Forms.DockStyle.Right
        Me.tlpNotes.Location = New System.Drawing.Point(207, 0)
        Me.tlpNotes.Name = "tlpNotes"
        Me.tlpNotes.RowCount = 1
        Me.tlpNotes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpNotes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpNotes.Size = New System.Drawing.Size(59, 26)
        Me.tlpNotes.TabIndex = 8
        '
        'lblSyncStatus
        '
        Me.lblSyncStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSyncStatus.AutoSize = True
        Me.lblSyncStatus.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSyncStatus.ForeColor = System.Drawing.Color.Transparent
        Me.lblSyncStatus.Location = New System.Drawing.Point(206, 239)
        Me.lblSyncStatus.Name = "lblSyncStatus"
        Me.lblSyncStatus.Padding = New System.Windows.Forms.Padding(0, 0, 5, 5)
        Me.lblSyncStatus.Size = New System.Drawing.Size(48, 22)
        Me.lblSyncStatus.TabIndex = 21
        Me.lblSyncStatus.Text = "Sync..."
        Me.lblSyncStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblSyncStatus.Visible = False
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
        Me.txtSearch.Size = New System.Drawing.Size(227, 14)
        Me.txtSearch.TabIndex = 8
        Me.txtSearch.WaterMarkText = Nothing
        '
        'frmNotes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(266, 262)
        Me.Controls.Add(Me.lblHideScrollbar)
        Me.Controls.Add(Me.lblSyncStatus)
        Me.Controls.Add(Me.tileNotes)
        Me.Controls.Add(Me.dgvFilterNotes)
        Me.Controls.Add(Me.dgvNotes)
        Me.Controls.Add(Me.pnlSearchNote)
        Me.Controls.Add(Me.pnlTop)
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Name = "frmNotes"
        Me.Text = "Notes"
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        CType(Me.dgvNotes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuNotes.ResumeLayout(False)
        CType(Me.dgvFilterNotes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSearchNote.ResumeLayout(False)
        Me.pnlSearchNote.PerformLayout()
        Me.pnlSearch.ResumeLayout(False)
        Me.tlpNotes.ResumeLayout(False)
        Me.tlpNotes.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents lblAddNote As System.Windows.Forms.Label
    Friend WithEvents lblDeleteNote As System.Windows.Forms.Label
    Friend WithEvents dgvNotes As System.Windows.Forms.DataGridView
    Friend WithEvents mnuNotes As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuSendNotes As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuNewNote As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteNote As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblNotes As System.Windows.Forms.Label
    Friend WithEvents dgvFilterNotes As System.Windows.Forms.DataGridView
    Friend WithEvents pnlSearchNote As System.Windows.Forms.Panel
    Friend WithEvents mnuShareNote As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NotesToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents mnuSyncNote As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStickyNote As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStarNote As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblSyncStatus As BELREDOR.Common.StatusLabel
    Friend WithEvents lblSearch As System.Windows.Forms.Label
    Friend WithEvents lblViewToggle As System.Windows.Forms.Label
    Friend WithEvents tileNotes As BELREDOR.Notes.NotesTileView
    Friend WithEvents TmrIncrease As System.Windows.Forms.Timer
    Friend WithEvents TmrDecrease As System.Windows.Forms.Timer
    Friend WithEvents pnlSearch As System.Windows.Forms.Panel
    Friend WithEvents lblCloseSearch As System.Windows.Forms.Label
    Friend WithEvents txtSearch As BELREDOR.Common.FlatTextBox
    Friend WithEvents lblHideScrollbar As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents tlpNotes As System.Windows.Forms.TableLayoutPanel
End Class
