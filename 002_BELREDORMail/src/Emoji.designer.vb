<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Emoji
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

     ''' <summary>
     ''' Required method for Designer support - do not modify
     ''' the contents of this method with the code editor.
     ''' </summary>
     <System.Diagnostics.DebuggerStepThrough()> _
     Private Sub InitializeComponent()
          Me.Panel1 = New System.Windows.Forms.Panel
          Me.webEmoji = New System.Windows.Forms.WebBrowser
          Me.Panel1.SuspendLayout()
          Me.SuspendLayout()
          '
          'Panel1
          '
          Me.Panel1.BackColor = System.Drawing.Color.White
          Me.Panel1.Controls.Add(Me.webEmoji)
          Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
          Me.Panel1.Location = New System.Drawing.Point(0, 0)
          Me.Panel1.Name = "Panel1"
          Me.Panel1.Padding = New System.Windows.Forms.Padding(5)
          Me.Panel1.Size = New System.Drawing.Size(290, 166)
          Me.Panel1.TabIndex = 1
          '
          'webEmoji
          '
          Me.webEmoji.AllowNavigation = False
          Me.webEmoji.Dock = System.Windows.Forms.DockStyle.Fill
          Me.webEmoji.Location = New System.Drawing.Point(5, 5)
          Me.webEmoji.MinimumSize = New System.Drawing.Size(20, 20)
          Me.webEmoji.Name = "webEmoji"
          Me.webEmoji.ScriptErrorsSuppressed = True
          Me.webEmoji.Size = New System.Drawing.Size(280, 156)
          Me.webEmoji.TabIndex = 2
          '
          'Emoji
          '
          Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
          Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
          Me.ClientSize = New System.Drawing.Size(290, 166)
          Me.Controls.Add(Me.Panel1)
          Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
          Me.Name = "Emoji"
          Me.ShowInTaskbar = False
          Me.Text = "Emoji"
          Me.Panel1.ResumeLayout(False)
          Me.ResumeLayout(False)

     End Sub


     Friend WithEvents Panel1 As System.Windows.Forms.Panel
     Friend WithEvents webEmoji As System.Windows.Forms.WebBrowser
End Class
