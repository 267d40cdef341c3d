<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MailSettings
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
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblGeneralTitle = New System.Windows.Forms.Label()
        Me.lblUserProfile = New System.Windows.Forms.Label()
        Me.lblStatusImg = New System.Windows.Forms.Label()
        Me.lblClose = New System.Windows.Forms.Label()
        Me.PanelEx1 = New System.Windows.Forms.Panel()
        Me.chkPopup = New System.Windows.Forms.CheckBox()
        Me.pnlTop.SuspendLayout()
        Me.PanelEx1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(241, Byte), Integer))
        Me.pnlTop.Controls.Add(Me.lblGeneralTitle)
        Me.pnlTop.Controls.Add(Me.lblUserProfile)
        Me.pnlTop.Controls.Add(Me.lblStatusImg)
        Me.pnlTop.Controls.Add(Me.lblClose)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(1, 1)
        Me.pnlTop.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(287, 29)
        Me.pnlTop.TabIndex = 54
        '
        'lblGeneralTitle
        '
        Me.lblGeneralTitle.AutoEllipsis = True
        Me.lblGeneralTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblGeneralTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblGeneralTitle.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.lblGeneralTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(42, Byte), Integer), CType(CType(42, Byte), Integer), CType(CType(42, Byte), Integer))
        Me.lblGeneralTitle.Location = New System.Drawing.Point(22, 0)
        Me.lblGeneralTitle.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblGeneralTitle.Name = "lblGeneralTitle"
        Me.lblGeneralTitle.Size = New System.Drawing.Size(231, 29)
        Me.lblGeneralTitle.TabIndex = 51
        Me.lblGeneralTitle.Text = "Mail Settings"
        Me.lblGeneralTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUserProfile
        '
        Me.lblUserProfile.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblUserProfile.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblUserProfile.Image = My.Resources.Resources.mail_unsel_light
        Me.lblUserProfile.Location = New System.Drawing.Point(0, 0)
        Me.lblUserProfile.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblUserProfile.Name = "lblUserProfile"
        Me.lblUserProfile.Padding = New System.Windows.Forms.Padding(5, 0, 3, 0)
        Me.lblUserProfile.Size = New System.Drawing.Size(22, 29)
        Me.lblUserProfile.TabIndex = 50
        '
        'lblStatusImg
        '
        Me.lblStatusImg.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblStatusImg.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblStatusImg.Location = New System.Drawing.Point(253, 0)
        Me.lblStatusImg.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblStatusImg.Name = "lblStatusImg"
        Me.lblStatusImg.Padding = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.lblStatusImg.Size = New System.Drawing.Size(9, 29)
        Me.lblStatusImg.TabIndex = 49
        '
        'lblClose
        '
        Me.lblClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblClose.Image = My.Resources.Resources.closegc
        Me.lblClose.Location = New System.Drawing.Point(262, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblClose.Name = "lblClose"
        Me.lblClose.Padding = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.lblClose.Size = New System.Drawing.Size(25, 29)
        Me.lblClose.TabIndex = 47
        '
        'PanelEx1
        '
        Me.PanelEx1.BackColor = System.Drawing.Color.White
        Me.PanelEx1.Controls.Add(Me.chkPopup)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(1, 30)
        Me.PanelEx1.Margin = New System.Windows.Forms.Padding(2)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(287, 67)
        Me.PanelEx1.TabIndex = 55
        '
        'chkPopup
        '
        Me.chkPopup.AutoSize = True
        Me.chkPopup.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPopup.Location = New System.Drawing.Point(27, 23)
        Me.chkPopup.Margin = New System.Windows.Forms.Padding(2)
        Me.chkPopup.Name = "chkPopup"
        Me.chkPopup.Size = New System.Drawing.Size(158, 17)
        Me.chkPopup.TabIndex = 55
        Me.chkPopup.Text = "Popup New Mail Window"
        '
        'MailSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(289, 98)
        Me.Controls.Add(Me.PanelEx1)
        Me.Controls.Add(Me.pnlTop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "MailSettings"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "MailSettings"
        Me.pnlTop.ResumeLayout(False)
        Me.PanelEx1.ResumeLayout(False)
        Me.PanelEx1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents lblGeneralTitle As System.Windows.Forms.Label
    Friend WithEvents lblUserProfile As System.Windows.Forms.Label
    Friend WithEvents lblStatusImg As System.Windows.Forms.Label
    Friend WithEvents lblClose As System.Windows.Forms.Label
    Friend WithEvents chkPopup As System.Windows.Forms.CheckBox
    Friend WithEvents PanelEx1 As System.Windows.Forms.Panel
End Class
