' Drives the note editor form, whose HTML editor (webNote) maps keyboard shortcuts to browser
' editing commands or page scripts. Links in the note are wired to open http, https or mailto
' targets externally, and a second browser (webPrint) assembles printable content. Note events
' from other forms arrive through subscriptions made in AddHandlers and dropped in RemoveHandlers.
' The handlers filter on _noteMessageID and post UI changes with BeginInvoke. Shared state
' includes _content (last seen body text), _isStar, _sharedNote, _sharedUserList and NoteID, whose
' sign selects between the new-note and existing-note paths.
Imports System.Text
Imports System.Text.RegularExpressions
Imports BELREDOR.Common
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO


Partial Public Class frmAddNote
    Inherits BELREDOR.Plugin.Details

#Region "Methods"

    ''' <summary>
    ''' Closes and disposes the controls in the history panel, then empties it. An exception is
    ''' logged, so a failure partway leaves the remaining controls in place.
    ''' </summary>
    Private Sub DisposeNotesHistory()
        Try
            ' The loop walks backwards because disposing a child removes it from
            ' pnlHistory.Controls. A forward loop would have later indexes shift under it; with
            ' three children, indexes 2, 1, 0 stay valid as each one is removed.
            For i As Integer = pnlHistory.Controls.Count - 1 To 0 Step -1
                Dim ctrl As Control = pnlHistory.Controls(i)
                ' This is an exact type comparison: only controls whose runtime type is
                ' NotesHistory itself get Close(), and a subclass would be disposed without it.
                If ctrl.GetType().Equals(GetType(NotesHistory)) Then
                    Dim ucnotesHistory As NotesHistory = DirectCast(ctrl, NotesHistory)
                    ucnotesHistory.Close()
                End If
                ctrl.Dispose()
            Next
            ' Removes any entries still left in the collection after the loop.
            pnlHistory.Controls.Clear()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the history panel and the details panel mutually exclusive: True shows history and
    ''' hides details, and False does the reverse.
    ''' </summary>
    Private Sub ToggleNotesHistoryPanel(ByVal val As Boolean)
        pnlHistory.Visible = val
        pnlNotesDetails.Visible = Not val
    End Sub

    ''' <summary>
    ''' Loads a past revision's subject and body into the editor. The body goes through AddLineBreak
    ''' with False rather than being assigned to the document directly.
    ''' </summary>
    Public Sub OnRestoreRevision(ByVal subject As String, ByVal description As String)
        Try
            Me.txtSubject.Text = subject
            AddLineBreak(description, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub PnlLine_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles PnlLine.Paint
        Using pen As New Pen(Template.CONTROL_SEP_COLOR, 1.0F)
            ' Draws a 1-pixel separator on the last pixel row. For a 10-pixel-high panel that is y
            ' = 9, since rows run from 0 to Height-1.
            e.Graphics.DrawLine(pen, 0, PnlLine.Height - 1, PnlLine.Width, PnlLine.Height - 1)
        End Using
    End Sub

    ''' <summary>
    ''' Strips every empty list item (an li holding only a br) from the markup. The pattern contains
    ''' no regex metacharacters, so it matches that literal text. On an exception the error is
    ''' logged and Nothing is returned, not the input.
    ''' </summary>
    Public Function RemoveHTMLTag(ByVal html As String) As String
        Try
            html = Regex.Replace(html, "<li><br></li>", String.Empty)
            Return html
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Apart from Alt+S, Ctrl+Z and exceptions, the handler ends in documentchanged to refresh the
    ''' cached text. Alt+S saves and returns at once. Other Alt combinations skip the Ctrl block,
    ''' which requires Alt to be up, and fall into the plain-key block, so Alt+Escape still closes
    ''' the note.
    ''' </summary>
    Private Sub webNote_PreviewKeyDown(ByVal sender As Object, _
    ByVal e As PreviewKeyDownEventArgs) Handles webNote.PreviewKeyDown
        Try
            If e.Alt Then 'windows shortcuts
                Select Case e.KeyCode
                    Case Keys.S
                        SaveNotes(True, True)
                        Return
                End Select

            End If

            If e.Control And Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.A
                        webNote.Document.ExecCommand("selectall", False, Nothing)
                    Case Keys.B
                        webNote.Document.ExecCommand("Bold", False, Nothing)
                    Case Keys.C
                        webNote.Document.ExecCommand("copy", False, Nothing)
                    ' These keys are matched only so that they take no action here; they still
                    ' reach documentchanged below.
                    Case Keys.D, Keys.E, Keys.G, Keys.H, Keys.W, Keys.Y
                    Case Keys.F
                        SearchChat(True)
                    Case Keys.I
                        webNote.Document.ExecCommand("Italic", False, Nothing)
                    Case Keys.U
                        webNote.Document.ExecCommand("Underline", False, Nothing)
                    Case Keys.V
                        ' Ctrl+V goes through PasteMessage instead of the browser paste command.
                        ' The clipboard text is then inserted by the page's pasteHtmlAtCaret
                        ' script, and the host's paste restriction is honored.
                        If _host.IsDisallowPaste() Then Exit Select
                        PasteMessage()
                    Case Keys.X
                        webNote.Document.ExecCommand("cut", False, Nothing)
                    Case Keys.Z ' undo 
                        ' Undo is handed to the page's undonote script. Returning here skips
                        ' documentchanged, so _content keeps its prior value until a later key or
                        ' document load.
                        webNote.Document.InvokeScript("undonote")
                        Return
                End Select
            Else
                Select Case e.KeyCode
                    Case Keys.Escape
                        CloseNotes(False)
                    Case Keys.Enter
                        ' When Enter leaves an empty list item in the body, the body is rewritten
                        ' without it via RemoveHTMLTag. Reassigning InnerHtml replaces the whole
                        ' body markup.
                        If webNote.Document.Body.InnerHtml IsNot Nothing AndAlso webNote.Document.Body.InnerHtml.Contains("<li><br></li>") Then
                            webNote.Document.Body.InnerHtml = RemoveHTMLTag(webNote.Document.Body.InnerHtml)
                        End If
                    Case Keys.Back
                        ' Backspace and Delete both call the page's copynotes script before
                        ' content is removed. Delete also runs the browser delete command itself
                        ' and then re-evaluates text direction.
                        webNote.Document.InvokeScript("copynotes")
                    Case Keys.Delete

                        webNote.Document.InvokeScript("copynotes")
                        webNote.Document.ExecCommand("delete", False, Nothing)
                        CheckNotesRTL(False)

                End Select
            End If
            documentchanged()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Attached to each link by RecordLinkPositions. It shows the hand cursor over a link,
    ''' assigning it only when the cursor differs.
    ''' </summary>
    Private Sub LinkMouseMove(ByVal sender As Object, ByVal e As HtmlElementEventArgs)
        Try
            If Cursor.Current <> Cursors.Hand Then
                Cursor.Current = Cursors.Hand
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a clicked link with the system's default handler, using the link's visible text rather
    ''' than its href as the address. Text that does not parse as an absolute URI gets the http
    ''' scheme and delimiter prefixed. If that also fails, nothing happens.
    ''' </summary>
    Private Sub LinkClicked(ByVal sender As Object, ByVal e As HtmlElementEventArgs)
        Try
            ' sender is typed Object, so InnerText is resolved late-bound on the HtmlElement that
            ' raised the click.
            Dim linkText As String = CStr(sender.InnerText)
            If String.IsNullOrEmpty(linkText) Then Exit Sub
            linkText = linkText.Trim()

            Dim target As Uri = Nothing
            If Not Uri.TryCreate(linkText, UriKind.Absolute, target) Then
                If Not Uri.TryCreate(Uri.UriSchemeHttp & Uri.SchemeDelimiter & linkText, UriKind.Absolute, target) Then Exit Sub
            End If
            ' Only http, https and mailto targets reach Process.Start; any other scheme that
            ' parsed, such as file, is dropped here.
            If Not IsBrowsableLink(target) Then Exit Sub

            Process.Start(target.AbsoluteUri)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Shared Function IsBrowsableLink(ByVal target As Uri) As Boolean
        Return target IsNot Nothing AndAlso target.IsAbsoluteUri AndAlso _
            (target.Scheme = Uri.UriSchemeHttp OrElse _
             target.Scheme = Uri.UriSchemeHttps OrElse _
             target.Scheme = Uri.UriSchemeMailto)
    End Function

    ''' <summary>
    ''' Wires mouse-move and click handlers onto every link in the note document. Each handler is
    ''' removed before it is added, so repeated calls leave exactly one of each per element instead
    ''' of stacking duplicates. Removing a delegate that is not attached does nothing.
    ''' </summary>
    Private Sub RecordLinkPositions()
        Try
            If Me.IsDisposed Then Exit Sub
            For Each e As HtmlElement In webNote.Document.Links

                Dim link As String = e.InnerText
                RemoveHandler e.MouseMove, AddressOf LinkMouseMove
                RemoveHandler e.Click, AddressOf LinkClicked

                AddHandler e.MouseMove, AddressOf LinkMouseMove

                AddHandler e.Click, AddressOf LinkClicked

            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an HTML header with the upper-cased product name and the subject, and places it in
    ''' webPrint. It then appends the note body markup and opens webPrint's print dialog, leaving
    ''' webNote untouched.
    ''' </summary>
    Private Sub mnuprintnotes_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuprintnotes.Click
        Try
            Dim printContent As New StringBuilder
            printContent.AppendLine(String.Format("<div> {0} NOTES <BR>", BELREDOR.Common.Modcommon.PRODUCT_NAME.ToUpper))
            printContent.AppendLine("-----------------------------------------------------<BR>")
            printContent.AppendLine("Subject: ")
            ' The printed subject comes from the subject box's FullText property.
            printContent.AppendLine(txtSubject.FullText & "<BR>")
            printContent.AppendLine("<BR><BR>")

            webPrint.Document.Body.InnerHtml = ""
            webPrint.Document.Body.InnerHtml = printContent.ToString

            webPrint.Document.Body.InnerHtml += webNote.Document.Body.InnerHtml
            webPrint.ShowPrintDialog()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When the host activates this plugin form, the tab for this note's message ID is selected;
    ''' deactivation below raises the matching unselect.
    ''' </summary>
    Private Sub frmAddNote_ActivePluginForm(ByVal key As String) Handles Me.ActivePluginForm
        Try
            EventHandlers.RaiseSelectTab(_noteMessageID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub frmAddNote_DeactivePluginForm(ByVal key As String) Handles Me.DeactivePluginForm
        Try
            EventHandlers.RaiseUnselectTab(_noteMessageID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuOrderedList_Click(ByVal sender As Object, _
    ByVal e As EventArgs) Handles mnuOrderedList.Click
        Try
            webNote.Document.ExecCommand("insertOrderedList", False, Nothing)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub mnuCheckedList_Click(ByVal sender As Object, _
    ByVal e As EventArgs) Handles mnuCheckedList.Click
        Try
            webNote.Document.ExecCommand("insertCheckList", False, Nothing)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Subscribes to theme and note events reached through type names. Each subscription keeps this
    ''' form referenced until RemoveHandlers detaches it.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler BELREDOR.Plugin.EventHandlers.DeleteNotes, AddressOf OnDeleteNotes
            AddHandler EventHandlers.ChangedStarNote, AddressOf OnChangedStarNote
            AddHandler EventHandlers.SavedSharedNotes, AddressOf OnSavedSharedNotes
            AddHandler EventHandlers.CheckedStickyNote, AddressOf OnCheckedStickyNote
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches everything AddHandlers attached, plus the browser control handlers and the
    ''' ReloadNotes handler that are attached elsewhere. Removing a handler that was never added
    ''' does nothing, so this runs the same whichever subscriptions exist.
    ''' </summary>
    Private Sub RemoveHandlers()
        Try
            RemoveWebbrowserControlHandler()
            RemoveHandler BELREDOR.Plugin.EventHandlers.ReloadNotes, AddressOf ThreadReloadNotes
            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
            RemoveHandler BELREDOR.Plugin.EventHandlers.DeleteNotes, AddressOf OnDeleteNotes
            RemoveHandler EventHandlers.ChangedStarNote, AddressOf OnChangedStarNote
            RemoveHandler EventHandlers.SavedSharedNotes, AddressOf OnSavedSharedNotes
            RemoveHandler EventHandlers.CheckedStickyNote, AddressOf OnCheckedStickyNote
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Order of steps: the form background is set first, then both browsers receive the stylesheet,
    ''' then individual controls and the header are recolored.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetBGColor()
            AppendStyleSheet(webNote)
            AppendStyleSheet(webPrint)
            SetTemplateColor()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetTemplateColor()
        Try
            ' Layout is suspended while many colors change, so the form lays out once at
            ' ResumeLayout instead of once per property.
            Me.SuspendLayout()

            pnlNotesDetails.BackColor = Template.CHAT_BG_COLOR
            pnltxtSubject.BackColor = Template.CHAT_BG_COLOR
            pnlBottom.BackColor = Template.CHAT_BG_COLOR
            pnlBottomNotes.BackColor = Template.CHAT_BG_COLOR
            PnlLine.BackColor = Template.CHAT_BG_COLOR

            txtSubject.BackColor = Template.CHAT_BG_COLOR
            txtSubject.ForeColor = Template.HEADER_FORE_COLOR2

            lblSubject.BackColor = Template.CHAT_BG_COLOR
            lblSubject.ForeColor = Template.CONTROL_CAPTION_COLOR

            lblFont.BackColor = Template.CHAT_BG_COLOR
            lblShare.BackColor = Template.CHAT_BG_COLOR
            lblMoreMenu.BackColor = Template.CHAT_BG_COLOR
            lblSavingStatus.BackColor = Template.CHAT_BG_COLOR

            pnlSearch.BackColor = Template.CHAT_BG_COLOR
            lblSearchCount.BackColor = Template.CHAT_BG_COLOR
            txtSearchLog.BackColor = Template.CHAT_BG_COLOR

            lblCloseSearch.BackColor = Template.CHAT_BG_COLOR
            lblSearchUp.BackColor = Template.CHAT_BG_COLOR
            lblSearchDown.BackColor = Template.CHAT_BG_COLOR
            lblSearchLog.BackColor = Template.CHAT_BG_COLOR

            pnlTopNotes.BackColor = Template.CHAT_BG_COLOR
            pnlHistory.BackColor = Template.CHAT_BG_COLOR

            ' The header color comes from column 2 of the template color table, at the active
            ' template index.
            pnlHeader.BackColor = Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 2)
            lblHeaderTitle.ForeColor = Template.CHAT_NAME_HEADER
            SetHeaderCloseImage()
            Me.ResumeLayout()
            ' Header control visibility and padding are applied after layout resumes.
            ToggleHeaderControls()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetBGColor()
        MyBase.SetBGColor(Template.IS_DARK_THEME, _
                       Template.ACTIVE_BG_COLOR2, Template.POPUP_INACTIVE_BG_COLOR, "")
    End Sub

    ''' <summary>
    ''' Keeps _content equal to the editor's current plain text. It writes only when the text
    ''' differs and stops if the browser has been disposed.
    ''' </summary>
    Private Sub documentchanged()
        Try
            If webNote.IsDisposed OrElse _content = webNote.Document.Body.InnerText Then Exit Sub
            _content = webNote.Document.Body.InnerText
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Seeds _content with the loaded document's text, so the first keystroke compares against the
    ''' loaded note.
    ''' </summary>
    Private Sub webNote_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles webNote.DocumentCompleted
        Try
            _content = webNote.Document.Body.InnerText
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Note Events"

    ''' <summary>
    ''' Raised when a note is deleted elsewhere; this form closes itself only when the deleted
    ''' message ID equals its own. The work is posted with BeginInvoke so that Close runs on the UI
    ''' thread, whichever thread raised the event.
    ''' </summary>
    Private Sub OnDeleteNotes(ByVal messageID As String)
        Try
            If Me.IsDisposed Then Exit Sub
            BeginInvoke(DirectCast(Sub()

                                       ' A Select Case with a single Case works here as an
                                       ' equality test between _noteMessageID and messageID.
                                       Select Case _noteMessageID
                                           Case messageID
                                               Me.Close()
                                       End Select

                                   End Sub, MethodInvoker))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblStar_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblStar.MouseHover
        ' The star icon changes on hover only while the note is not starred, so a starred note
        ' keeps its image on hover and leave. The share icon below follows the same rule with
        ' _sharedNote.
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
    ''' Inserts clipboard text at the caret through the page's pasteHtmlAtCaret script, then
    ''' rechecks right-to-left direction. The host's paste restriction is checked here as well as in
    ''' the key handler, so other callers are subject to it too.
    ''' </summary>
    Private Sub PasteMessage()
        Try
            If _host.IsDisallowPaste Then Exit Sub
            If ContainsClipboardText Then
                ' Availability is tested with the Text format, but the content is read as
                ' UnicodeText. An empty result stops the paste.
                Dim clipboardText As String = Clipboard.GetText(TextDataFormat.UnicodeText)
                If String.IsNullOrEmpty(clipboardText) Then Exit Sub
                webNote.Document.InvokeScript("pasteHtmlAtCaret", New String() {clipboardText})
                CheckNotesRTL(False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function ContainsClipboardText() As Boolean
        Return Clipboard.ContainsText(TextDataFormat.Text)
    End Function

    ''' <summary>
    ''' Flips the star state locally first. An existing note persists the flag to the database and
    ''' broadcasts it together with the shared flag, while a new note keeps it only in memory. The
    ''' icon is updated in both cases.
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
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards a reloaded note to EditValues. The subject passed is derived from noteTitle by
    ''' GetNotesSubject, the raw title is passed as well, and both nID and the form's own NoteID are
    ''' supplied.
    ''' </summary>
    Private Sub OnReloadNote(ByVal noteKey As String, ByVal noteTitle As String, ByVal subject As String, _
    ByVal messageID As String, ByVal notes As String, ByVal nID As Integer, ByVal isSticky As Boolean, _
    ByVal isStar As Boolean, ByVal msgformat As String, ByVal remoteServerID As Long)
        Try
            EditValues(noteKey, ModCommon.GetNotesSubject(noteTitle), noteTitle, nID, notes, NoteID, isSticky, _
                   isStar, msgformat, remoteServerID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnCheckedStickyNote(ByVal messageID As String, ByVal isSticky As Boolean)
        Try
            ' Notifications for other notes, or ones carrying the sticky value already held, are
            ' ignored.
            If _noteMessageID <> messageID OrElse _isSticky = isSticky Then Exit Sub
            BeginInvoke(DirectCast(Sub()
                                   End Sub, MethodInvoker))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a star change made elsewhere, dropping notifications for other notes or ones
    ''' carrying the value already held. After lblStar_Click has changed _isStar locally, a matching
    ''' notification for the same note does nothing. The update runs on the UI thread via
    ''' BeginInvoke.
    ''' </summary>
    Private Sub OnChangedStarNote(ByVal messageID As String, ByVal isStar As Boolean)
        Try
            If _noteMessageID <> messageID OrElse _isStar = isStar Then Exit Sub
            BeginInvoke(DirectCast(Sub()
                                       _isStar = isStar
                                       ToggleStarIcon()
                                   End Sub, MethodInvoker))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnSavedSharedNotes(ByVal messageID As String, ByVal isShared As Boolean, _
                                   ByVal shareNotesUsers As List(Of NotesUser))
        Try

            ' Only share changes for this form's own note are applied.
            If messageID <> _noteMessageID Then Exit Sub
            DoSaveSharedNotes(messageID, isShared, shareNotesUsers)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the share list and flag, updates the share icon and marks the note as edited. With an
    ''' empty messageID and a positive NoteID, the user list is saved against the stored note. With
    ''' an empty messageID and a NoteID of 0 or less, the whole note is saved and CheckRole is
    ''' skipped. A non-empty messageID only updates state and runs CheckRole.
    ''' </summary>
    Public Sub DoSaveSharedNotes(ByVal messageID As String, ByVal isShared As Boolean, _
                                    ByVal shareNotesUsers As List(Of NotesUser))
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
                If NoteID > 0 Then
                    Actions.SaveSharedNotesUsers(NotesModule.OMDB.GetNote(NoteID), _isStar, _sharedUserList)
                Else
                    SaveNotes(True, True)
                    Exit Sub
                End If
            End If

            CheckRole()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Header"

    ''' <summary>
    ''' The header button closes with True, while Escape in the editor closes with False.
    ''' </summary>
    Private Sub lblHeaderClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblHeaderClose.Click
        Try
            CloseNotes(True)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblHeaderClose_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblHeaderClose.MouseHover
        Try
            lblHeaderClose.Image = My.Resources.Resources.close_18_red
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Leaving restores the theme-dependent image rather than a fixed one.
    ''' </summary>
    Private Sub lblHeaderClose_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblHeaderClose.MouseLeave
        Try
            SetHeaderCloseImage()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetHeaderCloseImage()
        Try
            ' IIf evaluates both of its arguments, so both resource images are fetched before one
            ' is chosen. Its result is typed Object and needs the cast to Image.
            lblHeaderClose.Image = CType(IIf(Template.IS_DARK_THEME, My.Resources.Resources.close_18_dark, My.Resources.Resources.close_18_light), Image)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A positive NoteID means the note already exists and gets the title "Note"; otherwise the
    ''' title is "New Note". Both pass through ChangeLanguageForText.
    ''' </summary>
    Private Sub SetHeaderTitle()
        Try
            Dim lblText As String
            If NoteID > 0 Then
                lblText = ModCommon.ChangeLanguageForText("Note")
            Else
                lblText = ModCommon.ChangeLanguageForText("New Note")
            End If

            lblHeaderTitle.Text = lblText
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In single-window view the header image and the move-tab control are shown, and the title's
    ''' left padding shrinks from 7 to 4 pixels.
    ''' </summary>
    Private Sub ToggleHeaderControls()
        Try
            Dim singleWindowView As Boolean = NotesModule.PLUGIN_HOST.GetSingleWindowView()
            lblHeaderImage.Visible = singleWindowView
            ctrlSvMoveTab.Visible = singleWindowView

            If singleWindowView Then
                lblHeaderTitle.Padding = New Padding(4, 0, 0, 0)
            Else
                lblHeaderTitle.Padding = New Padding(7, 0, 0, 0)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


#End Region

#Region "Move Tab"

    ''' <summary>
    ''' Copies the host's new-tab count and more-tab flag into the move-tab control.
    ''' </summary>
    Private Sub frmAddNote_SetMoveTabNotification(ByVal className As String, _
    ByVal newTabCount As Integer, ByVal containsMoreTab As Boolean, ByVal containsNewTab As Boolean) Handles Me.SetMoveTabNotification
        Try
            ctrlSvMoveTab.NewTabCount = newTabCount
            ctrlSvMoveTab.ContainsMoreTab = containsMoreTab
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the move-tab control's request to the plugin host.
    ''' </summary>
    Private Sub ctrlSvMoveTab_GoToNextTab() Handles ctrlSvMoveTab.GoToNextTab
        Try
            NotesModule.PLUGIN_HOST.MoveToNextTab()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

End Class
