Imports BELREDOR.Common
Imports System.Runtime.InteropServices
Imports System.Text
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports mshtml

''' <summary>
''' Shows the revision history of one note, found by its message ID, as HTML inside the webNotes
''' browser control. On load it writes a bare page, injects styles and script, subscribes to the
''' plugin-wide ReadNotesHistory event, shows a loading image and asks the sync server for the
''' history. The reply comes back through that event. It is marshalled onto the UI thread and
''' replaces the page with the current note followed by older revisions, newest first. Page script
''' calls back through NotesScript, and RestoreRevision raises OnRestoreRevision with the chosen
''' subject and description and then closes the form.
''' </summary>
Public Class NotesHistory
    ''' <summary>
    ''' Assigned as the browser's ObjectForScripting, so page script reaches this form through it.
    ''' </summary>
    Public NotesScript As New NotesHistoryScriptHelper(Me)
    ''' <summary>
    ''' Used both for the server history request and for the local lookup of the current note.
    ''' </summary>
    Private _messageID As String

    'declare event
    Public Event OnRestoreRevision(subject As String, description As String)

    Private _htmlDocument As IHTMLDocument2

    Public Sub New(messageID As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _messageID = messageID
    End Sub

    ''' <summary>
    ''' The handler is attached before the request is sent, so a reply that arrives quickly still
    ''' reaches this form.
    ''' </summary>
    Private Sub NotesHistory_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            BrowserControlDocumentWrite()
            AddHandlers()
            LoadNotesHistory()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub AddHandlers()
        ' The event is reached through the type name, so any form subscribed to it gets every
        ' response that is raised. ThreadLoadNotesHistory does not compare message IDs.
        AddHandler BELREDOR.Plugin.EventHandlers.ReadNotesHistory, AddressOf ThreadLoadNotesHistory
    End Sub

    Private Sub RemoveHandlers()
        ' Without this the shared event would keep a reference to the closed form and keep calling
        ' into it.
        RemoveHandler BELREDOR.Plugin.EventHandlers.ReadNotesHistory, AddressOf ThreadLoadNotesHistory
    End Sub

    ''' <summary>
    ''' Can run on whatever thread raises the event. Returning when disposed avoids BeginInvoke on a
    ''' dead form, and any other failure is logged.
    ''' </summary>
    Private Sub ThreadLoadNotesHistory(nHistory As NotesHistoryResponse)
        Try
            If (Me.IsDisposed) Then
                Return
            End If
            Me.BeginInvoke(New MethodInvoker(Sub() LoadNotesHistory(nHistory)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If the local note is missing, a "no history" message is shown even when the server returned
    ''' revisions.
    ''' </summary>
    Private Sub LoadNotesHistory(nHistory As NotesHistoryResponse)
        Try
            Dim sbs As New StringBuilder
            ' These are file paths that mouseoveroutimage swaps between on hover. closeimage and
            ' backimage below are ready-made img markup.
            Dim source = EmbedImageToSourcePath(OM_TEMP_PATH, My.Resources.closegc, "closegc.png")
            Dim sourceHover = EmbedImageToSourcePath(OM_TEMP_PATH, My.Resources.closegc1, "closegcr.png")
            Dim backarrow = EmbedImageToSourcePath(OM_TEMP_PATH, My.Resources.arrow_back3, "arrow_back3.png")
            Dim backarrowhover = EmbedImageToSourcePath(OM_TEMP_PATH, My.Resources.arrow_back3_blue, "arrow_back3blue.png")
            Dim closeimage = EmbedImageToHtmlImage(OM_TEMP_PATH, My.Resources.closegc, "closegc.png", , , , True)
            Dim backimage = EmbedImageToHtmlImage(OM_TEMP_PATH, My.Resources.arrow_back3, "arrow_back3.png", , , , True)
            ' Stays False on the not-found branch, so no rows are selected there.
            Dim isCurrentNotesSelected As Boolean
            Dim currentNotes = NotesModule.OMDB.GetNoteByMessageID(_messageID)

            If (currentNotes IsNot Nothing) Then
                'append history header like back text
                isCurrentNotesSelected = True
                With sbs
                    .Append("<div class='notes-top'>") 'notes-top
                    .AppendFormat("<div class='notes-arrow-back' onmouseover='javascript:mouseoveroutimage(this,""{1}"");'  onmouseout ='javascript:mouseoveroutimage(this,""{2}"");' onclick='javascript:closehistory();'>{0}</div>", backimage, backarrowhover, backarrow)
                    Dim notesHistoryText = ChangeLanguageForText("Notes History")
                    .Append("<span class='notes-head-title'>" & notesHistoryText & "</span>")
                    .Append("<div class='notes-reivsion'><a id='lnkrestorerevision' href='javascript:restorerevision()'>Restore this revision</a></div>")
                    .AppendFormat("<div class='notes-back' onmouseover='javascript:mouseoveroutimage(this,""{1}"");'  onmouseout ='javascript:mouseoveroutimage(this,""{2}"");' onclick='javascript:closehistory();'>{0}</div>", closeimage, sourceHover, source)
                    .Append("</div>") 'notes-top
                    'notes-details i.e. notes that current selected and view below
                    .Append("<div class='notes-details'>")
                    ' These are empty containers, and nothing in this class writes into them.
                    .Append("<div class='notes-d-subject'></div>")
                    .Append("<div class='notes-d-desc'></div>")
                    .Append("</div>") 'notes-detail
                    .Append("<div class='notes-history'>") 'notes-history holder

                    ' The current note is always the first row. The True flag makes it show
                    ' "Current Revision" instead of a timestamp.
                    .Append(GetNotesRowTemplate(currentNotes.LastModifiedDate, currentNotes.LastModifiedBy.Value, currentNotes.Title, currentNotes.Description, True))

                    If nHistory IsNot Nothing AndAlso nHistory.notes IsNot Nothing AndAlso nHistory.notes.Count > 0 Then
                        ' The sorted list is assigned back onto the response object, so the
                        ' caller's object is reordered too.
                        nHistory.notes = nHistory.notes.OrderByDescending(Function(n) n.CreatedDate).ToList

                        For Each hn In nHistory.notes
                            ' The nullable value is forced to 0 so that .Value cannot throw. The
                            ' row then shows "by 0" unless GetUser(0) finds a user.
                            If hn.LastModifiedBy Is Nothing Then
                                hn.LastModifiedBy = 0
                            End If
                            .Append(GetNotesRowTemplate(hn.CreatedDate, hn.LastModifiedBy.Value, hn.Title, hn.Description))
                        Next
                    End If

                    .Append("</div>") 'notes-history holder

                End With
            Else
                With sbs
                    .AppendFormat("<div class='notes-top'><div class='notes-back' onclick='javascript:closehistory();'>{0}</div>", closeimage)
                    Dim notesError = ChangeLanguageForText("There Is no notes history to display!")
                    .Append("<span class='notes-not-found'>" & notesError & "</span>")
                    .Append("</div>") 'notes-top
                End With
            End If
            ' AppendHtml only concatenates, so clearing first removes the loading image and any
            ' earlier content.
            ClearHtml()
            AppendHtml(sbs.ToString)

            If isCurrentNotesSelected Then
                ' Only runs when rows were written.
                webNotes.Document.InvokeScript("selectfirstnotes")
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Fire and forget: the history is not returned here but arrives later through the
    ''' ReadNotesHistory event.
    ''' </summary>
    Private Sub LoadNotesHistory()

        Try
            Dim loadImage = EmbedImageToHtmlImage(OM_TEMP_PATH, GetResourceImage("load_40", "load_40_2"), GetTemplateValue("load_40.gif", "load_40_2.gif"), , , , True)
            AppendHtml(String.Format("<div class='page-load'>{0}</div>", loadImage))
            ISYNC_SERVER.GetNotesHistory(PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, _messageID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On an exception the error is logged and the markup built so far is returned, so a row can be
    ''' partial.
    ''' </summary>
    Private Function GetNotesRowTemplate(createdDate As Date, lastModifiedBy As Long, title As String, description As String, Optional isCurrentNotes As Boolean = False) As String
        Dim sbs As New StringBuilder()
        Try
            ' This is an implicit Long-to-String conversion, so an unknown user id 42 is shown as
            ' "42".
            Dim lastModifiedByText As String = lastModifiedBy
            Dim user = UserServices.GetUser(lastModifiedBy)
            If (user IsNot Nothing) Then
                lastModifiedByText = user.Name
            End If
            With sbs
                '1 => lastmodified
                '2 => lastmodifiedby
                '3 => title
                '4 => Description
                .AppendFormat("<div class='notes-row' onclick='javascript: shownotesrevision(this, {0})'>", CBit(isCurrentNotes))
                If (isCurrentNotes) Then
                    Dim currentNotes = ChangeLanguageForText("Current Revision")
                    .Append("<div class='notes-time current'>" & currentNotes & "</div>")
                Else
                    ' The invariant culture and fixed pattern give a month abbreviation, day, year
                    ' and 12-hour time with AM/PM, whatever the user's locale.
                    .AppendFormat("<div class='notes-time'>{0}</div>", createdDate.ToString("MMM dd, yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
                End If

                .AppendFormat("<div class='notes-name'>by {0}</div>", lastModifiedByText)
                ' Title is HTML-encoded and must not be Nothing. Description may be Nothing
                ' because of ?., and it is inserted unencoded, so its markup renders.
                .AppendFormat("<div class='notes-title'>{0}</div>", HttpHtmlEncode(title.Trim))
                .AppendFormat("<div class='notes-desc'>{0}</div>", description?.Trim)
                .Append("</div>")
            End With
        Catch ex As Exception
            LogData(ex)
        End Try
        Return sbs.ToString
    End Function


    ''' <summary>
    ''' The skeleton page is written only when no document exists yet. The style sheets and script
    ''' are injected on every call.
    ''' </summary>
    Private Sub BrowserControlDocumentWrite()
        Try
            If webNotes.Document Is Nothing Then
                Dim html As String = GetBrowserDocumentText()
                webNotes.DocumentText = html
                webNotes.Document.Write(html)
            End If
            AssignStyleSheet()
            If webNotes.ObjectForScripting Is Nothing Then
                ' Assigned once, so a repeat call keeps the existing scripting object.
                webNotes.ObjectForScripting = NotesScript
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the whole body by concatenating onto InnerHtml. It is silently skipped when there
    ''' is no document.
    ''' </summary>
    Private Sub AppendHtml(html As String)
        If webNotes.Document Is Nothing Then Return
        With webNotes.Document.Body
            .InnerHtml += html
        End With
    End Sub
    ''' <summary>
    ''' There is no null guard here, so callers rely on their own Try blocks.
    ''' </summary>
    Private Sub ClearHtml()
        With webNotes.Document.Body
            .InnerHtml = String.Empty
        End With
    End Sub

    Private Function GetBrowserDocumentText() As String
        Return "<html><body class='b-notes-history'></body></html>"
    End Function


    ''' <summary>
    ''' Inserting at index styleSheets.length puts the new sheet last, so its history theme rules
    ''' come after the earlier sheets.
    ''' </summary>
    Private Sub AppendStyleSheet()
        Try
            Dim doc As IHTMLDocument2 = DirectCast(webNotes.Document.DomDocument, IHTMLDocument2)
            Dim style As Object = DirectCast(doc.createStyleSheet("", doc.styleSheets.length), IHTMLStyleSheet2)
            Dim css As String = HtmlHelper.GetHistoryThemeCss
            style.cssText = css
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub AssignStyleSheet()
        Try
            Dim doc As IHTMLDocument2 = DirectCast(webNotes.Document.DomDocument, IHTMLDocument2)
            ' Index 0 places the base styles first, so any sheet appended later overrides them.
            Dim style As Object = DirectCast(doc.createStyleSheet("", 0), IHTMLStyleSheet2)
            Dim css As String = HtmlHelper.GetStyles() & GetCommonThemeCSS()
            style.cssText = css
            ' The script goes into the head. The markup's javascript: handlers and the
            ' selectfirstnotes InvokeScript call look up functions by name in this document.
            Dim head As HtmlElement = webNotes.Document.GetElementsByTagName("head")(0)
            Dim Script As HtmlElement = webNotes.Document.CreateElement("script")
            Dim element = DirectCast(Script.DomElement, IHTMLScriptElement)
            element.text = HtmlHelper.GetJavascript()
            head.AppendChild(Script)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The event is raised before Close, so subscribers get the subject and description while the
    ''' form is still open.
    ''' </summary>
    Public Sub RestoreRevision(subject As String, description As String)
        'raise event
        RaiseEvent OnRestoreRevision(subject, description)
        Close()
    End Sub

    ''' <summary>
    ''' Detaches from the shared event. A failure here is logged rather than interrupting the close.
    ''' </summary>
    Private Sub NotesHistory_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            RemoveHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub WebNotes_keydown(pEvtObj As IHTMLEventObj)
        Try
            If pEvtObj.keyCode = Keys.Escape Then
                ' Escape defers CloseHistory through BeginInvoke rather than calling it during the
                ' browser's key event.
                Me.BeginInvoke(New MethodInvoker(Sub() NotesScript.CloseHistory()))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Each call adds another history theme sheet at the end, and earlier ones are not removed.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            AppendStyleSheet()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
