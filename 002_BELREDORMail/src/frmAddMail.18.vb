''' <summary>
''' The few members frmAddMail's pieces call that stand in no frmAddMail piece (its other missing
''' members are in frmMailCompose.7.vb and .5.2.vb, built as frmAddMail's pieces).
''' </summary>
Partial Public Class frmAddMail

    ''' <summary> True while CheckLength runs, so a nested call returns at once. </summary>
    Private _inCheckLength As Boolean

    Private Function GetOrgFileName(ByVal name As String) As String
        Return MailModule.GetOrgFileName(name)
    End Function

    ''' <summary> As frmMailCompose's: size the To/CC panels to their rows of chips, then the compose area. </summary>
    Private Sub UpdateToCcAutoScroll()
        Try
            frmMailCompose.ApplyRecipientScroll(FLPanelTo, pnlto)
            frmMailCompose.ApplyRecipientScroll(FLPanelCC, pnlCC)
            If IsMail() AndAlso pnlCompose.Visible Then
                pnlCompose.Height = GetComposeHeight(True)
            ElseIf IsAnnouncement() AndAlso pnlCompose.Visible Then
                pnlCompose.Height = GetComposeHeight(False)
                pnlTop.Height = pnlCompose.Height
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary> The scroll bars a list shows, read from its window style. </summary>
    Private NotInheritable Class ScrollbarDetecter
        Public Shared Function IsVerticalScrollBarVisible(ByVal ctl As Control) As Boolean
            Return (GetWindowLong(ctl.Handle.ToInt32, GWL_STYLE) And WS_VSCROLL) <> 0
        End Function
        Public Shared Function IsHorizontalScrollBarVisible(ByVal ctl As Control) As Boolean
            Return (GetWindowLong(ctl.Handle.ToInt32, GWL_STYLE) And WS_HSCROLL) <> 0
        End Function
    End Class

    ' The label shows "Reminder ..." notices as a rounded pill (as frmMailDisplay's).
    Private Sub lblnotifyRemind_Paint(sender As Object, e As PaintEventArgs) Handles lblnotifyRemind.Paint
        Dim lbl As Label = CType(sender, Label)
        If lbl.Tag Is Nothing OrElse Not lbl.Tag.ToString.Contains("Reminder") Then Return
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.Clear(lbl.Parent.BackColor)
        Using b As New SolidBrush(Color.FromArgb(200, lbl.BackColor))
            Common.GraphicsHelper.FillRoundedRectangle(e.Graphics, New Rectangle(0, 0, lbl.Width - 1, lbl.Height - 1), b, lbl.Height \ 2)
        End Using
        TextRenderer.DrawText(e.Graphics, lbl.Text, lbl.Font, lbl.ClientRectangle, lbl.ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub
End Class
