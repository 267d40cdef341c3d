Partial Public Class Separator : Inherits UserControl
    Public LineColor As Color = Drawing.Color.FromArgb(&HFFE5F0F8)
    Private Sub Separator_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try
            Using p As New Pen(LineColor, 1)
                e.Graphics.DrawLine(p, 0, Height - 1, Width, Height - 1)
            End Using
        Catch
        End Try
    End Sub
End Class
