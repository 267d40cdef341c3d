<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TaskDetail
    Inherits Plugin.Details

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TaskDetail))
        Me.webTask = New BELREDOR.Common.WebBrowserEx()
        Me.pnlTitlebar.SuspendLayout
        Me.SuspendLayout
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = Global.BELREDOR.Task.My.Resources.Resources.task_n1_unsel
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
        Me.webTask.Size = New System.Drawing.Size(295, 244)
        Me.webTask.TabIndex = 2
        '
        'TaskDetail
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(295, 269)
        Me.Controls.Add(Me.webTask)
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.Name = "TaskDetail"
        Me.Text = "TaskDetail"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.webTask, 0)
        Me.pnlTitlebar.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents webTask As BELREDOR.Common.WebBrowserEx
End Class
