Imports BELREDOR.Common

Partial Class MailUsers
    Inherits System.Windows.Forms.Panel

    Private Sub InitializeComponent()
        Me.lblClose = New System.Windows.Forms.Label()
        Me.lblUserName = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblClose
        '
        Me.lblClose.BackColor = System.Drawing.Color.Transparent
        Me.lblClose.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblClose.Image = My.Resources.closegc
        Me.lblClose.Location = New System.Drawing.Point(3, 3)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(0)
        Me.lblClose.Name = "lblClose"
        Me.lblClose.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.lblClose.Size = New System.Drawing.Size(16, 94)
        Me.lblClose.TabIndex = 0
        '
        'lblUserName
        '
        Me.lblUserName.AutoSize = True
        Me.lblUserName.BackColor = System.Drawing.Color.Transparent
        Me.lblUserName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblUserName.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUserName.Location = New System.Drawing.Point(19, 3)
        Me.lblUserName.Margin = New System.Windows.Forms.Padding(0)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.lblUserName.Size = New System.Drawing.Size(0, 16)
        Me.lblUserName.TabIndex = 0
        '
        'MailUsers
        '
        Me.BackColor = Template.BACKGROUND_COLOR
        Me.Controls.Add(Me.lblUserName)
        Me.Controls.Add(Me.lblClose)
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblClose As System.Windows.Forms.Label
    Friend WithEvents lblUserName As System.Windows.Forms.Label
    Friend WithEvents lblUserName1 As System.Windows.Forms.Label
End Class
