<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectUsersNew
    Inherits SelectedUsersMaster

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSelectUsersNew))
        Me.PnlOk = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblCancel = New System.Windows.Forms.Label()
        Me.lblOk = New System.Windows.Forms.Label()
        Me.ImageTree = New System.Windows.Forms.ImageList(Me.components)
        Me.StateImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.lblSelectedUsers = New System.Windows.Forms.Label()
        Me.pnlSelectedUsers = New System.Windows.Forms.Panel()
        Me.lblUsersCount = New System.Windows.Forms.Label()
        Me.SearchUserBox = New BELREDOR.Common.UserSelectionTextBox()
        Me.pnlTitlebar.SuspendLayout()
        Me.PnlOk.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.pnlSelectedUsers.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTitle.Size = New System.Drawing.Size(373, 25)
        Me.lblTitle.Text = "Select Users - Output Messenger"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(413, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblMin.Visible = False
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(438, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblMax.Visible = False
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.OM_icon
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(463, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(5, 5)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlTitlebar.Size = New System.Drawing.Size(513, 25)
        '
        'PnlOk
        '
        Me.PnlOk.BackColor = System.Drawing.Color.WhiteSmoke
        Me.PnlOk.Controls.Add(Me.TableLayoutPanel1)
        Me.PnlOk.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PnlOk.Location = New System.Drawing.Point(5, 175)
        Me.PnlOk.Name = "PnlOk"
        Me.PnlOk.Size = New System.Drawing.Size(513, 38)
        Me.PnlOk.TabIndex = 1
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TableLayoutPanel1.Controls.Add(Me.lblCancel, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblOk, 0, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(400, 10)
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
        'lblSelectedUsers
        '
        Me.lblSelectedUsers.AutoEllipsis = True
        Me.lblSelectedUsers.BackColor = System.Drawing.Color.White
        Me.lblSelectedUsers.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblSelectedUsers.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.lblSelectedUsers.ForeColor = System.Drawing.Color.FromArgb(CType(CType(95, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.lblSelectedUsers.Location = New System.Drawing.Point(5, 30)
        Me.lblSelectedUsers.Name = "lblSelectedUsers"
        Me.lblSelectedUsers.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblSelectedUsers.Size = New System.Drawing.Size(513, 28)
        Me.lblSelectedUsers.TabIndex = 31
        Me.lblSelectedUsers.Text = "Users"
        Me.lblSelectedUsers.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlSelectedUsers
        '
        Me.pnlSelectedUsers.BackColor = System.Drawing.Color.White
        Me.pnlSelectedUsers.Controls.Add(Me.SearchUserBox)
        Me.pnlSelectedUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSelectedUsers.Location = New System.Drawing.Point(5, 58)
        Me.pnlSelectedUsers.Name = "pnlSelectedUsers"
        Me.pnlSelectedUsers.Padding = New System.Windows.Forms.Padding(9, 0, 8, 2)
        Me.pnlSelectedUsers.Size = New System.Drawing.Size(513, 117)
        Me.pnlSelectedUsers.TabIndex = 32
        '
        'lblUsersCount
        '
        Me.lblUsersCount.AutoSize = True
        Me.lblUsersCount.BackColor = System.Drawing.Color.White
        Me.lblUsersCount.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.lblUsersCount.Location = New System.Drawing.Point(59, 38)
        Me.lblUsersCount.Name = "lblUsersCount"
        Me.lblUsersCount.Size = New System.Drawing.Size(25, 13)
        Me.lblUsersCount.TabIndex = 33
        Me.lblUsersCount.Text = "(10)"
        '
        'SearchUserBox
        '
        Me.SearchUserBox.BackColor = System.Drawing.Color.White
        Me.SearchUserBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SearchUserBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SearchUserBox.Location = New System.Drawing.Point(9, 0)
        Me.SearchUserBox.Name = "SearchUserBox"
        Me.SearchUserBox.ParentControl = Me
        Me.SearchUserBox.ParentHeightIncreaseControl = Nothing
        Me.SearchUserBox.ParentXLocation = 0
        Me.SearchUserBox.Size = New System.Drawing.Size(496, 115)
        Me.SearchUserBox.TabIndex = 30
        Me.SearchUserBox.WaterMarkText = "Add User"
        '
        'frmSelectUsersNew
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(523, 218)
        Me.Controls.Add(Me.lblUsersCount)
        Me.Controls.Add(Me.pnlSelectedUsers)
        Me.Controls.Add(Me.lblSelectedUsers)
        Me.Controls.Add(Me.PnlOk)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(523, 511)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(284, 218)
        Me.Name = "frmSelectUsersNew"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = ""
        Me.Controls.SetChildIndex(Me.PnlOk, 0)
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.lblSelectedUsers, 0)
        Me.Controls.SetChildIndex(Me.pnlSelectedUsers, 0)
        Me.Controls.SetChildIndex(Me.lblUsersCount, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.PnlOk.ResumeLayout(False)
        Me.PnlOk.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.pnlSelectedUsers.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PnlOk As System.Windows.Forms.Panel
    Friend WithEvents lblOk As System.Windows.Forms.Label
    Friend WithEvents ImageTree As System.Windows.Forms.ImageList
    Friend WithEvents StateImageList As System.Windows.Forms.ImageList
    Friend WithEvents lblCancel As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents SearchUserBox As BELREDOR.Common.UserSelectionTextBox
    Friend WithEvents lblSelectedUsers As Label
    Friend WithEvents pnlSelectedUsers As Panel
    Friend WithEvents lblUsersCount As Label
End Class
