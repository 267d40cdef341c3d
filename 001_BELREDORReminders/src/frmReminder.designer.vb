Partial Class frmReminder
    Inherits Plugin.List

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.dgvReminder = New System.Windows.Forms.DataGridView()
        Me.clmHour = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clmMinutes = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.pnlTopReminder = New System.Windows.Forms.Panel()
        Me.lblProjectName = New BELREDOR.Common.PillDropDownLabel()
        Me.lblDeleteReminder = New System.Windows.Forms.Label()
        Me.lblAddReminder = New System.Windows.Forms.Label()
        Me.lblReminder1 = New System.Windows.Forms.Label()
        Me.lblView = New System.Windows.Forms.Label()
        Me.mnuReminder = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuNewEvent = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDeleteReminder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenEvent = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteEvent = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDiscussEvent = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDuplicateEvent = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditEventSep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRefreshReminder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSyncReminder = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblHideScrollbar = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuCalendarView = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuFilterTask = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilterMeeting = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilterReminder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilterLeave = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilterTimeOff = New System.Windows.Forms.ToolStripMenuItem()
        Me.tssRefresh = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuProject = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAddNew = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuTaskNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMeetingNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLeaveNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTimeOffNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuReminderNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblSyncStatus = New BELREDOR.Common.StatusLabel(Me.components)
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.webWeekCalendar = New BELREDOR.Common.WebBrowserEx()
        CType(Me.dgvReminder, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlTopReminder.SuspendLayout()
        Me.mnuReminder.SuspendLayout()
        Me.mnuCalendarView.SuspendLayout()
        Me.mnuAddNew.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgvReminder
        '
        Me.dgvReminder.AllowUserToResizeColumns = False
        Me.dgvReminder.AllowUserToResizeRows = False
        Me.dgvReminder.BackgroundColor = System.Drawing.Color.White
        Me.dgvReminder.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvReminder.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvReminder.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvReminder.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvReminder.ColumnHeadersVisible = False
        Me.dgvReminder.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.clmHour, Me.clmMinutes})
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvReminder.DefaultCellStyle = DataGridViewCellStyle3
        Me.dgvReminder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvReminder.GridColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(200, Byte), Integer), CType(CType(200, Byte), Integer))
        Me.dgvReminder.Location = New System.Drawing.Point(0, 27)
        Me.dgvReminder.MultiSelect = False
        Me.dgvReminder.Name = "dgvReminder"
        Me.dgvReminder.ReadOnly = True
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvReminder.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.dgvReminder.RowHeadersVisible = False
        Me.dgvReminder.RowTemplate.Height = 24
        Me.dgvReminder.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvReminder.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvReminder.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.dgvReminder.Size = New System.Drawing.Size(327, 425)
        Me.dgvReminder.TabIndex = 8
        Me.dgvReminder.Tag = """R"""
        '
        'clmHour
        '
        Me.clmHour.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.clmHour.Frozen = True
        Me.clmHour.HeaderText = "Hour"
        Me.clmHour.Name = "clmHour"
        Me.clmHour.ReadOnly = True
        Me.clmHour.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.clmHour.Width = 6
        '
        'clmMinutes
        '
        Me.clmMinutes.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.clmMinutes.HeaderText = "Minutes"
        Me.clmMinutes.Name = "clmMinutes"
        Me.clmMinutes.ReadOnly = True
        Me.clmMinutes.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.clmMinutes.Width = 42
        '
        'pnlTopReminder
        '
        Me.pnlTopReminder.BackColor = System.Drawing.Color.White
        Me.pnlTopReminder.Controls.Add(Me.lblProjectName)
        Me.pnlTopReminder.Controls.Add(Me.lblDeleteReminder)
        Me.pnlTopReminder.Controls.Add(Me.lblAddReminder)
        Me.pnlTopReminder.Controls.Add(Me.lblReminder1)
        Me.pnlTopReminder.Controls.Add(Me.lblView)
        Me.pnlTopReminder.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTopReminder.Location = New System.Drawing.Point(0, 0)
        Me.pnlTopReminder.MaximumSize = New System.Drawing.Size(0, 40)
        Me.pnlTopReminder.MinimumSize = New System.Drawing.Size(0, 27)
        Me.pnlTopReminder.Name = "pnlTopReminder"
        Me.pnlTopReminder.Padding = New System.Windows.Forms.Padding(0, 0, 0, 1)
        Me.pnlTopReminder.Size = New System.Drawing.Size(327, 27)
        Me.pnlTopReminder.TabIndex = 7
        '
        'lblProjectName
        '
        Me.lblProjectName.AutoEllipsis = True
        Me.lblProjectName.BackColor = System.Drawing.Color.Transparent
        Me.lblProjectName.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblProjectName.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblProjectName.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProjectName.ForeColor = System.Drawing.Color.White
        Me.lblProjectName.Image = My.Resources.Resources.white_arrow
        Me.lblProjectName.Location = New System.Drawing.Point(60, 0)
        Me.lblProjectName.MinimumSize = New System.Drawing.Size(0, 0)
        Me.lblProjectName.Name = "lblProjectName"
        Me.lblProjectName.Padding = New System.Windows.Forms.Padding(0)
        Me.lblProjectName.PillColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.lblProjectName.Size = New System.Drawing.Size(100, 26)
        Me.lblProjectName.TabIndex = 9
        Me.lblProjectName.Text = "Day"
        Me.lblProjectName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDeleteReminder
        '
        Me.lblDeleteReminder.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblDeleteReminder.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblDeleteReminder.Image = My.Resources.Resources.delete2
        Me.lblDeleteReminder.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblDeleteReminder.Location = New System.Drawing.Point(30, 0)
        Me.lblDeleteReminder.Name = "lblDeleteReminder"
        Me.lblDeleteReminder.Size = New System.Drawing.Size(30, 26)
        Me.lblDeleteReminder.TabIndex = 5
        Me.lblDeleteReminder.Visible = False
        '
        'lblAddReminder
        '
        Me.lblAddReminder.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAddReminder.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblAddReminder.Image = My.Resources.Resources.add2
        Me.lblAddReminder.Location = New System.Drawing.Point(0, 0)
        Me.lblAddReminder.Name = "lblAddReminder"
        Me.lblAddReminder.Size = New System.Drawing.Size(30, 26)
        Me.lblAddReminder.TabIndex = 0
        '
        'lblReminder1
        '
        Me.lblReminder1.AutoEllipsis = True
        Me.lblReminder1.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblReminder1.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReminder1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(159, Byte), Integer), CType(CType(213, Byte), Integer))
        Me.lblReminder1.Location = New System.Drawing.Point(241, 0)
        Me.lblReminder1.Margin = New System.Windows.Forms.Padding(0)
        Me.lblReminder1.Name = "lblReminder1"
        Me.lblReminder1.Size = New System.Drawing.Size(68, 26)
        Me.lblReminder1.TabIndex = 7
        Me.lblReminder1.Text = "Calendar"
        Me.lblReminder1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblView
        '
        Me.lblView.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblView.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblView.Image = My.Resources.Resources.dot_vertical
        Me.lblView.Location = New System.Drawing.Point(309, 0)
        Me.lblView.Name = "lblView"
        Me.lblView.Size = New System.Drawing.Size(18, 26)
        Me.lblView.TabIndex = 9
        '
        'mnuReminder
        '
        Me.mnuReminder.ImageScalingSize = New System.Drawing.Size(DV_CHIP_MAX_H, DV_CHIP_MAX_H)
        Me.mnuReminder.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNewEvent, Me.ToolStripSeparator1, Me.mnuDeleteReminder, Me.mnuOpenEvent, Me.mnuDeleteEvent, Me.mnuDiscussEvent, Me.mnuDuplicateEvent, Me.mnuEditEventSep, Me.mnuRefreshReminder, Me.mnuSyncReminder})
        Me.mnuReminder.Name = "mnuReminder"
        Me.mnuReminder.Size = New System.Drawing.Size(164, 192)
        '
        'mnuNewEvent
        '
        Me.mnuNewEvent.Name = "mnuNewEvent"
        Me.mnuNewEvent.Size = New System.Drawing.Size(163, 22)
        Me.mnuNewEvent.Text = "New Event"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(160, 6)
        '
        'mnuDeleteReminder
        '
        Me.mnuDeleteReminder.Name = "mnuDeleteReminder"
        Me.mnuDeleteReminder.Size = New System.Drawing.Size(163, 22)
        Me.mnuDeleteReminder.Text = "Delete Reminder"
        Me.mnuDeleteReminder.Visible = False
        '
        'mnuOpenEvent
        '
        Me.mnuOpenEvent.Name = "mnuOpenEvent"
        Me.mnuOpenEvent.Size = New System.Drawing.Size(163, 22)
        Me.mnuOpenEvent.Text = "Open Event"
        '
        'mnuDeleteEvent
        '
        Me.mnuDeleteEvent.Name = "mnuDeleteEvent"
        Me.mnuDeleteEvent.Size = New System.Drawing.Size(163, 22)
        Me.mnuDeleteEvent.Text = "Delete Event"
        '
        'mnuDiscussEvent
        '
        Me.mnuDiscussEvent.Name = "mnuDiscussEvent"
        Me.mnuDiscussEvent.Size = New System.Drawing.Size(163, 22)
        Me.mnuDiscussEvent.Text = "Discuss"
        '
        'mnuDuplicateEvent
        '
        Me.mnuDuplicateEvent.Name = "mnuDuplicateEvent"
        Me.mnuDuplicateEvent.Size = New System.Drawing.Size(163, 22)
        Me.mnuDuplicateEvent.Text = "Duplicate Event"
        '
        'mnuEditEventSep
        '
        Me.mnuEditEventSep.Name = "mnuEditEventSep"
        Me.mnuEditEventSep.Size = New System.Drawing.Size(160, 6)
        '
        'mnuRefreshReminder
        '
        Me.mnuRefreshReminder.Name = "mnuRefreshReminder"
        Me.mnuRefreshReminder.Size = New System.Drawing.Size(163, 22)
        Me.mnuRefreshReminder.Text = "Refresh Calendar"
        '
        'mnuSyncReminder
        '
        Me.mnuSyncReminder.Name = "mnuSyncReminder"
        Me.mnuSyncReminder.Size = New System.Drawing.Size(163, 22)
        Me.mnuSyncReminder.Text = "Sync Calendar"
        '
        'lblHideScrollbar
        '
        Me.lblHideScrollbar.BackColor = System.Drawing.Color.White
        Me.lblHideScrollbar.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblHideScrollbar.Location = New System.Drawing.Point(310, 27)
        Me.lblHideScrollbar.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblHideScrollbar.Name = "lblHideScrollbar"
        Me.lblHideScrollbar.Size = New System.Drawing.Size(17, 425)
        Me.lblHideScrollbar.TabIndex = 10
        Me.lblHideScrollbar.Visible = False
        '
        'mnuCalendarView
        '
        Me.mnuCalendarView.ImageScalingSize = New System.Drawing.Size(DV_CHIP_MAX_H, DV_CHIP_MAX_H)
        Me.mnuCalendarView.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFilterTask, Me.mnuFilterMeeting, Me.mnuFilterReminder, Me.mnuFilterLeave, Me.mnuFilterTimeOff, Me.tssRefresh, Me.mnuRefresh})
        Me.mnuCalendarView.Name = "mnuInboxMail"
        Me.mnuCalendarView.ShowCheckMargin = True
        Me.mnuCalendarView.ShowImageMargin = False
        Me.mnuCalendarView.Size = New System.Drawing.Size(126, 142)
        '
        'mnuFilterTask
        '
        Me.mnuFilterTask.Name = "mnuFilterTask"
        Me.mnuFilterTask.Size = New System.Drawing.Size(125, 22)
        Me.mnuFilterTask.Text = "Task"
        '
        'mnuFilterMeeting
        '
        Me.mnuFilterMeeting.Name = "mnuFilterMeeting"
        Me.mnuFilterMeeting.Size = New System.Drawing.Size(125, 22)
        Me.mnuFilterMeeting.Text = "Meeting"
        '
        'mnuFilterReminder
        '
        Me.mnuFilterReminder.Name = "mnuFilterReminder"
        Me.mnuFilterReminder.Size = New System.Drawing.Size(125, 22)
        Me.mnuFilterReminder.Text = "Reminder"
        '
        'mnuFilterLeave
        '
        Me.mnuFilterLeave.Name = "mnuFilterLeave"
        Me.mnuFilterLeave.Size = New System.Drawing.Size(125, 22)
        Me.mnuFilterLeave.Text = "Leave"
        '
        'mnuFilterTimeOff
        '
        Me.mnuFilterTimeOff.Name = "mnuFilterTimeOff"
        Me.mnuFilterTimeOff.Size = New System.Drawing.Size(125, 22)
        Me.mnuFilterTimeOff.Text = "Time Off"
        '
        'tssRefresh
        '
        Me.tssRefresh.Name = "tssRefresh"
        Me.tssRefresh.Size = New System.Drawing.Size(122, 6)
        '
        'mnuRefresh
        '
        Me.mnuRefresh.Name = "mnuRefresh"
        Me.mnuRefresh.Size = New System.Drawing.Size(125, 22)
        Me.mnuRefresh.Text = "Refresh"
        '
        'mnuProject
        '
        Me.mnuProject.ImageScalingSize = New System.Drawing.Size(DV_CHIP_MAX_H, DV_CHIP_MAX_H)
        Me.mnuProject.Name = "mnuInboxMail"
        Me.mnuProject.ShowCheckMargin = True
        Me.mnuProject.ShowImageMargin = False
        Me.mnuProject.Size = New System.Drawing.Size(61, 4)
        '
        'mnuAddNew
        '
        Me.mnuAddNew.ImageScalingSize = New System.Drawing.Size(DV_CHIP_MAX_H, DV_CHIP_MAX_H)
        Me.mnuAddNew.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMeetingNew, Me.mnuTaskNew, Me.mnuLeaveNew, Me.mnuTimeOffNew, Me.mnuReminderNew})
        Me.mnuAddNew.Name = "mnuInboxMail"
        Me.mnuAddNew.ShowImageMargin = False
        Me.mnuAddNew.Size = New System.Drawing.Size(101, 114)
        '
        'mnuTaskNew
        '
        Me.mnuTaskNew.Name = "mnuTaskNew"
        Me.mnuTaskNew.Size = New System.Drawing.Size(127, 22)
        Me.mnuTaskNew.Text = "Task"
        '
        'mnuMeetingNew
        '
        Me.mnuMeetingNew.Name = "mnuMeetingNew"
        Me.mnuMeetingNew.Size = New System.Drawing.Size(127, 22)
        Me.mnuMeetingNew.Text = "Meeting"
        '
        'mnuLeaveNew
        '
        Me.mnuLeaveNew.Name = "mnuLeaveNew"
        Me.mnuLeaveNew.Size = New System.Drawing.Size(127, 22)
        Me.mnuLeaveNew.Text = "Leave"
        '
        'mnuTimeOffNew
        '
        Me.mnuTimeOffNew.Name = "mnuTimeOffNew"
        Me.mnuTimeOffNew.Size = New System.Drawing.Size(127, 22)
        Me.mnuTimeOffNew.Text = "Time Off"
        '
        'mnuReminderNew
        '
        Me.mnuReminderNew.Name = "mnuReminderNew"
        Me.mnuReminderNew.Size = New System.Drawing.Size(127, 22)
        Me.mnuReminderNew.Text = "Reminder"
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewTextBoxColumn1.Frozen = True
        Me.DataGridViewTextBoxColumn1.HeaderText = "Hour"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        Me.DataGridViewTextBoxColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewTextBoxColumn2.HeaderText = "Minutes"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        Me.DataGridViewTextBoxColumn2.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'lblSyncStatus
        '
        Me.lblSyncStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSyncStatus.AutoSize = True
        Me.lblSyncStatus.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSyncStatus.ForeColor = System.Drawing.Color.Transparent
        Me.lblSyncStatus.Location = New System.Drawing.Point(263, 427)
        Me.lblSyncStatus.Name = "lblSyncStatus"
        Me.lblSyncStatus.Padding = New System.Windows.Forms.Padding(0, 0, 5, 5)
        Me.lblSyncStatus.Size = New System.Drawing.Size(48, 22)
        Me.lblSyncStatus.TabIndex = 22
        Me.lblSyncStatus.Text = "Sync..."
        Me.lblSyncStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblSyncStatus.Visible = False
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn3.HeaderText = "Reminder"
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.ReadOnly = True
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.HeaderText = "Date"
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        '
        'webWeekCalendar
        '
        Me.webWeekCalendar.AllowWebBrowserDrop = False
        Me.webWeekCalendar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webWeekCalendar.IsWebBrowserContextMenuEnabled = False
        Me.webWeekCalendar.Location = New System.Drawing.Point(0, 27)
        Me.webWeekCalendar.MinimumSize = New System.Drawing.Size(DV_CHIP_MAX_H, DV_CHIP_MAX_H)
        Me.webWeekCalendar.Name = "webWeekCalendar"
        Me.webWeekCalendar.ScriptErrorsSuppressed = True
        Me.webWeekCalendar.Size = New System.Drawing.Size(327, 425)
        Me.webWeekCalendar.TabIndex = 23
        Me.webWeekCalendar.WebBrowserShortcutsEnabled = False
        '
        'frmReminder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(327, 452)
        Me.Controls.Add(Me.lblSyncStatus)
        Me.Controls.Add(Me.lblHideScrollbar)
        Me.Controls.Add(Me.webWeekCalendar)
        Me.Controls.Add(Me.dgvReminder)
        Me.Controls.Add(Me.pnlTopReminder)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "frmReminder"
        Me.Text = "frmReminder"
        CType(Me.dgvReminder, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlTopReminder.ResumeLayout(False)
        Me.mnuReminder.ResumeLayout(False)
        Me.mnuCalendarView.ResumeLayout(False)
        Me.mnuAddNew.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
