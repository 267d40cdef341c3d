Partial Class CurveUser
    Inherits System.Windows.Forms.Panel

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents lblClose As System.Windows.Forms.Label
    Public WithEvents lblDisplayname As System.Windows.Forms.Label
    Friend WithEvents mnuSetAdmin As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAdmin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuremoveadmin As System.Windows.Forms.ToolStripMenuItem
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lblClose = New System.Windows.Forms.Label()
        Me.lblDisplayname = New System.Windows.Forms.Label()
        Me.mnuSetAdmin = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAdmin = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuremoveadmin = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSetAdmin.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblClose
        '
        Me.lblClose.BackColor = System.Drawing.Color.Transparent
        Me.lblClose.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblClose.Image = My.Resources.Resources.closegc
        Me.lblClose.Location = New System.Drawing.Point(3, 3)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(0)
        Me.lblClose.Name = "lblClose"
        Me.lblClose.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.lblClose.Size = New System.Drawing.Size(16, 94)
        Me.lblClose.TabIndex = 0
        '
        'lblDisplayname
        '
        Me.lblDisplayname.AutoSize = True
        Me.lblDisplayname.BackColor = System.Drawing.Color.Transparent
        Me.lblDisplayname.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDisplayname.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDisplayname.Location = New System.Drawing.Point(19, 0)
        Me.lblDisplayname.Margin = New System.Windows.Forms.Padding(0)
        Me.lblDisplayname.Name = "lblDisplayname"
        Me.lblDisplayname.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.lblDisplayname.Size = New System.Drawing.Size(0, 16)
        Me.lblDisplayname.TabIndex = 0
        '
        'mnuSetAdmin
        '
        Me.mnuSetAdmin.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuSetAdmin.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAdmin, Me.mnuremoveadmin})
        Me.mnuSetAdmin.Name = "mnuSetAdmin"
        Me.mnuSetAdmin.Size = New System.Drawing.Size(183, 70)
        '
        'mnuAdmin
        '
        Me.mnuAdmin.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuAdmin.Name = "mnuAdmin"
        Me.mnuAdmin.Size = New System.Drawing.Size(182, 22)
        Me.mnuAdmin.Text = "Set Admin Role"
        '
        'mnuremoveadmin
        '
        Me.mnuremoveadmin.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuremoveadmin.Name = "mnuremoveadmin"
        Me.mnuremoveadmin.Size = New System.Drawing.Size(182, 22)
        Me.mnuremoveadmin.Text = "Remove Admin Role"
        '
        'CurveUser
        '
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.lblDisplayname)
        Me.Controls.Add(Me.lblClose)
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.mnuSetAdmin.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
