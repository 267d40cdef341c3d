' Sets up and runs the compose and display window for mail and announcements inside the plugin
' host, as part of the frmAddMail class. MailInitiate is the entry point. On its first run it
' fills the recipient list, chooses a mail ("M") or announcement ("A") layout from Tag and Key,
' and registers the window in the host's matching collection. Later runs only re-lay out the
' panels. The remaining members set the localized header title and theme-dependent close image,
' turn selected HTML into plain text for the clipboard, run a one-shot reminder timer, and turn a
' pipe-separated text format into an inline CSS style string.
Imports System.Data.SqlClient

Imports System.Globalization
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Text
Imports mshtml
Imports BELREDOR.Common
Imports OM.DBUtility
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB
Imports OM.Packet
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports System.IO.Path
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Timers

Partial Public Class frmAddMail : Inherits BELREDOR.Plugin.Details

#Region "         Form members"

#Region "Remind members"
#End Region


  ' True if its running on Windows XP

  ' Log the user who is sending e.g. Name (admin)

#End Region


#Region "   Initialization"

  Private Sub MailInitiate()
    Try
      Me.DoubleBuffered = True ' fix flickering
      IsWindowsXPos = IsWindowsXP()

      ' _displaymail is set to True further down on the first pass. Any later call therefore takes
      ' this branch: it only resizes panels and recipient boxes for the current view, then exits
      ' without rebuilding the recipient list or re-registering the window.
      If _displaymail = True Then
        Me.pnlhtml.Enabled = True
        If IsMail() OrElse Me.Tag = "" Then
          Me.Tag = "M"
          Me.txtMailUser2.Size = New Size(Me.txtMailUser2.Size.Width, 24)

          If (pnlto.Size.Height < 35) Then
            pnlto.Size = New Size(576, 28)
          End If
          ' Both branches do the same thing. The top panel height is recomputed only when _view
          ' has drifted from _defaultView, and then _view is brought back in line with it.
          If _defaultView = False Then
            If _view.Equals(_defaultView) = False Then
              pnlTop.Height = GetPanelTopHeight(False)
            End If
            _view = _defaultView
          Else
            If _view.Equals(_defaultView) = False Then
              pnlTop.Height = GetPanelTopHeight(False)
            End If
            _view = _defaultView
          End If

          If (pnlto.Size.Height < 35) Then
            pnlto.Size = New Size(576, 28)
          End If
          If _defaultView = False Then
            Me.lblTo.Size = New Size(47, 21)
          End If

        End If

        ChangeMailUserSize()

        UpdateToCcAutoScroll()

        Exit Sub
      End If
      _view = _defaultView
      Me._displaymail = True
      ' Log the user who is sending e.g. Name (admin)
      _currentUser = UserServices.GetCurrentUser()
      Dim gr As List(Of UserInfo) = UserServices.GetUserList()
      ' Every listed user except the current one (matched by Key) becomes a selectable MailUser,
      ' so the sender never appears as a recipient.
      _Emails.AddRange((From u In gr Where u.Key <> _currentUser.Key Select New MailUser() With {.name = u.Name, .userid = u.UserId, .Rank = u.Rank}).ToList)
      ' When a user key was passed in, the matching user's display name prefills the recipient
      ' box. If no user matches, the box stays empty here and the fallback below applies.
      If (Not String.IsNullOrEmpty(SelectedUserKey)) Then
        Dim user = (From u In gr Where SelectedUserKey = u.Key).FirstOrDefault()
        If user IsNot Nothing Then
          Me.txtMailUsers.Text = user.Name
        End If
      End If
      ' get custom group user
      Dim lCustomGroup As List(Of BELREDOR.OMDB.DTO.CustomGroup) = DBHelper.OMDB.GetCustomGroups()
      Dim lCustomGroupUser As List(Of BELREDOR.OMDB.DTO.CustomGroupUser) = DBHelper.OMDB.GetCustomGroupUsers()
      If lCustomGroup IsNot Nothing Then
        Dim slkey As New List(Of String)()
        For Each mailcg As CustomGroup In lCustomGroup
          ' Members are matched to each custom group by CustomGroupID. Groups with no members
          ' still get an entry, with a count of 0.
          Dim lCustomGroupUser2 As List(Of CustomGroupUser) = (From cgu As BELREDOR.OMDB.DTO.CustomGroupUser In lCustomGroupUser Where cgu.CustomGroupID = mailcg.CustomGroupId Select cgu).ToList()
          slkey.Clear()
          Dim icount As Int16 = 0
          If lCustomGroupUser2 IsNot Nothing Then
            ' Each member contributes its GroupName, or its ServerUserID when GroupName is empty.
            ' The keys are later joined with "|". For example, a group "Sales" with members u1, u2
            ' and u3 becomes the entry "Sales (3)" with userskey "u1|u2|u3".
            slkey = (From cgu As BELREDOR.OMDB.DTO.CustomGroupUser In lCustomGroupUser2 Select key = IIf(String.IsNullOrEmpty(cgu.GroupName), cgu.ServerUserID, cgu.GroupName).ToString()).ToList()
            icount = CType(slkey.Count, Int16)
          End If
          Dim newUser As New MailUser()
          newUser.name = mailcg.CustomGroupName & " (" & icount & ")"
          newUser.userskey = String.Join("|", slkey.ToArray)
          newUser.group = True
          _Emails.Add(newUser)
        Next mailcg
      End If
      'end custom group user
      If _host.ShowDepartments() = True Then
        Dim groups As List(Of GroupInfo) = UserServices.GetUserGroupsOnly()
        ' Department groups are added only when the host shows departments. Each gets the fixed
        ' userskey "G" plus its user count in the display name.
        _Emails.AddRange((From g In groups Select New MailUser() With {.name = g.Groupname & " (" & g.UsersCount & ")", .userskey = "G", .group = True}).ToArray())
      End If

      ' If no name was resolved above, the raw SelectedUserKey is shown instead, which may itself
      ' be empty.
      If txtMailUsers.Text.Trim.Equals("") = True Then
        txtMailUsers.Text = SelectedUserKey
      End If


      ' TryCast leaves _fMail as Nothing when the list form is not a frmMail.
      _fMail = TryCast(_listForm, frmMail)

      If _host.IsFileBlock = True Then
        tbrAttach.Visible = False
      End If
      'set path
      _mailSentPath = MAIL_SENT_PATH
      _mailInboxPath = MAIL_INBOX_PATH
      'load webbroswer mail
      Me.LoadWebbrowser()
      'mark tab menuSelected
      Me.SetTabImage()
      Me.SetTemplateColor()

      ' An empty Tag is treated as mail, so a window with no explicit type defaults to the mail
      ' layout.
      If IsMail() OrElse Me.Tag = "" Then
        'neu la email
        Me.Tag = "M"
        pnlto.Size = New Size(576, 31)

        If _defaultView = False Then
          pnlTop.Height = GetComposeHeight(False)
        Else
          pnlTop.Height = GetComposeHeight(False)
        End If

        Try
          ' The compose panels (To, CC, Subject) are shown only for a new mail or a reply. CC and
          ' Subject get minimum heights in case they were collapsed earlier.
          If Me.Key = "NewMail" OrElse (Me.Key IsNot Nothing AndAlso Me.Key.StartsWith("ReplyMail_") = True) Then
            tsMailCompose.Visible = True
            pnlCompose.Visible = True
            pnlTop.Visible = False
            pnlto.Visible = True
            pnlCC.Visible = True
            If (pnlCC.Height < 28) Then
              pnlCC.Height = 31
            End If
            pnlSubject.Visible = True
            If (pnlSubject.Height < 28) Then
              pnlSubject.Height = 28
            End If
            pnlCompose.Height = GetComposeHeight(True)
            ' A new mail gets a fresh message id, and its Key becomes "M" plus that id. This lets
            ' several new-mail windows coexist in the host collection under distinct keys.
            If Key = "NewMail" Then
              Me.lblTitle.Text = ChangeLanguageForText("New Mail")
              If _messageId Is Nothing Then
                SetNewMessageID()
                Key = "M" & _messageId
              End If
            End If
          End If

          ' A key already in MailCollection means a window for this message exists, so that window
          ' is activated instead of registering this one.
          If Not _host.MailCollection().ContainsKey(Me.Key) Then
            _host.MailCollection.Add(Me.Key, Me)
          Else
            _host.SetDetailActiveWindow(Me.Key)
          End If
        Catch ex As Exception
          LogData(ex)
        End Try
      Else
        'to tabheader height
        pnlto.Size = New Size(576, 31)

        If _defaultView = False Then
          Me.lblTo.Size = New Size(47, 21)
        End If

        ' Announcement layout: the subject and CC panels are collapsed to height 0 and hidden, and
        ' the auto-close controls and preset-message button are shown instead.
        Me.Tag = "A"
        'set annoucement icon image
        Me.lblSend.Image = My.Resources.announcement2
        Me.tbrPriority.Visible = False
        Me.pnlTop.Height = GetPanelTopHeight(False)
        pnlCompose.Height = GetComposeHeight(False)
        'to here 
        Me.pnlTop.Height = pnlCompose.Height
        Me.pnlSubject.Height = 0
        'change pnlTo Height
        Me.pnlCC.Height = 0
        Me.tbrPresetMsg.Visible = True
        Me.pnlSubject.Visible = False
        Me.pnlCC.Visible = False
        Me.txtClose.Visible = True
        Me.chkAutoClose.Visible = True
        Me.lblsec.Visible = True
        ' Tag is "A" at this point, so the branch depends only on _messageId being empty, meaning
        ' a brand-new announcement rather than one being displayed.
        If Me.Tag.Equals("A") AndAlso String.IsNullOrEmpty(_messageId) = True Then
          Me.Key = "NewAnnouncement"
          Me.Text = "New Announcement"
          Me.pnlTop.Visible = False
          SetHeaderTitle()
          Me.lblTitle.Text = ChangeLanguageForText("New Announcement")
          Me.lblOMicon.Image = My.Resources.sound1
          Me.lblOMicon.Width = 26
          txtMailUsers.Font = New Font("Segoe UI", 10)
          If Me._defaultView = True Then
            Me.chkAutoClose.Size = New Size(204, 30)
          Else
            Me.chkAutoClose.Size = New Size(206, 30)
          End If
          Me.Icon = My.Resources.sound
          Me.lblSend.Visible = True
          Me.pnlbt.Visible = True
          Me.pnlAutoClose.Visible = True
          Try
            If _messageId Is Nothing Then
              SetNewMessageID()
            End If
            If Key = "NewAnnouncement" Then
              ' A new announcement is keyed as "A" plus its message id. Duplicates are resolved
              ' against AnnouncementCollection in the same way as mail.
              Me.Key = "A" & _messageId
            End If
            If Not _host.AnnouncementCollection().ContainsKey(Me.Key) Then
              _host.AnnouncementCollection.Add(Me.Key, Me)
            Else
              _host.SetDetailActiveWindow(Me.Key)
            End If
          Catch ex As Exception
            LogData(ex)
          End Try
        End If
        HidePanelHeader()
      End If

      ' A non-empty _from marks a received item. The host's unread count is refreshed and the
      ' received-announcement handling runs before the main window is activated.
      If _from <> "" Then
        _host.ChangeUnreadMailCount()
        AnnouncementReceived()

        'Mail UI does not display in main collection
        'Mail UI displays as embed screen (doc frame)
        If _defaultView Then _host.ActivateMain()
      Else

        ' A non-empty _msgid marks an existing stored message. The button panel is hidden, and if
        ' no table name was given, it defaults to "M" followed by the current year and month in
        ' invariant "yyyyMM" form.
        If _msgid IsNot Nothing Then
          If _msgid.Equals("") = False Then
            pnlbt.Visible = False
            If ((_tablename) Is Nothing) Then
              _tablename = "M" + Now.ToString("yyyyMM", CultureInfo.InvariantCulture)
            End If
          End If
        End If
        If _defaultView Then _host.ActivateMain()
      End If
    Catch ex As Exception
      LogData(ex)
    End Try

  End Sub
