<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVideoChat
    Inherits ProportionateResize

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmVideoChat))
        Me.mnuDetach = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuDetachWindow = New System.Windows.Forms.ToolStripMenuItem()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.picEndCall = New System.Windows.Forms.Label()
        Me.picMute = New System.Windows.Forms.Label()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.picown = New BELREDOR.Common.PictureBoxEx()
        Me.pnlTitlebar.SuspendLayout()
        Me.mnuDetach.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.picown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.lblTitle.Size = New System.Drawing.Size(204, 25)
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(257, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.lblMin.Size = New System.Drawing.Size(33, 25)
        Me.lblMin.Visible = False
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(290, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.lblMax.Size = New System.Drawing.Size(33, 25)
        Me.lblMax.Visible = False
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.OM_icon
        Me.lblOMicon.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.lblOMicon.Size = New System.Drawing.Size(53, 25)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(323, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.lblClose.Size = New System.Drawing.Size(67, 25)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlTitlebar.Padding = New System.Windows.Forms.Padding(0, 0, 0, 1)
        Me.pnlTitlebar.Size = New System.Drawing.Size(390, 26)
        '
        'mnuDetach
        '
        Me.mnuDetach.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuDetach.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDetachWindow})
        Me.mnuDetach.Name = "mnuSettings"
        Me.mnuDetach.Size = New System.Drawing.Size(185, 28)
        '
        'mnuDetachWindow
        '
        Me.mnuDetachWindow.Name = "mnuDetachWindow"
        Me.mnuDetachWindow.Size = New System.Drawing.Size(184, 24)
        Me.mnuDetachWindow.Text = "Detach Window"
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.picEndCall)
        Me.Panel1.Controls.Add(Me.picMute)
        Me.Panel1.Location = New System.Drawing.Point(320, 233)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(65, 27)
        Me.Panel1.TabIndex = 2
        '
        'picEndCall
        '
        Me.picEndCall.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picEndCall.Dock = System.Windows.Forms.DockStyle.Right
        Me.picEndCall.Image = My.Resources._End
        Me.picEndCall.Location = New System.Drawing.Point(-1, 0)
        Me.picEndCall.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.picEndCall.Name = "picEndCall"
        Me.picEndCall.Size = New System.Drawing.Size(33, 27)
        Me.picEndCall.TabIndex = 3
        '
        'picMute
        '
        Me.picMute.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picMute.Dock = System.Windows.Forms.DockStyle.Right
        Me.picMute.Image = My.Resources.miconc_blue
        Me.picMute.Location = New System.Drawing.Point(32, 0)
        Me.picMute.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.picMute.Name = "picMute"
        Me.picMute.Size = New System.Drawing.Size(33, 27)
        Me.picMute.TabIndex = 2
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Text = "LANVELIN Live Help"
        Me.NotifyIcon1.Visible = True
        '
        'picown
        '
        Me.picown.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.picown.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.picown.Location = New System.Drawing.Point(340, 33)
        Me.picown.MinimumSize = New System.Drawing.Size(141, 100)
        Me.picown.Name = "picown"
        Me.picown.OrgImage = Nothing
        Me.picown.Padding = New System.Windows.Forms.Padding(0, 10, 10, 0)
        Me.picown.Size = New System.Drawing.Size(141, 100)
        Me.picown.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picown.TabIndex = 0
        Me.picown.TabStop = False
        '
        'frmVideoChat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(390, 260)
        Me.Controls.Add(Me.picown)
        Me.Controls.Add(Me.Panel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(5, 6, 5, 6)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(2560, 2363)
        Me.Name = "frmVideoChat"
        Me.Text = "Video Call - LANVELIN Live Help"
        Me.Controls.SetChildIndex(Me.Panel1, 0)
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.picown, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.mnuDetach.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        CType(Me.picown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents mnuDetach As ContextMenuStrip
    Friend WithEvents mnuDetachWindow As ToolStripMenuItem
    Friend WithEvents Panel1 As Panel
    Friend WithEvents picEndCall As Label
    Friend WithEvents picMute As Label
    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents picown As BELREDOR.Common.PictureBoxEx
End Class
