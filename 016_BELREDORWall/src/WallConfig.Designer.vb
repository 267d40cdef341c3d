<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WallConfig
    Inherits BELREDOR.Plugin.Configuration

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WallConfig))
        Me.pnlConfiguration = New System.Windows.Forms.Panel()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.lstUsers = New System.Windows.Forms.ListView()
        Me.SmallIconImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.pnlSelectedGroups = New System.Windows.Forms.Panel()
        Me.optGrandGroup = New System.Windows.Forms.RadioButton()
        Me.optDeniedGroup = New System.Windows.Forms.RadioButton()
        Me.optNoneGroup = New System.Windows.Forms.RadioButton()
        Me.rdoMySQLServer = New System.Windows.Forms.RadioButton()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.rdoBuiltInMySQLService = New System.Windows.Forms.RadioButton()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.pnlMySQLService = New System.Windows.Forms.Panel()
        Me.lblMySQLTestConnection = New System.Windows.Forms.LinkLabel()
        Me.txtMySQLUsername = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtMySQLDatabase = New System.Windows.Forms.TextBox()
        Me.txtMySQLServerPort = New System.Windows.Forms.TextBox()
        Me.txtMySQLPassword = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtMySQLServer = New System.Windows.Forms.TextBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlTitle = New System.Windows.Forms.Panel()
        Me.pnlConfiguration.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.pnlSelectedGroups.SuspendLayout()
        Me.pnlMySQLService.SuspendLayout()
        Me.pnlButtons.SuspendLayout()
        Me.pnlTitle.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlConfiguration
        '
        Me.pnlConfiguration.AutoScroll = True
        Me.pnlConfiguration.BackColor = System.Drawing.Color.White
        Me.pnlConfiguration.Controls.Add(Me.pnlBottom)
        Me.pnlConfiguration.Controls.Add(Me.pnlTop)
        Me.pnlConfiguration.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlConfiguration.Location = New System.Drawing.Point(0, 43)
        Me.pnlConfiguration.Name = "pnlConfiguration"
        Me.pnlConfiguration.Size = New System.Drawing.Size(504, 479)
        Me.pnlConfiguration.TabIndex = 77
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.lstUsers)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBottom.Location = New System.Drawing.Point(0, 302)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Padding = New System.Windows.Forms.Padding(22, 0, 22, 22)
        Me.pnlBottom.Size = New System.Drawing.Size(504, 177)
        Me.pnlBottom.TabIndex = 136
        '
        'lstUsers
        '
        Me.lstUsers.CheckBoxes = True
        Me.lstUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstUsers.FullRowSelect = True
        Me.lstUsers.Location = New System.Drawing.Point(22, 0)
        Me.lstUsers.Margin = New System.Windows.Forms.Padding(4)
        Me.lstUsers.MinimumSize = New System.Drawing.Size(4, 100)
        Me.lstUsers.Name = "lstUsers"
        Me.lstUsers.Size = New System.Drawing.Size(460, 155)
        Me.lstUsers.SmallImageList = Me.SmallIconImageList
        Me.lstUsers.TabIndex = 10
        Me.lstUsers.UseCompatibleStateImageBehavior = False
        Me.lstUsers.View = System.Windows.Forms.View.Details
        '
        'SmallIconImageList
        '
        Me.SmallIconImageList.ImageStream = CType(resources.GetObject("SmallIconImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.SmallIconImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.SmallIconImageList.Images.SetKeyName(0, "Group.gif")
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.Label7)
        Me.pnlTop.Controls.Add(Me.pnlSelectedGroups)
        Me.pnlTop.Controls.Add(Me.rdoMySQLServer)
        Me.pnlTop.Controls.Add(Me.Label5)
        Me.pnlTop.Controls.Add(Me.rdoBuiltInMySQLService)
        Me.pnlTop.Controls.Add(Me.Label8)
        Me.pnlTop.Controls.Add(Me.pnlMySQLService)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(504, 302)
        Me.pnlTop.TabIndex = 135
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(17, 10)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(136, 25)
        Me.Label7.TabIndex = 128
        Me.Label7.Text = "MySQL Service"
        '
        'pnlSelectedGroups
        '
        Me.pnlSelectedGroups.Controls.Add(Me.optGrandGroup)
        Me.pnlSelectedGroups.Controls.Add(Me.optDeniedGroup)
        Me.pnlSelectedGroups.Controls.Add(Me.optNoneGroup)
        Me.pnlSelectedGroups.Location = New System.Drawing.Point(150, 274)
        Me.pnlSelectedGroups.Name = "pnlSelectedGroups"
        Me.pnlSelectedGroups.Size = New System.Drawing.Size(308, 23)
        Me.pnlSelectedGroups.TabIndex = 134
        '
        'optGrandGroup
        '
        Me.optGrandGroup.AutoSize = True
        Me.optGrandGroup.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optGrandGroup.Location = New System.Drawing.Point(10, 1)
        Me.optGrandGroup.Margin = New System.Windows.Forms.Padding(4)
        Me.optGrandGroup.Name = "optGrandGroup"
        Me.optGrandGroup.Size = New System.Drawing.Size(57, 21)
        Me.optGrandGroup.TabIndex = 8
        Me.optGrandGroup.Text = "Allow"
        Me.optGrandGroup.UseVisualStyleBackColor = True
        '
        'optDeniedGroup
        '
        Me.optDeniedGroup.AutoSize = True
        Me.optDeniedGroup.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optDeniedGroup.Location = New System.Drawing.Point(97, 1)
        Me.optDeniedGroup.Margin = New System.Windows.Forms.Padding(4)
        Me.optDeniedGroup.Name = "optDeniedGroup"
        Me.optDeniedGroup.Size = New System.Drawing.Size(55, 21)
        Me.optDeniedGroup.TabIndex = 9
        Me.optDeniedGroup.Text = "Deny"
        Me.optDeniedGroup.UseVisualStyleBackColor = True
        '
        'optNoneGroup
        '
        Me.optNoneGroup.AutoSize = True
        Me.optNoneGroup.Checked = True
        Me.optNoneGroup.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optNoneGroup.Location = New System.Drawing.Point(183, 1)
        Me.optNoneGroup.Margin = New System.Windows.Forms.Padding(4)
        Me.optNoneGroup.Name = "optNoneGroup"
        Me.optNoneGroup.Size = New System.Drawing.Size(109, 21)
        Me.optNoneGroup.TabIndex = 13
        Me.optNoneGroup.TabStop = True
        Me.optNoneGroup.Text = "No Restriction"
        Me.optNoneGroup.UseVisualStyleBackColor = True
        '
        'rdoMySQLServer
        '
        Me.rdoMySQLServer.AutoSize = True
        Me.rdoMySQLServer.Location = New System.Drawing.Point(22, 72)
        Me.rdoMySQLServer.Name = "rdoMySQLServer"
        Me.rdoMySQLServer.Size = New System.Drawing.Size(384, 17)
        Me.rdoMySQLServer.TabIndex = 129
        Me.rdoMySQLServer.TabStop = True
        Me.rdoMySQLServer.Text = "MySQL Server  (Requires MySQL Server to be already installed and running)"
        Me.rdoMySQLServer.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(19, 275)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(128, 17)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "For selected groups:"
        '
        'rdoBuiltInMySQLService
        '
        Me.rdoBuiltInMySQLService.AutoSize = True
        Me.rdoBuiltInMySQLService.Location = New System.Drawing.Point(22, 47)
        Me.rdoBuiltInMySQLService.Name = "rdoBuiltInMySQLService"
        Me.rdoBuiltInMySQLService.Size = New System.Drawing.Size(143, 17)
        Me.rdoBuiltInMySQLService.TabIndex = 130
        Me.rdoBuiltInMySQLService.TabStop = True
        Me.rdoBuiltInMySQLService.Text = "Built-in MySQL Database"
        Me.rdoBuiltInMySQLService.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(17, 241)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(169, 25)
        Me.Label8.TabIndex = 133
        Me.Label8.Text = "Access Restrictions"
        '
        'pnlMySQLService
        '
        Me.pnlMySQLService.Controls.Add(Me.lblMySQLTestConnection)
        Me.pnlMySQLService.Controls.Add(Me.txtMySQLUsername)
        Me.pnlMySQLService.Controls.Add(Me.Label4)
        Me.pnlMySQLService.Controls.Add(Me.Label3)
        Me.pnlMySQLService.Controls.Add(Me.Label6)
        Me.pnlMySQLService.Controls.Add(Me.txtMySQLDatabase)
        Me.pnlMySQLService.Controls.Add(Me.txtMySQLServerPort)
        Me.pnlMySQLService.Controls.Add(Me.txtMySQLPassword)
        Me.pnlMySQLService.Controls.Add(Me.Label2)
        Me.pnlMySQLService.Controls.Add(Me.Label1)
        Me.pnlMySQLService.Controls.Add(Me.txtMySQLServer)
        Me.pnlMySQLService.Location = New System.Drawing.Point(22, 95)
        Me.pnlMySQLService.Name = "pnlMySQLService"
        Me.pnlMySQLService.Size = New System.Drawing.Size(347, 139)
        Me.pnlMySQLService.TabIndex = 131
        '
        'lblMySQLTestConnection
        '
        Me.lblMySQLTestConnection.AutoSize = True
        Me.lblMySQLTestConnection.Location = New System.Drawing.Point(255, 119)
        Me.lblMySQLTestConnection.Name = "lblMySQLTestConnection"
        Me.lblMySQLTestConnection.Size = New System.Drawing.Size(85, 13)
        Me.lblMySQLTestConnection.TabIndex = 132
        Me.lblMySQLTestConnection.TabStop = True
        Me.lblMySQLTestConnection.Text = "Test Connection"
        '
        'txtMySQLUsername
        '
        Me.txtMySQLUsername.Location = New System.Drawing.Point(86, 68)
        Me.txtMySQLUsername.MaxLength = 100
        Me.txtMySQLUsername.Name = "txtMySQLUsername"
        Me.txtMySQLUsername.Size = New System.Drawing.Size(250, 20)
        Me.txtMySQLUsername.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(16, 68)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(61, 13)
        Me.Label4.TabIndex = 76
        Me.Label4.Text = "Username: "
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(16, 96)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(59, 13)
        Me.Label3.TabIndex = 77
        Me.Label3.Text = "Password: "
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(218, 12)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(35, 17)
        Me.Label6.TabIndex = 81
        Me.Label6.Text = "Port:"
        '
        'txtMySQLDatabase
        '
        Me.txtMySQLDatabase.Location = New System.Drawing.Point(86, 40)
        Me.txtMySQLDatabase.MaxLength = 100
        Me.txtMySQLDatabase.Name = "txtMySQLDatabase"
        Me.txtMySQLDatabase.Size = New System.Drawing.Size(250, 20)
        Me.txtMySQLDatabase.TabIndex = 2
        '
        'txtMySQLServerPort
        '
        Me.txtMySQLServerPort.Location = New System.Drawing.Point(254, 12)
        Me.txtMySQLServerPort.MaxLength = 100
        Me.txtMySQLServerPort.Name = "txtMySQLServerPort"
        Me.txtMySQLServerPort.Size = New System.Drawing.Size(82, 20)
        Me.txtMySQLServerPort.TabIndex = 1
        '
        'txtMySQLPassword
        '
        Me.txtMySQLPassword.Location = New System.Drawing.Point(86, 96)
        Me.txtMySQLPassword.MaxLength = 100
        Me.txtMySQLPassword.Name = "txtMySQLPassword"
        Me.txtMySQLPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtMySQLPassword.Size = New System.Drawing.Size(250, 20)
        Me.txtMySQLPassword.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 40)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(59, 13)
        Me.Label2.TabIndex = 75
        Me.Label2.Text = "Database: "
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(16, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(43, 17)
        Me.Label1.TabIndex = 74
        Me.Label1.Text = "Sever:"
        '
        'txtMySQLServer
        '
        Me.txtMySQLServer.Location = New System.Drawing.Point(86, 12)
        Me.txtMySQLServer.MaxLength = 100
        Me.txtMySQLServer.Name = "txtMySQLServer"
        Me.txtMySQLServer.Size = New System.Drawing.Size(125, 20)
        Me.txtMySQLServer.TabIndex = 0
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(416, 11)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(335, 11)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 25)
        Me.btnSave.TabIndex = 6
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Controls.Add(Me.btnSave)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(0, 522)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Size = New System.Drawing.Size(504, 45)
        Me.pnlButtons.TabIndex = 75
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(16, 13)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(183, 20)
        Me.lblTitle.TabIndex = 5
        Me.lblTitle.Text = "Output Wall Configuration"
        '
        'pnlTitle
        '
        Me.pnlTitle.Controls.Add(Me.lblTitle)
        Me.pnlTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTitle.Location = New System.Drawing.Point(0, 0)
        Me.pnlTitle.Name = "pnlTitle"
        Me.pnlTitle.Size = New System.Drawing.Size(504, 43)
        Me.pnlTitle.TabIndex = 76
        '
        'WallConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(504, 567)
        Me.Controls.Add(Me.pnlConfiguration)
        Me.Controls.Add(Me.pnlButtons)
        Me.Controls.Add(Me.pnlTitle)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "WallConfig"
        Me.Text = "Output Wall"
        Me.pnlConfiguration.ResumeLayout(False)
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        Me.pnlSelectedGroups.ResumeLayout(False)
        Me.pnlSelectedGroups.PerformLayout()
        Me.pnlMySQLService.ResumeLayout(False)
        Me.pnlMySQLService.PerformLayout()
        Me.pnlButtons.ResumeLayout(False)
        Me.pnlTitle.ResumeLayout(False)
        Me.pnlTitle.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlConfiguration As System.Windows.Forms.Panel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents pnlTitle As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtMySQLServer As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtMySQLPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtMySQLDatabase As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtMySQLUsername As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtMySQLServerPort As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents rdoMySQLServer As System.Windows.Forms.RadioButton
    Friend WithEvents rdoBuiltInMySQLService As System.Windows.Forms.RadioButton
    Friend WithEvents pnlMySQLService As System.Windows.Forms.Panel
    Friend WithEvents lblMySQLTestConnection As System.Windows.Forms.LinkLabel
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents optNoneGroup As RadioButton
    Friend WithEvents lstUsers As ListView
    Friend WithEvents optGrandGroup As RadioButton
    Friend WithEvents optDeniedGroup As RadioButton
    Friend WithEvents SmallIconImageList As ImageList
    Friend WithEvents pnlSelectedGroups As Panel
    Friend WithEvents pnlTop As Panel
    Friend WithEvents pnlBottom As Panel
End Class
