<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ViewHtml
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ViewHtml))
        Me.webHtml = New BELREDOR.Common.WebBrowserEx()
        Me.mnuHTML = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuPrint = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlTitlebar.SuspendLayout()
        Me.mnuHTML.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Location = New System.Drawing.Point(40, 0)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(9, 0, 9, 0)
        Me.lblTitle.Size = New System.Drawing.Size(1131, 38)
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(1171, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(1209, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = Global.BELREDOR.Desk.My.Resources.Resources.desk_182
        Me.lblOMicon.Size = New System.Drawing.Size(40, 38)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(1247, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.pnlTitlebar.Size = New System.Drawing.Size(1322, 38)
        '
        'webHtml
        '
        Me.webHtml.AllowWebBrowserDrop = False
        Me.webHtml.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webHtml.IsWebBrowserContextMenuEnabled = False
        Me.webHtml.Location = New System.Drawing.Point(0, 38)
        Me.webHtml.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.webHtml.MinimumSize = New System.Drawing.Size(30, 31)
        Me.webHtml.Name = "webHtml"
        Me.webHtml.ScriptErrorsSuppressed = True
        Me.webHtml.Size = New System.Drawing.Size(1322, 1025)
        Me.webHtml.TabIndex = 3
        '
        'mnuHTML
        '
        Me.mnuHTML.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuHTML.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPrint})
        Me.mnuHTML.Name = "mnuChatSend"
        Me.mnuHTML.Size = New System.Drawing.Size(121, 34)
        '
        'mnuPrint
        '
        Me.mnuPrint.Name = "mnuPrint"
        Me.mnuPrint.Size = New System.Drawing.Size(120, 30)
        Me.mnuPrint.Text = "Print"
        '
        'ViewHtml
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1322, 1063)
        Me.Controls.Add(Me.webHtml)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(9, 12, 9, 12)
        Me.Name = "ViewHtml"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ViewHtml"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.webHtml, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.mnuHTML.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents webHtml As BELREDOR.Common.WebBrowserEx
    Friend WithEvents mnuHTML As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuPrint As System.Windows.Forms.ToolStripMenuItem
End Class
