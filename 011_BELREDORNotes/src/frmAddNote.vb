' A note editor tab that keeps a note's subject, star and sticky flags and edits its body in
' webNote, an editable HTML browser, with webPrint as a second browser that gets the same styles
' and scripts. The constructors set the tab key. When a note is given by message ID or by explicit
' values, they also fill the subject, flags and _notes, and copy the subject into txtSubject.Tag.
' LoadWebbrowser has to run before the mshtml handlers can do anything useful: it writes both
' documents, injects CSS and scripts, and keeps the DOM document. The handlers then run the
' selection, the font icon, keyboard shortcuts, saving, autosave and search. FindPrevious and
' FindNext share the last match index through txtSearchLog.Tag.
Imports BELREDOR.Common
Imports System.Globalization
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Packet.RosterPackets
Imports BELREDOR.User
Imports BELREDOR.Packet
Imports BELREDOR.OMDB
Imports BELREDOR.File

Partial Public Class frmAddNote
    Inherits BELREDOR.Plugin.Details


#Region "Variables Declaration"
    Friend WithEvents ctrlSvMoveTab As BELREDOR.Common.SVMoveTab
    ''' <summary>
    ''' Note body given to or loaded by a constructor; it stays unset when the message ID finds no
    ''' note.
    ''' </summary>
    Private _notes As String
    Private _sharedNote As Boolean = False
    ''' <summary>
    ''' Set together with _doubleClickTime and _mousePosition by WebNote_mousedoubleclick;
    ''' webNote_MouseClick reads all three and then clears this flag.
    ''' </summary>
    Private _isDoubleClicked As Boolean
    Private _doubleClickTime As DateTime
    Private _mousePosition As System.Drawing.Point
    Private NoteID As Long
    ''' <summary>
    ''' Set to True by every key press in the editor; Editnotes uses it to ask before replacing
    ''' local edits with the stored copy.
    ''' </summary>
    Public IsEditnote As Boolean = False
    Private _isSticky As Boolean
    Private _isStar As Boolean
    Private _islockedSticky As Boolean
    Private _nextFind As Boolean = False
    Private _highlight As Boolean = False
    ''' <summary>
    ''' Message ID of the loaded note; empty for a new note made by the parameterless constructor.
    ''' </summary>
    Private _noteMessageID As String
    Private found As New List(Of Integer)
    Private _havePermission As Boolean
    Private _remoteServerID As Long
    Private ReadOnly _lock As New Object()

#End Region

#Region "Constuctor"
    ''' <summary>
    ''' Blank new note: the key is the fixed "NewNote", the send and share menus and their
    ''' separators are hidden, and permission defaults to True.
    ''' </summary>
    Public Sub New()
        Try
            InitializeComponent()
            ControlsDoubleBuffered()
            SetBGColor()
            MyBase.Key = "NewNote"
            MyBase.ImageKey = "Note"
            ' The subject and both browsers start with an empty string as their recorded value;
            ' later code such as AddLineBreak and the loading constructors overwrites these tags.
            Me.txtSubject.Tag = String.Empty
            Me.webNote.Tag = String.Empty
            Me.webPrint.Tag = String.Empty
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
    ''' Loads a note by message ID through OMDB; if no note is found, only the key, tab image and
    ''' header are set. InitializeComponent is outside the Try, so a failure there reaches the
    ''' caller instead of being logged.
    ''' </summary>
    Public Sub New(ByVal kkey As String)
        InitializeComponent()
        Try
            ControlsDoubleBuffered()
            SetBGColor()
            MyBase.Key = kkey
            SetTabImage()
            ModCommon.GetNotesKey(kkey)
            Dim notes As BELREDOR.OMDB.DTO.Notes = NotesModule.OMDB.GetNoteByMessageID(kkey)
            If notes IsNot Nothing Then
                Me.Text = ModCommon.GetNotesSubject(Common.Func.HttpHtmlEncode(notes.Title))
                Me.NoteID = notes.NoteID
                Me.txtSubject.Text = notes.Title
                Me._isStar = notes.IsStar
                ' _isStar is assigned just before the star toggle and the sticky flags just before
                ' the sticky toggle, so each icon is set from the loaded note's values.
                ToggleStarIcon()
                Me.txtSubject.Tag = notes.Title
                _noteMessageID = kkey
                _islockedSticky = notes.IsLockedStickyNotes
                _isSticky = notes.IsStickyNotes
                ToggleStickyIcon()
                _notes = notes.Description
                CheckRole()
            End If
            SetHeaderTitle()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the tab from values the caller already has, with no database lookup; remoteServerID
    ''' is 0 unless it is given.
    ''' </summary>
    Public Sub New(ByVal noteKey As String, ByVal noteTitle As String, ByVal subject As String, ByVal messageID As String, ByVal notes As String, ByVal noteID As Integer, ByVal isSticky As Boolean, ByVal isStar As Boolean, ByVal msgformat As String, Optional ByVal remoteServerID As Long = 0)
        Try
            InitializeComponent()
            ControlsDoubleBuffered()
            SetBGColor()
            MyBase.Key = noteKey
            Me.Text = Common.Func.HttpHtmlEncode(noteTitle)
            Me.NoteID = noteID
            Me.txtSubject.Text = subject
            Me.txtSubject.Tag = subject
            _noteMessageID = messageID
            _isSticky = isSticky
            _isStar = isStar
            ToggleStarIcon()
            Me._notes = notes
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

#Region "SetControlsDoubleBuffered"
    ''' <summary>
    ''' Turns on double buffering for the form, every child control, and each named panel one by
    ''' one.
    ''' </summary>
    Private Sub ControlsDoubleBuffered()
        Try
            Me.DoubleBuffered = True
            Moddoublebuffer.DoubleBufferedToAllControls(Me)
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
    ''' Only acts on a browser whose Document is still Nothing. It assigns DocumentText and then
    ''' writes the same skeleton through Document.Write. Unlike webNote, webPrint's written body has
    ''' no contenteditable attribute.
    ''' </summary>
    Private Sub BrowserDocumentWrite()
        Try
            If Me.webNote.Document Is Nothing Then
                webNote.DocumentText = "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body class='notes' contenteditable='true'></body></html>"
                webNote.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body class='notes' contenteditable='true'></body></html>")
            End If
            If Me.webPrint.Document Is Nothing Then
                webPrint.DocumentText = "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body class='notes' contenteditable='true'></body></html>"
                webPrint.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body class='notes'></body></html>")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the editor and print documents, gives them their styles and scripts, and keeps the
    ''' editor's DOM document. The page's links call ChatScriptHelper through window.external.
    ''' </summary>
    Public Sub LoadWebbrowser()
        BrowserDocumentWrite()
        webNote.ObjectForScripting = New ChatScriptHelper(Me)
        LoadStyleSheet(webNote)
        LoadStyleSheet(webPrint)
        AppendStyleSheet(webNote)
        AppendStyleSheet(webPrint)
        ' The null-conditional and TryCast leave _htmlDocument as Nothing if there is no document
        ' or the DOM is not an IHTMLDocument2.
        _htmlDocument = TryCast(webNote.Document?.DomDocument, mshtml.IHTMLDocument2)
    End Sub

    Private Sub RemoveWebbrowserControlHandler()
        _htmlDocument = Nothing
    End Sub

    ''' <summary>
    ''' Writes a minimal page only into a browser that has a document but no body yet; a browser
    ''' with no document at all is left alone.
    ''' </summary>
    Private Sub BrowserDocumentWriteOnly()
        Try
            If Me.webNote.Document IsNot Nothing AndAlso Me.webNote.Document.Body Is Nothing Then
                Me.webNote.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body></body></html>")
            End If

            If Me.webPrint.Document IsNot Nothing AndAlso Me.webPrint.Document.Body Is Nothing Then
                Me.webPrint.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body></body></html>")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    Public Sub ThreadReloadNotes(ByVal resultArgNotes As Plugin.SharedNotesResultArg)
        Try
            ' Stops a disposed form from reaching BeginInvoke; BeginInvoke then queues the
            ' delegate onto the form's UI thread instead of running it on the caller's thread.
            If Me.IsDisposed Then
                Return
            End If
            Me.BeginInvoke(CType(
                    Sub()
                        Try
                            If resultArgNotes IsNot Nothing Then
                            End If
                        Catch ex As Exception
                            LogData(ex)
                        End Try
                    End Sub, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' modifiedNotes is a comma-separated list of message IDs; an empty string does nothing. Each
    ''' ID is reloaded only if its key is in the host's notes collection and equals this tab's Key.
    ''' For example, with "a,b" where only b maps to Me.Key, only b is reloaded.
    ''' </summary>
    Private Sub Editnotes(Optional modifiedNotes As String = "")
        Try
            Dim smodifie As String() = Nothing
            If Not String.IsNullOrEmpty(modifiedNotes) Then
                smodifie = modifiedNotes.Split(","c)
            End If

            If smodifie IsNot Nothing AndAlso _host.NotesCollection().Count > 0 Then
                For Each mmm In smodifie
                    If _host.NotesCollection().ContainsKey(ModCommon.GetNotesKey(mmm)) Then
                        Dim notesKey As String = ModCommon.GetNotesKey(mmm)
                        If notesKey.Equals(Me.Key) Then
                            Dim notes As BELREDOR.OMDB.DTO.Notes = NotesModule.OMDB.GetNoteByMessageID(mmm)
                            ' When the user has typed in this tab, Cancel keeps the local edits,
                            ' while OK (or no local edits) overwrites the fields through
                            ' EditValues with the stored note.
                            If IsEditnote AndAlso MsgBox(String.Format("Your update on '{0}' conflicts. Need to update anyway?", Me.lblTitle.Text), MsgBoxStyle.OkCancel, My.Application.Info.Title) = MsgBoxResult.Cancel Then
                            Else
                                EditValues(notesKey, ModCommon.GetNotesSubject(notes.Title), notes.Title, mmm, notes.Description, notes.NoteID, notes.IsStickyNotes, notes.IsStar, notes.MsgFormat)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub ToggleWebBrowserEditMode(val As Boolean)
        Try
            If webNote.Document Is Nothing Then
                Return
            End If
            ' Switches the browser document's edit mode through the EditMode command; it does
            ' nothing before a document exists.
            webNote.Document.ExecCommand("EditMode", val, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Returns True only when the current selection yields a text range with non-empty text; a
    ''' caret with no selection gives False.
    ''' </summary>
    Private Function GetSelectedText() As Boolean
        Try
            If webNote.Document Is Nothing Then
                Return False
            End If
            Dim selectobj As mshtml.IHTMLSelectionObject = TryCast(webNote.Document.DomDocument, mshtml.IHTMLDocument2).selection
            If selectobj IsNot Nothing Then
                Dim range As mshtml.IHTMLTxtRange = CType(selectobj.createRange(), mshtml.IHTMLTxtRange)
                If range IsNot Nothing AndAlso Not String.IsNullOrEmpty(range.text) Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub ClearSelection()
        Try
            If webNote.Document Is Nothing Then
                Return
            End If
            Dim selectobj As mshtml.IHTMLSelectionObject = TryCast(webNote.Document.DomDocument, mshtml.IHTMLDocument2).selection
            If selectobj Is Nothing Then
                Return
            End If
            selectobj.clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub WebNote_mouseup(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            HideFontIcon()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Autosave starts only when focus has left both the subject box and the browser, and only if
    ''' the note has changed.
    ''' </summary>
    Private Sub WebNote_focusout(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            If webNote.IsDisposed OrElse txtSubject.Focused OrElse webNote.Focused Then
                Return
            End If
            If IsNotesModified() Then
                StartAutoSaveTimer()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub WebNote_updown(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            CheckNotesRTL(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Alt+S is checked first and returns at once, so Ctrl+Alt+S saves with (True, True) and never
    ''' reaches the Ctrl branch. Only one of Ctrl, Shift or no modifier is handled after that, in
    ''' that order.
    ''' </summary>
    Private Sub WebNote_keydown(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            If pEvtObj.altKey Then
                Select Case pEvtObj.keyCode
                    Case Keys.S
                        SaveNotes(True, True)
                        Return
                End Select
            End If
            If pEvtObj.ctrlKey Then
                Select Case pEvtObj.keyCode
                    Case Keys.T
                    ' Ctrl+T and Ctrl+U are matched but take no action here.
                    Case Keys.U
                    Case Keys.Tab
                        PLUGIN_HOST.MoveToNextTab()
                        ' Setting returnValue to False stops the browser's own Ctrl+Tab handling
                        ' after the tab switch.
                        pEvtObj.returnValue = False
                    Case Keys.C
                        webNote.Document.ExecCommand("copy", False, Nothing)
                    Case Keys.S
                        SaveNotes(True, False)
                    Case Keys.V
                        ' Ctrl+V pastes only when the host allows pasting.
                        If _host.IsDisallowPaste() Then
                        Else
                            PasteMessage()
                        End If
                    Case Keys.W
                        SearchChat(True)
                End Select
            ElseIf pEvtObj.shiftKey Then
                Select Case pEvtObj.keyCode
                    Case Keys.Insert
                        ' Shift+Insert is the other paste chord; when paste is disallowed, the
                        ' event is stopped from bubbling and its default is cancelled.
                        If _host.IsDisallowPaste() Then
                            pEvtObj.cancelBubble = True
                            pEvtObj.returnValue = False
                        End If
                End Select
            Else
                Select Case pEvtObj.keyCode
                    Case Keys.Escape
                        CloseSearchPanel()
                    Case Keys.Enter, Keys.Space
                        RecordLinkPositions()
                    ' Every other unmodified key except Escape, Enter and Space runs the page's
                    ' copynotes script.
                    Case Else
                        webNote.Document.InvokeScript("copynotes")
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the theme sheet at index styleSheets.length, which places it after the edit styles that
    ''' LoadStyleSheet inserts at index 0. Because LoadWebbrowser calls LoadStyleSheet first, theme
    ''' rules win over edit rules of equal specificity. The slim scroll bar CSS is added only for
    ''' webNote.
    ''' </summary>
    Private Sub AppendStyleSheet(wBrowser As WebBrowser)
        Try
            Dim mshhtml As mshtml.IHTMLDocument2 = CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2)
            Dim style As Object = CType(mshhtml.createStyleSheet("", mshhtml.styleSheets.length), mshtml.IHTMLStyleSheet2)
            Dim html As String = HtmlHelper.GetThemeCss()
            If wBrowser Is Me.webNote Then
                html = html + ControlChars.NewLine + HtmlHelper.GetNoteSlimScrollBarCSS()
            End If
            style.cssText = html
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts the edit styles as the first sheet, then appends a script element to the head
    ''' holding the main JS and search JS. The slim scroll bar JS is added only for webNote. Any
    ''' failure, such as a page with no head element, is logged.
    ''' </summary>
    Public Sub LoadStyleSheet(wBrowser As WebBrowser)
        Try
            Dim browerName = wBrowser.Name
            Dim style As Object = CType(CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            Dim isWebNoteBrowser = wBrowser Is Me.webNote
            Dim html As String = HtmlHelper.GetEditStyles()
            If isWebNoteBrowser Then
                html = html + ControlChars.NewLine + HtmlHelper.GetNoteSlimScrollBarCSS()
            End If
            style.cssText = html

            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptEl As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim element = CType(scriptEl.DomElement, mshtml.IHTMLScriptElement)
            Dim scriptTxt As String = HtmlHelper.GetMainJS() & ControlChars.NewLine & HtmlHelper.GetSearchTextJS()
            If isWebNoteBrowser Then
                scriptTxt = scriptTxt + ControlChars.NewLine + HtmlHelper.GetNoteSlimScrollBarJS()
            End If
            element.text = scriptTxt
            head.AppendChild(scriptEl)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the page's findit script backwards (second argument 0); a missing result becomes -1,
    ''' which colours the search box OrangeRed and returns False. An empty search text removes the
    ''' highlighting.
    ''' </summary>
    Private Function FindPrevious(text As String) As Boolean
        Try
            If Me.IsDisposed Then
                Return False

            End If
            Dim count As Short = -1
            Dim result As String
            If Not String.IsNullOrEmpty(text) Then
                result = CType(Me.webNote.Document.InvokeScript("findit", New String() {text, 0}), String)
                If result Is Nothing Then result = "-1"
                Short.TryParse(result, count)
            Else
                Me.webNote.Document.InvokeScript("unhighlight")
                Return False
            End If
            If count = -1 Then
                Me.txtSearchLog.ForeColor = Color.OrangeRed
                Return False
            End If
            Me.txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
            ' txtSearchLog.Tag holds the previous match index, seeded at count+1 so that the first
            ' hit returns True. After that, True means the new index is exactly one below the last
            ' one. For example, Tag 5 and result 4 give True with Tag 4. A result of 9 (a jump)
            ' gives False and clears Tag, so the next call seeds it again.
            If Me.txtSearchLog.Tag Is Nothing Then
                Me.txtSearchLog.Tag = (count + 1)
            End If
            Dim cPos As Short
            Short.TryParse(Me.txtSearchLog.Tag, cPos)
            Me.txtSearchLog.Tag = count
            If cPos - 1 = count Then
                Return True
            End If
            Me.txtSearchLog.Tag = Nothing
            Return False

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Mirror of FindPrevious for the forward direction (findit with 1): Tag is seeded at count-1,
    ''' and True means the index rose by exactly one, for example from 3 to 4.
    ''' </summary>
    Private Function FindNext(text As String) As Boolean
        Try
            If Me.IsDisposed Then
                Return False

            End If
            Dim count As Short = -1
            Dim result As String
            If Not String.IsNullOrEmpty(text) Then
                result = CType(Me.webNote.Document.InvokeScript("findit", New String() {text, 1}), String)
                If result Is Nothing Then result = "-1"
                Short.TryParse(result, count)
            Else
                Me.webNote.Document.InvokeScript("unhighlight")
                Return False
            End If
            If count = -1 Then
                Me.txtSearchLog.ForeColor = Color.OrangeRed
                Return False
            End If
            Me.txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
            If Me.txtSearchLog.Tag Is Nothing Then
                Me.txtSearchLog.Tag = (count - 1)
            End If
            Dim cPos As Short
            Short.TryParse(Me.txtSearchLog.Tag, cPos)
            Me.txtSearchLog.Tag = count
            If cPos + 1 = count Then
                Return True
            End If
            Me.txtSearchLog.Tag = Nothing
            Return False

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Any key press in the editor marks the note as edited; the function always returns True.
    ''' </summary>
    Private Function webnote_keypress(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            Me.IsEditnote = True
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True

    End Function

    Private Sub HideFontIcon()
        Try
            ' The font icon is shown only when the note can be written and some text is selected.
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
    ''' Selects the element's whole text through a text range; any error is dropped without logging.
    ''' </summary>
    Private Sub SelectElemntText(element As mshtml.IHTMLElement)
        Try
            Dim rangeStartOfText As mshtml.IHTMLTxtRange = CType(CType(Me.webNote.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange(), mshtml.IHTMLTxtRange)
            rangeStartOfText.moveToElementText(element)
            rangeStartOfText.select()
        Catch
        End Try
    End Sub
    Public Sub SelectElemntText(pEvtObj As mshtml.IHTMLEventObj)
        Try
            Dim pEle As mshtml.IHTMLElement = pEvtObj.srcElement
            If pEle Is Nothing Then
                Return
            End If
            SelectElemntText(pEle)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' A click within 600 ms of a double-click, at the same client point, selects the whole clicked
    ''' element. For example, a double-click at (120,40) followed by a click there 400 ms later
    ''' selects the element, while one at 700 ms does not. The flag is cleared after every click.
    ''' </summary>
    Private Function webNote_MouseClick(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            HideFontIcon()
            If _isDoubleClicked Then
                Dim span = Now - _doubleClickTime
                If span.TotalMilliseconds < 600 AndAlso _mousePosition.Equals(New Drawing.Point(pEvtObj.clientX, pEvtObj.clientY)) Then
                    SelectElemntText(pEvtObj)
                End If
            End If
            _isDoubleClicked = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Records the time and point for the following click, then expands the current range to a word
    ''' and selects it. If the range has no text, it is first moved to the click point. Errors are
    ''' dropped.
    ''' </summary>
    Private Function WebNote_mousedoubleclick(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            _isDoubleClicked = True
            _doubleClickTime = Now
            _mousePosition = New Drawing.Point(pEvtObj.clientX, pEvtObj.clientY)
            Dim selection As mshtml.IHTMLTxtRange = CType(CType(Me.webNote.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange(), mshtml.IHTMLTxtRange)
            If selection.text Is Nothing Then
                selection.moveToPoint(pEvtObj.clientX, pEvtObj.clientY)
            End If
            selection.expand("word")
            selection.[select]()
        Catch
        End Try
    End Function

    Private Sub webNote_mousedown(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            ' Button 2 is the right button; it opens the notes context menu at the event's
            ' coordinates, with Paste hidden when the host disallows pasting.
            If pEvtObj.button = 2 Then
                Me.mnuCopy.Visible = True
                If _host.IsDisallowPaste() Then
                    mnuPaste.Visible = False
                Else
                    mnuPaste.Visible = True
                End If
                mnuSendNotes.Enabled = True
                mnuNotes.Show(Me.webNote, New Point(pEvtObj.x, pEvtObj.y))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub


    Private Sub SetTabImage()
        Me.TabImage = My.Resources.c_notes
        Me.TabImageName = "c_notes.png"
        Me.PluginName = "Notes"
    End Sub

    ''' <summary>
    ''' Ignores Nothing and whitespace-only input and trims the rest (for example "  hi " becomes
    ''' "hi") before appending it. By default it records the body's resulting HTML in webNote.Tag.
    ''' </summary>
    Public Sub AddLineBreak(msg As String, Optional updateValueInTag As Boolean = True)
        Try
            If msg Is Nothing OrElse msg.Trim.Equals("") Then
                Return
            End If
            msg = msg.Trim
            AppendHtml(msg)
            If updateValueInTag Then
                webNote.Tag = webNote.Document.Body.InnerHtml
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reports whether the current keyboard input language's culture writes right to left.
    ''' </summary>
    Public Function IsRTL() As Boolean
        Return System.Windows.Forms.InputLanguage.CurrentInputLanguage.Culture.TextInfo.IsRightToLeft
    End Function


End Class
