<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVideoIcon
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.picMute = New System.Windows.Forms.Label()
        Me.picRDVoiceMute = New System.Windows.Forms.Label()
        Me.picclosevideo = New System.Windows.Forms.Label()
        Me.lblTitleleft = New System.Windows.Forms.Label()
        Me.lbltitle1 = New System.Windows.Forms.Label()
        Me.lbltitle2 = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlTitlebar = New System.Windows.Forms.Panel()
        Me.picvoicechat = New System.Windows.Forms.Label()
        Me.picsharecursor = New System.Windows.Forms.Label()
        Me.picEndRD = New System.Windows.Forms.Label()
        Me.lblsep = New System.Windows.Forms.Label()
        Me.pnlTitlebar.SuspendLayout()
        Me.SuspendLayout()
        '
        'picMute
        '
        Me.picMute.BackColor = System.Drawing.Color.White
        Me.picMute.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picMute.Dock = System.Windows.Forms.DockStyle.Left
        Me.picMute.Image = Global.BELREDOR.RD.My.Resources.Resources.miconc_blue
        Me.picMute.Location = New System.Drawing.Point(30, 2)
        Me.picMute.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.picMute.Name = "picMute"
        Me.picMute.Size = New System.Drawing.Size(44, 44)
        Me.picMute.TabIndex = 3
        '
        'picRDVoiceMute
        '
        Me.picRDVoiceMute.BackColor = System.Drawing.Color.White
        Me.picRDVoiceMute.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picRDVoiceMute.Dock = System.Windows.Forms.DockStyle.Left
        Me.picRDVoiceMute.Image = Global.BELREDOR.RD.My.Resources.Resources.miconc_blue
        Me.picRDVoiceMute.Location = New System.Drawing.Point(165, 2)
        Me.picRDVoiceMute.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.picRDVoiceMute.Name = "picRDVoiceMute"
        Me.picRDVoiceMute.Size = New System.Drawing.Size(44, 44)
        Me.picRDVoiceMute.TabIndex = 3
        '
        'picclosevideo
        '
        Me.picclosevideo.BackColor = System.Drawing.Color.White
        Me.picclosevideo.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picclosevideo.Dock = System.Windows.Forms.DockStyle.Left
        Me.picclosevideo.Image = Global.BELREDOR.RD.My.Resources.Resources.call3
        Me.picclosevideo.Location = New System.Drawing.Point(74, 2)
        Me.picclosevideo.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.picclosevideo.Name = "picclosevideo"
        Me.picclosevideo.Size = New System.Drawing.Size(44, 44)
        Me.picclosevideo.TabIndex = 4
        '
        'lblTitleleft
        '
        Me.lblTitleleft.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.lblTitleleft.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblTitleleft.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitleleft.ForeColor = System.Drawing.Color.White
        Me.lblTitleleft.Image = Global.BELREDOR.RD.My.Resources.Resources.OM_icon
        Me.lblTitleleft.Location = New System.Drawing.Point(0, 2)
        Me.lblTitleleft.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTitleleft.Name = "lblTitleleft"
        Me.lblTitleleft.Size = New System.Drawing.Size(30, 44)
        Me.lblTitleleft.TabIndex = 5
        Me.lblTitleleft.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbltitle1
        '
        Me.lbltitle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.lbltitle1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lbltitle1.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbltitle1.ForeColor = System.Drawing.Color.White
        Me.lbltitle1.Location = New System.Drawing.Point(0, 46)
        Me.lbltitle1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbltitle1.Name = "lbltitle1"
        Me.lbltitle1.Size = New System.Drawing.Size(305, 2)
        Me.lbltitle1.TabIndex = 5
        Me.lbltitle1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbltitle2
        '
        Me.lbltitle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.lbltitle2.Dock = System.Windows.Forms.DockStyle.Right
        Me.lbltitle2.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbltitle2.ForeColor = System.Drawing.Color.White
        Me.lbltitle2.Location = New System.Drawing.Point(302, 2)
        Me.lbltitle2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbltitle2.Name = "lbltitle2"
        Me.lbltitle2.Size = New System.Drawing.Size(3, 44)
        Me.lbltitle2.TabIndex = 5
        Me.lbltitle2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblTitle
        '
        Me.lblTitle.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.lblTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.Color.White
        Me.lblTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(305, 2)
        Me.lblTitle.TabIndex = 3
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.pnlTitlebar.Controls.Add(Me.lblTitle)
        Me.pnlTitlebar.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTitlebar.Location = New System.Drawing.Point(0, 0)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlTitlebar.Name = "pnlTitlebar"
        Me.pnlTitlebar.Size = New System.Drawing.Size(305, 2)
        Me.pnlTitlebar.TabIndex = 6
        '
        'picvoicechat
        '
        Me.picvoicechat.BackColor = System.Drawing.Color.White
        Me.picvoicechat.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picvoicechat.Dock = System.Windows.Forms.DockStyle.Left
        Me.picvoicechat.Image = Global.BELREDOR.RD.My.Resources.Resources.voice_chat1_blue
        Me.picvoicechat.Location = New System.Drawing.Point(121, 2)
        Me.picvoicechat.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.picvoicechat.Name = "picvoicechat"
        Me.picvoicechat.Size = New System.Drawing.Size(44, 44)
        Me.picvoicechat.TabIndex = 7
        '
        'picsharecursor
        '
        Me.picsharecursor.BackColor = System.Drawing.Color.White
        Me.picsharecursor.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picsharecursor.Dock = System.Windows.Forms.DockStyle.Left
        Me.picsharecursor.Image = Global.BELREDOR.RD.My.Resources.Resources.cursoroff_blue
        Me.picsharecursor.Location = New System.Drawing.Point(209, 2)
        Me.picsharecursor.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.picsharecursor.Name = "picsharecursor"
        Me.picsharecursor.Size = New System.Drawing.Size(44, 44)
        Me.picsharecursor.TabIndex = 7
        '
        'picEndRD
        '
        Me.picEndRD.BackColor = System.Drawing.Color.White
        Me.picEndRD.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picEndRD.Dock = System.Windows.Forms.DockStyle.Left
        Me.picEndRD.Image = Global.BELREDOR.RD.My.Resources.Resources.call3
        Me.picEndRD.Location = New System.Drawing.Point(253, 2)
        Me.picEndRD.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.picEndRD.Name = "picEndRD"
        Me.picEndRD.Size = New System.Drawing.Size(44, 44)
        Me.picEndRD.TabIndex = 8
        '
        'lblsep
        '
        Me.lblsep.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.lblsep.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblsep.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblsep.ForeColor = System.Drawing.Color.White
        Me.lblsep.Location = New System.Drawing.Point(118, 2)
        Me.lblsep.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblsep.Name = "lblsep"
        Me.lblsep.Size = New System.Drawing.Size(3, 44)
        Me.lblsep.TabIndex = 9
        Me.lblsep.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmVideoIcon
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.ClientSize = New System.Drawing.Size(305, 48)
        Me.Controls.Add(Me.picEndRD)
        Me.Controls.Add(Me.picsharecursor)
        Me.Controls.Add(Me.picRDVoiceMute)
        Me.Controls.Add(Me.picvoicechat)
        Me.Controls.Add(Me.lblsep)
        Me.Controls.Add(Me.picclosevideo)
        Me.Controls.Add(Me.picMute)
        Me.Controls.Add(Me.lblTitleleft)
        Me.Controls.Add(Me.lbltitle2)
        Me.Controls.Add(Me.lbltitle1)
        Me.Controls.Add(Me.pnlTitlebar)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "frmVideoIcon"
        Me.ShowInTaskbar = False
        Me.Text = "frmVideoIcon"
        Me.pnlTitlebar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
