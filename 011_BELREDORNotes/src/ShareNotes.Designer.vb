<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ShareNotes
    Inherits BELREDOR.Plugin.frmBorder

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
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.PnlCenter = New System.Windows.Forms.Panel()
        Me.dgvUsers = New System.Windows.Forms.DataGridView()
        Me.PnlTop = New System.Windows.Forms.Panel()
        Me.dgvRole = New System.Windows.Forms.DataGridView()
        Me.pnlGridFrame = New BELREDOR.Common.RoundedPanel()
        Me.dgvShareNotes = New System.Windows.Forms.DataGridView()
        Me.PnlAddUser = New System.Windows.Forms.Panel()
        Me.txtUser = New BELREDOR.Common.FlatRoundedTextBox()
        Me.cboRole = New BELREDOR.Common.Roundedcombobox()
        Me.lblAdd = New BELREDOR.Common.RoundedLabel()
        Me.PnlBottom = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblSaveNotes = New BELREDOR.Common.RoundedLabel()
        Me.lblCancelNotes = New BELREDOR.Common.RoundedLabel()
        Me.pnlTitlebar.SuspendLayout()
        Me.PnlCenter.SuspendLayout()
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PnlTop.SuspendLayout()
        CType(Me.dgvRole, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlGridFrame.SuspendLayout()
        CType(Me.dgvShareNotes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PnlAddUser.SuspendLayout()
        Me.PnlBottom.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblTitle.Size = New System.Drawing.Size(521, 38)
        Me.lblTitle.Text = "Share with Users - Output Messenger "
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(581, 0)
        Me.lblMin.Visible = False
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(619, 0)
        Me.lblMax.Visible = False
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.OM_icon
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(657, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(8, 0)
        Me.pnlTitlebar.Size = New System.Drawing.Size(732, 38)
        '
        'PnlCenter
        '
        Me.PnlCenter.BackColor = System.Drawing.Color.White
        Me.PnlCenter.Controls.Add(Me.dgvUsers)
        Me.PnlCenter.Controls.Add(Me.PnlTop)
        Me.PnlCenter.Controls.Add(Me.PnlAddUser)
        Me.PnlCenter.Controls.Add(Me.PnlBottom)
        Me.PnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlCenter.Location = New System.Drawing.Point(8, 38)
        Me.PnlCenter.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlCenter.Name = "PnlCenter"
        Me.PnlCenter.Size = New System.Drawing.Size(732, 579)
        Me.PnlCenter.TabIndex = 2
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
        Me.dgvUsers.Location = New System.Drawing.Point(218, 162)
        Me.dgvUsers.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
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
        Me.dgvUsers.Size = New System.Drawing.Size(315, 134)
        Me.dgvUsers.TabIndex = 16
        Me.dgvUsers.Visible = False
        '
        'PnlTop
        '
        Me.PnlTop.BackColor = System.Drawing.Color.White
        Me.PnlTop.Controls.Add(Me.dgvRole)
        Me.PnlTop.Controls.Add(Me.pnlGridFrame)
        Me.PnlTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlTop.Location = New System.Drawing.Point(0, 62)
        Me.PnlTop.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlTop.MinimumSize = New System.Drawing.Size(225, 62)
        Me.PnlTop.Name = "PnlTop"
        Me.PnlTop.Padding = New System.Windows.Forms.Padding(8, 0, 8, 8)
        Me.PnlTop.Size = New System.Drawing.Size(732, 455)
        Me.PnlTop.TabIndex = 2
        '
        'dgvRole
        '
        Me.dgvRole.AllowUserToAddRows = False
        Me.dgvRole.AllowUserToDeleteRows = False
        Me.dgvRole.AllowUserToResizeColumns = False
        Me.dgvRole.AllowUserToResizeRows = False
        Me.dgvRole.BackgroundColor = System.Drawing.Color.White
        Me.dgvRole.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvRole.ColumnHeadersVisible = False
        Me.dgvRole.GridColor = System.Drawing.Color.White
        Me.dgvRole.Location = New System.Drawing.Point(430, 275)
        Me.dgvRole.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.dgvRole.MultiSelect = False
        Me.dgvRole.Name = "dgvRole"
        Me.dgvRole.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.dgvRole.RowHeadersVisible = False
        Me.dgvRole.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvRole.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvRole.ShowCellErrors = False
        Me.dgvRole.ShowCellToolTips = False
        Me.dgvRole.ShowEditingIcon = False
        Me.dgvRole.ShowRowErrors = False
        Me.dgvRole.Size = New System.Drawing.Size(231, 95)
        Me.dgvRole.TabIndex = 17
        Me.dgvRole.Visible = False
        '
        'pnlGridFrame
        '
        Me.pnlGridFrame.BackColor = System.Drawing.Color.Transparent
        Me.pnlGridFrame.BorderColor = System.Drawing.Color.FromArgb(CType(CType(209, Byte), Integer), CType(CType(213, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.pnlGridFrame.BorderWidth = 1.0!
        Me.pnlGridFrame.Controls.Add(Me.dgvShareNotes)
        Me.pnlGridFrame.CornerRadius = 6
        Me.pnlGridFrame.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlGridFrame.FillColor = System.Drawing.Color.White
        Me.pnlGridFrame.HideBottomBorder = False
        Me.pnlGridFrame.Location = New System.Drawing.Point(8, 0)
        Me.pnlGridFrame.Name = "pnlGridFrame"
        Me.pnlGridFrame.Padding = New System.Windows.Forms.Padding(6)
        Me.pnlGridFrame.Size = New System.Drawing.Size(716, 447)
        Me.pnlGridFrame.TabIndex = 0
        '
        'dgvShareNotes
        '
        Me.dgvShareNotes.AllowDrop = True
        Me.dgvShareNotes.AllowUserToResizeRows = False
        DataGridViewCellStyle10.BackColor = System.Drawing.Color.White
        Me.dgvShareNotes.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle10
        Me.dgvShareNotes.BackgroundColor = System.Drawing.Color.White
        Me.dgvShareNotes.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvShareNotes.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvShareNotes.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle11.BackColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer))
        DataGridViewCellStyle11.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle11.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle11.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle11.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvShareNotes.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle11
        Me.dgvShareNotes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvShareNotes.ColumnHeadersVisible = False
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle12.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle12.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvShareNotes.DefaultCellStyle = DataGridViewCellStyle12
        Me.dgvShareNotes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvShareNotes.GridColor = System.Drawing.Color.LightGray
        Me.dgvShareNotes.Location = New System.Drawing.Point(6, 6)
        Me.dgvShareNotes.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.dgvShareNotes.MultiSelect = False
        Me.dgvShareNotes.Name = "dgvShareNotes"
        Me.dgvShareNotes.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.dgvShareNotes.RowHeadersVisible = False
        Me.dgvShareNotes.RowTemplate.Height = 50
        Me.dgvShareNotes.ShowEditingIcon = False
        Me.dgvShareNotes.Size = New System.Drawing.Size(704, 435)
        Me.dgvShareNotes.TabIndex = 7
        '
        'PnlAddUser
        '
        Me.PnlAddUser.BackColor = System.Drawing.Color.White
        Me.PnlAddUser.Controls.Add(Me.txtUser)
        Me.PnlAddUser.Controls.Add(Me.cboRole)
        Me.PnlAddUser.Controls.Add(Me.lblAdd)
        Me.PnlAddUser.Dock = System.Windows.Forms.DockStyle.Top
        Me.PnlAddUser.Location = New System.Drawing.Point(0, 0)
        Me.PnlAddUser.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlAddUser.MinimumSize = New System.Drawing.Size(225, 62)
        Me.PnlAddUser.Name = "PnlAddUser"
        Me.PnlAddUser.Size = New System.Drawing.Size(732, 62)
        Me.PnlAddUser.TabIndex = 18
        '
        'txtUser
        '
        Me.txtUser.BackColor = System.Drawing.Color.White
        Me.txtUser.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtUser.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUser.Location = New System.Drawing.Point(8, 12)
        Me.txtUser.Margin = New System.Windows.Forms.Padding(2)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.ReadOnly = False
        Me.txtUser.ShowCloseIcon = False
        Me.txtUser.ShowSearchIcon = False
        Me.txtUser.Size = New System.Drawing.Size(420, 38)
        Me.txtUser.TabIndex = 2
        Me.txtUser.TabStop = False
        Me.txtUser.WaterMarkText = ""
        '
        'cboRole
        '
        Me.cboRole.BackColor = System.Drawing.Color.Transparent
        Me.cboRole.ComboBoxEnabled = True
        Me.cboRole.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRole.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboRole.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboRole.HideBottomBorder = False
        Me.cboRole.Location = New System.Drawing.Point(436, 12)
        Me.cboRole.Margin = New System.Windows.Forms.Padding(6, 9, 6, 9)
        Me.cboRole.Name = "cboRole"
        Me.cboRole.Size = New System.Drawing.Size(180, 39)
        Me.cboRole.TabIndex = 3
        '
        'lblAdd
        '
        Me.lblAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblAdd.BackColor = System.Drawing.Color.Transparent
        Me.lblAdd.BorderColor = System.Drawing.Color.Transparent
        Me.lblAdd.BorderWidth = 0.0!
        Me.lblAdd.CornerRadius = 5
        Me.lblAdd.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAdd.FillColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(99, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.lblAdd.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.lblAdd.ForeColor = System.Drawing.Color.White
        Me.lblAdd.Image = Nothing
        Me.lblAdd.Location = New System.Drawing.Point(626, 12)
        Me.lblAdd.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblAdd.Name = "lblAdd"
        Me.lblAdd.Padding = New System.Windows.Forms.Padding(8, 5, 8, 5)
        Me.lblAdd.Size = New System.Drawing.Size(98, 38)
        Me.lblAdd.TabIndex = 4
        Me.lblAdd.Text = "Add"
        Me.lblAdd.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PnlBottom
        '
        Me.PnlBottom.BackColor = System.Drawing.Color.White
        Me.PnlBottom.Controls.Add(Me.TableLayoutPanel1)
        Me.PnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PnlBottom.Location = New System.Drawing.Point(0, 517)
        Me.PnlBottom.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlBottom.MinimumSize = New System.Drawing.Size(225, 62)
        Me.PnlBottom.Name = "PnlBottom"
        Me.PnlBottom.Size = New System.Drawing.Size(732, 62)
        Me.PnlBottom.TabIndex = 1
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.lblSaveNotes, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblCancelNotes, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(548, 14)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(180, 38)
        Me.TableLayoutPanel1.TabIndex = 44
        '
        'lblSaveNotes
        '
        Me.lblSaveNotes.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSaveNotes.BackColor = System.Drawing.Color.Transparent
        Me.lblSaveNotes.BorderColor = System.Drawing.Color.Transparent
        Me.lblSaveNotes.BorderWidth = 0.0!
        Me.lblSaveNotes.CornerRadius = 5
        Me.lblSaveNotes.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSaveNotes.FillColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(99, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.lblSaveNotes.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.lblSaveNotes.ForeColor = System.Drawing.Color.White
        Me.lblSaveNotes.Image = Nothing
        Me.lblSaveNotes.Location = New System.Drawing.Point(4, 1)
        Me.lblSaveNotes.Margin = New System.Windows.Forms.Padding(4, 1, 1, 1)
        Me.lblSaveNotes.Name = "lblSaveNotes"
        Me.lblSaveNotes.Padding = New System.Windows.Forms.Padding(12, 5, 12, 5)
        Me.lblSaveNotes.Size = New System.Drawing.Size(86, 36)
        Me.lblSaveNotes.TabIndex = 5
        Me.lblSaveNotes.Text = "OK"
        Me.lblSaveNotes.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCancelNotes
        '
        Me.lblCancelNotes.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancelNotes.BackColor = System.Drawing.Color.Transparent
        Me.lblCancelNotes.BorderColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblCancelNotes.BorderWidth = 0.0!
        Me.lblCancelNotes.CornerRadius = 5
        Me.lblCancelNotes.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCancelNotes.FillColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblCancelNotes.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancelNotes.ForeColor = System.Drawing.Color.FromArgb(CType(CType(75, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(99, Byte), Integer))
        Me.lblCancelNotes.Image = Nothing
        Me.lblCancelNotes.Location = New System.Drawing.Point(98, 1)
        Me.lblCancelNotes.Margin = New System.Windows.Forms.Padding(7, 1, 4, 1)
        Me.lblCancelNotes.Name = "lblCancelNotes"
        Me.lblCancelNotes.Padding = New System.Windows.Forms.Padding(8, 5, 8, 5)
        Me.lblCancelNotes.Size = New System.Drawing.Size(78, 36)
        Me.lblCancelNotes.TabIndex = 6
        Me.lblCancelNotes.Text = "Cancel"
        Me.lblCancelNotes.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ShareNotes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(748, 625)
        Me.Controls.Add(Me.PnlCenter)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.MinimumSize = New System.Drawing.Size(642, 472)
        Me.Name = "ShareNotes"
        Me.Padding = New System.Windows.Forms.Padding(8, 0, 8, 8)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ShareNotes"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.PnlCenter, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.PnlCenter.ResumeLayout(False)
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PnlTop.ResumeLayout(False)
        CType(Me.dgvRole, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlGridFrame.ResumeLayout(False)
        CType(Me.dgvShareNotes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PnlAddUser.ResumeLayout(False)
        Me.PnlBottom.ResumeLayout(False)
        Me.PnlBottom.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PnlCenter As System.Windows.Forms.Panel
    Friend WithEvents PnlBottom As System.Windows.Forms.Panel
    Friend WithEvents lblCancelNotes As BELREDOR.Common.RoundedLabel
    Friend WithEvents lblSaveNotes As BELREDOR.Common.RoundedLabel
    Friend WithEvents PnlTop As System.Windows.Forms.Panel
    Friend WithEvents dgvShareNotes As System.Windows.Forms.DataGridView
    Friend WithEvents dgvUsers As System.Windows.Forms.DataGridView
    Friend WithEvents dgvRole As System.Windows.Forms.DataGridView
    Friend WithEvents PnlAddUser As Panel
    Friend WithEvents pnlGridFrame As Common.RoundedPanel
    Friend WithEvents lblAdd As Common.RoundedLabel
    Friend WithEvents txtUser As Common.FlatRoundedTextBox
    Friend WithEvents cboRole As Common.Roundedcombobox
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
End Class
