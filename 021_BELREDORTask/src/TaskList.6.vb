Partial Public Class TaskList
    Inherits BELREDOR.Plugin.List

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmsTask = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuNewTask = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditTask = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDiscuss = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDuplicateTask = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDueDate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTodayDueDate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTomorrowDueDate = New System.Windows.Forms.ToolStripMenuItem()
        Me.tssDelete = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuClosedTasks = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHoldTasks = New System.Windows.Forms.ToolStripMenuItem()
        Me.tssShowClosedTasks = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSync = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsSettings = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuTaskRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOTSep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTaskNotification = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFutureTasks = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSigninOT = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSignoutOT = New System.Windows.Forms.ToolStripMenuItem()
        Me.webTask = New BELREDOR.Common.WebBrowserEx()
        Me.cmsTask.SuspendLayout()
        Me.cmsSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmsTask
        '
        Me.cmsTask.BackColor = System.Drawing.Color.White
        Me.cmsTask.DropShadowEnabled = False
        Me.cmsTask.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.cmsTask.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNewTask, Me.mnuEditTask, Me.mnuDelete, Me.mnuDiscuss, Me.mnuDuplicateTask, Me.mnuDueDate, Me.tssDelete, Me.mnuClosedTasks, Me.mnuHoldTasks, Me.tssShowClosedTasks, Me.mnuSync})
        Me.cmsTask.Name = "mnuGroupChat"
        Me.cmsTask.ShowCheckMargin = True
        Me.cmsTask.ShowImageMargin = False
        Me.cmsTask.Size = New System.Drawing.Size(188, 214)
        '
        'mnuNewTask
        '
        Me.mnuNewTask.Name = "mnuNewTask"
        Me.mnuNewTask.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.mnuNewTask.Size = New System.Drawing.Size(187, 22)
        Me.mnuNewTask.Text = "New Task"
        '
        'mnuEditTask
        '
        Me.mnuEditTask.Name = "mnuEditTask"
        Me.mnuEditTask.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.E), System.Windows.Forms.Keys)
        Me.mnuEditTask.Size = New System.Drawing.Size(187, 22)
        Me.mnuEditTask.Text = "Edit Task"
        '
        'mnuDelete
        '
        Me.mnuDelete.BackColor = System.Drawing.Color.White
        Me.mnuDelete.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.mnuDelete.ForeColor = System.Drawing.Color.Black
        Me.mnuDelete.Name = "mnuDelete"
        Me.mnuDelete.Size = New System.Drawing.Size(187, 22)
        Me.mnuDelete.Text = "Delete Task"
        '
        'mnuDiscuss
        '
        Me.mnuDiscuss.Name = "mnuDiscuss"
        Me.mnuDiscuss.Size = New System.Drawing.Size(187, 22)
        Me.mnuDiscuss.Text = "Discuss"
        '
        'mnuDuplicateTask
        '
        Me.mnuDuplicateTask.Name = "mnuDuplicateTask"
        Me.mnuDuplicateTask.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.U), System.Windows.Forms.Keys)
        Me.mnuDuplicateTask.Size = New System.Drawing.Size(187, 22)
        Me.mnuDuplicateTask.Text = "Duplicate Task"
        '
        'mnuDueDate
        '
        Me.mnuDueDate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTodayDueDate, Me.mnuTomorrowDueDate})
        Me.mnuDueDate.Name = "mnuDueDate"
        Me.mnuDueDate.Size = New System.Drawing.Size(187, 22)
        Me.mnuDueDate.Text = "Set Due Date"
        '
        'mnuTodayDueDate
        '
        Me.mnuTodayDueDate.Name = "mnuTodayDueDate"
        Me.mnuTodayDueDate.Size = New System.Drawing.Size(128, 22)
        Me.mnuTodayDueDate.Text = "Today"
        '
        'mnuTomorrowDueDate
        '
        Me.mnuTomorrowDueDate.Name = "mnuTomorrowDueDate"
        Me.mnuTomorrowDueDate.Size = New System.Drawing.Size(128, 22)
        Me.mnuTomorrowDueDate.Text = "Tomorrow"
        '
        'tssDelete
        '
        Me.tssDelete.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.tssDelete.Name = "tssDelete"
        Me.tssDelete.Size = New System.Drawing.Size(184, 6)
        '
        'mnuClosedTasks
        '
        Me.mnuClosedTasks.Name = "mnuClosedTasks"
        Me.mnuClosedTasks.Size = New System.Drawing.Size(187, 22)
        Me.mnuClosedTasks.Text = "Show Closed Tasks"
        '
        'mnuHoldTasks
        '
        Me.mnuHoldTasks.Name = "mnuHoldTasks"
        Me.mnuHoldTasks.Size = New System.Drawing.Size(187, 22)
        Me.mnuHoldTasks.Text = "Show Hold Tasks"
        '
        'tssShowClosedTasks
        '
        Me.tssShowClosedTasks.Name = "tssShowClosedTasks"
        Me.tssShowClosedTasks.Size = New System.Drawing.Size(184, 6)
        '
        'mnuSync
        '
        Me.mnuSync.BackColor = System.Drawing.Color.White
        Me.mnuSync.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.mnuSync.ForeColor = System.Drawing.Color.Black
        Me.mnuSync.Name = "mnuSync"
        Me.mnuSync.Size = New System.Drawing.Size(187, 22)
        Me.mnuSync.Text = "Sync Now"
        '
        'cmsSettings
        '
        Me.cmsSettings.BackColor = System.Drawing.Color.White
        Me.cmsSettings.DropShadowEnabled = False
        Me.cmsSettings.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.cmsSettings.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTaskRefresh, Me.mnuHelp, Me.mnuOTSep, Me.mnuTaskNotification, Me.mnuFutureTasks, Me.ToolStripSeparator1, Me.mnuSigninOT, Me.mnuSignoutOT})
        Me.cmsSettings.Name = "mnuGroupChat"
        Me.cmsSettings.Size = New System.Drawing.Size(246, 194)
        '
        'mnuTaskRefresh
        '
        Me.mnuTaskRefresh.Image = My.Resources.refresh_blue
        Me.mnuTaskRefresh.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuTaskRefresh.Name = "mnuTaskRefresh"
        Me.mnuTaskRefresh.Size = New System.Drawing.Size(245, 26)
        Me.mnuTaskRefresh.Text = "Refresh"
        '
        'mnuHelp
        '
        Me.mnuHelp.BackColor = System.Drawing.Color.White
        Me.mnuHelp.Image = My.Resources.help_18
        Me.mnuHelp.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(245, 26)
        Me.mnuHelp.Text = "Help"
        '
        'mnuOTSep
        '
        Me.mnuOTSep.Name = "mnuOTSep"
        Me.mnuOTSep.Size = New System.Drawing.Size(242, 6)
        '
        'mnuTaskNotification
        '
        Me.mnuTaskNotification.Name = "mnuTaskNotification"
        Me.mnuTaskNotification.Size = New System.Drawing.Size(245, 26)
        Me.mnuTaskNotification.Text = "Show Pending Task Notification"
        '
        'mnuFutureTasks
        '
        Me.mnuFutureTasks.Name = "mnuFutureTasks"
        Me.mnuFutureTasks.Size = New System.Drawing.Size(245, 26)
        Me.mnuFutureTasks.Text = "Show Future Tasks"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(242, 6)
        '
        'mnuSigninOT
        '
        Me.mnuSigninOT.Name = "mnuSigninOT"
        Me.mnuSigninOT.Size = New System.Drawing.Size(245, 26)
        Me.mnuSigninOT.Tag = "Sign-in Output Time"
        Me.mnuSigninOT.Text = "Sign-in"
        Me.mnuSigninOT.Visible = False
        '
        'mnuSignoutOT
        '
        Me.mnuSignoutOT.BackColor = System.Drawing.Color.White
        Me.mnuSignoutOT.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.mnuSignoutOT.ForeColor = System.Drawing.Color.Black
        Me.mnuSignoutOT.Name = "mnuSignoutOT"
        Me.mnuSignoutOT.Size = New System.Drawing.Size(245, 26)
        Me.mnuSignoutOT.Tag = "Sign-out Output Time"
        Me.mnuSignoutOT.Text = "Sign-out"
        Me.mnuSignoutOT.Visible = False
        '
        'webTask
        '
        Me.webTask.AllowWebBrowserDrop = False
        Me.webTask.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webTask.IsWebBrowserContextMenuEnabled = False
        Me.webTask.Location = New System.Drawing.Point(0, 0)
        Me.webTask.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webTask.Name = "webTask"
        Me.webTask.ScriptErrorsSuppressed = True
        Me.webTask.Size = New System.Drawing.Size(292, 266)
        Me.webTask.TabIndex = 0
        '
        'TaskList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 266)
        Me.Controls.Add(Me.webTask)
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Name = "TaskList"
        Me.Text = "Form1"
        Me.cmsTask.ResumeLayout(False)
        Me.cmsSettings.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
