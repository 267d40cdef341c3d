<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CursorUserImage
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
        Me.components = New System.ComponentModel.Container()
        Me.tmrUserImage = New System.Windows.Forms.Timer(Me.components)
        Me.picUserImage = New System.Windows.Forms.PictureBox()
        Me.picArrow = New System.Windows.Forms.PictureBox()
        CType(Me.picUserImage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picArrow, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tmrUserImage
        '
        Me.tmrUserImage.Enabled = True
        Me.tmrUserImage.Interval = 1
        '
        'picUserImage
        '
        Me.picUserImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picUserImage.Location = New System.Drawing.Point(0, 21)
        Me.picUserImage.Name = "picUserImage"
        Me.picUserImage.Size = New System.Drawing.Size(25, 27)
        Me.picUserImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picUserImage.TabIndex = 0
        Me.picUserImage.TabStop = False
        '
        'picArrow
        '
        Me.picArrow.Dock = System.Windows.Forms.DockStyle.Top
        Me.picArrow.Image = My.Resources.Resources.arrow_n1
        Me.picArrow.Location = New System.Drawing.Point(0, 0)
        Me.picArrow.Name = "picArrow"
        Me.picArrow.Size = New System.Drawing.Size(25, 21)
        Me.picArrow.TabIndex = 1
        Me.picArrow.TabStop = False
        Me.picArrow.Visible = False
        '
        'CursorUserImage
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(25, 48)
        Me.Controls.Add(Me.picUserImage)
        Me.Controls.Add(Me.picArrow)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "CursorUserImage"
        Me.ShowInTaskbar = False
        Me.Text = "CursorUserImage"
        CType(Me.picUserImage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picArrow, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tmrUserImage As System.Windows.Forms.Timer
    Friend WithEvents picUserImage As System.Windows.Forms.PictureBox
    Friend WithEvents picArrow As System.Windows.Forms.PictureBox
End Class
