<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AddRemoteServer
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
        Me.dgvUsers = New System.Windows.Forms.DataGridView()
        Me.pnlRSBottom = New System.Windows.Forms.Panel()
        Me.lnkRefresh = New System.Windows.Forms.LinkLabel()
        Me.lnkDelete = New System.Windows.Forms.LinkLabel()
        Me.btnRSCancel = New System.Windows.Forms.Button()
        Me.btnRSSave = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnTestConnection = New System.Windows.Forms.Button()
        Me.pnlRSHeader = New System.Windows.Forms.Panel()
        Me.picRefresh = New System.Windows.Forms.PictureBox()
        Me.tlpStatus = New System.Windows.Forms.TableLayoutPanel()
        Me.tlpRSIPEdit = New System.Windows.Forms.TableLayoutPanel()
        Me.lblRSServerIP = New System.Windows.Forms.Label()
        Me.lnkEdit = New System.Windows.Forms.LinkLabel()
        Me.lblRSAccessKey = New System.Windows.Forms.Label()
        Me.lblRSIdentificationName = New System.Windows.Forms.Label()
        Me.txtRSServerIP = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblRSBack = New System.Windows.Forms.Label()
        Me.txtRSAccessKey = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtRSIdentificationName = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.errP = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.ToolTipTimer = New System.Windows.Forms.Timer(Me.components)
        Me.tabUsers = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.dgvSearchUsers = New System.Windows.Forms.DataGridView()
        Me.PnlAddUser = New System.Windows.Forms.Panel()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.dgvRSUsers = New System.Windows.Forms.DataGridView()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.txtUser = New FlatTextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.picRefresh2 = New System.Windows.Forms.PictureBox()
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlRSBottom.SuspendLayout()
        Me.pnlRSHeader.SuspendLayout()
        CType(Me.picRefresh, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tlpStatus.SuspendLayout()
        Me.tlpRSIPEdit.SuspendLayout()
        CType(Me.errP, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabUsers.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.dgvSearchUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PnlAddUser.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.dgvRSUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.picRefresh2, System.ComponentModel.ISupportInitialize).BeginInit()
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
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvUsers.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.dgvUsers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvUsers.DefaultCellStyle = DataGridViewCellStyle3
        Me.dgvUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvUsers.Location = New System.Drawing.Point(3, 43)
        Me.dgvUsers.MultiSelect = False
        Me.dgvUsers.Name = "dgvUsers"
        Me.dgvUsers.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.dgvUsers.RowHeadersVisible = False
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dgvUsers.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.dgvUsers.RowTemplate.Height = 30
        Me.dgvUsers.ShowEditingIcon = False
        Me.dgvUsers.Size = New System.Drawing.Size(929, 423)
        Me.dgvUsers.TabIndex = 1
        '
        'pnlRSBottom
        '
        Me.pnlRSBottom.Controls.Add(Me.lnkRefresh)
        Me.pnlRSBottom.Controls.Add(Me.lnkDelete)
        Me.pnlRSBottom.Controls.Add(Me.btnRSCancel)
        Me.pnlRSBottom.Controls.Add(Me.btnRSSave)
        Me.pnlRSBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlRSBottom.Location = New System.Drawing.Point(0, 636)
        Me.pnlRSBottom.Name = "pnlRSBottom"
        Me.pnlRSBottom.Size = New System.Drawing.Size(943, 48)
        Me.pnlRSBottom.TabIndex = 5
        '
        'lnkRefresh
        '
        Me.lnkRefresh.AutoSize = True
        Me.lnkRefresh.Location = New System.Drawing.Point(719, 14)
        Me.lnkRefresh.Name = "lnkRefresh"
        Me.lnkRefresh.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.lnkRefresh.Size = New System.Drawing.Size(44, 16)
        Me.lnkRefresh.TabIndex = 14
        Me.lnkRefresh.TabStop = True
        Me.lnkRefresh.Text = "Refresh"
        Me.lnkRefresh.Visible = False
        '
        'lnkDelete
        '
        Me.lnkDelete.AutoSize = True
        Me.lnkDelete.Location = New System.Drawing.Point(12, 15)
        Me.lnkDelete.Name = "lnkDelete"
        Me.lnkDelete.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.lnkDelete.Size = New System.Drawing.Size(38, 16)
        Me.lnkDelete.TabIndex = 127
        Me.lnkDelete.TabStop = True
        Me.lnkDelete.Text = "Delete"
        '
        'btnRSCancel
        '
        Me.btnRSCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRSCancel.Location = New System.Drawing.Point(855, 11)
        Me.btnRSCancel.Name = "btnRSCancel"
        Me.btnRSCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnRSCancel.TabIndex = 13
        Me.btnRSCancel.Text = "Cancel"
        Me.btnRSCancel.UseVisualStyleBackColor = True
        '
        'btnRSSave
        '
        Me.btnRSSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRSSave.Location = New System.Drawing.Point(774, 11)
        Me.btnRSSave.Name = "btnRSSave"
        Me.btnRSSave.Size = New System.Drawing.Size(75, 25)
        Me.btnRSSave.TabIndex = 12
        Me.btnRSSave.Text = "Save"
        Me.btnRSSave.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.AutoSize = True
        Me.lblStatus.BackColor = System.Drawing.SystemColors.Control
        Me.lblStatus.Location = New System.Drawing.Point(3, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblStatus.Size = New System.Drawing.Size(37, 13)
        Me.lblStatus.TabIndex = 12
        Me.lblStatus.Text = "Status"
        '
        'btnTestConnection
        '
        Me.btnTestConnection.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnection.Location = New System.Drawing.Point(833, 84)
        Me.btnTestConnection.Name = "btnTestConnection"
        Me.btnTestConnection.Size = New System.Drawing.Size(103, 25)
        Me.btnTestConnection.TabIndex = 9
        Me.btnTestConnection.Text = "Test Server"
        Me.btnTestConnection.UseVisualStyleBackColor = True
        '
        'pnlRSHeader
        '
        Me.pnlRSHeader.Controls.Add(Me.tlpStatus)
        Me.pnlRSHeader.Controls.Add(Me.tlpRSIPEdit)
        Me.pnlRSHeader.Controls.Add(Me.btnTestConnection)
        Me.pnlRSHeader.Controls.Add(Me.lblRSAccessKey)
        Me.pnlRSHeader.Controls.Add(Me.lblRSIdentificationName)
        Me.pnlRSHeader.Controls.Add(Me.txtRSServerIP)
        Me.pnlRSHeader.Controls.Add(Me.Label4)
        Me.pnlRSHeader.Controls.Add(Me.lblRSBack)
        Me.pnlRSHeader.Controls.Add(Me.txtRSAccessKey)
        Me.pnlRSHeader.Controls.Add(Me.Label5)
        Me.pnlRSHeader.Controls.Add(Me.txtRSIdentificationName)
        Me.pnlRSHeader.Controls.Add(Me.Label6)
        Me.pnlRSHeader.Controls.Add(Me.Label7)
        Me.pnlRSHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlRSHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlRSHeader.Name = "pnlRSHeader"
        Me.pnlRSHeader.Size = New System.Drawing.Size(943, 137)
        Me.pnlRSHeader.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.pnlRSHeader, "Refresh")
        '
        'picRefresh
        '
        Me.picRefresh.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picRefresh.Image = Global.BELREDOR.RemoteServer.DB.My.Resources.Resources.refresh_18
        Me.picRefresh.Location = New System.Drawing.Point(903, 11)
        Me.picRefresh.Name = "picRefresh"
        Me.picRefresh.Size = New System.Drawing.Size(18, 18)
        Me.picRefresh.TabIndex = 22
        Me.picRefresh.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picRefresh, "Refresh")
        '
        'tlpStatus
        '
        Me.tlpStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlpStatus.AutoSize = True
        Me.tlpStatus.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpStatus.ColumnCount = 1
        Me.tlpStatus.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpStatus.Controls.Add(Me.lblStatus, 0, 0)
        Me.tlpStatus.Location = New System.Drawing.Point(893, 58)
        Me.tlpStatus.Name = "tlpStatus"
        Me.tlpStatus.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.tlpStatus.RowCount = 1
        Me.tlpStatus.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpStatus.Size = New System.Drawing.Size(43, 13)
        Me.tlpStatus.TabIndex = 130
        '
        'tlpRSIPEdit
        '
        Me.tlpRSIPEdit.AutoSize = True
        Me.tlpRSIPEdit.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpRSIPEdit.ColumnCount = 2
        Me.tlpRSIPEdit.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpRSIPEdit.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpRSIPEdit.Controls.Add(Me.lblRSServerIP, 0, 0)
        Me.tlpRSIPEdit.Controls.Add(Me.lnkEdit, 1, 0)
        Me.tlpRSIPEdit.Location = New System.Drawing.Point(142, 54)
        Me.tlpRSIPEdit.Name = "tlpRSIPEdit"
        Me.tlpRSIPEdit.RowCount = 1
        Me.tlpRSIPEdit.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpRSIPEdit.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpRSIPEdit.Size = New System.Drawing.Size(138, 17)
        Me.tlpRSIPEdit.TabIndex = 129
        '
        'lblRSServerIP
        '
        Me.lblRSServerIP.AutoSize = True
        Me.lblRSServerIP.Font = New System.Drawing.Font("Segoe UI Semibold", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRSServerIP.Location = New System.Drawing.Point(3, 0)
        Me.lblRSServerIP.Name = "lblRSServerIP"
        Me.lblRSServerIP.Size = New System.Drawing.Size(63, 17)
        Me.lblRSServerIP.TabIndex = 127
        Me.lblRSServerIP.Text = "Server IP"
        '
        'lnkEdit
        '
        Me.lnkEdit.AutoSize = True
        Me.lnkEdit.Location = New System.Drawing.Point(72, 0)
        Me.lnkEdit.Name = "lnkEdit"
        Me.lnkEdit.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.lnkEdit.Size = New System.Drawing.Size(25, 16)
        Me.lnkEdit.TabIndex = 126
        Me.lnkEdit.TabStop = True
        Me.lnkEdit.Text = "Edit"
        '
        'lblRSAccessKey
        '
        Me.lblRSAccessKey.AutoSize = True
        Me.lblRSAccessKey.Font = New System.Drawing.Font("Segoe UI Semibold", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRSAccessKey.Location = New System.Drawing.Point(572, 85)
        Me.lblRSAccessKey.Name = "lblRSAccessKey"
        Me.lblRSAccessKey.Size = New System.Drawing.Size(74, 17)
        Me.lblRSAccessKey.TabIndex = 128
        Me.lblRSAccessKey.Text = "Access Key"
        '
        'lblRSIdentificationName
        '
        Me.lblRSIdentificationName.AutoSize = True
        Me.lblRSIdentificationName.Font = New System.Drawing.Font("Segoe UI Semibold", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRSIdentificationName.Location = New System.Drawing.Point(232, 85)
        Me.lblRSIdentificationName.Name = "lblRSIdentificationName"
        Me.lblRSIdentificationName.Size = New System.Drawing.Size(127, 17)
        Me.lblRSIdentificationName.TabIndex = 127
        Me.lblRSIdentificationName.Text = "Identification Name"
        '
        'txtRSServerIP
        '
        Me.txtRSServerIP.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRSServerIP.Location = New System.Drawing.Point(142, 51)
        Me.txtRSServerIP.Name = "txtRSServerIP"
        Me.txtRSServerIP.Size = New System.Drawing.Size(284, 25)
        Me.txtRSServerIP.TabIndex = 6
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(12, 54)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(111, 17)
        Me.Label4.TabIndex = 123
        Me.Label4.Text = "Remote Server IP:"
        '
        'lblRSBack
        '
        Me.lblRSBack.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRSBack.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRSBack.Image = Global.BELREDOR.RemoteServer.DB.My.Resources.Resources.arrow_back3
        Me.lblRSBack.Location = New System.Drawing.Point(13, 21)
        Me.lblRSBack.Name = "lblRSBack"
        Me.lblRSBack.Size = New System.Drawing.Size(19, 19)
        Me.lblRSBack.TabIndex = 122
        '
        'txtRSAccessKey
        '
        Me.txtRSAccessKey.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRSAccessKey.Location = New System.Drawing.Point(572, 84)
        Me.txtRSAccessKey.Name = "txtRSAccessKey"
        Me.txtRSAccessKey.Size = New System.Drawing.Size(200, 25)
        Me.txtRSAccessKey.TabIndex = 8
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(442, 85)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(124, 17)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Remote Access Key:"
        '
        'txtRSIdentificationName
        '
        Me.txtRSIdentificationName.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRSIdentificationName.Location = New System.Drawing.Point(230, 82)
        Me.txtRSIdentificationName.Name = "txtRSIdentificationName"
        Me.txtRSIdentificationName.Size = New System.Drawing.Size(196, 25)
        Me.txtRSIdentificationName.TabIndex = 7
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(12, 85)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(214, 17)
        Me.Label6.TabIndex = 6
        Me.Label6.Text = "Remote Server Identification Name:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Segoe UI Semibold", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(49, 20)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(383, 17)
        Me.Label7.TabIndex = 5
        Me.Label7.Text = "Map Output Messenger User with Remote Output Messenger"
        '
        'errP
        '
        Me.errP.ContainerControl = Me
        '
        'ToolTipTimer
        '
        Me.ToolTipTimer.Interval = 1000
        '
        'tabUsers
        '
        Me.tabUsers.Controls.Add(Me.TabPage1)
        Me.tabUsers.Controls.Add(Me.TabPage2)
        Me.tabUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabUsers.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tabUsers.Location = New System.Drawing.Point(0, 137)
        Me.tabUsers.Name = "tabUsers"
        Me.tabUsers.SelectedIndex = 0
        Me.tabUsers.Size = New System.Drawing.Size(943, 499)
        Me.tabUsers.TabIndex = 6
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.dgvSearchUsers)
        Me.TabPage1.Controls.Add(Me.dgvUsers)
        Me.TabPage1.Controls.Add(Me.PnlAddUser)
        Me.TabPage1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabPage1.Location = New System.Drawing.Point(4, 26)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(935, 469)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Share Local Users"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'dgvSearchUsers
        '
        Me.dgvSearchUsers.AllowUserToAddRows = False
        Me.dgvSearchUsers.AllowUserToDeleteRows = False
        Me.dgvSearchUsers.AllowUserToResizeColumns = False
        Me.dgvSearchUsers.AllowUserToResizeRows = False
        Me.dgvSearchUsers.BackgroundColor = System.Drawing.Color.White
        Me.dgvSearchUsers.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvSearchUsers.ColumnHeadersVisible = False
        Me.dgvSearchUsers.GridColor = System.Drawing.Color.White
        Me.dgvSearchUsers.Location = New System.Drawing.Point(482, 140)
        Me.dgvSearchUsers.MultiSelect = False
        Me.dgvSearchUsers.Name = "dgvSearchUsers"
        Me.dgvSearchUsers.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.dgvSearchUsers.RowHeadersVisible = False
        Me.dgvSearchUsers.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvSearchUsers.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvSearchUsers.ShowCellErrors = False
        Me.dgvSearchUsers.ShowCellToolTips = False
        Me.dgvSearchUsers.ShowEditingIcon = False
        Me.dgvSearchUsers.ShowRowErrors = False
        Me.dgvSearchUsers.Size = New System.Drawing.Size(210, 87)
        Me.dgvSearchUsers.TabIndex = 20
        Me.dgvSearchUsers.Visible = False
        '
        'PnlAddUser
        '
        Me.PnlAddUser.BackColor = System.Drawing.Color.WhiteSmoke
        Me.PnlAddUser.Controls.Add(Me.picRefresh)
        Me.PnlAddUser.Controls.Add(Me.btnAdd)
        Me.PnlAddUser.Controls.Add(Me.txtUser)
        Me.PnlAddUser.Dock = System.Windows.Forms.DockStyle.Top
        Me.PnlAddUser.Location = New System.Drawing.Point(3, 3)
        Me.PnlAddUser.MinimumSize = New System.Drawing.Size(150, 40)
        Me.PnlAddUser.Name = "PnlAddUser"
        Me.PnlAddUser.Size = New System.Drawing.Size(929, 40)
        Me.PnlAddUser.TabIndex = 21
        '
        'btnAdd
        '
        Me.btnAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAdd.Location = New System.Drawing.Point(520, 4)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(54, 32)
        Me.btnAdd.TabIndex = 11
        Me.btnAdd.Text = "Add"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.dgvRSUsers)
        Me.TabPage2.Controls.Add(Me.Panel1)
        Me.TabPage2.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabPage2.Location = New System.Drawing.Point(4, 26)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(935, 469)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Remote Server Shared Users"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'dgvRSUsers
        '
        Me.dgvRSUsers.AllowUserToAddRows = False
        Me.dgvRSUsers.AllowUserToDeleteRows = False
        Me.dgvRSUsers.AllowUserToResizeRows = False
        Me.dgvRSUsers.BackgroundColor = System.Drawing.Color.White
        Me.dgvRSUsers.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.dgvRSUsers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvRSUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvRSUsers.Location = New System.Drawing.Point(3, 43)
        Me.dgvRSUsers.Name = "dgvRSUsers"
        Me.dgvRSUsers.RowHeadersVisible = False
        Me.dgvRSUsers.Size = New System.Drawing.Size(929, 423)
        Me.dgvRSUsers.TabIndex = 14
        '
        'txtUser
        '
        Me.txtUser.BackColor = System.Drawing.Color.LightGray
        Me.txtUser.FlatPasswordChar = ChrW(0)
        Me.txtUser.Location = New System.Drawing.Point(4, 4)
        Me.txtUser.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Padding = New System.Windows.Forms.Padding(1, 1, 1, 1)
        Me.txtUser.ReadOnly = False
        Me.txtUser.Size = New System.Drawing.Size(510, 32)
        Me.txtUser.TabIndex = 10
        Me.txtUser.WaterMarkText = "Search User"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.WhiteSmoke
        Me.Panel1.Controls.Add(Me.picRefresh2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.MinimumSize = New System.Drawing.Size(150, 40)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(929, 40)
        Me.Panel1.TabIndex = 22
        '
        'picRefresh2
        '
        Me.picRefresh2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picRefresh2.Image = Global.BELREDOR.RemoteServer.DB.My.Resources.Resources.refresh_18
        Me.picRefresh2.Location = New System.Drawing.Point(903, 11)
        Me.picRefresh2.Name = "picRefresh2"
        Me.picRefresh2.Size = New System.Drawing.Size(18, 18)
        Me.picRefresh2.TabIndex = 22
        Me.picRefresh2.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picRefresh2, "Refresh")
        '
        'AddRemoteServer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(943, 684)
        Me.Controls.Add(Me.tabUsers)
        Me.Controls.Add(Me.pnlRSBottom)
        Me.Controls.Add(Me.pnlRSHeader)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "AddRemoteServer"
        Me.Text = "AddRemoteServer"
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlRSBottom.ResumeLayout(False)
        Me.pnlRSBottom.PerformLayout()
        Me.pnlRSHeader.ResumeLayout(False)
        Me.pnlRSHeader.PerformLayout()
        CType(Me.picRefresh, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tlpStatus.ResumeLayout(False)
        Me.tlpStatus.PerformLayout()
        Me.tlpRSIPEdit.ResumeLayout(False)
        Me.tlpRSIPEdit.PerformLayout()
        CType(Me.errP, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabUsers.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        CType(Me.dgvSearchUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PnlAddUser.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        CType(Me.dgvRSUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        CType(Me.picRefresh2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents dgvUsers As DataGridView
    Friend WithEvents pnlRSBottom As Panel
    Friend WithEvents btnTestConnection As Button
    Friend WithEvents btnRSCancel As Button
    Friend WithEvents btnRSSave As Button
    Friend WithEvents pnlRSHeader As Panel
    Friend WithEvents txtRSServerIP As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents lblRSBack As Label
    Friend WithEvents txtRSAccessKey As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents txtRSIdentificationName As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents errP As ErrorProvider
    Friend WithEvents ToolTipTimer As Timer
    Friend WithEvents lblStatus As Label
    Friend WithEvents tabUsers As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents dgvRSUsers As DataGridView
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents lblRSIdentificationName As Label
    Friend WithEvents lblRSAccessKey As Label
    Friend WithEvents tlpRSIPEdit As TableLayoutPanel
    Friend WithEvents lnkEdit As LinkLabel
    Friend WithEvents lblRSServerIP As Label
    Friend WithEvents tlpStatus As TableLayoutPanel
    Friend WithEvents lnkDelete As LinkLabel
    Friend WithEvents lnkRefresh As LinkLabel
    Friend WithEvents dgvSearchUsers As DataGridView
    Friend WithEvents PnlAddUser As Panel
    Friend WithEvents txtUser As FlatTextBox
    Friend WithEvents btnAdd As Button
    Friend WithEvents picRefresh As PictureBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents picRefresh2 As PictureBox
End Class
