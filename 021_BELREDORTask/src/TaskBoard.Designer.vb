<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TaskBoard
    Inherits BELREDOR.Plugin.frmBorder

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TaskBoard))
        Me.webTaskBoard = New BELREDOR.Common.WebBrowserEx()
        Me.mnuTaskBoard = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuNewTask = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditTask = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteTask = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDiscuss = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDuplicateTask = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditEventSep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnusyncnow = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettings = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuLoadStartup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTray = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.pnlTitlebar.SuspendLayout()
        Me.mnuTaskBoard.SuspendLayout()
        Me.mnuSettings.SuspendLayout()
        Me.mnuTray.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblTitle.Size = New System.Drawing.Size(425, 25)
        Me.lblTitle.Text = "Task Board - Output Messenger"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(465, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(490, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = Global.BELREDOR.Task.My.Resources.Resources.task_board_w
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(515, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(1, 1)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlTitlebar.Size = New System.Drawing.Size(565, 25)
        '
        'cboChatRoom
        '
        Me.cboChatRoom = New BELREDOR.Common.Roundedcombobox()
        Me.cboChatRoom.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboChatRoom.HideBottomBorder = True
        Me.cboChatRoom.Location = New System.Drawing.Point(0, 0)
        Me.cboChatRoom.Name = "cboChatRoom"
        Me.cboChatRoom.Size = New System.Drawing.Size(140, 27)
        Me.cboChatRoom.TabIndex = 2
        Me.cboChatRoom.Visible = False
        '
        'webTaskBoard
        '
        Me.webTaskBoard.AllowWebBrowserDrop = False
        Me.webTaskBoard.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webTaskBoard.IsWebBrowserContextMenuEnabled = False
        Me.webTaskBoard.Location = New System.Drawing.Point(1, 26)
        Me.webTaskBoard.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webTaskBoard.Name = "webTaskBoard"
        Me.webTaskBoard.ScriptErrorsSuppressed = True
        Me.webTaskBoard.Size = New System.Drawing.Size(565, 363)
        Me.webTaskBoard.TabIndex = 1
        '
        'mnuTaskBoard
        '
        Me.mnuTaskBoard.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuTaskBoard.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNewTask, Me.mnuEditTask, Me.mnuDeleteTask, Me.mnuDiscuss, Me.mnuDuplicateTask, Me.mnuEditEventSep, Me.mnusyncnow})
        Me.mnuTaskBoard.Name = "mnuReminder"
        Me.mnuTaskBoard.ShowImageMargin = False
        Me.mnuTaskBoard.Size = New System.Drawing.Size(163, 142)
        '
        'mnuNewTask
        '
        Me.mnuNewTask.Name = "mnuNewTask"
        Me.mnuNewTask.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.mnuNewTask.Size = New System.Drawing.Size(162, 22)
        Me.mnuNewTask.Text = "New Task"
        '
        'mnuEditTask
        '
        Me.mnuEditTask.Name = "mnuEditTask"
        Me.mnuEditTask.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.E), System.Windows.Forms.Keys)
        Me.mnuEditTask.Size = New System.Drawing.Size(162, 22)
        Me.mnuEditTask.Text = "Edit Task"
        '
        'mnuDeleteTask
        '
        Me.mnuDeleteTask.CheckOnClick = True
        Me.mnuDeleteTask.Name = "mnuDeleteTask"
        Me.mnuDeleteTask.Size = New System.Drawing.Size(162, 22)
        Me.mnuDeleteTask.Text = "Delete Task"
        '
        'mnuDiscuss
        '
        Me.mnuDiscuss.Name = "mnuDiscuss"
        Me.mnuDiscuss.Size = New System.Drawing.Size(162, 22)
        Me.mnuDiscuss.Text = "Discuss"
        '
        'mnuDuplicateTask
        '
        Me.mnuDuplicateTask.Name = "mnuDuplicateTask"
        Me.mnuDuplicateTask.Overflow = System.Windows.Forms.ToolStripItemOverflow.AsNeeded
        Me.mnuDuplicateTask.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.U), System.Windows.Forms.Keys)
        Me.mnuDuplicateTask.Size = New System.Drawing.Size(162, 22)
        Me.mnuDuplicateTask.Text = "Duplicate Task"
        '
        'mnuEditEventSep
        '
        Me.mnuEditEventSep.Name = "mnuEditEventSep"
        Me.mnuEditEventSep.Size = New System.Drawing.Size(159, 6)
        '
        'mnusyncnow
        '
        Me.mnusyncnow.Name = "mnusyncnow"
        Me.mnusyncnow.Size = New System.Drawing.Size(162, 22)
        Me.mnusyncnow.Text = "Sync Now"
        '
        'mnuSettings
        '
        Me.mnuSettings.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuSettings.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLoadStartup})
        Me.mnuSettings.Name = "mnuTaskBoardSettings"
        Me.mnuSettings.ShowCheckMargin = True
        Me.mnuSettings.ShowImageMargin = False
        Me.mnuSettings.Size = New System.Drawing.Size(165, 26)
        '
        'mnuLoadStartup
        '
        Me.mnuLoadStartup.Name = "mnuLoadStartup"
        Me.mnuLoadStartup.Size = New System.Drawing.Size(164, 22)
        Me.mnuLoadStartup.Text = "Display in systray"
        '
        'mnuTray
        '
        Me.mnuTray.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuTray.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpen, Me.mnuExit})
        Me.mnuTray.Name = "mnuChatSend"
        Me.mnuTray.ShowCheckMargin = True
        Me.mnuTray.ShowImageMargin = False
        Me.mnuTray.Size = New System.Drawing.Size(104, 48)
        '
        'mnuOpen
        '
        Me.mnuOpen.Name = "mnuOpen"
        Me.mnuOpen.Size = New System.Drawing.Size(103, 22)
        Me.mnuOpen.Text = "Open"
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(103, 22)
        Me.mnuExit.Text = "Exit"
        '
        'NotifyIcon1
        '
        '
        'TaskBoard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(567, 390)
        Me.Controls.Add(Me.cboChatRoom)
        Me.Controls.Add(Me.webTaskBoard)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MinimumSize = New System.Drawing.Size(567, 390)
        Me.Name = "TaskBoard"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TaskBoard"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.webTaskBoard, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.mnuTaskBoard.ResumeLayout(False)
        Me.mnuSettings.ResumeLayout(False)
        Me.mnuTray.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cboChatRoom As BELREDOR.Common.Roundedcombobox
    Friend WithEvents webTaskBoard As BELREDOR.Common.WebBrowserEx
    Friend WithEvents mnuTaskBoard As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuNewTask As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditTask As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteTask As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDiscuss As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDuplicateTask As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditEventSep As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnusyncnow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSettings As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuLoadStartup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTray As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
End Class
