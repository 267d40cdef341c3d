Partial Class frmAddNote
    Inherits BELREDOR.Plugin.Details

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAddNote))
        Me.pnlTopNotes = New System.Windows.Forms.Panel()
        Me.pnltxtSubject = New System.Windows.Forms.Panel()
        Me.txtSubject = New BELREDOR.Notes.TextBoxEllipsis()
        Me.lblFont = New System.Windows.Forms.Label()
        Me.lblStar = New System.Windows.Forms.Label()
        Me.lblShare = New System.Windows.Forms.Label()
        Me.lblStickynotes = New System.Windows.Forms.Label()
        Me.lblMoreMenu = New System.Windows.Forms.Label()
        Me.mnuNotesMoreMenus = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuStickyNotes = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNotesHistory = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblSubject = New System.Windows.Forms.Label()
        Me.PnlLine = New System.Windows.Forms.Panel()
        Me.pnlBottomNotes = New System.Windows.Forms.Panel()
        Me.webNote = New BELREDOR.Notes.WebBrowserExUndo()
        Me.lblSavingStatus = New BELREDOR.Common.StatusLabel(Me.components)
        Me.lblnotifyRemind = New System.Windows.Forms.Label()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.pnlSearch = New System.Windows.Forms.Panel()
        Me.lblSearchCount = New System.Windows.Forms.Label()
        Me.txtSearchLog = New System.Windows.Forms.TextBox()
        Me.lblCloseSearch = New System.Windows.Forms.Label()
        Me.lblSearchUp = New System.Windows.Forms.Label()
        Me.lblSearchDown = New System.Windows.Forms.Label()
        Me.lblSearchLog = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuNotes = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuSendNotes = New System.Windows.Forms.ToolStripMenuItem()
        Me.tstripSendToSep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuShareNote = New System.Windows.Forms.ToolStripMenuItem()
        Me.tstripShareNoteSep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnucut = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuselectall = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuprintnotes = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuOrderedList = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCheckedList = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlHistory = New System.Windows.Forms.Panel()
        Me.pnlNotesDetails = New System.Windows.Forms.Panel()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.lblHeaderTitle = New System.Windows.Forms.Label()
        Me.lblHeaderImage = New System.Windows.Forms.Label()
        Me.ctrlSvMoveTab = New BELREDOR.Common.SVMoveTab()
        Me.lblHeaderClose = New System.Windows.Forms.Label()
        Me.webPrint = New BELREDOR.Common.WebBrowserEx()
        Me.pnlTitlebar.SuspendLayout()
        Me.pnlTopNotes.SuspendLayout()
        Me.pnltxtSubject.SuspendLayout()
        Me.mnuNotesMoreMenus.SuspendLayout()
        Me.pnlBottomNotes.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.pnlSearch.SuspendLayout()
        Me.mnuNotes.SuspendLayout()
        Me.pnlNotesDetails.SuspendLayout()
        Me.pnlHeader.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.lblTitle.Size = New System.Drawing.Size(183, 25)
        Me.lblTitle.Text = "New Note"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(223, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(248, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.notes_unsel
        Me.lblOMicon.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(273, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(5, 0)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pnlTitlebar.Size = New System.Drawing.Size(323, 25)
        '
        'pnlTopNotes
        '
        Me.pnlTopNotes.BackColor = System.Drawing.Color.White
        Me.pnlTopNotes.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pnlTopNotes.Controls.Add(Me.pnltxtSubject)
        Me.pnlTopNotes.Controls.Add(Me.lblFont)
        Me.pnlTopNotes.Controls.Add(Me.lblStar)
        Me.pnlTopNotes.Controls.Add(Me.lblShare)
        Me.pnlTopNotes.Controls.Add(Me.lblStickynotes)
        Me.pnlTopNotes.Controls.Add(Me.lblMoreMenu)
        Me.pnlTopNotes.Controls.Add(Me.lblSubject)
        Me.pnlTopNotes.Controls.Add(Me.PnlLine)
        Me.pnlTopNotes.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTopNotes.Location = New System.Drawing.Point(0, 50)
        Me.pnlTopNotes.Name = "pnlTopNotes"
        Me.pnlTopNotes.Size = New System.Drawing.Size(323, 36)
        Me.pnlTopNotes.TabIndex = 0
        '
        'pnltxtSubject
        '
        Me.pnltxtSubject.BackColor = System.Drawing.Color.White
        Me.pnltxtSubject.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pnltxtSubject.Controls.Add(Me.txtSubject)
        Me.pnltxtSubject.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnltxtSubject.Location = New System.Drawing.Point(75, 0)
        Me.pnltxtSubject.Name = "pnltxtSubject"
        Me.pnltxtSubject.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.pnltxtSubject.Size = New System.Drawing.Size(116, 33)
        Me.pnltxtSubject.TabIndex = 4
        '
        'txtSubject
        '
        Me.txtSubject.AutoEllipsis = EllipsisFormat.End Or EllipsisFormat.Word
        Me.txtSubject.BackColor = System.Drawing.Color.White
        Me.txtSubject.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSubject.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSubject.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSubject.Location = New System.Drawing.Point(0, 5)
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(116, 22)
        Me.txtSubject.TabIndex = 0
        '
        'lblFont
        '
        Me.lblFont.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFont.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblFont.Image = My.Resources.Resources.text2
        Me.lblFont.Location = New System.Drawing.Point(191, 0)
        Me.lblFont.Name = "lblFont"
        Me.lblFont.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.lblFont.Size = New System.Drawing.Size(28, 33)
        Me.lblFont.TabIndex = 2
        Me.lblFont.Visible = False
        '
        'lblStar
        '
        Me.lblStar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblStar.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblStar.Image = My.Resources.Resources.stary_g
        Me.lblStar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblStar.Location = New System.Drawing.Point(219, 0)
        Me.lblStar.Name = "lblStar"
        Me.lblStar.Padding = New System.Windows.Forms.Padding(1, 3, 0, 0)
        Me.lblStar.Size = New System.Drawing.Size(28, 33)
        Me.lblStar.TabIndex = 2
        '
        'lblShare
        '
        Me.lblShare.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblShare.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblShare.Image = My.Resources.Resources.user3
        Me.lblShare.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblShare.Location = New System.Drawing.Point(247, 0)
        Me.lblShare.Name = "lblShare"
        Me.lblShare.Padding = New System.Windows.Forms.Padding(1, 3, 0, 0)
        Me.lblShare.Size = New System.Drawing.Size(28, 33)
        Me.lblShare.TabIndex = 2
        '
        'lblStickynotes
        '
        Me.lblStickynotes.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblStickynotes.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblStickynotes.Image = My.Resources.Resources.notes12
        Me.lblStickynotes.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblStickynotes.Location = New System.Drawing.Point(275, 0)
        Me.lblStickynotes.Name = "lblStickynotes"
        Me.lblStickynotes.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.lblStickynotes.Size = New System.Drawing.Size(28, 33)
        Me.lblStickynotes.TabIndex = 2
        Me.lblStickynotes.Visible = False
        '
        'lblMoreMenu
        '
        Me.lblMoreMenu.ContextMenuStrip = Me.mnuNotesMoreMenus
        Me.lblMoreMenu.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblMoreMenu.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblMoreMenu.Image = My.Resources.Resources.downarrow2
        Me.lblMoreMenu.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblMoreMenu.Location = New System.Drawing.Point(303, 0)
        Me.lblMoreMenu.Name = "lblMoreMenu"
        Me.lblMoreMenu.Padding = New System.Windows.Forms.Padding(1, 3, 0, 0)
        Me.lblMoreMenu.Size = New System.Drawing.Size(20, 33)
        Me.lblMoreMenu.TabIndex = 5
        '
        'mnuNotesMoreMenus
        '
        Me.mnuNotesMoreMenus.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuNotesMoreMenus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuStickyNotes, Me.mnuNotesHistory})
        Me.mnuNotesMoreMenus.Name = "mnuNotes"
        Me.mnuNotesMoreMenus.Size = New System.Drawing.Size(147, 48)
        '
        'mnuStickyNotes
        '
        Me.mnuStickyNotes.Name = "mnuStickyNotes"
        Me.mnuStickyNotes.Size = New System.Drawing.Size(146, 22)
        Me.mnuStickyNotes.Text = "Sticky Notes"
        '
        'mnuNotesHistory
        '
        Me.mnuNotesHistory.Name = "mnuNotesHistory"
        Me.mnuNotesHistory.Size = New System.Drawing.Size(146, 22)
        Me.mnuNotesHistory.Text = "Notes History"
        '
        'lblSubject
        '
        Me.lblSubject.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSubject.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSubject.ForeColor = System.Drawing.Color.FromArgb(CType(CType(95, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.lblSubject.Location = New System.Drawing.Point(0, 0)
        Me.lblSubject.Name = "lblSubject"
        Me.lblSubject.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.lblSubject.Size = New System.Drawing.Size(75, 33)
        Me.lblSubject.TabIndex = 0
        Me.lblSubject.Text = "  Subject :"
        Me.lblSubject.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PnlLine
        '
        Me.PnlLine.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PnlLine.Location = New System.Drawing.Point(0, 33)
        Me.PnlLine.Name = "PnlLine"
        Me.PnlLine.Size = New System.Drawing.Size(323, 3)
        Me.PnlLine.TabIndex = 3
        '
        'pnlBottomNotes
        '
        Me.pnlBottomNotes.BackColor = System.Drawing.Color.White
        Me.pnlBottomNotes.Controls.Add(Me.webNote)
        Me.pnlBottomNotes.Controls.Add(Me.lblSavingStatus)
        Me.pnlBottomNotes.Controls.Add(Me.lblnotifyRemind)
        Me.pnlBottomNotes.Controls.Add(Me.pnlBottom)
        Me.pnlBottomNotes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBottomNotes.Location = New System.Drawing.Point(0, 86)
        Me.pnlBottomNotes.Name = "pnlBottomNotes"
        Me.pnlBottomNotes.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.pnlBottomNotes.Size = New System.Drawing.Size(323, 293)
        Me.pnlBottomNotes.TabIndex = 1
        '
        'webNote
        '
        Me.webNote.AllowNavigation = False
        Me.webNote.AllowWebBrowserDrop = False
        Me.webNote.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webNote.IsWebBrowserContextMenuEnabled = False
        Me.webNote.Location = New System.Drawing.Point(10, 0)
        Me.webNote.Margin = New System.Windows.Forms.Padding(2)
        Me.webNote.MinimumSize = New System.Drawing.Size(13, 13)
        Me.webNote.Name = "webNote"
        Me.webNote.ScriptErrorsSuppressed = True
        Me.webNote.Size = New System.Drawing.Size(313, 266)
        Me.webNote.TabIndex = 5
        Me.webNote.WebBrowserShortcutsEnabled = False
        '
        'lblSavingStatus
        '
        Me.lblSavingStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSavingStatus.AutoSize = True
        Me.lblSavingStatus.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSavingStatus.ForeColor = System.Drawing.Color.Transparent
        Me.lblSavingStatus.Location = New System.Drawing.Point(261, 3)
        Me.lblSavingStatus.Name = "lblSavingStatus"
        Me.lblSavingStatus.Padding = New System.Windows.Forms.Padding(0, 0, 5, 5)
        Me.lblSavingStatus.Size = New System.Drawing.Size(60, 22)
        Me.lblSavingStatus.TabIndex = 20
        Me.lblSavingStatus.Text = "Saving..."
        Me.lblSavingStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblSavingStatus.Visible = False
        '
        'lblnotifyRemind
        '
        Me.lblnotifyRemind.AutoSize = True
        Me.lblnotifyRemind.BackColor = System.Drawing.Color.Transparent
        Me.lblnotifyRemind.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblnotifyRemind.ForeColor = System.Drawing.Color.Transparent
        Me.lblnotifyRemind.Location = New System.Drawing.Point(323, 0)
        Me.lblnotifyRemind.Name = "lblnotifyRemind"
        Me.lblnotifyRemind.Size = New System.Drawing.Size(0, 13)
        Me.lblnotifyRemind.TabIndex = 19
        Me.lblnotifyRemind.Visible = False
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.Color.White
        Me.pnlBottom.Controls.Add(Me.pnlSearch)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(10, 266)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Padding = New System.Windows.Forms.Padding(3, 3, 3, 1)
        Me.pnlBottom.Size = New System.Drawing.Size(313, 27)
        Me.pnlBottom.TabIndex = 14
        Me.pnlBottom.Visible = False
        '
        'pnlSearch
        '
        Me.pnlSearch.BackColor = System.Drawing.Color.White
        Me.pnlSearch.Controls.Add(Me.lblSearchCount)
        Me.pnlSearch.Controls.Add(Me.txtSearchLog)
        Me.pnlSearch.Controls.Add(Me.lblCloseSearch)
        Me.pnlSearch.Controls.Add(Me.lblSearchUp)
        Me.pnlSearch.Controls.Add(Me.lblSearchDown)
        Me.pnlSearch.Controls.Add(Me.lblSearchLog)
        Me.pnlSearch.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlSearch.Location = New System.Drawing.Point(22, 3)
        Me.pnlSearch.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlSearch.Name = "pnlSearch"
        Me.pnlSearch.Padding = New System.Windows.Forms.Padding(1)
        Me.pnlSearch.Size = New System.Drawing.Size(288, 23)
        Me.pnlSearch.TabIndex = 14
        '
        'lblSearchCount
        '
        Me.lblSearchCount.AutoSize = True
        Me.lblSearchCount.BackColor = System.Drawing.Color.White
        Me.lblSearchCount.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSearchCount.Location = New System.Drawing.Point(206, 1)
        Me.lblSearchCount.Name = "lblSearchCount"
        Me.lblSearchCount.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.lblSearchCount.Size = New System.Drawing.Size(0, 17)
        Me.lblSearchCount.TabIndex = 5
        Me.lblSearchCount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtSearchLog
        '
        Me.txtSearchLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearchLog.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSearchLog.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSearchLog.ForeColor = System.Drawing.Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(148, Byte), Integer), CType(CType(147, Byte), Integer))
        Me.txtSearchLog.Location = New System.Drawing.Point(30, 3)
        Me.txtSearchLog.Name = "txtSearchLog"
        Me.txtSearchLog.Size = New System.Drawing.Size(175, 18)
        Me.txtSearchLog.TabIndex = 4
        Me.txtSearchLog.Text = "Search"
        '
        'lblCloseSearch
        '
        Me.lblCloseSearch.BackColor = System.Drawing.Color.White
        Me.lblCloseSearch.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCloseSearch.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblCloseSearch.Image = CType(resources.GetObject("lblCloseSearch.Image"), System.Drawing.Image)
        Me.lblCloseSearch.Location = New System.Drawing.Point(206, 1)
        Me.lblCloseSearch.Name = "lblCloseSearch"
        Me.lblCloseSearch.Size = New System.Drawing.Size(26, 21)
        Me.lblCloseSearch.TabIndex = 2
        '
        'lblSearchUp
        '
        Me.lblSearchUp.BackColor = System.Drawing.Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(233, Byte), Integer))
        Me.lblSearchUp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSearchUp.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSearchUp.Image = My.Resources.Resources.uparrow2
        Me.lblSearchUp.Location = New System.Drawing.Point(232, 1)
        Me.lblSearchUp.Name = "lblSearchUp"
        Me.lblSearchUp.Size = New System.Drawing.Size(26, 21)
        Me.lblSearchUp.TabIndex = 2
        '
        'lblSearchDown
        '
        Me.lblSearchDown.BackColor = System.Drawing.Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(233, Byte), Integer))
        Me.lblSearchDown.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSearchDown.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSearchDown.Image = My.Resources.Resources.downarrow2
        Me.lblSearchDown.Location = New System.Drawing.Point(258, 1)
        Me.lblSearchDown.Name = "lblSearchDown"
        Me.lblSearchDown.Size = New System.Drawing.Size(29, 21)
        Me.lblSearchDown.TabIndex = 1
        '
        'lblSearchLog
        '
        Me.lblSearchLog.BackColor = System.Drawing.Color.White
        Me.lblSearchLog.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSearchLog.Image = My.Resources.Resources.search_icon_2
        Me.lblSearchLog.Location = New System.Drawing.Point(1, 1)
        Me.lblSearchLog.Name = "lblSearchLog"
        Me.lblSearchLog.Size = New System.Drawing.Size(30, 21)
        Me.lblSearchLog.TabIndex = 0
        '
        'mnuNotes
        '
        Me.mnuNotes.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuNotes.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSendNotes, Me.tstripSendToSep, Me.mnuShareNote, Me.tstripShareNoteSep, Me.mnucut, Me.mnuCopy, Me.mnuPaste, Me.ToolStripSeparator3, Me.mnuselectall, Me.mnuprintnotes, Me.ToolStripSeparator1, Me.mnuOrderedList, Me.mnuCheckedList})
        Me.mnuNotes.Name = "mnuNotes"
        Me.mnuNotes.Size = New System.Drawing.Size(142, 226)
        '
        'mnuSendNotes
        '
        Me.mnuSendNotes.Name = "mnuSendNotes"
        Me.mnuSendNotes.Size = New System.Drawing.Size(141, 22)
        Me.mnuSendNotes.Text = "&Send to..."
        '
        'tstripSendToSep
        '
        Me.tstripSendToSep.Name = "tstripSendToSep"
        Me.tstripSendToSep.Size = New System.Drawing.Size(138, 6)
        '
        'mnuShareNote
        '
        Me.mnuShareNote.Name = "mnuShareNote"
        Me.mnuShareNote.Size = New System.Drawing.Size(141, 22)
        Me.mnuShareNote.Text = "S&hare Note..."
        '
        'tstripShareNoteSep
        '
        Me.tstripShareNoteSep.Name = "tstripShareNoteSep"
        Me.tstripShareNoteSep.Size = New System.Drawing.Size(138, 6)
        '
        'mnucut
        '
        Me.mnucut.Name = "mnucut"
        Me.mnucut.Size = New System.Drawing.Size(141, 22)
        Me.mnucut.Text = "Cut"
        '
        'mnuCopy
        '
        Me.mnuCopy.Name = "mnuCopy"
        Me.mnuCopy.Size = New System.Drawing.Size(141, 22)
        Me.mnuCopy.Text = "Copy"
        '
        'mnuPaste
        '
        Me.mnuPaste.Name = "mnuPaste"
        Me.mnuPaste.Size = New System.Drawing.Size(141, 22)
        Me.mnuPaste.Text = "Paste"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(138, 6)
        '
        'mnuselectall
        '
        Me.mnuselectall.Name = "mnuselectall"
        Me.mnuselectall.Size = New System.Drawing.Size(141, 22)
        Me.mnuselectall.Text = "Select All"
        '
        'mnuprintnotes
        '
        Me.mnuprintnotes.Name = "mnuprintnotes"
        Me.mnuprintnotes.Size = New System.Drawing.Size(141, 22)
        Me.mnuprintnotes.Text = "Print"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(138, 6)
        '
        'mnuOrderedList
        '
        Me.mnuOrderedList.Name = "mnuOrderedList"
        Me.mnuOrderedList.Size = New System.Drawing.Size(141, 22)
        Me.mnuOrderedList.Text = "Ordered List"
        '
        'mnuCheckedList
        '
        Me.mnuCheckedList.Name = "mnuCheckedList"
        Me.mnuCheckedList.Size = New System.Drawing.Size(141, 22)
        Me.mnuCheckedList.Text = "Checked List"
        Me.mnuCheckedList.Visible = False
        '
        'pnlHistory
        '
        Me.pnlHistory.BackColor = System.Drawing.Color.White
        Me.pnlHistory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlHistory.Location = New System.Drawing.Point(5, 0)
        Me.pnlHistory.Name = "pnlHistory"
        Me.pnlHistory.Size = New System.Drawing.Size(323, 404)
        Me.pnlHistory.TabIndex = 21
        Me.pnlHistory.Visible = False
        '
        'pnlNotesDetails
        '
        Me.pnlNotesDetails.Controls.Add(Me.pnlBottomNotes)
        Me.pnlNotesDetails.Controls.Add(Me.pnlTopNotes)
        Me.pnlNotesDetails.Controls.Add(Me.pnlHeader)
        Me.pnlNotesDetails.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlNotesDetails.Location = New System.Drawing.Point(5, 25)
        Me.pnlNotesDetails.Name = "pnlNotesDetails"
        Me.pnlNotesDetails.Size = New System.Drawing.Size(323, 379)
        Me.pnlNotesDetails.TabIndex = 22
        '
        'pnlHeader
        '
        Me.pnlHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.pnlHeader.Controls.Add(Me.lblHeaderTitle)
        Me.pnlHeader.Controls.Add(Me.lblHeaderImage)
        Me.pnlHeader.Controls.Add(Me.ctrlSvMoveTab)
        Me.pnlHeader.Controls.Add(Me.lblHeaderClose)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(323, 50)
        Me.pnlHeader.TabIndex = 2
        '
        'lblHeaderTitle
        '
        Me.lblHeaderTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblHeaderTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblHeaderTitle.Font = New System.Drawing.Font("Segoe UI Semibold", 13.0!, System.Drawing.FontStyle.Bold)
        Me.lblHeaderTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(67, Byte), Integer), CType(CType(70, Byte), Integer), CType(CType(81, Byte), Integer))
        Me.lblHeaderTitle.Location = New System.Drawing.Point(67, 0)
        Me.lblHeaderTitle.Name = "lblHeaderTitle"
        Me.lblHeaderTitle.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.lblHeaderTitle.Size = New System.Drawing.Size(220, 50)
        Me.lblHeaderTitle.TabIndex = 1
        Me.lblHeaderTitle.Text = "Note"
        Me.lblHeaderTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblHeaderImage
        '
        Me.lblHeaderImage.BackColor = System.Drawing.Color.Transparent
        Me.lblHeaderImage.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblHeaderImage.Image = My.Resources.Resources.c_notes
        Me.lblHeaderImage.Location = New System.Drawing.Point(31, 0)
        Me.lblHeaderImage.Name = "lblHeaderImage"
        Me.lblHeaderImage.Size = New System.Drawing.Size(36, 50)
        Me.lblHeaderImage.TabIndex = 0
        '
        'ctrlSvMoveTab
        '
        Me.ctrlSvMoveTab.ContainsMoreTab = False
        Me.ctrlSvMoveTab.Dock = System.Windows.Forms.DockStyle.Left
        Me.ctrlSvMoveTab.Location = New System.Drawing.Point(0, 0)
        Me.ctrlSvMoveTab.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.ctrlSvMoveTab.Name = "ctrlSvMoveTab"
        Me.ctrlSvMoveTab.NewTabCount = 0
        Me.ctrlSvMoveTab.Size = New System.Drawing.Size(31, 50)
        Me.ctrlSvMoveTab.TabIndex = 3
        '
        'lblHeaderClose
        '
        Me.lblHeaderClose.BackColor = System.Drawing.Color.Transparent
        Me.lblHeaderClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblHeaderClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblHeaderClose.Image = My.Resources.Resources.close_18_light
        Me.lblHeaderClose.Location = New System.Drawing.Point(287, 0)
        Me.lblHeaderClose.Name = "lblHeaderClose"
        Me.lblHeaderClose.Size = New System.Drawing.Size(36, 50)
        Me.lblHeaderClose.TabIndex = 2
        '
        'webPrint
        '
        Me.webPrint.AllowNavigation = False
        Me.webPrint.AllowWebBrowserDrop = False
        Me.webPrint.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webPrint.IsWebBrowserContextMenuEnabled = False
        Me.webPrint.Location = New System.Drawing.Point(15, 0)
        Me.webPrint.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webPrint.Name = "webPrint"
        Me.webPrint.ScriptErrorsSuppressed = True
        Me.webPrint.Size = New System.Drawing.Size(531, 414)
        Me.webPrint.TabIndex = 5
        Me.webPrint.WebBrowserShortcutsEnabled = False
        '
        'frmAddNote
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(333, 409)
        Me.Controls.Add(Me.pnlNotesDetails)
        Me.Controls.Add(Me.pnlHistory)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(5)
        Me.MinimumSize = New System.Drawing.Size(333, 250)
        Me.Name = "frmAddNote"
        Me.Padding = New System.Windows.Forms.Padding(5, 0, 5, 5)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "New Note"
        Me.Controls.SetChildIndex(Me.pnlHistory, 0)
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlNotesDetails, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlTopNotes.ResumeLayout(False)
        Me.pnltxtSubject.ResumeLayout(False)
        Me.pnltxtSubject.PerformLayout()
        Me.mnuNotesMoreMenus.ResumeLayout(False)
        Me.pnlBottomNotes.ResumeLayout(False)
        Me.pnlBottomNotes.PerformLayout()
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlSearch.ResumeLayout(False)
        Me.pnlSearch.PerformLayout()
        Me.mnuNotes.ResumeLayout(False)
        Me.pnlNotesDetails.ResumeLayout(False)
        Me.pnlHeader.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
