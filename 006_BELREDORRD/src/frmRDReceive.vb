''' <summary>The window that shows a remote desktop; labelmax is "Max" while it is maximised, when frmRDResize
''' neither moves nor resizes it.</summary>
Public Class frmRDReceive
    Inherits frmRDResize

    Public Shared labelmax As String = String.Empty

    Private Sub frmRDReceive_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        labelmax = If(WindowState = FormWindowState.Maximized, "Max", String.Empty)
    End Sub
End Class
