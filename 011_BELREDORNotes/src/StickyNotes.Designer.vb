<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class StickyNotes
    Inherits System.Windows.Forms.Form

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(StickyNotes))
        Me.mnuNotes = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnusharenotes = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnulock = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnucut = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuselectall = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuOrderedList = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlfull = New System.Windows.Forms.Panel()
        Me.pnlcenter = New System.Windows.Forms.Panel()
        Me.pnlSearch = New System.Windows.Forms.Panel()
        Me.lblSearchCount = New System.Windows.Forms.Label()
        Me.txtSearchLog = New System.Windows.Forms.TextBox()
        Me.lblCloseSearch = New System.Windows.Forms.Label()
        Me.lblSearchUp = New System.Windows.Forms.Label()
        Me.lblSearchDown = New System.Windows.Forms.Label()
        Me.lblSearchLog = New System.Windows.Forms.Label()
        Me.lblLock = New System.Windows.Forms.Label()
        Me.lblnotifyRemind = New System.Windows.Forms.Label()
        Me.webNote = New BELREDOR.Notes.WebBrowserExUndo()
        Me.pnltop = New System.Windows.Forms.Panel()
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.lblShareIcon = New System.Windows.Forms.Label()
        Me.lbldots = New System.Windows.Forms.Label()
        Me.lblclose = New System.Windows.Forms.Label()
        Me.lblAdd = New System.Windows.Forms.Label()
        Me.mnuNotes.SuspendLayout()
        Me.pnlfull.SuspendLayout()
        Me.pnlcenter.SuspendLayout()
        Me.pnlSearch.SuspendLayout()
        Me.pnltop.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuNotes
        '
        Me.mnuNotes.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuNotes.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnusharenotes, Me.mnulock, Me.ToolStripSeparator1, Me.mnucut, Me.mnuCopy, Me.mnuPaste, Me.ToolStripSeparator3, Me.mnuselectall, Me.ToolStripSeparator2, Me.mnuOrderedList})
        Me.mnuNotes.Name = "mnuNotes"
        Me.mnuNotes.Size = New System.Drawing.Size(189, 232)
        '
        'mnusharenotes
        '
        Me.mnusharenotes.Name = "mnusharenotes"
        Me.mnusharenotes.Size = New System.Drawing.Size(188, 30)
        Me.mnusharenotes.Text = "Share Note..."
        '
        'mnulock
        '
        Me.mnulock.Image = My.Resources.Resources.lockk
        Me.mnulock.Name = "mnulock"
        Me.mnulock.Size = New System.Drawing.Size(188, 30)
        Me.mnulock.Text = "Lock"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(185, 6)
        '
        'mnucut
        '
        Me.mnucut.Name = "mnucut"
        Me.mnucut.Size = New System.Drawing.Size(188, 30)
        Me.mnucut.Text = "Cut"
        '
        'mnuCopy
        '
        Me.mnuCopy.Name = "mnuCopy"
        Me.mnuCopy.Size = New System.Drawing.Size(188, 30)
        Me.mnuCopy.Text = "Copy"
        '
        'mnuPaste
        '
        Me.mnuPaste.Name = "mnuPaste"
        Me.mnuPaste.Size = New System.Drawing.Size(188, 30)
        Me.mnuPaste.Text = "Paste"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(185, 6)
        '
        'mnuselectall
        '
        Me.mnuselectall.Name = "mnuselectall"
        Me.mnuselectall.Size = New System.Drawing.Size(188, 30)
        Me.mnuselectall.Text = "Select All"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(185, 6)
        '
        'mnuOrderedList
        '
        Me.mnuOrderedList.Name = "mnuOrderedList"
        Me.mnuOrderedList.Size = New System.Drawing.Size(188, 30)
        Me.mnuOrderedList.Text = "Ordered List"
        '
        'pnlfull
        '
        Me.pnlfull.BackColor = System.Drawing.Color.Transparent
        Me.pnlfull.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlfull.Controls.Add(Me.pnlcenter)
        Me.pnlfull.Controls.Add(Me.pnltop)
        Me.pnlfull.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlfull.Location = New System.Drawing.Point(4, 5)
        Me.pnlfull.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlfull.Name = "pnlfull"
        Me.pnlfull.Size = New System.Drawing.Size(478, 268)
        Me.pnlfull.TabIndex = 1
        '
        'pnlcenter
        '
        Me.pnlcenter.BackColor = System.Drawing.Color.FromArgb(CType(CType(175, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(236, Byte), Integer))
        Me.pnlcenter.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlcenter.Controls.Add(Me.pnlSearch)
        Me.pnlcenter.Controls.Add(Me.lblLock)
        Me.pnlcenter.Controls.Add(Me.lblnotifyRemind)
        Me.pnlcenter.Controls.Add(Me.webNote)
        Me.pnlcenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlcenter.Location = New System.Drawing.Point(0, 49)
        Me.pnlcenter.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlcenter.Name = "pnlcenter"
        Me.pnlcenter.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.pnlcenter.Size = New System.Drawing.Size(478, 219)
        Me.pnlcenter.TabIndex = 1
        '
        'pnlSearch
        '
        Me.pnlSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlSearch.BackColor = System.Drawing.Color.White
        Me.pnlSearch.Controls.Add(Me.lblSearchCount)
        Me.pnlSearch.Controls.Add(Me.txtSearchLog)
        Me.pnlSearch.Controls.Add(Me.lblCloseSearch)
        Me.pnlSearch.Controls.Add(Me.lblSearchUp)
        Me.pnlSearch.Controls.Add(Me.lblSearchDown)
        Me.pnlSearch.Controls.Add(Me.lblSearchLog)
        Me.pnlSearch.Location = New System.Drawing.Point(103, 182)
        Me.pnlSearch.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlSearch.Name = "pnlSearch"
        Me.pnlSearch.Padding = New System.Windows.Forms.Padding(2)
        Me.pnlSearch.Size = New System.Drawing.Size(375, 38)
        Me.pnlSearch.TabIndex = 14
        Me.pnlSearch.Visible = False
        '
        'lblSearchCount
        '
        Me.lblSearchCount.AutoSize = True
        Me.lblSearchCount.BackColor = System.Drawing.Color.White
        Me.lblSearchCount.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSearchCount.Location = New System.Drawing.Point(251, 2)
        Me.lblSearchCount.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSearchCount.Name = "lblSearchCount"
        Me.lblSearchCount.Padding = New System.Windows.Forms.Padding(0, 6, 0, 0)
        Me.lblSearchCount.Size = New System.Drawing.Size(0, 26)
        Me.lblSearchCount.TabIndex = 5
        Me.lblSearchCount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtSearchLog
        '
        Me.txtSearchLog.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearchLog.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSearchLog.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSearchLog.ForeColor = System.Drawing.Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(148, Byte), Integer), CType(CType(147, Byte), Integer))
        Me.txtSearchLog.Location = New System.Drawing.Point(46, 5)
        Me.txtSearchLog.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtSearchLog.Name = "txtSearchLog"
        Me.txtSearchLog.Size = New System.Drawing.Size(206, 26)
        Me.txtSearchLog.TabIndex = 4
        Me.txtSearchLog.Text = "Search"
        '
        'lblCloseSearch
        '
        Me.lblCloseSearch.BackColor = System.Drawing.Color.White
        Me.lblCloseSearch.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCloseSearch.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblCloseSearch.Image = CType(resources.GetObject("lblCloseSearch.Image"), System.Drawing.Image)
        Me.lblCloseSearch.Location = New System.Drawing.Point(251, 2)
        Me.lblCloseSearch.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCloseSearch.Name = "lblCloseSearch"
        Me.lblCloseSearch.Size = New System.Drawing.Size(39, 34)
        Me.lblCloseSearch.TabIndex = 2
        '
        'lblSearchUp
        '
        Me.lblSearchUp.BackColor = System.Drawing.Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(233, Byte), Integer))
        Me.lblSearchUp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSearchUp.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSearchUp.Image = My.Resources.Resources.uparrow2
        Me.lblSearchUp.Location = New System.Drawing.Point(290, 2)
        Me.lblSearchUp.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSearchUp.Name = "lblSearchUp"
        Me.lblSearchUp.Size = New System.Drawing.Size(39, 34)
        Me.lblSearchUp.TabIndex = 2
        '
        'lblSearchDown
        '
        Me.lblSearchDown.BackColor = System.Drawing.Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(233, Byte), Integer))
        Me.lblSearchDown.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSearchDown.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSearchDown.Image = My.Resources.Resources.downarrow2
        Me.lblSearchDown.Location = New System.Drawing.Point(329, 2)
        Me.lblSearchDown.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSearchDown.Name = "lblSearchDown"
        Me.lblSearchDown.Size = New System.Drawing.Size(44, 34)
        Me.lblSearchDown.TabIndex = 1
        '
        'lblSearchLog
        '
        Me.lblSearchLog.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSearchLog.Image = My.Resources.Resources.search_icon_2
        Me.lblSearchLog.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.lblSearchLog.Location = New System.Drawing.Point(2, 2)
        Me.lblSearchLog.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSearchLog.Name = "lblSearchLog"
        Me.lblSearchLog.Size = New System.Drawing.Size(33, 34)
        Me.lblSearchLog.TabIndex = 0
        '
        'lblLock
        '
        Me.lblLock.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLock.BackColor = System.Drawing.Color.Transparent
        Me.lblLock.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblLock.Image = My.Resources.Resources.lockk
        Me.lblLock.Location = New System.Drawing.Point(447, 182)
        Me.lblLock.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLock.Name = "lblLock"
        Me.lblLock.Size = New System.Drawing.Size(30, 38)
        Me.lblLock.TabIndex = 2
        Me.lblLock.Visible = False
        '
        'lblnotifyRemind
        '
        Me.lblnotifyRemind.AutoSize = True
        Me.lblnotifyRemind.BackColor = System.Drawing.Color.Transparent
        Me.lblnotifyRemind.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblnotifyRemind.ForeColor = System.Drawing.Color.Transparent
        Me.lblnotifyRemind.Location = New System.Drawing.Point(478, 0)
        Me.lblnotifyRemind.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblnotifyRemind.Name = "lblnotifyRemind"
        Me.lblnotifyRemind.Size = New System.Drawing.Size(0, 20)
        Me.lblnotifyRemind.TabIndex = 20
        Me.lblnotifyRemind.Visible = False
        '
        'webNote
        '
        Me.webNote.AllowNavigation = False
        Me.webNote.AllowWebBrowserDrop = False
        Me.webNote.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webNote.IsWebBrowserContextMenuEnabled = False
        Me.webNote.Location = New System.Drawing.Point(4, 0)
        Me.webNote.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.webNote.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webNote.Name = "webNote"
        Me.webNote.Size = New System.Drawing.Size(474, 219)
        Me.webNote.TabIndex = 5
        Me.webNote.WebBrowserShortcutsEnabled = False
        '
        'pnltop
        '
        Me.pnltop.BackColor = System.Drawing.Color.FromArgb(CType(CType(164, Byte), Integer), CType(CType(217, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.pnltop.Controls.Add(Me.lblCaption)
        Me.pnltop.Controls.Add(Me.lblShareIcon)
        Me.pnltop.Controls.Add(Me.lbldots)
        Me.pnltop.Controls.Add(Me.lblclose)
        Me.pnltop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnltop.Location = New System.Drawing.Point(0, 0)
        Me.pnltop.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnltop.Name = "pnltop"
        Me.pnltop.Size = New System.Drawing.Size(478, 49)
        Me.pnltop.TabIndex = 0
        '
        'lblCaption
        '
        Me.lblCaption.AutoEllipsis = True
        Me.lblCaption.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblCaption.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCaption.Location = New System.Drawing.Point(0, 0)
        Me.lblCaption.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.Padding = New System.Windows.Forms.Padding(8, 0, 0, 0)
        Me.lblCaption.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCaption.Size = New System.Drawing.Size(352, 49)
        Me.lblCaption.TabIndex = 0
        Me.lblCaption.Text = "Output Messenger"
        Me.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblShareIcon
        '
        Me.lblShareIcon.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblShareIcon.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblShareIcon.Image = My.Resources.Resources.share_notes
        Me.lblShareIcon.Location = New System.Drawing.Point(352, 0)
        Me.lblShareIcon.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblShareIcon.Name = "lblShareIcon"
        Me.lblShareIcon.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblShareIcon.Size = New System.Drawing.Size(42, 49)
        Me.lblShareIcon.TabIndex = 2
        '
        'lbldots
        '
        Me.lbldots.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbldots.Dock = System.Windows.Forms.DockStyle.Right
        Me.lbldots.Image = My.Resources.Resources.dot
        Me.lbldots.Location = New System.Drawing.Point(394, 0)
        Me.lbldots.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbldots.Name = "lbldots"
        Me.lbldots.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lbldots.Size = New System.Drawing.Size(42, 49)
        Me.lbldots.TabIndex = 2
        '
        'lblclose
        '
        Me.lblclose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblclose.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblclose.Image = My.Resources.Resources.close
        Me.lblclose.Location = New System.Drawing.Point(436, 0)
        Me.lblclose.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblclose.Name = "lblclose"
        Me.lblclose.Size = New System.Drawing.Size(42, 49)
        Me.lblclose.TabIndex = 1
        '
        'lblAdd
        '
        Me.lblAdd.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAdd.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblAdd.Image = My.Resources.Resources.plus
        Me.lblAdd.Location = New System.Drawing.Point(0, 0)
        Me.lblAdd.Name = "lblAdd"
        Me.lblAdd.Size = New System.Drawing.Size(28, 32)
        Me.lblAdd.TabIndex = 0
        Me.lblAdd.Visible = False
        '
        'StickyNotes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(175, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(236, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(486, 278)
        Me.Controls.Add(Me.pnlfull)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.MinimumSize = New System.Drawing.Size(308, 278)
        Me.Name = "StickyNotes"
        Me.Padding = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "OutputMessenger"
        Me.mnuNotes.ResumeLayout(False)
        Me.pnlfull.ResumeLayout(False)
        Me.pnlcenter.ResumeLayout(False)
        Me.pnlcenter.PerformLayout()
        Me.pnlSearch.ResumeLayout(False)
        Me.pnlSearch.PerformLayout()
        Me.pnltop.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnltop As Panel
    Friend WithEvents lblCaption As Label
    Friend WithEvents lbldots As Label
    Friend WithEvents lblclose As Label
    Friend WithEvents lblShareIcon As Label
    Friend WithEvents lblAdd As Label
    Friend WithEvents pnlcenter As Panel
    Friend WithEvents pnlfull As Panel
    Friend WithEvents mnuNotes As ContextMenuStrip
    Friend WithEvents mnucut As ToolStripMenuItem
    Friend WithEvents mnuCopy As ToolStripMenuItem
    Friend WithEvents mnuPaste As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents mnuselectall As ToolStripMenuItem
    Friend WithEvents mnulock As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents mnusharenotes As ToolStripMenuItem
    Friend WithEvents pnlSearch As Panel
    Friend WithEvents lblSearchCount As Label
    Friend WithEvents txtSearchLog As TextBox
    Friend WithEvents lblCloseSearch As Label
    Friend WithEvents lblSearchUp As Label
    Friend WithEvents lblSearchDown As Label
    Friend WithEvents lblSearchLog As Label
    Friend WithEvents lblLock As Label
    Public WithEvents lblnotifyRemind As Label
    Friend WithEvents webNote As WebBrowserExUndo
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents mnuOrderedList As ToolStripMenuItem
End Class
