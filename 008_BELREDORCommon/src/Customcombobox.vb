''' <summary>
''' After every WM_PAINT, lets the base combo box paint, then draws a 1-px rectangle in
''' Template.CONTROL_BG_COLOR over the control's outermost pixels.
''' </summary>
Public Class Customcombobox
    Inherits System.Windows.Forms.ComboBox

    Private Const WM_PAINT As Integer = &HF

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        MyBase.WndProc(m)

        If m.Msg = WM_PAINT Then
            Dim G As Graphics = Drawing.Graphics.FromHwnd(Handle)
            Dim Pen As Pen = New Pen(Template.CONTROL_BG_COLOR)
            Dim Brush As SolidBrush = New SolidBrush(Template.BACKGROUND_COLOR)

            G.DrawRectangle(Pen, 0, 0, Width - 1, Height - 1)
            Brush.Dispose()
            Pen.Dispose()
            G.Dispose()
        End If
    End Sub
End Class
