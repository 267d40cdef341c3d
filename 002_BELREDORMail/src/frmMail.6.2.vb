' Keyboard and mouse handling for the sent-mail grid and the filtered-mail grid, with a row click
' on the inbox grid passed on to CellMouseClick. Key handlers run global shortcuts through _host
' and PLUGIN_HOST, start a search from letter keys, and move the highlight by hand by clearing and
' setting each cell's Selected and mrow flags. Right-button presses hit-test a row, select it, and
' open mnuMail with the per-mail items shown or hidden. Any exception in a handler is passed to
' Common.Func.LogData, so a bad row index is logged rather than raised.
Imports BELREDOR.DBClass
Imports System.Data.SqlClient
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports BELREDOR.Common.Modcommon
Imports BELREDOR.OMDB.Modcommon
Imports BELREDOR.File.Modcommon
Imports BELREDOR.Common.FileWork
Imports BELREDOR.Packet
Imports BELREDOR.User

Partial Public Class frmMail
    Inherits BELREDOR.Plugin.List

    ''' <summary>
    ''' Handles dgvMailSent. Alt+N is checked first, so it adds a mail whatever else is held. Keys
    ''' that don't match a case fall through and reach the grid's default handling.
    ''' </summary>
    Private Sub dgvMails_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgvMailSent.KeyDown
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.N
                        AddMail()
                        e.SuppressKeyPress = True
                        Exit Sub
                End Select
            End If

            ' Control shortcuts apply only when Alt is not held. With no Control, or with Control
            ' and Alt together, the plain-key block below runs instead.
            If e.Control And Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.U
                        _host.ShowUserList()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.I
                        _host.ShowPluginInformation()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.S
                        _host.ShowSettings()
                        e.SuppressKeyPress = True
                        Exit Sub
                    ' Ctrl+M does nothing by itself and does not suppress the key. It records the
                    ' key and time so that a following Ctrl+N can be read as a two-key chord.
                    Case Keys.M
                        _parentPluginKey = Keys.M
                        _parentPluginKeyTime = Now
                        Exit Sub
                    Case Keys.P
                        PLUGIN_HOST.ChangeReportListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.D
                        PLUGIN_HOST.ChangeDeskListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.E
                        PLUGIN_HOST.ChangeDriveListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.W
                        PLUGIN_HOST.ChangeWallListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.R
                        PLUGIN_HOST.ChangeReminderListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.T
                        PLUGIN_HOST.ChangeTaskListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    ' Ctrl+N within 600 ms of Ctrl+M adds a mail, otherwise it opens the notes
                    ' tab. For example, Ctrl+M at t and Ctrl+N at t+400 ms gives 400 < 600, so
                    ' AddMail runs; at t+700 ms the notes tab opens. The chord path leaves
                    ' SuppressKeyPress unset.
                    Case Keys.N
                        Dim h As TimeSpan
                        h = Now - _parentPluginKeyTime
                        If h.TotalMilliseconds < 600 AndAlso
                            _parentPluginKey = Keys.M Then
                            AddMail()
                        Else
                            PLUGIN_HOST.ChangeNotesListTab()
                            e.SuppressKeyPress = True
                        End If
                        Exit Sub
                End Select
            Else
                Select Case e.KeyCode
                    Case Keys.Delete
                        DeleteMail(dgvMailSent, _mailSentPath)
                        e.SuppressKeyPress = True
                        Exit Sub

                    ' A search panel at least 40 pixels high counts as open. The letter is
                    ' lowercased into the box with the caret at the end, while OnSearchMails
                    ' receives ChrW(KeyCode), which is uppercase because Keys.A to Keys.Z equal
                    ' the codes of "A" to "Z". A closed panel is opened by the host with the
                    ' letter instead.
                    Case Keys.A To Keys.Z
                        If pnlSearchMail.Height >= 40 Then
                            Dim l_KeyPressed As String
                            l_KeyPressed = ChrW(e.KeyCode)
                            txtSearch.TBox.Text = l_KeyPressed.ToLower
                            txtSearch.TBox.SelectionStart = Len(txtSearch.TBox.Text)
                            txtSearch.TBox.SelectionLength = 0
                            OnSearchMails(ChrW(e.KeyCode))
                        Else
                            _host.ShowSearchBox(ChrW(e.KeyCode))
                        End If
                        Exit Sub

                    Case Keys.Enter
                        ' Opens the mail on the grid's current row, with every flag False, and
                        ' then closes the search box.
                        ClickMailToView(dgvMailSent.CurrentRow.Index, dgvMailSent, False, False, False, False, False)
                        HideSearchBox()
                        Exit Sub
                    Case Keys.Up
                        ' sender is typed Object, so these row and cell calls are late-bound and
                        ' resolve at run time against the grid's Item indexer and the cell's mrow
                        ' member. Grids with two rows or fewer ignore the arrow key.
                        If sender.Rows.Count <= 2 Then Exit Sub
                        ' On the first row there is nothing above, so the key is ignored.
                        If sender.CurrentRow.Index - 1 < 0 Then Exit Sub
                        Dim l_CurrentRowIndex As Integer
                        l_CurrentRowIndex = sender.CurrentRow.Index
                        ' The old cell is unmarked before the new one is marked, so only one row
                        ' shows as highlighted.
                        sender(0, l_CurrentRowIndex).Selected = False
                        sender(0, l_CurrentRowIndex).mrow = False
                        If sender.CurrentRow.Index - 1 >= 0 Then
                            sender(0, sender.CurrentRow.Index - 1).mrow = True
                            sender(0, sender.CurrentRow.Index - 1).Selected = True
                            With DirectCast(sender, DataGridView)
                                ' CurrentCell is moved last because each line above reads
                                ' CurrentRow.Index again. Moving it earlier would shift the index,
                                ' and the flags would land on the wrong row.
                                .CurrentCell = .Item(0, CInt(sender.CurrentRow.Index - 1))
                            End With
                        End If
                        sender.Focus()
                        ' Suppressing the key stops the grid's own arrow handling, so the row is
                        ' not moved a second time.
                        e.SuppressKeyPress = True
                        Exit Sub


                    Case Keys.Down
                        If sender.Rows.Count <= 2 Then Exit Sub
                        ' The last row has nothing below it. For example, with 5 rows and the
                        ' current index at 4, 4 + 1 >= 5 exits.
                        If sender.CurrentRow.Index + 1 >= sender.Rows.Count Then Exit Sub
                        Dim l_CurrentRowIndex As Integer
                        l_CurrentRowIndex = sender.CurrentRow.Index
                        sender(0, l_CurrentRowIndex).Selected = False
                        sender(0, l_CurrentRowIndex).mrow = False
                        sender(0, sender.CurrentRow.Index + 1).mrow = True
                        sender(0, sender.CurrentRow.Index + 1).Selected = True
                        With DirectCast(sender, DataGridView)
                            .CurrentCell = .Item(0, CInt(sender.CurrentRow.Index + 1))
                        End With
                        sender.Focus()
                        e.SuppressKeyPress = True
                        Exit Sub
                End Select
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub dgvMails_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgvMailSent.MouseClick
        ' Stores the click position in _point for use by other code in the class.
        _point = New Point(e.Location.X, e.Location.Y)
    End Sub


    ''' <summary>
    ''' Handles dgvFilterMail and mirrors the sent-grid handler, but with no Control shortcuts:
    ''' every key, with or without modifiers, goes through the single Select below.
    ''' </summary>
    Private Sub dgvFilterMail_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgvFilterMail.KeyDown
        Try

            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.N
                        AddMail()
                        e.SuppressKeyPress = True
                        Exit Sub
                End Select
            End If

            Select Case e.KeyCode
                Case Keys.Escape
                    ' Escape hides the search box through the host.
                    _host.HideSearchBox()
                    e.SuppressKeyPress = True
                    Exit Sub

                Case Keys.Delete
                    ' Deletion here uses the path from GetMailPath rather than _mailSentPath.
                    DeleteMail(dgvFilterMail, GetMailPath)
                    e.SuppressKeyPress = True
                Case Keys.A To Keys.Z
                    If pnlSearchMail.Height >= 40 Then
                        Dim l_KeyPressed As String
                        l_KeyPressed = ChrW(e.KeyCode)
                        txtSearch.TBox.Text = l_KeyPressed.ToLower
                        txtSearch.TBox.SelectionStart = Len(txtSearch.TBox.Text)
                        txtSearch.TBox.SelectionLength = 0
                        OnSearchMails(ChrW(e.KeyCode))
                    Else
                        _host.ShowSearchBox(ChrW(e.KeyCode))
                    End If
                    Exit Sub

                Case Keys.Enter
                    ' The row opened comes from SelectedRows(0), not CurrentRow. With no selected
                    ' row the index throws, and the Catch logs it. Unlike the sent grid, the
                    ' search box is not hidden afterwards.
                    Dim tag As String = dgvFilterMail.Item(0, dgvFilterMail.SelectedRows(0).Index).Tag
                    ClickMailToView(dgvFilterMail.SelectedRows(0).Index, dgvFilterMail, False, False, False, False, False)
                    Exit Sub
                Case Keys.Up
                    ' Same two guards as the sent grid: two rows or fewer, or already on the first
                    ' row, exits.
                    If sender.Rows.Count <= 2 OrElse sender.CurrentRow.Index - 1 < 0 Then Exit Sub
                    Dim l_CurrentRowIndex As Integer
                    l_CurrentRowIndex = sender.CurrentRow.Index
                    sender(0, l_CurrentRowIndex).Selected = False
                    sender(0, l_CurrentRowIndex).mrow = False
                    If sender.CurrentRow.Index - 1 >= 0 Then
                        sender(0, sender.CurrentRow.Index - 1).mrow = True
                        sender(0, sender.CurrentRow.Index - 1).Selected = True
                        With DirectCast(sender, DataGridView)
                            .CurrentCell = .Item(0, CInt(sender.CurrentRow.Index - 1))
                        End With
                    End If
                    sender.Focus()
                    e.SuppressKeyPress = True
                    Exit Sub


                Case Keys.Down
                    ' Exits when the grid has two rows or fewer, or when the current row is the
                    ' last one.
                    If sender.Rows.Count <= 2 OrElse sender.CurrentRow.Index + 1 >= sender.Rows.Count Then Exit Sub
                    Dim l_CurrentRowIndex As Integer
                    l_CurrentRowIndex = sender.CurrentRow.Index
                    sender(0, l_CurrentRowIndex).Selected = False
                    sender(0, l_CurrentRowIndex).mrow = False
                    sender(0, sender.CurrentRow.Index + 1).mrow = True
                    sender(0, sender.CurrentRow.Index + 1).Selected = True
                    With DirectCast(sender, DataGridView)
                        .CurrentCell = .Item(0, CInt(sender.CurrentRow.Index + 1))
                    End With
                    sender.Focus()
                    e.SuppressKeyPress = True
                    Exit Sub
            End Select

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub dgvFilterMail_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgvFilterMail.MouseClick
        _point = New Point(e.Location.X, e.Location.Y)
    End Sub

    ''' <summary>
    ''' Only the right button acts. HitTest returns a negative RowIndex off the rows, and that value
    ''' is kept in _rowindex for later menu actions.
    ''' </summary>
    Private Sub dgvMails_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgvMailSent.MouseDown
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                _rindex = dgvMailSent.HitTest(e.X, e.Y).RowIndex
                _rowindex = _rindex
                If _rindex >= 0 Then
                    ' An already-selected row keeps the existing selection, so a right-click
                    ' inside a multi-row selection does not collapse it.
                    If DirectCast(dgvMailSent.Item(0, _rindex), MailTextAndImageCell).Selected = False Then
                        dgvMailSent.ClearSelection()
                        DirectCast(dgvMailSent.Item(0, _rindex), MailTextAndImageCell).mrow = False

                        DirectCast(dgvMailSent.Item(0, _rindex), MailTextAndImageCell).Selected = True
                        opacitydeletemail = True
                        ' The delete icon is shown at full opacity and opacitydeletemail is set,
                        ' since a row is now selected.
                        lblDeleteMail.Image = ChangeOpacity(My.Resources.delete2, 1.0)
                    End If
                End If
                HideMailMenu(_rindex)
                mnuMail.Show(dgvMailSent, New Point(e.X, e.Y))
                ' _rindex is reset after the menu is shown, while _rowindex keeps the clicked row.
                _rindex = -1
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The parameter shares its name with the field and hides it, so the value passed in decides. A
    ''' negative index means the click was off any row: the per-mail items and both separators are
    ''' hidden, and only the menu's remaining items show.
    ''' </summary>
    Private Sub HideMailMenu(_rindex As Integer)
        Try
            If _rindex < 0 Then
                mnuViewMail.Visible = False
                mnuDeleteMail.Visible = False
                mnuPrintMail.Visible = False
                mnuReplyAllMail.Visible = False
                mnuReplymail.Visible = False
                mnuForwardMail.Visible = False
                mnuOpeninnewtab.Visible = False
                ToolStripSeparator1.Visible = False
                ToolStripSeparator2.Visible = False
            Else
                mnuViewMail.Visible = True
                mnuDeleteMail.Visible = True
                mnuPrintMail.Visible = True
                mnuReplyAllMail.Visible = True
                mnuReplymail.Visible = True
                mnuForwardMail.Visible = True
                mnuOpeninnewtab.Visible = True
                ToolStripSeparator1.Visible = True
                ToolStripSeparator2.Visible = True
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the sent grid, this handler always clears the selection and selects the clicked row.
    ''' It also moves CurrentCell there, so Enter and Delete then act on it.
    ''' </summary>
    Private Sub dgvFilterMail_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgvFilterMail.MouseDown
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                _rindex = dgvFilterMail.HitTest(e.X, e.Y).RowIndex
                _rowindex = _rindex
                If _rindex >= 0 Then
                    dgvFilterMail.ClearSelection()
                    DirectCast(dgvFilterMail.Item(0, _rindex), MailTextAndImageCell).mrow = False

                    DirectCast(dgvFilterMail.Item(0, _rindex), MailTextAndImageCell).Selected = True
                    lblDeleteMail.Image = ChangeOpacity(My.Resources.delete2, 1.0)
                    opacitydeletemail = True
                    dgvFilterMail.CurrentCell = DirectCast(dgvFilterMail.Item(0, _rindex), MailTextAndImageCell)
                End If
                HideMailMenu(_rindex)
                mnuMail.Show(dgvFilterMail, New Point(e.X, e.Y))
                _rindex = -1
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub dgvMail_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvMailInbox.CellMouseClick
        ' A click on an inbox row passes its index to CellMouseClick with False. Header clicks
        ' give a RowIndex of -1, and CellMouseClick receives that too.
        CellMouseClick(e.RowIndex, False)
    End Sub
End Class
