Imports BELREDOR.Common

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CalendarSetting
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CalendarSetting))
        Me.webCalendar = New BELREDOR.Common.WebBrowserEx()
        Me.pnlTitlebar.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblTitle.Size = New System.Drawing.Size(623, 25)
        Me.lblTitle.Text = "Calendar Settings"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(663, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(688, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.calendar_settings1
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(713, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(1, 1)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlTitlebar.Size = New System.Drawing.Size(763, 25)
        '
        'webCalendar
        '
        Me.webCalendar.AllowWebBrowserDrop = False
        Me.webCalendar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webCalendar.IsWebBrowserContextMenuEnabled = False
        Me.webCalendar.Location = New System.Drawing.Point(1, 26)
        Me.webCalendar.MinimumSize = New System.Drawing.Size(23, 23)
        Me.webCalendar.Name = "webCalendar"
        Me.webCalendar.ScriptErrorsSuppressed = True
        Me.webCalendar.Size = New System.Drawing.Size(763, 396)
        Me.webCalendar.TabIndex = 14
        '
        'CalendarSetting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(765, 423)
        Me.Controls.Add(Me.webCalendar)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "CalendarSetting"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Calendar Settings"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.webCalendar, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents webCalendar As WebBrowserEx
End Class
