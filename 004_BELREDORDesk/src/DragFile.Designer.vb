<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DragFile
	Inherits System.Windows.Forms.UserControl

	'UserControl 覆寫 Dispose 以清除元件清單。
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

	'為 Windows Form 設計工具的必要項
	Private components As System.ComponentModel.IContainer

	'注意: 以下為 Windows Form 設計工具所需的程序
	'可以使用 Windows Form 設計工具進行修改。
	'請不要使用程式碼編輯器進行修改。
	<System.Diagnostics.DebuggerStepThrough()> _
Private Sub InitializeComponent()
		Me.lblName = New System.Windows.Forms.Label()
		Me.picClose = New System.Windows.Forms.PictureBox()
		Me.picFile = New System.Windows.Forms.PictureBox()
		CType(Me.picClose, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.picFile, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'lblName
		'
		Me.lblName.AutoEllipsis = True
		Me.lblName.Dock = System.Windows.Forms.DockStyle.Top
		Me.lblName.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblName.ForeColor = System.Drawing.Color.Black
		Me.lblName.Location = New System.Drawing.Point(20, 0)
		Me.lblName.Name = "lblName"
		Me.lblName.Padding = New System.Windows.Forms.Padding(0, 0, 22, 0)
		Me.lblName.Size = New System.Drawing.Size(113, 20)
		Me.lblName.TabIndex = 7
		'
		'picClose
		'
		Me.picClose.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.picClose.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
		Me.picClose.Cursor = System.Windows.Forms.Cursors.Hand
		Me.picClose.Image = Global.BELREDOR.Desk.My.Resources.Resources.closegc
		Me.picClose.ImageLocation = ""
		Me.picClose.Location = New System.Drawing.Point(113, 0)
		Me.picClose.Name = "picClose"
		Me.picClose.Size = New System.Drawing.Size(20, 9)
		Me.picClose.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
		Me.picClose.TabIndex = 8
		Me.picClose.TabStop = False
		'
		'picFile
		'
		Me.picFile.Dock = System.Windows.Forms.DockStyle.Left
		Me.picFile.Location = New System.Drawing.Point(0, 0)
		Me.picFile.Name = "picFile"
		Me.picFile.Size = New System.Drawing.Size(20, 20)
		Me.picFile.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
		Me.picFile.TabIndex = 6
		Me.picFile.TabStop = False
		Me.picFile.Visible = False
		'
		'DragFile
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.Color.White
		Me.Controls.Add(Me.picClose)
		Me.Controls.Add(Me.lblName)
		Me.Controls.Add(Me.picFile)
		Me.Name = "DragFile"
		Me.Padding = New System.Windows.Forms.Padding(0, 0, 0, 5)
		Me.Size = New System.Drawing.Size(133, 25)
		CType(Me.picClose, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.picFile, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents picFile As System.Windows.Forms.PictureBox
	Friend WithEvents lblName As System.Windows.Forms.Label
	Friend WithEvents picClose As System.Windows.Forms.PictureBox

End Class
