Imports BELREDOR.Common.Func
Imports BELREDOR.Common.Modcommon
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports System.IO

Partial Public Class frmMail
    Inherits BELREDOR.Plugin.List

    ''' <summary>
    ''' Change the unread mail count when the unread mail is opened
    ''' </summary>
    ''' <param name="msgid"></param>
    ''' <remarks></remarks>
    Public Sub ChangeUnreadMail(ByVal msgid As String)

        'get the row containing the unread mail
        Dim rowindex As Integer = -1
        Try
            ' The first column's Tag holds the message id; rowindex stays -1 when no inbox row has
            ' it.
            Dim dgvRow = (From dgvr As DataGridViewRow In dgvMailInbox.Rows
                          Where dgvr.Cells(0).Tag = msgid).FirstOrDefault()
            If dgvRow IsNot Nothing Then
                rowindex = dgvRow.Index
            End If


            'update changes to the bold variable inside the unread mail
            If Not String.IsNullOrEmpty(_unreadmail) AndAlso rowindex > -1 Then
                ' _unreadmail is a list of ids each followed by ";"; only the whole entry "id;" is
                ' taken out, so "12;2;" becomes "12;" after opening 2.
                _unreadmail = Mid(Replace(";" & _unreadmail, ";" & dgvMailInbox(0, rowindex).Tag & ";", ";"), 2)
                OMLOGDB.UpdateReadMail(CType(dgvMailInbox.Item(0, rowindex), BELREDOR.Common.MailTextAndImageCell).tablename, dgvMailInbox(0, rowindex).Tag)
            End If

            Dim Font As Font = New Font("Microsoft Sans Serif", 8, FontStyle.Regular)

            ' The Mail alert icon and tray icon remain only while at least one id is left in the
            ' unread list.
            If String.IsNullOrEmpty(_unreadmail) Then
                RemoveAlertIcon("Mail") : RemoveSystemTrayIcon()
            End If
            If dgvMailInbox.Rows.Count > 0 Then
                CType(dgvMailInbox.Item(0, rowindex), BELREDOR.Common.MailTextAndImageCell).mbold = False
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuSelectAll_Click(sender As System.Object, e As System.EventArgs) Handles mnuSelectAll.Click
        ' The menu text itself is the toggle state, compared against the translated text, so both
        ' labels must go through ChangeLanguageForText.
        If mnuSelectAll.Text = ChangeLanguageForText("Select All") Then
            mnuSelectAll.Text = ChangeLanguageForText("Unselect All")
            ' The grid choice follows visibility: Sent first, then the filter results, then the
            ' inbox, the same order as view and delete.
            If dgvMailSent.Visible = True Then
                dgvMailSent.SelectAll()
                SelectAllMails(dgvMailSent)
            ElseIf dgvFilterMail.Visible = True Then
                dgvFilterMail.SelectAll()
                SelectAllMails(dgvFilterMail)
            Else
                dgvMailInbox.SelectAll()
                SelectAllMails(dgvMailInbox)
            End If
        Else
            mnuSelectAll.Text = ChangeLanguageForText("Select All")
            If dgvMailSent.Visible = True Then
                dgvMailSent.ClearSelection()
                UnSelectAllMails(dgvMailSent)
            ElseIf dgvFilterMail.Visible = True Then
                dgvFilterMail.ClearSelection()
                UnSelectAllMails(dgvFilterMail)
            Else
                dgvMailInbox.ClearSelection()
                UnSelectAllMails(dgvMailInbox)
            End If
        End If
    End Sub

    Private Sub mnuNewMail_Click(sender As System.Object, e As System.EventArgs) Handles mnuNewMail.Click
        Try
            Dim key As String = "NewMail"
            ' Only one compose window exists, under the key "NewMail"; a second request brings the
            ' existing one to the front.
            If _host.MailCollection.ContainsKey(key) Then
                SetDetailActiveWindow(key)
            Else
                Dim frm As New frmMailCompose
                ShowDetailScreen(frm, False)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ViewMail()
        If dgvMailSent.Visible = True Then
            ClickMailToView(dgvMailSent.CurrentRow.Index, dgvMailSent, False, False, False, False, False)
        ElseIf dgvFilterMail.Visible = True Then
            ClickMailToView(dgvFilterMail.CurrentRow.Index, dgvFilterMail, False, False, False, False, False)
        Else
            ClickMailToView(dgvMailInbox.CurrentRow.Index, dgvMailInbox, False, False, False, False, False)
        End If
    End Sub

    Private Function GetMailPath() As String
        Dim path As String
        ' In the filter view the folder depends on the label text, which ShowMailsSent and
        ' ShowMailInbox set to "Sent" or "Inbox".
        If lblMailSent.Text = ChangeLanguageForText("Sent") Then
            path = _mailSentPath
        Else
            path = _mailInboxPath
        End If
        Return path
    End Function

    Private Sub lblViewMail_Click(sender As System.Object, e As System.EventArgs)
    End Sub

    Private Sub DeleteMail()
        If dgvMailSent.Visible = True Then
            DeleteMail(dgvMailSent, _mailSentPath)
        ElseIf dgvFilterMail.Visible = True Then
            DeleteMail(dgvFilterMail, GetMailPath())
        Else
            DeleteMail(dgvMailInbox, _mailInboxPath)
        End If
    End Sub

    Private Sub lblDeleteMail_Click(sender As System.Object, e As System.EventArgs) Handles lblDeleteMail.Click
        DeleteMail()
    End Sub

    Private Sub DeleteUnreadMail(ByVal j As Integer)
        Try
            ' Nothing to do without an unread list or with an empty inbox; this also keeps the
            ' index j from being read on an empty grid.
            If _unreadmail Is Nothing OrElse dgvMailInbox.Rows.Count = 0 Then
                Return
            End If

            ' Only mails still listed as unread change the read flag, the host count and the
            ' icons.
            If _unreadmail.Contains(dgvMailInbox(0, j).Tag & ";") Then
                _unreadmail = Mid(Replace(";" & _unreadmail, ";" & dgvMailInbox(0, j).Tag & ";", ";"), 2)
                OMLOGDB.UpdateReadMail(CType(dgvMailInbox.Item(0, j), BELREDOR.Common.MailTextAndImageCell).tablename, dgvMailInbox(0, j).Tag)
                Dim Font As Font = New Font("Microsoft Sans Serif", 8, FontStyle.Regular)
                _host.ChangeUnreadMailCount()
                ' Icons go away once the last unread id has been removed.
                If _unreadmail IsNot Nothing AndAlso _unreadmail = "" Then RemoveAlertIcon("Mail") : RemoveSystemTrayIcon()
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub DeleteMail(ByVal dgv As System.Windows.Forms.DataGridView, ByVal path As String)
        Dim files() As String

        Try
            If dgv.SelectedRows.Count < 1 Then
                Exit Sub
            End If
            If MessageBox.Show(ChangeLanguageForText("Are you sure to delete the selected item(s)?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                ' First pass handles highlighted rows; the second pass below handles rows ticked
                ' through the cell checkbox, so a mail can be reached by either route.
                For Each dgvr As DataGridViewRow In dgv.SelectedRows
                    ' Attachments are deleted only outside the Sent view; sent mails keep their
                    ' files and only their record and row are removed.
                    If Not CType(dgv.Item(0, dgvr.Index), BELREDOR.Common.MailTextAndImageCell).file.Trim.Equals("") AndAlso Not lblMailSent.Text.Equals(ChangeLanguageForText("Sent")) Then
                        files = CType(dgv.Item(0, dgvr.Index), BELREDOR.Common.MailTextAndImageCell).file.Split(";")
                        Try
                            ' Example: a file value of "a.jpg;b.pdf;" splits into three parts, and
                            ' UBound is 2, so only indices 0 and 1 are visited.
                            For j As Integer = 0 To UBound(files) - 1 'Because the file always end with ";", so a blank file will be retrieved from the array
                                If Not files(j).Trim.Equals("") Then
                                    DeleteFile(System.IO.Path.Combine(path, files(j)))
                                End If
                            Next
                        Catch exs As Exception
                            Common.Func.LogData(exs)
                        End Try
                    End If
                    ' The record is removed through the cell's tablename and the row Tag, which is
                    ' the message id used in every window key.
                    OMLOGDB.DeleteMail(CType(dgv.Item(0, dgvr.Index), BELREDOR.Common.MailTextAndImageCell).tablename, dgv(0, dgvr.Index).Tag)

                    ' Open detail windows are keyed "M_" plus the message id; a deleted mail must
                    ' not leave its window open.
                    Dim towindow As Object = _host.MailCollection()(String.Format("M_{0}", dgv(0, dgvr.Index).Tag))
                    If Not towindow Is Nothing Then
                        towindow.Close()
                    End If

                    'I've seen cases in which the detail mail remains open even if the mail is deleted from partners
                    _host.CloseTab(String.Format("M_{0}", dgv(0, dgvr.Index).Tag), False)

                    ' In the filter view the row also has to be removed from the underlying Sent
                    ' or Inbox grid, found by matching Tag, so both lists stay in step.
                    If dgvFilterMail.Visible Then 'This if statement will check if the deleted message still is included in the search result, before removing the window from the collection
                        If lblMailSent.Text = ChangeLanguageForText("Sent") Then
                            For j As Integer = dgvMailSent.Rows.Count - 1 To 0 Step -1
                                If dgv(0, dgvr.Index).Tag.Equals(dgvMailSent(0, j).Tag) Then
                                    dgvMailSent.Rows.RemoveAt(j)
                                    Exit For
                                End If
                            Next
                        Else

                            For j As Integer = dgvMailInbox.Rows.Count - 1 To 0 Step -1
                                If dgv(0, dgvr.Index).Tag.Equals(dgvMailInbox(0, j).Tag) Then
                                    ' Must run before RemoveAt because DeleteUnreadMail reads the
                                    ' inbox row at index j to find its Tag.
                                    DeleteUnreadMail(j)
                                    dgvMailInbox.Rows.RemoveAt(j)
                                    Exit For
                                End If
                            Next
                        End If

                    Else
                        ' Called before the row is removed, for the same reason: it reads the Tag
                        ' at this index.
                        DeleteUnreadMail(dgvr.Index)
                        dgv.Rows.RemoveAt(dgvr.Index)
                    End If

                    ' Cleared after every deleted row, so the flag set by the filter-view delete
                    ' menu lasts for one row only.
                    _delete = False
                    HideFilterMails()
                Next

                ' Walks backwards so RemoveAt does not shift rows not yet visited. Example: with
                ' rows 1 and 3 ticked, removing 3 first leaves row 1 at index 1.
                For i As Integer = dgv.Rows.Count - 1 To 0 Step -1
                    If CType(dgv(0, i), BELREDOR.Common.MailTextAndImageCell).checked Then
                        If Not CType(dgv.Item(0, i), BELREDOR.Common.MailTextAndImageCell).file.Trim.Equals("") AndAlso Not lblMailSent.Text.Equals(ChangeLanguageForText("Sent")) Then
                            files = CType(dgv.Item(0, i), BELREDOR.Common.MailTextAndImageCell).file.Split(";")
                            For j As Integer = 0 To UBound(files) - 1 'Because the file always end with ";", so a blank file will be retrieved from the array
                                If Not files(j).Trim.Equals("") Then
                                    DeleteFile(path & "\" & files(j))
                                End If
                            Next
                        End If
                        OMLOGDB.DeleteMail(CType(dgv.Item(0, i), BELREDOR.Common.MailTextAndImageCell).tablename, dgv(0, i).Tag)
                        _host.CloseTab(String.Format("M_{0}", dgv(0, i).Tag), False)

                        If dgvFilterMail.Visible Then 'This if statement will check if the deleted message still is included in the search result, before removing the window from the collection
                            If lblMailSent.Text = ChangeLanguageForText("Sent") Then
                                For j As Integer = dgvMailSent.Rows.Count - 1 To 0 Step -1
                                    If dgv(0, i).Tag.Equals(dgvMailSent(0, j).Tag) Then
                                        dgvMailSent.Rows.RemoveAt(j)
                                        Exit For
                                    End If
                                Next
                            Else
                                For j As Integer = dgvMailInbox.Rows.Count - 1 To 0 Step -1
                                    If dgv(0, i).Tag.Equals(dgvMailInbox(0, j).Tag) Then
                                        DeleteUnreadMail(j)
                                        dgvMailInbox.Rows.RemoveAt(j)
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            dgv.Rows.RemoveAt(i)
                        End If

                        _delete = False
                        HideFilterMails()
                    End If
                Next

            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ShowMailsSent()
        Try
            If IsFilterVisible() Then HideSearchBox()
            dgvMailInbox.Visible = False
            dgvMailSent.Visible = True
            dgvMailSent.BringToFront()
            dgvMailSent.Focus()
            ' Raised after the grid so the label stays on top of it.
            lblHideScrollbar.BringToFront()
            CheckMouseInsideGrid()
            lblMailSent.Text = ChangeLanguageForText("Sent")
            mnuInbox.Checked = False
            ' Shared, so IsMailSent reports the last chosen folder across every instance of this
            ' form.
            _mailsent = True
            dgvMailSent.ClearSelection()
            ' Selection was just cleared, so the toggle goes back to "Select All" to match.
            If mnuSelectAll.Text = ChangeLanguageForText("Unselect All") Then mnuSelectAll.Text = ChangeLanguageForText("Select All")
            ' Sent mails are loaded once on first display; later switches reuse the rows already
            ' in the grid.
            If Not _sentLoaded Then
                dgvMailSent.Rows.Clear()
                LoadMails(_sentMonthCount, 0, "")
                _sentLoaded = True
            End If
            SelectRow()

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function IsMailSent() As Boolean
        Return _mailsent
    End Function

    Private Sub ShowMailInbox()
        Try
            If IsFilterVisible() Then HideSearchBox()

            If mnuSelectAll.Text = ChangeLanguageForText("Unselect All") Then mnuSelectAll.Text = ChangeLanguageForText("Select All")
            _mailsent = False
            dgvMailSent.Visible = False
            dgvMailInbox.Visible = True
            dgvMailInbox.BringToFront()
            dgvMailInbox.Focus()
            lblHideScrollbar.BringToFront()
            CheckMouseInsideGrid()
            lblMailSent.Text = ChangeLanguageForText("Inbox")
            mnuSent.Checked = False
            dgvMailInbox.ClearSelection()
            SelectRow()

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuDeleteMail_Click(sender As System.Object, e As System.EventArgs) Handles mnuDeleteMail.Click
        Try
            If dgvMailSent.Visible = True Then
                DeleteMail(dgvMailSent, _mailSentPath)
            ElseIf dgvFilterMail.Visible = True Then
                ' Set only for the filter view; DeleteMail clears it again after each row.
                _delete = True
                DeleteMail(dgvFilterMail, GetMailPath())
            Else
                DeleteMail(dgvMailInbox, _mailInboxPath)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuViewMail_Click(sender As System.Object, e As System.EventArgs) Handles mnuViewMail.Click
        Try
            If dgvMailSent.Visible Then
                ' Opens the row stored in _rowindex rather than the current row used by ViewMail.
                ClickMailToView(_rowindex, dgvMailSent, False, False, False, False, False)
            ElseIf dgvFilterMail.Visible Then
                ClickMailToView(_rowindex, dgvFilterMail, False, False, False, False, False)
            Else
                ClickMailToView(_rowindex, dgvMailInbox, False, False, False, False, False)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblAddMail_Click(sender As System.Object, e As System.EventArgs) Handles lblAddMail.Click
        AddMail()
    End Sub

    Private Sub mnuInbox_Click(sender As System.Object, e As System.EventArgs) Handles mnuInbox.Click
        ShowMailInbox()
    End Sub

    Private Sub mnuSent_Click(sender As System.Object, e As System.EventArgs) Handles mnuSent.Click
        ShowMailsSent()
    End Sub

    Private Sub lblMailSent_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles lblMailSent.MouseDown
        mnuInboxMail.Show(lblMailSent, lblMailSent.DropDownOrigin)
    End Sub

    Private Sub lblMailSent_TextChanged(sender As System.Object, e As System.EventArgs) Handles lblMailSent.TextChanged
        Try
            If pnlMailbtn Is Nothing Then
                Exit Sub
            Else
                ' The button panel width follows the label so it fits the translated folder name.
                pnlMailbtn.Width = lblMailSent.GetPreferredWidth()
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub SelectAllMails(ByVal dgv As System.Windows.Forms.DataGridView)
        Try
            opacitydeletemail = True
            ' Full opacity marks the delete icon active once mails are ticked; UnSelectAllMails
            ' dims it to 0.5.
            lblDeleteMail.Image = ChangeOpacity(My.Resources.delete2, 1)
            For Each dgr As DataGridViewRow In dgv.Rows
                CType(dgv.Item(0, dgr.Index), BELREDOR.Common.MailTextAndImageCell).checked = True
            Next
            dgv.Refresh()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub UnSelectAllMails(ByVal dgv As System.Windows.Forms.DataGridView)
        Try
            opacitydeletemail = False
            lblDeleteMail.Image = ChangeOpacity(My.Resources.delete2, 0.5)

            For Each dgr As DataGridViewRow In dgv.Rows
                CType(dgv.Item(0, dgr.Index), BELREDOR.Common.MailTextAndImageCell).checked = False
            Next
            dgv.Refresh()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub dgvMails_CellMouseClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvMailSent.CellMouseClick
        sentcellmouseclick(e.RowIndex)
    End Sub

    Private Sub sentcellmouseclick(ByVal rowindex As Integer, Optional ByVal newtab As Boolean = False)
        Try
            ' A click inside the cell's checkbox area, tested against the last stored mouse point,
            ' toggles the tick.
            If CType(dgvMailSent(0, rowindex), BELREDOR.Common.MailTextAndImageCell)._closerect.Contains(_point) Then
                CType(dgvMailSent(0, rowindex), BELREDOR.Common.MailTextAndImageCell).checked = Not CType(dgvMailSent(0, rowindex), BELREDOR.Common.MailTextAndImageCell).checked
                dgvMailSent.Refresh()
            End If

            ' Ctrl-click only ticks the mail and does not open it.
            If Control.ModifierKeys = Keys.Control Then
                CType(dgvMailSent(0, rowindex), BELREDOR.Common.MailTextAndImageCell).checked = True
            Else

                ' A click on the filter grid sets this flag; the next click handled here is
                ' swallowed once instead of opening a mail.
                If filtermail Then
                    filtermail = False
                    Exit Sub
                End If
                ClickMailToView(rowindex, dgvMailSent, newtab, False, False, False, False)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles both single and double clicks, so a double click opens the mail twice through
    ''' ClickMailToView.
    ''' </summary>
    Private Sub dgvFilterMail_CellMouseClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvFilterMail.CellMouseClick, dgvFilterMail.CellMouseDoubleClick
        Try
            Dim tablename As String = dgvFilterMail(0, e.RowIndex).Tag
            If CType(dgvFilterMail(0, e.RowIndex), BELREDOR.Common.MailTextAndImageCell)._closerect.Contains(_point) Then
                CType(dgvFilterMail(0, e.RowIndex), BELREDOR.Common.MailTextAndImageCell).checked = Not CType(dgvFilterMail(0, e.RowIndex), BELREDOR.Common.MailTextAndImageCell).checked
                opacitydeletemail = True
                lblDeleteMail.Image = ChangeOpacity(My.Resources.delete2, 1)
                dgvFilterMail.Refresh()
            End If
            ClickMailToView(e.RowIndex, dgvFilterMail, False, False, False, False, False)
            filtermail = True
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub dgvMails_CellMouseEnter(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvMailSent.CellMouseEnter
        ' mrow marks the hovered row; only this cell is invalidated to redraw the highlight.
        CType(dgvMailSent(0, e.RowIndex), BELREDOR.Common.MailTextAndImageCell).mrow = True
        dgvMailSent.InvalidateCell(CType(dgvMailSent(0, e.RowIndex), BELREDOR.Common.MailTextAndImageCell))
    End Sub

    Private Sub dgvFilterMail_CellMouseEnter(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvFilterMail.CellMouseEnter
        CType(dgvFilterMail(0, e.RowIndex), BELREDOR.Common.MailTextAndImageCell).mrow = True
        dgvFilterMail.InvalidateCell(CType(dgvFilterMail(0, e.RowIndex), BELREDOR.Common.MailTextAndImageCell))
    End Sub

    Private Sub dgvMails_CellMouseLeave(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvMailSent.CellMouseLeave
        CType(dgvMailSent(0, e.RowIndex), BELREDOR.Common.MailTextAndImageCell).mrow = False
        dgvMailSent.InvalidateCell(CType(dgvMailSent(0, e.RowIndex), BELREDOR.Common.MailTextAndImageCell))
    End Sub

    Private Sub dgvFilterMail_CellMouseLeave(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvFilterMail.CellMouseLeave
        CType(dgvFilterMail(0, e.RowIndex), BELREDOR.Common.MailTextAndImageCell).mrow = False
        dgvFilterMail.InvalidateCell(CType(dgvFilterMail(0, e.RowIndex), BELREDOR.Common.MailTextAndImageCell))
    End Sub

    Private Sub dgvMails_CellPainting(sender As System.Object, e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgvMailSent.CellPainting
        ' Content foreground is left out of the parts painted here, and RenderCellText draws the
        ' text instead.
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
        RenderCellText(e, dgvMailSent)
        ' Handled stops the grid from painting the cell again over the custom text.
        e.Handled = True
    End Sub

    Private Sub dgvFilterMail_CellPainting(sender As System.Object, e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgvFilterMail.CellPainting
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
        RenderCellText(e, dgvFilterMail)
        e.Handled = True
    End Sub

End Class
