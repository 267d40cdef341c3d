<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AddOtherCalendar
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
    Me.webCalendar = New BELREDOR.Common.WebBrowserEx()
    Me.pnlTitlebar.SuspendLayout()
    Me.SuspendLayout()
    '
    'lblTitle
    '
    Me.lblTitle.ContainerForm = Me
    Me.lblTitle.Size = New System.Drawing.Size(375, 25)
    Me.lblTitle.Text = "Other Calendar - Output Messenger"
    '
    'lblMin
    '
    Me.lblMin.Location = New System.Drawing.Point(415, 0)
    '
    'lblMax
    '
    Me.lblMax.Location = New System.Drawing.Point(440, 0)
    '
    'lblClose
    '
    Me.lblClose.Location = New System.Drawing.Point(465, 0)
    '
    'pnlTitlebar
    '
    Me.pnlTitlebar.Location = New System.Drawing.Point(1, 1)
    Me.pnlTitlebar.Size = New System.Drawing.Size(515, 25)
    '
    'webCalendar
    '
    Me.webCalendar.AllowWebBrowserDrop = False
    Me.webCalendar.Dock = System.Windows.Forms.DockStyle.Fill
    Me.webCalendar.IsWebBrowserContextMenuEnabled = False
    Me.webCalendar.Location = New System.Drawing.Point(1, 26)
    Me.webCalendar.MinimumSize = New System.Drawing.Size(20, 20)
    Me.webCalendar.Name = "webCalendar"
    Me.webCalendar.ScriptErrorsSuppressed = True
    Me.webCalendar.Size = New System.Drawing.Size(515, 203)
    Me.webCalendar.TabIndex = 3
    '
    'AddOtherCalendar
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(517, 230)
    Me.Controls.Add(Me.webCalendar)
    Me.Location = New System.Drawing.Point(0, 0)
    Me.Name = "AddOtherCalendar"
    Me.Padding = New System.Windows.Forms.Padding(1)
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "AddOtherCalendar"
    Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
    Me.Controls.SetChildIndex(Me.webCalendar, 0)
    Me.pnlTitlebar.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents webCalendar As BELREDOR.Common.WebBrowserEx
End Class
