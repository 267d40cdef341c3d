' Handles keyboard, focus, painting and menu events for the mail and announcement compose form.
' The same form serves both modes, and it branches on its caption text ("New Mail", "New
' Announcement", "Announcement") and on the _defaultView flag. Recipients typed in txtMailUsers
' are matched against a one-column suggestion grid (dgvUsers), which the arrow, Tab and Enter keys
' drive through Users_click. Preset messages and emoji are added to the body box txtMail. Style
' sheets and script are injected into the WebBrowser document, with the theme CSS appended after
' the base styles.
Imports BELREDOR.Common
Imports BELREDOR.Common.Template
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Drawing.Text
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports System.Text.RegularExpressions

Partial Public Class frmMailCompose
    Inherits BELREDOR.Plugin.Details
    Implements BELREDOR.Plugin.IMailForm
    ' Column indexes of dgvUsers (one TextAndImage column).
    Private Enum Col
        TextBefore
    End Enum
    Private Sub txtMailUsers_KeyDown(sender As Object, e As KeyEventArgs) Handles txtMailUsers.KeyDown
        Try
            ' Escape closes the form only when CanCloseMe(True) allows it; if it refuses, the
            ' handler returns and the key is not suppressed.
            If e.KeyCode = Keys.Escape Then
                If Not CanCloseMe(True) Then
                    Return
                End If
                e.SuppressKeyPress = True
                Me.Close()
            End If
            ' Enter is swallowed so the single-line recipient box does not beep or act on it.
            If e.KeyCode = Keys.Enter Then
                e.SuppressKeyPress = True
            End If

            ' Down moves keyboard control into the suggestion grid, but only when it is shown and
            ' has at least two rows. For example, with 3 rows and row 0 current, row 1 gets
            ' selected. When the current row is already the last one, focus still moves to the
            ' grid without changing the selection.
            If e.KeyCode = Keys.Down Then
                If Not dgvUsers.Visible Then Return
                If dgvUsers.Rows.Count < 2 Then Return
                If dgvUsers.CurrentCell.RowIndex + 1 < dgvUsers.RowCount Then
                    CType(dgvUsers(Col.TextBefore, dgvUsers.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                End If
                dgvUsers.Focus()
                e.SuppressKeyPress = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub txtMailUsers_LostFocus(sender As Object, e As EventArgs) Handles txtMailUsers.LostFocus
        ' While the suggestion grid is visible, focus has probably moved into it, so the typed
        ' text is not resolved yet.
        If dgvUsers.Visible Then Return
        If Not txtMailUsers.Text.Equals("") Then
            GetMailuserskey()
        End If
    End Sub
    Private Sub txtMailUsers_TextChanged(sender As Object, e As EventArgs) Handles txtMailUsers.TextChanged

    End Sub

    Private Sub txtSubject_GotFocus(sender As Object, e As EventArgs) Handles txtSubject.GotFocus
        dgvUsers.Visible = False
    End Sub

    Private Sub frmMailCompose_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            If CanCloseMe(True) Then
                If IsMail() Then
                    ' Mail forms are registered in the host by Key, while announcements are
                    ' removed under both _messageId and Key, so that neither entry outlives the
                    ' closed form.
                    _host.MailCollection.Remove(Key)
                Else
                    _host.AnnouncementCollection.Remove(_messageId)
                    _host.AnnouncementCollection.Remove(Key)
                End If
                Me.Close()
                e.Handled = True
            End If
        End If
    End Sub


    Private Sub frmMailCompose_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            SetTemplateColor()
            InitSlimScrollBar()
            Me.AllowDrop = True
            FLPanelCC.AllowDrop = True
            FLPanelTo.AllowDrop = True
            txtMailUserCC2.AllowDrop = True
            txtMailUser2.AllowDrop = True
            ' With shortcuts disabled, the recipient boxes lose the standard Ctrl+C/V/X handling
            ' and the default context menu, so pasting goes through mnuPasteMail instead.
            txtMailUserCC2.TBox.ShortcutsEnabled = False
            txtMailUser2.TBox.ShortcutsEnabled = False
            txtMailUserCC2.TBox.ContextMenuStrip = mnuPasteMail
            txtMailUser2.TBox.ContextMenuStrip = mnuPasteMail

            ' Sorting is turned off so attachments stay in the order they were added.
            lsvAttach.Sorting = SortOrder.None
            lsvAttach.ListViewItemSorter = Nothing

            userrole = _host.GetCurrentUserRole()
            ' A missing role counts as "U". Every other role value shows the all-users menu item.
            If String.IsNullOrEmpty(userrole) Then
                userrole = "U"
            End If
            If Not userrole.Equals("U") Then
                mnuAllusers.Visible = True
            Else
                mnuAllusers.Visible = False
            End If

            AddHandlers()
            FLPanelTo.HorizontalScroll.Enabled = False
            FLPanelCC.HorizontalScroll.Enabled = False
            FLPanelCC.HorizontalScroll.Visible = False
            FLPanelTo.HorizontalScroll.Visible = False

            UpdateToCcAutoScroll()

            ctrlSvMoveTab.SetToolTip(ModCommon.ChangeLanguageForText("Switch Tab"))
            ToolTip1.SetToolTip(lblHeaderClose, "Close")
            ChangeLanguage()
            LoadCustomGroupsMenu()

            Me.AllowDrop = True
            dgvUsers.AllowUserToAddRows = False

            ' The column is created here instead of in the designer and is inserted at index 0,
            ' which is the index Col.TextBefore refers to.
            Dim textImageColumn As TextAndImageColumn = New TextAndImageColumn(TextAndImageType.Plain)
            textImageColumn.Image = My.Resources.useronline1
            textImageColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            textImageColumn.ReadOnly = True
            textImageColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgvUsers.Columns.Insert(0, textImageColumn)

            ' Keeps the form inside the virtual screen width with a 20 px margin. For example,
            ' with a screen width of 1920, Width 600 and Left 1500, the right edge 2100 is past
            ' the screen, so Left becomes 1920 - 600 - 20 = 1300.
            If Me.Left + Me.Width > SystemVirtualScreenWidth() Then
                Me.Left = SystemVirtualScreenWidth() - Me.Width - 20
            End If

            lblTo.Tag = ""
            lblCc.Tag = ""
            lblTo.Text = ""
            lblCc.Text = ""
            frmMailCompose_DoggleSpellCheck()
            CenterReceivedFileItems()
            ' A recipient text filled in before load, with no chips yet, becomes one chip. The ";"
            ' separator is then appended and focus moves to the chip input box.
            If Not txtMailUsers.Text.Equals("") AndAlso Mailusers.Count = 0 Then
                AddMailUserBox(txtMailUsers.Text, False)
                txtMailUsers.Text &= ";"
                txtMailUser2.Focus()
            End If
            ' Both branches set the same compose height. Only the second branch also resizes the
            ' To row and the top panel for the "New Announcement" and "New Mail" captions.
            If IsAnnouncement() AndAlso Not _defaultView AndAlso Me.Text = "New Announcement" Then
                pnlCompose.Height = GetComposeHeight(False)
            Else
                pnlCompose.Height = GetComposeHeight(False)
                If Me.Text.Equals("New Announcement") Then
                    pnlto.Size = New Size(pnlto.Width, 30)
                    txtMailUser2.Size = New Size(150, 22)
                    pnlto.Padding = New Padding(0, 2, 0, 2)
                    pnlTop.Height = GetPanelTopHeight(False)
                End If
                If Me.Text.Equals("New Mail") Then
                    txtMailUser2.Size = New Size(150, 22)
                    pnlTop.Height = GetPanelTopHeight(False)
                End If
            End If

            CheckSendBoxRTL(False)
            ChangeSpellCheckLanguage()
            tsMailCompose.Renderer = New ToolStripSystemRendererEx

            ' An existing message id means the form opens an already stored message, which
            ' DisplayMail loads from _tablename.
            If Not String.IsNullOrEmpty(_msgid) Then
                DisplayMail(_msgid, _tablename, _mailsent)
            End If

            lblHeaderClose.Visible = _defaultView
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Maps F2 through F12 to their names. Any other key code, F1 included, falls through the
    ''' Select and the function returns Nothing.
    ''' </summary>
    Private Function BuildFunctionKey(pkeycode As Integer) As String
        Select Case pkeycode
            Case Keys.F2
                BuildFunctionKey = "F2"
            Case Keys.F3
                BuildFunctionKey = "F3"
            Case Keys.F4
                BuildFunctionKey = "F4"
            Case Keys.F5
                BuildFunctionKey = "F5"
            Case Keys.F6
                BuildFunctionKey = "F6"
            Case Keys.F7
                BuildFunctionKey = "F7"
            Case Keys.F8
                BuildFunctionKey = "F8"
            Case Keys.F9
                BuildFunctionKey = "F9"
            Case Keys.F10
                BuildFunctionKey = "F10"
            Case Keys.F11
                BuildFunctionKey = "F11"
            Case Keys.F12
                BuildFunctionKey = "F12"
        End Select
    End Function
    Private Sub PresetMsg_click(sender As Object, e As EventArgs)
        ' The menu item's Tag is read as the preset's shortcut key and passed to
        ' SendPresetMessage, which looks the text up again in the database.
        Dim dtsi As DynamicToolStripMenuItem = CType(sender, DynamicToolStripMenuItem)
        Me.SendPresetMessage(CType(dtsi.Tag, String))

    End Sub
    Public Sub ShowPresetMsgInMenu()
        Try
            ' The menu is rebuilt from the database on every call, so presets edited in settings
            ' show up the next time it opens. The Settings entry always comes last, after a
            ' separator.
            mnuPresetMsg.Items.Clear()
            Dim plist As List(Of PresetMessage) = DBHelper.OMDB.GetPresetMessages
            mnuPresetMsg.Items.AddRange((From pm In plist Select New DynamicToolStripMenuItem(pm.ShortcutKey, pm.PresetMsg, pm.InstantSend, AddressOf PresetMsg_click)).ToArray)
            mnuPresetMsg.Items.Add(New ToolStripSeparator)
            mnuPresetMsg.Items.Add(New DynamicToolStripMenuItem("", ChangeLanguageForText("Settings"), "", AddressOf Settings_click))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub Settings_click(sender As Object, e As EventArgs)
        _host.ShowSettings()
    End Sub
    Public Sub SendPresetMessage(shortcutkey As String)
        Try
            ' An unknown shortcut key is a no-op. A found preset is appended at the end of the
            ' body, not at the caret.
            Dim _pm As PresetMessage = DBHelper.OMDB.GetPresetMsg(shortcutkey)
            If _pm Is Nothing Then Return
            txtMail.AppendText(_pm.PresetMsg)
            txtMail.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub tbrPresetMsg_Click(sender As Object, e As EventArgs) Handles tbrPresetMsg.Click
        ShowPresetMsgInMenu()
        ' The menu opens 30 px below the top-left corner of the toolbar.
        Me.mnuPresetMsg.Show(tsMailCompose, New Point(0, 30))
    End Sub

    Private Function GetChatToolLocation(ctlW As Short, ctlH As Short) As Point
        Try
            Dim p As New Point()
            ' Places a control of the given size 10 px inside the form's bottom-right corner. For
            ' example, with Right 800, Bottom 600 and a 100x50 control, the result is (690, 540).
            ' If an exception occurs, the default Point (0,0) is returned.
            p.X = Me.Right - ctlW - 10
            p.Y = Me.Bottom - ctlH - 10
            GetChatToolLocation = p
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)
        Try

            If wBrowser.Document Is Nothing Then Return
            Dim head As String = String.Empty
            Dim domDoc As mshtml.IHTMLDocument2 = wBrowser.Document.DomDocument
            Dim styleSheet As mshtml.IHTMLStyleSheet2
            ' Passing the current sheet count as the index appends the theme sheet last, so under
            ' the CSS cascade its rules win over earlier sheets of equal specificity.
            styleSheet = domDoc.createStyleSheet("", domDoc.styleSheets.length)
            styleSheet.cssText = HtmlHelper.GetThemeCss


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub LoadStyleSheet(wBrowser As WebBrowser)
        Try
            Dim bName As String = wBrowser.Name
            Dim styleSheet As mshtml.IHTMLStyleSheet2
            ' Index 0 puts the base and emoji-menu styles first, so a theme sheet added later by
            ' AppendStyleSheet can override them.
            styleSheet = CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0)
            styleSheet.cssText = HtmlHelper.GetStyles & vbCrLf & Emojicss.GetEmojiMenuCSS


            ' Creating the script element through mshtml and setting its text, then appending it
            ' to the head, makes the functions it defines callable. The emojishow2 call below
            ' relies on a function with that name being present in the page.
            Dim headElement As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptElement As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim mshtmlscripts As mshtml.IHTMLScriptElement = CType(scriptElement.DomElement, mshtml.IHTMLScriptElement)
            mshtmlscripts.text = HtmlHelper.GetJavascript() & vbCrLf & EmojiMenu.Getemojijs & vbCrLf & EmojiMenu.ShowEmoji
            headElement.AppendChild(scriptElement)
            If wBrowser.Document IsNot Nothing Then
                wBrowser.Document.InvokeScript("emojishow2")
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub tbrEmotion_Click(sender As Object, e As EventArgs) Handles tbrEmotion.Click
        Me.Focus()
        ' A new emoji window is created on every click. It is moved to the cursor after Show so
        ' that the position set there is not overridden when the window is shown.
        emo = New Emoji(Me)
        emo.Show()
        emo.Location = Cursor.Position
        emo.BringToFront()
    End Sub


    Private Sub TextBoxFocus()
        Try
            DisablePanelforDragDrop(True)
            txtMail.Focus()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' One handler draws the bottom separator line for five panels.
    ''' </summary>
    Private Sub pnlAnnline_Paint(sender As Object, e As PaintEventArgs) Handles pnlToolStripLine.Paint, pnlAttach.Paint, pnlSubject.Paint, pnlto.Paint, pnlCC.Paint
        Try
            Dim pnl As Panel = CType(sender, Panel)
            DrawLine(pnl, e)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub DrawLine(pnl As Panel,
                           e As PaintEventArgs)
        Try
            Using _Pen As Pen = New Pen(CONTROL_SEP_COLOR, 1.0F)
                ' The line is drawn at Height - 1 because a line at Height would fall outside the
                ' client area and be clipped.
                e.Graphics.DrawLine(_Pen, 0, pnl.Height - 1, pnl.Width, pnl.Height - 1)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub pnlCC_MouseEnter(sender As Object, e As EventArgs) Handles pnlCC.MouseEnter

    End Sub

    Private Sub pnlcenter_Paint(sender As Object, e As PaintEventArgs) Handles pnlcenter.Paint

        ' The separator under the centre panel is drawn only in the read-only "Announcement" view.
        If Me.Text.Equals("Announcement") Then
            DrawLine(pnlcenter, e)
        End If
    End Sub
    Private Sub dgvUsers_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvUsers.CellMouseDoubleClick
        Users_click(_ctxt)
    End Sub
    Private Sub dgvUsers_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvUsers.CellPainting
        ' Every part except the content foreground is painted by the grid. The text and image come
        ' from RenderCellText, and Handled = True stops the default painting from drawing over it.
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or
        DataGridViewPaintParts.Border Or
        DataGridViewPaintParts.ContentBackground Or
        DataGridViewPaintParts.ErrorIcon Or
        DataGridViewPaintParts.SelectionBackground)
        RenderCellText(e, dgvUsers)
        e.Handled = True
    End Sub

    Private Sub dgvUsers_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles dgvUsers.PreviewKeyDown
        Try
            Select Case e.KeyCode
                ' Tab and Enter accept the current suggestion through Users_click, with the same
                ' _ctxt used by double-click and by KeyDown.
                Case Keys.Tab, Keys.Enter
                    Users_click(_ctxt)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub dgvUsers_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvUsers.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Tab, Keys.Enter
                    Users_click(_ctxt)
                    e.SuppressKeyPress = True
                Case Keys.Up
                    ' Up and Down are handled here only when there are more than two rows. With
                    ' two or fewer, the handler returns before SuppressKeyPress, so the key goes
                    ' on to the grid's own handling.
                    If Not dgvUsers.Rows.Count > 2 Then
                        Return
                    End If
                    ' Selects the row above unless row 0 is already current. For example, with row
                    ' 2 current, row 1 is selected.
                    If dgvUsers.CurrentRow.Index - 1 > -1 Then
                        CType(dgvUsers(Col.TextBefore, dgvUsers.CurrentCell.RowIndex - 1), PlainTextAndImageCell).Selected = True
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True
                Case Keys.Down
                    If Not dgvUsers.Rows.Count > 2 Then
                        Return
                    End If
                    If dgvUsers.CurrentCell.RowIndex + 1 < dgvUsers.RowCount Then
                        CType(dgvUsers(Col.TextBefore, dgvUsers.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function RemoveHTMLTag(html As String) As String
        ' Only the exact spellings "<br>" and "<BR>" become line breaks. Every other tag,
        ' including other casings of br, is removed by the non-greedy pattern. For example,
        ' "a<br><b>x</b>" becomes "a" + CRLF + "x".
        html = html.Replace("<br>", vbCrLf).Replace("<BR>", vbCrLf)
        Return Regex.Replace(html, "<.*?>", "")

    End Function
    Public Function TrimClipboardText() As String
        Try

            ' Pastes the clipboard into the body box through the control's own Paste.
            txtMail.Paste()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Private Sub mnuPasteSend_Click(sender As Object, e As EventArgs) Handles mnuPasteSend.Click
        Try
            TrimClipboardText()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuCopySend_Click(sender As Object, e As EventArgs) Handles mnuCopySend.Click
        Try
            txtMail.Copy()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuCutSend_Click(sender As Object, e As EventArgs) Handles mnuCutSend.Click
        txtMail.Cut()
    End Sub
    Private Sub mnuSelectAllSend_Click(sender As Object, e As EventArgs) Handles mnuSelectAllSend.Click
        txtMail.SelectAll()
    End Sub
    ''' <summary>
    ''' Walks down the visible children whose bounds contain the point. At each level the point is
    ''' converted into the child's coordinates by subtracting its Left and Top, and the deepest
    ''' match is returned. For example, (50,40) in a child at (10,10) becomes (40,30) inside that
    ''' child. The first matching child in Controls order wins.
    ''' </summary>
    Public Shared Function FindControlAtPoint(container As Control, pos As Point) As Control
        Dim child As Control
        For Each child In container.Controls
            If child.Visible Then
                If child.Bounds.Contains(pos) Then
                    Dim foundTxtBox As Control = FindControlAtPoint(child, New Point(pos.X - child.Left, pos.Y - child.Top))
                    If foundTxtBox Is Nothing Then
                        Return child
                    Else
                        Return foundTxtBox
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    Private Sub frmMailCompose_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        Try

            ' The caption picks where focus starts. A new announcement goes straight to the body.
            ' A new mail goes to the recipient box when no recipient was filled in, and to the
            ' body otherwise. Any other view only turns off TopMost.
            Select Case Me.Text
                Case "New Announcement"
                    txtMail.Focus()
                Case "New Mail"
                    pnlTop.Height = GetPanelTopHeight(False)
                    If String.IsNullOrEmpty(txtMailUsers.Text.Trim) Then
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

    Private Sub txtSubject_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSubject.KeyDown
        Try
            ' Ctrl+Backspace without Alt deletes a whole word from the subject.
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.Back
                        RemoveWord(txtSubject)
                        e.SuppressKeyPress = True
                        Return
                End Select
            End If

            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.S
                        ' Alt+S saves only for a form whose Key is "NewMail". In any other form
                        ' the key is not suppressed.
                        If Key = "NewMail" Then
                            SaveMail()
                            e.SuppressKeyPress = True
                            Return
                        End If
                End Select
            End If
            If e.KeyCode = Keys.Escape Then
                If Not CanCloseMe(True) Then
                    Return
                End If
                Me.Close()
                e.SuppressKeyPress = True
            End If
            ' Enter in the subject moves to the body instead of being inserted.
            If e.KeyCode = Keys.Enter Then
                e.SuppressKeyPress = True
                txtMail.Focus()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblTo_Paint(sender As Object, e As PaintEventArgs) Handles lblTo.Paint
        Try
            Using drawFont As New Drawing.Font(lblTo.Font.Name, lblTo.Font.Size, FontStyle.Regular)
                ' The Tag values "MD" and "MH" choose the btn_sel2 or btn_unsel2 background. Any
                ' other tag, such as "", or the "Max" set on resize, draws no image and uses the
                ' plain caption colour. Outside the default view the image is inset by 2,3 px and
                ' shrunk by 18 px in width and 6 px in height; for example, a 60x30 clip gives
                ' (2,3,42,24). In the default view its height is fixed at 21.
                If lblTo.Tag.ToString = "MD" Then
                    lblTo.ForeColor = CONTROL_CAPTION_MOUSE_OVER_COLOR
                    If Not _defaultView Then
                        e.Graphics.DrawImage(My.Resources.btn_sel2, New Rectangle(e.ClipRectangle.X + 2, _
                        e.ClipRectangle.Y + 3, e.ClipRectangle.Width - 18, e.ClipRectangle.Height - 6))
                    Else
                        e.Graphics.DrawImage(My.Resources.btn_sel2, New Rectangle(e.ClipRectangle.X, _
                        e.ClipRectangle.Y + 5, e.ClipRectangle.Width - 12, 21))
                    End If
                ElseIf lblTo.Tag.ToString = "MH" Then
                    lblTo.ForeColor = CONTROL_CAPTION_MOUSE_OVER_COLOR
                    If Not _defaultView Then
                        e.Graphics.DrawImage(My.Resources.btn_unsel2, New Rectangle(e.ClipRectangle.X + 2, _
                        e.ClipRectangle.Y + 3, e.ClipRectangle.Width - 18, e.ClipRectangle.Height - 6))
                    Else
                        e.Graphics.DrawImage(My.Resources.btn_unsel2, New Rectangle(e.ClipRectangle.X, _
                        e.ClipRectangle.Y + 5, e.ClipRectangle.Width - 12, 21))
                    End If
                Else
                    lblTo.ForeColor = CONTROL_CAPTION_COLOR
                End If
                If Not _defaultView Then
                    TextRenderer.DrawText(e.Graphics, ModCommon.ChangeLanguageForText("To :"), drawFont, New Point(0, 2), lblTo.ForeColor)
                Else
                    TextRenderer.DrawText(e.Graphics, ModCommon.ChangeLanguageForText("To :"), drawFont, New Point(0, 1), lblTo.ForeColor)
                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblCc_Paint(sender As Object, e As PaintEventArgs) Handles lblCc.Paint
        Try
            Using drawFont As New Drawing.Font(lblCc.Font.Name, lblCc.Font.Size, FontStyle.Regular)
                ' Same scheme as lblTo_Paint, but with vertical insets of 4/8 px, or a fixed
                ' height of 22 in the default view. The Tag is compared as an object here, without
                ' ToString.
                If lblCc.Tag = "MD" Then
                    lblCc.ForeColor = CONTROL_CAPTION_MOUSE_OVER_COLOR
                    If Not _defaultView Then
                        e.Graphics.DrawImage(My.Resources.btn_sel2, New Rectangle(e.ClipRectangle.X + 2, _
                        e.ClipRectangle.Y + 4, e.ClipRectangle.Width - 18, e.ClipRectangle.Height - 8))
                    Else
                        e.Graphics.DrawImage(My.Resources.btn_sel2, New Rectangle(e.ClipRectangle.X, _
                        e.ClipRectangle.Y + 3, e.ClipRectangle.Width - 12, 22))
                    End If
                ElseIf lblCc.Tag = "MH" Then
                    lblCc.ForeColor = CONTROL_CAPTION_MOUSE_OVER_COLOR
                    If Not _defaultView Then
                        e.Graphics.DrawImage(My.Resources.btn_unsel2, New Rectangle(e.ClipRectangle.X + 2, _
                        e.ClipRectangle.Y + 4, e.ClipRectangle.Width - 18, e.ClipRectangle.Height - 8))
                    Else
                        e.Graphics.DrawImage(My.Resources.btn_unsel2, New Rectangle(e.ClipRectangle.X, _
                        e.ClipRectangle.Y + 3, e.ClipRectangle.Width - 12, 22))
                    End If
                Else
                    lblCc.ForeColor = CONTROL_CAPTION_COLOR
                End If
                If Not _defaultView Then
                    TextRenderer.DrawText(e.Graphics, ModCommon.ChangeLanguageForText("Cc :"), drawFont, New Point(0, 2), lblCc.ForeColor)
                Else
                    TextRenderer.DrawText(e.Graphics, ModCommon.ChangeLanguageForText("Cc :"), drawFont, New Point(0, 1), lblCc.ForeColor)
                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub frmMailCompose_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged

        ' Each time visibility changes, the HTML panel is re-enabled and the default-view layout
        ' is applied again.
        pnlhtml.Enabled = True
        ChangeDefaultview()
        ' The #f7f7f7 announcement background is applied only when there is a sender, the default
        ' view is active and colorchange is set.
        If Not _from = "" AndAlso _defaultView AndAlso colorchange Then
            ChangeBackgroundforAnnouncement(ColorTranslator.FromHtml("#f7f7f7"))
        End If
    End Sub
    Private Sub frmMailCompose_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            ' On minimize, drag-drop is disabled, minwin is flagged and the To label's tag is
            ' cleared. On maximize, the tag is set to "Max", which lblTo_Paint treats like no tag.
            If Me.WindowState = FormWindowState.Minimized Then
                DisablePanelforDragDrop(False)
                minwin = True
                lblTo.Tag = ""
            ElseIf Me.WindowState = FormWindowState.Maximized Then
                lblTo.Tag = "Max"
            End If
            ' The recipient input box is laid out again on every resize, whatever the window
            ' state.
            ChangeMailInputBox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
