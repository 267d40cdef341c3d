<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class NewDeskConfiguration
	Inherits BELREDOR.Plugin.Configuration

	'Component overrides dispose to clean up the component list.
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

	'Required by the Component Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Component Designer
	'It can be modified using the Component Designer.  Do not modify it
	'using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NewDeskConfiguration))
		Me.pnlButtons = New System.Windows.Forms.Panel()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.chkInternalTicketingSystem = New System.Windows.Forms.CheckBox()
		Me.chkAppearOffline = New System.Windows.Forms.CheckBox()
		Me.btnCancel = New System.Windows.Forms.Button()
		Me.btnSave = New System.Windows.Forms.Button()
		Me.pnlLinkerver = New System.Windows.Forms.Panel()
		Me.PictureBox1 = New System.Windows.Forms.PictureBox()
		Me.lblTitle = New System.Windows.Forms.Label()
		Me.pnlAdvance = New System.Windows.Forms.Panel()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.lnkToken = New System.Windows.Forms.LinkLabel()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.txtAppToken = New System.Windows.Forms.TextBox()
		Me.rdoSelfHosted = New System.Windows.Forms.RadioButton()
		Me.rdoCloud = New System.Windows.Forms.RadioButton()
		Me.txtSelfHostUrl = New System.Windows.Forms.TextBox()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.lstUsers = New System.Windows.Forms.ListView()
		Me.ListViewSmallImageList = New System.Windows.Forms.ImageList(Me.components)
		Me.pnlUsers = New System.Windows.Forms.Panel()
		Me.chkSelectAll = New System.Windows.Forms.CheckBox()
		Me.pnlButtons.SuspendLayout()
		Me.pnlLinkerver.SuspendLayout()
		CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.pnlAdvance.SuspendLayout()
		Me.pnlUsers.SuspendLayout()
		Me.SuspendLayout()
		'
		'pnlButtons
		'
		Me.pnlButtons.Controls.Add(Me.Label4)
		Me.pnlButtons.Controls.Add(Me.chkInternalTicketingSystem)
		Me.pnlButtons.Controls.Add(Me.chkAppearOffline)
		Me.pnlButtons.Controls.Add(Me.btnCancel)
		Me.pnlButtons.Controls.Add(Me.btnSave)
		Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.pnlButtons.Location = New System.Drawing.Point(0, 491)
		Me.pnlButtons.Name = "pnlButtons"
		Me.pnlButtons.Size = New System.Drawing.Size(668, 113)
		Me.pnlButtons.TabIndex = 2
		'
		'Label4
		'
		Me.Label4.AutoSize = True
		Me.Label4.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label4.ForeColor = System.Drawing.SystemColors.ControlDarkDark
		Me.Label4.Location = New System.Drawing.Point(34, 32)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(331, 13)
		Me.Label4.TabIndex = 8
		Me.Label4.Text = "Allows Users to post tickets && Logged-in Operators to respond"
		'
		'chkInternalTicketingSystem
		'
		Me.chkInternalTicketingSystem.AutoSize = True
		Me.chkInternalTicketingSystem.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkInternalTicketingSystem.Location = New System.Drawing.Point(17, 13)
		Me.chkInternalTicketingSystem.Name = "chkInternalTicketingSystem"
		Me.chkInternalTicketingSystem.Size = New System.Drawing.Size(204, 19)
		Me.chkInternalTicketingSystem.TabIndex = 7
		Me.chkInternalTicketingSystem.Text = "Enable Internal Ticketing System"
		Me.chkInternalTicketingSystem.UseVisualStyleBackColor = True
		'
		'chkAppearOffline
		'
		Me.chkAppearOffline.AutoSize = True
		Me.chkAppearOffline.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkAppearOffline.Location = New System.Drawing.Point(17, 52)
		Me.chkAppearOffline.Name = "chkAppearOffline"
		Me.chkAppearOffline.Size = New System.Drawing.Size(389, 19)
		Me.chkAppearOffline.TabIndex = 6
		Me.chkAppearOffline.Text = "Set ""Appear Offline"" status if operator is in a state other than Online."
		Me.chkAppearOffline.UseVisualStyleBackColor = True
		'
		'btnCancel
		'
		Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnCancel.Location = New System.Drawing.Point(580, 79)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.Size = New System.Drawing.Size(75, 23)
		Me.btnCancel.TabIndex = 4
		Me.btnCancel.Text = "Cancel"
		Me.btnCancel.UseVisualStyleBackColor = True
		'
		'btnSave
		'
		Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnSave.Location = New System.Drawing.Point(499, 79)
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
		Me.PictureBox1.Visible = False
		'
		'lblTitle
		'
		Me.lblTitle.AutoSize = True
		Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblTitle.Location = New System.Drawing.Point(12, 13)
		Me.lblTitle.Name = "lblTitle"
		Me.lblTitle.Size = New System.Drawing.Size(382, 20)
		Me.lblTitle.TabIndex = 5
		Me.lblTitle.Text = "Enable Output Desk plug-in access for the selected users"
		'
		'pnlAdvance
		'
		Me.pnlAdvance.BackColor = System.Drawing.Color.White
		Me.pnlAdvance.Controls.Add(Me.Label3)
		Me.pnlAdvance.Controls.Add(Me.lnkToken)
		Me.pnlAdvance.Controls.Add(Me.Label2)
		Me.pnlAdvance.Controls.Add(Me.txtAppToken)
		Me.pnlAdvance.Controls.Add(Me.rdoSelfHosted)
		Me.pnlAdvance.Controls.Add(Me.rdoCloud)
		Me.pnlAdvance.Controls.Add(Me.txtSelfHostUrl)
		Me.pnlAdvance.Controls.Add(Me.Label1)
		Me.pnlAdvance.Dock = System.Windows.Forms.DockStyle.Top
		Me.pnlAdvance.Location = New System.Drawing.Point(0, 43)
		Me.pnlAdvance.Name = "pnlAdvance"
		Me.pnlAdvance.Size = New System.Drawing.Size(668, 94)
		Me.pnlAdvance.TabIndex = 4
		'
		'Label3
		'
		Me.Label3.AutoSize = True
		Me.Label3.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label3.ForeColor = System.Drawing.SystemColors.ControlDarkDark
		Me.Label3.Location = New System.Drawing.Point(13, 68)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(400, 13)
		Me.Label3.TabIndex = 7
		Me.Label3.Text = "Apply the token obtained from Output Desk application to authorize access."
		'
		'lnkToken
		'
		Me.lnkToken.AutoSize = True
		Me.lnkToken.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lnkToken.Location = New System.Drawing.Point(384, 49)
		Me.lnkToken.Name = "lnkToken"
		Me.lnkToken.Size = New System.Drawing.Size(63, 15)
		Me.lnkToken.TabIndex = 6
		Me.lnkToken.TabStop = True
		Me.lnkToken.Text = "Get Token"
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.Location = New System.Drawing.Point(13, 47)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(68, 15)
		Me.Label2.TabIndex = 5
		Me.Label2.Text = "App Token:"
		'
		'txtAppToken
		'
		Me.txtAppToken.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtAppToken.Location = New System.Drawing.Point(82, 45)
		Me.txtAppToken.Name = "txtAppToken"
		Me.txtAppToken.Size = New System.Drawing.Size(296, 21)
		Me.txtAppToken.TabIndex = 4
		'
		'rdoSelfHosted
		'
		Me.rdoSelfHosted.AutoSize = True
		Me.rdoSelfHosted.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.rdoSelfHosted.Location = New System.Drawing.Point(211, 14)
		Me.rdoSelfHosted.Name = "rdoSelfHosted"
		Me.rdoSelfHosted.Size = New System.Drawing.Size(89, 19)
		Me.rdoSelfHosted.TabIndex = 3
		Me.rdoSelfHosted.TabStop = True
		Me.rdoSelfHosted.Text = "Self-Hosted"
		Me.rdoSelfHosted.UseVisualStyleBackColor = True
		'
		'rdoCloud
		'
		Me.rdoCloud.AutoSize = True
		Me.rdoCloud.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.rdoCloud.Location = New System.Drawing.Point(146, 14)
		Me.rdoCloud.Name = "rdoCloud"
		Me.rdoCloud.Size = New System.Drawing.Size(57, 19)
		Me.rdoCloud.TabIndex = 2
		Me.rdoCloud.TabStop = True
		Me.rdoCloud.Text = "Cloud"
		Me.rdoCloud.UseVisualStyleBackColor = True
		'
		'txtSelfHostUrl
		'
		Me.txtSelfHostUrl.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtSelfHostUrl.Location = New System.Drawing.Point(303, 14)
		Me.txtSelfHostUrl.Name = "txtSelfHostUrl"
		Me.txtSelfHostUrl.Size = New System.Drawing.Size(349, 21)
		Me.txtSelfHostUrl.TabIndex = 1
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.Location = New System.Drawing.Point(12, 15)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(131, 15)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "Control Panel Domain:"
		'
		'lstUsers
		'
		Me.lstUsers.CheckBoxes = True
		Me.lstUsers.Dock = System.Windows.Forms.DockStyle.Fill
		Me.lstUsers.Font = New System.Drawing.Font("Segoe UI", 9.75!)
		Me.lstUsers.FullRowSelect = True
		Me.lstUsers.Location = New System.Drawing.Point(17, 30)
		Me.lstUsers.Margin = New System.Windows.Forms.Padding(4)
		Me.lstUsers.MinimumSize = New System.Drawing.Size(4, 100)
		Me.lstUsers.Name = "lstUsers"
		Me.lstUsers.Size = New System.Drawing.Size(639, 314)
		Me.lstUsers.SmallImageList = Me.ListViewSmallImageList
		Me.lstUsers.TabIndex = 11
		Me.lstUsers.UseCompatibleStateImageBehavior = False
		Me.lstUsers.View = System.Windows.Forms.View.List
		'
		'ListViewSmallImageList
		'
		Me.ListViewSmallImageList.ImageStream = CType(resources.GetObject("ListViewSmallImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
		Me.ListViewSmallImageList.TransparentColor = System.Drawing.Color.Transparent
		Me.ListViewSmallImageList.Images.SetKeyName(0, "MALE")
		Me.ListViewSmallImageList.Images.SetKeyName(1, "MALE_MANAGER")
		Me.ListViewSmallImageList.Images.SetKeyName(2, "ADMIN")
		'
		'pnlUsers
		'
		Me.pnlUsers.BackColor = System.Drawing.Color.White
		Me.pnlUsers.Controls.Add(Me.chkSelectAll)
		Me.pnlUsers.Controls.Add(Me.lstUsers)
		Me.pnlUsers.Dock = System.Windows.Forms.DockStyle.Fill
		Me.pnlUsers.Location = New System.Drawing.Point(0, 137)
		Me.pnlUsers.Name = "pnlUsers"
		Me.pnlUsers.Padding = New System.Windows.Forms.Padding(17, 30, 12, 10)
		Me.pnlUsers.Size = New System.Drawing.Size(668, 354)
		Me.pnlUsers.TabIndex = 12
		'
		'chkSelectAll
		'
		Me.chkSelectAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.chkSelectAll.AutoSize = True
		Me.chkSelectAll.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkSelectAll.Location = New System.Drawing.Point(587, 8)
		Me.chkSelectAll.Name = "chkSelectAll"
		Me.chkSelectAll.Size = New System.Drawing.Size(74, 19)
		Me.chkSelectAll.TabIndex = 73
		Me.chkSelectAll.Text = "Select All"
		Me.chkSelectAll.UseVisualStyleBackColor = True
		'
		'NewDeskConfiguration
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(668, 604)
		Me.Controls.Add(Me.pnlUsers)
		Me.Controls.Add(Me.pnlAdvance)
		Me.Controls.Add(Me.pnlLinkerver)
		Me.Controls.Add(Me.pnlButtons)
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.KeyPreview = True
		Me.Name = "NewDeskConfiguration"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Output Desk"
		Me.pnlButtons.ResumeLayout(False)
		Me.pnlButtons.PerformLayout()
		Me.pnlLinkerver.ResumeLayout(False)
		Me.pnlLinkerver.PerformLayout()
		CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.pnlAdvance.ResumeLayout(False)
		Me.pnlAdvance.PerformLayout()
		Me.pnlUsers.ResumeLayout(False)
		Me.pnlUsers.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents pnlButtons As Panel
	Friend WithEvents btnCancel As Button
	Friend WithEvents btnSave As Button
	Friend WithEvents pnlLinkerver As Panel
	Friend WithEvents lblTitle As Label
	Friend WithEvents chkAppearOffline As CheckBox
	Friend WithEvents pnlAdvance As Panel
	Friend WithEvents Label1 As Label
	Friend WithEvents txtSelfHostUrl As TextBox
	Friend WithEvents PictureBox1 As PictureBox
	Friend WithEvents rdoSelfHosted As RadioButton
	Friend WithEvents rdoCloud As RadioButton
	Friend WithEvents ToolTip1 As ToolTip
	Friend WithEvents lstUsers As ListView
	Friend WithEvents ListViewSmallImageList As ImageList
	Friend WithEvents pnlUsers As Panel
	Friend WithEvents txtAppToken As TextBox
	Friend WithEvents Label2 As Label
	Friend WithEvents chkInternalTicketingSystem As CheckBox
	Friend WithEvents lnkToken As LinkLabel
	Friend WithEvents Label3 As Label
	Friend WithEvents Label4 As Label
	Friend WithEvents chkSelectAll As CheckBox
End Class
