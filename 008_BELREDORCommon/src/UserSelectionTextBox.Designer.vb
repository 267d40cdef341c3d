<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UserSelectionTextBox
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.pnltxtto = New System.Windows.Forms.Panel()
        Me.FLPUser = New System.Windows.Forms.FlowLayoutPanel()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.dgvUsers = New System.Windows.Forms.DataGridView()
        Me.pnltxtto.SuspendLayout()
        Me.FLPUser.SuspendLayout()
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnltxtto
        '
        Me.pnltxtto.BackColor = System.Drawing.Color.White
        Me.pnltxtto.Controls.Add(Me.FLPUser)
        Me.pnltxtto.Controls.Add(Me.dgvUsers)
        Me.pnltxtto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnltxtto.Location = New System.Drawing.Point(0, 0)
        Me.pnltxtto.Name = "pnltxtto"
        Me.pnltxtto.Size = New System.Drawing.Size(348, 29)
        Me.pnltxtto.TabIndex = 24
        '
        'FLPUser
        '
        Me.FLPUser.AutoScroll = True
        Me.FLPUser.AutoSize = True
        Me.FLPUser.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.FLPUser.BackColor = System.Drawing.Color.White
        Me.FLPUser.Controls.Add(Me.txtUser)
        Me.FLPUser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FLPUser.Location = New System.Drawing.Point(0, 0)
        Me.FLPUser.Name = "FLPUser"
        Me.FLPUser.Padding = New System.Windows.Forms.Padding(0, 0, 10, 0)
        Me.FLPUser.Size = New System.Drawing.Size(348, 29)
        Me.FLPUser.TabIndex = 11
        '
        'txtUser
        '
        Me.txtUser.BackColor = System.Drawing.Color.White
        Me.txtUser.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUser.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUser.Location = New System.Drawing.Point(3, 6)
        Me.txtUser.Margin = New System.Windows.Forms.Padding(3, 6, 3, 3)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(68, 18)
        Me.txtUser.TabIndex = 100
        Me.txtUser.Tag = ""
        '
        'dgvUsers
        '
        Me.dgvUsers.AllowUserToAddRows = False
        Me.dgvUsers.AllowUserToDeleteRows = False
        Me.dgvUsers.AllowUserToResizeColumns = False
        Me.dgvUsers.AllowUserToResizeRows = False
        Me.dgvUsers.BackgroundColor = System.Drawing.Color.White
        Me.dgvUsers.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvUsers.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvUsers.ColumnHeadersVisible = False
        Me.dgvUsers.GridColor = System.Drawing.Color.White
        Me.dgvUsers.Location = New System.Drawing.Point(299, 62)
        Me.dgvUsers.MultiSelect = False
        Me.dgvUsers.Name = "dgvUsers"
        Me.dgvUsers.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.dgvUsers.RowHeadersVisible = False
        Me.dgvUsers.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvUsers.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvUsers.ShowCellErrors = False
        Me.dgvUsers.ShowCellToolTips = False
        Me.dgvUsers.ShowEditingIcon = False
        Me.dgvUsers.ShowRowErrors = False
        Me.dgvUsers.Size = New System.Drawing.Size(122, 47)
        Me.dgvUsers.TabIndex = 29
        Me.dgvUsers.Visible = False
        '
        'UserSelectionTextBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.pnltxtto)
        Me.Name = "UserSelectionTextBox"
        Me.Size = New System.Drawing.Size(348, 29)
        Me.pnltxtto.ResumeLayout(False)
        Me.pnltxtto.PerformLayout()
        Me.FLPUser.ResumeLayout(False)
        Me.FLPUser.PerformLayout()
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnltxtto As System.Windows.Forms.Panel
    Friend WithEvents FLPUser As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents dgvUsers As System.Windows.Forms.DataGridView
    Public WithEvents txtUser As System.Windows.Forms.TextBox

End Class
