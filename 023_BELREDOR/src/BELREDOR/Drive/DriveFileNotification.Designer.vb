Namespace BELREDOR.Drive
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DriveFileNotification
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
        Me.webDrive = New BELREDOR.Common.WebBrowserEx()
        Me.pnlTitlebar.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.MaximumSize = New System.Drawing.Size(0, 350)
        Me.lblTitle.Size = New System.Drawing.Size(456, 25)
        Me.lblTitle.Text = "Drive - Output Messenger"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(496, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(521, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.drive
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(546, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(2, 2)
        Me.pnlTitlebar.Size = New System.Drawing.Size(596, 25)
        '
        'webDrive
        '
        Me.webDrive.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webDrive.Location = New System.Drawing.Point(2, 27)
        Me.webDrive.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webDrive.Name = "webDrive"
        Me.webDrive.Size = New System.Drawing.Size(596, 124)
        Me.webDrive.TabIndex = 2
        '
        'DriveFileNotification
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(600, 153)
        Me.Controls.Add(Me.webDrive)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(600, 400)
        Me.MinimizeBox = False
        Me.Name = "DriveFileNotification"
        Me.Padding = New System.Windows.Forms.Padding(2)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "DriveFileNotification"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.webDrive, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents webDrive As BELREDOR.Common.WebBrowserEx
End Class
End Namespace
