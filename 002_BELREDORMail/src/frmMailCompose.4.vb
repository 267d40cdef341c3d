' Sets up a window that composes or shows either a mail or an announcement, and adds helpers that
' turn selected HTML into plain text, build inline CSS from a pipe-delimited format string and run
' a short reminder timer. MailInitiate is the entry point. On its first call it loads the
' recipient list (other users, custom groups and, optionally, departments). It then configures the
' window as mail (Tag "M") or announcement (Tag "A") and registers it under its Key in the host's
' mail or announcement collection. Later calls only redo the recipient panel layout. The reminder
' timer raises Elapsed off the UI thread, so its handler marshals back with BeginInvoke before the
' timer stops itself.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Data.OleDb
Imports System.Text
Imports System.Runtime.InteropServices
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports BELREDOR.Common
Imports BELREDOR.File
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports System.Timers

Partial Public Class frmMailCompose : Inherits Details : Implements IMailForm

#Region "Initiate"

    ''' <summary>
    ''' _displaymail works as a first-run flag: the Else branch sets it to True, so every later call
    ''' takes the first branch, which only resizes panels and returns early.
    ''' </summary>
    Private Sub MailInitiate()
        Try
            Me.DoubleBuffered = True
            IsWindowsXPos = IsWindowsXP()

            If _displaymail Then
                pnlhtml.Enabled = True

                ' An empty Tag is treated as mail and fixed to "M", so the mail branch below also
                ' runs for forms whose kind was never set.
                If IsMail() OrElse Me.Tag = "" Then
                    Me.Tag = "M"
                    txtMailUser2.Size = New Size(txtMailUser2.Size.Width, 24)

                    ' A To panel shorter than 35 pixels is reset to 576x28; the same check runs
                    ' again after the top panel height may have changed.
                    If pnlto.Size.Height < 35 Then pnlto.Size = New Size(576, 28)
                    ' Whatever _defaultView is, the top panel height is recomputed only when the
                    ' current _view differs from the default, and _view is then synced to it.
                    If _defaultView = False Then
                        If Not _view.Equals(_defaultView) Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                        _view = _defaultView
                    Else
                        If Not _view.Equals(_defaultView) Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                        _view = _defaultView
                    End If
                    If pnlto.Size.Height < 35 Then pnlto.Size = New Size(576, 28)
                    If _defaultView = False Then lblTo.Size = New Size(47, 21)
                End If

                ' Recipient box size and To/CC scrolling are refreshed on every re-entry; the
                ' Return then skips the full initialization.
                ChangeMailUserSize()
                UpdateToCcAutoScroll()
                Return
            Else
                _view = _defaultView
                _displaymail = True
                _currentUser = UserServices.GetCurrentUser()
                Dim userList = UserServices.GetUserList()
                ' The current user is excluded by Key, so nobody can pick themselves; each entry
                ' keeps name, userid and Rank for the recipient picker.
                Me._Emails.AddRange((From u In userList Where u.Key <> Me._currentUser.Key Select New MailUser() With {
                                      .name = u.Name, .userid = u.UserId, .Rank = u.Rank}).ToList)

                ' If SelectedUserKey matches a user's Key, the box shows that user's name;
                ' otherwise the check further down puts the raw key in the box.
                If Not String.IsNullOrEmpty(SelectedUserKey) Then
                    Dim user = userList.Where(Function(u) SelectedUserKey = u.Key).FirstOrDefault

                    If user IsNot Nothing Then
                        txtMailUsers.Text = user.Name
                    End If
                End If

                Dim _customGroups = DBHelper.OMDB.GetCustomGroups()
                Dim _customGroupUsers = DBHelper.OMDB.GetCustomGroupUsers()

                ' Each custom group becomes one group entry whose userskey joins member keys with
                ' "|", using GroupName when it is set and ServerUserID otherwise. Example: group
                ' "Sales" with members u1 and u2 and no GroupName gives the name "Sales (2)" and
                ' userskey "u1|u2".
                If _customGroups IsNot Nothing Then
                    Dim _usersKey As New List(Of String)
                    For Each group In _customGroups
                        Dim groupUserList = _customGroupUsers.Where(Function(u) u.CustomGroupId = group.CustomGroupId).ToList

                        ' Clearing the shared list does not affect earlier groups, because their
                        ' userskey was already copied into a joined string.
                        _usersKey.Clear()
                        Dim count As Short = 0
                        If groupUserList IsNot Nothing Then
                            _usersKey = (From cgu In groupUserList Select key = IIf(String.IsNullOrEmpty(cgu.GroupName), cgu.ServerUserID, cgu.GroupName).ToString).ToList
                            count = _usersKey.Count
                        End If
                        Dim mUser As New MailUser
                        mUser.name = group.CustomGroupName & " (" & count & ")"
                        mUser.userskey = String.Join("|", _usersKey.ToArray)
                        mUser.group = True
                        _Emails.Add(mUser)
                    Next
                End If

                ' Department entries carry the marker "G" as userskey instead of member keys, with
                ' the user count shown in the name.
                If _host.ShowDepartments Then
                    Dim groups = UserServices.GetUserGroupsOnly()
                    Me._Emails.AddRange((From g In groups Select New MailUser() With {.name = g.Groupname & " (" & g.UsersCount & ")", .userskey = "G", .group = True}).ToArray)
                End If

                If txtMailUsers.Text.Trim.Equals("") Then txtMailUsers.Text = Me.SelectedUserKey

                If _host.IsFileBlock Then
                    tbrAttach.Visible = False
                End If

                _mailSentPath = MAIL_SENT_PATH
                _mailInboxPath = MAIL_INBOX_PATH

                LoadWebbrowser()
                SetTabImage()
                SetTemplateColor()

                ' The Tag is checked again here because the early-return branch above never
                ' reaches this point on first run.
                If IsMail() OrElse Me.Tag = "" Then
                    Me.Tag = "M"

                    pnlto.Size = New Size(576, 31)
                    If _defaultView = False Then
                        pnlTop.Height = GetComposeHeight(False)
                    Else
                        pnlTop.Height = GetComposeHeight(False)
                    End If

                    Try
                        ' New and reply mails show the compose toolbar and the To, CC and Subject
                        ' panels, with minimum heights enforced so collapsed panels reopen at
                        ' usable sizes.
                        If Me.Key = "NewMail" OrElse Me.Key?.StartsWith("ReplyMail_") Then
                            tsMailCompose.Visible = True
                            pnlCompose.Visible = True
                            pnlTop.Visible = False
                            pnlto.Visible = True
                            pnlCC.Visible = True
                            If pnlCC.Height < 28 Then pnlCC.Height = 31
                            pnlSubject.Visible = True
                            If pnlSubject.Height < 28 Then pnlSubject.Height = 28

                            pnlCompose.Height = GetComposeHeight(True)

                            If Me.Key = "NewMail" Then
                                lblTitle.Text = ChangeLanguageForText("New Mail")
                                ' A new mail without a message ID gets one and is re-keyed "M"
                                ' plus that ID, so the host collection stores it under a unique
                                ' key and not the shared literal "NewMail".
                                If _messageId Is Nothing Then
                                    SetNewMessageID()
                                    Me.Key = "M" & _messageId
                                End If
                            End If
                        End If

                        ' If the key is already registered, the existing window is activated and
                        ' this form is not added, so one key maps to only one window.
                        If Not _host.MailCollection.ContainsKey(Me.Key) Then
                            _host.MailCollection.Add(Me.Key, Me)
                        Else
                            _host.SetDetailActiveWindow(Me.Key)
                        End If
                    Catch ex As Exception
                        LogData(ex)
                    End Try
                Else
                    ' Announcement layout: CC and Subject are collapsed to zero height and hidden,
                    ' and the top panel takes the compose panel's height.
                    pnlto.Size = New Size(576, 31)
                    If _defaultView = False Then lblTo.Size = New Size(47, 21)
                    Me.Tag = "A"
                    lblSend.Image = My.Resources.announcement2
                    tbrPriority.Visible = False
                    pnlTop.Height = GetPanelTopHeight(False)
                    pnlCompose.Height = GetComposeHeight(False)
                    pnlTop.Height = pnlCompose.Height

                    pnlSubject.Height = 0
                    pnlCC.Height = 0

                    tbrPresetMsg.Visible = True
                    pnlSubject.Visible = False
                    pnlCC.Visible = False
                    txtClose.Visible = True
                    chkAutoClose.Visible = True
                    lblsec.Visible = True

                    ' Only a new announcement (no message ID yet) gets the title, icon and
                    ' auto-close setup; Tag is always "A" at this point.
                    If Me.Tag.Equals("A") AndAlso String.IsNullOrEmpty(_messageId) Then
                        Me.Key = "NewAnnouncement"
                        Me.Text = "New Announcement"
                        pnlTop.Visible = False
                        SetHeaderTitle()

                        lblTitle.Text = ChangeLanguageForText("New Announcement")
                        Me.lblOMicon.Image = My.Resources.sound1
                        Me.lblOMicon.Width = 26

                        txtMailUsers.Font = New Font("Segoe UI", 10)
                        If _defaultView Then
                            chkAutoClose.Size = New Size(204, 30)
                        Else
                            chkAutoClose.Size = New Size(206, 30)
                        End If

                        Me.Icon = My.Resources.sound
                        lblSend.Visible = True
                        pnlbt.Visible = True
                        pnlAutoClose.Visible = True

                        Try
                            If _messageId Is Nothing Then
                                SetNewMessageID()
                            End If

                            ' Mirrors the mail case: the placeholder key becomes "A" plus the new
                            ' message ID before registration.
                            If Me.Key = "NewAnnouncement" Then
                                Key = "A" & _messageId
                            End If

                            If Not _host.AnnouncementCollection.ContainsKey(Key) Then
                                _host.AnnouncementCollection.Add(Key, Me)
                            Else
                                _host.SetDetailActiveWindow(Key)
                            End If
                        Catch ex As Exception
                            LogData(ex)
                        End Try
                    End If

                    ' Runs for every announcement, new or opened, so surplus headers are removed
                    ' when several announcements are open.
                    HidePanelHeader()
                End If

                ' A non-empty _from marks a received item, so the unread count is refreshed and
                ' the received handling runs.
                If _from <> "" Then
                    _host.ChangeUnreadMailCount()

                    AnnouncementReceived()

                    If _defaultView Then
                        _host.ActivateMain()
                    End If
                Else
                    ' For an opened message with an ID, the send bar is hidden, and a missing
                    ' table name defaults to "M" followed by the six digits of year and month in
                    ' invariant culture.
                    If _msgid IsNot Nothing AndAlso Not _msgid.Equals("") Then
                        pnlbt.Visible = False
                        If _tablename Is Nothing Then _tablename = "M" & Now.ToString("yyyyMM", System.Globalization.CultureInfo.InvariantCulture)
                    End If

                    If _defaultView Then
                        _host.ActivateMain()
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only when merged announcements are valid, this counts open announcement windows whose title
    ''' is not "New Announcement" and removes pnlHeader from pnlccenter once that count passes one.
    ''' </summary>
    Private Sub HidePanelHeader()
        Try
            If IsValidMergeAnnouncement() Then
                Dim count As Short = 0
                For Each announcementKey In _host.AnnouncementCollection.Keys
                    If CType(_host.AnnouncementCollection(announcementKey), frmMailCompose).Text <> "New Announcement" Then
                        count += 1
                    End If
                    If count > 1 Then
                        pnlccenter.Controls.Remove(pnlHeader)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "pnlHeader"

    ''' <summary>
    ''' Hover shows the red close image; leaving restores the theme image through
    ''' SetHeaderCloseImage.
    ''' </summary>
    Private Sub lblHeaderClose_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblHeaderClose.MouseHover
        Try
            lblHeaderClose.Image = My.Resources.close_18_r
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
    ''' Maps the form's Text to a localized header title; any Text other than the three listed falls
    ''' back to "New Mail".
    ''' </summary>
    Private Sub SetHeaderTitle()
        Try
            Dim str As String = ""
            If Me.Text.Equals("New Announcement") Then
                str = ChangeLanguageForText("New Announcement")
            ElseIf Me.Text.Equals("Mail") Then
                str = ChangeLanguageForText("Mail")
            ElseIf Me.Text.Equals("Announcement") Then
                str = ChangeLanguageForText("Announcement")
            Else
                str = ChangeLanguageForText("New Mail")
            End If
            lblHeaderTitle.Text = str

            SetHeaderCloseImage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblHeaderClose_Click(sender As Object, e As EventArgs) Handles lblHeaderClose.Click
        Try
            ' CanCloseMe can veto the close, for example to keep unsent content; only a True
            ' result closes the form.
            If Not CanCloseMe(True) Then Return
            Me.Close()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetHeaderCloseImage()
        Try
            ' Dark themes get the n2 variant of the close image, others n1.
            lblHeaderClose.Image = IIf(Template.IS_DARK_THEME, My.Resources.close_18_n2, My.Resources.close_18_n1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Webbrowser"
    Private Sub LoadWebrMailforDisplayMail()
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadWebbrowser()
    End Sub

    Private Function WebrMail_mousedoubleclick(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Forwards the event's source element to the element overload; an event without a source
    ''' element is ignored.
    ''' </summary>
    Private Sub SelectElemntText(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            Dim srcElement As mshtml.IHTMLElement = pEvtObj.srcElement
            If srcElement Is Nothing Then
                Return
            End If
            SelectElemntText(srcElement)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SelectElemntText(ByVal element As mshtml.IHTMLElement)
        Try

        Catch ex As Exception


        End Try
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Converts HTML to plain text in a fixed order: whitespace is collapsed first, so line breaks
    ''' come only from separator divs and br tags, then entities are replaced and listed tags
    ''' stripped. Example: "a&lt;br&gt;b" becomes "a", LF, CRLF, "b". On an exception the error is
    ''' logged and Nothing is returned.
    ''' </summary>
    Function HTMLToText(ByVal HTMLCode As String) As String
        Try
            ' Remove new lines since they are not visible in HTML    
            HTMLCode = HTMLCode.Replace(vbLf, " ")

            ' Remove tab spaces    
            HTMLCode = HTMLCode.Replace(vbTab, " ")

            ' Remove multiple white spaces from HTML    
            HTMLCode = HTMLCode.Replace(vbCr, "").Replace(vbLf, vbCrLf)

            ' Collapses any run of whitespace, including CR and LF, into one space, so the
            ' source's own line breaks disappear.
            HTMLCode = Regex.Replace(HTMLCode, "\s+", " ")

            ' Remove HEAD tag    
            HTMLCode = Regex.Replace(HTMLCode, "<head.*?</head>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

            ' Remove any JavaScript    
            HTMLCode = Regex.Replace(HTMLCode, "<script.*?</script>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' Separator divs are turned into newlines before the generic div removal below would
            ' delete them without a trace.
            HTMLCode = Regex.Replace(HTMLCode, "<DIV class=sep></DIV>", System.Environment.NewLine, RegexOptions.IgnoreCase Or RegexOptions.Singleline)

            ' Remove DIV tags    
            HTMLCode = Regex.Replace(HTMLCode, "</( )*div([^>])*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            HTMLCode = Regex.Replace(HTMLCode, "<( )*div([^>])*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

            ' Replace special characters like &, <, >, " etc.    
            Dim sbHTML As New StringBuilder(HTMLCode)

            ' Note: There are many more special characters, these are just    
            ' most common. You can add new characters in this arrays if needed    
            Dim OldWords() As String = {"&nbsp;", "&amp;", "&quot;", "&lt;", _
                                        "&gt;", "&reg;", "&copy;", "&bull;", "&trade;"}

            Dim NewWords() As String = {" ", "&", """", "<", _
                                        ">", "Â®", "Â©", "â€¢", "â„¢"}

            Dim i As Int32
            ' Entity pairs are matched by index, so both arrays must keep the same length and
            ' order.
            For i = 0 To OldWords.Length - 1
                sbHTML.Replace(OldWords(i), NewWords(i))
            Next

            ' Check if there are line breaks (<BR>) or paragraph (<P>)   
            sbHTML.Replace("<br>", vbLf & "<br>")
            ' br tags that carry attributes get a leading LF but are not turned into CRLF below;
            ' the tag itself is removed by the final regex.
            sbHTML.Replace("<br ", vbLf & "<br ")
            sbHTML.Replace("<p ", vbLf & "<p ")
            ' Finally, remove all HTML tags and return plain text   
            HTMLCode = sbHTML.ToString.Replace("<br>", vbCrLf).Replace("<BR>", vbCrLf).Replace("&nbsp;", " ")
            ' The lookahead only checks the start of the tag name, so any tag beginning with one
            ' of these names is removed, and tags such as table stay in the output.
            HTMLCode = Regex.Replace(HTMLCode, "<\/?(?=i|b|u|sup|sub|ol|ul|li|br|h2|h3|h4|h5|span|div|p|a|img|blockquote|I|B|U|SUP|SUB|OL|UL|LI|BR|H2|H3|H4|H5|SPAN|DIV|P|A|IMG|BLOCKQUOTE)[^>]*\>", "", RegexOptions.Compiled)

            Return HTMLCode
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Takes the HTML of the document selection, converts it with HTMLToText and replaces the
    ''' clipboard contents with the result as Unicode text; an empty selection leaves the clipboard
    ''' as it was.
    ''' </summary>
    Private Sub CopyReceive()
        Try
            Dim doc As mshtml.IHTMLDocument2
            Dim tr As mshtml.IHTMLTxtRange = CType(doc.selection.createRange(), mshtml.IHTMLTxtRange)
            If tr.text Is Nothing Then
                Return
            End If
            Dim sHTML As String = tr.htmlText.Trim
            If Not String.IsNullOrEmpty(sHTML) Then
                Clipboard.Clear()
                Clipboard.SetText(HTMLToText(sHTML), TextDataFormat.UnicodeText)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disables the timer, detaches the handler and clears the field, so a later start creates a
    ''' fresh timer.
    ''' </summary>
    Private Sub StopRemindNotificationTimer()
        If _rnotificationTimer IsNot Nothing Then
            _rnotificationTimer.Stop()
            _rnotificationTimer.Enabled = False
            RemoveHandler _rnotificationTimer.Elapsed, AddressOf Me.ThreadRemindNotificationTimerElapsed
            _rnotificationTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A timer is created only when none exists, so repeated starts do not restart the 5000 ms
    ''' countdown.
    ''' </summary>
    Protected Sub StartRemindNotificationTimer()
        If _rnotificationTimer Is Nothing Then
            _rnotificationTimer = New System.Timers.Timer
            _rnotificationTimer.Enabled = True
            _rnotificationTimer.Interval = 5000
            AddHandler _rnotificationTimer.Elapsed, AddressOf Me.ThreadRemindNotificationTimerElapsed
        End If
    End Sub

    Private Sub NotificationReminderTimerElapsed()
        Try
            StopRemindNotificationTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The System.Timers handler runs on a worker thread, so the form work is posted to the UI
    ''' thread with BeginInvoke; a disposed form is skipped because BeginInvoke cannot be used on
    ''' it.
    ''' </summary>
    Private Sub ThreadRemindNotificationTimerElapsed()
        Try
            If Me.IsDisposed Then
                Return
            End If
            Me.BeginInvoke(New MethodInvoker(Sub() Me.NotificationReminderTimerElapsed()))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the reminder timer, or leaves a running one as it is; the timer stops itself on its
    ''' first tick, about five seconds later.
    ''' </summary>
    Public Sub DisplayReminderNotification(ByVal str As String)
        Try
            StartRemindNotificationTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub webrMail_mousedown(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Dim intClick As Integer
        intClick = pEvtObj.button
    End Sub

    ''' <summary>
    ''' Builds inline CSS from "family|size|color|flags". Example: "Arial|10|#000000|BI" gives the
    ''' converted color, then "FONT-FAMILY: Arial; FONT-SIZE: 10pt; FONT-WEIGHT: bold; FONT-STYLE:
    ''' italic;". With one field, only the font family is written.
    ''' </summary>
    Function ApplyTextStyle(ByVal textformat As String) As String
        Dim formats() As String
        formats = textformat.Split("|")
        Dim args As Short = formats.Length
        Dim style As String = ""
        ' A third field means a color; it is converted for the current template and written back
        ' into formats before use, and it comes first in the style.
        If args > 2 Then
            formats(2) = Template.ConvertTemplateForeColor(formats(2))
            style += "COLOR: " & formats(2) & ";"
        End If
        style += " FONT-FAMILY: " & formats(0) & ";"
        If args > 1 Then
            style += " FONT-SIZE: " & formats(1) & "pt;"
        End If
        Try
            ' Flags are checked case-sensitively with Contains, so B, I, U and R can appear in any
            ' order and combination.
            If args > 3 Then
                If formats(3).Contains("B") Then
                    style += " FONT-WEIGHT: bold;"
                End If
                If formats(3).Contains("I") Then
                    style += " FONT-STYLE: italic;"
                End If
                If formats(3).Contains("U") Then
                    style += " TEXT-DECORATION: underline;"
                End If
                If formats(3).Contains("R") Then
                    style += " TEXT-ALIGN: Right;"
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return style
    End Function

    ''' <summary>
    ''' Returns the input string unchanged, including Nothing or empty input, and writes a fixed
    ''' message to the console on each call.
    ''' </summary>
    Function ReplaceEmojiSymbolToImage(ByVal htm As String) As String
        Dim str As String = htm
        Try
            If String.IsNullOrEmpty(htm) Then
                htm = str
            End If
            Console.WriteLine("Document is nothing")
        Catch ex As Exception
            LogData(ex)
        End Try
        Return htm
    End Function
#End Region
End Class
