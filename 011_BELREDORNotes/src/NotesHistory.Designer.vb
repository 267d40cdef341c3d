<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NotesHistory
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
        Me.webNotes = New System.Windows.Forms.WebBrowser()
        Me.SuspendLayout()
        '
        'webNotes
        '
        Me.webNotes.AllowWebBrowserDrop = False
        Me.webNotes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webNotes.IsWebBrowserContextMenuEnabled = False
        Me.webNotes.Location = New System.Drawing.Point(0, 0)
        Me.webNotes.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webNotes.Name = "webNotes"
        Me.webNotes.Size = New System.Drawing.Size(910, 556)
        Me.webNotes.TabIndex = 0
        Me.webNotes.WebBrowserShortcutsEnabled = False
        '
        'NotesHistory
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(910, 556)
        Me.Controls.Add(Me.webNotes)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "NotesHistory"
        Me.Text = "Notes History"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents webNotes As System.Windows.Forms.WebBrowser
End Class