#End Region

#Region "   Header"

  ''' <summary>
  ''' Runs only when IsValidMergeAnnouncement allows it. Once more than one open announcement window
  ''' has a title other than "New Announcement", the header panel is removed from pnlccenter and the
  ''' loop stops.
  ''' </summary>
  Private Sub HidePanelHeader()
    Try
      If (IsValidMergeAnnouncement()) Then
        Dim k As Int16 = 0
        For Each anKey In _host.AnnouncementCollection().Keys
          If ((CType(_host.AnnouncementCollection()(anKey), frmAddMail).Text) <> "New Announcement") Then
            k += 1
          End If
          If (k > 1) Then
            pnlccenter.Controls.Remove(pnlHeader)
            Exit For
          End If
        Next anKey
      End If
    Catch ex As Exception
      LogData(ex)
    End Try

  End Sub

  Private Sub lblHeaderClose_MouseHover(sender As Object, e As EventArgs) Handles lblHeaderClose.MouseHover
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
  ''' Maps the window's untranslated Text to a localized header title. Any text other than the three
  ''' known titles falls back to "New Mail". The close image is also reset so it follows the current
  ''' theme.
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
      ' CanCloseMe(True) can veto the close, in which case the window stays open.
      If Not CanCloseMe(True) Then Exit Sub
      Me.Close()
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
  Private Sub SetHeaderCloseImage()
    Try
      ' IIf evaluates both resources and returns an Object. The dark-theme image is chosen when
      ' Template.IS_DARK_THEME is set; otherwise the light image is used.
      lblHeaderClose.Image = IIf(Template.IS_DARK_THEME, My.Resources.close_18_n2, My.Resources.close_18_n1)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
