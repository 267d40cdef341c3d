' Swaps the send label's picture for a blue highlighted version while the mouse hovers over it and
' restores it on leave, using announcement icons when the form's Tag is "A" and send icons
' otherwise.
Imports BELREDOR
Imports OM.Controls
Imports OM.Structure
Imports OM.Controls.RichTextBoxProofing
Partial Public Class frmMailCompose
    Inherits BELREDOR.Plugin.Details
    Implements BELREDOR.Plugin.IMailForm

#Region "Form Styles"

#Region "Send Lable Pic Change"

    Private Sub lblSend_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSend.MouseHover
        ' Any Tag other than "A" falls through to the send images.
        If Tag = "A" Then
            lblSend.Image = My.Resources.announcement2_blue
        Else
            lblSend.Image = My.Resources.send5_blue
        End If
    End Sub
    ''' <summary>
    ''' This restores the plain image paired with the one hover chose, so both handlers must test
    ''' Tag the same way.
    ''' </summary>
    Private Sub lblSend_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSend.MouseLeave
        If Tag = "A" Then
            lblSend.Image = My.Resources.announcement2
        Else
            lblSend.Image = My.Resources.send5
        End If
    End Sub

#End Region


#End Region
End Class
