' Builds the note editor tab: a subject text box plus a WebBrowser whose HTML body is edited in
' place, with a second browser, webPrint, kept alongside it. Each constructor fills the same form
' state (Key, NoteID, subject, star and sticky flags, the stored note body in _notes), then
' updates the icons, role and header. The mshtml event handlers on webNote route keys, clicks and
' focus changes to saving, searching, selection and autosave. Search results come from script
' functions called by name through InvokeScript, and the last match position is kept in
' txtSearchLog.Tag between calls.
Imports System.Drawing
Imports BELREDOR.Common
Imports BELREDOR.Common.Common
Imports BELREDOR.Common.Func
Imports BELREDOR.Common.Shared
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Plugin
Imports BELREDOR.User

Partial Public Class frmAddNote
    Inherits BELREDOR.Plugin.Details

#Region "Private Members"

#End Region

#Region "Controls"
#End Region

#Region "Property"
#End Region

#Region " Constructor "
    ''' <summary>
    ''' Creates a blank note: Key is fixed to "NewNote", the Tag baselines start empty, send and
    ''' share menu items are hidden, and permission is granted without calling CheckRole.
    ''' </summary>
    Public Sub New()
        Try
            'This call is required by the Windows Form Designer.
            InitializeComponent()
            'Add any initialization after the InitializeComponent() call.
            ControlsDoubleBuffered()
            SetBGColor()
            Key = "NewNote"
            ImageKey = "Note"
            txtSubject.Tag = String.Empty
            webNote.Tag = String.Empty
            webPrint.Tag = String.Empty
            _noteMessageID = String.Empty
            mnuSendNotes.Visible = False
            mnuShareNote.Visible = False
            tstripSendToSep.Visible = False
            tstripShareNoteSep.Visible = False
            _havePermission = True
            SetTabImage()
            SetHeaderTitle()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Loads a note by message ID from notesModule.omdb. If no row comes back, only the tab image
    ''' and header are set and the note fields keep their defaults. InitializeComponent sits outside
    ''' the Try here, so a designer failure reaches the caller instead of being logged.
    ''' </summary>
    Public Sub New(kkey As String)
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
        Try
            ControlsDoubleBuffered()
            SetBGColor()
            Key = kkey
            SetTabImage()
            Dim notesKey As String = GetNotesKey(kkey)
            Dim drNotes As BELREDOR.OMDB.DTO.Notes = notesModule.omdb.GetNoteByMessageID(kkey)
            If drNotes IsNot Nothing Then
                ' The HTML-encoded title goes through GetNotesSubject for the tab text, while the
                ' subject box and its Tag get the raw title.
                Text = GetNotesSubject(CStr(HttpHtmlEncode(drNotes.Title)))
                NoteID = drNotes.NoteID
                txtSubject.Text = drNotes.Title
                ' The .Value reads on the nullable flags throw when the stored value is null; the
                ' Catch below logs it and the remaining fields stay unset.
                _isStar = drNotes.IsStar.Value
                '~~> Toggle Star Image
                ToggleStarIcon()
                ' The subject Tag keeps the value as loaded, apart from the editable Text.
                txtSubject.Tag = drNotes.Title
                _noteMessageID = kkey
                _islockedSticky = drNotes.IsLockedStickyNotes.Value
                _isSticky = drNotes.IsStickyNotes.Value
                ToggleStickyIcon()
                _notes = drNotes.Description
                CheckRole()
            End If
            SetHeaderTitle()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the form from values the caller already has, with no database lookup. remoteServerID
    ''' defaults to 0 when the caller omits it.
    ''' </summary>
    Public Sub New(noteKey As String, noteTitle As String, subject As String, messageID As String, notes As String, noteID As Integer, isSticky As Boolean, isStar As Boolean, ByVal msgformat As String, Optional remoteServerID As Long = 0)
        Try
            'This call is required by the Windows Form Designer.
            InitializeComponent()
            'Add any initialization after the InitializeComponent() call.
            ControlsDoubleBuffered()
            SetBGColor()
            Key = noteKey
            ' The title is HTML-encoded as given, without the GetNotesSubject step used by the
            ' message-ID constructor.
            Text = CStr(HttpHtmlEncode(noteTitle))
            Me.NoteID = noteID
            txtSubject.Text = subject
            txtSubject.Tag = subject
            _noteMessageID = messageID
            _isSticky = isSticky
            _isStar = isStar
            '~~> Toggle Star Image
            ToggleStarIcon()

            _notes = notes
            _remoteServerID = remoteServerID
            ToggleStickyIcon()
            CheckRole()
            SetTabImage()
            SetHeaderTitle()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' Turns on double buffering for the form, for every child control through
    ''' DoubleBufferedToAllControls, and then again for each named panel so they redraw without
    ''' flicker.
    ''' </summary>
    Private Sub ControlsDoubleBuffered()
        Try
            DoubleBuffered = True
            DoubleBufferedToAllControls(Me)
            Moddoublebuffer.DoubleBuffered(pnlBottom)
            Moddoublebuffer.DoubleBuffered(pnlBottomNotes)
            Moddoublebuffer.DoubleBuffered(pnlHistory)
            Moddoublebuffer.DoubleBuffered(pnlNotesDetails)
            Moddoublebuffer.DoubleBuffered(pnlSearch)
            Moddoublebuffer.DoubleBuffered(pnlTitlebar)
            Moddoublebuffer.DoubleBuffered(pnlTopNotes)
            Moddoublebuffer.DoubleBuffered(pnltxtSubject)
            Moddoublebuffer.DoubleBuffered(pnlHeader)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Gives each browser a starting page, only when it has no document yet, so an existing page is
    ''' never replaced. The X-UA-Compatible meta asks the IE engine for its newest mode. Only
    ''' webNote's written body is contenteditable.
    ''' </summary>
    Private Sub BrowserDocumentWrite()
        Try
            If webNote.Document Is Nothing Then
                webNote.DocumentText = "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body class='notes' contenteditable='true'></body></html>"
                webNote.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body class='notes' contenteditable='true'></body></html>")
            End If
            If webPrint.Document Is Nothing Then
                webPrint.DocumentText = "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body class='notes' contenteditable='true'></body></html>"
                webPrint.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body class='notes'></body></html>")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a bare page only into a document that exists but has no body yet, so loaded content
    ''' is left untouched.
    ''' </summary>
    Private Sub BrowserDocumentWriteOnly()
        Try
            If webNote.Document IsNot Nothing Then
                If webNote.Document.Body Is Nothing Then webNote.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body></body></html>")
            End If

            If webPrint.Document IsNot Nothing Then
                If webPrint.Document.Body Is Nothing Then webPrint.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body></body></html>")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' May be called from a background thread. BeginInvoke queues ShowNotesHistory onto the UI
    ''' thread and returns at once, and the result argument is not read.
    ''' </summary>
    Public Sub ThreadReloadNotes(resultArgNotes As SharedNotesResultArg)
        Try
            BeginInvoke(DirectCast(Sub()
                                       ShowNotesHistory()

                                   End Sub, MethodInvoker))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' modifiedNotes is a comma-separated list of message IDs. Only an ID whose notes key is in the
    ''' host collection and equals this form's Key is reloaded and applied. For example, "m1,m2"
    ''' where only m2 maps to Key applies m2 alone.
    ''' </summary>
    Private Sub Editnotes(Optional modifiedNotes As String = "")
        Try
            'update notes for editnotes

            Dim arrModifiedNotes As String() = Nothing

            If Not String.IsNullOrEmpty(modifiedNotes) Then
                arrModifiedNotes = modifiedNotes.Split(","c)
            End If

            ' An empty or missing list, or an empty host collection, leaves the note untouched.
            If arrModifiedNotes IsNot Nothing AndAlso _host.NotesCollection.Count > 0 Then
                Dim keyid As String
                For Each item In arrModifiedNotes
                    Dim drNotes As BELREDOR.OMDB.DTO.Notes
                    If _host.NotesCollection.ContainsKey(GetNotesKey(item)) Then
                        keyid = GetNotesKey(item)
                        If keyid.Equals(Key) Then
                            drNotes = notesModule.omdb.GetNoteByMessageID(item)

                            ' When the user has unsaved typing (IsEditnote), they are asked first
                            ' and Cancel keeps their edits. Otherwise the stored version is
                            ' applied without a prompt, and the remote server ID passed on is 0.
                            If Not IsEditnote OrElse MsgBox(String.Format("Your update on '{0}' conflicts. Need to update anyway?", lblTitle.Text), MsgBoxStyle.OkCancel, My.Application.Info.Title) <> MsgBoxResult.Cancel Then
                                EditValues(keyid, GetNotesSubject(drNotes.Title), drNotes.Title, item, drNotes.Description, CInt(drNotes.NoteID), drNotes.IsStickyNotes.Value, drNotes.IsStar.Value, drNotes.MsgFormat, 0)
                            End If

                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the MSHTML EditMode command to switch the note between editable and read-only. It does
    ''' nothing before a document exists.
    ''' </summary>
    Private Sub ToggleWebBrowserEditMode(val As Boolean)
        Try
            If webNote.Document Is Nothing Then Return
            webNote.Document.ExecCommand("EditMode", val, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when the current selection holds at least one character of text. A missing
    ''' document or selection, or any exception, gives False.
    ''' </summary>
    Private Function GetSelectedText() As Boolean
        Try
            If webNote.Document Is Nothing Then Return False

            Dim selectObj As mshtml.IHTMLSelectionObject = CType(webNote.Document.DomDocument, mshtml.IHTMLDocument2).selection
            If selectObj IsNot Nothing Then
                Dim textRange As mshtml.IHTMLTxtRange = CType(selectObj.createRange(), mshtml.IHTMLTxtRange)
                If textRange IsNot Nothing Then
                    If Not String.IsNullOrEmpty(textRange.text) Then
                        Return True
                    End If
                End If
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Acts on the MSHTML selection object and returns quietly when there is no document or
    ''' selection.
    ''' </summary>
    Private Sub ClearSelection()
        Try
            If webNote.Document Is Nothing Then Return

            Dim selectObj As mshtml.IHTMLSelectionObject = CType(webNote.Document.DomDocument, mshtml.IHTMLDocument2).selection
            If selectObj Is Nothing Then Return
            selectObj.clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub WebNote_mouseup(pEvtObj As mshtml.IHTMLEventObj)
        Try
            HideFontIcon()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Focus moving between the subject box and the browser does not count. The autosave timer
    ''' starts only when focus leaves both and the note has changes.
    ''' </summary>
    Private Sub WebNote_focusout(pEvtObj As mshtml.IHTMLEventObj)
        Try
            If webNote.IsDisposed OrElse txtSubject.Focused OrElse webNote.Focused Then Return

            'AND CHECK whether NOTE IS EDITED
            If IsNotesModified() Then
                StartAutoSaveTimer()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Rechecks text direction after the key or mouse event this handler is attached to.
    ''' </summary>
    Private Sub WebNote_updown(pEvtObj As mshtml.IHTMLEventObj)
        Try
            CheckNotesRTL(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Key codes are standard virtual-key values: 83 S, 84 T, 85 U, 9 Tab, 67 C, 86 V, 87 W, 45
    ''' Insert, 27 Esc, 13 Enter, 32 Space.
    ''' </summary>
    Private Sub WebNote_keydown(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            ' Alt+S saves with a second argument of True, while Ctrl+S below passes False.
            If pEvtObj.altKey Then
                Select Case pEvtObj.keyCode
                    Case 83      'save
                        SaveNotes(True, True)
                        Exit Sub
                End Select
            End If
            If pEvtObj.ctrlKey Then
                Select Case pEvtObj.keyCode
                    ' Ctrl+T and Ctrl+U match here only so that nothing is done for them.
                    Case 84, 85
                    Case 9
                        notesModule.PLUGIN_HOST.MoveToNextTab()
                        ' Setting returnValue to False stops the browser's own Ctrl+Tab handling
                        ' after the tab switch.
                        pEvtObj.returnValue = False
                    Case 67      'Ctrl + C
                        webNote.Document.ExecCommand("copy", False, Nothing)
                        Exit Sub

                    Case 83      'Ctrl + S-save
                        SaveNotes(True, False)

                    Case 86      'past
                        If _host.IsDisallowPaste Then Exit Sub
                        PasteMessage()

                    Case 87
                        SearchChat(True)

                End Select
            Else
                ' Shift+Insert is another paste shortcut, so it is cancelled here when the host
                ' disallows paste.
                If pEvtObj.shiftKey Then
                    If pEvtObj.keyCode = 45 AndAlso _host.IsDisallowPaste Then     'shift+ insert - paste
                        pEvtObj.cancelBubble = True
                        pEvtObj.returnValue = False

                        Exit Sub
                    End If
                Else
                    Select Case pEvtObj.keyCode
                        Case 27
                            CloseSearchPanel()
                            Exit Sub


                        Case 13, 32
                            RecordLinkPositions()

                        ' Any other plain key runs the page's copynotes script. Esc, Enter and
                        ' Space are taken by the cases above.
                        Case Else
                            webNote.Document.InvokeScript("copynotes")
                    End Select
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Theme CSS is added at index styleSheets.length, so it lands after every existing sheet.
    ''' Rules of equal specificity from earlier sheets are therefore overridden by it.
    ''' </summary>
    Private Sub AppendStyleSheet(wBrowser As WebBrowser)
        Try
            Dim myDoc = CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2)
            Dim hSreadSheet As Object

            hSreadSheet = CType(myDoc.createStyleSheet("", myDoc.styleSheets.length), mshtml.IHTMLStyleSheet2)
            hSreadSheet.cssText = GetThemeCss
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The edit styles are added at index 0, ahead of all other sheets, so later sheets such as the
    ''' theme can override them. The script built from the main and search JS is added to the head.
    ''' Script functions called by name elsewhere, such as findit, unhighlight and copynotes, must
    ''' be present in the page; this is the only place in this form that adds script.
    ''' </summary>
    Public Sub LoadStyleSheet(wBrowser As WebBrowser)
        Try
            Dim wBrowserName As String = wBrowser.Name

            ' Body style
            Dim hStyleSheet As Object = CType(CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            hStyleSheet.cssText = GetEditStyles

            'main js
            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim s As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim element As mshtml.IHTMLScriptElement = CType(s.DomElement, mshtml.IHTMLScriptElement)
            element.text = GetMainJS() & vbCrLf & GetSearchTextJS()
            head.AppendChild(s)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' findit with direction 0 searches backward and returns the match position, with -1 meaning
    ''' not found. The result is True only when the new position is exactly one less than the stored
    ''' one. For example, a first call that finds 3 stores Tag 4, reads 4, 4-1=3, and returns True.
    ''' A following find of 2 also returns True. A jump to 0 from 2 clears the Tag and returns
    ''' False.
    ''' </summary>
    Private Function FindPrevious(text As String) As Boolean
        Try
            If IsDisposed Then Return False
            'SEARCH TEXT PREVIOUS AND HIGHLIGHT. START FROM BACK TO LAST FOUND TEXT IN NOTES
            '-1 not found
            Dim foundPosition As Short = -1

            ' An empty search text removes the highlighting and returns False without searching.
            If Not String.IsNullOrEmpty(text) Then
                Dim output As String = CStr(webNote.Document.InvokeScript("findit", New String() {text, CStr(0)}))
                ' A null script result counts as not found.
                If output Is Nothing Then
                    output = "-1"
                End If
                Short.TryParse(output, foundPosition)
            Else
                webNote.Document.InvokeScript("unhighlight")
                Return False
            End If

            'if not found
            If foundPosition = -1 Then
                txtSearchLog.ForeColor = Color.OrangeRed
                Return False
            Else
                ' A grey colour shows a hit, and OrangeRed marks no match.
                txtSearchLog.ForeColor = Color.FromArgb(CInt(148), CInt(148), CInt(147))
            End If

            'ASSIGN FOUND WORD POSITION AS TAG OF SEARCH LOG TEXTBOX
            'ASSIGN PLUS ONE BECAUSE WHEN TEXT NOT FOUND ON PREV SEARCH, CODE WILL STILL SELECT THE LAST FOUND WORD THAT DECREASE THE VALUE OF THIS FOUND TEXT POSITION.
            If txtSearchLog.Tag Is Nothing Then txtSearchLog.Tag = foundPosition + 1

            Dim prevFoundPosition As Short
            Short.TryParse(CStr(txtSearchLog.Tag), prevFoundPosition)

            txtSearchLog.Tag = foundPosition

            If (prevFoundPosition - 1) = foundPosition Then
                Return True
            Else
                ' Clearing the Tag makes the next call start a fresh run, as if it were the first
                ' call.
                txtSearchLog.Tag = Nothing
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' This mirrors FindPrevious, with direction 1 searching forward. A first find of 5 stores Tag
    ''' 4, then 4+1=5 returns True, and a next find of 6 returns True again. A jump from 6 to 9
    ''' clears the Tag and returns False.
    ''' </summary>
    Private Function FindNext(text As String) As Boolean
        Try
            If IsDisposed Then Return False

            'SEARCH TEXT NEXT AND HIGHLIGHT. START FROM CURRENT CURSOR POSITION IN NOTES
            '-1 not found

            Dim foundPosition As Short = -1

            If Not String.IsNullOrEmpty(text) Then
                Dim output As String = CStr(webNote.Document.InvokeScript("findit", New String() {text, CStr(1)}))
                If output Is Nothing Then
                    output = "-1"
                End If
                Short.TryParse(output, foundPosition)
            Else
                webNote.Document.InvokeScript("unhighlight")
                Return False
            End If

            'if not found
            If foundPosition = -1 Then
                txtSearchLog.ForeColor = Color.OrangeRed
                Return False
            Else
                txtSearchLog.ForeColor = Color.FromArgb(CInt(148), CInt(148), CInt(147))
            End If

            'ASSIGN FOUND WORD POSITION AS TAG OF SEARCH LOG TEXTBOX
            If txtSearchLog.Tag Is Nothing Then txtSearchLog.Tag = foundPosition - 1

            Dim prevFoundPosition As Short
            Short.TryParse(CStr(txtSearchLog.Tag), prevFoundPosition)

            txtSearchLog.Tag = foundPosition

            If (prevFoundPosition + 1) = foundPosition Then
                Return True
            Else
                txtSearchLog.Tag = Nothing
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Any keypress marks the note as edited, which Editnotes later checks before overwriting it.
    ''' It always returns True.
    ''' </summary>
    Private Function webnote_keypress(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean

        Try
            IsEditnote = True

        Catch ex As Exception
            LogData(ex)
        End Try

        Return True
    End Function
    ''' <summary>
    ''' The font label is shown only when the note is writable and some text is selected, and it is
    ''' hidden otherwise.
    ''' </summary>
    Private Sub HideFontIcon()
        Try
            If CanWrite() AndAlso GetSelectedText() Then
                lblFont.Visible = True
            Else
                lblFont.Visible = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Moves a text range onto the element's full text and selects it. Failures are ignored without
    ''' logging.
    ''' </summary>
    Private Sub SelectElemntText(element As mshtml.IHTMLElement)
        Try
            Dim clickObj As mshtml.IHTMLTxtRange = CType(CType(webNote.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange, mshtml.IHTMLTxtRange)
            clickObj.moveToElementText(element)
            clickObj.select()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Selects the whole text of the element under the event, and does nothing when there is no
    ''' source element.
    ''' </summary>
    Public Sub SelectElemntText(pEvtObj As mshtml.IHTMLEventObj)
        Try
            Dim element As mshtml.IHTMLElement = pEvtObj.srcElement
            If element Is Nothing Then Exit Sub
            SelectElemntText(element)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A click that follows a double-click within 600 ms at the same client point is treated as a
    ''' triple-click and selects the whole element. For example, a double-click at (120,40), then a
    ''' click 400 ms later at (120,40), selects the element, but one at 700 ms does not. The flag is
    ''' reset on every click.
    ''' </summary>
    Private Function webNote_MouseClick(pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            HideFontIcon()


            If _isDoubleClicked Then

                Dim diffTime As TimeSpan = Now - _doubleClickTime

                If diffTime.TotalMilliseconds < 600 AndAlso _mousePosition.Equals(New Point(pEvtObj.clientX, pEvtObj.clientY)) Then

                    SelectElemntText(pEvtObj)

                End If
            End If


            _isDoubleClicked = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Records the time and point that the click handler compares against, then widens the
    ''' selection to the word under the pointer.
    ''' </summary>
    Private Function WebNote_mousedoubleclick(pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            _isDoubleClicked = True
            _doubleClickTime = Now
            _mousePosition = New Point(pEvtObj.clientX, pEvtObj.clientY)

            Dim clickObj As mshtml.IHTMLTxtRange = CType(CType(webNote.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange, mshtml.IHTMLTxtRange)

            ' With no selected text, the range is first placed at the click point so the word
            ' around the pointer is chosen.
            If clickObj.text Is Nothing Then
                clickObj.moveToPoint(pEvtObj.clientX, pEvtObj.clientY)
            End If
            clickObj.expand("word")
            clickObj.select()
        Catch ex As Exception
        End Try
    End Function
    Private Sub webNote_mousedown(pEvtObj As mshtml.IHTMLEventObj)
        Try
            ' Button 2 is the right mouse button. The context menu opens at the event position,
            ' and Paste is offered only when the host allows pasting.
            If pEvtObj.button = 2 Then
                mnuCopy.Visible = True
                If _host.IsDisallowPaste Then
                    mnuPaste.Visible = False
                Else
                    mnuPaste.Visible = True
                End If
                mnuSendNotes.Enabled = True
                mnuNotes.Show(webNote, New Point(pEvtObj.x, pEvtObj.y))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub SetTabImage()
        TabImage = CType(My.Resources.c_notes, Image)
        TabImageName = "c_notes.png"
        PluginName = "Notes"
    End Sub
    ''' <summary>
    ''' Null or blank input is ignored, and other input is trimmed and appended as HTML. When
    ''' updateValueInTag is True, webNote.Tag is replaced with the body's current HTML. Passing
    ''' False leaves the earlier copy in place.
    ''' </summary>
    Public Sub AddLineBreak(msg As String, Optional updateValueInTag As Boolean = True)

        Try
            If msg Is Nothing OrElse msg.Trim.Equals("") Then Exit Sub
            ''ADD LINE BREAK TO END OF THE LINE
            msg = msg.Trim

            ''get passed 'msg' in html format with encode value
            AppendHtml(msg)


            If updateValueInTag Then
                webNote.Tag = webNote.Document.Body.InnerHtml
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads direction from the culture of the active keyboard input language, not from the note's
    ''' text.
    ''' </summary>
    Public Function IsRTL() As Boolean

        Return InputLanguage.CurrentInputLanguage.Culture.TextInfo.IsRightToLeft

    End Function
#End Region
End Class
