<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAddReminder
    Inherits BELREDOR.PlugIn.Details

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAddReminder))
        Me.chkRepeat = New System.Windows.Forms.CheckBox()
        Me.pnlUser = New System.Windows.Forms.Panel()
        Me.pnlDetails = New System.Windows.Forms.Panel()
        Me.pnltxtDetails = New System.Windows.Forms.Panel()
        Me.txtDetails = New BELREDOR.Common.FlatTextBox()
        Me.lbltxtDetails = New System.Windows.Forms.Label()
        Me.lblDetails = New System.Windows.Forms.Label()
        Me.lblShutdown = New System.Windows.Forms.Label()
        Me.pnlApplication = New System.Windows.Forms.Panel()
        Me.pnltxtApplication = New System.Windows.Forms.Panel()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.txtApplication = New BELREDOR.Common.FlatTextBox()
        Me.lbltxtApplication = New System.Windows.Forms.Label()
        Me.lblApplication = New System.Windows.Forms.Label()
        Me.pnlWebsite = New System.Windows.Forms.Panel()
        Me.pnltxtWebsite = New System.Windows.Forms.Panel()
        Me.txtWebsite = New BELREDOR.Common.FlatTextBox()
        Me.lbltxtwebsite = New System.Windows.Forms.Label()
        Me.lblwebsite = New System.Windows.Forms.Label()
        Me.pnlTitle = New System.Windows.Forms.Panel()
        Me.pnltxtTitle = New System.Windows.Forms.Panel()
        Me.txtTitle = New BELREDOR.Common.FlatTextBox()
        Me.lbltxtTitle = New System.Windows.Forms.Label()
        Me.lblRTitle = New System.Windows.Forms.Label()
        Me.PnlSendTo = New System.Windows.Forms.Panel()
        Me.pnltxtSendTo = New System.Windows.Forms.Panel()
        Me.FLPanelTo = New System.Windows.Forms.FlowLayoutPanel()
        Me.txtUser = New BELREDOR.Common.FlatTextBox()
        Me.lbltxtusers = New System.Windows.Forms.Label()
        Me.pnlbtnuser = New System.Windows.Forms.Panel()
        Me.btnUser = New System.Windows.Forms.Button()
        Me.lblsend = New System.Windows.Forms.Label()
        Me.pnlRepeat = New System.Windows.Forms.Panel()
        Me.cborepeat = New BELREDOR.Common.Customcombobox()
        Me.pnlCenter = New System.Windows.Forms.Panel()
        Me.dgvUsers = New System.Windows.Forms.DataGridView()
        Me.pnlReminder = New System.Windows.Forms.Panel()
        Me.pnlAction = New System.Windows.Forms.Panel()
        Me.pnlCboAction = New System.Windows.Forms.Panel()
        Me.cboAction = New BELREDOR.Common.Customcombobox()
        Me.lblcboAction = New System.Windows.Forms.Label()
        Me.lblAction = New System.Windows.Forms.Label()
        Me.lblImgBell = New System.Windows.Forms.Label()
        Me.pnlRDate = New System.Windows.Forms.Panel()
        Me.lblSave = New System.Windows.Forms.Label()
        Me.pnlDTPReminder2 = New System.Windows.Forms.Panel()
        Me.pnlDTPReminder = New System.Windows.Forms.Panel()
        Me.dtpAddReminder = New BELREDOR.Common.CustomDateTimePicker()
        Me.lbldtpReminder = New System.Windows.Forms.Label()
        Me.lblDate1 = New System.Windows.Forms.Label()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.ofdBrowse = New System.Windows.Forms.OpenFileDialog()
        Me.pnlTitlebar.SuspendLayout()
        Me.pnlUser.SuspendLayout()
        Me.pnlDetails.SuspendLayout()
        Me.pnltxtDetails.SuspendLayout()
        Me.pnlApplication.SuspendLayout()
        Me.pnltxtApplication.SuspendLayout()
        Me.pnlWebsite.SuspendLayout()
        Me.pnltxtWebsite.SuspendLayout()
        Me.pnlTitle.SuspendLayout()
        Me.pnltxtTitle.SuspendLayout()
        Me.PnlSendTo.SuspendLayout()
        Me.pnltxtSendTo.SuspendLayout()
        Me.FLPanelTo.SuspendLayout()
        Me.pnlbtnuser.SuspendLayout()
        Me.pnlRepeat.SuspendLayout()
        Me.pnlCenter.SuspendLayout()
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlReminder.SuspendLayout()
        Me.pnlAction.SuspendLayout()
        Me.pnlCboAction.SuspendLayout()
        Me.pnlRDate.SuspendLayout()
        Me.pnlDTPReminder2.SuspendLayout()
        Me.pnlDTPReminder.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(8, 0, 8, 0)
        Me.lblTitle.Size = New System.Drawing.Size(505, 37)
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(565, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblMin.Size = New System.Drawing.Size(38, 37)
        Me.lblMin.Visible = False
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(603, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblMax.Size = New System.Drawing.Size(38, 37)
        Me.lblMax.Visible = False
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = CType(resources.GetObject("lblOMicon.Image"), System.Drawing.Image)
        Me.lblOMicon.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.lblOMicon.Size = New System.Drawing.Size(60, 37)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(641, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblClose.Size = New System.Drawing.Size(75, 37)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(8, 0)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.pnlTitlebar.Size = New System.Drawing.Size(716, 37)
        '
        'chkRepeat
        '
        Me.chkRepeat.Dock = System.Windows.Forms.DockStyle.Left
        Me.chkRepeat.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkRepeat.ForeColor = System.Drawing.SystemColors.GrayText
        Me.chkRepeat.Location = New System.Drawing.Point(0, 3)
        Me.chkRepeat.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkRepeat.Name = "chkRepeat"
        Me.chkRepeat.Size = New System.Drawing.Size(194, 46)
        Me.chkRepeat.TabIndex = 20
        Me.chkRepeat.Text = "Repeat this action"
        Me.chkRepeat.UseVisualStyleBackColor = True
        '
        'pnlUser
        '
        Me.pnlUser.Controls.Add(Me.pnlDetails)
        Me.pnlUser.Controls.Add(Me.pnlApplication)
        Me.pnlUser.Controls.Add(Me.pnlWebsite)
        Me.pnlUser.Controls.Add(Me.pnlTitle)
        Me.pnlUser.Controls.Add(Me.PnlSendTo)
        Me.pnlUser.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlUser.Location = New System.Drawing.Point(4, 92)
        Me.pnlUser.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlUser.Name = "pnlUser"
        Me.pnlUser.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.pnlUser.Size = New System.Drawing.Size(700, 354)
        Me.pnlUser.TabIndex = 16
        '
        'pnlDetails
        '
        Me.pnlDetails.BackColor = System.Drawing.Color.White
        Me.pnlDetails.Controls.Add(Me.pnltxtDetails)
        Me.pnlDetails.Controls.Add(Me.lblDetails)
        Me.pnlDetails.Controls.Add(Me.lblShutdown)
        Me.pnlDetails.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlDetails.Location = New System.Drawing.Point(0, 196)
        Me.pnlDetails.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlDetails.Name = "pnlDetails"
        Me.pnlDetails.Padding = New System.Windows.Forms.Padding(0, 3, 6, 6)
        Me.pnlDetails.Size = New System.Drawing.Size(700, 155)
        Me.pnlDetails.TabIndex = 22
        '
        'pnltxtDetails
        '
        Me.pnltxtDetails.Controls.Add(Me.txtDetails)
        Me.pnltxtDetails.Controls.Add(Me.lbltxtDetails)
        Me.pnltxtDetails.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnltxtDetails.Location = New System.Drawing.Point(104, 3)
        Me.pnltxtDetails.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnltxtDetails.Name = "pnltxtDetails"
        Me.pnltxtDetails.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.pnltxtDetails.Size = New System.Drawing.Size(590, 146)
        Me.pnltxtDetails.TabIndex = 22
        '
        'txtDetails
        '
        Me.txtDetails.BackColor = System.Drawing.Color.LightGray
        Me.txtDetails.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtDetails.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtDetails.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDetails.ForeColor = System.Drawing.SystemColors.GrayText
        Me.txtDetails.Location = New System.Drawing.Point(0, 3)
        Me.txtDetails.Margin = New System.Windows.Forms.Padding(0)
        Me.txtDetails.Name = "txtDetails"
        Me.txtDetails.Padding = New System.Windows.Forms.Padding(3)
        Me.txtDetails.ReadOnly = False
        Me.txtDetails.Size = New System.Drawing.Size(590, 140)
        Me.txtDetails.TabIndex = 6
        Me.txtDetails.WaterMarkText = Nothing
        '
        'lbltxtDetails
        '
        Me.lbltxtDetails.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbltxtDetails.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbltxtDetails.ForeColor = System.Drawing.Color.Gray
        Me.lbltxtDetails.Location = New System.Drawing.Point(0, 3)
        Me.lbltxtDetails.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbltxtDetails.Name = "lbltxtDetails"
        Me.lbltxtDetails.Size = New System.Drawing.Size(590, 140)
        Me.lbltxtDetails.TabIndex = 22
        Me.lbltxtDetails.Text = "Label1"
        Me.lbltxtDetails.Visible = False
        '
        'lblDetails
        '
        Me.lblDetails.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblDetails.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDetails.ForeColor = System.Drawing.SystemColors.GrayText
        Me.lblDetails.Location = New System.Drawing.Point(0, 3)
        Me.lblDetails.Margin = New System.Windows.Forms.Padding(4, 5, 4, 0)
        Me.lblDetails.Name = "lblDetails"
        Me.lblDetails.Size = New System.Drawing.Size(104, 146)
        Me.lblDetails.TabIndex = 19
        Me.lblDetails.Text = "Details:"
        '
        'lblShutdown
        '
        Me.lblShutdown.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblShutdown.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblShutdown.ForeColor = System.Drawing.Color.Gray
        Me.lblShutdown.Location = New System.Drawing.Point(14, 3)
        Me.lblShutdown.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblShutdown.Name = "lblShutdown"
        Me.lblShutdown.Size = New System.Drawing.Size(621, 101)
        Me.lblShutdown.TabIndex = 21
        '
        'pnlApplication
        '
        Me.pnlApplication.Controls.Add(Me.pnltxtApplication)
        Me.pnlApplication.Controls.Add(Me.lblApplication)
        Me.pnlApplication.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlApplication.Location = New System.Drawing.Point(0, 150)
        Me.pnlApplication.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlApplication.Name = "pnlApplication"
        Me.pnlApplication.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.pnlApplication.Size = New System.Drawing.Size(700, 46)
        Me.pnlApplication.TabIndex = 24
        Me.pnlApplication.Visible = False
        '
        'pnltxtApplication
        '
        Me.pnltxtApplication.Controls.Add(Me.btnBrowse)
        Me.pnltxtApplication.Controls.Add(Me.txtApplication)
        Me.pnltxtApplication.Controls.Add(Me.lbltxtApplication)
        Me.pnltxtApplication.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnltxtApplication.Location = New System.Drawing.Point(118, 3)
        Me.pnltxtApplication.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnltxtApplication.Name = "pnltxtApplication"
        Me.pnltxtApplication.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.pnltxtApplication.Size = New System.Drawing.Size(582, 40)
        Me.pnltxtApplication.TabIndex = 17
        '
        'btnBrowse
        '
        Me.btnBrowse.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.btnBrowse.Location = New System.Drawing.Point(546, 6)
        Me.btnBrowse.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(30, 28)
        Me.btnBrowse.TabIndex = 16
        Me.btnBrowse.Text = "..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'txtApplication
        '
        Me.txtApplication.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtApplication.BackColor = System.Drawing.Color.LightGray
        Me.txtApplication.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtApplication.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.txtApplication.ForeColor = System.Drawing.SystemColors.GrayText
        Me.txtApplication.Location = New System.Drawing.Point(4, 3)
        Me.txtApplication.Margin = New System.Windows.Forms.Padding(0)
        Me.txtApplication.Name = "txtApplication"
        Me.txtApplication.Padding = New System.Windows.Forms.Padding(3)
        Me.txtApplication.ReadOnly = False
        Me.txtApplication.Size = New System.Drawing.Size(534, 35)
        Me.txtApplication.TabIndex = 5
        Me.txtApplication.WaterMarkText = Nothing
        '
        'lbltxtApplication
        '
        Me.lbltxtApplication.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbltxtApplication.AutoEllipsis = True
        Me.lbltxtApplication.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbltxtApplication.ForeColor = System.Drawing.Color.Gray
        Me.lbltxtApplication.Location = New System.Drawing.Point(0, 3)
        Me.lbltxtApplication.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbltxtApplication.Name = "lbltxtApplication"
        Me.lbltxtApplication.Size = New System.Drawing.Size(536, 35)
        Me.lbltxtApplication.TabIndex = 3
        Me.lbltxtApplication.Text = "Label1"
        Me.lbltxtApplication.Visible = False
        '
        'lblApplication
        '
        Me.lblApplication.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblApplication.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblApplication.ForeColor = System.Drawing.Color.Gray
        Me.lblApplication.Location = New System.Drawing.Point(0, 3)
        Me.lblApplication.Margin = New System.Windows.Forms.Padding(0)
        Me.lblApplication.Name = "lblApplication"
        Me.lblApplication.Size = New System.Drawing.Size(118, 40)
        Me.lblApplication.TabIndex = 0
        Me.lblApplication.Text = "Application:"
        Me.lblApplication.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlWebsite
        '
        Me.pnlWebsite.Controls.Add(Me.pnltxtWebsite)
        Me.pnlWebsite.Controls.Add(Me.lblwebsite)
        Me.pnlWebsite.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlWebsite.Location = New System.Drawing.Point(0, 104)
        Me.pnlWebsite.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlWebsite.Name = "pnlWebsite"
        Me.pnlWebsite.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.pnlWebsite.Size = New System.Drawing.Size(700, 46)
        Me.pnlWebsite.TabIndex = 23
        Me.pnlWebsite.Visible = False
        '
        'pnltxtWebsite
        '
        Me.pnltxtWebsite.Controls.Add(Me.txtWebsite)
        Me.pnltxtWebsite.Controls.Add(Me.lbltxtwebsite)
        Me.pnltxtWebsite.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnltxtWebsite.Location = New System.Drawing.Point(102, 3)
        Me.pnltxtWebsite.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnltxtWebsite.Name = "pnltxtWebsite"
        Me.pnltxtWebsite.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.pnltxtWebsite.Size = New System.Drawing.Size(598, 40)
        Me.pnltxtWebsite.TabIndex = 1
        '
        'txtWebsite
        '
        Me.txtWebsite.BackColor = System.Drawing.Color.LightGray
        Me.txtWebsite.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtWebsite.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtWebsite.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.txtWebsite.ForeColor = System.Drawing.SystemColors.GrayText
        Me.txtWebsite.Location = New System.Drawing.Point(0, 3)
        Me.txtWebsite.Margin = New System.Windows.Forms.Padding(0)
        Me.txtWebsite.Name = "txtWebsite"
        Me.txtWebsite.Padding = New System.Windows.Forms.Padding(3)
        Me.txtWebsite.ReadOnly = False
        Me.txtWebsite.Size = New System.Drawing.Size(598, 34)
        Me.txtWebsite.TabIndex = 4
        Me.txtWebsite.WaterMarkText = Nothing
        '
        'lbltxtwebsite
        '
        Me.lbltxtwebsite.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbltxtwebsite.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbltxtwebsite.ForeColor = System.Drawing.Color.Gray
        Me.lbltxtwebsite.Location = New System.Drawing.Point(0, 3)
        Me.lbltxtwebsite.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbltxtwebsite.Name = "lbltxtwebsite"
        Me.lbltxtwebsite.Size = New System.Drawing.Size(598, 34)
        Me.lbltxtwebsite.TabIndex = 3
        Me.lbltxtwebsite.Text = "Label1"
        Me.lbltxtwebsite.Visible = False
        '
        'lblwebsite
        '
        Me.lblwebsite.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblwebsite.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblwebsite.ForeColor = System.Drawing.Color.Gray
        Me.lblwebsite.Location = New System.Drawing.Point(0, 3)
        Me.lblwebsite.Margin = New System.Windows.Forms.Padding(0)
        Me.lblwebsite.Name = "lblwebsite"
        Me.lblwebsite.Size = New System.Drawing.Size(102, 40)
        Me.lblwebsite.TabIndex = 0
        Me.lblwebsite.Text = "Website:"
        Me.lblwebsite.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlTitle
        '
        Me.pnlTitle.Controls.Add(Me.pnltxtTitle)
        Me.pnlTitle.Controls.Add(Me.lblRTitle)
        Me.pnlTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTitle.Location = New System.Drawing.Point(0, 52)
        Me.pnlTitle.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlTitle.Name = "pnlTitle"
        Me.pnlTitle.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.pnlTitle.Size = New System.Drawing.Size(700, 52)
        Me.pnlTitle.TabIndex = 21
        '
        'pnltxtTitle
        '
        Me.pnltxtTitle.Controls.Add(Me.txtTitle)
        Me.pnltxtTitle.Controls.Add(Me.lbltxtTitle)
        Me.pnltxtTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnltxtTitle.Location = New System.Drawing.Point(104, 3)
        Me.pnltxtTitle.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnltxtTitle.Name = "pnltxtTitle"
        Me.pnltxtTitle.Padding = New System.Windows.Forms.Padding(0, 3, 6, 3)
        Me.pnltxtTitle.Size = New System.Drawing.Size(596, 46)
        Me.pnltxtTitle.TabIndex = 18
        '
        'txtTitle
        '
        Me.txtTitle.BackColor = System.Drawing.Color.LightGray
        Me.txtTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtTitle.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtTitle.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTitle.ForeColor = System.Drawing.SystemColors.GrayText
        Me.txtTitle.Location = New System.Drawing.Point(0, 3)
        Me.txtTitle.Margin = New System.Windows.Forms.Padding(0)
        Me.txtTitle.Name = "txtTitle"
        Me.txtTitle.Padding = New System.Windows.Forms.Padding(3)
        Me.txtTitle.ReadOnly = False
        Me.txtTitle.Size = New System.Drawing.Size(590, 40)
        Me.txtTitle.TabIndex = 3
        Me.txtTitle.WaterMarkText = Nothing
        '
        'lbltxtTitle
        '
        Me.lbltxtTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbltxtTitle.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbltxtTitle.ForeColor = System.Drawing.Color.Gray
        Me.lbltxtTitle.Location = New System.Drawing.Point(0, 3)
        Me.lbltxtTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbltxtTitle.Name = "lbltxtTitle"
        Me.lbltxtTitle.Size = New System.Drawing.Size(590, 40)
        Me.lbltxtTitle.TabIndex = 22
        Me.lbltxtTitle.Text = "Title:"
        Me.lbltxtTitle.Visible = False
        '
        'lblRTitle
        '
        Me.lblRTitle.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblRTitle.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRTitle.ForeColor = System.Drawing.Color.Gray
        Me.lblRTitle.Location = New System.Drawing.Point(0, 3)
        Me.lblRTitle.Margin = New System.Windows.Forms.Padding(0)
        Me.lblRTitle.Name = "lblRTitle"
        Me.lblRTitle.Size = New System.Drawing.Size(104, 46)
        Me.lblRTitle.TabIndex = 19
        Me.lblRTitle.Text = "Title:"
        Me.lblRTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PnlSendTo
        '
        Me.PnlSendTo.Controls.Add(Me.pnltxtSendTo)
        Me.PnlSendTo.Controls.Add(Me.pnlbtnuser)
        Me.PnlSendTo.Controls.Add(Me.lblsend)
        Me.PnlSendTo.Dock = System.Windows.Forms.DockStyle.Top
        Me.PnlSendTo.Location = New System.Drawing.Point(0, 0)
        Me.PnlSendTo.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlSendTo.Name = "PnlSendTo"
        Me.PnlSendTo.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.PnlSendTo.Size = New System.Drawing.Size(700, 52)
        Me.PnlSendTo.TabIndex = 20
        Me.PnlSendTo.Visible = False
        '
        'pnltxtSendTo
        '
        Me.pnltxtSendTo.BackColor = System.Drawing.Color.White
        Me.pnltxtSendTo.Controls.Add(Me.FLPanelTo)
        Me.pnltxtSendTo.Controls.Add(Me.lbltxtusers)
        Me.pnltxtSendTo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnltxtSendTo.Location = New System.Drawing.Point(104, 3)
        Me.pnltxtSendTo.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnltxtSendTo.Name = "pnltxtSendTo"
        Me.pnltxtSendTo.Padding = New System.Windows.Forms.Padding(3)
        Me.pnltxtSendTo.Size = New System.Drawing.Size(548, 46)
        Me.pnltxtSendTo.TabIndex = 18
        '
        'FLPanelTo
        '
        Me.FLPanelTo.AutoScroll = True
        Me.FLPanelTo.AutoSize = True
        Me.FLPanelTo.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.FLPanelTo.BackColor = System.Drawing.Color.Transparent
        Me.FLPanelTo.Controls.Add(Me.txtUser)
        Me.FLPanelTo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FLPanelTo.Location = New System.Drawing.Point(3, 3)
        Me.FLPanelTo.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.FLPanelTo.Name = "FLPanelTo"
        Me.FLPanelTo.Padding = New System.Windows.Forms.Padding(0, 0, 8, 0)
        Me.FLPanelTo.Size = New System.Drawing.Size(542, 40)
        Me.FLPanelTo.TabIndex = 2
        '
        'txtUser
        '
        Me.txtUser.BackColor = System.Drawing.Color.White
        Me.txtUser.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtUser.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUser.ForeColor = System.Drawing.SystemColors.GrayText
        Me.txtUser.Location = New System.Drawing.Point(0, 0)
        Me.txtUser.Margin = New System.Windows.Forms.Padding(0)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Padding = New System.Windows.Forms.Padding(3)
        Me.txtUser.ReadOnly = False
        Me.txtUser.Size = New System.Drawing.Size(225, 28)
        Me.txtUser.TabIndex = 2
        Me.txtUser.WaterMarkText = Nothing
        '
        'lbltxtusers
        '
        Me.lbltxtusers.AutoEllipsis = True
        Me.lbltxtusers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbltxtusers.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbltxtusers.ForeColor = System.Drawing.Color.Gray
        Me.lbltxtusers.Location = New System.Drawing.Point(3, 3)
        Me.lbltxtusers.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbltxtusers.Name = "lbltxtusers"
        Me.lbltxtusers.Size = New System.Drawing.Size(542, 40)
        Me.lbltxtusers.TabIndex = 3
        Me.lbltxtusers.Text = "Label1"
        Me.lbltxtusers.Visible = False
        '
        'pnlbtnuser
        '
        Me.pnlbtnuser.BackColor = System.Drawing.Color.White
        Me.pnlbtnuser.Controls.Add(Me.btnUser)
        Me.pnlbtnuser.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlbtnuser.Location = New System.Drawing.Point(652, 3)
        Me.pnlbtnuser.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlbtnuser.Name = "pnlbtnuser"
        Me.pnlbtnuser.Padding = New System.Windows.Forms.Padding(3)
        Me.pnlbtnuser.Size = New System.Drawing.Size(48, 46)
        Me.pnlbtnuser.TabIndex = 18
        '
        'btnUser
        '
        Me.btnUser.Location = New System.Drawing.Point(6, 3)
        Me.btnUser.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnUser.Name = "btnUser"
        Me.btnUser.Size = New System.Drawing.Size(30, 28)
        Me.btnUser.TabIndex = 22
        Me.btnUser.Text = "..."
        Me.btnUser.UseVisualStyleBackColor = True
        '
        'lblsend
        '
        Me.lblsend.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblsend.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblsend.ForeColor = System.Drawing.SystemColors.GrayText
        Me.lblsend.Location = New System.Drawing.Point(0, 3)
        Me.lblsend.Margin = New System.Windows.Forms.Padding(0)
        Me.lblsend.Name = "lblsend"
        Me.lblsend.Size = New System.Drawing.Size(104, 46)
        Me.lblsend.TabIndex = 23
        Me.lblsend.Text = "Send to:"
        Me.lblsend.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlRepeat
        '
        Me.pnlRepeat.Controls.Add(Me.cborepeat)
        Me.pnlRepeat.Controls.Add(Me.chkRepeat)
        Me.pnlRepeat.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlRepeat.Location = New System.Drawing.Point(4, 446)
        Me.pnlRepeat.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlRepeat.Name = "pnlRepeat"
        Me.pnlRepeat.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.pnlRepeat.Size = New System.Drawing.Size(700, 52)
        Me.pnlRepeat.TabIndex = 21
        '
        'cborepeat
        '
        Me.cborepeat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cborepeat.Location = New System.Drawing.Point(170, 9)
        Me.cborepeat.Margin = New System.Windows.Forms.Padding(0)
        Me.cborepeat.Name = "cborepeat"
        Me.cborepeat.Size = New System.Drawing.Size(140, 28)
        Me.cborepeat.TabIndex = 24
        '
        'pnlCenter
        '
        Me.pnlCenter.BackColor = System.Drawing.Color.White
        Me.pnlCenter.Controls.Add(Me.dgvUsers)
        Me.pnlCenter.Controls.Add(Me.pnlReminder)
        Me.pnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCenter.Location = New System.Drawing.Point(8, 37)
        Me.pnlCenter.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlCenter.Name = "pnlCenter"
        Me.pnlCenter.Padding = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.pnlCenter.Size = New System.Drawing.Size(716, 570)
        Me.pnlCenter.TabIndex = 10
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
        Me.dgvUsers.Location = New System.Drawing.Point(177, 169)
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
        Me.dgvUsers.Size = New System.Drawing.Size(360, 231)
        Me.dgvUsers.TabIndex = 16
        Me.dgvUsers.Visible = False
        '
        'pnlReminder
        '
        Me.pnlReminder.BackColor = System.Drawing.Color.White
        Me.pnlReminder.Controls.Add(Me.pnlRepeat)
        Me.pnlReminder.Controls.Add(Me.pnlUser)
        Me.pnlReminder.Controls.Add(Me.pnlAction)
        Me.pnlReminder.Controls.Add(Me.pnlRDate)
        Me.pnlReminder.Controls.Add(Me.lblDate)
        Me.pnlReminder.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlReminder.Location = New System.Drawing.Point(4, 0)
        Me.pnlReminder.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlReminder.Name = "pnlReminder"
        Me.pnlReminder.Padding = New System.Windows.Forms.Padding(4, 0, 4, 5)
        Me.pnlReminder.Size = New System.Drawing.Size(708, 497)
        Me.pnlReminder.TabIndex = 10
        '
        'pnlAction
        '
        Me.pnlAction.Controls.Add(Me.pnlCboAction)
        Me.pnlAction.Controls.Add(Me.lblAction)
        Me.pnlAction.Controls.Add(Me.lblImgBell)
        Me.pnlAction.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlAction.Location = New System.Drawing.Point(4, 46)
        Me.pnlAction.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlAction.Name = "pnlAction"
        Me.pnlAction.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.pnlAction.Size = New System.Drawing.Size(700, 46)
        Me.pnlAction.TabIndex = 23
        '
        'pnlCboAction
        '
        Me.pnlCboAction.Controls.Add(Me.cboAction)
        Me.pnlCboAction.Controls.Add(Me.lblcboAction)
        Me.pnlCboAction.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCboAction.Location = New System.Drawing.Point(102, 3)
        Me.pnlCboAction.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlCboAction.Name = "pnlCboAction"
        Me.pnlCboAction.Padding = New System.Windows.Forms.Padding(3, 3, 4, 3)
        Me.pnlCboAction.Size = New System.Drawing.Size(553, 40)
        Me.pnlCboAction.TabIndex = 10
        '
        'cboAction
        '
        Me.cboAction.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboAction.BackColor = System.Drawing.Color.LightGray
        Me.cboAction.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAction.Location = New System.Drawing.Point(3, 3)
        Me.cboAction.Margin = New System.Windows.Forms.Padding(0)
        Me.cboAction.Name = "cboAction"
        Me.cboAction.Size = New System.Drawing.Size(547, 28)
        Me.cboAction.TabIndex = 1
        '
        'lblcboAction
        '
        Me.lblcboAction.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblcboAction.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblcboAction.ForeColor = System.Drawing.Color.Gray
        Me.lblcboAction.Location = New System.Drawing.Point(3, 3)
        Me.lblcboAction.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblcboAction.Name = "lblcboAction"
        Me.lblcboAction.Size = New System.Drawing.Size(546, 34)
        Me.lblcboAction.TabIndex = 11
        Me.lblcboAction.Text = "Label1"
        Me.lblcboAction.Visible = False
        '
        'lblAction
        '
        Me.lblAction.AutoEllipsis = True
        Me.lblAction.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblAction.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAction.ForeColor = System.Drawing.Color.Gray
        Me.lblAction.Location = New System.Drawing.Point(0, 3)
        Me.lblAction.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblAction.Name = "lblAction"
        Me.lblAction.Size = New System.Drawing.Size(102, 40)
        Me.lblAction.TabIndex = 7
        Me.lblAction.Text = "Action:"
        Me.lblAction.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblImgBell
        '
        Me.lblImgBell.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblImgBell.Image = My.Resources.Resources.remindme_n_20
        Me.lblImgBell.Location = New System.Drawing.Point(655, 3)
        Me.lblImgBell.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblImgBell.Name = "lblImgBell"
        Me.lblImgBell.Size = New System.Drawing.Size(45, 40)
        Me.lblImgBell.TabIndex = 9
        '
        'pnlRDate
        '
        Me.pnlRDate.Controls.Add(Me.lblSave)
        Me.pnlRDate.Controls.Add(Me.pnlDTPReminder2)
        Me.pnlRDate.Controls.Add(Me.lblDate1)
        Me.pnlRDate.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlRDate.Location = New System.Drawing.Point(4, 0)
        Me.pnlRDate.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlRDate.Name = "pnlRDate"
        Me.pnlRDate.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.pnlRDate.Size = New System.Drawing.Size(700, 46)
        Me.pnlRDate.TabIndex = 22
        '
        'lblSave
        '
        Me.lblSave.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSave.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSave.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSave.ForeColor = System.Drawing.Color.Gray
        Me.lblSave.Image = My.Resources.Resources.save3
        Me.lblSave.Location = New System.Drawing.Point(658, 0)
        Me.lblSave.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSave.Name = "lblSave"
        Me.lblSave.Size = New System.Drawing.Size(42, 43)
        Me.lblSave.TabIndex = 4
        '
        'pnlDTPReminder2
        '
        Me.pnlDTPReminder2.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.pnlDTPReminder2.Controls.Add(Me.pnlDTPReminder)
        Me.pnlDTPReminder2.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlDTPReminder2.Location = New System.Drawing.Point(99, 0)
        Me.pnlDTPReminder2.Name = "pnlDTPReminder2"
        Me.pnlDTPReminder2.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.pnlDTPReminder2.Size = New System.Drawing.Size(248, 43)
        Me.pnlDTPReminder2.TabIndex = 5
        '
        'pnlDTPReminder
        '
        Me.pnlDTPReminder.BackColor = System.Drawing.Color.White
        Me.pnlDTPReminder.Controls.Add(Me.dtpAddReminder)
        Me.pnlDTPReminder.Controls.Add(Me.lbldtpReminder)
        Me.pnlDTPReminder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlDTPReminder.Location = New System.Drawing.Point(0, 0)
        Me.pnlDTPReminder.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlDTPReminder.Name = "pnlDTPReminder"
        Me.pnlDTPReminder.Padding = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlDTPReminder.Size = New System.Drawing.Size(248, 40)
        Me.pnlDTPReminder.TabIndex = 5
        '
        'dtpAddReminder
        '
        Me.dtpAddReminder.BackDisabledColor = System.Drawing.Color.Black
        Me.dtpAddReminder.CalendarFont = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpAddReminder.CalendarForeColor = System.Drawing.Color.Gray
        Me.dtpAddReminder.CalendarMonthBackground = System.Drawing.Color.White
        Me.dtpAddReminder.CalendarTitleForeColor = System.Drawing.Color.Gray
        Me.dtpAddReminder.CustomFormat = "dd/MM/yyyy hh:mm tt"
        Me.dtpAddReminder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dtpAddReminder.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpAddReminder.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpAddReminder.Location = New System.Drawing.Point(4, 5)
        Me.dtpAddReminder.Name = "dtpAddReminder"
        Me.dtpAddReminder.ShowUpDown = True
        Me.dtpAddReminder.Size = New System.Drawing.Size(240, 33)
        Me.dtpAddReminder.TabIndex = 0
        Me.dtpAddReminder.Value = New Date(2013, 7, 31, 13, 38, 0, 0)
        '
        'lbldtpReminder
        '
        Me.lbldtpReminder.BackColor = System.Drawing.Color.White
        Me.lbldtpReminder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbldtpReminder.ForeColor = System.Drawing.SystemColors.GrayText
        Me.lbldtpReminder.Location = New System.Drawing.Point(4, 5)
        Me.lbldtpReminder.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbldtpReminder.Name = "lbldtpReminder"
        Me.lbldtpReminder.Padding = New System.Windows.Forms.Padding(0, 6, 0, 6)
        Me.lbldtpReminder.Size = New System.Drawing.Size(240, 30)
        Me.lbldtpReminder.TabIndex = 5
        Me.lbldtpReminder.Text = "Label1"
        Me.lbldtpReminder.Visible = False
        '
        'lblDate1
        '
        Me.lblDate1.AutoEllipsis = True
        Me.lblDate1.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblDate1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDate1.ForeColor = System.Drawing.Color.Gray
        Me.lblDate1.Location = New System.Drawing.Point(0, 0)
        Me.lblDate1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblDate1.Name = "lblDate1"
        Me.lblDate1.Size = New System.Drawing.Size(99, 43)
        Me.lblDate1.TabIndex = 3
        Me.lblDate1.Text = "Date:"
        Me.lblDate1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDate
        '
        Me.lblDate.Location = New System.Drawing.Point(98, 14)
        Me.lblDate.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Size = New System.Drawing.Size(234, 32)
        Me.lblDate.TabIndex = 21
        '
        'ofdBrowse
        '
        Me.ofdBrowse.FileName = "OpenFileDialog1"
        '
        'frmAddReminder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(732, 615)
        Me.Controls.Add(Me.pnlCenter)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(8)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(579, 385)
        Me.Name = "frmAddReminder"
        Me.Padding = New System.Windows.Forms.Padding(8, 0, 8, 8)
        Me.Text = "New Reminder"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlCenter, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlUser.ResumeLayout(False)
        Me.pnlDetails.ResumeLayout(False)
        Me.pnltxtDetails.ResumeLayout(False)
        Me.pnlApplication.ResumeLayout(False)
        Me.pnltxtApplication.ResumeLayout(False)
        Me.pnlWebsite.ResumeLayout(False)
        Me.pnltxtWebsite.ResumeLayout(False)
        Me.pnlTitle.ResumeLayout(False)
        Me.pnltxtTitle.ResumeLayout(False)
        Me.PnlSendTo.ResumeLayout(False)
        Me.pnltxtSendTo.ResumeLayout(False)
        Me.pnltxtSendTo.PerformLayout()
        Me.FLPanelTo.ResumeLayout(False)
        Me.pnlbtnuser.ResumeLayout(False)
        Me.pnlRepeat.ResumeLayout(False)
        Me.pnlCenter.ResumeLayout(False)
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlReminder.ResumeLayout(False)
        Me.pnlAction.ResumeLayout(False)
        Me.pnlCboAction.ResumeLayout(False)
        Me.pnlRDate.ResumeLayout(False)
        Me.pnlDTPReminder2.ResumeLayout(False)
        Me.pnlDTPReminder.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkRepeat As System.Windows.Forms.CheckBox
    Friend WithEvents pnlUser As System.Windows.Forms.Panel
    Friend WithEvents ofdBrowse As System.Windows.Forms.OpenFileDialog
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents pnlRDate As System.Windows.Forms.Panel
    Friend WithEvents lblDate1 As System.Windows.Forms.Label
    Friend WithEvents pnlAction As System.Windows.Forms.Panel
    Friend WithEvents lblImgBell As System.Windows.Forms.Label
    Friend WithEvents lblAction As System.Windows.Forms.Label
    Friend WithEvents lblSave As System.Windows.Forms.Label
    Friend WithEvents pnlDetails As System.Windows.Forms.Panel
    Friend WithEvents lblDetails As System.Windows.Forms.Label
    Friend WithEvents pnlTitle As System.Windows.Forms.Panel
    Friend WithEvents pnlRepeat As System.Windows.Forms.Panel
    Friend WithEvents PnlSendTo As System.Windows.Forms.Panel
    Friend WithEvents btnUser As System.Windows.Forms.Button
    Friend WithEvents lblsend As System.Windows.Forms.Label
    Friend WithEvents lblShutdown As System.Windows.Forms.Label
    Friend WithEvents pnlApplication As System.Windows.Forms.Panel
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents lblApplication As System.Windows.Forms.Label
    Friend WithEvents pnlWebsite As System.Windows.Forms.Panel
    Friend WithEvents lblwebsite As System.Windows.Forms.Label
    Friend WithEvents pnltxtTitle As System.Windows.Forms.Panel
    Friend WithEvents pnltxtSendTo As System.Windows.Forms.Panel
    Friend WithEvents pnlbtnuser As System.Windows.Forms.Panel
    Friend WithEvents txtTitle As BELREDOR.Common.FlatTextBox
    Friend WithEvents pnltxtDetails As System.Windows.Forms.Panel
    Friend WithEvents pnltxtWebsite As System.Windows.Forms.Panel
    Friend WithEvents txtWebsite As BELREDOR.Common.FlatTextBox
    Friend WithEvents pnlDTPReminder As System.Windows.Forms.Panel
    Friend WithEvents pnlDTPReminder2 As System.Windows.Forms.Panel
    Friend WithEvents lbldtpReminder As System.Windows.Forms.Label
    Friend WithEvents pnlCboAction As System.Windows.Forms.Panel
    Friend WithEvents cboAction As BELREDOR.Common.Customcombobox
    Friend WithEvents lblcboAction As System.Windows.Forms.Label
    Friend WithEvents pnlReminder As System.Windows.Forms.Panel
    Friend WithEvents pnlCenter As System.Windows.Forms.Panel
    Friend WithEvents txtApplication As BELREDOR.Common.FlatTextBox
    Friend WithEvents lbltxtwebsite As System.Windows.Forms.Label
    Friend WithEvents txtDetails As BELREDOR.Common.FlatTextBox
    Friend WithEvents lbltxtDetails As System.Windows.Forms.Label
    Friend WithEvents lbltxtTitle As System.Windows.Forms.Label
    Friend WithEvents lblRTitle As System.Windows.Forms.Label
    Friend WithEvents FLPanelTo As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents dtpAddReminder As BELREDOR.Common.CustomDateTimePicker
    Friend WithEvents pnltxtApplication As System.Windows.Forms.Panel
    Friend WithEvents lbltxtApplication As System.Windows.Forms.Label
    Friend WithEvents lbltxtusers As System.Windows.Forms.Label
    Friend WithEvents txtUser As BELREDOR.Common.FlatTextBox
    Friend WithEvents dgvUsers As System.Windows.Forms.DataGridView
    Friend WithEvents cborepeat As BELREDOR.Common.Customcombobox
End Class
