' Drives a compose-and-read form for mail and announcements. Load configures drag-drop, paste
' menus, role-based menu visibility, the user grid and a layout chosen by the form's caption ("New
' Mail", "New Announcement" or "Announcement"), then displays a stored message when a message id
' was supplied. Preset messages are read from the database into a popup menu and appended to the
' body text box. The embedded browsers get CSS and script injected into their documents. Paint
' handlers draw separator lines and the To/Cc captions, whose highlight state comes from each
' label's Tag value ("MD" or "MH").
Imports BELREDOR.Common

Partial Public Class frmAddMail
    Inherits BELREDOR.Plugin.Details

    ''' <summary>
    ''' The whole setup runs inside one Try, so an exception stops the remaining steps and is
    ''' logged, but the form still opens with whatever was configured before the failure.
    ''' </summary>
    Private Sub frmAddMail_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Me.ToolTip1.SetToolTip(lblReply, ChangeLanguageForText("Reply Mail"))
            SetTemplateColor()
            Me.AllowDrop = True

            Me.FLPanelCC.AllowDrop = True
            Me.FLPanelTo.AllowDrop = True
            Me.txtMailUserCC2.AllowDrop = True
            Me.txtMailUser2.AllowDrop = True

            ' With built-in shortcut keys off, the recipient boxes' inner text boxes get clipboard
            ' actions only through mnuPasteMail, which replaces their default context menu.
            Me.txtMailUserCC2.TBox.ShortcutsEnabled = False
            Me.txtMailUser2.TBox.ShortcutsEnabled = False
            Me.txtMailUserCC2.TBox.ContextMenuStrip = mnuPasteMail
            Me.txtMailUser2.TBox.ContextMenuStrip = mnuPasteMail
            ' No sorting and no comparer, so both file lists keep items in the order they were
            ' added.
            Me.lsvFiles.Sorting = SortOrder.None
            Me.lsvFiles.ListViewItemSorter = Nothing
            Me.lsvAttach.Sorting = SortOrder.None
            Me.lsvAttach.ListViewItemSorter = Nothing
            ' An empty or missing role is treated as "U", so the Equals call below never runs on
            ' Nothing; any other role value shows the all-users menu.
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
            FLPanelTo.HorizontalScroll.Enabled = False
            FLPanelCC.HorizontalScroll.Enabled = False
            FLPanelCC.HorizontalScroll.Visible = False
            FLPanelTo.HorizontalScroll.Visible = False
            ctrlSvMoveTab.SetToolTip(ModCommon.ChangeLanguageForText("Switch Tab"))
            ToolTip1.SetToolTip(lblHeaderClose, "Close")

            ChangeLanguage()

            LoadCustomGroupsMenu()
            AllowDrop = True
            dgvUsers.AllowUserToAddRows = False
            ' Inserted at index 0, this read-only column becomes the first grid column and fills
            ' the remaining width; each cell shows the online-user image beside plain text.
            Dim newcol As New TextAndImageColumn(TextAndImageType.Plain)
            newcol.Image = My.Resources.useronline1
            newcol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            newcol.ReadOnly = True
            newcol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            lnkSaveAttach.TabStop = False
            dgvUsers.Columns.Insert(0, newcol)
            ' Pulls the form back when its right edge passes the virtual screen width. Example:
            ' Left 1500, Width 600, screen width 1920 gives 2100 > 1920, so Left becomes 1920 -
            ' 600 - 20 = 1300, leaving a 20 pixel margin.
            If Me.Left + Me.Width > SystemVirtualScreenWidth() Then
                Me.Left = SystemVirtualScreenWidth() - Me.Width - 20
            End If

            ' The Tags start as "" so the To/Cc paint handlers, which compare Tag with "MD" and
            ' "MH" and call Tag.ToString(), begin in the normal-colour state; the Text is blank
            ' because the captions are drawn in Paint.
            lblTo.Tag = ""
            lblCc.Tag = ""
            lblTo.Text = ""
            lblCc.Text = ""
            If pbarFileAttachment.Height > 10 Then pbarFileAttachment.Height = 10
            frmAddMail_DoggleSpellCheck()
            CenterReceivedFileItems()
            ' A recipient list filled in before loading becomes a recipient box, and ";" is
            ' appended to the text, so "a" becomes "a;".
            If Not txtMailUsers.Text.Equals("") Then
                AddMailUserBox(txtMailUsers.Text, False)
                txtMailUsers.Text = txtMailUsers.Text & ";"
                txtMailUser2.Focus()
            End If

            ' Both branches give the compose panel the same height; only the else branch also
            ' resizes the recipient box and top panel, and only for the captions "New
            ' Announcement" and "New Mail".
            If IsAnnouncement() AndAlso _defaultView = False AndAlso Me.Text = "New Announcement" Then
                pnlCompose.Height = GetComposeHeight(0)
            Else
                pnlCompose.Height = GetComposeHeight(0)
                If Me.Text.Equals("New Announcement") Then
                    pnlto.Size = New Size(pnlto.Width, 30)
                    txtMailUser2.Size() = New Size(150, 22)
                    pnlto.Padding = New Padding(0, 2, 0, 2)
                    pnlTop.Height = GetPanelTopHeight(0)
                End If
                If Me.Text.Equals("New Mail") Then
                    txtMailUser2.Size() = New Size(150, 22)
                    pnlTop.Height = GetPanelTopHeight(0)
                End If
            End If
            CheckSendBoxRTL(0)
            ChangeSpellCheckLanguage()
            tsMailCompose.Renderer = New ToolStripSystemRendererEx()
            tsMailDisplay.Renderer = New ToolStripSystemRendererEx()
            ' A message is shown only when a message id was set beforehand; its table name and
            ' sent flag travel with it.
            If Not String.IsNullOrEmpty(_msgid) Then
                DisplayMail(_msgid, _tablename, _mailsent)
            End If
            ' The header close label appears only in the default view.
            lblHeaderClose.Visible = _defaultView
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblViewLog_Click(sender As Object, e As EventArgs) Handles lblViewLog.Click
        Try
            mnuHistory.Show(lblViewLog, New Point(0, 20))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "PresetMessages"
    ''' <summary>
    ''' Maps key codes F2 through F12 to their names. Any other code, F1 included, matches no case,
    ''' so the function returns Nothing.
    ''' </summary>
    Private Function BuildFunctionKey(pkeycode As Integer) As String
        Select Case pkeycode
            Case Keys.F2
                Return "F2"
            Case Keys.F3
                Return "F3"
            Case Keys.F4
                Return "F4"
            Case Keys.F5
                Return "F5"
            Case Keys.F6
                Return "F6"
            Case Keys.F7
                Return "F7"
            Case Keys.F8
                Return "F8"
            Case Keys.F9
                Return "F9"
            Case Keys.F10
                Return "F10"
            Case Keys.F11
                Return "F11"
            Case Keys.F12
                Return "F12"
        End Select
    End Function
    ''' <summary>
    ''' Passes the clicked item's Tag, as a string, to SendPresetMessage, which looks the preset up
    ''' by that shortcut key.
    ''' </summary>
    Private Sub PresetMsg_click(sender As Object, e As EventArgs)
        Dim newItem As DynamicToolStripMenuItem = DirectCast(sender, DynamicToolStripMenuItem)
        SendPresetMessage(CStr(newItem.Tag))
    End Sub
    ''' <summary>
    ''' Rebuilds the menu from scratch on every call: one item per preset in the order the database
    ''' returns them, then a separator and a Settings item. tbrPresetMsg_Click calls it before every
    ''' show, so the menu always reflects the current database contents.
    ''' </summary>
    Public Sub ShowPresetMsgInMenu()
        Try
            Me.mnuPresetMsg.Items.Clear()
            Dim presetmsgitems As List(Of OMDB.DTO.PresetMessage) = DBHelper.OMDB.GetPresetMessages()
            Me.mnuPresetMsg.Items.AddRange((From pm As OMDB.DTO.PresetMessage In presetmsgitems Select New DynamicToolStripMenuItem(pm.ShortcutKey, pm.PresetMsg, pm.InstantSend, AddressOf PresetMsg_click)).ToArray)
            Me.mnuPresetMsg.Items.Add(New ToolStripSeparator())
            Me.mnuPresetMsg.Items.Add(New DynamicToolStripMenuItem("", ModCommon.ChangeLanguageForText("Settings"), "", AddressOf Settings_click))
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

    Private Sub Settings_click(sender As Object, e As EventArgs)
        _host.ShowSettings()
    End Sub


    ''' <summary>
    ''' An unknown shortcut key finds no preset and leaves the body unchanged. Otherwise the preset
    ''' text goes to the end of txtMail, whatever the caret position, and focus returns to the body;
    ''' nothing is sent from here.
    ''' </summary>
    Public Sub SendPresetMessage(shortcutkey As String)
        Try
            Dim pm As OMDB.DTO.PresetMessage = DBHelper.OMDB.GetPresetMsg(shortcutkey)
            If pm Is Nothing Then Return
            Me.txtMail.AppendText(pm.PresetMsg)
            Me.txtMail.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    Private Sub tbrPresetMsg_Click(sender As Object, e As EventArgs) Handles tbrPresetMsg.Click
        ShowPresetMsgInMenu()
        ' Opens the freshly built menu 30 pixels below the compose toolbar's top-left corner.
        mnuPresetMsg.Show(tsMailCompose, New Point(0, 30))

    End Sub

    ''' <summary>
    ''' Places a control of size ctlW by ctlH 10 pixels inside the form's bottom-right corner, in
    ''' the same coordinates as the form's own bounds. Example: Right 800, Bottom 600 and a 200 by
    ''' 100 control give (590, 490). After a logged exception the function ends without Return, so
    ''' callers get the empty point (0, 0).
    ''' </summary>
    Private Function GetChatToolLocation(ctlW As Short, ctlH As Short) As Point
        Dim retPoint As Point
        retPoint = New Point()
        Try
            retPoint.X = Me.Right - ctlW - 10
            retPoint.Y = Me.Bottom - ctlH - 10
            Return retPoint
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

#Region "Emoji"
    ''' <summary>
    ''' Does nothing until the browser has a document. It passes an empty style string and the
    ''' template foreground colour, in HTML form, to the page's settheme script. It then adds a
    ''' sheet at index styleSheets.length, after every existing sheet, so theme rules win over
    ''' earlier rules of equal specificity.
    ''' </summary>
    Private Sub AppendStyleSheet(wBrowser As WebBrowser)
        Try

            If wBrowser.Document Is Nothing Then
                Return
            End If
            Dim thecss As String = String.Empty
            wBrowser.Document.InvokeScript("settheme", New String() {thecss, ColorTranslator.ToHtml(Template.FORE_COLOR)})
            Dim doc As mshtml.IHTMLDocument2 = DirectCast(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2)
            Dim stylesheet As Object = DirectCast(doc.createStyleSheet("", doc.styleSheets.length), mshtml.IHTMLStyleSheet2)
            stylesheet.cssText = HtmlHelper.GetThemeCss()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Inserts the base and emoji-menu CSS at sheet index 0, ahead of any sheet added later, such
    ''' as the theme sheet from AppendStyleSheet. It then builds one script element from the helper
    ''' JavaScript plus the emoji scripts and appends it to the first head element. The emojishow2
    ''' call must come after that append, because the function is defined only by the injected
    ''' script.
    ''' </summary>
    Public Sub LoadStyleSheet(wBrowser As WebBrowser)
        Try
            Dim wbrowserName As String = wBrowser.Name

            Dim str As String = HtmlHelper.GetStyles() & vbCrLf & Emojicss.GetEmojiMenuCSS()
            Dim doc As mshtml.IHTMLDocument2 = DirectCast(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2)
            Dim stylesheet As Object = DirectCast(doc.createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            stylesheet.cssText = str
            Dim he As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim s As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim el As mshtml.IHTMLScriptElement = DirectCast(s.DomElement, mshtml.IHTMLScriptElement)

            el.text = (HtmlHelper.GetJavascript() & vbCrLf & EmojiMenu.Getemojijs()) & vbCrLf & EmojiMenu.ShowEmoji()

            he.AppendChild(s)
            If wBrowser.Document Is Nothing Then Return

            wBrowser.Document.InvokeScript("emojishow2")
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Each click creates a new Emoji window, with this form passed to its constructor, and moves
    ''' it to the mouse pointer's screen position after showing it.
    ''' </summary>
    Private Sub tbrEmotion_Click(sender As Object, e As EventArgs) Handles tbrEmotion.Click
        Me.Focus()
        emo = New Emoji(Me)
        emo.Show()
        emo.Location = Cursor.Position

        emo.BringToFront()


    End Sub

    ''' <summary>
    ''' Exceptions here are discarded without logging.
    ''' </summary>
    Private Sub TextBoxFocus()
        Try
            DisablePanelforDragDrop(True)
            txtMail.Focus()
        Catch ex As Exception

        End Try
    End Sub
#End Region
    ''' <summary>
    ''' One handler serves seven panels, and each gets the same one-pixel separator along its bottom
    ''' edge.
    ''' </summary>
    Private Sub pnlAnnline_Paint(sender As Object, e As PaintEventArgs) Handles pnlAttach.Paint, pnlLineFiles.Paint, pnlto.Paint, pnlSubject.Paint, pnlCC.Paint, pnlAnnline.Paint, pnlToolStripLine.Paint
        Try
            Dim senderReal As Panel = DirectCast(sender, Panel)
            DrawLine(senderReal, e)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Draws at y = Height - 1, the last pixel row inside the panel; a panel 30 pixels high gets
    ''' its line on row 29. The pen is disposed after each paint.
    ''' </summary>
    Private Sub DrawLine(ByVal pnl As Panel, ByVal e As PaintEventArgs)
        Try
            Using pen As New Pen(Common.Template.CONTROL_SEP_COLOR, 1)
                e.Graphics.DrawLine(pen, 0, pnl.Height - 1, pnl.Width, pnl.Height - 1)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This line is drawn only when there are no CC users and the form is not an announcement;
    ''' pnlccLine_Paint draws its line only when CC users exist, so a single separator shows in
    ''' either state.
    ''' </summary>
    Private Sub pnlLine_Paint(sender As Object, e As PaintEventArgs) Handles pnlLine.Paint
        Try
            If (FLPanelCCUsers.Controls.Count = 0) AndAlso Not IsAnnouncement() Then
                DrawLine(pnlLine, e)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub pnlCC_MouseEnter(sender As Object, e As EventArgs) Handles pnlCC.MouseEnter
    End Sub

    ''' <summary>
    ''' The exact caption "Announcement" is required; "New Announcement" does not match.
    ''' </summary>
    Private Sub pnlcenter_Paint(sender As Object, e As PaintEventArgs) Handles pnlcenter.Paint
        If Me.Text.Equals("Announcement") Then
            DrawLine(pnlcenter, e)
        End If
    End Sub

    Private Sub dgvUsers_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvUsers.CellMouseDoubleClick
        Users_click(_ctxt)
    End Sub

    ''' <summary>
    ''' Paints every cell part except the content foreground, lets RenderCellText draw the text,
    ''' then sets Handled so the grid skips its default painting and does not draw the text a second
    ''' time.
    ''' </summary>
    Private Sub dgvUsers_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgvUsers.CellPainting
        e.Paint(e.CellBounds, (System.Windows.Forms.DataGridViewPaintParts.Background Or
          (System.Windows.Forms.DataGridViewPaintParts.Border Or
          (System.Windows.Forms.DataGridViewPaintParts.ContentBackground Or
          (System.Windows.Forms.DataGridViewPaintParts.ErrorIcon Or
          (System.Windows.Forms.DataGridViewPaintParts.Focus _
                      Or System.Windows.Forms.DataGridViewPaintParts.SelectionBackground))))))

        RenderCellText(e, Me.dgvUsers)
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Enter and Tab in the grid call Users_click with _ctxt. KeyDown below handles the same keys
    ''' and also suppresses them.
    ''' </summary>
    Private Sub dgvUsers_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles dgvUsers.PreviewKeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Enter, Keys.Tab
                    Users_click(_ctxt)

            End Select
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Up and Down are handled here only when the grid has more than 2 rows; with 2 or fewer the
    ''' grid's own navigation applies. At the edges the key is still suppressed without moving: with
    ''' 5 rows, Up at index 0 tests -1 &gt; -1 and Down at index 4 tests 5 &lt; 5, both false.
    ''' </summary>
    Private Sub dgvUsers_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvUsers.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Enter, Keys.Tab
                    Users_click(_ctxt)
                    e.SuppressKeyPress = True
                Case Keys.Up
                    If Me.dgvUsers.Rows.Count > 2 Then
                        If (dgvUsers.CurrentRow.Index - 1) > -1 Then
                            DirectCast(dgvUsers.Item(0, dgvUsers.CurrentCell.RowIndex - 1), PlainTextAndImageCell).Selected = True
                            dgvUsers.Focus()
                        End If
                        e.SuppressKeyPress = True
                    End If
                Case Keys.Down
                    If Me.dgvUsers.Rows.Count > 2 Then
                        If dgvUsers.CurrentCell.RowIndex + 1 < dgvUsers.RowCount Then
                            DirectCast(dgvUsers.Item(0, dgvUsers.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                            dgvUsers.Focus()
                        End If
                        e.SuppressKeyPress = True
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The two exact spellings "&lt;br&gt;" and "&lt;BR&gt;" become line breaks first; the
    ''' non-greedy pattern then removes each remaining tag on its own. Example:
    ''' "a&lt;br&gt;&lt;b&gt;b&lt;/b&gt;" becomes "a", a new line, then "b". Other forms such as
    ''' "&lt;br/&gt;" are removed without adding a line break.
    ''' </summary>
    Public Function RemoveHTMLTag(html As String) As String

        html = html.Replace("<br>", vbNewLine).Replace("<BR>", vbNewLine)
        Return System.Text.RegularExpressions.Regex.Replace(html, "<.*?>", "")
    End Function


    ''' <summary>
    ''' Pastes the clipboard into the body through the text box's own Paste. The function has no
    ''' Return, so it yields Nothing, and mnuPasteSend_Click ignores the result.
    ''' </summary>
    Public Function TrimClipboardText() As String
        Try

            txtMail.Paste()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Private Sub pnlccLine_Paint(sender As Object, e As PaintEventArgs) Handles pnlccLine.Paint
        If FLPanelCCUsers.Controls.Count > 0 Then
            DrawLine(pnlccLine, e)
        End If
    End Sub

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
    ''' Escape closes the received announcement, with any error discarded. Ctrl without Alt then
    ''' adds select-all for the whole browser document (A) and routes copying to CopyReceive (C).
    ''' </summary>
    Private Sub webrMail_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles webrMail.PreviewKeyDown

        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    ClosedReceivedAnnouncement()
            End Select
        Catch ex As Exception
        End Try

        If (e.Control AndAlso Not e.Alt) Then
            Select Case e.KeyCode

                Case Keys.A
                    webrMail.Document.ExecCommand("SelectAll", False, Nothing)
                Case Keys.C
                    CopyReceive()

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Searches depth first for the deepest visible control under pos, given in the container's
    ''' client coordinates. The first matching child in Controls order wins, and the point is
    ''' shifted into that child's coordinates before recursing: a child at (10, 20) receives (15,
    ''' 25) as (5, 5). Hidden children and their descendants are skipped, and Nothing means no
    ''' visible child contains the point.
    ''' </summary>
    Public Shared Function FindControlAtPoint(container As Control, pos As Point) As Control
        Dim child As Control

        For Each child In container.Controls
            If child.Visible Then
                If child.Bounds.Contains(pos) Then
                    Dim foundChild As Control = FindControlAtPoint(child, New Point(pos.X - child.Left, pos.Y - child.Top))
                    If foundChild Is Nothing Then
                        Return child
                    Else
                        Return foundChild
                    End If
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Chooses the first focus by caption: a new announcement starts in the body, and a new mail
    ''' starts in the recipient box while no recipients are filled in, otherwise in the body. Any
    ''' other caption only drops TopMost.
    ''' </summary>
    Private Sub frmAddMail_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            Select Case Me.Text
                Case "New Announcement"
                    txtMail.Focus()
                Case "New Mail"
                    pnlTop.Height = GetPanelTopHeight(0)

                    If String.IsNullOrEmpty(txtMailUsers.Text.Trim()) Then
                        txtMailUser2.Focus()
                        Return
                    End If
                    txtMail.Focus()
                Case Else
                    Me.TopMost = False
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Ctrl+Backspace deletes a word from the subject. Alt+S saves only when Key is "NewMail".
    ''' Escape closes the form only when CanCloseMe(1) allows it. Enter is suppressed and moves
    ''' focus to the body, so the subject never gets a line break.
    ''' </summary>
    Private Sub txtSubject_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSubject.KeyDown

        Try
            If (e.Control AndAlso Not e.Alt) Then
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
                        If Me.Key = "NewMail" Then
                            SaveMail()
                            e.SuppressKeyPress = True
                            Return
                        End If

                End Select
            End If
            If e.KeyCode = Keys.Escape Then
                If CanCloseMe(1) = False Then
                    Return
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
    ''' Tag "MD" draws the selected button image and "MH" the unselected one, both with the
    ''' mouse-over caption colour; any other Tag uses the normal caption colour. Example: a 60 by 30
    ''' clip outside the default view gives the rectangle (2, 3, 42, 24). The text is drawn with a
    ''' regular-style copy of the label font, disposed after painting.
    ''' </summary>
    Private Sub lblTo_Paint(sender As Object, e As PaintEventArgs) Handles lblTo.Paint
        Try
            Using normalFont As Font = New Font(lblTo.Font.Name, lblTo.Font.Size, FontStyle.Regular)

                If lblTo.Tag.ToString() = "MD" Then
                    lblTo.ForeColor = Common.Template.CONTROL_CAPTION_MOUSE_OVER_COLOR
                    If _defaultView = False Then
                        e.Graphics.DrawImage(My.Resources.btn_sel2, New Rectangle(e.ClipRectangle.X + 2, e.ClipRectangle.Y + 3, e.ClipRectangle.Width - 18, e.ClipRectangle.Height - 6))
                    Else
                        e.Graphics.DrawImage(My.Resources.btn_sel2, New Rectangle(e.ClipRectangle.X, e.ClipRectangle.Y + 5, e.ClipRectangle.Width - 12, 21))
                    End If
                ElseIf lblTo.Tag.ToString() = "MH" Then
                    lblTo.ForeColor = Common.Template.CONTROL_CAPTION_MOUSE_OVER_COLOR
                    If _defaultView = False Then
                        e.Graphics.DrawImage(My.Resources.btn_unsel2, New Rectangle(e.ClipRectangle.X + 2, e.ClipRectangle.Y + 3, e.ClipRectangle.Width - 18, e.ClipRectangle.Height - 6))
                    Else
                        e.Graphics.DrawImage(My.Resources.btn_unsel2, New Rectangle(e.ClipRectangle.X, e.ClipRectangle.Y + 5, e.ClipRectangle.Width - 12, 21))
                    End If
                Else
                    lblTo.ForeColor = Common.Template.CONTROL_CAPTION_COLOR
                End If
                If _defaultView = False Then
                    TextRenderer.DrawText(e.Graphics, ModCommon.ChangeLanguageForText("To:"), normalFont, New Point(0, 2), lblTo.ForeColor)
                Else
                    TextRenderer.DrawText(e.Graphics, ModCommon.ChangeLanguageForText("To:"), normalFont, New Point(0, 1), lblTo.ForeColor)

                End If
            End Using
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Mirrors lblTo_Paint with slightly different offsets: a 60 by 30 clip outside the default
    ''' view gives (2, 4, 42, 22), and the default view uses a fixed height of 22 at y + 3.
    ''' </summary>
    Private Sub lblCc_Paint(sender As Object, e As PaintEventArgs) Handles lblCc.Paint
        Try
            Using normalFont As Font = New Font(lblCc.Font.Name, lblCc.Font.Size, FontStyle.Regular)


                If lblCc.Tag = "MD" Then
                    lblCc.ForeColor = Common.Template.CONTROL_CAPTION_MOUSE_OVER_COLOR
                    If _defaultView = False Then
                        e.Graphics.DrawImage(My.Resources.btn_sel2, New Rectangle(e.ClipRectangle.X + 2, e.ClipRectangle.Y + 4, e.ClipRectangle.Width - 18, e.ClipRectangle.Height - 8))
                    Else
                        e.Graphics.DrawImage(My.Resources.btn_sel2, New Rectangle(e.ClipRectangle.X, e.ClipRectangle.Y + 3, e.ClipRectangle.Width - 12, 22))
                    End If
                ElseIf lblCc.Tag = "MH" Then
                    lblCc.ForeColor = Common.Template.CONTROL_CAPTION_MOUSE_OVER_COLOR

                    If _defaultView = False Then
                        e.Graphics.DrawImage(My.Resources.btn_unsel2, New Rectangle(e.ClipRectangle.X + 2, e.ClipRectangle.Y + 4, e.ClipRectangle.Width - 18, e.ClipRectangle.Height - 8))
                    Else
                        e.Graphics.DrawImage(My.Resources.btn_unsel2, New Rectangle(e.ClipRectangle.X, e.ClipRectangle.Y + 3, e.ClipRectangle.Width - 12, 22))
                    End If
                Else
                    lblCc.ForeColor = Common.Template.CONTROL_CAPTION_COLOR
                End If
                If _defaultView = False Then
                    TextRenderer.DrawText(e.Graphics, ModCommon.ChangeLanguageForText("Cc:"), normalFont, New Point(0, 2), lblCc.ForeColor)
                Else
                    TextRenderer.DrawText(e.Graphics, ModCommon.ChangeLanguageForText("Cc:"), normalFont, New Point(0, 1), lblCc.ForeColor)

                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every visibility change, hiding included, so the html panel is re-enabled and the
    ''' default view is re-applied each time. The #f7f7f7 background is applied only when there is a
    ''' sender, the default view is on and colorchange is set.
    ''' </summary>
    Private Sub frmAddMail_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        pnlhtml.Enabled = True
        Me.ChangeDefaultview()
        If _from <> "" Then
            If _defaultView Then
                If colorchange Then
                    Me.ChangeBackgroundforAnnouncement(ColorTranslator.FromHtml("#f7f7f7"))
                End If
            End If
        End If
        If webrMail.Visible Then
            webrMail.Document.Focus()
        End If
    End Sub

End Class
