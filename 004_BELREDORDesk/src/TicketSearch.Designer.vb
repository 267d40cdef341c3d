<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TicketSearch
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
        Me.webSearch = New BELREDOR.Common.WebBrowserEx()
        Me.SuspendLayout()
        '
        'webSearch
        '
        Me.webSearch.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webSearch.Location = New System.Drawing.Point(0, 0)
        Me.webSearch.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.webSearch.MinimumSize = New System.Drawing.Size(30, 31)
        Me.webSearch.Name = "webSearch"
        Me.webSearch.ScriptErrorsSuppressed = True
        Me.webSearch.Size = New System.Drawing.Size(422, 363)
        Me.webSearch.TabIndex = 0
        '
        'TicketSearch
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(422, 363)
        Me.Controls.Add(Me.webSearch)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Name = "TicketSearch"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "DeskSearch"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents webSearch As BELREDOR.Common.WebBrowserEx
End Class
