Partial Class ProportionateResize
    Inherits BELREDOR.Plugin.frmBorder

#Region "Component Designer generated code"


    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        pnlTitlebar.SuspendLayout()
        SuspendLayout()
        '
        'lblTitle
        '
        lblTitle.ContainerForm = Me
        lblTitle.Size = New System.Drawing.Size(215, 38)
        '
        'lblOMicon
        '
        lblOMicon.Image = My.Resources.OM_icon
        '
        'ProportionateResize
        '
        AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        ClientSize = New System.Drawing.Size(426, 403)
        Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Name = "ProportionateResize"
        pnlTitlebar.ResumeLayout(False)
        ResumeLayout(False)

    End Sub

#End Region
End Class
