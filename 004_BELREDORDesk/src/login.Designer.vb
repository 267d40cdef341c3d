<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Login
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
        Me.pnlSigninTop = New System.Windows.Forms.Panel()
        Me.picBack = New System.Windows.Forms.PictureBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblLogin = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.stxtUsername = New BELREDOR.Common.StyleTextBox()
        Me.stxtShadowPassw = New BELREDOR.Common.StyleTextBox()
        Me.stxtPassw = New BELREDOR.Common.StyleTextBox()
        Me.tlpSignIn = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlSigninTop.SuspendLayout()
        CType(Me.picBack, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tlpSignIn.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlSigninTop
        '
        Me.pnlSigninTop.BackColor = System.Drawing.Color.White
        Me.pnlSigninTop.Controls.Add(Me.tlpSignIn)
        Me.pnlSigninTop.Controls.Add(Me.picBack)
        Me.pnlSigninTop.Controls.Add(Me.lblStatus)
        Me.pnlSigninTop.Controls.Add(Me.lblTitle)
        Me.pnlSigninTop.Controls.Add(Me.stxtUsername)
        Me.pnlSigninTop.Controls.Add(Me.stxtShadowPassw)
        Me.pnlSigninTop.Controls.Add(Me.stxtPassw)
        Me.pnlSigninTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSigninTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlSigninTop.Name = "pnlSigninTop"
        Me.pnlSigninTop.Size = New System.Drawing.Size(284, 237)
        Me.pnlSigninTop.TabIndex = 16
        '
        'picBack
        '
        Me.picBack.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picBack.Image = My.Resources.Resources.arrow_back3
        Me.picBack.Location = New System.Drawing.Point(12, 17)
        Me.picBack.Name = "picBack"
        Me.picBack.Size = New System.Drawing.Size(20, 20)
        Me.picBack.TabIndex = 17
        Me.picBack.TabStop = False
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.DimGray
        Me.lblStatus.Location = New System.Drawing.Point(12, 166)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 15)
        Me.lblStatus.TabIndex = 16
        '
        'lblLogin
        '
        Me.lblLogin.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLogin.AutoSize = True
        Me.lblLogin.BackColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(139, Byte), Integer), CType(CType(202, Byte), Integer))
        Me.lblLogin.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLogin.ForeColor = System.Drawing.Color.White
        Me.lblLogin.Location = New System.Drawing.Point(3, 0)
        Me.lblLogin.Name = "lblLogin"
        Me.lblLogin.Padding = New System.Windows.Forms.Padding(7)
        Me.lblLogin.Size = New System.Drawing.Size(61, 31)
        Me.lblLogin.TabIndex = 15
        Me.lblLogin.Text = "Sign in"
        Me.lblLogin.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblTitle
        '
        Me.lblTitle.AutoEllipsis = True
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblTitle.Location = New System.Drawing.Point(40, 13)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(115, 25)
        Me.lblTitle.TabIndex = 14
        Me.lblTitle.Text = "Desk Sign In"
        '
        'stxtUsername
        '
        Me.stxtUsername.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtUsername.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtUsername.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtUsername.Location = New System.Drawing.Point(14, 50)
        Me.stxtUsername.Name = "stxtUsername"
        Me.stxtUsername.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.stxtUsername.Size = New System.Drawing.Size(255, 29)
        Me.stxtUsername.TabIndex = 1
        Me.stxtUsername.WaterMarkText = "User Name"
        '
        'stxtShadowPassw
        '
        Me.stxtShadowPassw.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtShadowPassw.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtShadowPassw.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtShadowPassw.Location = New System.Drawing.Point(14, 86)
        Me.stxtShadowPassw.Name = "stxtShadowPassw"
        Me.stxtShadowPassw.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.stxtShadowPassw.Size = New System.Drawing.Size(255, 29)
        Me.stxtShadowPassw.TabIndex = 2
        Me.stxtShadowPassw.WaterMarkText = "Password"
        '
        'stxtPassw
        '
        Me.stxtPassw.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtPassw.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtPassw.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtPassw.Location = New System.Drawing.Point(14, 86)
        Me.stxtPassw.Name = "stxtPassw"
        Me.stxtPassw.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.stxtPassw.Size = New System.Drawing.Size(255, 29)
        Me.stxtPassw.TabIndex = 3
        Me.stxtPassw.WaterMarkText = ""
        '
        'tlpSignIn
        '
        Me.tlpSignIn.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlpSignIn.AutoSize = True
        Me.tlpSignIn.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpSignIn.ColumnCount = 1
        Me.tlpSignIn.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpSignIn.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpSignIn.Controls.Add(Me.lblLogin, 0, 0)
        Me.tlpSignIn.Location = New System.Drawing.Point(205, 122)
        Me.tlpSignIn.Name = "tlpSignIn"
        Me.tlpSignIn.RowCount = 1
        Me.tlpSignIn.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpSignIn.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpSignIn.Size = New System.Drawing.Size(67, 31)
        Me.tlpSignIn.TabIndex = 18
        '
        'Login
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(284, 261)
        Me.Controls.Add(Me.pnlSigninTop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "Login"
        Me.Text = "Login"
        Me.pnlSigninTop.ResumeLayout(False)
        Me.pnlSigninTop.PerformLayout()
        CType(Me.picBack, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tlpSignIn.ResumeLayout(False)
        Me.tlpSignIn.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlSigninTop As System.Windows.Forms.Panel
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents stxtUsername As BELREDOR.Common.StyleTextBox
    Friend WithEvents stxtShadowPassw As BELREDOR.Common.StyleTextBox
    Friend WithEvents stxtPassw As BELREDOR.Common.StyleTextBox
    Friend WithEvents lblLogin As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents picBack As System.Windows.Forms.PictureBox
    Friend WithEvents tlpSignIn As System.Windows.Forms.TableLayoutPanel
End Class
