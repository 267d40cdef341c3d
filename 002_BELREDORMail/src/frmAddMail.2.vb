' Swaps each action control's icon to a blue variant while the pointer hovers and restores it on
' leave. A Tag of "A" makes the send control use announcement artwork. The auto-close panel draws
' a line only when the form is an announcement.
Imports BELREDOR.Common

Partial Class frmAddMail
    Inherits BELREDOR.Plugin.Details

    Private Sub lblSend_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblSend.MouseHover
        ' A Tag of "A" picks the announcement icon; any other Tag value gets the send icon.
        If Me.Tag = "A" Then
            lblSend.Image = My.Resources.announcement2_blue
        Else
            lblSend.Image = My.Resources.send5_blue
        End If
    End Sub

    Private Sub lblSend_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblSend.MouseLeave
        ' Must test Tag the same way as the hover handler, so leaving restores the same icon
        ' family.
        If Me.Tag = "A" Then
            lblSend.Image = My.Resources.announcement2
        Else
            lblSend.Image = My.Resources.send5
        End If
    End Sub

    Private Sub lnkSaveAttach_MouseHover(sender As System.Object, e As System.EventArgs) Handles lnkSaveAttach.MouseHover
        lnkSaveAttach.Image = My.Resources.save3_blue
    End Sub

    Private Sub lnkSaveAttach_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lnkSaveAttach.MouseLeave
        lnkSaveAttach.Image = My.Resources.save3
    End Sub


    Private Sub lblReply_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblReply.MouseHover
        lblReply.Image = My.Resources.reply3_blue_1_
    End Sub

    Private Sub lblReply_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblReply.MouseLeave
        lblReply.Image = My.Resources.reply3
    End Sub


    Private Sub pnlAutoClose_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlAutoClose.Paint
        ' Any exception raised while painting is logged through Func.LogData instead of leaving
        ' the Paint handler.
        Try
            If Me.IsAnnouncement Then DrawLine(pnlAutoClose, e)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
