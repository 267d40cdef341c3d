<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectUsers
    Inherits BELREDOR.Common.SelectedUsersMaster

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSelectUsers))
        Me.PnlOk = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblCancel = New System.Windows.Forms.Label()
        Me.lblOk = New System.Windows.Forms.Label()
        Me.ImageTree = New System.Windows.Forms.ImageList(Me.components)
        Me.StateImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlUsers = New System.Windows.Forms.Panel()
        Me.pnlSearch = New System.Windows.Forms.Panel()
        Me.lblCloseSearch = New System.Windows.Forms.Label()
        Me.picSearchL = New System.Windows.Forms.PictureBox()
        Me.picSearchR = New System.Windows.Forms.PictureBox()
        Me.lblSearch = New System.Windows.Forms.Label()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.picSearchC = New System.Windows.Forms.PictureBox()
        Me.lblSep = New System.Windows.Forms.Label()
        Me.mnuSelectUsers = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAllUsers = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlTitlebar.SuspendLayout()
        Me.PnlOk.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.pnlSearch.SuspendLayout()
        CType(Me.picSearchL, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSearchR, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSearchC, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuSelectUsers.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTitle.Size = New System.Drawing.Size(134, 25)
        Me.lblTitle.Text = "Select Users - Output Messenger"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(174, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblMin.Visible = False
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(199, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblMax.Visible = False
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = Global.BELREDOR.Common.My.Resources.Resources.OM_icon
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(224, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(5, 5)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlTitlebar.Size = New System.Drawing.Size(274, 25)
        '
        'PnlOk
        '
        Me.PnlOk.BackColor = System.Drawing.Color.WhiteSmoke
        Me.PnlOk.Controls.Add(Me.TableLayoutPanel1)
        Me.PnlOk.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PnlOk.Location = New System.Drawing.Point(5, 375)
        Me.PnlOk.Name = "PnlOk"
        Me.PnlOk.Size = New System.Drawing.Size(274, 38)
        Me.PnlOk.TabIndex = 1
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.lblCancel, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblOk, 0, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(164, 10)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(108, 23)
        Me.TableLayoutPanel1.TabIndex = 44
        '
        'lblCancel
        '
        Me.lblCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancel.AutoSize = True
        Me.lblCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblCancel.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancel.Location = New System.Drawing.Point(49, 0)
        Me.lblCancel.Name = "lblCancel"
        Me.lblCancel.Padding = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.lblCancel.Size = New System.Drawing.Size(56, 23)
        Me.lblCancel.TabIndex = 41
        Me.lblCancel.Text = "Cancel"
        Me.lblCancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblOk
        '
        Me.lblOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblOk.AutoSize = True
        Me.lblOk.BackColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblOk.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOk.ForeColor = System.Drawing.Color.White
        Me.lblOk.Location = New System.Drawing.Point(3, 0)
        Me.lblOk.Name = "lblOk"
        Me.lblOk.Padding = New System.Windows.Forms.Padding(8, 3, 8, 3)
        Me.lblOk.Size = New System.Drawing.Size(40, 23)
        Me.lblOk.TabIndex = 40
        Me.lblOk.Text = "Ok"
        Me.lblOk.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ImageTree
        '
        Me.ImageTree.ImageStream = CType(resources.GetObject("ImageTree.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageTree.TransparentColor = System.Drawing.Color.White
        Me.ImageTree.Images.SetKeyName(0, "arrow-new-down2(1).png")
        Me.ImageTree.Images.SetKeyName(1, "arrow-new-right2(1).png")
        Me.ImageTree.Images.SetKeyName(2, "arrow-g-new-right(1).png")
        Me.ImageTree.Images.SetKeyName(3, "arrow-g-new-down(1).png")
        Me.ImageTree.Images.SetKeyName(4, "idles.png")
        Me.ImageTree.Images.SetKeyName(5, "offlines.png")
        Me.ImageTree.Images.SetKeyName(6, "onlines.png")
        Me.ImageTree.Images.SetKeyName(7, "mobile_offline.png")
        Me.ImageTree.Images.SetKeyName(8, "mobile.png")
        '
        'StateImageList
        '
        Me.StateImageList.ImageStream = CType(resources.GetObject("StateImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.StateImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.StateImageList.Images.SetKeyName(0, "")
        Me.StateImageList.Images.SetKeyName(1, "")
        Me.StateImageList.Images.SetKeyName(2, "")
        Me.StateImageList.Images.SetKeyName(3, "")
        '
        'pnlUsers
        '
        Me.pnlUsers.BackColor = System.Drawing.Color.White
        Me.pnlUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlUsers.Location = New System.Drawing.Point(5, 61)
        Me.pnlUsers.Name = "pnlUsers"
        Me.pnlUsers.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.pnlUsers.Size = New System.Drawing.Size(274, 314)
        Me.pnlUsers.TabIndex = 2
        '
        'pnlSearch
        '
        Me.pnlSearch.BackColor = System.Drawing.Color.White
        Me.pnlSearch.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.pnlSearch.Controls.Add(Me.lblCloseSearch)
        Me.pnlSearch.Controls.Add(Me.picSearchL)
        Me.pnlSearch.Controls.Add(Me.picSearchR)
        Me.pnlSearch.Controls.Add(Me.lblSearch)
        Me.pnlSearch.Controls.Add(Me.txtSearch)
        Me.pnlSearch.Controls.Add(Me.picSearchC)
        Me.pnlSearch.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSearch.Location = New System.Drawing.Point(5, 30)
        Me.pnlSearch.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlSearch.Name = "pnlSearch"
        Me.pnlSearch.Padding = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.pnlSearch.Size = New System.Drawing.Size(274, 31)
        Me.pnlSearch.TabIndex = 3
        '
        'lblCloseSearch
        '
        Me.lblCloseSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCloseSearch.BackColor = System.Drawing.Color.White
        Me.lblCloseSearch.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCloseSearch.Image = Global.BELREDOR.Common.My.Resources.Resources.closegc
        Me.lblCloseSearch.Location = New System.Drawing.Point(241, 6)
        Me.lblCloseSearch.Name = "lblCloseSearch"
        Me.lblCloseSearch.Size = New System.Drawing.Size(22, 19)
        Me.lblCloseSearch.TabIndex = 7
        Me.lblCloseSearch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCloseSearch.Visible = False
        '
        'picSearchL
        '
        Me.picSearchL.Dock = System.Windows.Forms.DockStyle.Left
        Me.picSearchL.Location = New System.Drawing.Point(5, 0)
        Me.picSearchL.Name = "picSearchL"
        Me.picSearchL.Size = New System.Drawing.Size(12, 31)
        Me.picSearchL.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picSearchL.TabIndex = 4
        Me.picSearchL.TabStop = False
        '
        'picSearchR
        '
        Me.picSearchR.Dock = System.Windows.Forms.DockStyle.Right
        Me.picSearchR.Location = New System.Drawing.Point(236, 0)
        Me.picSearchR.Name = "picSearchR"
        Me.picSearchR.Size = New System.Drawing.Size(33, 31)
        Me.picSearchR.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picSearchR.TabIndex = 5
        Me.picSearchR.TabStop = False
        '
        'lblSearch
        '
        Me.lblSearch.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSearch.BackColor = System.Drawing.Color.White
        Me.lblSearch.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSearch.ForeColor = System.Drawing.Color.Gray
        Me.lblSearch.Location = New System.Drawing.Point(20, 6)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(210, 20)
        Me.lblSearch.TabIndex = 2
        Me.lblSearch.Tag = "F"
        Me.lblSearch.Text = "Search"
        Me.lblSearch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtSearch
        '
        Me.txtSearch.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearch.BackColor = System.Drawing.Color.White
        Me.txtSearch.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSearch.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSearch.Location = New System.Drawing.Point(21, 7)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(207, 18)
        Me.txtSearch.TabIndex = 3
        Me.txtSearch.Visible = False
        '
        'picSearchC
        '
        Me.picSearchC.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picSearchC.Location = New System.Drawing.Point(5, 0)
        Me.picSearchC.Name = "picSearchC"
        Me.picSearchC.Size = New System.Drawing.Size(264, 31)
        Me.picSearchC.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picSearchC.TabIndex = 6
        Me.picSearchC.TabStop = False
        '
        'lblSep
        '
        Me.lblSep.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.lblSep.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblSep.Location = New System.Drawing.Point(5, 61)
        Me.lblSep.Name = "lblSep"
        Me.lblSep.Size = New System.Drawing.Size(274, 1)
        Me.lblSep.TabIndex = 4
        '
        'mnuSelectUsers
        '
        Me.mnuSelectUsers.BackColor = System.Drawing.Color.White
        Me.mnuSelectUsers.DropShadowEnabled = False
        Me.mnuSelectUsers.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAllUsers})
        Me.mnuSelectUsers.Name = "mnuGroupChat"
        Me.mnuSelectUsers.Size = New System.Drawing.Size(154, 26)
        '
        'mnuAllUsers
        '
        Me.mnuAllUsers.BackColor = System.Drawing.Color.White
        Me.mnuAllUsers.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.mnuAllUsers.ForeColor = System.Drawing.Color.Black
        Me.mnuAllUsers.Name = "mnuAllUsers"
        Me.mnuAllUsers.Size = New System.Drawing.Size(153, 22)
        Me.mnuAllUsers.Text = "Select All Users"
        '
        'frmSelectUsers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 418)
        Me.Controls.Add(Me.lblSep)
        Me.Controls.Add(Me.pnlUsers)
        Me.Controls.Add(Me.pnlSearch)
        Me.Controls.Add(Me.PnlOk)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(284, 418)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(284, 418)
        Me.Name = "frmSelectUsers"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = ""
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.PnlOk, 0)
        Me.Controls.SetChildIndex(Me.pnlSearch, 0)
        Me.Controls.SetChildIndex(Me.pnlUsers, 0)
        Me.Controls.SetChildIndex(Me.lblSep, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.PnlOk.ResumeLayout(False)
        Me.PnlOk.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.pnlSearch.ResumeLayout(False)
        Me.pnlSearch.PerformLayout()
        CType(Me.picSearchL, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSearchR, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSearchC, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuSelectUsers.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PnlOk As Panel
    Friend WithEvents lblOk As System.Windows.Forms.Label
    Friend WithEvents ImageTree As System.Windows.Forms.ImageList
    Friend WithEvents StateImageList As System.Windows.Forms.ImageList
    Friend WithEvents pnlUsers As System.Windows.Forms.Panel
    Friend WithEvents lblCancel As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pnlSearch As System.Windows.Forms.Panel
    Friend WithEvents lblSearch As System.Windows.Forms.Label
    Friend WithEvents lblCloseSearch As System.Windows.Forms.Label
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents picSearchL As PictureBox
    Friend WithEvents picSearchC As PictureBox
    Friend WithEvents picSearchR As PictureBox
    Friend WithEvents lblSep As Label
    Friend WithEvents mnuSelectUsers As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAllUsers As System.Windows.Forms.ToolStripMenuItem
End Class
