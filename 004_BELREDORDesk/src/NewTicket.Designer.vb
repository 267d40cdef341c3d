<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NewTicket
    Inherits BELREDOR.Plugin.Details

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NewTicket))
        Me.webTicket = New BELREDOR.Common.WebBrowserEx()
        Me.pnlTitlebar.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Location = New System.Drawing.Point(35, 0)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(9, 0, 9, 0)
        Me.lblTitle.Size = New System.Drawing.Size(240, 38)
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(275, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(313, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = Global.BELREDOR.Desk.My.Resources.Resources.desk_182
        Me.lblOMicon.Size = New System.Drawing.Size(35, 38)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(351, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.pnlTitlebar.Size = New System.Drawing.Size(426, 38)
        '
        'webTicket
        '
        Me.webTicket.AllowWebBrowserDrop = False
        Me.webTicket.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webTicket.IsWebBrowserContextMenuEnabled = False
        Me.webTicket.Location = New System.Drawing.Point(0, 38)
        Me.webTicket.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.webTicket.MinimumSize = New System.Drawing.Size(30, 31)
        Me.webTicket.Name = "webTicket"
        Me.webTicket.ScriptErrorsSuppressed = True
        Me.webTicket.Size = New System.Drawing.Size(426, 364)
        Me.webTicket.TabIndex = 4
        '
        'NewTicket
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(426, 402)
        Me.Controls.Add(Me.webTicket)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(9, 12, 9, 12)
        Me.Name = "NewTicket"
        Me.Text = "New Ticket"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.webTicket, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents webTicket As BELREDOR.Common.WebBrowserEx
End Class