#End Region

  Private Sub LoadWebrMailforDisplayMail()
    Try
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
  Private Sub LoadWebbrowser()
  End Sub
  Private Function WebrMail_mousedoubleclick(ByVal pEvtObj As IHTMLEventObj) As Boolean
    Try
    Catch ex As Exception
    End Try

  End Function
  ''' <summary>
  ''' Takes the clicked element from the HTML event and passes it to the element overload. A click
  ''' with no source element is ignored.
  ''' </summary>
  Private Sub SelectElemntText(ByVal pEvtObj As IHTMLEventObj)
    Try
      ' Retrieve the element being clicked, return if no element is being clicked
      Dim element As IHTMLElement = pEvtObj.srcElement
      If element Is Nothing Then
        Return
      End If
      ' Select the current element
      SelectElemntText(element)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub
  Private Sub SelectElemntText(ByVal element As IHTMLElement)
    Try
    Catch ex As Exception
    End Try

  End Sub

  ' Converts the html code to plain text
  Public Function HTMLToText(ByVal HTMLCode As String) As String
    ' Whitespace, including line breaks, is collapsed to single spaces first. As a result, line
    ' breaks in the output come only from the separator, <br> and <p> handling that follows.
    Try
      ' Remove new lines since they are not visible in HTML
      HTMLCode = HTMLCode.Replace(vbLf, " ")
      ' Remove tab spaces
      HTMLCode = HTMLCode.Replace(vbTab, " ")
      ' Normalize line breaks
      HTMLCode = HTMLCode.Replace(vbCr, "").Replace(vbLf, vbCrLf)
      ' Remove multiple white spaces from HTML
      HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "\s+", " ")
      ' Remove HEAD tag
      HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "<head.*?</head>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
      ' Remove any JavaScripts
      HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "<script.*?</script>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
      ' Replace separators with new lines
      HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "<DIV class=sep></DIV>", Environment.NewLine, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
      ' Remove DIV tags
      HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "</( )*div([^>])*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
      ' Opening and closing div tags are removed whatever their attributes. Separator divs were
      ' already turned into newlines just above, so they are not lost.
      HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "<( )*div([^>])*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
      ' Replace special characters like &, <, >, " etc.
      Dim sbHTML As New StringBuilder(HTMLCode)
      Dim OldWords As String() = {"&nbsp;", "&amp;", "&quot;", "&lt;", "&gt;", "&reg;", "&copy;", "&bull;", "&trade;"}
      Dim NewWords As String() = {" ", "&", """", "<", ">", "Â®", "Â©", "â€¢", "â„¢"}
      ' OldWords and NewWords are parallel arrays, so the entity at index i is replaced by the
      ' string at the same index.
      For i As Integer = 0 To OldWords.Length - 1
        sbHTML.Replace(OldWords(i), NewWords(i))
      Next
      ' Check if there are line breaks (<br>) or paragraph (<p>)
      sbHTML.Replace("<br>", vbLf & "<br>")
      sbHTML.Replace("<br ", vbLf & "<br ")
      sbHTML.Replace("<p ", vbLf & "<p ")
      ' Finally, remove all HTML tags and return plain text
      HTMLCode = sbHTML.ToString().Replace("<br>", vbCrLf).Replace("<BR>", vbCrLf).Replace("&nbsp;", " ")
      ' Strips only the listed inline and block tag names, in lowercase or uppercase. Any tag not
      ' on the list, such as a table tag, is left in the text. If any exception occurs, the
      ' function returns Nothing.
      HTMLCode = System.Text.RegularExpressions.Regex.Replace( _
             HTMLCode, "<\/?(?=i|b|u|sup|sub|ol|ul|li|br|h2|h3|h4|h5|span|div|p|a|img|blockquote|I|B|U|SUP|SUB|OL|UL|LI|BR|H2|H3|H4|H5|SPAN|DIV|P|A|IMG|BLOCKQUOTE)[^>]*\>", "", _
             RegexOptions.Compiled)
      Return HTMLCode
    Catch ex As Exception
      LogData(ex)
    End Try
    Return Nothing
  End Function

  ' Copies  clipboard
  Private Sub CopyReceive()
    ' Copies the selection in webrMail as plain text. If nothing is selected, or the selected HTML
    ' is blank, the method returns before the clipboard is cleared, so existing clipboard contents
    ' survive.
    Dim doc As IHTMLDocument2
    Dim sel As IHTMLTxtRange
    Try
      doc = CType(webrMail.Document.DomDocument, IHTMLDocument2)
      ' Retrieve current selection in the control's document and typecast to TextRange
      sel = CType(doc.selection.createRange, IHTMLTxtRange)
      ' Check if text from the document is being sel, return if not
      If sel.text Is Nothing Then
        Return
      End If
      ' Retrieve the text of the current selection
      Dim html As String = sel.htmlText.Trim
      ' Exit if text is empty
      If [String].IsNullOrEmpty(html) Then
        Return
      End If
      ' Store the selection in the clipboard
      Clipboard.Clear()
      Clipboard.SetText(HTMLToText(html), TextDataFormat.UnicodeText)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub


#Region "* [STEP #6 & 5] Timer for NOTIFICATION *"

  ''' <summary>
  ''' The handler is detached and the field set to Nothing. The next StartRemindNotificationTimer
  ''' call then builds a new timer rather than reusing a stopped one.
  ''' </summary>
  Private Sub StopRemindNotificationTimer()
    If _rnotificationTimer IsNot Nothing Then
      _rnotificationTimer.Stop()
      _rnotificationTimer.Enabled = False
      RemoveHandler _rnotificationTimer.Elapsed, AddressOf ThreadRemindNotificationTimerElapsed
      _rnotificationTimer = Nothing
    End If
  End Sub

  ''' <summary>
  ''' A new 5000 ms timer is created only when none exists. A call while a timer is already running
  ''' leaves it unchanged, so the countdown is not restarted.
  ''' </summary>
  Protected Sub StartRemindNotificationTimer()
    If _rnotificationTimer Is Nothing Then
      _rnotificationTimer = New System.Timers.Timer
      _rnotificationTimer.Enabled = True
      _rnotificationTimer.Interval = 5000
      AddHandler _rnotificationTimer.Elapsed, AddressOf ThreadRemindNotificationTimerElapsed
    End If
  End Sub

  ''' <summary>
  ''' Runs on the UI thread via BeginInvoke and stops the timer. The net effect is a single tick
  ''' about five seconds after the timer starts.
  ''' </summary>
  Private Sub NotificationReminderTimerElapsed()
    Try
      StopRemindNotificationTimer()
    Catch ex As Exception
      LogData(ex)
    End Try

  End Sub

  ''' <summary>
  ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so the work is marshalled to the
  ''' form's thread. A disposed form is skipped so that BeginInvoke is not called on a destroyed
  ''' handle.
  ''' </summary>
  Private Sub ThreadRemindNotificationTimerElapsed()
    Try
      If Me.IsDisposed = True Then Exit Sub
      Me.BeginInvoke(New MethodInvoker(AddressOf NotificationReminderTimerElapsed))
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Sub DisplayReminderNotification(ByVal str As String)
    Try
      StartRemindNotificationTimer()
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

#End Region

  Private Sub webrMail_mousedown(ByVal pEvtObj As IHTMLEventObj)
    Dim button As Integer = pEvtObj.button
  End Sub

#Region "  Draft & Check complete  "

  ''' <summary>
  ''' Example: TextFormat: Verdana|22|WHITE|B will be the style "COLOR: WHITE; FONT-FAMILY: Verdana; FONT-SIZE: 22pt; FONT-WEIGHT: bold"
  ''' </summary>
  Public Function ApplyTextStyle(ByVal textformat As String) As String
    ' Tokens are read by position: 0 is the font family, 1 the size in points, 2 the colour, and 3
    ' the style flags. For example, "Verdana|22|WHITE|BI" gives the converted colour, then "
    ' FONT-FAMILY: Verdana; FONT-SIZE: 22pt; FONT-WEIGHT: bold; FONT-STYLE: italic;".
    Dim sResult As String = ""
    Dim tokens As String() = textformat.Split("|"c)
    Dim C As Int16 = CShort(tokens.Length)
    ' The colour is converted through the template and written first, so in the output it comes
    ' before the font family even though it is the third token.
    If C > 2 Then
      tokens(2) = Template.ConvertTemplateForeColor(tokens(2))
      sResult = sResult & "COLOR: " & tokens(2) & ";"
    End If
    ' The font family is always emitted. An empty textformat splits into one empty token and
    ' yields " FONT-FAMILY: ;".
    sResult = sResult & " FONT-FAMILY: " & tokens(0) & ";"
    If C > 1 Then
      sResult = sResult & " FONT-SIZE: " & tokens(1) & "pt;"
    End If
    Try
      If C > 3 Then
        ' The flag checks are case-sensitive and independent. "BU" adds both bold and underline, a
        ' lowercase "b" adds nothing, and "R" adds right alignment.
        If tokens(3).Contains("B") Then
          sResult = sResult + " FONT-WEIGHT: bold;"
        End If
        If tokens(3).Contains("I") Then
          sResult = sResult + " FONT-STYLE: italic;"
        End If
        If tokens(3).Contains("U") Then
          sResult = sResult + " TEXT-DECORATION: underline;"
        End If
        If tokens(3).Contains("R") Then
          sResult = sResult + " TEXT-ALIGN: Right;"

        End If
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
    Return sResult
  End Function


#End Region


End Class
