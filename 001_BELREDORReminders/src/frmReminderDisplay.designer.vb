<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmReminderDisplay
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmReminderDisplay))
        Me.pnlRmdMe = New System.Windows.Forms.Panel
        Me.lblRmdMe = New System.Windows.Forms.Label
        Me.txtmeDetails = New System.Windows.Forms.TextBox
        Me.lblRmdMe1 = New System.Windows.Forms.Label
        Me.tmrDelay = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTipReminder = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlUser = New System.Windows.Forms.Panel
        Me.lblRmdUser1 = New System.Windows.Forms.Label
        Me.lblUser = New System.Windows.Forms.Label
        Me.pnlShutdown = New System.Windows.Forms.Panel
        Me.lblRes = New System.Windows.Forms.Label
        Me.lblTime = New System.Windows.Forms.Label
        Me.lblShutDown = New System.Windows.Forms.Label
        Me.lblimgReboot = New System.Windows.Forms.Label
        Me.txtUsrDetails = New System.Windows.Forms.TextBox
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.btnNo = New System.Windows.Forms.Button
        Me.btnYes = New System.Windows.Forms.Button
        Me.lblRmdMeTime = New System.Windows.Forms.Label
        Me.lblRmdTime = New System.Windows.Forms.Label
        Me.txtReminduser = New System.Windows.Forms.TextBox
        Me.pnlRmdMe.SuspendLayout()
        Me.pnlUser.SuspendLayout()
        Me.pnlShutdown.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlRmdMe
        '
        Me.pnlRmdMe.Controls.Add(Me.lblRmdMe)
        Me.pnlRmdMe.Controls.Add(Me.txtmeDetails)
        Me.pnlRmdMe.Controls.Add(Me.lblRmdMe1)
        Me.pnlRmdMe.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlRmdMe.Location = New System.Drawing.Point(0, 0)
        Me.pnlRmdMe.Name = "pnlRmdMe"
        Me.pnlRmdMe.Size = New System.Drawing.Size(285, 112)
        Me.pnlRmdMe.TabIndex = 8
        '
        'lblRmdMe
        '
        Me.lblRmdMe.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRmdMe.Location = New System.Drawing.Point(23, 3)
        Me.lblRmdMe.Name = "lblRmdMe"
        Me.lblRmdMe.Size = New System.Drawing.Size(245, 18)
        Me.lblRmdMe.TabIndex = 5
        Me.lblRmdMe.Text = "Test"
        Me.lblRmdMe.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtmeDetails
        '
        Me.txtmeDetails.BackColor = System.Drawing.Color.White
        Me.txtmeDetails.Location = New System.Drawing.Point(7, 24)
        Me.txtmeDetails.Multiline = True
        Me.txtmeDetails.Name = "txtmeDetails"
        Me.txtmeDetails.ReadOnly = True
        Me.txtmeDetails.Size = New System.Drawing.Size(272, 80)
        Me.txtmeDetails.TabIndex = 3
        '
        'lblRmdMe1
        '
        Me.lblRmdMe1.AutoEllipsis = True
        Me.lblRmdMe1.Image = My.Resources.Resources.RMDmeAlter
        Me.lblRmdMe1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblRmdMe1.Location = New System.Drawing.Point(2, 3)
        Me.lblRmdMe1.Name = "lblRmdMe1"
        Me.lblRmdMe1.Size = New System.Drawing.Size(28, 21)
        Me.lblRmdMe1.TabIndex = 2
        Me.lblRmdMe1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tmrDelay
        '
        Me.tmrDelay.Interval = 1000
        '
        'pnlUser
        '
        Me.pnlUser.Controls.Add(Me.txtReminduser)
        Me.pnlUser.Controls.Add(Me.lblRmdUser1)
        Me.pnlUser.Controls.Add(Me.lblUser)
        Me.pnlUser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlUser.Location = New System.Drawing.Point(0, 0)
        Me.pnlUser.Name = "pnlUser"
        Me.pnlUser.Size = New System.Drawing.Size(285, 112)
        Me.pnlUser.TabIndex = 11
        '
        'lblRmdUser1
        '
        Me.lblRmdUser1.AutoEllipsis = True
        Me.lblRmdUser1.Image = My.Resources.Resources.RmdUsr
        Me.lblRmdUser1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblRmdUser1.Location = New System.Drawing.Point(3, 4)
        Me.lblRmdUser1.Name = "lblRmdUser1"
        Me.lblRmdUser1.Size = New System.Drawing.Size(28, 21)
        Me.lblRmdUser1.TabIndex = 3
        Me.lblRmdUser1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUser
        '
        Me.lblUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUser.Location = New System.Drawing.Point(33, 0)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(237, 25)
        Me.lblUser.TabIndex = 0
        Me.lblUser.Text = "From : <>"
        Me.lblUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlShutdown
        '
        Me.pnlShutdown.Controls.Add(Me.lblRes)
        Me.pnlShutdown.Controls.Add(Me.lblTime)
        Me.pnlShutdown.Controls.Add(Me.lblShutDown)
        Me.pnlShutdown.Controls.Add(Me.lblimgReboot)
        Me.pnlShutdown.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlShutdown.Location = New System.Drawing.Point(0, 0)
        Me.pnlShutdown.Name = "pnlShutdown"
        Me.pnlShutdown.Size = New System.Drawing.Size(285, 153)
        Me.pnlShutdown.TabIndex = 10
        '
        'lblRes
        '
        Me.lblRes.AutoSize = True
        Me.lblRes.Location = New System.Drawing.Point(12, 73)
        Me.lblRes.Name = "lblRes"
        Me.lblRes.Size = New System.Drawing.Size(137, 13)
        Me.lblRes.TabIndex = 3
        Me.lblRes.Text = "Do you want to shut down?"
        '
        'lblTime
        '
        Me.lblTime.Location = New System.Drawing.Point(12, 45)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(235, 19)
        Me.lblTime.TabIndex = 2
        Me.lblTime.Text = "10 second(s) remaining..."
        '
        'lblShutDown
        '
        Me.lblShutDown.Location = New System.Drawing.Point(33, 11)
        Me.lblShutDown.Name = "lblShutDown"
        Me.lblShutDown.Size = New System.Drawing.Size(234, 23)
        Me.lblShutDown.TabIndex = 1
        Me.lblShutDown.Text = "Shut down Computer."
        Me.lblShutDown.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblimgReboot
        '
        Me.lblimgReboot.Image = My.Resources.Resources.Shut1
        Me.lblimgReboot.Location = New System.Drawing.Point(12, 11)
        Me.lblimgReboot.Name = "lblimgReboot"
        Me.lblimgReboot.Size = New System.Drawing.Size(24, 24)
        Me.lblimgReboot.TabIndex = 0
        '
        'txtUsrDetails
        '
        Me.txtUsrDetails.BackColor = System.Drawing.Color.LightYellow
        Me.txtUsrDetails.Location = New System.Drawing.Point(7, 26)
        Me.txtUsrDetails.Multiline = True
        Me.txtUsrDetails.Name = "txtUsrDetails"
        Me.txtUsrDetails.ReadOnly = True
        Me.txtUsrDetails.Size = New System.Drawing.Size(272, 80)
        Me.txtUsrDetails.TabIndex = 4
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnNo)
        Me.Panel1.Controls.Add(Me.btnYes)
        Me.Panel1.Controls.Add(Me.lblRmdMeTime)
        Me.Panel1.Controls.Add(Me.lblRmdTime)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 112)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(285, 41)
        Me.Panel1.TabIndex = 12
        '
        'btnNo
        '
        Me.btnNo.Location = New System.Drawing.Point(240, 14)
        Me.btnNo.Name = "btnNo"
        Me.btnNo.Size = New System.Drawing.Size(35, 20)
        Me.btnNo.TabIndex = 10
        Me.btnNo.Text = "&No"
        Me.btnNo.UseVisualStyleBackColor = True
        '
        'btnYes
        '
        Me.btnYes.Location = New System.Drawing.Point(204, 14)
        Me.btnYes.Name = "btnYes"
        Me.btnYes.Size = New System.Drawing.Size(35, 20)
        Me.btnYes.TabIndex = 9
        Me.btnYes.Text = "&Yes"
        Me.btnYes.UseVisualStyleBackColor = True
        '
        'lblRmdMeTime
        '
        Me.lblRmdMeTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRmdMeTime.Location = New System.Drawing.Point(50, 16)
        Me.lblRmdMeTime.Name = "lblRmdMeTime"
        Me.lblRmdMeTime.Size = New System.Drawing.Size(148, 18)
        Me.lblRmdMeTime.TabIndex = 8
        Me.lblRmdMeTime.Text = "Aug 24,2004 04:29:28 PM"
        '
        'lblRmdTime
        '
        Me.lblRmdTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRmdTime.Location = New System.Drawing.Point(0, 16)
        Me.lblRmdTime.Name = "lblRmdTime"
        Me.lblRmdTime.Size = New System.Drawing.Size(44, 19)
        Me.lblRmdTime.TabIndex = 7
        Me.lblRmdTime.Text = "Time :"
        '
        'txtReminduser
        '
        Me.txtReminduser.BackColor = System.Drawing.Color.White
        Me.txtReminduser.Location = New System.Drawing.Point(6, 26)
        Me.txtReminduser.Multiline = True
        Me.txtReminduser.Name = "txtReminduser"
        Me.txtReminduser.ReadOnly = True
        Me.txtReminduser.Size = New System.Drawing.Size(272, 80)
        Me.txtReminduser.TabIndex = 4
        '
        'frmReminderDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(285, 153)
        Me.Controls.Add(Me.pnlUser)
        Me.Controls.Add(Me.pnlRmdMe)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.pnlShutdown)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmReminderDisplay"
        Me.ShowInTaskbar = False
        Me.Text = "Reminder message - " & BELREDOR.Common.Modcommon.PRODUCT_NAME
        Me.TopMost = True
        Me.pnlRmdMe.ResumeLayout(False)
        Me.pnlRmdMe.PerformLayout()
        Me.pnlUser.ResumeLayout(False)
        Me.pnlUser.PerformLayout()
        Me.pnlShutdown.ResumeLayout(False)
        Me.pnlShutdown.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlRmdMe As System.Windows.Forms.Panel
    Friend WithEvents lblRmdMe1 As System.Windows.Forms.Label
    Friend WithEvents lblRmdMe As System.Windows.Forms.Label
    Friend WithEvents tmrDelay As System.Windows.Forms.Timer
    Friend WithEvents ToolTipReminder As System.Windows.Forms.ToolTip
    Friend WithEvents txtmeDetails As System.Windows.Forms.TextBox
    Friend WithEvents pnlUser As System.Windows.Forms.Panel
    Friend WithEvents txtUsrDetails As System.Windows.Forms.TextBox
    Friend WithEvents lblRmdUser1 As System.Windows.Forms.Label
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents pnlShutdown As System.Windows.Forms.Panel
    Friend WithEvents lblRes As System.Windows.Forms.Label
    Friend WithEvents lblTime As System.Windows.Forms.Label
    Friend WithEvents lblShutDown As System.Windows.Forms.Label
    Friend WithEvents lblimgReboot As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnNo As System.Windows.Forms.Button
    Friend WithEvents btnYes As System.Windows.Forms.Button
    Friend WithEvents lblRmdMeTime As System.Windows.Forms.Label
    Friend WithEvents lblRmdTime As System.Windows.Forms.Label
    Friend WithEvents txtReminduser As System.Windows.Forms.TextBox
End Class
