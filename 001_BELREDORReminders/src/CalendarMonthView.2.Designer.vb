Imports BELREDOR.Common
Imports BELREDOR.Plugin

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CalendarMonthView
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CalendarMonthView))
        Me.webCalendar = New BELREDOR.Common.WebBrowserEx()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.mnuReminder = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuNewReminder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNewEvent = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuOpenReminder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteReminder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenEvent = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteEvent = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDuplicateEvent = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditEventSep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRefreshReminder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSyncReminder = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlcalendar = New System.Windows.Forms.Panel()
        Me.pnlContainer = New System.Windows.Forms.Panel()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.mnuTray = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettings = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuLoadStartup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSeparateWindow = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlTitlebar.SuspendLayout()
        Me.mnuReminder.SuspendLayout()
        Me.pnlcalendar.SuspendLayout()
        Me.mnuTray.SuspendLayout()
        Me.mnuSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblTitle.Size = New System.Drawing.Size(458, 25)
        Me.lblTitle.Text = "Calendar - Output Messenger"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(498, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(523, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.small_icons_gl
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(548, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(1, 1)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.pnlTitlebar.Size = New System.Drawing.Size(598, 25)
        '
        'webCalendar
        '
        Me.webCalendar.AllowWebBrowserDrop = False
        Me.webCalendar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webCalendar.IsWebBrowserContextMenuEnabled = False
        Me.webCalendar.Location = New System.Drawing.Point(0, 0)
        Me.webCalendar.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.webCalendar.MinimumSize = New System.Drawing.Size(533, 585)
        Me.webCalendar.Name = "webCalendar"
        Me.webCalendar.ScriptErrorsSuppressed = True
        Me.webCalendar.ScrollBarsEnabled = False
        Me.webCalendar.Size = New System.Drawing.Size(598, 688)
        Me.webCalendar.TabIndex = 0
        '
        'Timer1
        '
        Me.Timer1.Interval = 10
        '
        'mnuReminder
        '
        Me.mnuReminder.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuReminder.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNewReminder, Me.mnuNewEvent, Me.ToolStripSeparator1, Me.mnuOpenReminder, Me.mnuDeleteReminder, Me.mnuOpenEvent, Me.mnuDeleteEvent, Me.mnuDuplicateEvent, Me.mnuEditEventSep, Me.mnuRefreshReminder, Me.mnuSyncReminder})
        Me.mnuReminder.Name = "mnuReminder"
        Me.mnuReminder.ShowImageMargin = False
        Me.mnuReminder.Size = New System.Drawing.Size(139, 214)
        '
        'mnuNewReminder
        '
        Me.mnuNewReminder.Name = "mnuNewReminder"
        Me.mnuNewReminder.Size = New System.Drawing.Size(138, 22)
        Me.mnuNewReminder.Text = "New Reminder"
        Me.mnuNewReminder.Visible = False
        '
        'mnuNewEvent
        '
        Me.mnuNewEvent.Name = "mnuNewEvent"
        Me.mnuNewEvent.Size = New System.Drawing.Size(138, 22)
        Me.mnuNewEvent.Text = "New Event"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(135, 6)
        '
        'mnuOpenReminder
        '
        Me.mnuOpenReminder.Name = "mnuOpenReminder"
        Me.mnuOpenReminder.Size = New System.Drawing.Size(138, 22)
        Me.mnuOpenReminder.Text = "Open Reminder"
        Me.mnuOpenReminder.Visible = False
        '
        'mnuDeleteReminder
        '
        Me.mnuDeleteReminder.Name = "mnuDeleteReminder"
        Me.mnuDeleteReminder.Size = New System.Drawing.Size(138, 22)
        Me.mnuDeleteReminder.Text = "Delete Reminder"
        Me.mnuDeleteReminder.Visible = False
        '
        'mnuOpenEvent
        '
        Me.mnuOpenEvent.Name = "mnuOpenEvent"
        Me.mnuOpenEvent.Size = New System.Drawing.Size(138, 22)
        Me.mnuOpenEvent.Text = "Open Event"
        '
        'mnuDeleteEvent
        '
        Me.mnuDeleteEvent.Name = "mnuDeleteEvent"
        Me.mnuDeleteEvent.Size = New System.Drawing.Size(138, 22)
        Me.mnuDeleteEvent.Text = "Delete Event"
        '
        'mnuDuplicateEvent
        '
        Me.mnuDuplicateEvent.Name = "mnuDuplicateEvent"
        Me.mnuDuplicateEvent.Size = New System.Drawing.Size(138, 22)
        Me.mnuDuplicateEvent.Text = "Duplicate Event"
        '
        'mnuEditEventSep
        '
        Me.mnuEditEventSep.Name = "mnuEditEventSep"
        Me.mnuEditEventSep.Size = New System.Drawing.Size(135, 6)
        '
        'mnuRefreshReminder
        '
        Me.mnuRefreshReminder.Name = "mnuRefreshReminder"
        Me.mnuRefreshReminder.Size = New System.Drawing.Size(138, 22)
        Me.mnuRefreshReminder.Text = "Refresh Calendar"
        '
        'mnuSyncReminder
        '
        Me.mnuSyncReminder.Name = "mnuSyncReminder"
        Me.mnuSyncReminder.Size = New System.Drawing.Size(138, 22)
        Me.mnuSyncReminder.Text = "Sync Calendar"
        '
        'pnlcalendar
        '
        Me.pnlcalendar.Controls.Add(Me.webCalendar)
        Me.pnlcalendar.Controls.Add(Me.pnlContainer)
        Me.pnlcalendar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlcalendar.Location = New System.Drawing.Point(1, 26)
        Me.pnlcalendar.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.pnlcalendar.Name = "pnlcalendar"
        Me.pnlcalendar.Size = New System.Drawing.Size(598, 688)
        Me.pnlcalendar.TabIndex = 3
        '
        'pnlContainer
        '
        Me.pnlContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContainer.Location = New System.Drawing.Point(0, 0)
        Me.pnlContainer.Name = "pnlContainer"
        Me.pnlContainer.Size = New System.Drawing.Size(598, 688)
        Me.pnlContainer.TabIndex = 1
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
        'mnuSettings
        '
        Me.mnuSettings.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuSettings.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLoadStartup, Me.mnuSeparateWindow})
        Me.mnuSettings.Name = "mnuInboxMail"
        Me.mnuSettings.ShowCheckMargin = True
        Me.mnuSettings.ShowImageMargin = False
        Me.mnuSettings.Size = New System.Drawing.Size(167, 48)
        '
        'mnuLoadStartup
        '
        Me.mnuLoadStartup.Name = "mnuLoadStartup"
        Me.mnuLoadStartup.Size = New System.Drawing.Size(166, 22)
        Me.mnuLoadStartup.Text = "Display in systray"
        '
        'mnuSeparateWindow
        '
        Me.mnuSeparateWindow.Name = "mnuSeparateWindow"
        Me.mnuSeparateWindow.Size = New System.Drawing.Size(166, 22)
        Me.mnuSeparateWindow.Text = "Separate Window"
        Me.mnuSeparateWindow.Visible = False
        '
        'CalendarMonthView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        Me.ClientSize = New System.Drawing.Size(600, 715)
        Me.ControlBox = False
        Me.Controls.Add(Me.pnlcalendar)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.MinimumSize = New System.Drawing.Size(567, 390)
        Me.Name = "CalendarMonthView"
        Me.Padding = New System.Windows.Forms.Padding(1, 1, 1, 1)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Calendar"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlcalendar, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.mnuReminder.ResumeLayout(False)
        Me.pnlcalendar.ResumeLayout(False)
        Me.mnuTray.ResumeLayout(False)
        Me.mnuSettings.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
