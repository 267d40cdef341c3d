<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HeaderImage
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
        Me.components = New System.ComponentModel.Container
        Me.lblCount = New System.Windows.Forms.Label
        Me.lblImg = New System.Windows.Forms.Label
        Me.HeaderToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'lblCount
        '
        Me.lblCount.AutoSize = True
        Me.lblCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblCount.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.lblCount.ForeColor = System.Drawing.Color.Gray
        Me.lblCount.Location = New System.Drawing.Point(26, 0)
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.lblCount.Size = New System.Drawing.Size(0, 19)
        Me.lblCount.TabIndex = 1
        '
        'lblImg
        '
        Me.lblImg.BackColor = System.Drawing.Color.Transparent
        Me.lblImg.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblImg.Image = My.Resources.Resources.open
        Me.lblImg.Location = New System.Drawing.Point(10, 0)
        Me.lblImg.Name = "lblImg"
        Me.lblImg.Size = New System.Drawing.Size(16, 23)
        Me.lblImg.TabIndex = 2
        '
        'HeaderImage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.lblCount)
        Me.Controls.Add(Me.lblImg)
        Me.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Name = "HeaderImage"
        Me.Padding = New System.Windows.Forms.Padding(10, 0, 10, 2)
        Me.Size = New System.Drawing.Size(47, 25)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents lblCount As System.Windows.Forms.Label
    Public WithEvents lblImg As System.Windows.Forms.Label
    Friend WithEvents HeaderToolTip As System.Windows.Forms.ToolTip

End Class
