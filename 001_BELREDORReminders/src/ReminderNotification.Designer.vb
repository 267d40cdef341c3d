Imports System.ComponentModel
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ReminderNotification
    Inherits BELREDOR.Plugin.frmBorder

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReminderNotification))
        Me.cmsSnooze = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsmSnooze5mins = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmSnooze10mins = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmSnooze15mins = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmSnooze30mins = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmSnooze1hr = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmSnooze3hrs = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmSnooze6hrs = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmSnooze1day = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblDismissAll = New BELREDOR.Common.FlatLabel(Me.components)
        Me.lblSnoozeAllArrow = New BELREDOR.Common.FlatLabel(Me.components)
        Me.cmsTaskStatus = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsmClosedStatus = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblDismissGap = New System.Windows.Forms.Label()
        Me.pnlMain = New BELREDOR.Reminders.CustomPanel(Me.components)
        Me.pnlTitlebar.SuspendLayout()
        Me.cmsSnooze.SuspendLayout()
        Me.cmsTaskStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(225, 30)
        Me.lblTitle.Text = "Output Messenger Reminders"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(265, 0)
        Me.lblMin.Size = New System.Drawing.Size(25, 30)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(290, 0)
        Me.lblMax.Size = New System.Drawing.Size(25, 30)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = Global.BELREDOR.Reminders.My.Resources.Resources.reminder_w
        Me.lblOMicon.Size = New System.Drawing.Size(40, 30)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(315, 0)
        Me.lblClose.Size = New System.Drawing.Size(50, 30)
        Me.lblClose.Visible = False
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Controls.Add(Me.lblDismissAll)
        Me.pnlTitlebar.Controls.Add(Me.lblSnoozeAllArrow)
        Me.pnlTitlebar.Controls.Add(Me.lblDismissGap)
        Me.pnlTitlebar.Location = New System.Drawing.Point(1, 1)
        Me.pnlTitlebar.Size = New System.Drawing.Size(458, 30)
        Me.pnlTitlebar.Controls.SetChildIndex(Me.lblDismissGap, 0)
        Me.pnlTitlebar.Controls.SetChildIndex(Me.lblSnoozeAllArrow, 0)
        Me.pnlTitlebar.Controls.SetChildIndex(Me.lblDismissAll, 0)
        Me.pnlTitlebar.Controls.SetChildIndex(Me.lblOMicon, 0)
        Me.pnlTitlebar.Controls.SetChildIndex(Me.lblClose, 0)
        Me.pnlTitlebar.Controls.SetChildIndex(Me.lblMax, 0)
        Me.pnlTitlebar.Controls.SetChildIndex(Me.lblMin, 0)
        Me.pnlTitlebar.Controls.SetChildIndex(Me.lblTitle, 0)
        '
        'cmsSnooze
        '
        Me.cmsSnooze.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmSnooze5mins, Me.tsmSnooze10mins, Me.tsmSnooze15mins, Me.tsmSnooze30mins, Me.tsmSnooze1hr, Me.tsmSnooze3hrs, Me.tsmSnooze6hrs, Me.tsmSnooze1day})
        Me.cmsSnooze.Name = "cmsSnooze"
        Me.cmsSnooze.ShowCheckMargin = True
        Me.cmsSnooze.ShowImageMargin = False
        Me.cmsSnooze.Size = New System.Drawing.Size(175, 180)
        '
        'tsmSnooze5mins
        '
        Me.tsmSnooze5mins.Name = "tsmSnooze5mins"
        Me.tsmSnooze5mins.Size = New System.Drawing.Size(174, 22)
        Me.tsmSnooze5mins.Tag = "5"
        Me.tsmSnooze5mins.Text = "Snooze for 5 mins"
        '
        'tsmSnooze10mins
        '
        Me.tsmSnooze10mins.Name = "tsmSnooze10mins"
        Me.tsmSnooze10mins.Size = New System.Drawing.Size(174, 22)
        Me.tsmSnooze10mins.Tag = "10"
        Me.tsmSnooze10mins.Text = "Snooze for 10 mins"
        '
        'tsmSnooze15mins
        '
        Me.tsmSnooze15mins.Name = "tsmSnooze15mins"
        Me.tsmSnooze15mins.Size = New System.Drawing.Size(174, 22)
        Me.tsmSnooze15mins.Tag = "15"
        Me.tsmSnooze15mins.Text = "Snooze for 15 mins"
        '
        'tsmSnooze30mins
        '
        Me.tsmSnooze30mins.Name = "tsmSnooze30mins"
        Me.tsmSnooze30mins.Size = New System.Drawing.Size(174, 22)
        Me.tsmSnooze30mins.Tag = "30"
        Me.tsmSnooze30mins.Text = "Snooze for 30 mins"
        '
        'tsmSnooze1hr
        '
        Me.tsmSnooze1hr.Name = "tsmSnooze1hr"
        Me.tsmSnooze1hr.Size = New System.Drawing.Size(174, 22)
        Me.tsmSnooze1hr.Tag = "60"
        Me.tsmSnooze1hr.Text = "Snooze for 1 hour"
        '
        'tsmSnooze3hrs
        '
        Me.tsmSnooze3hrs.Name = "tsmSnooze3hrs"
        Me.tsmSnooze3hrs.Size = New System.Drawing.Size(174, 22)
        Me.tsmSnooze3hrs.Tag = "180"
        Me.tsmSnooze3hrs.Text = "Snooze for 3 hours"
        '
        'tsmSnooze6hrs
        '
        Me.tsmSnooze6hrs.Name = "tsmSnooze6hrs"
        Me.tsmSnooze6hrs.Size = New System.Drawing.Size(174, 22)
        Me.tsmSnooze6hrs.Tag = "360"
        Me.tsmSnooze6hrs.Text = "Snooze for 6 hours"
        '
        'tsmSnooze1day
        '
        Me.tsmSnooze1day.Name = "tsmSnooze1day"
        Me.tsmSnooze1day.Size = New System.Drawing.Size(174, 22)
        Me.tsmSnooze1day.Tag = "1440"
        Me.tsmSnooze1day.Text = "Snooze for 1 day"
        '
        'lblDismissAll
        '
        Me.lblDismissAll.AutoSize = True
        Me.lblDismissAll.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(193, Byte), Integer), CType(CType(7, Byte), Integer))
        Me.lblDismissAll.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblDismissAll.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblDismissAll.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDismissAll.ForeColor = System.Drawing.Color.Black
        Me.lblDismissAll.Location = New System.Drawing.Point(365, 0)
        Me.lblDismissAll.MaximumSize = New System.Drawing.Size(0, 30)
        Me.lblDismissAll.MinimumSize = New System.Drawing.Size(68, 30)
        Me.lblDismissAll.MouseOutColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(193, Byte), Integer), CType(CType(7, Byte), Integer))
        Me.lblDismissAll.MouseOverColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(168, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblDismissAll.Name = "lblDismissAll"
        Me.lblDismissAll.Padding = New System.Windows.Forms.Padding(2)
        Me.lblDismissAll.Size = New System.Drawing.Size(68, 30)
        Me.lblDismissAll.TabIndex = 7
        Me.lblDismissAll.Text = "Dismiss All"
        Me.lblDismissAll.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblSnoozeAllArrow
        '
        Me.lblSnoozeAllArrow.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(193, Byte), Integer), CType(CType(7, Byte), Integer))
        Me.lblSnoozeAllArrow.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSnoozeAllArrow.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSnoozeAllArrow.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSnoozeAllArrow.ForeColor = System.Drawing.Color.White
        Me.lblSnoozeAllArrow.Image = Global.BELREDOR.Reminders.My.Resources.Resources.arrow1s
        Me.lblSnoozeAllArrow.Location = New System.Drawing.Point(433, 0)
        Me.lblSnoozeAllArrow.MaximumSize = New System.Drawing.Size(15, 30)
        Me.lblSnoozeAllArrow.MinimumSize = New System.Drawing.Size(15, 30)
        Me.lblSnoozeAllArrow.MouseOutColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(193, Byte), Integer), CType(CType(7, Byte), Integer))
        Me.lblSnoozeAllArrow.MouseOverColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(168, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblSnoozeAllArrow.Name = "lblSnoozeAllArrow"
        Me.lblSnoozeAllArrow.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.lblSnoozeAllArrow.Size = New System.Drawing.Size(15, 30)
        Me.lblSnoozeAllArrow.TabIndex = 10
        Me.lblSnoozeAllArrow.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmsTaskStatus
        '
        Me.cmsTaskStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmClosedStatus})
        Me.cmsTaskStatus.Name = "cmsSnooze"
        Me.cmsTaskStatus.ShowCheckMargin = True
        Me.cmsTaskStatus.ShowImageMargin = False
        Me.cmsTaskStatus.Size = New System.Drawing.Size(155, 26)
        '
        'tsmClosedStatus
        '
        Me.tsmClosedStatus.Name = "tsmClosedStatus"
        Me.tsmClosedStatus.Size = New System.Drawing.Size(154, 22)
        Me.tsmClosedStatus.Tag = "5"
        Me.tsmClosedStatus.Text = "Mark as Closed"
        '
        'lblDismissGap
        '
        Me.lblDismissGap.BackColor = System.Drawing.Color.Transparent
        Me.lblDismissGap.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblDismissGap.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblDismissGap.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDismissGap.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.lblDismissGap.Location = New System.Drawing.Point(448, 0)
        Me.lblDismissGap.MaximumSize = New System.Drawing.Size(0, 25)
        Me.lblDismissGap.MinimumSize = New System.Drawing.Size(10, 25)
        Me.lblDismissGap.Name = "lblDismissGap"
        Me.lblDismissGap.Size = New System.Drawing.Size(10, 25)
        Me.lblDismissGap.TabIndex = 11
        Me.lblDismissGap.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlMain
        '
        Me.pnlMain.AutoScroll = True
        Me.pnlMain.AutoSize = True
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(1, 31)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(458, 229)
        Me.pnlMain.TabIndex = 1
        '
        'ReminderNotification
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(460, 261)
        Me.Controls.Add(Me.pnlMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.MaximumSize = New System.Drawing.Size(460, 300)
        Me.MinimumSize = New System.Drawing.Size(460, 39)
        Me.Name = "ReminderNotification"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.Text = ""
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlMain, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlTitlebar.PerformLayout()
        Me.cmsSnooze.ResumeLayout(False)
        Me.cmsTaskStatus.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblDismissAll As BELREDOR.Common.FlatLabel
    Friend WithEvents pnlMain As CustomPanel
    Friend WithEvents cmsSnooze As ContextMenuStrip
    Friend WithEvents tsmSnooze10mins As ToolStripMenuItem
    Friend WithEvents tsmSnooze15mins As ToolStripMenuItem
    Friend WithEvents tsmSnooze30mins As ToolStripMenuItem
    Friend WithEvents tsmSnooze5mins As ToolStripMenuItem
    Friend WithEvents lblSnoozeAllArrow As Common.FlatLabel
    Friend WithEvents cmsTaskStatus As ContextMenuStrip
    Friend WithEvents tsmClosedStatus As ToolStripMenuItem
    Friend WithEvents tsmSnooze1hr As ToolStripMenuItem
    Friend WithEvents lblDismissGap As Label
    Friend WithEvents tsmSnooze3hrs As ToolStripMenuItem
    Friend WithEvents tsmSnooze6hrs As ToolStripMenuItem
    Friend WithEvents tsmSnooze1day As ToolStripMenuItem
End Class
