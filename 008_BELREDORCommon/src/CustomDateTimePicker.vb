''' <summary> A DateTimePicker whose background shows BackDisabledColor while it is disabled. </summary>
Public Class CustomDateTimePicker
    Inherits DateTimePicker

    Public Property BackDisabledColor As Color = SystemColors.Control

    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        MyBase.OnEnabledChanged(e)
        SetStyle(ControlStyles.UserPaint, Not Enabled)
        Invalidate()
    End Sub

    ''' <summary> Painted here only while disabled; enabled, the native control paints itself. </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Using b As New SolidBrush(BackDisabledColor)
            e.Graphics.FillRectangle(b, ClientRectangle)
        End Using
        TextRenderer.DrawText(e.Graphics, Text, Font, New Rectangle(2, 0, Width - 4, Height), SystemColors.GrayText, TextFormatFlags.VerticalCenter)
    End Sub

End Class
