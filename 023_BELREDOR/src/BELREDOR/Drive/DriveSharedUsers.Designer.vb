Namespace BELREDOR.Drive
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DriveSharedUsers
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.PnlCenter = New System.Windows.Forms.Panel()
        Me.dgvUsers = New System.Windows.Forms.DataGridView()
        Me.PnlTop = New System.Windows.Forms.Panel()
        Me.dgvRole = New System.Windows.Forms.DataGridView()
        Me.dgvSharedUsers = New System.Windows.Forms.DataGridView()
        Me.PnlAddUser = New System.Windows.Forms.Panel()
        Me.txtUser = New BELREDOR.Common.FlatTextBox()
        Me.cboRole = New BELREDOR.Common.FlatDropDown()
        Me.lblAdd = New System.Windows.Forms.Label()
        Me.PnlBottom = New System.Windows.Forms.Panel()
        Me.lblClearUsers = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblSaveUsers = New System.Windows.Forms.Label()
        Me.lblCancelUsers = New System.Windows.Forms.Label()
        Me.pnlTitlebar.SuspendLayout()
        Me.PnlCenter.SuspendLayout()
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PnlTop.SuspendLayout()
        CType(Me.dgvRole, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvSharedUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PnlAddUser.SuspendLayout()
        Me.PnlBottom.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTitle.Size = New System.Drawing.Size(355, 25)
        Me.lblTitle.Text = "Share with Users - Output Messenger "
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(395, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblMin.Visible = False
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(420, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblMax.Visible = False
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.OM_icon
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(445, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(2, 0)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlTitlebar.Size = New System.Drawing.Size(495, 25)
        '
        'PnlCenter
        '
        Me.PnlCenter.BackColor = System.Drawing.Color.White
        Me.PnlCenter.Controls.Add(Me.dgvUsers)
        Me.PnlCenter.Controls.Add(Me.PnlTop)
        Me.PnlCenter.Controls.Add(Me.PnlAddUser)
        Me.PnlCenter.Controls.Add(Me.PnlBottom)
        Me.PnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlCenter.Location = New System.Drawing.Point(2, 25)
        Me.PnlCenter.Name = "PnlCenter"
        Me.PnlCenter.Size = New System.Drawing.Size(495, 379)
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
        Me.dgvUsers.Location = New System.Drawing.Point(145, 105)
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
        Me.dgvUsers.Size = New System.Drawing.Size(210, 87)
        Me.dgvUsers.TabIndex = 16
        Me.dgvUsers.Visible = False
        '
        'PnlTop
        '
        Me.PnlTop.BackColor = System.Drawing.Color.White
        Me.PnlTop.Controls.Add(Me.dgvRole)
        Me.PnlTop.Controls.Add(Me.dgvSharedUsers)
        Me.PnlTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlTop.Location = New System.Drawing.Point(0, 40)
        Me.PnlTop.MinimumSize = New System.Drawing.Size(150, 40)
        Me.PnlTop.Name = "PnlTop"
        Me.PnlTop.Size = New System.Drawing.Size(495, 299)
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
        Me.dgvRole.Location = New System.Drawing.Point(287, 179)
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
        Me.dgvRole.Size = New System.Drawing.Size(154, 62)
        Me.dgvRole.TabIndex = 17
        Me.dgvRole.Visible = False
        '
        'dgvSharedUsers
        '
        Me.dgvSharedUsers.AllowDrop = True
        Me.dgvSharedUsers.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.White
        Me.dgvSharedUsers.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvSharedUsers.BackgroundColor = System.Drawing.Color.White
        Me.dgvSharedUsers.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvSharedUsers.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvSharedUsers.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.dgvSharedUsers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvSharedUsers.ColumnHeadersVisible = False
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvSharedUsers.DefaultCellStyle = DataGridViewCellStyle3
        Me.dgvSharedUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvSharedUsers.GridColor = System.Drawing.Color.LightGray
        Me.dgvSharedUsers.Location = New System.Drawing.Point(0, 0)
        Me.dgvSharedUsers.MultiSelect = False
        Me.dgvSharedUsers.Name = "dgvSharedUsers"
        Me.dgvSharedUsers.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.dgvSharedUsers.RowHeadersVisible = False
        Me.dgvSharedUsers.RowTemplate.Height = 30
        Me.dgvSharedUsers.ShowEditingIcon = False
        Me.dgvSharedUsers.Size = New System.Drawing.Size(495, 299)
        Me.dgvSharedUsers.TabIndex = 7
        '
        'PnlAddUser
        '
        Me.PnlAddUser.BackColor = System.Drawing.Color.WhiteSmoke
        Me.PnlAddUser.Controls.Add(Me.txtUser)
        Me.PnlAddUser.Controls.Add(Me.cboRole)
        Me.PnlAddUser.Controls.Add(Me.lblAdd)
        Me.PnlAddUser.Dock = System.Windows.Forms.DockStyle.Top
        Me.PnlAddUser.Location = New System.Drawing.Point(0, 0)
        Me.PnlAddUser.MinimumSize = New System.Drawing.Size(150, 40)
        Me.PnlAddUser.Name = "PnlAddUser"
        Me.PnlAddUser.Size = New System.Drawing.Size(495, 40)
        Me.PnlAddUser.TabIndex = 18
        '
        'txtUser
        '
        Me.txtUser.BackColor = System.Drawing.Color.LightGray
        Me.txtUser.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtUser.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUser.ForeColor = System.Drawing.Color.Black
        Me.txtUser.Location = New System.Drawing.Point(5, 8)
        Me.txtUser.Margin = New System.Windows.Forms.Padding(1)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Padding = New System.Windows.Forms.Padding(1)
        Me.txtUser.ReadOnly = False
        Me.txtUser.Size = New System.Drawing.Size(300, 25)
        Me.txtUser.TabIndex = 2
        Me.txtUser.TabStop = False
        Me.txtUser.WaterMarkText = Nothing
        '
        'cboRole
        '
        Me.cboRole.BackColor = System.Drawing.Color.LightGray
        Me.cboRole.ComboBoxEnabled = True
        Me.cboRole.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRole.FlatBackColor = System.Drawing.Color.LightGray
        Me.cboRole.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboRole.Location = New System.Drawing.Point(311, 8)
        Me.cboRole.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.cboRole.Name = "cboRole"
        Me.cboRole.Padding = New System.Windows.Forms.Padding(1)
        Me.cboRole.Size = New System.Drawing.Size(124, 25)
        Me.cboRole.TabIndex = 3
        '
        'lblAdd
        '
        Me.lblAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblAdd.AutoSize = True
        Me.lblAdd.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblAdd.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAdd.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAdd.Location = New System.Drawing.Point(448, 8)
        Me.lblAdd.Name = "lblAdd"
        Me.lblAdd.Padding = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.lblAdd.Size = New System.Drawing.Size(39, 21)
        Me.lblAdd.TabIndex = 4
        Me.lblAdd.Text = "Add"
        Me.lblAdd.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PnlBottom
        '
        Me.PnlBottom.BackColor = System.Drawing.Color.White
        Me.PnlBottom.Controls.Add(Me.lblClearUsers)
        Me.PnlBottom.Controls.Add(Me.TableLayoutPanel1)
        Me.PnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PnlBottom.Location = New System.Drawing.Point(0, 339)
        Me.PnlBottom.MinimumSize = New System.Drawing.Size(150, 40)
        Me.PnlBottom.Name = "PnlBottom"
        Me.PnlBottom.Size = New System.Drawing.Size(495, 40)
        Me.PnlBottom.TabIndex = 1
        '
        'lblClearUsers
        '
        Me.lblClearUsers.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblClearUsers.AutoSize = True
        Me.lblClearUsers.BackColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.lblClearUsers.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblClearUsers.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClearUsers.ForeColor = System.Drawing.Color.White
        Me.lblClearUsers.Location = New System.Drawing.Point(7, 6)
        Me.lblClearUsers.Name = "lblClearUsers"
        Me.lblClearUsers.Padding = New System.Windows.Forms.Padding(8, 3, 8, 3)
        Me.lblClearUsers.Size = New System.Drawing.Size(91, 23)
        Me.lblClearUsers.TabIndex = 45
        Me.lblClearUsers.Text = "Clear Users"
        Me.lblClearUsers.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.lblSaveUsers, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblCancelUsers, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(371, 11)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(119, 23)
        Me.TableLayoutPanel1.TabIndex = 44
        '
        'lblSaveUsers
        '
        Me.lblSaveUsers.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSaveUsers.AutoSize = True
        Me.lblSaveUsers.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblSaveUsers.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSaveUsers.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSaveUsers.ForeColor = System.Drawing.Color.White
        Me.lblSaveUsers.Location = New System.Drawing.Point(3, 0)
        Me.lblSaveUsers.Name = "lblSaveUsers"
        Me.lblSaveUsers.Padding = New System.Windows.Forms.Padding(8, 3, 8, 3)
        Me.lblSaveUsers.Size = New System.Drawing.Size(51, 23)
        Me.lblSaveUsers.TabIndex = 5
        Me.lblSaveUsers.Text = "Save"
        Me.lblSaveUsers.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCancelUsers
        '
        Me.lblCancelUsers.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancelUsers.AutoSize = True
        Me.lblCancelUsers.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblCancelUsers.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCancelUsers.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancelUsers.Location = New System.Drawing.Point(60, 0)
        Me.lblCancelUsers.Name = "lblCancelUsers"
        Me.lblCancelUsers.Padding = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.lblCancelUsers.Size = New System.Drawing.Size(56, 23)
        Me.lblCancelUsers.TabIndex = 6
        Me.lblCancelUsers.Text = "Cancel"
        Me.lblCancelUsers.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'DriveSharedUsers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(499, 406)
        Me.Controls.Add(Me.PnlCenter)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.MinimumSize = New System.Drawing.Size(428, 307)
        Me.Name = "DriveSharedUsers"
        Me.Padding = New System.Windows.Forms.Padding(2, 0, 2, 2)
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
        CType(Me.dgvSharedUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PnlAddUser.ResumeLayout(False)
        Me.PnlAddUser.PerformLayout()
        Me.PnlBottom.ResumeLayout(False)
        Me.PnlBottom.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PnlCenter As System.Windows.Forms.Panel
    Friend WithEvents PnlBottom As System.Windows.Forms.Panel
    Friend WithEvents lblCancelUsers As System.Windows.Forms.Label
    Friend WithEvents lblSaveUsers As System.Windows.Forms.Label
    Friend WithEvents PnlTop As System.Windows.Forms.Panel
    Friend WithEvents dgvSharedUsers As System.Windows.Forms.DataGridView
    Friend WithEvents dgvUsers As DataGridView
    Friend WithEvents dgvRole As DataGridView
    Friend WithEvents PnlAddUser As Panel
    Friend WithEvents lblAdd As Label
    Public WithEvents txtUser As Common.FlatTextBox
    Friend WithEvents cboRole As Common.FlatDropDown
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents lblClearUsers As Label
End Class
End Namespace
