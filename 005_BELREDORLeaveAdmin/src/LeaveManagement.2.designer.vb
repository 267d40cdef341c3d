<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LeaveManagement
    Inherits BELREDOR.Plugin.frmBorder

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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LeaveManagement))
        Me.webLeave = New BELREDOR.Common.WebBrowserEx()
        Me.pnlTitlebar.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(991, 25)
        Me.lblTitle.Text = "Leave Management"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(1031, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(1056, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.leave_admin_new
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(1081, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(1, 1)
        Me.pnlTitlebar.Size = New System.Drawing.Size(1131, 25)
        '
        'webLeave
        '
        Me.webLeave.AllowWebBrowserDrop = False
        Me.webLeave.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webLeave.IsWebBrowserContextMenuEnabled = False
        Me.webLeave.Location = New System.Drawing.Point(1, 26)
        Me.webLeave.MinimumSize = New System.Drawing.Size(23, 23)
        Me.webLeave.Name = "webLeave"
        Me.webLeave.ScriptErrorsSuppressed = True
        Me.webLeave.Size = New System.Drawing.Size(1131, 628)
        Me.webLeave.TabIndex = 13
        '
        'LeaveManagement
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1133, 655)
        Me.Controls.Add(Me.webLeave)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "LeaveManagement"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Leave Management"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.webLeave, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
