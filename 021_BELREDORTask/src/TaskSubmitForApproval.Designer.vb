<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TaskSubmitForApproval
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
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.webTask = New BELREDOR.Common.WebBrowserEx()
        Me.pnlTitlebar.SuspendLayout
        Me.SuspendLayout
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(423, 25)
        Me.lblTitle.Text = "Request Task Approval - Output Messenger"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(463, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(488, 0)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(513, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Size = New System.Drawing.Size(563, 25)
        '
        'webTask
        '
        Me.webTask.AllowWebBrowserDrop = false
        Me.webTask.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webTask.IsWebBrowserContextMenuEnabled = false
        Me.webTask.Location = New System.Drawing.Point(0, 25)
        Me.webTask.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webTask.Name = "webTask"
        Me.webTask.ScriptErrorsSuppressed = true
        Me.webTask.Size = New System.Drawing.Size(563, 244)
        Me.webTask.TabIndex = 4
        '
        'TaskSubmitForApproval
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(563, 269)
        Me.Controls.Add(Me.webTask)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "TaskSubmitForApproval"
        Me.ShowInTaskbar = false
        Me.Text = "TaskSubmitForApproval"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.webTask, 0)
        Me.pnlTitlebar.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub

    Friend WithEvents webTask As BELREDOR.Common.WebBrowserEx
End Class
