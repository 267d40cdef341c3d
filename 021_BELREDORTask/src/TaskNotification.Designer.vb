<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TaskNotification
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TaskNotification))
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.lnkView = New System.Windows.Forms.LinkLabel()
        Me.lblSnoozeSep = New System.Windows.Forms.Label()
        Me.pnlTitlebar.SuspendLayout
        Me.pnlTop.SuspendLayout
        Me.pnlButtons.SuspendLayout
        Me.SuspendLayout
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(149, 25)
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(189, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(214, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.task_w
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(239, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Size = New System.Drawing.Size(289, 25)
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.White
        Me.pnlTop.Controls.Add(Me.lblMessage)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlTop.Location = New System.Drawing.Point(0, 25)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(289, 53)
        Me.pnlTop.TabIndex = 2
        '
        'lblMessage
        '
        Me.lblMessage.AutoSize = true
        Me.lblMessage.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblMessage.Location = New System.Drawing.Point(12, 17)
        Me.lblMessage.MaximumSize = New System.Drawing.Size(180, 0)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(163, 17)
        Me.lblMessage.TabIndex = 0
        Me.lblMessage.Text = "1 task pending completion"
        '
        'pnlButtons
        '
        Me.pnlButtons.AutoSize = true
        Me.pnlButtons.BackColor = System.Drawing.Color.White
        Me.pnlButtons.Controls.Add(Me.lnkView)
        Me.pnlButtons.Controls.Add(Me.lblSnoozeSep)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlButtons.Location = New System.Drawing.Point(223, 25)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(17, 15, 17, 7)
        Me.pnlButtons.Size = New System.Drawing.Size(66, 53)
        Me.pnlButtons.TabIndex = 15
        '
        'lnkView
        '
        Me.lnkView.AutoSize = true
        Me.lnkView.Dock = System.Windows.Forms.DockStyle.Right
        Me.lnkView.Location = New System.Drawing.Point(17, 15)
        Me.lnkView.Name = "lnkView"
        Me.lnkView.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.lnkView.Size = New System.Drawing.Size(30, 18)
        Me.lnkView.TabIndex = 18
        Me.lnkView.TabStop = true
        Me.lnkView.Text = "View"
        '
        'lblSnoozeSep
        '
        Me.lblSnoozeSep.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSnoozeSep.Location = New System.Drawing.Point(47, 15)
        Me.lblSnoozeSep.Name = "lblSnoozeSep"
        Me.lblSnoozeSep.Size = New System.Drawing.Size(2, 31)
        Me.lblSnoozeSep.TabIndex = 17
        '
        'TaskNotification
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(289, 78)
        Me.Controls.Add(Me.pnlButtons)
        Me.Controls.Add(Me.pnlTop)
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "TaskNotification"
        Me.Text = "TaskNotification"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlTop, 0)
        Me.Controls.SetChildIndex(Me.pnlButtons, 0)
        Me.pnlTitlebar.ResumeLayout(false)
        Me.pnlTop.ResumeLayout(false)
        Me.pnlTop.PerformLayout
        Me.pnlButtons.ResumeLayout(false)
        Me.pnlButtons.PerformLayout
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub

    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents lblMessage As Windows.Forms.Label
    Friend WithEvents pnlButtons As Windows.Forms.Panel
    Friend WithEvents lblSnoozeSep As Windows.Forms.Label
    Friend WithEvents lnkView As Windows.Forms.LinkLabel
End Class
