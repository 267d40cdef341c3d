Imports mshtml
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports OM.Packet
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.User
Imports BELREDOR.Notes.HtmlHelper
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports PluginEvents = BELREDOR.Plugin.EventHandlers

Partial Public Class StickyNotes

#Region "Methods"
    ''' <summary>
    ''' Unit names that an MSHTML text range accepts in its expand call. The double-click handler
    ''' passes the literal "word" rather than reading it from here.
    ''' </summary>
    Friend NotInheritable Class WebbrowserExpandMethodType
        Public Const CHARACTER As String = "character"
        Public Const WORD As String = "word"
        Public Const SENTENCE As String = "sentence"
        Public Const TEXTEDIT As String = "textedit"
    End Class
    ''' <summary>
    ''' Matches the native low-level keyboard hook callback. The hook data arrives by reference as a
    ''' KBDLLHOOKSTRUCT, so the layout of that structure must match the native one field for field.
    ''' </summary>
    Public Delegate Function LowLevelKeyboardProcDelegate(ByVal nCode As Integer, ByVal wParam As Integer, ByRef lParam As KBDLLHOOKSTRUCT) As Integer
    ''' <summary>
    ''' Installs a Windows hook through the ANSI entry point. Native code keeps only a function
    ''' pointer to the delegate, so managed code must hold a reference to the delegate for as long
    ''' as the hook is installed.
    ''' </summary>
    Public Declare Function SetWindowsHookEx Lib "user32" Alias "SetWindowsHookExA" (ByVal idHook As Integer, ByVal lpfn As LowLevelKeyboardProcDelegate, ByVal hMod As IntPtr, ByVal dwThreadId As Integer) As IntPtr
    Public Declare Function UnhookWindowsHookEx Lib "user32" Alias "UnhookWindowsHookEx" (ByVal hHook As IntPtr) As Boolean
    ''' <summary>
    ''' Passes a hook event on to the next hook in the chain, with the same nCode, wParam and
    ''' structure that were received.
    ''' </summary>
    Public Declare Function CallNextHookEx Lib "user32" (ByVal hHook As IntPtr, ByVal nCode As Integer, ByVal wParam As Integer, ByRef lParam As KBDLLHOOKSTRUCT) As Integer
    ''' <summary>
    ''' Called just before the non-client mouse-down message is sent in MoveForm and ResizeForm.
    ''' Releasing this window's mouse capture lets the system's own move or size loop take over the
    ''' drag.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="ReleaseCapture")>
    Public Shared Function ReleaseCapture() As Boolean
    End Function
    ''' <summary>
    ''' Integer-typed SendMessage, used only to post the non-client left-button-down message that
    ''' starts a native move or resize.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function
    ''' <summary>
    ''' Hook id for SetWindowsHookEx that selects the low-level keyboard hook.
    ''' </summary>
    Private Const WH_KEYBOARD_LL As Integer = 13
    ''' <summary>
    ''' Last seen plain text of the note body. DocumentCompleted sets it and documentchanged
    ''' refreshes it after most key presses in the browser.
    ''' </summary>
    Private _content As String
    ''' <summary>
    ''' Color picker popup for this note. While it exists or is visible, the focus, mouse-over and
    ''' Deactivate handlers leave the header icons and opacity alone.
    ''' </summary>
    Private _snc As StickyNotesColor

    ''' <summary>
    ''' Width in pixels of the band along each form edge where Form1_MouseMove reports a resize
    ''' direction.
    ''' </summary>
    Private Const BorderWidth As Integer = 3
    Private _resizeDir As ResizeDirection = ResizeDirection.None
    ''' <summary>
    ''' Identity of this note in StickyNotesForms. StickyHelper.ToMessageID turns it into the note's
    ''' message ID, and TrimNotesKey normalises it before it is compared with keys from plugin
    ''' events.
    ''' </summary>
    Private _key As String
    ''' <summary>
    ''' Color name such as "yellow". Load picks it from the rotation, CenterForm may replace it with
    ''' the stored one, and SetStickyColor saves it.
    ''' </summary>
    Private _stickyColor As String
    ''' <summary>
    ''' Managed layout of the data a low-level keyboard hook receives for each key event. It is
    ''' passed ByRef to the callback and to CallNextHookEx.
    ''' </summary>
    Public Structure KBDLLHOOKSTRUCT
        Dim vkCode As Integer
        Dim scanCode As Integer
        Dim flags As Integer
        Dim time As Integer
        Dim dwExtraInfo As Integer
    End Structure
    ''' <summary>
    ''' Set by the browser double-click handler and cleared by the next click. Together with the
    ''' time and point below, it lets a quick third click select a whole element.
    ''' </summary>
    Private _isDoubleClicked As Boolean
    Private _doubleClickTime As Date
    ''' <summary>
    ''' Shared by two paths: the double-click handler stores a browser client point here, and
    ''' lblCaption_MouseMove overwrites it with a caption-relative point that the MouseLeave
    ''' handlers test.
    ''' </summary>
    Private _mousePosition As Point
    ''' <summary>
    ''' WinForms timer created by StartTimer. Its first tick runs TimerElapsed, which ends and
    ''' discards the timer, so each start gives a single 3-second wait.
    ''' </summary>
    Private _positionTimer As Timer
    ''' <summary>
    ''' Six color names, filled in during Load and indexed by the number of open notes so that
    ''' successive notes get different default colors.
    ''' </summary>
    Public Stickycolorarr(5) As String
    ''' <summary>
    ''' Role code for the current user on this note, as GetRoleOfNotes returns it. CheckRole treats
    ''' "O" and "W" specially, and every other value as read-only.
    ''' </summary>
    Private NotesRole As String
    ''' <summary>
    ''' Users the note is shared with. Sharenotes loads it lazily the first time, and
    ''' OnSavedSharedNotes replaces it after the share popup saves.
    ''' </summary>
    Public _sharedUserList As List(Of NotesUser)
    ''' <summary>
    ''' DOM document captured by LoadWebbrowser. CheckRole sets designMode through it, so
    ''' LoadWebbrowser must have run before CheckRole.
    ''' </summary>
    Private _htmlDocument As IHTMLDocument2
    ''' <summary>
    ''' Database id of the note, set in CenterForm from the row found by message ID and used by
    ''' Sharenotes to reload the note and its user list.
    ''' </summary>
    Private _noteid As Long
    Private _islocked As Boolean = False
    ''' <summary>
    ''' Body HTML as last loaded or saved. WebNote_focusout compares the live body with it to decide
    ''' whether anything changed and must be saved and synced.
    ''' </summary>
    Private _description As String
    ''' <summary>
    ''' User-selection form. While it is set, StickyNotes_Deactivate leaves the note as it is;
    ''' OnSelectedUsers and OnClose dispose it and clear it.
    ''' </summary>
    Public fSelectUsers As frmSelectUsersNew
    ''' <summary>
    ''' Direction of the next Enter step in the search box: True searches forward, False backward.
    ''' It flips when a step stops being consecutive.
    ''' </summary>
    Private _nextFind As Boolean = False
    ''' <summary>
    ''' DWM attribute setter, used once to ask for rounded window corners. The attribute value is
    ''' passed by reference together with its byte size.
    ''' </summary>
    <DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute")>
    Private Shared Function DwmSetWindowAttribute(ByVal hwnd As IntPtr, ByVal attribute As Integer, ByRef pvAttribute As Integer, ByVal cbAttribute As Integer) As Integer
    End Function
    ''' <summary>
    ''' System.Timers.Timer whose Elapsed fires on a pool thread. That is why
    ''' ThreadRemindNotificationTimerElapsed goes through BeginInvoke before touching the reminder
    ''' label.
    ''' </summary>
    Private _rnotificationTimer As Timers.Timer
    ''' <summary>
    ''' True while search highlighting is thought to be active. clearHighlights only calls the
    ''' page's unhighlight script when this flag is set, and then clears it.
    ''' </summary>
    Private _highlight As Boolean = False
    ''' <summary>
    ''' True from the moment Sharenotes opens the share popup until a saved or canceled share event
    ''' for this note arrives. Meanwhile Deactivate does not dim the note.
    ''' </summary>
    Private _openShareNotes As Boolean
    ''' <summary>
    ''' Remote server id taken from the stored note. It is passed to the shared-note sync when an
    ''' edit is saved.
    ''' </summary>
    Private _remoteServerID As Long

    ''' <summary>
    ''' Setting a direction also sets the matching resize cursor: left/right get SizeWE, top/bottom
    ''' get SizeNS, and the two diagonals get NESW or NWSE. None, or any other value, restores the
    ''' default cursor.
    ''' </summary>
    Public Property resizeDir() As ResizeDirection
        Get
            Return _resizeDir
        End Get
        Set(ByVal value As ResizeDirection)
            _resizeDir = value
            Select Case value
                Case ResizeDirection.Left
                    Me.Cursor = Cursors.SizeWE
                Case ResizeDirection.Right
                    Me.Cursor = Cursors.SizeWE
                Case ResizeDirection.Top
                    Me.Cursor = Cursors.SizeNS
                Case ResizeDirection.Bottom
                    Me.Cursor = Cursors.SizeNS
                Case ResizeDirection.BottomLeft
                    Me.Cursor = Cursors.SizeNESW
                Case ResizeDirection.TopRight
                    Me.Cursor = Cursors.SizeNESW
                Case ResizeDirection.BottomRight
                    Me.Cursor = Cursors.SizeNWSE
                Case ResizeDirection.TopLeft
                    Me.Cursor = Cursors.SizeNWSE
                Case Else
                    Me.Cursor = Cursors.Default
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Registers the form in StickyNotesForms before it is shown. Load relies on this, because the
    ''' count it reads already includes this note when it picks the default color. A locked note
    ''' starts with the menu reading Unlock and the lock badge visible.
    ''' </summary>
    Public Sub New(ByVal key As String, ByVal sharenote As Boolean, ByVal islocked As Boolean, ByVal textformat As String)
        Try
            InitializeComponent()
            Me.DoubleBuffered = True
            ' Double buffering on the form, on all child controls and again on the two main panels
            ' cuts flicker while the note is repainted during drag and resize.
            DoubleBufferedToAllControls(Me)
            Moddoublebuffer.DoubleBuffered(Me.pnlcenter)
            Moddoublebuffer.DoubleBuffered(Me.pnltop)
            _key = key
            _islocked = islocked
            If islocked Then
                mnulock.Text = ChangeLanguageForText("Unlock")
                lblLock.Visible = True
            End If
            Me.Icon = My.Resources.notes_3
            ' The key added here is the one that CloseStickyNotes removes and that
            ' MoveStickyNotesFocus and Editnotes look up.
            StickyNotesForms.Add(key, Me)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every size change rebuilds the clipping region so the rounded corners follow the new bounds.
    ''' ApplyRoundedRegion returns early when DWM rounding is active.
    ''' </summary>
    Private Sub StickyNotes_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ApplyRoundedRegion()
    End Sub

    ''' <summary>
    ''' Builds the rounded outline from four quarter arcs, clockwise from the top-left, and lets
    ''' CloseAllFigures join them with straight edges. Because CornerRadius is passed as the arc's
    ''' width and height, each corner is a 6-pixel radius. For a 300x200 client area the arcs sit at
    ''' (0,0), (288,0), (288,188) and (0,188).
    ''' </summary>
    Private Sub ApplyRoundedRegion()
        Try
            ' If DWM rounded corners enabled then avoid creating region (prevents artifacts)
            If _dwmRoundedActive Then Return
            ' A minimised or not yet laid-out form has no client area, and a region built from an
            ' empty rectangle would hide the window. Both cases are skipped.
            If Me.ClientSize.Width <= 0 OrElse Me.ClientSize.Height <= 0 Then Return
            Dim r As Rectangle = New Rectangle(0, 0, Me.ClientSize.Width, Me.ClientSize.Height)
            Using gp As GraphicsPath = New GraphicsPath()
                gp.AddArc(r.X, r.Y, Me.CornerRadius, Me.CornerRadius, 180, 90)
                gp.AddArc(r.Right - Me.CornerRadius, r.Y, Me.CornerRadius, Me.CornerRadius, 270, 90)
                gp.AddArc(r.Right - Me.CornerRadius, r.Bottom - Me.CornerRadius, Me.CornerRadius, Me.CornerRadius, 0, 90)
                gp.AddArc(r.X, r.Bottom - Me.CornerRadius, CornerRadius, CornerRadius, 90, 90)
                gp.CloseAllFigures()
                ' Disposes the old region before assigning a new one so its GDI handle is released
                ' on every resize, not only when the form is collected.
                If Not Me.Region Is Nothing Then Me.Region.Dispose()
                Me.Region = New Region(gp)
            End Using
            ' The new region changes the visible outline, so the whole form is repainted at once.
            Me.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same four-arc outline as ApplyRoundedRegion, but for any panel and with the caller's
    ''' diameter. An empty panel is skipped, and the panel is not invalidated here.
    ''' </summary>
    Private Sub ApplyRoundedRegionToPanel(p As Panel, radius As Integer)
        Try
            If p Is Nothing OrElse p.ClientSize.Width <= 0 OrElse p.ClientSize.Height <= 0 Then Return
            Dim r As Rectangle = New Rectangle(0, 0, p.ClientSize.Width, p.ClientSize.Height)
            Using gp As GraphicsPath = New GraphicsPath()
                gp.AddArc(r.X, r.Y, radius, radius, 180, 90)
                gp.AddArc(r.Right - radius, r.Y, radius, radius, 270, 90)
                gp.AddArc(r.Right - radius, r.Bottom - radius, radius, radius, 0, 90)
                gp.AddArc(r.X, r.Bottom - radius, radius, radius, 90, 90)
                gp.CloseAllFigures()
                If Not p.Region Is Nothing Then p.Region.Dispose()
                p.Region = New Region(gp)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The search box sits on the body color, so the panel takes pnlcenter's current color rather
    ''' than a fixed one. The null checks cover calls made before the designer controls exist.
    ''' </summary>
    Private Sub SyncSearchPanelBackColor()
        Try
            ' Keep the search panel background matching the note body background
            If pnlSearch IsNot Nothing AndAlso pnlcenter IsNot Nothing Then
                pnlSearch.BackColor = pnlcenter.BackColor
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The panel may have been hidden while ApplyStickyColor changed the body color, so the color
    ''' is synced again whenever the panel becomes visible.
    ''' </summary>
    Private Sub pnlSearch_VisibleChanged(sender As Object, e As EventArgs) Handles pnlSearch.VisibleChanged
        If pnlSearch.Visible Then SyncSearchPanelBackColor()
    End Sub
    Public Function ConvertUrlsToLinks(ByVal msg As String) As String
        Dim regex As String = "<a\b[^>]*>(?<url>(.*?))</a>"
        Dim r As Regex = New Regex(regex, RegexOptions.IgnoreCase)
        Try
            ' A space is put in front of each &nbsp; so the URL pattern stops before the entity
            ' instead of taking it into the link. The space is removed again after linking.
            msg = r.Replace(msg, "$2").Replace("&nbsp;", " &nbsp;")
            Dim regex_url As String = "((www\.|(http|https|ftp|sftp|news|file)+\:\/\/)[&#95;.a-z0-9-_]+[\.a-z0-9\/&#95;:_@=.+?,##!%&~-]*[^.|\'|\""|\# |!|\(|?|,| |>|<|;|\)|\n|\r|\r\n]*)"
            Dim r_url As Regex = New Regex(regex_url, RegexOptions.IgnoreCase)
            ' Only a bare www address gets a scheme; a link with its own scheme keeps it.
            Return r_url.Replace(msg, Function(m) "<a   href=""" & If(m.Groups(1).Value.StartsWith("www", StringComparison.OrdinalIgnoreCase), "https://", "") & m.Groups(1).Value & """ >" & m.Groups(1).Value & "</a>").Replace(" &nbsp;", "&nbsp;")
        Catch
            ' On any exception msg is returned as it stands at that point, so the existing anchors
            ' may already have been reduced to plain text.
            Return msg
        End Try
    End Function

    ''' <summary>
    ''' Despite its name, this replaces the whole body HTML rather than adding to it. Links are
    ''' rebuilt first, and RecordLinkPositions must run afterwards because setting InnerHtml creates
    ''' new link elements that have no handlers yet.
    ''' </summary>
    Public Sub AppendHtml(ByVal msg As String)
        Try
            If webNote.IsDisposed Then Return
            msg = ConvertUrlsToLinks(msg)
            webNote.Document.Body.InnerHtml = ReplaceMessage(msg)
            RecordLinkPositions()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Trims the message and renders it through AppendHtml. When asked, it keeps the resulting body
    ''' HTML, after link conversion and ReplaceMessage, in webNote.Tag.
    ''' </summary>
    Public Sub AddLineBreak(msg As String, Optional ByVal updateValueInTag As Boolean = True)
        msg = msg.Trim()
        AppendHtml(msg)
        If updateValueInTag Then
            webNote.Tag = webNote.Document.Body.InnerHtml
        End If
    End Sub
    ''' <summary>
    ''' Completes the double-click follow-up. A click that comes less than 600 ms after a
    ''' double-click, at exactly the same client point, selects the text of the whole element under
    ''' the pointer. Any click resets the double-click flag, so only the first following click
    ''' counts.
    ''' </summary>
    Private Function webNote_MouseClick(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Try
            If _isDoubleClicked Then
                Dim ts As TimeSpan = Now - _doubleClickTime
                If ts.TotalMilliseconds < 600 AndAlso (_mousePosition.Equals(New Point(pEvtObj.clientX, pEvtObj.clientY))) Then
                    SelectElemntText(pEvtObj)
                End If
            End If
            _isDoubleClicked = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Takes the event's source element; if there is none, nothing is selected.
    ''' </summary>
    Public Sub SelectElemntText(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            Dim element As mshtml.IHTMLElement = pEvtObj.srcElement
            If element Is Nothing Then Return
            SelectElemntText(element)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves a range taken from the current selection onto the element's full text and selects it.
    ''' Any failure is swallowed, so the existing selection simply stays.
    ''' </summary>
    Private Sub SelectElemntText(ByVal element As mshtml.IHTMLElement)
        Try
            Dim text As mshtml.IHTMLTxtRange = CType(webNote.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange()
            text.moveToElementText(element)
            text.select()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Queues AssignValues on the form's UI thread, so it may be called from any thread. It returns
    ''' before the values are actually applied.
    ''' </summary>
    Public Sub AssignNotesValues(title As String, notes As String, txtformat As String)
        Try
            Me.BeginInvoke(New MethodInvoker(Sub() AssignValues(title, notes, txtformat)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Makes sure a body exists, sets the caption, and rewrites the body only when the incoming
    ''' HTML differs from what is shown. Afterwards _description holds the shown HTML, so the next
    ''' focus-out sees no change unless the user edits.
    ''' </summary>
    Public Sub AssignValues(ByVal title As String, ByVal notes As String, ByVal txtformat As String)
        Try
            BrowserDocumentWriteOnly()
            lblCaption.Text = $"{title}"
            If webNote.Document IsNot Nothing AndAlso notes IsNot Nothing Then
                If Not notes.Equals(webNote.Document.Body.InnerHtml) OrElse webNote.Document.Body.InnerHtml Is Nothing Then
                    ' Clears the body before AddLineBreak renders the new notes. AddLineBreak also
                    ' stores the result in webNote.Tag.
                    webNote.Document.Body.InnerHtml = ""
                    AddLineBreak(notes)
                End If
                ' Records the rendered HTML rather than the raw notes argument, because link
                ' conversion may change the markup, and focusout compares against the rendered
                ' form.
                _description = webNote.Document.Body.InnerHtml
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' CreateParams is read when the window handle is created, so the extra extended style bit is
    ''' present from the first show.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or 128
            Return cp
        End Get
    End Property
    ''' <summary>
    ''' Maps a color name, matched case-insensitively, to a darker header color and a lighter body
    ''' color. The body color reaches the page through the changebodycolor script and is also set on
    ''' the lock badge, the center panel and the form, so the edges around the browser match. The
    ''' name is stored but not saved here.
    ''' </summary>
    Public Sub ApplyStickyColor(ByVal clr As String)
        Try
            _stickyColor = clr
            Dim headerColorFormColor As Color
            Dim bodyColorFormColor As Color
            Select Case clr.ToLower
                Case "blue"
                    headerColorFormColor = Drawing.ColorTranslator.FromHtml("#A4D9E0")
                    bodyColorFormColor = System.Drawing.Color.FromArgb(CType(CType(175, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(236, Byte), Integer))
                Case "green"
                    headerColorFormColor = Drawing.ColorTranslator.FromHtml("#B7DBA5")
                    bodyColorFormColor = System.Drawing.Color.FromArgb(CType(CType(196, Byte), Integer), CType(CType(226, Byte), Integer), CType(CType(184, Byte), Integer))
                Case "orange"
                    headerColorFormColor = Drawing.ColorTranslator.FromHtml("#FFA500")
                    bodyColorFormColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(174, Byte), Integer), CType(CType(25, Byte), Integer))
                Case "yellow"
                    headerColorFormColor = Drawing.ColorTranslator.FromHtml("#F3EDB1")
                    bodyColorFormColor = System.Drawing.Color.FromArgb(CType(CType(250, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(189, Byte), Integer))
                Case "pink"
                    headerColorFormColor = Drawing.ColorTranslator.FromHtml("#EAB4C2")
                    bodyColorFormColor = System.Drawing.Color.FromArgb(CType(CType(244, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(203, Byte), Integer))
                Case "voilet"
                    headerColorFormColor = Drawing.ColorTranslator.FromHtml("#C8B5D8")
                    bodyColorFormColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(188, Byte), Integer), CType(CType(220, Byte), Integer))
            End Select

            ' The header panel takes the header color; everything below it takes the body color.
            pnltop.BackColor = headerColorFormColor
            webNote.Document.InvokeScript("changebodycolor", New String() {System.Drawing.ColorTranslator.ToHtml(bodyColorFormColor)})
            lblLock.BackColor = bodyColorFormColor
            pnlcenter.BackColor = bodyColorFormColor
            Me.BackColor = bodyColorFormColor
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the note from the database by message ID: content, role, size, position, color and
    ''' remote server id. A saved y greater than 0 puts the saved bounds back and clamps them to the
    ''' screen. Otherwise the note cascades: the only open note is centred, and each further one
    ''' goes to the right of the last. SuspendLayout and ResumeLayout sit outside the Try, so layout
    ''' always resumes.
    ''' </summary>
    Public Sub CenterForm()
        Me.SuspendLayout()
        Try
            Dim n As BELREDOR.OMDB.DTO.Notes = NotesModule.OMDB.GetNoteByMessageID(StickyHelper.ToMessageID(_key))
            Dim height As Integer, width As Integer, x As Integer, y As Integer
            If n IsNot Nothing Then
                _noteid = n.NoteID
                ' Content is assigned before CheckRole, because CheckRole may turn on design mode
                ' or lock the text of the document just filled.
                AssignValues(n.Title, n.Description, n.MsgFormat)
                CheckRole(n.NoteID, n.UserID)
                ' These nullable values are read with .Value. If any of them has no value, the
                ' rest of the block is skipped and the exception is logged.
                width = n.StickyWidth.Value
                height = n.StickyHeight.Value
                x = n.XLocation.Value
                y = n.YLocation.Value
                If Not String.IsNullOrEmpty(n.StickyColor) Then
                    _stickyColor = n.StickyColor
                End If
                _remoteServerID = n.RemoteServerID.Value
            End If

            If Not String.IsNullOrEmpty(_stickyColor) Then
                ApplyStickyColor(_stickyColor)
            End If

            ' A saved y of 0 or less counts as no saved position, so the cascade placement is used
            ' instead.
            If y > 0 Then
                Me.Size = New Size(width, height)
                Me.Location = New Point(x, y)
                CheckWindowLocation()
            Else
                Dim count_stickyNoteforms As Integer = StickyNotesForms.Count
                Dim r As Rectangle
                ' Example: with a 1920x1040 working area at (0,0) and a 300x250 form, x = 0 +
                ' (1920-300)\2 = 810 and y = 0 + (1040-250)\2 = 395. These values are stored as
                ' the cascade origin.
                If count_stickyNoteforms = 1 Then
                    r = Screen.FromPoint(Me.Location).WorkingArea
                    x = r.Left + ((r.Width - Me.Width) \ 2)
                    y = r.Top + ((r.Height - Me.Height) \ 2)
                    CHAT_LEFT = x
                    CHAT_TOP = y
                    Me.Location = New Point(x, y)
                ElseIf count_stickyNoteforms > 1 Then
                    ' Each further note is placed the form's width plus 20 px to the right of the
                    ' last cascaded note, on the same top. Example: 810 + 300 + 20 = 1130. The
                    ' count includes this note, since the constructor already added it.
                    x = CHAT_LEFT + Me.Width + 20
                    CHAT_LEFT = x
                    Me.Location = New Point(x, CHAT_TOP)
                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub

    Private Sub mnucut_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnucut.Click
        webNote.Document.ExecCommand("cut", False, Nothing)
    End Sub

    Private Sub mnuPaste_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPaste.Click
        PasteMessage()
    End Sub
    ''' <summary>
    ''' Moves focus to the note after this one in StickyNotesForms' enumeration order, and wraps to
    ''' the first when this one is last. Example: keys A, B, C with C current: C is reached when
    ''' totalForms = 3 = Count, so A is focused. With B current, C is focused on the next pass.
    ''' </summary>
    Private Sub MoveStickyNotesFocus()
        Try
            Dim focusNextStickyNote As Boolean = False
            Dim totalForms As Integer = 0
            Dim firstForm As String = ""
            For Each stickyKey As String In StickyNotesForms.Keys
                totalForms = totalForms + 1
                If totalForms = 1 Then
                    firstForm = stickyKey
                End If

                If focusNextStickyNote Then
                    focusNextStickyNote = False
                    Dim frm As StickyNotes = CType(StickyNotesForms(stickyKey), StickyNotes)
                    frm.BringToFront()
                    frm.webNote.Focus()
                End If

                If stickyKey.Equals(_key) Then
                    focusNextStickyNote = True
                    If totalForms = StickyNotesForms.Count Then
                        Dim frm As StickyNotes = CType(StickyNotesForms(firstForm), StickyNotes)
                        frm.BringToFront()
                        frm.webNote.Focus()
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' DOM keydown handler for the note body. Setting returnValue to False cancels the browser's
    ''' default action for that key. The branches that Exit Sub skip both the highlight clearing and
    ''' the copynotes call at the end.
    ''' </summary>
    Private Sub WebNote_keydown(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            ' Ctrl with key code 67 runs the document's copy command directly and cancels the
            ' default handling.
            If pEvtObj.ctrlKey AndAlso pEvtObj.keyCode = 67 Then
                webNote.Document.ExecCommand("copy", False, Nothing)
                pEvtObj.returnValue = False
                Exit Sub
            ElseIf pEvtObj.ctrlKey AndAlso pEvtObj.keyCode = 70 Then
                SearchChat(True)
                pEvtObj.returnValue = False
                Exit Sub
            ElseIf pEvtObj.shiftKey AndAlso pEvtObj.keyCode = 45 Then
                If PLUGIN_HOST.IsDisallowPaste() Then
                    pEvtObj.returnValue = False
                    Exit Sub
                End If
            ElseIf pEvtObj.keyCode = 27 Then
                CloseSearchPanel()
                Exit Sub
            ElseIf pEvtObj.altKey AndAlso pEvtObj.keyCode = 115 Then
                pEvtObj.returnValue = False
                CloseStickyNotes(False)
            ElseIf pEvtObj.ctrlKey AndAlso pEvtObj.keyCode = 86 Then
                If PLUGIN_HOST.IsDisallowPaste() Then
                    pEvtObj.returnValue = False
                ElseIf Not Clipboard.ContainsText(Windows.Forms.TextDataFormat.Text) Then
                    pEvtObj.returnValue = False
                End If
            End If
            ' Any key pressed without Ctrl, except codes 38 and 40, drops search highlights, so
            ' editing never leaves stale highlight marks in the body.
            If Not pEvtObj.ctrlKey AndAlso Not pEvtObj.keyCode = 38 AndAlso Not pEvtObj.keyCode = 40 Then
                clearHighlights()
            End If
            ' Runs the page's copynotes script after every key that was not handled by an early
            ' exit above.
            webNote.Document.InvokeScript("copynotes")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuselectall_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuselectall.Click
        webNote.Document.ExecCommand("selectall", False, Nothing)
    End Sub

    Private Sub mnuCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCopy.Click
        webNote.Document.ExecCommand("copy", False, Nothing)
    End Sub

    ''' <summary>
    ''' DOM button 2 is the right button. The context menu opens at the event's coordinates relative
    ''' to the browser control, with Paste shown only when the host allows paste.
    ''' </summary>
    Private Sub WebNote_mousedown(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            If pEvtObj.button = 2 Then
                mnuCopy.Visible = True
                If Not PLUGIN_HOST.IsDisallowPaste Then
                    mnuPaste.Visible = True
                Else
                    mnuPaste.Visible = False
                End If
                mnuNotes.Show(webNote, New Point(pEvtObj.x, pEvtObj.y))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the color picker. A new picker is created whenever none exists or the current one is
    ''' hidden, placed 110 px left of the note's right edge and 35 px below its top. The size is set
    ''' after Show. Any exception simply ends the handler.
    ''' </summary>
    Private Sub lbldots_Click(sender As Object, e As EventArgs) Handles lbldots.Click
        Try
            If _snc Is Nothing OrElse Not _snc.Visible Then
                _snc = New StickyNotesColor(Me)
                _snc.Location = New Point(Me.Location.X + Me.Width - 110, Me.Location.Y + 35)
                _snc.Show()
                _snc.Size = New Size(106, 110)
                _snc.BringToFront()
            Else
                _snc.CloseStickyNotesColor()
            End If
        Catch ex As Exception
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Replaces the context menu texts with translated ones. When the host has no languages loaded,
    ''' the designer texts are kept.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try

            If PLUGIN_HOST.LanguageCount() = 0 Then
                Exit Sub
            End If
            mnuCopy.Text = ChangeLanguageForText("Copy")
            mnucut.Text = ChangeLanguageForText("Cut")
            mnuPaste.Text = ChangeLanguageForText("Paste")
            mnuselectall.Text = ChangeLanguageForText("Select All")
            mnulock.Text = ChangeLanguageForText("Lock")
            mnusharenotes.Text = ChangeLanguageForText("Share Note...")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Paints the search panel as a white rounded shape with a 1 px grey outline. The half-pixel
    ''' offset and the width and height reduced by one keep the anti-aliased stroke inside the
    ''' client area instead of clipping it at the right and bottom edges.
    ''' </summary>
    Private Sub pnlSearch_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles pnlSearch.Paint
        Try
            ' Smooth rounded corners for the search panel
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            Dim r = pnlSearch.ClientRectangle
            Dim rf As New RectangleF(0.5F, 0.5F, r.Width - 1, r.Height - 1)
            Const radius As Single = 12.0F
            Using path As New Drawing2D.GraphicsPath()
                path.AddArc(rf.X, rf.Y, radius, radius, 180, 90)
                path.AddArc(rf.Right - radius, rf.Y, radius, radius, 270, 90)
                path.AddArc(rf.Right - radius, rf.Bottom - radius, radius, radius, 0, 90)
                path.AddArc(rf.X, rf.Bottom - radius, radius, radius, 90, 90)
                path.CloseAllFigures()
                ' Fill with white so panel appears as a pill over darker background
                Using b As New SolidBrush(Color.White)
                    e.Graphics.FillPath(b, path)
                End Using
                ' Subtle border to preserve whitish look with grey outline
                Using pen As New Pen(Color.FromArgb(210, 210, 210), 1.0F)
                    pen.Alignment = Drawing2D.PenAlignment.Center
                    e.Graphics.DrawPath(pen, path)
                End Using
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the chosen color name and saves it together with the current bounds and lock state.
    ''' Repainting is left to ApplyStickyColor.
    ''' </summary>
    Public Sub SetStickyColor(ByVal clr As String)
        Try
            _stickyColor = clr
            UpdateNotes(True, _stickyColor, _islocked)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tears the note down in order: save (skipped when saveToDB is False, as on delete), remove it
    ''' from the registry, close the shared notes task once no note is left, raise the checked and
    ''' closed events with the trimmed key, detach Deactivate so closing does not run its logic,
    ''' then close and dispose the form.
    ''' </summary>
    Public Sub CloseStickyNotes(Optional ByVal isSticky As Boolean = True, Optional saveToDB As Boolean = True)
        Try
            If saveToDB Then UpdateNotes(isSticky, "", _islocked)
            StickyNotesForms.Remove(_key)
            If StickyNotesForms.Count = 0 Then
                If Not STICKY_NOTES_TASK Is Nothing Then
                    STICKY_NOTES_TASK.Close()
                    STICKY_NOTES_TASK = Nothing
                End If
            End If
            EventHandlers.RaiseCheckedStickyNote(TrimNotesKey(_key), isSticky)
            EventHandlers.RaiseClosedStickyNote(TrimNotesKey(_key), False)
            RemoveHandler Deactivate, AddressOf StickyNotes_Deactivate
            Me.Close()
            Me.Dispose(True)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Wraps the coordinates in a rectangle and uses the rectangle overload.
    ''' </summary>
    Private Function IsValidWindowPosition(X As Integer, Y As Integer, W As Integer, H As Integer) As Boolean
        Dim r As New Rectangle(X, Y, W, H)
        Return Me.IsValidWindowPosition(r)
    End Function

    ''' <summary>
    ''' True when the rectangle overlaps some screen and its top-left corner is not left of or above
    ''' that screen's origin. Example: with a screen at (0,0,1920,1080), a rectangle at
    ''' (-50,100,300,200) overlaps it, but X &lt; 0 fails, so the result is False unless another
    ''' screen qualifies.
    ''' </summary>
    Public Function IsValidWindowPosition(rect As Rectangle) As Boolean
        Dim screens As Screen() = Screen.AllScreens
        For Each screen As Screen In screens
            If screen.Bounds.IntersectsWith(rect) Then
                If rect.X >= screen.Bounds.X Then
                    If rect.Y >= screen.Bounds.Y Then
                        Return True
                    End If
                End If
            End If
        Next
        Return False
    End Function

    Private Function SystemVirtualScreenWidth() As Long
        Return SystemInformation.VirtualScreen.Width
    End Function

    Private Function SystemVirtualScreenHeight() As Long
        Return SystemInformation.VirtualScreen.Height
    End Function

    ''' <summary>
    ''' Pulls the note back inside the virtual screen. A right or bottom edge at or beyond the
    ''' virtual width or height is moved inside; then, if the position is still not valid on any
    ''' screen, a negative coordinate is set to 0. Example: x=1800 with width 300 on a 1920-wide
    ''' virtual screen gives 2100 &gt;= 1920, so x becomes 1620.
    ''' </summary>
    Private Sub CheckWindowLocation()
        Try
            Dim updateLocation As Boolean
            Dim iPoint As New Point(Me.Location.X, Me.Location.Y)
            Dim virt_scrWidth As Short = SystemVirtualScreenWidth()
            Dim virt_scrHeight As Short = SystemVirtualScreenHeight()
            If iPoint.X + Me.Width >= virt_scrWidth Then
                iPoint.X = virt_scrWidth - Me.Width
                updateLocation = True
            End If
            If iPoint.Y + Me.Height >= virt_scrHeight Then
                iPoint.Y = virt_scrHeight - Me.Height
                updateLocation = True
            End If
            If Not IsValidWindowPosition(iPoint.X, iPoint.Y, Me.Width, Me.Height) Then
                If iPoint.X < 0 Then
                    iPoint.X = 0
                    updateLocation = True
                End If
                If iPoint.Y < 0 Then
                    iPoint.Y = 0
                    updateLocation = True
                End If
            End If
            ' Moves the note only when something was clamped. The shared cascade origin is updated
            ' too, so the next new note cascades from the corrected spot.
            If updateLocation Then
                Me.Location = iPoint
                CHAT_LEFT = iPoint.X
                CHAT_TOP = iPoint.Y
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblAdd_Click(sender As Object, e As EventArgs) Handles lblAdd.Click
    End Sub
    ''' <summary>
    ''' Inclusive bounds test on the event's mouse position. Example: with a rectangle at
    ''' (10,10,20,20), the points (10,10) and (30,30) are both inside. Any exception is logged and
    ''' the result is False.
    ''' </summary>
    Private Function CursorWithinControl(ByVal e As HtmlElementEventArgs, ByVal rectangle As Rectangle) As Boolean
        Try
            Return e.MousePosition.X >= rectangle.Left AndAlso e.MousePosition.X <= rectangle.Left + rectangle.Width AndAlso e.MousePosition.Y >= rectangle.Top AndAlso e.MousePosition.Y <= rectangle.Top + rectangle.Height
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Forwards a plugin update to EditValues. The window text becomes GetNotesSubject of the
    ''' title, and the caption label gets the raw title.
    ''' </summary>
    Private Sub OnUpdateNote(ByVal noteKey As String, ByVal noteTitle As String, ByVal subject As String, ByVal messageID As String, ByVal notes As String, ByVal nID As Integer, ByVal isSticky As Boolean, ByVal isStar As Boolean, msgformat As String, remoteServerID As Long)
        Try
            EditValues(noteKey, GetNotesSubject(noteTitle), noteTitle, messageID, notes, nID, isSticky, isStar, msgformat, remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records when and where a double-click happened for the click follow-up. When the selection
    ''' has no text, the range is moved to the click point; then it is expanded to the whole word
    ''' and selected.
    ''' </summary>
    Private Function WebNote_mousedoubleclick(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            _isDoubleClicked = True
            _doubleClickTime = Now
            _mousePosition = New Point(pEvtObj.clientX, pEvtObj.clientY)
            Dim text As mshtml.IHTMLTxtRange = CType(webNote.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange()
            If text.text Is Nothing Then text.moveToPoint(pEvtObj.clientX, pEvtObj.clientY)
            text.expand("word")
            text.select()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Adds one stylesheet made of the edit, sticky and scrollbar CSS, and appends a script element
    ''' holding the search and scrollbar JavaScript to the document's head. It needs an existing
    ''' document and head element, so it runs after the document has been written.
    ''' </summary>
    Public Sub LoadStyleSheet(wBrowser As WebBrowser)
        Try
            Dim browserName As String = wBrowser.Name
            Dim doc As mshtml.IHTMLDocument2 = wBrowser.Document.DomDocument
            Dim css As IHTMLStyleSheet2 = DirectCast(doc.createStyleSheet("", 0), IHTMLStyleSheet2)
            css.cssText = HtmlHelper.GetEditStyles() & vbCrLf &
                         HtmlHelper.GetStickyStyles() & vbCrLf &
                         HtmlHelper.GetStickyNoteSlimScrollBarCSS()
            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim s As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim scriptele As mshtml.IHTMLScriptElement = CType(s.DomElement, mshtml.IHTMLScriptElement)
            scriptele.text = HtmlHelper.GetSearchTextJS() & vbCrLf & HtmlHelper.GetStickyNoteSlimScrollBarJS()
            head.AppendChild(s)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only when the browser has no document yet: the same editable markup is set as DocumentText
    ''' and also written into the document. The X-UA-Compatible meta tag asks the embedded IE engine
    ''' for its newest document mode.
    ''' </summary>
    Private Sub BrowserDocumentWrite()
        Try
            If webNote.Document Is Nothing Then
                webNote.DocumentText = "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body contenteditable='true'></body></html>"
                webNote.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body contenteditable='true'></body></html>")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>Writes the note's document, gives it its styles and scripts, and keeps its DOM document.</summary>
    Private Sub LoadWebbrowser()
        BrowserDocumentWrite()
        LoadStyleSheet(webNote)
        ' TryCast leaves _htmlDocument as Nothing when there is no document, and CheckRole's owner
        ' branch then cannot switch design mode on.
        _htmlDocument = TryCast(webNote.Document?.DomDocument, IHTMLDocument2)
    End Sub

    ''' <summary>
    ''' Drops the cached DOM document so that LoadWebbrowser captures the current one.
    ''' </summary>
    Private Sub RemoveWebbrowserControlHandler()
        _htmlDocument = Nothing
    End Sub
    ''' <summary>
    ''' Writes bare, non-editable markup only when a document exists without a body. AssignValues
    ''' calls it first, so it always has a body to write into.
    ''' </summary>
    Private Sub BrowserDocumentWriteOnly()
        Try
            If webNote.Document IsNot Nothing AndAlso webNote.Document.Body Is Nothing Then
                webNote.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body></body></html>")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The order matters here. DWM rounding is tried before the region so the region is skipped
    ''' where DWM rounds; the browser is loaded before CenterForm because CheckRole needs
    ''' _htmlDocument and the page scripts; the starting bounds are saved; and the plugin handlers
    ''' are attached last, once the note is fully set up.
    ''' </summary>
    Private Sub StickyNotes_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            TryEnableDwmRoundedCorners()
            Me.ApplyRoundedRegion()
            ' Ensure no rounded clipping on search panel to allow full-width highlight fill
            If pnlSearch.Region IsNot Nothing Then
                pnlSearch.Region.Dispose()
                pnlSearch.Region = Nothing
            End If
            lblSearchLog.BackColor = Color.Transparent
            lblSearchCount.BackColor = Color.Transparent
            lblCloseSearch.BackColor = Color.Transparent
            lblSearchUp.BackColor = Color.Transparent
            lblSearchDown.BackColor = Color.Transparent
            SyncSearchPanelBackColor()
            RemoveWebbrowserControlHandler()
            LoadWebbrowser()
            Me.KeyPreview = True
            ' An idle note is slightly translucent. Focus in the body makes it opaque, and
            ' Deactivate dims it again.
            Me.Opacity = 0.9
            Dim totalStickyNotes As Integer = StickyNotesForms.Count
            'Define an array of sticky colors
            Stickycolorarr(0) = "yellow"
            Stickycolorarr(1) = "green"
            Stickycolorarr(2) = "blue"
            Stickycolorarr(3) = "pink"
            Stickycolorarr(4) = "voilet"
            Stickycolorarr(5) = "orange"
            ' The count includes this note. For counts 1 to 6 the index is count-1, so the first
            ' note is yellow and the sixth orange. Above 6 the index is count Mod 6: 7 gives 1
            ' (green) and 12 gives 0 (yellow). A color stored in the database overrides this in
            ' CenterForm.
            If totalStickyNotes > 6 Then
                _stickyColor = Stickycolorarr(totalStickyNotes Mod 6)
            Else
                _stickyColor = Stickycolorarr(totalStickyNotes - 1)
            End If

            ChangeLanguage()
            CenterForm()
            CheckNotesRTL()
            CheckWindowLocation()
            lblLock.Image = BELREDOR.Common.ChangeOpacity(My.Resources.lockk, opacityvalue)
            lblCaption.Focus()
            ' Saves the bounds as they are after CenterForm and CheckWindowLocation have placed
            ' the note.
            UpdateNotes(True, "", _islocked)
            AddHandlers()
            webNote.Document.InvokeScript("copynotesinitial")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closing by hand passes isSticky False to the save and to the checked event.
    ''' </summary>
    Private Sub lblclose_Click(sender As Object, e As EventArgs) Handles lblclose.Click
        CloseStickyNotes(False)
    End Sub

    ''' <summary>
    ''' Dragging the caption with the left button hands the move to Windows through MoveForm, unless
    ''' the form is maximised.
    ''' </summary>
    Private Sub lblCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lblCaption.MouseDown
        Me.Cursor = Cursors.SizeAll
        If e.Button = Windows.Forms.MouseButtons.Left And Not Me.WindowState = FormWindowState.Maximized Then
            MoveForm()
        End If
    End Sub
    ''' <summary>
    ''' Of these parameters only noteTitle, subject and notes are read. They set the window text,
    ''' the caption and the body, and the body goes through AppendHtml.
    ''' </summary>
    Public Sub EditValues(ByVal noteKey As String, ByVal noteTitle As String, ByVal subject As String, ByVal messageID As String, ByVal notes As String, ByVal nID As Integer, ByVal isSticky As Boolean, ByVal isStar As Boolean, msgformat As String, Optional remoteServerID As Long = 0)
        Try
            Me.Text = noteTitle
            lblCaption.Text = subject
            AppendHtml(notes)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the last caption-relative mouse point for the MouseLeave checks and clears the resize
    ''' direction, so a mouse-down after hovering the caption does not start a resize.
    ''' </summary>
    Private Sub lblCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lblCaption.MouseMove
        _mousePosition = e.Location
        Me.resizeDir = ResizeDirection.None
        Me.Cursor = Cursors.SizeAll
    End Sub

    ''' <summary>
    ''' Starts a native resize in the direction recorded by the last MouseMove. ResizeForm does
    ''' nothing when that direction is None.
    ''' </summary>
    Private Sub Form1_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left And Not Me.WindowState = FormWindowState.Maximized Then
            Me.ResizeForm(Me.resizeDir)
        End If
    End Sub
    ''' <summary>
    ''' Saves this note's sticky flag, position, size, color string and lock state through
    ''' StickyHelper, using the form's current bounds.
    ''' </summary>
    Private Sub UpdateNotes(ByVal isSticky As Boolean, ByVal stickyclr As String, ByVal islockedsticky As Boolean)
        Try
            StickyHelper.SaveSticky(_key, isSticky, Me.Location.X, Me.Location.Y, Me.Width, Me.Height, stickyclr, islockedsticky)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' After capture is released, sending WM_NCLBUTTONDOWN with HTCAPTION makes Windows run its
    ''' normal title-bar move loop. SendMessage returns only once that loop ends.
    ''' </summary>
    Private Sub MoveForm()
        Try
            Dim Result As Integer
            ReleaseCapture()
            Const WM_NCLBUTTONDOWN As Integer = &HA1
            Const HTCAPTION As Integer = &H2
            Result = SendMessage(Me.Handle, WM_NCLBUTTONDOWN, HTCAPTION, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Corners are tested before edges, so a point inside both bands gets the diagonal. Example:
    ''' width 300 and BorderWidth 3, point (298,1): 298 &gt; 297 and 1 &lt; 3 give TopRight. At x =
    ''' 297 the strict test fails, so that point is not on the right edge.
    ''' </summary>
    Private Sub Form1_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        Try
            If e.Location.X < BorderWidth And e.Location.Y < BorderWidth Then
                Me.resizeDir = ResizeDirection.TopLeft
            ElseIf e.Location.X < BorderWidth And e.Location.Y > Me.Height - BorderWidth Then
                Me.resizeDir = ResizeDirection.BottomLeft
            ElseIf e.Location.X > Me.Width - BorderWidth And e.Location.Y > Me.Height - BorderWidth Then
                Me.resizeDir = ResizeDirection.BottomRight
            ElseIf e.Location.X > Me.Width - BorderWidth And e.Location.Y < BorderWidth Then
                Me.resizeDir = ResizeDirection.TopRight
            ElseIf e.Location.X < BorderWidth Then
                Me.resizeDir = ResizeDirection.Left
            ElseIf e.Location.X > Me.Width - BorderWidth Then
                Me.resizeDir = ResizeDirection.Right
            ElseIf e.Location.Y < BorderWidth Then
                Me.resizeDir = ResizeDirection.Top
            ElseIf e.Location.Y > Me.Height - BorderWidth Then
                Me.resizeDir = ResizeDirection.Bottom
            Else
                Me.resizeDir = ResizeDirection.None
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the direction to the matching hit-test code and starts the system size loop through
    ''' WM_NCLBUTTONDOWN. None keeps d at -1, so nothing is sent. Refresh repaints once the loop
    ''' returns.
    ''' </summary>
    Private Sub ResizeForm(ByVal direction As ResizeDirection)
        Try
            Dim d As Integer = -1
            Select Case direction
                Case ResizeDirection.Left
                    d = HTLEFT
                Case ResizeDirection.TopLeft
                    d = HTTOPLEFT
                Case ResizeDirection.Top
                    d = HTTOP
                Case ResizeDirection.TopRight
                    d = HTTOPRIGHT
                Case ResizeDirection.Right
                    d = HTRIGHT
                Case ResizeDirection.BottomRight
                    d = HTBOTTOMRIGHT
                Case ResizeDirection.Bottom
                    d = HTBOTTOM
                Case ResizeDirection.BottomLeft
                    d = HTBOTTOMLEFT
            End Select
            If d <> -1 Then
                ReleaseCapture()
                Const WM_NCLBUTTONDOWN As Integer = &HA1
                SendMessage(Me.Handle, WM_NCLBUTTONDOWN, d, 0)
                Me.Refresh()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Edge or corner of the form under the pointer. It selects both the cursor shape and the
    ''' hit-test code that ResizeForm sends.
    ''' </summary>
    Public Enum ResizeDirection
        None
        Left
        TopLeft
        Top
        TopRight
        Right
        BottomRight
        Bottom
        BottomLeft
    End Enum

    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    ''' <summary>
    ''' Standard non-client hit-test codes. The edge and corner ones are what ResizeForm sends to
    ''' start a native resize from that side.
    ''' </summary>
    Private Const HTBORDER As Integer = 18
    Private Const HTBOTTOM As Integer = 15
    Private Const HTBOTTOMLEFT As Integer = 16
    Private Const HTBOTTOMRIGHT As Integer = 17
    Private Const HTCAPTION As Integer = 2
    Private Const HTLEFT As Integer = 10
    Private Const HTRIGHT As Integer = 11
    Private Const HTTOP As Integer = 12
    Private Const HTTOPLEFT As Integer = 13
    Private Const HTTOPRIGHT As Integer = 14
    'Native Win32 constants/methods
    Private Const DWMWA_WINDOW_CORNER_PREFERENCE As Integer = 33
    ''' <summary>
    ''' Value for DWMWA_WINDOW_CORNER_PREFERENCE that asks DWM to round the window corners.
    ''' </summary>
    Private Const DWMWCP_ROUND As Integer = 2
    ''' <summary>
    ''' Set once DWM has accepted the rounded-corner request. From then on ApplyRoundedRegion
    ''' returns at once and no clipping region is used.
    ''' </summary>
    Private _dwmRoundedActive As Boolean = False
    ''' <summary>
    ''' Used as the arc width and height in ApplyRoundedRegion, so the visible corner radius is half
    ''' of this value.
    ''' </summary>
    Private Const CornerRadius As Integer = 12
    ''' <summary>
    ''' Opacity applied through ChangeOpacity to the lock and unlock images on the lock badge and
    ''' the lock menu item.
    ''' </summary>
    Private opacityvalue As Single = CSng(0.3)
    ''' <summary>
    ''' ResizeEnd is raised when the user finishes either a move or a resize, so the note's bounds
    ''' are saved after every drag.
    ''' </summary>
    Private Sub StickyNotes_ResizeEnd(sender As Object, e As EventArgs) Handles MyBase.ResizeEnd
        Try
            UpdateNotes(True, "", _islocked)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblCaption_MouseEnter(sender As Object, e As EventArgs) Handles lblCaption.MouseEnter
        ShowCloseicon()
    End Sub
    ''' <summary>
    ''' Clears the three header icons together; ShowCloseicon treats them as one unit.
    ''' </summary>
    Private Sub HideCloseicon()
        Try
            lbldots.Image = Nothing
            lblclose.Image = Nothing
            lblShareIcon.Image = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Tests only lbldots' image to decide whether all three icons are already shown, which avoids
    ''' reassigning them on every mouse-enter.
    ''' </summary>
    Private Sub ShowCloseicon()
        Try
            If lbldots.Image Is Nothing Then
                lbldots.Image = My.Resources.dot
                lblclose.Image = My.Resources.close
                lblShareIcon.Image = My.Resources.share_notes
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On leaving the editor, a body that differs from _description is pushed out in this order:
    ''' highlights are cleared, an open frmAddNote for the same key is refreshed, the list grid is
    ''' updated, the text is saved to the database, the baseline is reset, and a background sync
    ''' starts. When _description is Nothing nothing is saved.
    ''' </summary>
    Private Sub WebNote_focusout(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            If _description IsNot Nothing AndAlso Not _description.Equals(webNote.Document.Body.InnerHtml) Then
                ' Highlights are cleared before the body HTML is read, so they are not copied into
                ' the other views or saved.
                clearHighlights()
                Dim notesForm As frmAddNote = CType(PLUGIN_HOST.NotesCollection()(_key), frmAddNote)
                If notesForm IsNot Nothing Then
                    notesForm.webNote.Document.Body.InnerHtml = ""
                    notesForm.AddLineBreak(webNote.Document.Body.InnerHtml)
                End If
                Dim messageID As String = StickyHelper.ToMessageID(_key)
                Dim frmnote As frmNotes = TryCast(PLUGIN_HOST.GetListForm(), frmNotes)
                If frmnote IsNot Nothing Then
                    frmnote.EditNotesToGrid(lblCaption.Text, webNote.Document.Body.InnerHtml, messageID)
                End If
                StickyHelper.SaveStickyMessage(messageID, webNote.Document.Body.InnerHtml)
                _description = webNote.Document.Body.InnerHtml
                ' A visible share icon marks the note as shared, so the shared-note sync runs with
                ' this note's remote server id; any other note takes the normal-note sync.
                If lblShareIcon.Visible Then
                    ISYNC_SERVER.ThreadSynchronizeShareNotesWithServer(PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, False, _remoteServerID)
                Else
                    ISYNC_SERVER.ThreadSynchronizeNormalNotesWithServer(PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, False)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Focus in the body makes the note fully opaque and hides the header icons, unless the color
    ''' picker is open.
    ''' </summary>
    Private Sub WebNote_focusin(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            Me.Opacity = 1.0
            If _snc Is Nothing OrElse Not _snc.Visible Then HideCloseicon()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub WebNote_mouseover(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            If _snc Is Nothing OrElse Not _snc.Visible Then HideCloseicon()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' While the timer is running, this only restarts its 3000 ms interval. Otherwise a new timer
    ''' is created that ends itself on its first tick.
    ''' </summary>
    Public Sub StartTimer()
        If _positionTimer IsNot Nothing AndAlso _positionTimer.Enabled Then
            Me.ResetTimer()
        Else
            _positionTimer = New Timer()
            _positionTimer.Enabled = True
            _positionTimer.Interval = 3000
            AddHandler _positionTimer.Tick, Sub(x, y) Me.TimerElapsed()
        End If
    End Sub

    ''' <summary>
    ''' Stop followed by Start begins the interval again from zero.
    ''' </summary>
    Public Sub ResetTimer()
        If _positionTimer IsNot Nothing Then
            _positionTimer.Stop()
            _positionTimer.Start()
        End If
    End Sub
    ''' <summary>
    ''' Disables the timer and drops the reference; a later StartTimer creates a new one.
    ''' </summary>
    Public Sub EndTimer()
        Try
            If _positionTimer Is Nothing Then Exit Sub
            _positionTimer.Enabled = False
            _positionTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The first tick ends the timer unless the form has already been disposed.
    ''' </summary>
    Private Sub TimerElapsed()
        Try
            If Me.IsDisposed Then Exit Sub
            EndTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The plugin events are shared, so their handlers are removed on close. Otherwise those event
    ''' sources would keep calling, and keep alive, a closed form.
    ''' </summary>
    Private Sub StickyNotes_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            EndTimer()
            RemoveHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Dims the note and hides its icons and search panel when it loses activation. It does nothing
    ''' while the color picker, the user picker or the share popup is open, because activation
    ''' moving into those windows should not count as leaving the note.
    ''' </summary>
    Private Sub StickyNotes_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        Try
            If Me.IsDisposed Then Exit Sub
            If _snc IsNot Nothing AndAlso Not _snc.IsDisposed Then Exit Sub
            If fSelectUsers IsNot Nothing Then Exit Sub
            If _openShareNotes Then Exit Sub
            Me.Opacity = 0.9
            HideCloseicon()
            CloseSearchPanel()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The popup flag is set first, so Deactivate ignores the focus loss while the share popup
    ''' opens. The star flag comes from the current user's entry when the note has more than one
    ''' user, and from the note itself otherwise. Example: a list with a single user uses
    ''' notes.IsStar.
    ''' </summary>
    Private Sub Sharenotes()
        Try
            _openShareNotes = True
            Dim notes As BELREDOR.OMDB.DTO.Notes = NotesModule.OMDB.GetNote(_noteid)
            If _sharedUserList Is Nothing Then
                _sharedUserList = NotesModule.OMDB.GetNotesUserList(_noteid)
            End If
            Dim isStar As Boolean
            If _sharedUserList IsNot Nothing AndAlso _sharedUserList.Count > 1 Then
                Dim sharedUser As NotesUser = _sharedUserList.Where(Function(u) u.UserID = UserServices.GetCurrentUser().UserId).FirstOrDefault()
                If sharedUser IsNot Nothing Then
                    If sharedUser.IsStar.HasValue Then isStar = sharedUser.IsStar.Value
                End If
            Else
                isStar = notes.IsStar.Value
            End If
            Actions.OpenSharedNotesPopup(notes.MessageID, isStar, _sharedUserList, Nothing)
        Catch ex As Exception
            LogData("lblShare_Click", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moving onto any header icon shows all three icons again.
    ''' </summary>
    Private Sub lbldots_MouseEnter(sender As Object, e As EventArgs) Handles lbldots.MouseEnter, lblShareIcon.MouseEnter, lblclose.MouseEnter
        ShowCloseicon()
    End Sub

    ''' <summary>
    ''' A positive userID hides the share icon and skips all role handling. Otherwise the role
    ''' decides how the body behaves: "O" turns on design mode and "W" calls locktext "on", both
    ''' only while unlocked; any other role calls locktext "off" and hides Cut, Paste and Lock. In
    ''' LockNotes, "on" goes with unlocking and "off" with locking.
    ''' </summary>
    Private Sub CheckRole(ByVal noteID As Long, ByVal userID As String)
        Try
            If userID > 0 Then
                lblShareIcon.Image = My.Resources.user3
                lblShareIcon.Visible = False
            Else
                lblShareIcon.Image = My.Resources.share_notes
                If Not _islocked Then
                    lblLock.Visible = False
                End If
                Dim currentUser As UserInfo = UserServices.GetCurrentUser()
                NotesRole = NotesModule.OMDB.GetRoleOfNotes(noteID, currentUser.UserId, currentUser.Name)
                Select Case NotesRole
                    Case "O"
                        If Not _islocked Then
                            _htmlDocument.designMode = "ON"
                        End If
                        mnulock.Visible = True
                    Case "W"
                        If Not _islocked Then
                            webNote.Document.InvokeScript("locktext", New String() {"on"})
                        End If
                        mnulock.Visible = True
                    Case Else
                        webNote.Document.InvokeScript("locktext", New String() {"off"})
                        mnuPaste.Visible = False
                        mnucut.Visible = False
                        mnulock.Visible = False
                End Select
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#Region "Searh text functionality"
    Private Sub lblShareIcon_Click(sender As Object, e As EventArgs) Handles lblShareIcon.Click
        Try
            Sharenotes()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the "Search" placeholder when the box gets focus, so typing starts in an empty box.
    ''' </summary>
    Private Sub txtSearchLog_GotFocus(sender As Object, e As EventArgs) Handles txtSearchLog.GotFocus
        If txtSearchLog.Text = "Search" Then
            txtSearchLog.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Any change of the search text ends the current highlight state, and an empty box goes back
    ''' to the grey placeholder color.
    ''' </summary>
    Private Sub txtSearchLog_TextChanged(sender As Object, e As EventArgs) Handles txtSearchLog.TextChanged
        Try
            clearHighlights()
            If String.IsNullOrEmpty(txtSearchLog.Text) Then
                txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
            End If
            _highlight = False
            clearHighlights()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Asks the page's findit script for the previous match (direction 0). Tag keeps the last match
    ''' index and is seeded with index+1, so the first call counts as a step. The result is True
    ''' when the new index is exactly one below the last. Example: Tag 5 and index 4 give True;
    ''' index 7 after a wrap clears Tag and gives False.
    ''' </summary>
    Private Function FindPrevious(ByVal text As String) As Boolean
        Try
            If Me.IsDisposed Then
                Return False
            End If
            Dim index As Short = -1
            If Not String.IsNullOrEmpty(text) Then
                Dim indexStr As String = webNote.Document.InvokeScript("findit", New String() {text, 0})
                ' A missing result counts as not found. A result that cannot be parsed leaves
                ' index at 0 rather than -1.
                If indexStr Is Nothing Then
                    indexStr = "-1"
                End If
                Short.TryParse(indexStr, index)
            Else
                webNote.Document.InvokeScript("unhighlight")
                Return False
            End If
            ' Not found turns the search text orange-red and leaves Tag unchanged.
            If index = -1 Then
                txtSearchLog.ForeColor = Color.OrangeRed
                Return False
            End If
            txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
            If txtSearchLog.Tag Is Nothing Then
                txtSearchLog.Tag = index + 1
            End If
            Dim preIndex As Short
            Short.TryParse(txtSearchLog.Tag, preIndex)
            txtSearchLog.Tag = index
            If preIndex - 1 = index Then
                Return True
            Else
                txtSearchLog.Tag = Nothing
                Return False
            End If
        Catch
        End Try
    End Function


    ''' <summary>
    ''' Mirror of FindPrevious using direction 1. Tag is seeded with index-1, and True means the
    ''' index moved up by exactly one. Example: Tag 2 and index 3 give True; going from 9 back to 0
    ''' clears Tag and gives False. An exception is logged and the result is False.
    ''' </summary>
    Private Function FindNext(ByVal text As String) As Boolean
        Try
            If Me.IsDisposed Then
                Return False
            End If
            Dim index As Short = -1
            If Not String.IsNullOrEmpty(text) Then
                Dim indexStr As String = webNote.Document.InvokeScript("findit", New String() {text, 1})
                If indexStr Is Nothing Then
                    indexStr = "-1"
                End If
                Short.TryParse(indexStr, index)
            Else
                webNote.Document.InvokeScript("unhighlight")
                Return False
            End If
            If index = -1 Then
                txtSearchLog.ForeColor = Color.OrangeRed
                Return False
            End If
            txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
            If txtSearchLog.Tag Is Nothing Then
                txtSearchLog.Tag = index - 1
            End If
            Dim preIndex As Short
            Short.TryParse(txtSearchLog.Tag, preIndex)
            txtSearchLog.Tag = index
            If preIndex + 1 = index Then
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
    ''' Does nothing unless highlighting is flagged, so the page script runs at most once per
    ''' highlight.
    ''' </summary>
    Private Sub clearHighlights()
        If Not _highlight Then Exit Sub
        _highlight = False
        webNote.Document.InvokeScript("unhighlight")
    End Sub
    ''' <summary>
    ''' Highlights every occurrence of word in a RichTextBox in yellow. Each search resumes after
    ''' the end of the previous match, so matches never overlap: "aa" in "aaaa" is found at 0 and 2.
    ''' Highlighting is flagged even for an empty word. The selection is finally collapsed at the
    ''' last match.
    ''' </summary>
    Public Sub HighlightText(ByVal rtb As System.Windows.Forms.RichTextBox, ByVal word As String)
        Try
            _highlight = True
            If word = String.Empty Then Exit Sub
            Dim index As Integer = rtb.Find(word, 0, RichTextBoxFinds.None)
            While index >= 0
                rtb.Select(index, word.Length)
                rtb.SelectionBackColor = Color.Yellow
                index = rtb.Find(word, index + word.Length, RichTextBoxFinds.None)
            End While
            rtb.SelectionLength = 0
        Catch ex As Exception
            LogData("HighlightText", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs one search only when no highlighting is flagged, trying forward first and then
    ''' backward. The text turns orange-red when both fail. When highlighting is already flagged the
    ''' result is False.
    ''' </summary>
    Private Function HighlightSearch() As Boolean
        Try
            If Not _highlight Then
                Dim isFound As Boolean = FindNext(txtSearchLog.Text)
                If Not isFound Then
                    isFound = FindPrevious(txtSearchLog.Text)
                End If
                If Not isFound Then
                    txtSearchLog.ForeColor = Color.OrangeRed
                    Return False
                End If
                txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
                Return True
            End If
        Catch ex As Exception
            LogData("HighlightText", ex)
        End Try
    End Function
    ''' <summary>
    ''' Enter first does a find if nothing is highlighted yet, then steps in the _nextFind
    ''' direction. When a step is not consecutive, for example at the last match, it steps once the
    ''' other way and flips the direction, so repeated Enter presses bounce between the ends.
    ''' </summary>
    Private Sub txtSearchLog_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtSearchLog.KeyDown
        Try
            If e.KeyCode = Keys.Enter Then
                If Not _highlight Then
                    Dim isFound As Boolean = FindNext(txtSearchLog.Text)
                    If Not isFound Then
                        isFound = FindPrevious(txtSearchLog.Text)
                    End If
                    If Not isFound Then
                        txtSearchLog.ForeColor = Color.OrangeRed
                        Return
                    End If
                    txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
                End If
                If _nextFind Then
                    Dim ret As Boolean = FindNext(txtSearchLog.Text)
                    If Not ret Then
                        FindPrevious(txtSearchLog.Text)
                        _nextFind = False
                    End If
                ElseIf Not _nextFind Then
                    Dim ret As Boolean = FindPrevious(txtSearchLog.Text)
                    If Not ret Then
                        FindNext(txtSearchLog.Text)
                        _nextFind = True
                    End If
                End If
                ' Suppressing the key keeps Enter from reaching the text box.
                e.SuppressKeyPress = True
            End If
            If e.KeyCode = Keys.Escape Then
                CloseSearchPanel()
                e.SuppressKeyPress = True
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Clearing the text also raises TextChanged. The unhighlight script is called again
    ''' unconditionally, so marks are removed even when the highlight flag was already false.
    ''' </summary>
    Private Sub CloseSearchPanel()
        Try
            clearHighlights()
            _highlight = False
            txtSearchLog.Text = String.Empty
            pnlSearch.Visible = False
            webNote.Document.InvokeScript("unhighlight")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the stored match index and the direction, so the next search starts fresh.
    ''' </summary>
    Private Sub ClearHighlightText(Optional ByVal isSuspand As Boolean = False)
        Try
            If Me.IsDisposed Then Return
            txtSearchLog.Tag = Nothing
            _nextFind = False
            txtSearchLog.DeselectAll()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses lblSearchUp.Enabled as the state of both arrows. Emptying the box disables the arrows
    ''' and resets the search state, and typing into an empty box enables them; other key-ups change
    ''' nothing.
    ''' </summary>
    Private Sub txtSearchLog_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtSearchLog.KeyUp
        Try
            If Not e.KeyCode = Keys.Escape Then
                If txtSearchLog.Text.Equals("") AndAlso lblSearchUp.Enabled Then
                    SearchChat(True)
                    ClearHighlightText()
                ElseIf Not txtSearchLog.Text.Equals("") AndAlso Not lblSearchUp.Enabled Then
                    SearchChat(False)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The argument disables (True) or enables (False) the up and down arrows. In both cases the
    ''' panel is shown and the search box focused.
    ''' </summary>
    Private Sub SearchChat(hide As Boolean)
        Try
            If hide Then
                lblSearchUp.Enabled = False
                lblSearchDown.Enabled = False
            Else
                lblSearchUp.Enabled = True
                lblSearchDown.Enabled = True
            End If
            pnlSearch.Visible = True
            txtSearchLog.Focus()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData("SearchChat", ex)
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Hides the icons only when the last recorded caption point lies outside the caption.
    ''' </summary>
    Private Sub lblCaption_MouseLeave(sender As Object, e As EventArgs) Handles lblCaption.MouseLeave
        If Not (lblCaption.ClientRectangle.Contains(_mousePosition)) Then
            HideCloseicon()
        End If
    End Sub

    ''' <summary>
    ''' Tests the last caption point against the caption rectangle shrunk by HTLEFT (10) in width
    ''' and height. Example: a 200x30 caption gives 190x20, so a point at (195,10) hides the icons.
    ''' A point of (0,0) counts as no recorded position and also hides them.
    ''' </summary>
    Private Sub StickyNotes_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave, lbldots.MouseLeave, lblclose.MouseLeave, lblShareIcon.MouseLeave
        Dim ch_rc As Rectangle = lblCaption.ClientRectangle
        ch_rc.Width = ch_rc.Width - HTLEFT
        ch_rc.Height = ch_rc.Height - HTLEFT
        If Not ch_rc.Contains(_mousePosition) OrElse _mousePosition.Equals(New Point(0, 0)) Then
            HideCloseicon()
        End If
    End Sub

    Private Sub mnusharenotes_Click(sender As Object, e As EventArgs) Handles mnusharenotes.Click
        Try
            Sharenotes()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Stops the timer, detaches its handler and drops it, so a later reminder creates a new one.
    ''' </summary>
    Private Sub StopRemindNotificationTimer()
        If Not _rnotificationTimer Is Nothing Then
            _rnotificationTimer.Stop()
            _rnotificationTimer.Enabled = False
            RemoveHandler _rnotificationTimer.Elapsed, AddressOf ThreadRemindNotificationTimerElapsed
            _rnotificationTimer = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Creates the 5-second timer only when none exists. A reminder shown while the timer is
    ''' running does not restart it, so the label clears when the earlier timer fires.
    ''' </summary>
    Protected Sub StartRemindNotificationTimer()
        If _rnotificationTimer Is Nothing Then
            _rnotificationTimer = New Timers.Timer()
            _rnotificationTimer.Enabled = True
            _rnotificationTimer.Interval = 5000
            AddHandler _rnotificationTimer.Elapsed, AddressOf ThreadRemindNotificationTimerElapsed
        End If
    End Sub

    ''' <summary>
    ''' Draws the label only while its Tag contains "Reminder". Making the standard background and
    ''' text transparent hides the default drawing; then a translucent rounded background (HTLEFT,
    ''' 10, as the corner argument) and grey text at offset (6,1) are painted.
    ''' </summary>
    Private Sub lblnotifyRemind_Paint(sender As Object, e As PaintEventArgs) Handles lblnotifyRemind.Paint
        Try
            If lblnotifyRemind.Tag.Contains("Reminder") Then
                lblnotifyRemind.BackColor = Color.Transparent
                lblnotifyRemind.ForeColor = Color.Transparent
                Dim rectF1 As New RectangleF(6, 1, lblnotifyRemind.Width, lblnotifyRemind.Height)
                Using brushShape As SolidBrush = New SolidBrush(Color.FromArgb(75, 215, 215, 215)),
                      brushText As SolidBrush = New SolidBrush(Color.FromArgb(255, 170, 170, 170)),
                      format As StringFormat = New StringFormat(),
                      notifyFont As Font = New Font(lblnotifyRemind.Font.Name, lblnotifyRemind.Font.Size, FontStyle.Regular)
                    format.Alignment = StringAlignment.Near
                    Using basePen As System.Drawing.Pen = New Pen(Color.LightYellow, 1)
                        GraphicsHelper.FillRoundedRectangle(e.Graphics, New Rectangle(lblnotifyRemind.ClientRectangle.X, lblnotifyRemind.ClientRectangle.Y, lblnotifyRemind.ClientRectangle.Width, lblnotifyRemind.ClientRectangle.Height), brushShape, HTLEFT)
                        e.Graphics.DrawString(lblnotifyRemind.Text, lblnotifyRemind.Font, brushText, rectF1, format)
                    End Using
                End Using
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Clearing Tag to an empty string also stops the custom painting.
    ''' </summary>
    Private Sub NotificationReminderTimerElapsed()
        Try
            StopRemindNotificationTimer()
            lblnotifyRemind.Text = ""
            lblnotifyRemind.Tag = ""
            lblnotifyRemind.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Elapsed runs on a pool thread, so the label work is queued to the UI thread, and only while
    ''' the form still exists.
    ''' </summary>
    Private Sub ThreadRemindNotificationTimerElapsed()
        Try
            If Me.IsDisposed Then Return
            Me.BeginInvoke(New MethodInvoker(Sub() NotificationReminderTimerElapsed()))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The "Reminder" tag switches lblnotifyRemind_Paint to its custom drawing. Invalidate repaints
    ''' the label at once, and the timer hides it again after about 5 seconds.
    ''' </summary>
    Public Sub DisplayReminderNotification(ByVal str As String)
        Try
            lblnotifyRemind.Text = str
            lblnotifyRemind.Tag = "Reminder"
            lblnotifyRemind.TextAlign = ContentAlignment.MiddleLeft
            lblnotifyRemind.Visible = True
            lblnotifyRemind.Padding = New Padding(0, 0, HTLEFT, 0)
            lblnotifyRemind.BringToFront()
            lblnotifyRemind.Font = New Drawing.Font("Segoe UI", 10.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
            lblnotifyRemind.ForeColor = Color.Gray
            lblnotifyRemind.Invalidate()
            StartRemindNotificationTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A blank display-name list leaves the user picker open. Otherwise the keys are split on ";":
    ''' one key opens a chat and more than one open a group chat, each seeded with this note's
    ''' message. Example: "u1;u2" gives 2 keys and a group chat. The picker form is disposed
    ''' afterwards.
    ''' </summary>
    Private Sub OnSelectedUsers(fUsers As frmSelectUsersNew, displayNames As String, userKeys As String)
        Try
            If displayNames.Trim.Equals("") Then
                Exit Sub
            End If
            Dim users As String() = userKeys.Split(";"c)
            Dim userscount As Integer = users.Count()
            If userscount = 1 Then
                PLUGIN_HOST.ShowChatForm(userKeys, StickyHelper.GetNotesMessage(StickyHelper.ToMessageID(_key)))
            ElseIf userscount > 1 Then
                PLUGIN_HOST.ShowGroupChatForm(users, StickyHelper.GetNotesMessage(StickyHelper.ToMessageID(_key)))
            End If
            fSelectUsers.Dispose()
            fSelectUsers = Nothing

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When nothing is highlighted yet, a first search runs, and then the down arrow steps forward.
    ''' </summary>
    Private Sub lblSearchDown_Click(sender As Object, e As EventArgs) Handles lblSearchDown.Click
        Try
            If Not _highlight Then HighlightSearch()
            Dim isFound As Boolean = FindNext(txtSearchLog.Text)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When nothing is highlighted yet, a first search runs, and then the up arrow steps backward.
    ''' </summary>
    Private Sub lblSearchUp_Click(sender As Object, e As EventArgs) Handles lblSearchUp.Click
        Try
            If Not _highlight Then HighlightSearch()
            Dim isFound As Boolean = FindPrevious(txtSearchLog.Text)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The user picker was closed without a choice; dispose it and clear the field so Deactivate
    ''' works again.
    ''' </summary>
    Private Sub OnClose(fUsers As frmSelectUsersNew)
        fSelectUsers.Dispose()
        fSelectUsers = Nothing
    End Sub

    ''' <summary>
    ''' Empty content uses the no-argument IsRTL check. Otherwise the full or the partial RTL test
    ''' is applied to the content, as isFullRTL selects. On an exception the result is False.
    ''' </summary>
    Private Function CheckWebbrowserRTL(ByVal content As String, Optional ByVal isFullRTL As Boolean = False) As Boolean
        Dim _result As Boolean
        Dim _webrtl As RightToLeft = RightToLeft.No
        Try
            If String.IsNullOrEmpty(content) Then
                _result = BELREDOR.Common.Func.IsRTL()
            Else
                If isFullRTL Then
                    _result = BELREDOR.Common.Func.IsFullRTL(content)
                Else
                    _result = BELREDOR.Common.Func.IsRTL(content)
                End If
            End If
            Return _result
        Catch ex As Exception
            LogData(ex)
            If _webrtl = RightToLeft.Yes Then
                Return True
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Checks the body's plain text and calls the page script that switches the document to
    ''' right-to-left or left-to-right.
    ''' </summary>
    Private Sub CheckNotesDescRTL(Optional ByVal isFullRTL As Boolean = False)
        Try
            If CheckWebbrowserRTL(webNote.Document.Body.InnerText, isFullRTL) Then
                webNote.Document.InvokeScript("changertldirection")
            Else
                webNote.Document.InvokeScript("changeltrdirection")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CheckNotesRTL(Optional ByVal isFullRTL As Boolean = False)
        CheckNotesDescRTL(isFullRTL)
    End Sub

    ''' <summary>
    ''' Same decision as CheckWebbrowserRTL, returned as a RightToLeft value. On an exception it is
    ''' RightToLeft.No.
    ''' </summary>
    Private Function CheckRTL(ByVal content As String, Optional ByVal isFullRTL As Boolean = False) As RightToLeft
        Dim _result As Boolean
        Dim _rtl As RightToLeft = RightToLeft.No
        Try
            If String.IsNullOrEmpty(content) Then
                _result = BELREDOR.Common.Func.IsRTL()
            Else
                If isFullRTL Then
                    _result = BELREDOR.Common.Func.IsFullRTL(content)
                Else
                    _result = BELREDOR.Common.Func.IsRTL(content)
                End If
            End If
            If _result Then
                Return RightToLeft.Yes
            Else
                Return RightToLeft.No
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return _rtl
    End Function

    Private Sub lblSearchUp_MouseEnter(sender As Object, e As EventArgs) Handles lblSearchUp.MouseEnter
        Me.Cursor = Cursors.Hand
    End Sub

    Private Sub lblSearchDown_MouseEnter(sender As Object, e As EventArgs) Handles lblSearchDown.MouseEnter
        Me.Cursor = Cursors.Hand
    End Sub

    Private Sub lblLock_Click(sender As Object, e As EventArgs) Handles lblLock.Click
        LockNotes()
    End Sub
    ''' <summary>
    ''' Toggles the lock. Unlocking calls locktext "on" and enables Cut and Paste; locking calls
    ''' locktext "off" and disables them. The menu text, image and badge follow the state, and the
    ''' new lock state is saved at once with the current bounds.
    ''' </summary>
    Private Sub LockNotes()
        Try
            If _islocked Then
                _islocked = False
                webNote.Document.InvokeScript("locktext", New String() {"on"})
                mnulock.Text = ChangeLanguageForText("Lock")
                mnulock.Image = BELREDOR.Common.ChangeOpacity(My.Resources.lockk, opacityvalue)
                lblLock.Visible = False
                mnucut.Enabled = True
                mnuPaste.Enabled = True
            Else
                _islocked = True
                webNote.Document.InvokeScript("locktext", New String() {"off"})
                mnucut.Enabled = False
                mnuPaste.Enabled = False
                mnulock.Text = ChangeLanguageForText("Unlock")
                lblLock.Visible = True
                mnulock.Image = BELREDOR.Common.ChangeOpacity(My.Resources.unlock, opacityvalue)
            End If
            UpdateNotes(True, "", _islocked)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnulock_Click(sender As Object, e As EventArgs) Handles mnulock.Click
        LockNotes()
    End Sub

    Private Sub lblCloseSearch_Click_1(sender As Object, e As EventArgs) Handles lblCloseSearch.Click
        CloseSearchPanel()
    End Sub

    ''' <summary>
    ''' Ctrl+Tab without Alt moves focus to the next open note. Load sets KeyPreview, so the form
    ''' sees the key before its controls.
    ''' </summary>
    Private Sub StickyNotes_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        Try
            If e.Control AndAlso e.KeyCode = Keys.Tab AndAlso Not e.Alt Then
                Me.MoveStickyNotesFocus()
                e.SuppressKeyPress = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Attaches a MouseMove and a Click handler to every link now in the document. AppendHtml calls
    ''' this after each body replacement, because the new markup brings new link elements.
    ''' </summary>
    Private Sub RecordLinkPositions()
        Try
            ' For each link, set up a MouseMove event to change the cursor to a hand
            ' and a Click event to open that link
            Dim links As HtmlElementCollection = Me.webNote.Document.Links
            For Each link As HtmlElement In links
                Dim linkText As String = link.InnerText
                AddHandler link.MouseMove, AddressOf LinkMouseMove
                AddHandler link.Click, AddressOf LinkClicked
            Next link
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LinkMouseMove(ByVal sender As System.Object, ByVal e As HtmlElementEventArgs)
        Try
            If System.Windows.Forms.Cursor.Current <> Cursors.Hand Then
                System.Windows.Forms.Cursor.Current = Cursors.Hand
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the text of the element under the click point, not the anchor's href, and only if
    ''' GetLinkUri accepts it. The link then opens with the system's default handler.
    ''' </summary>
    Private Sub LinkClicked(ByVal sender As System.Object, ByVal e As HtmlElementEventArgs)
        Try
            Dim linkUri As Uri = GetLinkUri(Me.webNote.Document.GetElementFromPoint(e.ClientMousePosition).InnerText)
            If linkUri Is Nothing Then Return
            System.Diagnostics.Process.Start(linkUri.AbsoluteUri)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Function GetLinkUri(ByVal text As String) As Uri
        If String.IsNullOrEmpty(text) Then Return Nothing
        Dim value As String = text.Trim()
        If value.StartsWith("www.", StringComparison.OrdinalIgnoreCase) Then value = "https://" & value
        Dim linkUri As Uri = Nothing
        If Not Uri.TryCreate(value, UriKind.Absolute, linkUri) Then Return Nothing
        Select Case linkUri.Scheme.ToLowerInvariant()
            Case "http", "https", "ftp", "sftp", "news"
                Return linkUri
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Refreshes the cached plain text only when it has changed; nothing else depends on a change
    ''' here.
    ''' </summary>
    Private Sub documentchanged()
        Try
            If _content = Me.webNote.Document.Body.InnerText Then
                Exit Sub
            Else
                _content = Me.webNote.Document.Body.InnerText
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Takes the first plain-text snapshot once the document has loaded.
    ''' </summary>
    Private Sub webNote_DocumentCompleted(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs) Handles webNote.DocumentCompleted
        Try
            _content = Me.webNote.Document.Body.InnerText
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs before the DOM keydown handler. Delete calls copynotes and then the delete command;
    ''' Ctrl+V pastes through PasteMessage unless the host disallows paste; Ctrl+A, Ctrl+C and
    ''' Ctrl+F select all, copy and open search. Ctrl+Z calls undonote, and every other key
    ''' refreshes the cached text.
    ''' </summary>
    Private Sub webNote_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) Handles webNote.PreviewKeyDown
        Try
            If e.KeyCode = Keys.Delete Then
                Me.webNote.Document.InvokeScript("copynotes")
                Me.webNote.Document.ExecCommand("delete", False, Nothing)
            End If
            If e.Control AndAlso e.KeyCode = Keys.V AndAlso Not e.Alt AndAlso Not PLUGIN_HOST.IsDisallowPaste() Then
                PasteMessage()
            End If
            If e.Control AndAlso e.KeyCode = Keys.A AndAlso Not e.Alt Then
                Me.webNote.Document.ExecCommand("selectall", False, Nothing)
            End If
            If e.Control AndAlso e.KeyCode = Keys.C AndAlso Not e.Alt Then
                Me.webNote.Document.ExecCommand("copy", False, Nothing)
            End If
            If e.Control AndAlso e.KeyCode = Keys.F AndAlso Not e.Alt Then
                Me.SearchChat(True)
            End If
            If e.Control AndAlso e.KeyCode = Keys.Z AndAlso Not e.Alt Then
                Me.webNote.Document.InvokeScript("undonote")
            Else
                Me.documentchanged()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the browser's editing command turn the current paragraph or selection into an ordered
    ''' list.
    ''' </summary>
    Private Sub mnuOrderedList_Click(sender As Object, e As EventArgs) Handles mnuOrderedList.Click
        Try
            Me.webNote.Document.ExecCommand("insertOrderedList", False, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#Region "delegates event function"
    ''' <summary>
    ''' Subscribes this note to the shared plugin and notes events. RemoveHandlers, called on
    ''' FormClosed, must detach exactly the same handler and event pairs.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler PluginEvents.DeleteNotes, AddressOf OnDeleteNotes
            AddHandler PluginEvents.UpdateNotes, AddressOf OnUpdateNotes
            AddHandler BELREDOR.Notes.EventHandlers.SavedSharedNotes, AddressOf OnSavedSharedNotes
            AddHandler BELREDOR.Notes.EventHandlers.CanceledSharedNotes, AddressOf OnCanceledSharedNotes
            AddHandler PluginEvents.ReloadNotes, AddressOf ThreadReloadNotes
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The event may arrive on any thread and before or after the window exists. It is ignored
    ''' until the handle is created or once the form is disposed, and otherwise Editnotes is queued
    ''' on the UI thread.
    ''' </summary>
    Public Sub ThreadReloadNotes(resultArgNotes As SharedNotesResultArg)
        Try
            If Not Me.Created OrElse Me.IsDisposed Then
                Return
            End If
            Me.BeginInvoke(New MethodInvoker(Sub() Editnotes(resultArgNotes.ModifiedNotes)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The modified notes come as comma-separated message IDs. Each is mapped with GetNotesKey, and
    ''' only the one matching this note is reloaded from the database and re-rendered. Example: with
    ''' "m1,m2" where m2 maps to _key, only m2 is loaded. If that note is not found, the exception
    ''' is logged and the remaining IDs are skipped.
    ''' </summary>
    Private Sub Editnotes(Optional ByVal modifiedNotes As String = "")
        Try
            Dim arr As String() = Nothing
            Dim nkey As String
            If Not String.IsNullOrEmpty(modifiedNotes) Then
                arr = modifiedNotes.Split(",")
            End If
            If arr IsNot Nothing AndAlso StickyNotesForms.Count > 0 Then
                For Each sharedMessageID As String In arr
                    nkey = GetNotesKey(sharedMessageID)
                    If nkey.Equals(_key) Then
                        Dim n As BELREDOR.OMDB.DTO.Notes = NotesModule.OMDB.GetNoteByMessageID(sharedMessageID)
                        EditValues(nkey, GetNotesSubject(n.Title), n.Title, sharedMessageID, n.Description, n.NoteID, n.IsStickyNotes, n.IsStar, n.MsgFormat)
                    End If
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub RemoveHandlers()
        Try
            RemoveHandler PluginEvents.DeleteNotes, AddressOf OnDeleteNotes
            RemoveHandler PluginEvents.UpdateNotes, AddressOf OnUpdateNotes
            RemoveHandler BELREDOR.Notes.EventHandlers.SavedSharedNotes, AddressOf OnSavedSharedNotes
            RemoveHandler BELREDOR.Notes.EventHandlers.CanceledSharedNotes, AddressOf OnCanceledSharedNotes
            RemoveHandler PluginEvents.ReloadNotes, AddressOf ThreadReloadNotes
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reacts only when type is null or empty. The key comparison runs on the UI thread after both
    ''' keys are trimmed, and AssignNotesValues queues the assignment once more, so the values
    ''' appear on a later pass of the message loop.
    ''' </summary>
    Private Sub OnUpdateNotes(ByVal type As String,
                                      ByVal isNew As Boolean,
                                      ByVal key As String,
                                      ByVal title As String,
                                      ByVal description As String,
                                      ByVal txtformat As String,
                                      ByVal lastModifiedBy As System.Nullable(Of Long))
        Try
            If type Is Nothing Then type = String.Empty
            If Not type = "" Then Return
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 If TrimNotesKey(_key) = TrimNotesKey(key) Then
                                                     AssignNotesValues(title, description, txtformat)
                                                 End If
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The note no longer exists, so it is closed without saving, which avoids writing back a
    ''' deleted note.
    ''' </summary>
    Private Sub OnDeleteNotes(ByVal messageID As String)
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 If TrimNotesKey(_key) = TrimNotesKey(messageID) Then
                                                     CloseStickyNotes(isSticky:=True, saveToDB:=False)
                                                 End If
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hover images for the search panel's close, down and up labels are swapped in on MouseHover
    ''' and put back on MouseLeave.
    ''' </summary>
    Private Sub lblCloseSearch_MouseHover(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseHover
        lblCloseSearch.Image = My.Resources.closegc1
    End Sub

    Private Sub lblCloseSearch_MouseLeave(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseLeave
        lblCloseSearch.Image = My.Resources.closegc
    End Sub

    Private Sub lblSearchDown_MouseHover(sender As Object, e As EventArgs) Handles lblSearchDown.MouseHover
        lblSearchDown.Image = My.Resources.downarrow2_blue
    End Sub

    Private Sub lblSearchDown_MouseLeave(sender As Object, e As EventArgs) Handles lblSearchDown.MouseLeave
        lblSearchDown.Image = My.Resources.downarrow2
    End Sub

    Private Sub lblSearchUp_MouseHover(sender As Object, e As EventArgs) Handles lblSearchUp.MouseHover
        lblSearchUp.Image = My.Resources.uparrow2_blue
    End Sub

    Private Sub lblSearchUp_MouseLeave(sender As Object, e As EventArgs) Handles lblSearchUp.MouseLeave
        lblSearchUp.Image = My.Resources.uparrow2
    End Sub

    ''' <summary>
    ''' Pastes only when the host allows it and the clipboard holds text. The Unicode text goes to
    ''' the page's pasteHtmlAtCaret script, and the text direction is checked again because the
    ''' pasted text may change it.
    ''' </summary>
    Private Sub PasteMessage()
        Try
            If PLUGIN_HOST.IsDisallowPaste() Then Exit Sub
            If ContainsClipboardText() Then
                ' code to paste text
                Dim clipboardText As String = Clipboard.GetText(TextDataFormat.UnicodeText)
                If String.IsNullOrEmpty(clipboardText) Then Return
                Me.webNote.Document.InvokeScript("pasteHtmlAtCaret", New String() {clipboardText})
                CheckNotesRTL()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Plain-text check used by PasteMessage before it reads the Unicode text.
    ''' </summary>
    Private Function ContainsClipboardText() As Boolean
        Return Clipboard.ContainsText(TextDataFormat.Text)
    End Function
    ''' <summary>
    ''' Ignores saves for other notes. The cached user list is replaced, and the share icon is shown
    ''' only when the note is still shared; that visibility also selects the shared sync in
    ''' WebNote_focusout. Clearing the popup flag lets Deactivate dim the note again.
    ''' </summary>
    Private Sub OnSavedSharedNotes(ByVal messageID As String, isShared As Boolean, shareNotesUsers As List(Of NotesUser))
        Try
            Dim stickyMsgID As String = StickyHelper.ToMessageID(_key)
            If Not messageID = stickyMsgID Then
                Exit Sub
            End If
            _sharedUserList = shareNotesUsers
            lblShareIcon.Visible = True
            If Not isShared Then
                lblShareIcon.Image = My.Resources.user3
                lblShareIcon.Visible = False
            Else
                lblShareIcon.Image = My.Resources.share_notes
            End If
            _openShareNotes = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The share popup was closed without saving, so only the popup flag is cleared for this note.
    ''' </summary>
    Private Sub OnCanceledSharedNotes(ByVal messageID As String)
        Try
            Dim stickyMsgID As String = StickyHelper.ToMessageID(_key)
            If Not messageID = stickyMsgID Then
                Exit Sub
            End If
            _openShareNotes = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Asks DWM to round the window corners; when it does, the custom region is dropped
    Private Sub TryEnableDwmRoundedCorners()
        Try
            ' The attribute needs a window handle. Load calls this after the handle exists;
            ' without one the custom region stays in use.
            If Not Me.IsHandleCreated Then Return
            Dim pref As Integer = DWMWCP_ROUND
            ' The last argument is the byte size of the Integer passed by reference. A result of 0
            ' means success; where the attribute isn't supported the call fails and the custom
            ' region stays in use.
            Dim hr = DwmSetWindowAttribute(Me.Handle, DWMWA_WINDOW_CORNER_PREFERENCE, pref, 4)
            If hr = 0 Then
                _dwmRoundedActive = True
                ' DWM now rounds the corners, so any clipping region is removed to avoid jagged
                ' edges on top of the system rounding.
                If Not Me.Region Is Nothing Then
                    Me.Region.Dispose()
                    Me.Region = Nothing
                End If
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
End Class
