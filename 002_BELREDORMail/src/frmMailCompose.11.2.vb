' Handles the events of a compose window used for both mail and announcements. It covers the
' recipient text box and its suggestion grid (dgvUsers), keyboard navigation, the preset-message
' menu, emoji and style-sheet injection into WebBrowser documents, hand-painted To/Cc captions and
' panel separators, and load, shown and resize setup. Much of the behaviour branches on shared
' state rather than parameters. The window title (Me.Text) is compared with literal titles to
' choose layout and focus. lblTo.Tag and lblCc.Tag select how the captions are painted, and
' _defaultView switches sizes and offsets. Load must run first: it inserts the grid column that
' the key handlers index as column 0, and it gives the label tags their first value.
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports BELREDOR.OMDB.DTO
Imports System.Windows.Forms

Partial Public Class frmMailCompose
    Inherits BELREDOR.Plugin.Details

#Region "Events"

    ''' <summary>
    ''' Escape closes the form only when CanCloseMe(True) allows it. Enter is swallowed so it never
    ''' reaches the box, and Down hands selection over to the suggestion grid. Any exception is
    ''' logged instead of propagating.
    ''' </summary>
    Private Sub txtMailUsers_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtMailUsers.KeyDown
        Try
            If e.KeyCode = Keys.Escape Then
                ' A refused close exits before SuppressKeyPress is set, so the Escape keystroke
                ' still reaches the box.
                If Not CanCloseMe(True) Then
                    Exit Sub
                End If
                e.SuppressKeyPress = True
                Me.Close()
            End If
            If e.KeyCode = Keys.Enter Then
                e.SuppressKeyPress = True
            End If
            If e.KeyCode = Keys.Down Then
                If Not dgvUsers.Visible Then Exit Sub
                ' With fewer than two suggestions there is nothing to step to, so focus stays in
                ' the text box; for example, a single row leaves everything unchanged.
                If dgvUsers.Rows.Count < 2 Then Exit Sub
                ' The selection moves only if a next row exists. For example, at row index 2 with
                ' RowCount 3, index 3 is not less than 3, so the selection stays but focus still
                ' moves to the grid.
                If dgvUsers.CurrentCell.RowIndex + 1 < dgvUsers.RowCount Then
                    ' Column 0 is the TextAndImageColumn inserted in Load. If its cell is not a
                    ' PlainTextAndImageCell, the cast throws and the exception is logged.
                    DirectCast(dgvUsers(0, dgvUsers.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                End If
                dgvUsers.Focus()
                e.SuppressKeyPress = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtMailUsers_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMailUsers.LostFocus
        ' Leaving the box with non-empty text while the grid is hidden passes the typed text to
        ' GetMailuserskey. While the grid is visible, the grid's key and double-click handlers do
        ' the selecting instead.
        If Not dgvUsers.Visible AndAlso Not txtMailUsers.Text.Equals("") Then
            GetMailuserskey()
        End If
    End Sub

    Private Sub txtMailUsers_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMailUsers.TextChanged

    End Sub

    Private Sub txtSubject_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSubject.GotFocus
        dgvUsers.Visible = False
    End Sub

    Private Sub frmMailCompose_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Runs only after CanCloseMe(True) agrees. Mail windows are removed from the host's
        ' MailCollection under Key. Announcement windows are removed from AnnouncementCollection
        ' under both _messageId and Key, so neither entry survives the close.
        If e.KeyCode = Keys.Escape AndAlso CanCloseMe(True) Then
            ' this reacts when the Escape button is hit
            If (IsMail()) Then
                _host.MailCollection().Remove(Key)
            Else
                _host.AnnouncementCollection().Remove(_messageId)
                _host.AnnouncementCollection().Remove(Key)
            End If
            Me.Close()
            e.Handled = True
        End If
    End Sub

    Private Sub frmMailCompose_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            SetTemplateColor()
            AllowDrop = True
            FLPanelCC.AllowDrop = True
            FLPanelTo.AllowDrop = True

            ' Disabling shortcuts on the inner TBox and assigning mnuPasteMail means pasting into
            ' the recipient boxes goes through that menu, not through the default Ctrl+V or
            ' context menu.
            txtMailUserCC2.AllowDrop = True
            txtMailUser2.AllowDrop = True
            txtMailUserCC2.TBox.ShortcutsEnabled = False
            txtMailUser2.TBox.ShortcutsEnabled = False

            txtMailUserCC2.TBox.ContextMenuStrip = mnuPasteMail
            txtMailUser2.TBox.ContextMenuStrip = mnuPasteMail

            ' No sort order and no sorter keep attachments in the order they were added.
            lsvAttach.Sorting = SortOrder.None
            lsvAttach.ListViewItemSorter = Nothing


            ' A missing or empty role counts as "U". Any other role value shows mnuAllusers, while
            ' "U" hides it.
            userrole = _host.GetCurrentUserRole()
            If String.IsNullOrEmpty(userrole) Then
                userrole = "U"
            End If

            If Not userrole.Equals("U") Then
                mnuAllusers.Visible = True
            Else
                mnuAllusers.Visible = False
            End If
            AddHandlers()

            ' Horizontal scrolling of the To and Cc flow panels is disabled and hidden before
            ' UpdateToCcAutoScroll runs, so only vertical scrolling is left to them.
            FLPanelTo.HorizontalScroll.Enabled = False
            FLPanelCC.HorizontalScroll.Enabled = False
            FLPanelCC.HorizontalScroll.Visible = False
            FLPanelTo.HorizontalScroll.Visible = False
            UpdateToCcAutoScroll()

            ctrlSvMoveTab.SetToolTip(ModCommon.ChangeLanguageForText("Switch Tab"))
            ToolTip1.SetToolTip(lblHeaderClose, "Close")
            ChangeLanguage()
            Me.LoadCustomGroupsMenu()
            Me.AllowDrop = True

            ' The grid gets a read-only, fill-width text-and-image column with the online-user
            ' icon at index 0. Every handler that reads dgvUsers(0, row) depends on this column.
            dgvUsers.AllowUserToAddRows = False
            Dim myColumn As New TextAndImageColumn(TextAndImageType.Name)
            myColumn.Image = My.Resources.useronline1
            myColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            myColumn.ReadOnly = True
            myColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgvUsers.Columns.Insert(0, myColumn)

            ' Pulls the window back when its right edge passes the virtual screen width. For
            ' example, with a width of 1920, Width 600 and Left 1500, the edge is 2100 > 1920, so
            ' Left becomes 1920 - 600 - 20 = 1300, leaving a 20-pixel margin.
            If Left + Width > BELREDOR.Common.Modcommon.SystemVirtualScreenWidth() Then
                Left = CInt(BELREDOR.Common.Modcommon.SystemVirtualScreenWidth() - Width - 20)
            End If


            ' The tags must hold a string before the first paint, because the caption painters
            ' read Tag.ToString(). The label text is cleared because the captions are drawn in the
            ' Paint handlers instead.
            lblTo.Tag = ""
            lblCc.Tag = ""

            lblTo.Text = ""
            lblCc.Text = ""
            frmMailCompose_DoggleSpellCheck()

            CenterReceivedFileItems()

            ' A recipient typed into txtMailUsers before load, with no Mailusers yet, becomes a
            ' recipient box. Then ";" is appended to the text and focus moves to txtMailUser2.
            If Not txtMailUsers.Text.Equals("") AndAlso Mailusers.Count = 0 Then

                AddMailUserBox(txtMailUsers.Text, False)
                txtMailUsers.Text &= ";"
                txtMailUser2.Focus()

            End If
            ' Both branches set the same compose height. Only the else branch resizes the To and
            ' top panels for "New Announcement" and "New Mail", so a "New Announcement" window
            ' outside the default view keeps its designer sizes.
            If IsAnnouncement() AndAlso Not _defaultView AndAlso Me.Text = "New Announcement" Then
                pnlCompose.Height = GetComposeHeight(False)
            Else
                pnlCompose.Height = GetComposeHeight(False)
                If Me.Text.Equals("New Announcement") Then
                    pnlto.Size = New System.Drawing.Size(pnlto.Width, 30)
                    txtMailUser2.Size = New System.Drawing.Size(150, 22)
                    pnlto.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
                    pnlTop.Height = GetPanelTopHeight(False)
                End If
                If Me.Text.Equals("New Mail") Then
                    txtMailUser2.Size = New System.Drawing.Size(150, 22)
                    pnlTop.Height = GetPanelTopHeight(False)
                End If
            End If

            CheckSendBoxRTL(False)
            ChangeSpellCheckLanguage()
            tsMailCompose.Renderer = New ToolStripSystemRendererEx

            ' An existing message is opened only when _msgid is set, using _tablename and
            ' _mailsent to locate it.
            If Not String.IsNullOrEmpty(_msgid) Then
                DisplayMail(_msgid, _tablename, _mailsent)
            End If
            lblHeaderClose.Visible = _defaultView
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Codes 113 to 123 match the values of Keys.F2 through Keys.F12. Any other code hits no Case,
    ''' so the implicit return variable stays Nothing and Nothing is returned.
    ''' </summary>
    Private Function BuildFunctionKey(pkeycode As Integer) As String
        ' Get the function key from the specified keycode.
        Select Case pkeycode
            Case 113
                BuildFunctionKey = "F2"
            Case 114
                BuildFunctionKey = "F3"
            Case 115
                BuildFunctionKey = "F4"
            Case 116
                BuildFunctionKey = "F5"
            Case 117
                BuildFunctionKey = "F6"
            Case 118
                BuildFunctionKey = "F7"
            Case 119
                BuildFunctionKey = "F8"
            Case 120
                BuildFunctionKey = "F9"
            Case 121
                BuildFunctionKey = "F10"
            Case 122
                BuildFunctionKey = "F11"
            Case 123
                BuildFunctionKey = "F12"
        End Select

        Return BuildFunctionKey
    End Function
    ''' <summary>
    ''' The clicked item's Tag is passed as the shortcut key that SendPresetMessage looks up.
    ''' </summary>
    Private Sub PresetMsg_click(ByVal sender As Object, ByVal e As EventArgs)
        Dim pItemClick = DirectCast(sender, DynamicToolStripMenuItem)
        SendPresetMessage(CStr(pItemClick.Tag))
    End Sub
    ''' <summary>
    ''' The menu is cleared and rebuilt from the database on each call, so edited presets appear the
    ''' next time it opens. Presets come first in database order, followed by a separator and a
    ''' localized Settings entry.
    ''' </summary>
    Public Sub ShowPresetMsgInMenu()
        Try
            mnuPresetMsg.Items.Clear()
            Dim lstPresetMsg As List(Of PresetMessage) = DBHelper.OMDB.GetPresetMessages()
            mnuPresetMsg.Items.AddRange(lstPresetMsg.Select(Function(pm) New DynamicToolStripMenuItem(pm.ShortcutKey, pm.PresetMsg, pm.InstantSend, AddressOf PresetMsg_click)).ToArray())
            mnuPresetMsg.Items.Add(New ToolStripSeparator)
            mnuPresetMsg.Items.Add(New DynamicToolStripMenuItem("", ModCommon.ChangeLanguageForText("Settings"), "", AddressOf Settings_click))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub Settings_click(ByVal sender As Object, ByVal e As EventArgs)
        _host.ShowSettings()
    End Sub
    ''' <summary>
    ''' An unknown shortcut key returns without any change. Preset text is appended at the end of
    ''' txtMail, not at the caret, and focus then returns to the body.
    ''' </summary>
    Public Sub SendPresetMessage(shortcutkey As String)
        Try
            Dim pPresetMsg As PresetMessage = DBHelper.OMDB.GetPresetMsg(shortcutkey)
            If pPresetMsg Is Nothing Then Exit Sub
            txtMail.AppendText(pPresetMsg.PresetMsg)
            txtMail.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub tbrPresetMsg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbrPresetMsg.Click
        ShowPresetMsgInMenu()
        ' The menu opens 30 pixels below the toolbar's top-left corner.
        mnuPresetMsg.Show(tsMailCompose, New Point(0, 30))

    End Sub
    ''' <summary>
    ''' Places a control of the given size 10 pixels inside the form's bottom-right corner. For
    ''' example, Right 800, Bottom 600, ctlW 200 and ctlH 100 give the point (590, 490).
    ''' </summary>
    Private Function GetChatToolLocation(ByVal ctlW As Short, ByVal ctlH As Short) As Point
        Dim pLocation As New Point
        Try
            pLocation.X = Right - ctlW - 10
            pLocation.Y = Bottom - ctlH - 10
            Return pLocation
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Exits when no document is loaded. The theme CSS is added as a new sheet at index
    ''' styleSheets.length, which puts it last, so its rules win over earlier sheets of equal
    ''' specificity.
    ''' </summary>
    Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            If wBrowser.Document Is Nothing Then Exit Sub
            Dim result As String = String.Empty

            Dim pDoc As mshtml.IHTMLDocument2 = wBrowser.Document.DomDocument
            Dim pStyleSheet As mshtml.IHTMLStyleSheet2 = pDoc.createStyleSheet("", pDoc.styleSheets.length)
            pStyleSheet.cssText = HtmlHelper.GetThemeCss()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Base styles plus emoji-menu CSS go in at index 0, ahead of all other sheets, so a theme
    ''' sheet appended later overrides them. A script combining the general and emoji JavaScript is
    ''' then appended to the head, and emojishow2 is invoked. A missing document or head raises an
    ''' exception that is logged.
    ''' </summary>
    Public Sub LoadStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            Dim browsername As String = wBrowser.Name
            Dim pDocument As mshtml.IHTMLDocument2 = wBrowser.Document.DomDocument
            Dim pStyleSheet As mshtml.IHTMLStyleSheet2 = pDocument.createStyleSheet("", 0)
            pStyleSheet.cssText = HtmlHelper.GetStyles() + vbCrLf + Emojicss.GetEmojiMenuCSS()

            ' Add script to head of preview
            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptEl As HtmlElement = wBrowser.Document.CreateElement("script")

            CType(scriptEl.DomElement, mshtml.IHTMLScriptElement).text = HtmlHelper.GetJavascript() + vbCrLf + EmojiMenu.Getemojijs() + vbCrLf + EmojiMenu.ShowEmoji()
            head.AppendChild(scriptEl)

            If wBrowser.Document IsNot Nothing Then
                wBrowser.Document.InvokeScript("emojishow2")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Each click creates a new Emoji window, stores it in emo and places it at the mouse pointer.
    ''' </summary>
    Private Sub tbrEmotion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbrEmotion.Click
        Focus()
        emo = New Emoji(Me)
        emo.Show()
        emo.Location = Cursor.Position
        emo.BringToFront()
    End Sub
    ''' <summary>
    ''' Any exception here is swallowed without logging.
    ''' </summary>
    Private Sub TextBoxFocus()
        Try
            DisablePanelforDragDrop(True)
            txtMail.Focus()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' A single handler paints the bottom separator for the attach, subject, To and Cc panels.
    ''' </summary>
    Private Sub pnlAnnline_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlAttach.Paint, pnlSubject.Paint, pnlto.Paint, pnlCC.Paint
        Try
            Dim pnlpaint = DirectCast(sender, Panel)
            DrawLine(pnlpaint, e)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' The line is drawn at y = Height - 1 because y = Height lies outside the panel. For example,
    ''' a panel 30 pixels high gets its line on row 29.
    ''' </summary>
    Private Sub DrawLine(ByVal pnl As Panel, ByVal e As System.Windows.Forms.PaintEventArgs)
        Try
            Using pen As New Pen(Template.CONTROL_SEP_COLOR, 1)
                e.Graphics.DrawLine(pen, New Point(0, pnl.Height - 1), New Point(pnl.Width, pnl.Height - 1))
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub pnlCC_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlCC.MouseEnter

    End Sub
    ''' <summary>
    ''' The center panel gets a separator only when the title is exactly "Announcement".
    ''' </summary>
    Private Sub pnlcenter_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlcenter.Paint
        If Me.Text.Equals("Announcement") Then
            DrawLine(pnlcenter, e)
        End If
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only when subscribed at run time. A double-click confirms
    ''' the current suggestion through Users_click(_ctxt).
    ''' </summary>
    Private Sub dgvUsers_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs)
        Users_click(_ctxt)
    End Sub

    ''' <summary>
    ''' Everything except the content foreground is painted first, then RenderCellText draws the
    ''' text. Handled = True stops the grid from painting its own text on top.
    ''' </summary>
    Private Sub dgvUsers_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
        e.Paint(e.CellBounds, DataGridViewPaintParts.All And Not DataGridViewPaintParts.ContentForeground)
        RenderCellText(e, dgvUsers)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' PreviewKeyDown sees Tab before the form uses it to move focus, which lets Tab confirm a
    ''' suggestion.
    ''' </summary>
    Private Sub dgvUsers_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        Try
            Select Case e.KeyCode

                Case Keys.Tab, Keys.Enter

                    Users_click(_ctxt)

            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Up and Down move the selection one row at a time. With two rows or fewer the method exits
    ''' without suppressing the key, so the grid's default handling applies. This threshold is
    ''' stricter than the text box's Down handler, which accepts two rows.
    ''' </summary>
    Private Sub dgvUsers_KeyDown(sender As Object, e As KeyEventArgs)
        Try
            Select Case e.KeyCode
                Case Keys.Tab, Keys.Enter
                    Users_click(_ctxt)
                    e.SuppressKeyPress = True
                Case Keys.Up
                    If dgvUsers.Rows.Count <= 2 Then Exit Sub
                    ' Up stops at row 0, since index - 1 must stay above -1.
                    If (dgvUsers.CurrentRow.Index - 1) > -1 Then
                        DirectCast(dgvUsers(0, dgvUsers.CurrentCell.RowIndex - 1), PlainTextAndImageCell).Selected = True
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True
                Case Keys.Down
                    If dgvUsers.Rows.Count <= 2 Then Exit Sub
                    If (dgvUsers.CurrentCell.RowIndex + 1) < dgvUsers.RowCount Then
                        DirectCast(dgvUsers(0, dgvUsers.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' First turns "&lt;br&gt;" and "&lt;BR&gt;" into CRLF, then the lazy pattern strips everything
    ''' from each "&lt;" to the nearest "&gt;". For example, "a&lt;br&gt;&lt;b&gt;b&lt;/b&gt;"
    ''' becomes "a" + CRLF + "b". Other casings such as "&lt;Br&gt;" are removed as tags rather than
    ''' converted, and because "." does not match newlines, a tag that spans a line break stays in
    ''' the text.
    ''' </summary>
    Public Function RemoveHTMLTag(html As String) As String
        html = html.Replace("<br>", vbCrLf).Replace("<BR>", vbCrLf)
        Return Regex.Replace(html, "<.*?>", "")
    End Function
    ''' <summary>
    ''' Only pastes the clipboard into txtMail using the box's own Paste, and logs any failure.
    ''' </summary>
    Public Function TrimClipboardText() As String
        Try
            txtMail.Paste()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' These body-menu handlers have no Handles clause and act only once subscribed at run time.
    ''' Each forwards to the matching txtMail clipboard or selection call.
    ''' </summary>
    Private Sub mnuPasteSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            TrimClipboardText()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuCopySend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            txtMail.Copy()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuCutSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        txtMail.Cut()
    End Sub
    Private Sub mnuSelectAllSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        txtMail.SelectAll()
    End Sub
    ''' <summary>
    ''' Finds the deepest visible control under pos. pos is in the container's coordinates and is
    ''' shifted into each child's coordinates by subtracting Left and Top; for example, (50, 40)
    ''' over a child at (10, 10) becomes (40, 30). The first matching child in Controls order wins,
    ''' the child itself is returned when no grandchild matches, and Nothing is returned when no
    ''' child matches.
    ''' </summary>
    Public Shared Function FindControlAtPoint(ByVal container As Control, ByVal pos As Point) As Control
        Dim child As Control
        For Each child In container.Controls
            If child.Visible Then
                If child.Bounds.Contains(pos) Then
                    Dim retVal As Control = FindControlAtPoint(child, New Point(pos.X - child.Left, pos.Y - child.Top))
                    If retVal Is Nothing Then Return child
                    Return retVal
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' "New Announcement" focuses the body. "New Mail" focuses the recipient box when no recipient
    ''' text exists and the body otherwise. Any other title only clears TopMost.
    ''' </summary>
    Private Sub frmMailCompose_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Try
            Select Case Me.Text
                Case "New Announcement"
                    txtMail.Focus()
                Case "New Mail"
                    pnlTop.Height = GetPanelTopHeight(False)
                    If String.IsNullOrEmpty(txtMailUsers.Text.Trim()) Then

                        txtMailUser2.Focus()
                    Else
                        txtMail.Focus()
                    End If
                Case Else
                    Me.TopMost = False
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Ctrl+Backspace without Alt deletes a word through RemoveWord. Alt+S saves only when Key is
    ''' "NewMail". Escape closes only if allowed, and Enter moves to the body instead of reaching
    ''' the subject box.
    ''' </summary>
    Private Sub txtSubject_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSubject.KeyDown
        Try
            If e.Control AndAlso Not e.Alt AndAlso e.KeyCode = Keys.Back Then
                RemoveWord(txtSubject)
                e.SuppressKeyPress = True
                Return
            End If
            If e.Alt AndAlso e.KeyCode = Keys.S AndAlso Key = "NewMail" Then
                SaveMail()
                e.SuppressKeyPress = True
                Return
            End If
            If e.KeyCode = Keys.Escape Then
                If Not CanCloseMe(True) Then
                    Exit Sub
                End If
                Me.Close()
                e.SuppressKeyPress = True
            End If
            If e.KeyCode = Keys.Enter Then
                e.SuppressKeyPress = True
                txtMail.Focus()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Tag "MD" draws btn_sel2 and "MH" draws btn_unsel2, both with the mouse-over color. Any other
    ''' tag, including "" and the "Max" set by Resize, uses the plain caption color with no image.
    ''' The image rectangle and text offset depend on _defaultView.
    ''' </summary>
    Private Sub lblTo_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblTo.Paint
        Try


            Using fDevice As New Drawing.Font(lblTo.Font.Name, lblTo.Font.Size, System.Drawing.FontStyle.Regular)
                If lblTo.Tag.ToString() = "MD" Then
                    lblTo.ForeColor = Template.CONTROL_CAPTION_MOUSE_OVER_COLOR
                    If Not _defaultView Then
                        ' For example, a 60x30 clip rectangle gives an image at (X+2, Y+3) sized
                        ' 42x24.
                        e.Graphics.DrawImage(My.Resources.btn_sel2, New Rectangle(e.ClipRectangle.X + 2, e.ClipRectangle.Y + 3, e.ClipRectangle.Width - 18, e.ClipRectangle.Height - 6))
                    Else
                        e.Graphics.DrawImage(My.Resources.btn_sel2, New Rectangle(e.ClipRectangle.X, e.ClipRectangle.Y + 5, e.ClipRectangle.Width - 12, 21))
                    End If
                ElseIf lblTo.Tag.ToString() = "MH" Then
                    lblTo.ForeColor = Template.CONTROL_CAPTION_MOUSE_OVER_COLOR
                    If Not _defaultView Then
                        e.Graphics.DrawImage(My.Resources.btn_unsel2, New Rectangle(e.ClipRectangle.X + 2, e.ClipRectangle.Y + 3, e.ClipRectangle.Width - 18, e.ClipRectangle.Height - 6))
                    Else
                        e.Graphics.DrawImage(My.Resources.btn_unsel2, New Rectangle(e.ClipRectangle.X, e.ClipRectangle.Y + 5, e.ClipRectangle.Width - 12, 21))
                    End If
                Else
                    lblTo.ForeColor = Template.CONTROL_CAPTION_COLOR
                End If
                If Not _defaultView Then
                    TextRenderer.DrawText(e.Graphics, ModCommon.ChangeLanguageForText("To :"), fDevice, New Point(0, 2), lblTo.ForeColor)
                Else
                    TextRenderer.DrawText(e.Graphics, ModCommon.ChangeLanguageForText("To :"), fDevice, New Point(0, 1), lblTo.ForeColor)

                End If

            End Using
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Follows the same tag scheme as the To label with slightly different offsets; for example, a
    ''' 60x30 clip gives (X+2, Y+4) sized 42x22. Here the Object tag is compared to the strings
    ''' directly.
    ''' </summary>
    Private Sub lblCc_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblCc.Paint
        Try


            Using fDevice As New Drawing.Font(lblCc.Font.Name, lblCc.Font.Size, System.Drawing.FontStyle.Regular)
                If lblCc.Tag = "MD" Then
                    lblCc.ForeColor = Template.CONTROL_CAPTION_MOUSE_OVER_COLOR
                    If Not _defaultView Then
                        e.Graphics.DrawImage(My.Resources.btn_sel2, New Rectangle(e.ClipRectangle.X + 2, e.ClipRectangle.Y + 4, e.ClipRectangle.Width - 18, e.ClipRectangle.Height - 8))
                    Else
                        e.Graphics.DrawImage(My.Resources.btn_sel2, New Rectangle(e.ClipRectangle.X, e.ClipRectangle.Y + 3, e.ClipRectangle.Width - 12, 22))
                    End If
                ElseIf lblCc.Tag = "MH" Then
                    lblCc.ForeColor = Template.CONTROL_CAPTION_MOUSE_OVER_COLOR
                    If Not _defaultView Then
                        e.Graphics.DrawImage(My.Resources.btn_unsel2, New Rectangle(e.ClipRectangle.X + 2, e.ClipRectangle.Y + 4, e.ClipRectangle.Width - 18, e.ClipRectangle.Height - 8))
                    Else
                        e.Graphics.DrawImage(My.Resources.btn_unsel2, New Rectangle(e.ClipRectangle.X, e.ClipRectangle.Y + 3, e.ClipRectangle.Width - 12, 22))
                    End If
                Else
                    lblCc.ForeColor = Template.CONTROL_CAPTION_COLOR
                End If
                If Not _defaultView Then
                    TextRenderer.DrawText(e.Graphics, ModCommon.ChangeLanguageForText("Cc :"), fDevice, New Point(0, 2), lblCc.ForeColor)
                Else
                    TextRenderer.DrawText(e.Graphics, ModCommon.ChangeLanguageForText("Cc :"), fDevice, New Point(0, 1), lblCc.ForeColor)
                End If

            End Using

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Each visibility change re-enables pnlhtml and re-applies the view mode. A window with a
    ''' non-empty _from in default view, with colorchange set, gets a fixed background color.
    ''' </summary>
    Private Sub frmMailCompose_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        pnlhtml.Enabled = True
        ChangeDefaultview()
        If _from <> "" AndAlso _defaultView AndAlso colorchange Then
            ChangeBackgroundforAnnouncement(ColorTranslator.FromHtml("#f7f7f7"))
        End If
    End Sub
    ''' <summary>
    ''' Minimizing disables the drag-drop panel, sets minwin and clears lblTo.Tag. Maximizing sets
    ''' the tag to "Max", which the To painter treats as no highlight. The normal state leaves the
    ''' tag unchanged, and ChangeMailInputBox runs in every state.
    ''' </summary>
    Private Sub frmMailCompose_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            If WindowState = FormWindowState.Minimized Then
                DisablePanelforDragDrop(False)
                minwin = True
                lblTo.Tag = ""
            Else
                If WindowState = FormWindowState.Maximized Then
                    lblTo.Tag = "Max"
                End If
            End If

            ChangeMailInputBox()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


End Class
