<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class DeskConfiguration
    Inherits BELREDOR.Plugin.Configuration

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DeskConfiguration))
        Me.dgvUsers = New System.Windows.Forms.DataGridView()
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.chkAppearOffline = New System.Windows.Forms.CheckBox()
        Me.btnTestConnection = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.pnlLinkerver = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlAdvance = New System.Windows.Forms.Panel()
        Me.rdoSelfHosted = New System.Windows.Forms.RadioButton()
        Me.rdoCloud = New System.Windows.Forms.RadioButton()
        Me.txtSelfHostUrl = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlButtons.SuspendLayout()
        Me.pnlLinkerver.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlAdvance.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgvUsers
        '
        Me.dgvUsers.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.White
        Me.dgvUsers.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvUsers.BackgroundColor = System.Drawing.Color.White
        Me.dgvUsers.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvUsers.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer))
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvUsers.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.dgvUsers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvUsers.DefaultCellStyle = DataGridViewCellStyle3
        Me.dgvUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvUsers.Location = New System.Drawing.Point(0, 90)
        Me.dgvUsers.MultiSelect = False
        Me.dgvUsers.Name = "dgvUsers"
        Me.dgvUsers.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.dgvUsers.RowHeadersVisible = False
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dgvUsers.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.dgvUsers.RowTemplate.Height = 30
        Me.dgvUsers.ShowEditingIcon = False
        Me.dgvUsers.Size = New System.Drawing.Size(668, 385)
        Me.dgvUsers.TabIndex = 1
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.chkAppearOffline)
        Me.pnlButtons.Controls.Add(Me.btnTestConnection)
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Controls.Add(Me.btnSave)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(0, 475)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Size = New System.Drawing.Size(668, 77)
        Me.pnlButtons.TabIndex = 2
        '
        'chkAppearOffline
        '
        Me.chkAppearOffline.AutoSize = True
        Me.chkAppearOffline.Location = New System.Drawing.Point(17, 12)
        Me.chkAppearOffline.Name = "chkAppearOffline"
        Me.chkAppearOffline.Size = New System.Drawing.Size(346, 17)
        Me.chkAppearOffline.TabIndex = 6
        Me.chkAppearOffline.Text = "Set ""Appear Offline"" status if operator is in a state other than Online."
        Me.chkAppearOffline.UseVisualStyleBackColor = True
        '
        'btnTestConnection
        '
        Me.btnTestConnection.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnection.Location = New System.Drawing.Point(16, 43)
        Me.btnTestConnection.Name = "btnTestConnection"
        Me.btnTestConnection.Size = New System.Drawing.Size(180, 23)
        Me.btnTestConnection.TabIndex = 5
        Me.btnTestConnection.Text = "Test Connection / User Accounts"
        Me.btnTestConnection.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(580, 43)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Location = New System.Drawing.Point(499, 43)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'pnlLinkerver
        '
        Me.pnlLinkerver.Controls.Add(Me.PictureBox1)
        Me.pnlLinkerver.Controls.Add(Me.lblTitle)
        Me.pnlLinkerver.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlLinkerver.Location = New System.Drawing.Point(0, 0)
        Me.pnlLinkerver.Name = "pnlLinkerver"
        Me.pnlLinkerver.Size = New System.Drawing.Size(668, 43)
        Me.pnlLinkerver.TabIndex = 3
        '
        'PictureBox1
        '
        Me.PictureBox1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PictureBox1.Image = Global.BELREDOR.Desk.My.Resources.Resources.services_g
        Me.PictureBox1.Location = New System.Drawing.Point(639, 15)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(16, 16)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 6
        Me.PictureBox1.TabStop = False
        Me.PictureBox1.Tag = ""
        Me.ToolTip1.SetToolTip(Me.PictureBox1, "Advanced Settings")
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(12, 13)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(418, 20)
        Me.lblTitle.TabIndex = 5
        Me.lblTitle.Text = "Map Output Messenger Users with Output Desk User Accounts"
        '
        'pnlAdvance
        '
        Me.pnlAdvance.BackColor = System.Drawing.Color.White
        Me.pnlAdvance.Controls.Add(Me.rdoSelfHosted)
        Me.pnlAdvance.Controls.Add(Me.rdoCloud)
        Me.pnlAdvance.Controls.Add(Me.txtSelfHostUrl)
        Me.pnlAdvance.Controls.Add(Me.Label1)
        Me.pnlAdvance.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlAdvance.Location = New System.Drawing.Point(0, 43)
        Me.pnlAdvance.Name = "pnlAdvance"
        Me.pnlAdvance.Size = New System.Drawing.Size(668, 47)
        Me.pnlAdvance.TabIndex = 4
        Me.pnlAdvance.Visible = False
        '
        'rdoSelfHosted
        '
        Me.rdoSelfHosted.AutoSize = True
        Me.rdoSelfHosted.Location = New System.Drawing.Point(211, 15)
        Me.rdoSelfHosted.Name = "rdoSelfHosted"
        Me.rdoSelfHosted.Size = New System.Drawing.Size(80, 17)
        Me.rdoSelfHosted.TabIndex = 3
        Me.rdoSelfHosted.TabStop = True
        Me.rdoSelfHosted.Text = "Self-Hosted"
        Me.rdoSelfHosted.UseVisualStyleBackColor = True
        '
        'rdoCloud
        '
        Me.rdoCloud.AutoSize = True
        Me.rdoCloud.Location = New System.Drawing.Point(130, 14)
        Me.rdoCloud.Name = "rdoCloud"
        Me.rdoCloud.Size = New System.Drawing.Size(52, 17)
        Me.rdoCloud.TabIndex = 2
        Me.rdoCloud.TabStop = True
        Me.rdoCloud.Text = "Cloud"
        Me.rdoCloud.UseVisualStyleBackColor = True
        '
        'txtSelfHostUrl
        '
        Me.txtSelfHostUrl.Location = New System.Drawing.Point(297, 13)
        Me.txtSelfHostUrl.Name = "txtSelfHostUrl"
        Me.txtSelfHostUrl.Size = New System.Drawing.Size(358, 20)
        Me.txtSelfHostUrl.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(112, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Control Panel Domain:"
        '
        'DeskConfiguration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(668, 552)
        Me.Controls.Add(Me.dgvUsers)
        Me.Controls.Add(Me.pnlAdvance)
        Me.Controls.Add(Me.pnlLinkerver)
        Me.Controls.Add(Me.pnlButtons)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "DeskConfiguration"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Output Desk"
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlButtons.ResumeLayout(False)
        Me.pnlButtons.PerformLayout()
        Me.pnlLinkerver.ResumeLayout(False)
        Me.pnlLinkerver.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlAdvance.ResumeLayout(False)
        Me.pnlAdvance.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents dgvUsers As DataGridView
    Friend WithEvents pnlButtons As Panel
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnSave As Button
    Friend WithEvents pnlLinkerver As Panel
    Friend WithEvents lblTitle As Label
    Friend WithEvents btnTestConnection As Button
    Friend WithEvents chkAppearOffline As CheckBox
    Friend WithEvents pnlAdvance As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents txtSelfHostUrl As TextBox
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents rdoSelfHosted As RadioButton
    Friend WithEvents rdoCloud As RadioButton
    Friend WithEvents ToolTip1 As ToolTip
End Class
