Namespace BELREDOR.Plugin
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectUsersBox
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.pnlUsers = New System.Windows.Forms.Panel()
        Me.lstUsers = New System.Windows.Forms.ListView()
        Me.chkSelectAll = New System.Windows.Forms.CheckBox()
        Me.pnlChooseUsers = New System.Windows.Forms.Panel()
        Me.rdoSelectedUsers = New System.Windows.Forms.RadioButton()
        Me.rdoAllUsers = New System.Windows.Forms.RadioButton()
        Me.lblPluginTitle = New System.Windows.Forms.Label()
        Me.pnlUsers.SuspendLayout()
        Me.pnlChooseUsers.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlUsers
        '
        Me.pnlUsers.BackColor = System.Drawing.Color.White
        Me.pnlUsers.Controls.Add(Me.lstUsers)
        Me.pnlUsers.Controls.Add(Me.chkSelectAll)
        Me.pnlUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlUsers.Location = New System.Drawing.Point(0, 92)
        Me.pnlUsers.Name = "pnlUsers"
        Me.pnlUsers.Padding = New System.Windows.Forms.Padding(46, 10, 12, 10)
        Me.pnlUsers.Size = New System.Drawing.Size(671, 204)
        Me.pnlUsers.TabIndex = 74
        '
        'lstUsers
        '
        Me.lstUsers.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lstUsers.CheckBoxes = True
        Me.lstUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstUsers.FullRowSelect = True
        Me.lstUsers.Location = New System.Drawing.Point(46, 27)
        Me.lstUsers.Margin = New System.Windows.Forms.Padding(4)
        Me.lstUsers.MinimumSize = New System.Drawing.Size(4, 100)
        Me.lstUsers.Name = "lstUsers"
        Me.lstUsers.Size = New System.Drawing.Size(613, 167)
        Me.lstUsers.TabIndex = 11
        Me.lstUsers.UseCompatibleStateImageBehavior = False
        Me.lstUsers.View = System.Windows.Forms.View.List
        '
        'chkSelectAll
        '
        Me.chkSelectAll.AutoSize = True
        Me.chkSelectAll.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkSelectAll.Dock = System.Windows.Forms.DockStyle.Top
        Me.chkSelectAll.Location = New System.Drawing.Point(46, 10)
        Me.chkSelectAll.Name = "chkSelectAll"
        Me.chkSelectAll.Size = New System.Drawing.Size(613, 17)
        Me.chkSelectAll.TabIndex = 12
        Me.chkSelectAll.Text = "Select All"
        Me.chkSelectAll.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkSelectAll.UseVisualStyleBackColor = True
        '
        'pnlChooseUsers
        '
        Me.pnlChooseUsers.BackColor = System.Drawing.Color.White
        Me.pnlChooseUsers.Controls.Add(Me.rdoSelectedUsers)
        Me.pnlChooseUsers.Controls.Add(Me.rdoAllUsers)
        Me.pnlChooseUsers.Controls.Add(Me.lblPluginTitle)
        Me.pnlChooseUsers.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlChooseUsers.Location = New System.Drawing.Point(0, 0)
        Me.pnlChooseUsers.Name = "pnlChooseUsers"
        Me.pnlChooseUsers.Size = New System.Drawing.Size(671, 92)
        Me.pnlChooseUsers.TabIndex = 75
        '
        'rdoSelectedUsers
        '
        Me.rdoSelectedUsers.AutoSize = True
        Me.rdoSelectedUsers.Location = New System.Drawing.Point(29, 71)
        Me.rdoSelectedUsers.Name = "rdoSelectedUsers"
        Me.rdoSelectedUsers.Size = New System.Drawing.Size(97, 17)
        Me.rdoSelectedUsers.TabIndex = 73
        Me.rdoSelectedUsers.Text = "Selected Users"
        Me.rdoSelectedUsers.UseVisualStyleBackColor = True
        '
        'rdoAllUsers
        '
        Me.rdoAllUsers.AutoSize = True
        Me.rdoAllUsers.Checked = True
        Me.rdoAllUsers.Location = New System.Drawing.Point(29, 45)
        Me.rdoAllUsers.Name = "rdoAllUsers"
        Me.rdoAllUsers.Size = New System.Drawing.Size(66, 17)
        Me.rdoAllUsers.TabIndex = 72
        Me.rdoAllUsers.TabStop = True
        Me.rdoAllUsers.Text = "All Users"
        Me.rdoAllUsers.UseVisualStyleBackColor = True
        '
        'lblPluginTitle
        '
        Me.lblPluginTitle.AutoSize = True
        Me.lblPluginTitle.Location = New System.Drawing.Point(7, 20)
        Me.lblPluginTitle.Name = "lblPluginTitle"
        Me.lblPluginTitle.Size = New System.Drawing.Size(87, 13)
        Me.lblPluginTitle.TabIndex = 70
        Me.lblPluginTitle.Text = "Enable Plugin for"
        '
        'SelectUsers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlUsers)
        Me.Controls.Add(Me.pnlChooseUsers)
        Me.Name = "SelectUsers"
        Me.Size = New System.Drawing.Size(671, 296)
        Me.pnlUsers.ResumeLayout(False)
        Me.pnlUsers.PerformLayout()
        Me.pnlChooseUsers.ResumeLayout(False)
        Me.pnlChooseUsers.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlUsers As System.Windows.Forms.Panel
    Friend WithEvents lstUsers As System.Windows.Forms.ListView
    Friend WithEvents chkSelectAll As System.Windows.Forms.CheckBox
    Friend WithEvents pnlChooseUsers As System.Windows.Forms.Panel
    Friend WithEvents rdoSelectedUsers As System.Windows.Forms.RadioButton
    Friend WithEvents rdoAllUsers As System.Windows.Forms.RadioButton
    Friend WithEvents lblPluginTitle As System.Windows.Forms.Label

End Class
End Namespace
