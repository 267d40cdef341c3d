' Shows one received mail or announcement in a tabbed host window. Load sets up tooltips, theme
' colours, the browser scripting helper, the user role and the layout, and then calls DisplayMail
' when a message id has already been assigned. The browser styling methods inject theme CSS and
' script into the loaded document. Attachment downloads start in DownloadFile, which sends one
' request per original file name; progress is summed from FileWorkers, and DownloadFileCompleted
' updates the list item and the stored attachment list, and can queue audio for autoplay. Closing
' removes the form's keys from the host's collections before the form closes.
Imports BELREDOR.Common


Imports BELREDOR.Common.Modcommon
Imports System.IO

Imports System.Text.RegularExpressions

Imports System.Drawing
Imports System.Linq


Imports BELREDOR.Plugin
Imports System.Drawing.Drawing2D
Imports System.Text
Imports System.ComponentModel

Imports BELREDOR.User
Imports NAudio.Wave
Imports NAudio.Dsp

Partial Public Class frmMailDisplay
    Inherits BELREDOR.Plugin.Details
    Implements BELREDOR.Plugin.IMailForm
    Private Sub frmMailDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ToolTip1.SetToolTip(Me.lblReply, ModCommon.ChangeLanguageForText("Reply Mail"))
            InitSlimScrollBars()
            SetTemplateColor()
            Me.AllowDrop = True
            ' The body's links (openinnewtab, openurl) call this helper.
            webrMail.ObjectForScripting = New ChatScriptHelper(Me)

            ' Automatic sorting is turned off so the attachment list keeps its items in the order
            ' they were added.
            Me.lsvFiles.Sorting = SortOrder.None
            Me.lsvFiles.ListViewItemSorter = Nothing

            ' An empty or null role from the host falls back to "U", so later string comparisons
            ' never meet Nothing.
            userrole = _host.GetCurrentUserRole()
            If String.IsNullOrEmpty(userrole) Then
                userrole = "U"
            End If
            If (userrole.Equals("U")) Then
            End If

            AddHandlers()
            ctrlSvMoveTab.SetToolTip(ModCommon.ChangeLanguageForText("Switch Tab"))
            ToolTip1.SetToolTip(Me.lblHeaderClose, "Close")
            ChangeLanguage()

            LoadCustomGroupsMenu()

            Me.AllowDrop = True

            Dim tindex As New TextAndImageColumn(TextAndImageType.Plain)
            tindex.Image = My.Resources.useronline1

            tindex.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            tindex.ReadOnly = True

            tindex.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

            Me.lnkSaveAttach.TabStop = False
            ' Keeps the window inside the virtual screen: with Left 1500, Width 800 and a screen
            ' width of 1920, the right edge is 2300, so Left becomes 1920 - 800 - 20 = 1100.
            If ((Me.Left) + (Me.Width) > (BELREDOR.Common.Modcommon.SystemVirtualScreenWidth())) Then
                Me.Left = CInt(BELREDOR.Common.Modcommon.SystemVirtualScreenWidth() - Me.Width - 20)
            End If

            ' The attachment progress bar is capped at 10 pixels high, whatever height the
            ' designer gave it.
            If pbarFileAttachment.Height > 10 Then
                pbarFileAttachment.Height = 10
            End If

            frmMailDisplay_DoggleSpellCheck()
            CenterReceivedFileItems()

            ' The condition is false only for an announcement outside the default view whose title
            ' is "New Announcement"; in every other case the top panel height is reset for the
            ' titles "New Announcement" and "New Mail".
            If Not IsAnnouncement() OrElse
           _defaultView OrElse
           Me.Text <> "New Announcement" Then
                If Me.Text.Equals("New Announcement") Then
                    Me.pnlTop.Height = GetPanelTopHeight(False)
                End If
                If Me.Text.Equals("New Mail") Then
                    Me.pnlTop.Height = GetPanelTopHeight(False)
                End If
            End If

            CheckSendBoxRTL(False)
            ChangeSpellCheckLanguage()
            Me.tsMailDisplay.Renderer = New ToolStripSystemRendererEx
            ' The message is shown only when _msgid was set before the form loaded; otherwise the
            ' content stays empty until DisplayMail is called elsewhere.
            If Not String.IsNullOrEmpty(_msgid) Then
                DisplayMail(_msgid, _tablename, _mailsent)
            End If
            ' The header close label appears only when the form is hosted in the default (tabbed)
            ' view.
            lblHeaderClose.Visible = _defaultView

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblViewLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblViewLog.Click
        Try
            ' Opens the history menu just under the label, 20 pixels below its top-left corner.
            Me.mnuHistory.Show(Me.lblViewLog, New Point(0, 20))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the key codes F2 to F12 to their names; any other code leaves the string unassigned, so
    ''' the result is Nothing.
    ''' </summary>
    Private Function BuildFunctionKey(pkeycode As Integer) As String
        Dim shortcutkey As String
        Select Case pkeycode
            Case Keys.F2
                shortcutkey = "F2"
            Case Keys.F3
                shortcutkey = "F3"
            Case Keys.F4
                shortcutkey = "F4"
            Case Keys.F5
                shortcutkey = "F5"
            Case Keys.F6
                shortcutkey = "F6"
            Case Keys.F7
                shortcutkey = "F7"
            Case Keys.F8
                shortcutkey = "F8"
            Case Keys.F9
                shortcutkey = "F9"
            Case Keys.F10
                shortcutkey = "F10"
            Case Keys.F11
                shortcutkey = "F11"
            Case Keys.F12
                shortcutkey = "F12"
        End Select

        Return shortcutkey
    End Function

    Private Sub PresetMsg_click(ByVal sender As Object, ByVal e As EventArgs)
        Dim dynaitem As DynamicToolStripMenuItem
        ' Each preset menu item carries its shortcut key string in Tag, and that string is what
        ' SendPresetMessage receives.
        dynaitem = DirectCast(sender, DynamicToolStripMenuItem)
        SendPresetMessage(CStr(dynaitem.Tag))
    End Sub

    Public Sub ShowPresetMsgInMenu()
        Try
            DBHelper.OMDB.GetPresetMessages()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub Settings_click(ByVal sender As Object, ByVal e As EventArgs)
        _host.ShowSettings()
    End Sub

    Sub SendPresetMessage(ByVal shortcutkey As String)
        Try
            DBHelper.OMDB.GetPresetMsg(shortcutkey)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Places a control of the given size 10 pixels in from the form's right and bottom edges: with
    ''' Right 1000 and ctlW 200, X becomes 790. If an exception is logged, the function returns an
    ''' empty Point.
    ''' </summary>
    Private Function GetChatToolLocation(ctlW As Int16, ctlH As Int16) As Point
        Dim pp As New Point
        Try
            pp.X = Me.Right - ctlW - 10
            pp.Y = Me.Bottom - ctlH - 10

            Return pp
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Runs the page's settheme script with an empty theme name and the template fore colour as an
    ''' HTML colour. It then adds a stylesheet after every existing one, so its theme rules win over
    ''' earlier rules of equal specificity.
    ''' </summary>
    Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            If wBrowser.Document Is Nothing Then
                Exit Sub
            End If
            Dim theme As String = String.Empty
            ' New String(1) creates a two-element array, which holds the two script arguments.
            wBrowser.Document.InvokeScript("settheme", New String(1) {theme, ColorTranslator.ToHtml(Template.FORE_COLOR)})
            ' add a new stylesheet after the existing ones and set its css
            Dim doc As mshtml.IHTMLDocument2 = CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2)
            ' Passing styleSheets.length as the index appends the new sheet at the end of the
            ' collection.
            Dim ss As Object = CType(doc.createStyleSheet("", doc.styleSheets.length), mshtml.IHTMLStyleSheet2)
            Dim themeculture As String = HtmlHelper.GetThemeCss
            ' Only the mail browser also receives the slim scroll bar CSS.
            If wBrowser Is webrMail Then
                themeculture &= vbNewLine & HtmlHelper.GetMailSlimScrollBarCSS
            End If

            ss.cssText = themeculture
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Inserts the base styles and emoji CSS as the first stylesheet (index 0), so any sheet added
    ''' later, such as the one from AppendStyleSheet, can override them. It then appends one script
    ''' block to the head and calls emojishow2, which relies on that script already being in the
    ''' document.
    ''' </summary>
    Public Sub LoadStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            Dim wname As String = wBrowser.Name

            Dim ss As Object = CType(CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            Dim isMailBrowser As Boolean = wBrowser Is webrMail
            Dim themeculture As String = HtmlHelper.GetStyles & vbNewLine & Emojicss.GetEmojiMenuCSS
            If isMailBrowser Then
                themeculture &= vbNewLine & HtmlHelper.GetMailSlimScrollBarCSS
            End If
            ss.cssText = themeculture
            ' Assumes the document has a head element; if it does not, the exception is caught and
            ' logged.
            Dim headerChatbox As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptelChatbox As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim scriptChatboxObject As mshtml.IHTMLScriptElement = CType(scriptelChatbox.DomElement, mshtml.IHTMLScriptElement)
            ' The script block combines the general script with the emoji scripts; the mail
            ' browser also gets the slim scroll bar script.
            Dim jsculture As String = HtmlHelper.GetJavascript & vbNewLine & EmojiMenu.Getemojijs() & vbNewLine & EmojiMenu.ShowEmoji()
            If isMailBrowser Then
                jsculture &= vbNewLine & HtmlHelper.GetMailSlimScrollBarJS
            End If
            scriptChatboxObject.text = jsculture
            headerChatbox.AppendChild(scriptelChatbox)


            If wBrowser.Document IsNot Nothing Then
                wBrowser.Document.InvokeScript("emojishow2")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub TextBoxFocus()
        Try
            DisablePanelforDragDrop(True)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' One paint handler serves three separator panels and draws a bottom rule on each.
    ''' </summary>
    Private Sub pnlAnnline_Paint(sender As Object, e As PaintEventArgs) Handles pnlLineFiles.Paint, pnlAnnline.Paint, pnlToolStripLine.Paint
        Try
            Dim pnl As Panel = CType(sender, Panel)
            DrawLine(pnl, e)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DrawLine(pnl As Panel, e As PaintEventArgs)
        Try
            Using borders As New Pen(Template.CONTROL_SEP_COLOR, 1)
                ' The line is drawn at Height - 1 because that is the last pixel row inside the
                ' panel.
                e.Graphics.DrawLine(borders, 0, pnl.Height - 1, pnl.Width, pnl.Height - 1)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' pnlLine draws its rule only when there are no CC users and the form is not an announcement;
    ''' pnlccLine draws only when CC users exist, so the two separators never draw at the same time.
    ''' </summary>
    Private Sub pnlLine_Paint(sender As Object, e As PaintEventArgs) Handles pnlLine.Paint
        Try
            If FLPanelCCUsers.Controls.Count = 0 Then
                If IsAnnouncement() Then
                    Exit Sub
                End If
                DrawLine(pnlLine, e)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' The centre separator is drawn only when the window title is exactly "Announcement".
    ''' </summary>
    Private Sub pnlcenter_Paint(sender As Object, e As PaintEventArgs) Handles pnlcenter.Paint
        If Me.Text.Equals("Announcement") Then
            DrawLine(pnlcenter, e)
        End If
    End Sub

    ''' <summary>
    ''' Only the exact forms "&lt;br&gt;" and "&lt;BR&gt;" become line breaks; the lazy pattern then
    ''' strips each tag on its own, so "&lt;b&gt;Hi&lt;/b&gt;&lt;br&gt;there" becomes "Hi", a
    ''' newline and "there". Other forms, such as "&lt;br/&gt;", are removed without leaving a
    ''' break.
    ''' </summary>
    Function RemoveHTMLTag(ByVal html As String) As String
        html = html.Replace("<br>", vbNewLine).Replace("<BR>", vbNewLine)
        Return Regex.Replace(html, "<.*?>", String.Empty)

    End Function

    Function TrimClipboardText() As String
        Try
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    Private Sub pnlccLine_Paint(sender As Object, e As PaintEventArgs) Handles pnlccLine.Paint
        If FLPanelCCUsers.Controls.Count > 0 Then
            DrawLine(pnlccLine, e)
        End If
    End Sub


    ''' <summary>
    ''' Escape closes the received item. Ctrl without Alt plus A selects the whole document, and
    ''' Ctrl plus C copies through CopyReceive. Errors from the Escape path are swallowed, but the
    ''' Ctrl block is outside the Try.
    ''' </summary>
    Private Sub webrMail_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles webrMail.PreviewKeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    ClosedReceivedAnnouncement()

            End Select

        Catch ex As Exception

        End Try


        If e.Control = True AndAlso e.Alt = False Then
            Select Case e.KeyCode

                Case Keys.A
                    webrMail.Document.ExecCommand("SelectAll", False, Nothing)

                Case Keys.C
                    CopyReceive()
            End Select
        End If

    End Sub
    ''' <summary>
    ''' Returns the deepest visible control under a point given in the container's client
    ''' coordinates. The point is shifted by each child's Left and Top before the recursion: a child
    ''' at (10,20) hit at (15,25) is searched with (5,5). The first matching child in Controls order
    ''' wins; Nothing means no visible child contains the point.
    ''' </summary>
    Public Shared Function FindControlAtPoint(container As Control, pos As Point) As Control
        Dim child As Control
        For Each child In container.Controls
            If child.Visible = True Then
                If child.Bounds.Contains(pos) Then
                    Dim linkPanel = FindControlAtPoint(child, New Point(pos.X - child.Left, pos.Y - child.Top))

                    If linkPanel Is Nothing Then
                        Return child
                    Else
                        Return linkPanel
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A "New Mail" window gets its top panel height reset, and a "New Announcement" window keeps
    ''' its TopMost state. Any other title turns TopMost off once the form is first shown.
    ''' </summary>
    Private Sub frmMailDisplay_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            Select Case Me.Text


                Case "New Announcement"

                Case "New Mail"

                    Me.pnlTop.Height = GetPanelTopHeight(False)
                Case Else

                    Me.TopMost = False

            End Select

        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' When the form is hidden, playback is stopped if either audio engine is in use; otherwise
    ''' only the playing status is hidden. Every visibility change re-enables the HTML panel and
    ''' reapplies the default view layout.
    ''' </summary>
    Private Sub frmMailDisplay_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Not Me.Visible Then
            If _usingDirectShow OrElse _usingNAudio Then
                StopAudioPlayback()
            Else
                HidePlayingStatus()
            End If
        End If
        Me.pnlhtml.Enabled = True
        ChangeDefaultview()

        If _from <> "" Then
            ' The light grey background is applied only when a sender is set, the form is in the
            ' default view and colorchange is set.
            If _defaultView AndAlso colorchange Then
                ChangeBackgroundforAnnouncement(ColorTranslator.FromHtml("#f7f7f7"))
            End If
        End If
        ' Focusing the document sends key presses to the browser, so the PreviewKeyDown shortcuts
        ' work right after the form appears.
        If webrMail.Visible = True AndAlso webrMail.Document IsNot Nothing Then
            webrMail.Document.Focus()
        End If

    End Sub
    Private Sub frmMailDisplay_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            ' Minimising records the state in minwin and calls DisablePanelforDragDrop with False
            ' before the input box is adjusted.
            If Me.WindowState = FormWindowState.Minimized Then
                DisablePanelforDragDrop(False)
                minwin = True
            ElseIf Me.WindowState = FormWindowState.Normal Then

            Else

            End If
            ChangeMailInputBox()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub ChangeMailInputBox()
        Try
            If Me.Visible Then


            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Mail forms are removed from the mail collection by Key; announcements are removed under both
    ''' _messageId and Key, so no entry is left under either. The inner Try makes sure Me.Close
    ''' still runs if the host bookkeeping throws.
    ''' </summary>
    Private Sub ClosedReceivedAnnouncement()
        Try
            Try
                If IsMail() Then
                    _host.MailCollection().Remove(Key)
                Else
                    _host.AnnouncementCollection().Remove(_messageId)
                    _host.AnnouncementCollection().Remove(Key)
                End If

                If _defaultView Then
                    _host.CloseTab(Me.Text, False)
                End If

            Catch ex As Exception
                LogData(ex)
            End Try

            Me.Close()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub mnuclose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuclose.Click
        Try
            ' For a merged announcement, the host is told to close only this entry before the
            ' shared close path runs.
            If IsValidMergeAnnouncement() Then
                _host.ClosedMeOnly(Key)
            End If
            ClosedReceivedAnnouncement()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub CheckLength()
    End Sub

    ''' <summary>
    ''' Prints _stringToPrint one page at a time and removes the printed part from the field. The
    ''' measuring area is one line shorter than the margins, so a partly fitting last line is not
    ''' clipped. For example, with 5000 characters of which 1800 fit, 1800 are drawn, 3200 are kept
    ''' and HasMorePages is True.
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        Try
            Dim charactersOnPage As Integer = 0
            Dim linesPerPage As Integer = 0

            ' Sets the value of charactersOnPage to the number of characters  
            ' of stringToPrint that will fit within the bounds of the page.
            Dim Font As Font = Me.Font
            Dim sFormat As New StringFormat()
            Dim rectf As New RectangleF(e.MarginBounds.Left, e.MarginBounds.Top, e.MarginBounds.Width, e.MarginBounds.Height)
            Dim sizef As New SizeF(e.MarginBounds.Width, e.MarginBounds.Height - Font.GetHeight(e.Graphics))
            sFormat.Trimming = StringTrimming.Word

            e.Graphics.MeasureString(_stringToPrint, Font, sizef, sFormat, charactersOnPage, linesPerPage)

            ' Draws the string within the bounds of the page
            Dim s As String = _stringToPrint.Substring(0, charactersOnPage)
            e.Graphics.DrawString(s, Font, Brushes.Black, rectf, sFormat)

            ' Remove the portion of the string that has been printed.
            If charactersOnPage < _stringToPrint.Length Then
                _stringToPrint = _stringToPrint.Substring(charactersOnPage)

                ' Check to see if more pages are to be printed.
                e.HasMorePages = True
            Else
                e.HasMorePages = False
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Points the form at a different stored message and re-registers it under a new key; msgid
    ''' "42" gives the key "M_42". The old key is captured first so ChangeTabTitle can still find
    ''' the existing tab. A failed remove or add is only logged.
    ''' </summary>
    Sub EditValues(ByVal msgid As String, ByVal tablename As String, ByVal mailsent1 As Boolean)
        Dim ekey As String = Key

        Try
            _host.MailCollection().Remove(Key)
        Catch ex As Exception
            LogData(ex)
        End Try
        ' Recipients and the custom group name are cleared, so nothing from the previous message
        ' carries over to the new one.
        Mailusers.Clear()
        _cgname = ""
        TogUsers = ""
        _msgid = msgid
        _tablename = tablename
        _mailsent = mailsent1
        Key = String.Format("M_{0}", _msgid)
        ImageKey = "Mail"
        Me.Tag = "M"
        Me.Text = "Mail"
        _mailsame = True
        _host.ChangeTabTitle(ekey, Me.Text, String.Format("M_{0}", _msgid), Me)
        Try
            _host.MailCollection().Add(Key, Me)
        Catch ex As Exception
            LogData(ex)
        End Try
        SetHeaderTitle()
    End Sub
    ''' <summary>
    ''' Deletes the word to the left of the caret, together with any non-word characters after it,
    ''' and leaves the text after the caret unchanged. With "hello world  " and the caret at 13, the
    ''' match is "world  " at index 6, so the text becomes "hello " and the caret moves to 6.
    ''' </summary>
    Private Sub RemoveWord(box As TextBox)
        Try


            Dim pattern As String = "(^\W)?\w*\W*$"
            Dim rx As New Regex(pattern, RegexOptions.Compiled)

            ' Only the range from 0 to the caret is searched, so the $ anchor matches at the caret
            ' and not at the end of the text.
            Dim leftword As Match = rx.Match(box.Text, 0, box.SelectionStart)

            If leftword.Success Then
                box.Text = box.Text.Remove(leftword.Index, leftword.Length)
                box.SelectionStart = leftword.Index
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub DownloadFile(fileName As String)
        Try
            ' When files are not kept on the server, the sender must be online to supply the file;
            ' an offline or inactive sender gets a message and no request is sent.
            If Not PLUGIN_HOST.IsSaveFileOnServer Then
                Dim senderUser As UserInfo = UserServices.GetUser(_uid)
                If senderUser IsNot Nothing Then
                    Dim status As UserStatus = senderUser.UserStatus
                    If status = UserStatus.Offline OrElse status = UserStatus.Inactive Then
                        MessageBox.Show(String.Format("{0} " & ModCommon.ChangeLanguageForText("is not online! Try again later"), senderUser.Name), BELREDOR.Common.Modcommon.PRODUCT_NAME)
                        Exit Sub
                    End If
                End If
            End If

            Dim fnAndGuid As String = GetOrgFileName(fileName)

            If _downloadList Is Nothing Then
                _downloadList = New System.Collections.Generic.List(Of String)
            End If


            ' Requests are tracked by original file name, so repeated clicks send no duplicate
            ' request until RemoveDownloadFile clears the entry on completion.
            If Not _downloadList.Contains(fnAndGuid) Then
                _downloadList.Add(fnAndGuid)
                SendDownloadFileRequest(fileName)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub


    Sub SendDownloadFileRequest(ByVal fileName As String)
        Try
            Dim folder As String = String.Empty
            If IsMail() Then
                ' Mail requests name the sent or inbox folder; announcements pass an empty folder.
                ' The form's Tag goes along as the item type ("M" once EditValues has run).
                folder = CStr(IIf(_mailsent, "MailSent", "MailInbox"))
            End If
            MailActions.SendDownloadFileRequest(_messageId, fileName, _fromJid, CStr(Me.Tag), folder, _receiveddate, _remoteServerID, _from)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Each file worker counts for 100 units of the bar, and the value is the sum of their
    ''' Progress: three workers with progress 100, 50 and 0 give a maximum of 300 and a value of
    ''' 150. More than 327 workers overflow Int16, and that exception is logged.
    ''' </summary>
    Public Sub UpdateProgressBar()
        Try
            If FileWorkers Is Nothing Then
                Exit Sub
            End If
            Dim tmax As Int16 = CShort(FileWorkers.Count) * 100
            If pbarFileAttachment.Maximum <> tmax Then
                pbarFileAttachment.Maximum = tmax
            End If
            If pbarFileAttachment.Visible = False Then
                pbarFileAttachment.Visible = True
            End If
            Dim fileworker As FileWorker
            Dim total As Int16

            For Each k As String In FileWorkers.Keys
                fileworker = CType(FileWorkers(k), FileWorker)
                total += fileworker.Progress
            Next
            Me.pbarFileAttachment.Value = total
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Clears the pending request, hides the bar once no workers remain, and renames the matching
    ''' list item to the saved file name. Its Tag becomes the full path: the given path for
    ''' announcements, or the sent or inbox folder for mail. It then rewrites the stored attachment
    ''' list.
    ''' </summary>
    Public Sub DownloadFileCompleted(fileFullPath As String)
        Try

            Dim fileName As String = Path.GetFileName(fileFullPath)
            RemoveDownloadFile(fileName)
            If FileWorkers.Count = 0 Then
                pbarFileAttachment.Value = 0
                pbarFileAttachment.Visible = False
            End If

            Dim orgfn As String = GetOrgFileName(fileName)

            For Each item As ListViewItem In Me.lsvFiles.Items
                ' Items are matched by original name because the saved file name can differ from
                ' the requested one; only the first match is updated.
                If GetOrgFileName(item.Name) = orgfn Then
                    item.Text = TrimFile(fileName)
                    item.Name = fileName

                    If IsAnnouncement() Then
                        item.Tag = fileFullPath
                    Else
                        item.Tag = Path.Combine(If(_mailsent, _mailSentPath, _mailInboxPath), fileName)
                    End If


                    Exit For
                End If
            Next
            UpdateDownloadFile(fileName)

            ' With autoplay on, completed audio and video files of an announcement join a queue
            ' without duplicates. Playback starts from index 0 only when neither engine is playing
            ' and the playing row is hidden.
            If IsAnnouncement() AndAlso PLUGIN_HOST.GetAutoPlayAnnouncement() Then
                Dim ext As String = Path.GetExtension(fileFullPath).ToLower()
                Dim audioExts() As String = {".mp3", ".wav", ".m4a", ".aac", ".wma", ".flac", ".mp4", ".mkv", ".mov"}
                If Array.IndexOf(audioExts, ext) >= 0 Then
                    ' Add to queue
                    If _audioQueue Is Nothing Then
                        _audioQueue = New System.Collections.Generic.List(Of String)
                    End If
                    If Not _audioQueue.Contains(fileFullPath) Then
                        _audioQueue.Add(fileFullPath)
                    End If
                    ' Start playback if nothing is playing
                    If Not _usingDirectShow AndAlso Not _usingNAudio AndAlso Not pnlPlayingRow.Visible Then
                        _audioCurrentIndex = 0
                        PlayAudioAtIndex(0)
                    End If
                End If
            End If


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Sub RemoveDownloadFile(filename As String)
        Try
            If _downloadList Is Nothing Then
                Exit Sub
            End If
            ' Removal also uses the original name, so the completed file matches its pending
            ' request.
            _downloadList.Remove(GetOrgFileName(filename))


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the semicolon-separated FilesAttached value of a stored mail, replacing the entry
    ''' whose original name matches the new file. Sent mail stores a full path in the sent folder;
    ''' inbox mail stores the bare name. For example, "x;y;" with y matching becomes
    ''' "x;&lt;new&gt;;". Empty entries are dropped, and each kept entry ends with a semicolon.
    ''' </summary>
    Private Sub UpdateDownloadFile(newFileName As String)
        Try
            If IsAnnouncement() Then
                Exit Sub
            End If
            Dim fileList() As String = DBHelper.OMLOGDB.GetMail(_tablename, _msgid).FilesAttached.Split(";"c)
            Dim listAll As New System.Text.StringBuilder
            Dim newOrg As String = GetOrgFileName(newFileName)

            For Each item As String In fileList
                If Not String.IsNullOrEmpty(item.Trim) Then

                    If (GetOrgFileName(item) = newOrg) Then
                        If _mailsent Then
                            listAll.AppendFormat("{0};", Path.Combine(_mailSentPath, newFileName))
                        Else
                            listAll.AppendFormat("{0};", newFileName)
                        End If
                    Else
                        listAll.AppendFormat("{0};", item)
                    End If
                End If
            Next
            DBHelper.OMLOGDB.UpdateFileInMail(_tablename, _msgid, listAll.ToString)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Takes the language part of the current input culture, so "en-US" gives "en". Returns True
    ''' only when that language differs from the cached _defaultlang, which it then updates; when
    ''' spell check is off or the language is unchanged, it returns False.
    ''' </summary>
    Private Function ChangeSpellCheckLanguage() As Boolean
        Try


            If Not _host.GetSpellCheck Then
                Exit Function
            End If

            Dim culturename As String = System.Windows.Forms.InputLanguage.CurrentInputLanguage.Culture.ToString
            Dim langCode() As String = culturename.Split("-"c)

            Dim dnslang As String = langCode(0)
            If dnslang.Equals(_defaultlang) Then
                Exit Function
            End If
            _defaultlang = dnslang
            If String.IsNullOrEmpty(dnslang) Then
            End If

            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Each DoggleSpellCheck event re-reads the input language, but only while spell check is
    ''' enabled on the host.
    ''' </summary>
    Private Sub frmMailDisplay_DoggleSpellCheck() Handles Me.DoggleSpellCheck
        If Not _host.GetSpellCheck Then
            Exit Sub
        End If
        ChangeSpellCheckLanguage()
    End Sub
    Private Sub CenterReceivedFileItems()

    End Sub

    Private Sub UserRemovedOnBackSpace(ByVal cc As Boolean)

    End Sub

    Private Sub frmMailDisplay_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver

    End Sub

    Private Sub txtMailUser2_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        Try
            Select Case e.KeyCode
                Case Keys.Space

                Case Keys.Enter

            End Select


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

End Class
