Partial Class ScreenClipper
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'ScreenClipper
        '
        Me.ClientSize = New System.Drawing.Size(284, 264)
        Me.Cursor = System.Windows.Forms.Cursors.Cross
        Me.Name = "ScreenClipper"
        Me.ResumeLayout(False)

    End Sub
End Class
