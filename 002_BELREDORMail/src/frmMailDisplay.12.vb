' Gives the save-attachment link and the reply label a hover highlight by showing a blue image
' while the pointer rests on each control and restoring the plain image when it leaves.
Partial Class frmMailDisplay
    Inherits BELREDOR.Plugin.Details

    ''' <summary>
    ''' MouseHover fires only after the pointer rests briefly on the control, so the blue image
    ''' appears after a short delay.
    ''' </summary>
    Private Sub lnkSaveAttach_MouseHover(sender As Object, e As System.EventArgs) Handles lnkSaveAttach.MouseHover
        lnkSaveAttach.Image = My.Resources.save3_blue
    End Sub

    ''' <summary>
    ''' Without this handler the blue image set on hover would stay after the pointer leaves.
    ''' </summary>
    Private Sub lnkSaveAttach_MouseLeave(sender As Object, e As System.EventArgs) Handles lnkSaveAttach.MouseLeave
        lnkSaveAttach.Image = My.Resources.save3
    End Sub

    Private Sub lblReply_MouseHover(sender As Object, e As System.EventArgs) Handles lblReply.MouseHover
        lblReply.Image = My.Resources.reply3_blue_1_
    End Sub

    Private Sub lblReply_MouseLeave(sender As Object, e As System.EventArgs) Handles lblReply.MouseLeave
        lblReply.Image = My.Resources.reply3
    End Sub
End Class
