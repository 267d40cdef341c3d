<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CannedResponsePopup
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
        Me.webCannedResponse = New BELREDOR.Desk.WebBrowserEx()
        Me.SuspendLayout()
        '
        'webCannedResponse
        '
        Me.webCannedResponse.AllowWebBrowserDrop = False
        Me.webCannedResponse.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webCannedResponse.IsWebBrowserContextMenuEnabled = False
        Me.webCannedResponse.Location = New System.Drawing.Point(0, 0)
        Me.webCannedResponse.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webCannedResponse.Name = "webCannedResponse"
        Me.webCannedResponse.Size = New System.Drawing.Size(284, 261)
        Me.webCannedResponse.TabIndex = 3
        Me.webCannedResponse.WebBrowserShortcutsEnabled = False
        '
        'CannedResponsePopup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 261)
        Me.Controls.Add(Me.webCannedResponse)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "CannedResponsePopup"
        Me.Text = "CannedResponsePopup"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents webCannedResponse As WebBrowserEx
End Class
