Partial Class Video
    Inherits PanelEx

    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents picvideo As PictureBox
    Friend WithEvents pnlVideo As PanelEx
    Private Sub InitializeComponent()
        Me.lblName = New System.Windows.Forms.Label()
        Me.pnlVideo = New PanelEx()
        Me.picvideo = New System.Windows.Forms.PictureBox()
        Me.pnlVideo.SuspendLayout()
        CType(Me.picvideo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblName
        '
        Me.lblName.BackColor = System.Drawing.Color.Transparent
        Me.lblName.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblName.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(59, Byte), Integer), CType(CType(62, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblName.Location = New System.Drawing.Point(10, 195)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(270, 20)
        Me.lblName.TabIndex = 0
        Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlVideo
        '
        Me.pnlVideo.BackColor = System.Drawing.Color.Red
        Me.pnlVideo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.pnlVideo.Controls.Add(Me.picvideo)
        Me.pnlVideo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlVideo.Location = New System.Drawing.Point(10, 0)
        Me.pnlVideo.Name = "pnlVideo"
        Me.pnlVideo.Size = New System.Drawing.Size(270, 195)
        Me.pnlVideo.TabIndex = 0
        '
        'picvideo
        '
        Me.picvideo.BackColor = System.Drawing.Color.White
        Me.picvideo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.picvideo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picvideo.Location = New System.Drawing.Point(0, 0)
        Me.picvideo.Name = "picvideo"
        Me.picvideo.Size = New System.Drawing.Size(270, 195)
        Me.picvideo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picvideo.TabIndex = 0
        Me.picvideo.TabStop = False
        '
        'Video
        '
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.Controls.Add(Me.pnlVideo)
        Me.Controls.Add(Me.lblName)
        Me.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Margin = New System.Windows.Forms.Padding(0, 10, 0, 0)
        Me.Padding = New System.Windows.Forms.Padding(10, 0, 0, 5)
        Me.Size = New System.Drawing.Size(280, 220)
        Me.pnlVideo.ResumeLayout(False)
        CType(Me.picvideo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
