<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TicketSettings
    Inherits System.Windows.Forms.Form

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
        Me.chkAutoClose = New System.Windows.Forms.CheckBox()
        Me.chkImproveReply = New System.Windows.Forms.CheckBox()
        Me.lblIdlemin = New System.Windows.Forms.Label()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.lnkSignout = New System.Windows.Forms.LinkLabel()
        Me.lnkStatus = New System.Windows.Forms.LinkLabel()
        Me.lblStatusImg = New System.Windows.Forms.Label()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblGeneralTitle = New System.Windows.Forms.Label()
        Me.lblUserProfile = New System.Windows.Forms.Label()
        Me.lblClose = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboTicketNotification = New BELREDOR.Common.Roundedcombobox()
        Me.cboAutoCloseTime = New BELREDOR.Common.Roundedcombobox()
        Me.cmsStatus = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsmAvailable = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmNotAvailable = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmAppearOfflineAlways = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlMain.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.cmsStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkAutoClose
        '
        Me.chkAutoClose.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAutoClose.Location = New System.Drawing.Point(20, 116)
        Me.chkAutoClose.Name = "chkAutoClose"
        Me.chkAutoClose.Size = New System.Drawing.Size(218, 20)
        Me.chkAutoClose.TabIndex = 2
        Me.chkAutoClose.Text = "Auto close the ticket window, if inactive for"
        '
        'chkImproveReply
        '
        Me.chkImproveReply.AutoSize = True
        Me.chkImproveReply.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkImproveReply.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkImproveReply.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkImproveReply.Location = New System.Drawing.Point(20, 150)
        Me.chkImproveReply.Name = "chkImproveReply"
        Me.chkImproveReply.TabIndex = 4
        Me.chkImproveReply.Text = "Use Improve Reply for Email Reply"
        '
        'lblIdlemin
        '
        Me.lblIdlemin.AutoSize = True
        Me.lblIdlemin.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIdlemin.ForeColor = System.Drawing.Color.FromArgb(CType(CType(71, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(105, Byte), Integer))
        Me.lblIdlemin.Location = New System.Drawing.Point(304, 116)
        Me.lblIdlemin.Name = "lblIdlemin"
        Me.lblIdlemin.Size = New System.Drawing.Size(75, 25)
        Me.lblIdlemin.TabIndex = 49
        Me.lblIdlemin.Text = "minutes"
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.White
        Me.pnlMain.Controls.Add(Me.pnlBottom)
        Me.pnlMain.Controls.Add(Me.pnlTop)
        Me.pnlMain.Controls.Add(Me.Label1)
        Me.pnlMain.Controls.Add(Me.cboTicketNotification)
        Me.pnlMain.Controls.Add(Me.lblIdlemin)
        Me.pnlMain.Controls.Add(Me.cboAutoCloseTime)
        Me.pnlMain.Controls.Add(Me.chkAutoClose)
        Me.pnlMain.Controls.Add(Me.chkImproveReply)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(1, 1)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(427, 198)
        Me.pnlMain.TabIndex = 51
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(249, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.pnlBottom.Controls.Add(Me.lnkSignout)
        Me.pnlBottom.Controls.Add(Me.lnkStatus)
        Me.pnlBottom.Controls.Add(Me.lblStatusImg)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 162)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(427, 36)
        Me.pnlBottom.TabIndex = 54
        '
        'lnkSignout
        '
        Me.lnkSignout.AutoSize = True
        Me.lnkSignout.Dock = System.Windows.Forms.DockStyle.Right
        Me.lnkSignout.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkSignout.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkSignout.LinkColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(241, Byte), Integer))
        Me.lnkSignout.Location = New System.Drawing.Point(341, 0)
        Me.lnkSignout.Name = "lnkSignout"
        Me.lnkSignout.Padding = New System.Windows.Forms.Padding(0, 10, 12, 0)
        Me.lnkSignout.Size = New System.Drawing.Size(86, 35)
        Me.lnkSignout.TabIndex = 51
        Me.lnkSignout.TabStop = True
        Me.lnkSignout.Text = "Signout"
        Me.lnkSignout.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lnkStatus
        '
        Me.lnkStatus.AutoSize = True
        Me.lnkStatus.Dock = System.Windows.Forms.DockStyle.Left
        Me.lnkStatus.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkStatus.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkStatus.LinkColor = System.Drawing.Color.FromArgb(CType(CType(71, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(105, Byte), Integer))
        Me.lnkStatus.Location = New System.Drawing.Point(36, 0)
        Me.lnkStatus.Name = "lnkStatus"
        Me.lnkStatus.Padding = New System.Windows.Forms.Padding(0, 10, 3, 0)
        Me.lnkStatus.Size = New System.Drawing.Size(86, 35)
        Me.lnkStatus.TabIndex = 50
        Me.lnkStatus.TabStop = True
        Me.lnkStatus.Text = "Available"
        Me.lnkStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblStatusImg
        '
        Me.lblStatusImg.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblStatusImg.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblStatusImg.Image = My.Resources.Resources.online
        Me.lblStatusImg.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblStatusImg.Location = New System.Drawing.Point(0, 0)
        Me.lblStatusImg.Name = "lblStatusImg"
        Me.lblStatusImg.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.lblStatusImg.Size = New System.Drawing.Size(36, 36)
        Me.lblStatusImg.TabIndex = 49
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(252, Byte), Integer))
        Me.pnlTop.Controls.Add(Me.lblGeneralTitle)
        Me.pnlTop.Controls.Add(Me.lblUserProfile)
        Me.pnlTop.Controls.Add(Me.lblClose)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(427, 34)
        Me.pnlTop.TabIndex = 53
        '
        'lblGeneralTitle
        '
        Me.lblGeneralTitle.AutoEllipsis = True
        Me.lblGeneralTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblGeneralTitle.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGeneralTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(15, Byte), Integer), CType(CType(23, Byte), Integer), CType(CType(42, Byte), Integer))
        Me.lblGeneralTitle.Location = New System.Drawing.Point(38, 0)
        Me.lblGeneralTitle.Name = "lblGeneralTitle"
        Me.lblGeneralTitle.Size = New System.Drawing.Size(350, 34)
        Me.lblGeneralTitle.TabIndex = 51
        Me.lblGeneralTitle.Text = "Ticket Settings"
        Me.lblGeneralTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUserProfile
        '
        Me.lblUserProfile.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblUserProfile.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblUserProfile.Location = New System.Drawing.Point(0, 0)
        Me.lblUserProfile.Name = "lblUserProfile"
        Me.lblUserProfile.Padding = New System.Windows.Forms.Padding(8, 3, 4, 3)
        Me.lblUserProfile.Size = New System.Drawing.Size(38, 34)
        Me.lblUserProfile.TabIndex = 50
        '
        'lblClose
        '
        Me.lblClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblClose.Image = My.Resources.Resources.closegc
        Me.lblClose.Location = New System.Drawing.Point(393, 0)
        Me.lblClose.Name = "lblClose"
        Me.lblClose.Padding = New System.Windows.Forms.Padding(0, 0, 4, 0)
        Me.lblClose.Size = New System.Drawing.Size(34, 34)
        Me.lblClose.TabIndex = 47
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(116, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(20, 48)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(387, 18)
        Me.Label1.TabIndex = 52
        Me.Label1.Text = "Auto Open Ticket on receiving message for"
        '
        'cboTicketNotification
        '
        Me.cboTicketNotification.BackColor = System.Drawing.Color.Transparent
        Me.cboTicketNotification.ComboBoxEnabled = True
        Me.cboTicketNotification.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTicketNotification.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboTicketNotification.HideBottomBorder = False
        Me.cboTicketNotification.Location = New System.Drawing.Point(20, 68)
        Me.cboTicketNotification.Margin = New System.Windows.Forms.Padding(0)
        Me.cboTicketNotification.Name = "cboTicketNotification"
        Me.cboTicketNotification.Size = New System.Drawing.Size(387, 37)
        Me.cboTicketNotification.TabIndex = 1
        '
        'cboAutoCloseTime
        '
        Me.cboAutoCloseTime.BackColor = System.Drawing.Color.Transparent
        Me.cboAutoCloseTime.ComboBoxEnabled = False
        Me.cboAutoCloseTime.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAutoCloseTime.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboAutoCloseTime.HideBottomBorder = False
        Me.cboAutoCloseTime.Location = New System.Drawing.Point(240, 113)
        Me.cboAutoCloseTime.Margin = New System.Windows.Forms.Padding(0)
        Me.cboAutoCloseTime.Name = "cboAutoCloseTime"
        Me.cboAutoCloseTime.Size = New System.Drawing.Size(60, 37)
        Me.cboAutoCloseTime.TabIndex = 3
        '
        'cmsStatus
        '
        Me.cmsStatus.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.cmsStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmAvailable, Me.tsmNotAvailable, Me.tsmAppearOfflineAlways})
        Me.cmsStatus.Name = "cmsStatus"
        Me.cmsStatus.ShowCheckMargin = True
        Me.cmsStatus.ShowImageMargin = False
        Me.cmsStatus.Size = New System.Drawing.Size(261, 94)
        '
        'tsmAvailable
        '
        Me.tsmAvailable.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmAvailable.Name = "tsmAvailable"
        Me.tsmAvailable.Size = New System.Drawing.Size(260, 30)
        Me.tsmAvailable.Tag = ""
        Me.tsmAvailable.Text = "Available"
        '
        'tsmNotAvailable
        '
        Me.tsmNotAvailable.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmNotAvailable.Name = "tsmNotAvailable"
        Me.tsmNotAvailable.Size = New System.Drawing.Size(260, 30)
        Me.tsmNotAvailable.Tag = "Pending"
        Me.tsmNotAvailable.Text = "Not Available"
        '
        'tsmAppearOfflineAlways
        '
        Me.tsmAppearOfflineAlways.Name = "tsmAppearOfflineAlways"
        Me.tsmAppearOfflineAlways.Size = New System.Drawing.Size(260, 30)
        Me.tsmAppearOfflineAlways.Text = "Appear Offline Always"
        '
        'TicketSettings
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(203, Byte), Integer), CType(CType(213, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(429, 234)
        Me.Controls.Add(Me.pnlMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "TicketSettings"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "TicketSettings"
        Me.pnlMain.ResumeLayout(False)
        Me.pnlMain.PerformLayout()
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlBottom.PerformLayout()
        Me.pnlTop.ResumeLayout(False)
        Me.cmsStatus.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cboAutoCloseTime As BELREDOR.Common.Roundedcombobox
    Friend WithEvents chkAutoClose As CheckBox
    Friend WithEvents chkImproveReply As CheckBox
    Friend WithEvents lblIdlemin As Label
    Friend WithEvents pnlMain As Panel
    Friend WithEvents cboTicketNotification As BELREDOR.Common.Roundedcombobox
    Friend WithEvents Label1 As Label
    Friend WithEvents cmsStatus As ContextMenuStrip
    Friend WithEvents tsmAvailable As ToolStripMenuItem
    Friend WithEvents tsmNotAvailable As ToolStripMenuItem
    Friend WithEvents pnlTop As Panel
    Friend WithEvents lblClose As Label
    Friend WithEvents lblStatusImg As Label
    Friend WithEvents lblUserProfile As Label
    Friend WithEvents lblGeneralTitle As Label
    Friend WithEvents tsmAppearOfflineAlways As ToolStripMenuItem
    Friend WithEvents pnlBottom As Panel
    Friend WithEvents lnkStatus As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkSignout As System.Windows.Forms.LinkLabel
End Class
