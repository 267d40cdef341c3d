<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AddMeeting
    Inherits BELREDOR.Plugin.Details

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddMeeting))
        Me.mnuAttachment = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAttachmentOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAttachmentOpenFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAttachmentDownload = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserType = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuManagerUser = New System.Windows.Forms.ToolStripMenuItem()
        Me.webMeeting = New BELREDOR.Common.WebBrowserEx()
        Me.pnlTitlebar.SuspendLayout()
        Me.mnuAttachment.SuspendLayout()
        Me.mnuUserType.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = CType(Me, BELREDOR.Plugin.frmBorder)
        Me.lblTitle.Size = New System.Drawing.Size(656, 25)
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(696, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(721, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.meeting_n_unsel_18
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(746, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Size = New System.Drawing.Size(796, 25)
        '
        'mnuAttachment
        '
        Me.mnuAttachment.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuAttachment.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAttachmentOpen, Me.mnuAttachmentOpenFolder, Me.mnuAttachmentDownload})
        Me.mnuAttachment.Name = "mnuInboxMail"
        Me.mnuAttachment.ShowImageMargin = False
        Me.mnuAttachment.Size = New System.Drawing.Size(115, 70)
        '
        'mnuAttachmentOpen
        '
        Me.mnuAttachmentOpen.Name = "mnuAttachmentOpen"
        Me.mnuAttachmentOpen.Size = New System.Drawing.Size(114, 22)
        Me.mnuAttachmentOpen.Text = "Open"
        '
        'mnuAttachmentOpenFolder
        '
        Me.mnuAttachmentOpenFolder.Name = "mnuAttachmentOpenFolder"
        Me.mnuAttachmentOpenFolder.Size = New System.Drawing.Size(114, 22)
        Me.mnuAttachmentOpenFolder.Text = "Open Folder"
        '
        'mnuAttachmentDownload
        '
        Me.mnuAttachmentDownload.Name = "mnuAttachmentDownload"
        Me.mnuAttachmentDownload.Size = New System.Drawing.Size(114, 22)
        Me.mnuAttachmentDownload.Text = "Download"
        '
        'mnuUserType
        '
        Me.mnuUserType.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuUserType.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuManagerUser})
        Me.mnuUserType.Name = "mnuInboxMail"
        Me.mnuUserType.ShowCheckMargin = True
        Me.mnuUserType.ShowImageMargin = False
        Me.mnuUserType.Size = New System.Drawing.Size(154, 26)
        '
        'mnuManagerUser
        '
        Me.mnuManagerUser.Name = "mnuManagerUser"
        Me.mnuManagerUser.Size = New System.Drawing.Size(153, 22)
        Me.mnuManagerUser.Text = "Event Manager"
        '
        'webMeeting
        '
        Me.webMeeting.AllowWebBrowserDrop = False
        Me.webMeeting.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webMeeting.IsWebBrowserContextMenuEnabled = False
        Me.webMeeting.Location = New System.Drawing.Point(0, 25)
        Me.webMeeting.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webMeeting.Name = "webMeeting"
        Me.webMeeting.ScriptErrorsSuppressed = True
        Me.webMeeting.Size = New System.Drawing.Size(796, 678)
        Me.webMeeting.TabIndex = 2
        '
        'AddMeeting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(796, 703)
        Me.Controls.Add(Me.webMeeting)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.Name = "AddMeeting"
        Me.Text = "TaskDetail"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.webMeeting, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.mnuAttachment.ResumeLayout(False)
        Me.mnuUserType.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents webMeeting As BELREDOR.Common.WebBrowserEx
    Friend WithEvents mnuAttachment As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAttachmentOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAttachmentOpenFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAttachmentDownload As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUserType As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuManagerUser As System.Windows.Forms.ToolStripMenuItem
End Class
