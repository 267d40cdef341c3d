Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StickyNotesColor
    Inherits System.Windows.Forms.Form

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
        Me.pnlcolor = New System.Windows.Forms.Panel()
        Me.lblNewNote = New System.Windows.Forms.Label()
        Me.lblwhite = New System.Windows.Forms.Label()
        Me.lblvoilet = New System.Windows.Forms.Label()
        Me.lblpink = New System.Windows.Forms.Label()
        Me.lblblue = New System.Windows.Forms.Label()
        Me.lblgreen = New System.Windows.Forms.Label()
        Me.lblyellow = New System.Windows.Forms.Label()
        Me.pnlcolor.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlcolor
        '
        Me.pnlcolor.BackColor = System.Drawing.Color.WhiteSmoke
        Me.pnlcolor.Controls.Add(Me.lblNewNote)
        Me.pnlcolor.Controls.Add(Me.lblwhite)
        Me.pnlcolor.Controls.Add(Me.lblvoilet)
        Me.pnlcolor.Controls.Add(Me.lblpink)
        Me.pnlcolor.Controls.Add(Me.lblblue)
        Me.pnlcolor.Controls.Add(Me.lblgreen)
        Me.pnlcolor.Controls.Add(Me.lblyellow)
        Me.pnlcolor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlcolor.Location = New System.Drawing.Point(0, 0)
        Me.pnlcolor.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlcolor.Name = "pnlcolor"
        Me.pnlcolor.Size = New System.Drawing.Size(110, 113)
        Me.pnlcolor.TabIndex = 3
        '
        'lblNewNote
        '
        Me.lblNewNote.BackColor = System.Drawing.Color.WhiteSmoke
        Me.lblNewNote.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblNewNote.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNewNote.ForeColor = System.Drawing.Color.Black
        Me.lblNewNote.Location = New System.Drawing.Point(6, 78)
        Me.lblNewNote.Name = "lblNewNote"
        Me.lblNewNote.Padding = New System.Windows.Forms.Padding(0, 5, 0, 5)
        Me.lblNewNote.Size = New System.Drawing.Size(98, 26)
        Me.lblNewNote.TabIndex = 6
        Me.lblNewNote.Text = "New Note..."
        '
        'lblwhite
        '
        Me.lblwhite.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(174, Byte), Integer), CType(CType(25, Byte), Integer))
        Me.lblwhite.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblwhite.Location = New System.Drawing.Point(74, 43)
        Me.lblwhite.Name = "lblwhite"
        Me.lblwhite.Padding = New System.Windows.Forms.Padding(1, 1, 2, 2)
        Me.lblwhite.Size = New System.Drawing.Size(26, 24)
        Me.lblwhite.TabIndex = 5
        '
        'lblvoilet
        '
        Me.lblvoilet.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(188, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.lblvoilet.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblvoilet.Location = New System.Drawing.Point(40, 43)
        Me.lblvoilet.Name = "lblvoilet"
        Me.lblvoilet.Size = New System.Drawing.Size(26, 24)
        Me.lblvoilet.TabIndex = 4
        '
        'lblpink
        '
        Me.lblpink.BackColor = System.Drawing.Color.FromArgb(CType(CType(244, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(203, Byte), Integer))
        Me.lblpink.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblpink.Location = New System.Drawing.Point(6, 43)
        Me.lblpink.Name = "lblpink"
        Me.lblpink.Size = New System.Drawing.Size(26, 24)
        Me.lblpink.TabIndex = 3
        '
        'lblblue
        '
        Me.lblblue.BackColor = System.Drawing.Color.FromArgb(CType(CType(175, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(236, Byte), Integer))
        Me.lblblue.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblblue.Location = New System.Drawing.Point(74, 10)
        Me.lblblue.Name = "lblblue"
        Me.lblblue.Size = New System.Drawing.Size(26, 24)
        Me.lblblue.TabIndex = 2
        '
        'lblgreen
        '
        Me.lblgreen.BackColor = System.Drawing.Color.FromArgb(CType(CType(196, Byte), Integer), CType(CType(226, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.lblgreen.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblgreen.Location = New System.Drawing.Point(40, 10)
        Me.lblgreen.Name = "lblgreen"
        Me.lblgreen.Size = New System.Drawing.Size(26, 24)
        Me.lblgreen.TabIndex = 1
        '
        'lblyellow
        '
        Me.lblyellow.BackColor = System.Drawing.Color.FromArgb(CType(CType(250, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(189, Byte), Integer))
        Me.lblyellow.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblyellow.Location = New System.Drawing.Point(6, 10)
        Me.lblyellow.Name = "lblyellow"
        Me.lblyellow.Size = New System.Drawing.Size(26, 24)
        Me.lblyellow.TabIndex = 0
        '
        'StickyNotesColor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(110, 113)
        Me.Controls.Add(Me.pnlcolor)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "StickyNotesColor"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "StickyNotesColor"
        Me.pnlcolor.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlcolor As System.Windows.Forms.Panel
    Friend WithEvents lblwhite As System.Windows.Forms.Label
    Friend WithEvents lblvoilet As System.Windows.Forms.Label
    Friend WithEvents lblpink As System.Windows.Forms.Label
    Friend WithEvents lblblue As System.Windows.Forms.Label
    Friend WithEvents lblgreen As System.Windows.Forms.Label
    Friend WithEvents lblyellow As System.Windows.Forms.Label
    Friend WithEvents lblNewNote As System.Windows.Forms.Label
End Class
