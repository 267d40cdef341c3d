''' <summary>
''' Switches the control's background between two settable colors as the mouse moves: hover and
''' every mouse move apply MouseOverColor, and leaving applies MouseOutColor. MouseHover fires only
''' after the pointer rests, but MouseMove fires on every movement inside the control, so the hover
''' color appears at once. Both colors hold the default Color value until assigned.
''' </summary>
Public Class FlatLabel

    Private _MouseOverColor As Color
    <System.ComponentModel.Category("Appearance")> _
    Public Property MouseOverColor() As Color
        Get
            Return _MouseOverColor
        End Get
        Set(ByVal value As Color)
            _MouseOverColor = value
        End Set
    End Property

    Private _MouseOutColor As Color
    <System.ComponentModel.Category("Appearance")> _
    Public Property MouseOutColor() As Color
        Get
            Return _MouseOutColor
        End Get
        Set(ByVal value As Color)
            _MouseOutColor = value
        End Set
    End Property

    Private Sub FlatLabel_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseHover
        Me.BackColor = MouseOverColor
    End Sub

    Private Sub FlatLabel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        Me.BackColor = MouseOutColor
    End Sub

    Private Sub FlatLabel_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Me.BackColor = MouseOverColor
    End Sub
End Class
