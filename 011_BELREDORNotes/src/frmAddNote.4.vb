' Runs the keyboard, link, print, theme and header behaviour of a note editor whose body is an
' editable page in the webNote browser. Keystrokes become browser edit commands or page scripts
' such as undonote, copynotes and pasteHtmlAtCaret, and documentchanged then refreshes the cached
' _content. Plugin-wide events for delete, star, sticky and share are filtered by _noteMessageID
' and update _isStar, _isSticky, _sharedNote and _sharedUserList. Handlers attached in AddHandlers
' are detached again in RemoveHandlers, which also removes the ReloadNotes and web browser
' handlers.
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions

Imports BELREDOR.Common.Template
Imports BELREDOR.Common.Modcommon
Imports BELREDOR.Common.Setting
Imports BELREDOR.Common.Lang
Imports BELREDOR.Common.ClsImage
Imports BELREDOR.Common.Func
Imports BELREDOR.User.Modcharts
Imports BELREDOR.File.IO

Imports BELREDOR.OMDB.DB
Imports BELREDOR.OMDB.DTO
Imports OM.Packet.Create
Imports OM.Packet.Create.ClsNote


Partial Public Class frmAddNote
    Inherits BELREDOR.Plugin.Details

#Region " Notes (History) "

    ''' <summary>
    ''' Takes a snapshot of the child controls with ToList so that disposing them does not change
    ''' the collection being looped over. Only controls whose exact runtime type is NotesHistory are
    ''' closed before being disposed, and the panel is then cleared.
    ''' </summary>
    Private Sub DisposeNotesHistory()
        Try
            For Each ctl As System.Windows.Forms.Control In pnlHistory.Controls.Cast(Of System.Windows.Forms.Control)().ToList()
                If ctl.GetType().Equals(GetType(NotesHistory)) Then
                    CType(ctl, NotesHistory).Close()
                End If
                ctl.Dispose()
            Next
            pnlHistory.Controls.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the history panel and the note details panel mutually exclusive, so exactly one of
    ''' them is visible after each call.
    ''' </summary>
    Private Sub ToggleNotesHistoryPanel(ByVal val As Boolean)
        pnlHistory.Visible = val
        pnlNotesDetails.Visible = Not val
    End Sub

    ''' <summary>
    ''' Loads an older revision back into the editor. The subject goes straight into the text box,
    ''' while the description is routed through AddLineBreak instead of being assigned as HTML.
    ''' </summary>
    Public Sub OnRestoreRevision(ByVal subject As String, ByVal description As String)
        Try
            txtSubject.Text = subject
            AddLineBreak(description, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Draws a one-pixel separator along the bottom edge. Height - 1 is the last pixel row the
    ''' panel can paint, so drawing at Height would be clipped away.
    ''' </summary>
    Private Sub PnlLine_Paint(sender As Object, e As PaintEventArgs) Handles PnlLine.Paint

        Using p As Pen = New Pen(CONTROL_SEP_COLOR, 1)
            e.Graphics.DrawLine(p, 0, PnlLine.Height - 1, PnlLine.Width, PnlLine.Height - 1)
        End Using
    End Sub
    ''' <summary>
    ''' The pattern has no regex metacharacters, so it removes literal empty list items only. For
    ''' example, "&lt;ol&gt;&lt;li&gt;a&lt;/li&gt;&lt;li&gt;&lt;br&gt;&lt;/li&gt;&lt;/ol&gt;"
    ''' becomes "&lt;ol&gt;&lt;li&gt;a&lt;/li&gt;&lt;/ol&gt;". If an exception is logged, the
    ''' function returns Nothing.
    ''' </summary>
    Public Function RemoveHTMLTag(ByVal html As String) As String
        Try
            'Remove List Tag
            html = Regex.Replace(html, "<li><br></li>", String.Empty)

            Return html
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Alt+S saves and returns early, and Ctrl+Z runs the page's undo script and returns early, so
    ''' both skip documentchanged. Every other key path ends in documentchanged. Ctrl+Alt
    ''' combinations and keys pressed without Ctrl go to the Else branch and are matched only by
    ''' KeyCode.
    ''' </summary>
    Private Sub webNote_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles webNote.PreviewKeyDown
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Windows.Forms.Keys.S
                        SaveNotes(True, True)
                        Exit Sub
                End Select
            End If
            If (e.Control And Not e.Alt) Then
                Select Case e.KeyCode
                    Case Keys.A
                        webNote.Document.ExecCommand("selectall", False, Nothing)
                    Case Keys.B
                        webNote.Document.ExecCommand("Bold", False, Nothing)
                    Case Keys.C
                        webNote.Document.ExecCommand("copy", False, Nothing)
                    Case Keys.F
                        SearchChat(True)
                    Case Keys.I
                        webNote.Document.ExecCommand("Italic", False, Nothing)
                    Case Keys.U
                        webNote.Document.ExecCommand("Underline", False, Nothing)
                    Case Keys.V
                        ' Checks the host's paste restriction before pasting. PasteMessage checks
                        ' it again, because it can also be reached without this shortcut.
                        If _host.IsDisallowPaste() Then Exit Select
                        PasteMessage()
                    Case Keys.X
                        webNote.Document.ExecCommand("cut", False, Nothing)
                    Case Keys.Z
                        webNote.Document.InvokeScript("undonote")
                        Exit Sub
                    Case Else
                End Select
            Else
                Select Case e.KeyCode
                    Case Keys.Escape
                        CloseNotes(False)
                    Case Keys.Enter
                        ' Runs in PreviewKeyDown, so empty list items are removed from the current
                        ' HTML before the browser handles the Enter key. Replacing InnerHtml
                        ' rewrites the whole body.
                        If webNote.Document.Body.InnerHtml IsNot Nothing Then
                            If webNote.Document.Body.InnerHtml.Contains("<li><br></li>") Then
                                webNote.Document.Body.InnerHtml = RemoveHTMLTag(webNote.Document.Body.InnerHtml)
                            End If
                        End If

                    Case Keys.Back
                        'copy notes on back key press
                        webNote.Document.InvokeScript("copynotes")

                    Case Keys.Delete
                        'copy notes on delete key press
                        webNote.Document.InvokeScript("copynotes")
                        ' After the copy script runs, Delete is also carried out through
                        ' ExecCommand, and the text direction is then checked again against the
                        ' changed content.
                        webNote.Document.ExecCommand("delete", False, Nothing)

                        CheckNotesRTL(False)
                End Select
            End If
            ' Refreshes the cached plain text after any key that did not exit early.
            documentchanged()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only assigns the hand cursor when it differs, which avoids resetting the cursor on every
    ''' mouse-move event over a link.
    ''' </summary>
    Private Sub LinkMouseMove(ByVal sender As Object, ByVal e As HtmlElementEventArgs)
        Try
            If Windows.Forms.Cursor.Current <> Cursors.Hand Then
                Windows.Forms.Cursor.Current = Cursors.Hand
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub LinkClicked(ByVal sender As Object, ByVal e As HtmlElementEventArgs)
        Try
            Dim linkText As String = CType(sender, HtmlElement).InnerText
            If String.IsNullOrEmpty(linkText) Then Exit Sub
            linkText = linkText.Trim()

            Dim linkUri As Uri = Nothing
            If Not Uri.TryCreate(linkText, UriKind.Absolute, linkUri) Then
                If Not Uri.TryCreate("http://" & linkText, UriKind.Absolute, linkUri) Then Exit Sub
            End If

            If linkUri.Scheme <> Uri.UriSchemeHttp AndAlso
               linkUri.Scheme <> Uri.UriSchemeHttps AndAlso
               linkUri.Scheme <> Uri.UriSchemeMailto Then
                Exit Sub
            End If

            Process.Start(linkUri.AbsoluteUri)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Removing each handler before adding it means a link carries exactly one copy of each
    ''' handler, however many times this runs after the document changes. Nothing is done once the
    ''' form is disposed.
    ''' </summary>
    Private Sub RecordLinkPositions()
        Try
            If IsDisposed Then Exit Sub

            Dim LinkCollection As HtmlElementCollection = webNote.Document.Links
            For Each link As HtmlElement In LinkCollection
                Dim strUrl As String = link.InnerText

                RemoveHandler link.MouseMove, AddressOf LinkMouseMove
                RemoveHandler link.Click, AddressOf LinkClicked

                AddHandler link.MouseMove, AddressOf LinkMouseMove
                AddHandler link.Click, AddressOf LinkClicked
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a plain header holding the product name and the subject in the print browser, appends
    ''' the note body's current HTML after it, and then opens the print dialog. The note editor
    ''' itself is not changed.
    ''' </summary>
    Private Sub mnuprintnotes_Click(sender As Object, e As EventArgs) Handles mnuprintnotes.Click
        Try
            Dim Strbuild As New StringBuilder
            Strbuild.AppendLine(String.Format("<div> {0} NOTES <BR>", PRODUCT_NAME.ToUpper()))
            Strbuild.AppendLine("-----------------------------------------------------<BR>")
            Strbuild.AppendLine("Subject: ")
            Strbuild.AppendLine(txtSubject.FullText + "<BR>")
            Strbuild.AppendLine("<BR><BR>")
            webPrint.Document.Body.InnerHtml = ""
            webPrint.Document.Body.InnerHtml = Strbuild.ToString()
            webPrint.Document.Body.InnerHtml += webNote.Document.Body.InnerHtml
            webPrint.ShowPrintDialog()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Activating this plugin form selects the tab keyed by this note's message id; deactivating it
    ''' unselects the same tab.
    ''' </summary>
    Private Sub frmAddNote_ActivePluginForm(ByVal key As String) Handles Me.ActivePluginForm
        Try
            EventHandlers.RaiseSelectTab(_noteMessageID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmAddNote_DeactivePluginForm(ByVal key As String) Handles Me.DeactivePluginForm
        Try
            EventHandlers.RaiseUnselectTab(_noteMessageID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both list menu items act on the current selection or caret through browser edit commands.
    ''' </summary>
    Private Sub mnuOrderedList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuOrderedList.Click
        Try
            webNote.Document.ExecCommand("insertOrderedList", False, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuCheckedList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCheckedList.Click
        Try
            webNote.Document.ExecCommand("insertCheckList", False, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region " Handlers "
    ''' <summary>
    ''' These events are reached through module or type names, so a subscription keeps this form
    ''' referenced until RemoveHandlers detaches it. Each event added here must therefore also be
    ''' removed there.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler BELREDOR.Plugin.EventHandlers.DeleteNotes, AddressOf OnDeleteNotes
            AddHandler EventHandlers.ChangedStarNote, AddressOf OnChangedStarNote
            AddHandler EventHandlers.SavedSharedNotes, AddressOf OnSavedSharedNotes
            AddHandler EventHandlers.CheckedStickyNote, AddressOf OnCheckedStickyNote
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Also detaches the ReloadNotes handler and, through RemoveWebbrowserControlHandler, the
    ''' browser handlers, so no callback reaches a closed form.
    ''' </summary>
    Private Sub RemoveHandlers()
        Try
            RemoveWebbrowserControlHandler()
            RemoveHandler BELREDOR.Plugin.EventHandlers.ReloadNotes, AddressOf ThreadReloadNotes
            RemoveHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
            RemoveHandler BELREDOR.Plugin.EventHandlers.DeleteNotes, AddressOf OnDeleteNotes
            RemoveHandler EventHandlers.ChangedStarNote, AddressOf OnChangedStarNote
            RemoveHandler EventHandlers.SavedSharedNotes, AddressOf OnSavedSharedNotes
            RemoveHandler EventHandlers.CheckedStickyNote, AddressOf OnCheckedStickyNote
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Change theme color"
    ''' <summary>
    ''' Applies the new theme in order: the base form background, then the style sheets of both
    ''' browsers so that the page content and the printout match, then the colours of the individual
    ''' controls.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetBGColor()
            AppendStyleSheet(webNote)
            AppendStyleSheet(webPrint)
            SetTemplateColor()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Suspends layout so that the many colour changes trigger a single layout pass. The header
    ''' takes column 2 of the current template row, and the header controls are toggled only after
    ''' layout resumes.
    ''' </summary>
    Private Sub SetTemplateColor()
        Try
            SuspendLayout()

            pnlNotesDetails.BackColor = CHAT_BG_COLOR
            pnltxtSubject.BackColor = CHAT_BG_COLOR
            pnlBottom.BackColor = CHAT_BG_COLOR
            pnlBottomNotes.BackColor = CHAT_BG_COLOR
            PnlLine.BackColor = CHAT_BG_COLOR
            txtSubject.BackColor = CHAT_BG_COLOR
            txtSubject.ForeColor = HEADER_FORE_COLOR2
            lblSubject.BackColor = CHAT_BG_COLOR
            lblSubject.ForeColor = CONTROL_CAPTION_COLOR
            lblFont.BackColor = CHAT_BG_COLOR
            lblShare.BackColor = CHAT_BG_COLOR
            lblMoreMenu.BackColor = CHAT_BG_COLOR
            lblSavingStatus.BackColor = CHAT_BG_COLOR
            pnlSearch.BackColor = CHAT_BG_COLOR
            lblSearchCount.BackColor = CHAT_BG_COLOR
            txtSearchLog.BackColor = CHAT_BG_COLOR
            lblCloseSearch.BackColor = CHAT_BG_COLOR
            lblSearchUp.BackColor = CHAT_BG_COLOR
            lblSearchDown.BackColor = CHAT_BG_COLOR
            lblSearchLog.BackColor = CHAT_BG_COLOR
            pnlTopNotes.BackColor = CHAT_BG_COLOR
            pnlHistory.BackColor = CHAT_BG_COLOR
            pnlHeader.BackColor = TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 2)
            lblHeaderTitle.ForeColor = CHAT_NAME_HEADER

            SetHeaderCloseImage()

            ResumeLayout()

            ToggleHeaderControls()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Passes the current theme flag and colours to the base SetBGColor; the last argument is an
    ''' empty string.
    ''' </summary>
    Public Overloads Sub SetBGColor()
        MyBase.SetBGColor(IS_DARK_THEME, ACTIVE_BG_COLOR2, POPUP_INACTIVE_BG_COLOR, "")
    End Sub
#End Region

    ''' <summary>
    ''' Compares InnerText, so only changes to the text update _content; formatting-only edits such
    ''' as bold leave it unchanged. It does nothing once the browser is disposed.
    ''' </summary>
    Private Sub documentchanged()
        Try
            If webNote.IsDisposed Then Exit Sub

            If _content = webNote.Document.Body.InnerText Then Exit Sub

            _content = webNote.Document.Body.InnerText

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the baseline text when a page finishes loading, so that later documentchanged calls
    ''' compare against the loaded content.
    ''' </summary>
    Private Sub webNote_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles webNote.DocumentCompleted
        Try
            _content = webNote.Document.Body.InnerText

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ignores deletions of other notes. BeginInvoke queues the close on this form's UI thread and
    ''' returns at once, so the form does not close inside the caller's event dispatch.
    ''' </summary>
    Private Sub OnDeleteNotes(ByVal messageID As String)
        Try
            If IsDisposed Then Exit Sub
            If _noteMessageID <> messageID Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 CloseNotes(False)
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The hover image is swapped only while the note is not starred, so a starred icon stays as it
    ''' is. The share icon below follows the same rule with _sharedNote.
    ''' </summary>
    Private Sub lblStar_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblStar.MouseHover
        If Not _isStar Then
            lblStar.Image = My.Resources.Resources.stary_b
        End If
    End Sub

    Private Sub lblStar_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblStar.MouseLeave
        If Not _isStar Then
            lblStar.Image = My.Resources.Resources.stary_g
        End If
    End Sub

    Private Sub lblShare_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblShare.MouseHover
        If Not _sharedNote Then
            lblShare.Image = My.Resources.Resources.user3_blue
        End If
    End Sub

    Private Sub lblShare_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblShare.MouseLeave
        If Not _sharedNote Then
            lblShare.Image = My.Resources.Resources.user3
        End If
    End Sub

    Private Sub lblMoreMenu_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblMoreMenu.MouseHover
        lblMoreMenu.Image = My.Resources.Resources.downarrow2_blue
    End Sub

    Private Sub lblMoreMenu_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblMoreMenu.MouseLeave
        lblMoreMenu.Image = My.Resources.Resources.downarrow2
    End Sub

    Private Sub lblCloseSearch_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblCloseSearch.MouseHover
        lblCloseSearch.Image = My.Resources.Resources.closegc1
    End Sub

    Private Sub lblCloseSearch_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblCloseSearch.MouseLeave
        lblCloseSearch.Image = My.Resources.Resources.closegc
    End Sub

    Private Sub lblSearchDown_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblSearchDown.MouseHover
        lblSearchDown.Image = My.Resources.Resources.downarrow2_blue
    End Sub

    Private Sub lblSearchDown_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblSearchDown.MouseLeave
        lblSearchDown.Image = My.Resources.Resources.downarrow2
    End Sub

    Private Sub lblSearchUp_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblSearchUp.MouseHover
        lblSearchUp.Image = My.Resources.Resources.uparrow2_blue
    End Sub

    Private Sub lblSearchUp_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblSearchUp.MouseLeave
        lblSearchUp.Image = My.Resources.Resources.uparrow2
    End Sub

    ''' <summary>
    ''' Checks that the clipboard holds text, reads it as Unicode, and hands it to the page's
    ''' pasteHtmlAtCaret script at the caret. It then checks the text direction again because the
    ''' content has changed.
    ''' </summary>
    Private Sub PasteMessage()
        Try

            If _host.IsDisallowPaste() Then Exit Sub
            If ContainsClipboardText() Then
                Dim pagehtml As String = Clipboard.GetText(TextDataFormat.UnicodeText)
                If String.IsNullOrEmpty(pagehtml) Then Exit Sub

                Me.webNote.Document.InvokeScript("pasteHtmlAtCaret", New String() {pagehtml})
                CheckNotesRTL(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function ContainsClipboardText() As Boolean
        Return Clipboard.ContainsText(TextDataFormat.Text)
    End Function


    ''' <summary>
    ''' The flag is flipped first. A note that is not yet saved only changes its local state and
    ''' icon, while an existing note stores the star in the database and sends it together with its
    ''' shared state.
    ''' </summary>
    Private Sub lblStar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblStar.Click
        Try
            _isStar = Not _isStar
            If Not IsNewNote() Then
                Actions.SaveStarNotesInDb(NotesModule.OMDB, _noteMessageID, _isStar)
                Actions.SendStarNotes(_noteMessageID, _isStar, _sharedNote)
            End If
            ToggleStarIcon()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The subject is derived from noteTitle through GetNotesSubject. The form's current NoteID is
    ''' passed along with the incoming nID, which goes in as a string.
    ''' </summary>
    Private Sub OnReloadNote(ByVal noteKey As String, ByVal noteTitle As String, ByVal subject As String, ByVal messageID As String, ByVal notes As String,
                             ByVal nID As Integer, ByVal isSticky As Boolean, ByVal isStar As Boolean, ByVal msgformat As String, ByVal remoteServerID As Long)
        Try

            EditValues(noteKey, ModCommon.GetNotesSubject(noteTitle), noteTitle, CStr(nID), notes, CInt(NoteID), isSticky, isStar, msgformat, remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reacts only to this note, and only when the incoming value differs. Because of that check,
    ''' the queued flip sets _isSticky to the value seen at check time.
    ''' </summary>
    Private Sub OnCheckedStickyNote(ByVal messageID As String, ByVal isSticky As Boolean)
        Try
            If _noteMessageID <> messageID OrElse _isSticky = isSticky Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 _isSticky = Not _isSticky
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same guard as the sticky handler, and then also refreshes the star icon on the UI
    ''' thread.
    ''' </summary>
    Private Sub OnChangedStarNote(ByVal messageID As String, ByVal isStar As Boolean)
        Try
            If _noteMessageID <> messageID OrElse _isStar = isStar Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 _isStar = Not _isStar
                                                 ToggleStarIcon()
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ignores share changes for other notes.
    ''' </summary>
    Private Sub OnSavedSharedNotes(ByVal messageID As String, ByVal isShared As Boolean, ByVal shareNotesUsers As List(Of NotesUser))
        Try
            If messageID <> _noteMessageID Then Exit Sub
            DoSaveSharedNotes(messageID, isShared, shareNotesUsers)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the user list and the share flag, updates the icon, and marks the note as edited. An
    ''' empty messageID means a new note: with a positive NoteID, the sharing is saved against the
    ''' stored note; with NoteID 0, the whole note is saved and the method returns before CheckRole.
    ''' A non-empty messageID goes straight to CheckRole.
    ''' </summary>
    Public Sub DoSaveSharedNotes(ByVal messageID As String, ByVal isShared As Boolean, ByVal shareNotesUsers As List(Of NotesUser))
        Try
            _sharedUserList = shareNotesUsers
            _sharedNote = isShared
            If Not _sharedNote Then
                lblShare.Image = My.Resources.Resources.user3
            Else
                lblShare.Image = My.Resources.Resources.share_notes
            End If
            IsEditnote = True

            If String.IsNullOrEmpty(messageID) Then
                'This is new note
                If NoteID > 0 Then
                    Dim nDB = NotesModule.OMDB
                    Actions.SaveSharedNotesUsers(nDB.GetNote(NoteID), _isStar, _sharedUserList)
                Else
                    SaveNotes(True, True)
                    Exit Sub
                End If
            End If

            CheckRole()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The header close button passes True, whereas Escape and the delete event pass False.
    ''' </summary>
    Private Sub lblHeaderClose_Click(sender As Object, e As EventArgs) Handles lblHeaderClose.Click
        Try
            CloseNotes(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblHeaderClose_MouseHover(sender As Object, e As EventArgs) Handles lblHeaderClose.MouseHover
        Try
            lblHeaderClose.Image = My.Resources.Resources.close_18_red
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblHeaderClose_MouseLeave(sender As Object, e As EventArgs) Handles lblHeaderClose.MouseLeave
        Try
            SetHeaderCloseImage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The close image depends on the theme. MouseLeave calls this instead of setting a fixed
    ''' image, so after hovering the icon matches the current theme.
    ''' </summary>
    Private Sub SetHeaderCloseImage()
        Try
            lblHeaderClose.Image = CType(IIf(IS_DARK_THEME, My.Resources.Resources.close_18_dark, My.Resources.Resources.close_18_light), Image)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A positive NoteID means the note is already stored, so the title reads "Note"; otherwise it
    ''' reads "New Note". Both strings are translated through ChangeLanguageForText.
    ''' </summary>
    Private Sub SetHeaderTitle()
        Try
            Dim txt As String
            If NoteID > 0 Then
                txt = ModCommon.ChangeLanguageForText("Note")
            Else
                txt = ModCommon.ChangeLanguageForText("New Note")

            End If
            lblHeaderTitle.Text = txt
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In single-window view, the header image and the move-tab control are shown and the title
    ''' padding shrinks from 7 to 4 pixels to make room for them.
    ''' </summary>
    Private Sub ToggleHeaderControls()
        Try
            Dim val As Boolean = NotesModule.PLUGIN_HOST.GetSingleWindowView()
            lblHeaderImage.Visible = val
            ctrlSvMoveTab.Visible = val
            If val Then
                lblHeaderTitle.Padding = New Windows.Forms.Padding(4, 0, 0, 0)
            Else
                lblHeaderTitle.Padding = New Windows.Forms.Padding(7, 0, 0, 0)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the host's tab counts to the move-tab control so that it can show its indicator.
    ''' </summary>
    Private Sub frmAddNote_SetMoveTabNotification(className As String, newTabCount As Integer, containsMoreTab As Boolean, containsNewTab As Boolean) Handles Me.SetMoveTabNotification
        Try
            ctrlSvMoveTab.NewTabCount = newTabCount
            ctrlSvMoveTab.ContainsMoreTab = containsMoreTab
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the plugin host to move to its next tab.
    ''' </summary>
    Private Sub ctrlSvMoveTab_GoToNextTab() Handles ctrlSvMoveTab.GoToNextTab
        Try
            NotesModule.PLUGIN_HOST.MoveToNextTab()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
