<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FlatRoundedTextBox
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
        Me.TBox = New System.Windows.Forms.TextBox()
        Me.TPanel = New System.Windows.Forms.Panel()
        Me.lblClose = New System.Windows.Forms.Label()
        Me.TPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'TBox
        '
        Me.TBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TBox.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBox.Location = New System.Drawing.Point(8, 5)
        Me.TBox.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.TBox.Name = "TBox"
        Me.TBox.Size = New System.Drawing.Size(308, 24)
        Me.TBox.TabIndex = 0
        Me.TBox.Text = "test"
        '
        'TPanel
        '
        Me.TPanel.BackColor = System.Drawing.Color.White
        Me.TPanel.Controls.Add(Me.TBox)
        Me.TPanel.Controls.Add(Me.lblClose)
        Me.TPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TPanel.Location = New System.Drawing.Point(0, 0)
        Me.TPanel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.TPanel.Name = "TPanel"
        Me.TPanel.Padding = New System.Windows.Forms.Padding(8, 5, 8, 5)
        Me.TPanel.Size = New System.Drawing.Size(344, 38)
        Me.TPanel.TabIndex = 1
        '
        'lblClose
        '
        Me.lblClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblClose.Image = My.Resources.Resources.closegc
        Me.lblClose.Location = New System.Drawing.Point(316, 5)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblClose.Name = "lblClose"
        Me.lblClose.Size = New System.Drawing.Size(20, 28)
        Me.lblClose.TabIndex = 1
        Me.lblClose.Visible = False
        '
        'FlatRoundedTextBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.TPanel)
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Name = "FlatRoundedTextBox"
        Me.Size = New System.Drawing.Size(344, 38)
        Me.TPanel.ResumeLayout(False)
        Me.TPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents TBox As System.Windows.Forms.TextBox
    Friend WithEvents TPanel As System.Windows.Forms.Panel
    Friend WithEvents lblClose As System.Windows.Forms.Label
End Class
