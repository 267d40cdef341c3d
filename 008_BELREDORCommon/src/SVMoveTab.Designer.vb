<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SVMoveTab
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
        Me.lblDoubleArrow = New System.Windows.Forms.Label()
        Me.lblNewTabCount = New System.Windows.Forms.Label()
        Me.pnlContainer = New System.Windows.Forms.Panel()
        Me.tlpTabCount = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlContainer.SuspendLayout()
        Me.tlpTabCount.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblDoubleArrow
        '
        Me.lblDoubleArrow.BackColor = System.Drawing.Color.Chocolate
        Me.lblDoubleArrow.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDoubleArrow.Image = My.Resources.Resources.double_arrow_18b
        Me.lblDoubleArrow.Location = New System.Drawing.Point(4, 13)
        Me.lblDoubleArrow.Name = "lblDoubleArrow"
        Me.lblDoubleArrow.Padding = New System.Windows.Forms.Padding(2)
        Me.lblDoubleArrow.Size = New System.Drawing.Size(52, 26)
        Me.lblDoubleArrow.TabIndex = 0
        '
        'lblNewTabCount
        '
        Me.lblNewTabCount.AutoSize = True
        Me.lblNewTabCount.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(123, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblNewTabCount.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblNewTabCount.Font = New System.Drawing.Font("Segoe UI", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNewTabCount.ForeColor = System.Drawing.Color.Transparent
        Me.lblNewTabCount.Location = New System.Drawing.Point(1, 1)
        Me.lblNewTabCount.Margin = New System.Windows.Forms.Padding(0)
        Me.lblNewTabCount.Name = "lblNewTabCount"
        Me.lblNewTabCount.Padding = New System.Windows.Forms.Padding(0, 0, 1, 0)
        Me.lblNewTabCount.Size = New System.Drawing.Size(11, 12)
        Me.lblNewTabCount.TabIndex = 1
        Me.lblNewTabCount.Text = "1"
        Me.lblNewTabCount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlContainer
        '
        Me.pnlContainer.Controls.Add(Me.tlpTabCount)
        Me.pnlContainer.Controls.Add(Me.lblDoubleArrow)
        Me.pnlContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContainer.Location = New System.Drawing.Point(0, 0)
        Me.pnlContainer.Name = "pnlContainer"
        Me.pnlContainer.Padding = New System.Windows.Forms.Padding(4, 13, 4, 13)
        Me.pnlContainer.Size = New System.Drawing.Size(60, 52)
        Me.pnlContainer.TabIndex = 2
        '
        'tlpTabCount
        '
        Me.tlpTabCount.AutoSize = True
        Me.tlpTabCount.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpTabCount.BackColor = System.Drawing.Color.White
        Me.tlpTabCount.ColumnCount = 1
        Me.tlpTabCount.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpTabCount.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpTabCount.Controls.Add(Me.lblNewTabCount, 0, 0)
        Me.tlpTabCount.Location = New System.Drawing.Point(7, 19)
        Me.tlpTabCount.Name = "tlpTabCount"
        Me.tlpTabCount.Padding = New System.Windows.Forms.Padding(1)
        Me.tlpTabCount.RowCount = 1
        Me.tlpTabCount.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpTabCount.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpTabCount.Size = New System.Drawing.Size(13, 14)
        Me.tlpTabCount.TabIndex = 2
        '
        'SVMoveTab
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlContainer)
        Me.Name = "SVMoveTab"
        Me.Size = New System.Drawing.Size(60, 52)
        Me.pnlContainer.ResumeLayout(False)
        Me.pnlContainer.PerformLayout()
        Me.tlpTabCount.ResumeLayout(False)
        Me.tlpTabCount.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblDoubleArrow As System.Windows.Forms.Label
    Friend WithEvents lblNewTabCount As System.Windows.Forms.Label
    Friend WithEvents pnlContainer As System.Windows.Forms.Panel
    Friend WithEvents tlpTabCount As System.Windows.Forms.TableLayoutPanel

End Class
