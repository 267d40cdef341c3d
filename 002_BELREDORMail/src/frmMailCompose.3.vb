' Sets up the mail and announcement form for each way it can be opened: as a reply, reply-all or
' forward of a displayed mail, as an existing item looked up by id, as a new mail or draft, or as
' a received announcement built from passed-in values. Most constructors run InitializeComponent,
' SetBGColor and ControlsDoubleBuffered. They then fill the shared private fields (_msgid,
' _tablename, _rmsg, _txtformat and the like) and set Key, ImageKey, Tag ("M" for mail, "A" for
' announcement) and icons. Most finish with SetHeaderTitle. The toolbar handlers,
' ToggleHeaderControls and SetTabImage later adjust the header and tab to match.
Imports BELREDOR.Common
Imports BELREDOR.DAO
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Packet
Imports System.Text
Imports BELREDOR.User
Imports BELREDOR.OMDB

Partial Public Class frmMailCompose
    Inherits BELREDOR.Plugin.Details

#Region "Init Compose"

    ''' <summary>
    ''' Builds a reply or forward from an open mail. replyMode 0 is reply, 1 is reply-all and 2 is
    ''' forward. Any other value is treated like forward for the prefix and quoted header, but
    ''' leaves all three click flags False.
    ''' </summary>
    Public Sub New(ByVal source As frmMailDisplay, ByVal replyMode As Integer)
        Me.New()

        Try

            'Reply And Forward Window

            Dim _key As String = "ReplyMail_"
            Dim keyGuid As Guid = Guid.NewGuid
            ' The "N" format gives 32 hex digits with no hyphens, so the key looks like
            ' "ReplyMail_3f2a9c1b". Each reply window gets its own key even when it answers the
            ' same mail.
            MyBase.Key = _key + keyGuid.ToString("N").Substring(0, 8)

            ' The current user is fetched only when not already set, so an existing value is kept.
            If _currentUser Is Nothing Then
                _currentUser = BELREDOR.User.UserServices.GetCurrentUser()
            End If

            Dim isReply As Boolean = (replyMode = 0 OrElse replyMode = 1)

            Dim toAllUsers As Boolean = (replyMode = 1)

            Dim _subject As String = If(isReply, ModCommon.ChangeLanguageForText("RE:"), ModCommon.ChangeLanguageForText("FWD:"))

            'Subject

            Dim originalSubject = StripReplyPrefixes(source.lblSubjd.Text)
            ' Existing prefixes are stripped before the new one is added, so replying to "RE: RE:
            ' Plan" gives "RE: Plan". An empty original subject leaves just "RE:" after Trim.
            Me.txtSubject.Text = (_subject & " " & originalSubject).Trim

            'Sender

            If isReply Then
                'Re and ReA
                Mailusers.Clear()

                ' The loop walks backwards because RemoveAt shifts later indexes down, and a
                ' forward loop would skip the control after each removal. Only MailUsers boxes are
                ' removed, and any other controls in the panel stay.
                For i As Integer = FLPanelTo.Controls.Count - 1 To 0 Step -1

                    If TypeOf FLPanelTo.Controls(i) Is MailUsers Then
                        FLPanelTo.Controls.RemoveAt(i)
                    End If

                Next

                For i As Integer = FLPanelCC.Controls.Count - 1 To 0 Step -1

                    If TypeOf FLPanelCC.Controls(i) Is MailUsers Then
                        FLPanelCC.Controls.RemoveAt(i)
                    End If

                Next

                txtMailUsers.Text = ""
                txtCCusers.Text = ""

                ' The sender label may end in a separator, so "name;" becomes "name" before it is
                ' added as a recipient.
                Dim uname As String = source.lblSender.Text.Trim.TrimEnd(";"c)

                ' The sender goes in with False here. The source's CC labels below are added with
                ' True.
                AddMailUserBox(uname, False)

                If toAllUsers Then

                    'Users
                    For Each ctrl As Control In source.FLPanelUsers.Controls

                        ' Only Label controls in the source panels carry recipient names, and any
                        ' other control there is skipped.
                        If TypeOf ctrl Is Label Then

                            Dim parentName As String = (TryCast(ctrl, Label).Text).Trim.TrimEnd(";"c)

                            AddMailUserBox(parentName, False)
                        End If
                    Next

                    'CCUsers
                    For Each ctrl As Control In source.FLPanelCCUsers.Controls

                        If TypeOf ctrl Is Label Then

                            Dim parentName As String = (TryCast(ctrl, Label).Text).Trim.TrimEnd(";"c)

                            AddMailUserBox(parentName, True)

                        End If

                    Next

                End If

                'Add Users
                Dim mailto As New StringBuilder
                Dim mailcc As New StringBuilder

                'Build To-Users
                For Each ctrl As Control In FLPanelTo.Controls
                    ' The text boxes are rebuilt from whatever MailUsers boxes the panels now
                    ' hold, each name followed by ";". Two To boxes give "a;b;".
                    If TypeOf ctrl Is MailUsers Then
                        mailto.Append(CType(ctrl, MailUsers).uname & ";")
                    End If
                Next

                'Build CC-Users
                For Each ctrl As Control In FLPanelCC.Controls
                    If TypeOf ctrl Is MailUsers Then
                        mailcc.Append(CType(ctrl, MailUsers).uname & ";")
                    End If
                Next

                txtMailUsers.Text = mailto.ToString
                txtCCusers.Text = mailcc.ToString

            End If

            ' Three blank lines come before the quoted header, leaving space for the user's own
            ' text above it.
            Dim mailOriginal As New StringBuilder
            mailOriginal.AppendLine()
            mailOriginal.AppendLine()
            mailOriginal.AppendLine()

            mailOriginal.AppendLine("-----" & ModCommon.ChangeLanguageForText(If(isReply, "Original Message Details", "Forward Message Details")) & "-----")

            mailOriginal.AppendLine(ModCommon.ChangeLanguageForText("Sent Date:") & " " & source.lblSenton1.Text)

            If Not String.IsNullOrEmpty(source.lblSender.Text) Then
                mailOriginal.AppendLine(ModCommon.ChangeLanguageForText("From:") & " " & source.lblSender.Text)
            End If

            'To Users

            Dim _to As String = ""
            For Each ctrl As Control In source.FLPanelUsers.Controls
                If TypeOf ctrl Is Label Then

                    Dim parentName As String = (TryCast(ctrl, Label).Text).Trim.TrimEnd(";"c)

                    _to += parentName & "; "

                End If
            Next

            If _to.Length > 0 Then
                mailOriginal.AppendLine(ModCommon.ChangeLanguageForText("To:") & " " & _to.TrimEnd.TrimEnd(";"c))

            End If

            'CC Users
            Dim _ccuser As String = ""
            For Each ctrl As Control In source.FLPanelCCUsers.Controls
                If TypeOf ctrl Is Label Then

                    Dim parentName As String = (TryCast(ctrl, Label).Text).Trim.TrimEnd(";"c)

                    _ccuser += parentName & "; "
                End If
            Next

            ' The CC line follows the same joining and trimming as To, and is omitted when the
            ' source has no CC labels.
            If _ccuser.Length > 0 Then
                mailOriginal.AppendLine(ModCommon.ChangeLanguageForText("CC:") & " " & _ccuser.TrimEnd.TrimEnd(";"c))
            End If

            mailOriginal.AppendLine(ModCommon.ChangeLanguageForText("Subject:") & " " & source.lblSubjd.Text)

            mailOriginal.AppendLine()

            'Mail Body
            Try
                ' The original body is copied as plain InnerText, not HTML. Any failure reading
                ' the browser document is swallowed, so the quoted header is still written.
                If source.webrMail.Document IsNot Nothing AndAlso
                    source.webrMail.Document.Body IsNot Nothing Then

                    mailOriginal.Append(source.webrMail.Document.Body.InnerText)

                End If
            Catch ex As Exception

            End Try

            txtMail.Text = mailOriginal.ToString()
            ' The caret is placed at the very start so typing lands above the quoted original.
            txtMail.SelectionStart = 0
            txtMail.SelectionLength = 0

            _replymail = isReply

            ' For modes 0 to 2 exactly one of these flags is True.
            ReplyClick = (replyMode = 0)
            ReplyAllClick = (replyMode = 1)
            ForwardClick = (replyMode = 2)

        Catch ex As Exception

            ' Errors are logged and not rethrown, so the window may open with only the fields
            ' filled before the failure.
            Func.LogData(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Removes leading "RE:", "FWD:", "FW:" and their translated forms, ignoring case, over and
    ''' over until none matches. For example "Re: fw: Plan" becomes "fw: Plan" and then "Plan".
    ''' After each removal Exit For restarts the scan from the first prefix, because the text has
    ''' changed. A null subject is treated as empty. On any exception the input is returned trimmed
    ''' and unstripped.
    ''' </summary>
    Private Function StripReplyPrefixes(ByVal subject As String) As String

        Try
            Dim cleaned As String = (If(subject, String.Empty)).Trim()
            Dim prefixes As New List(Of String)(New String() {"RE:", "FWD:", "FW:"})

            Dim translatedReply As String = ModCommon.ChangeLanguageForText("RE:")
            Dim translatedForward As String = ModCommon.ChangeLanguageForText("FWD:")

            ' Translated prefixes are added only when non-empty and not already listed, which
            ' avoids duplicate checks.
            If Not String.IsNullOrEmpty(translatedReply) AndAlso Not prefixes.Contains(translatedReply) Then
                prefixes.Add(translatedReply)
            End If

            If Not String.IsNullOrEmpty(translatedForward) AndAlso Not prefixes.Contains(translatedForward) Then
                prefixes.Add(translatedForward)
            End If

            Dim changed As Boolean = True
            While changed
                changed = False
                For Each prefix In prefixes
                    If Not String.IsNullOrEmpty(prefix) AndAlso cleaned.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                        cleaned = cleaned.Substring(prefix.Length).Trim()
                        changed = True
                        Exit For
                    End If
                Next
            End While

            Return cleaned
        Catch ex As Exception
            Func.LogData(ex)
            Return (If(subject, String.Empty)).Trim()
        End Try
    End Function

    'New Email Message Opened
    Public Sub New(ByVal msgid As String)
        ' Opening with only an id passes an empty table name to the two-argument constructor.
        Me.New(msgid, "")

    End Sub

    'Open New Email/Announcement
    Public Sub New(ByVal msgid As String, ByVal tablename As String)

        'Existing Email/Announcement

        MyBase.New()


        Me.InitializeComponent()

        SetBGColor()

        ControlsDoubleBuffered()


        ' An id with a pipe is read as "id|flag|table". A second part of "S" marks the mail as
        ' sent, and the third part replaces the tablename argument. Such an id needs at least
        ' three parts.
        If msgid.Contains("|") Then
            Dim _str As String() = msgid.Split("|"c)
            msgid = _str(0)
            If _str(1).Equals("S") Then
                _mailsent = True
            End If
            _tablename = _str(2)
            tablename = _str(2)
        End If

        ' The log entry decides the mode. If it is missing, or its IsMail is true, the item opens
        ' as mail. Otherwise it opens as an announcement filled from the entry.
        Dim _ann As UserLog = OMLOGDB.GetAnnouncementLogforRecentTab(msgid, tablename)

        ' If() short-circuits here, so IsMail is read only when a log entry was found.
        If If(_ann Is Nothing, True, _ann.IsMail) Then

            _msgid = msgid
            MyBase.Key = String.Format("M_{0}", msgid)
            MyBase.ImageKey = "Mail"
            Me.Tag = "M"
            Me.Text = "Mail"

            Me.lblOMicon.Image = My.Resources.mail_unsel3
            Me.Icon = My.Resources.mail_32_new
        Else

            Me.Tag = "A"
            MyBase.Key = "Announcement"
            MyBase.ImageKey = "Announcement"
            Me.Text = "Announcement"
            Me.lblOMicon.Image = My.Resources.sound1
            Me.lblOMicon.Width = 26
            Me.Icon = My.Resources.sound
            lblSend.Image = My.Resources.announcement2
            pnlAutoClose.Visible = True
            pnlbt.Visible = True
            tbrPresetMsg.Visible = True
            _messageId = msgid
            _tablename = tablename
            _from = _ann.FromName
            _tousers = _ann.ToName
            _isApiNotify = _ann.IsApiNotify.Value
            _receiveddate = BELREDOR.Common.Modcommon.ConvertDateString(_ann.CreatedTime)


            _fileattach = _ann.FilesAttached

            ' A non-empty attachment path takes precedence over FilesAttached.
            If Not String.IsNullOrEmpty(_ann.Files_Attached_Path) Then
                _fileattach = _ann.Files_Attached_Path
            End If

            _rmsg = _ann.Message


            If _isApiNotify Then
                If Not String.IsNullOrEmpty(_ann.ApiTitle) Then
                    ' For API notifications that have a title, the title is prepended in bold
                    ' HTML, followed by two line breaks and then the message.
                    _rmsg = $"<span style='font-weight:600'>{_ann.ApiTitle}</span> <br /><br />{ _rmsg}"
                End If
            End If


            _cclose = Nothing
            _remoteServerID = _ann.RemoteServerID.Value
            ' _fromJid and _uid are set only when the sender name resolves to a known user.
            ' Otherwise they keep their prior values.
            If UserServices.GetUserByName(_ann.FromName) IsNot Nothing Then
                _fromJid = UserServices.GetUserByName(_ann.FromName).JKey
                _uid = CInt(UserID(_fromJid.ToString()))
            End If

            ' A stored format that is null or "" falls back to the default announcement style.
            If _ann.MsgFormat IsNot Nothing AndAlso Not _ann.MsgFormat.Equals("") Then
                _txtformat = Me.ApplyTextStyle(_ann.MsgFormat)
            Else
                Me.setDefaultTextFormatforAnnouncement()
            End If

        End If

        Me.SetHeaderTitle()

    End Sub

    ''' <summary>
    ''' Fills _txtformat with a default style string only when txtformat is empty. The result looks
    ''' like "COLOR: …; TEXT-DECORATION:none; FONT-STYLE:Normal; FONT-WEIGHT:Normal;
    ''' FONT-FAMILY:Segoe UI; FONT-SIZE:10pt", with the colour taken from Template.FORE_COLOR.
    ''' </summary>
    Private Sub setDefaultTextFormatforAnnouncement()
        Try

            If String.IsNullOrEmpty(txtformat) Then
                _txtformat = String.Format("COLOR: {0}; TEXT-DECORATION:{1}; FONT-STYLE:{2}; FONT-WEIGHT:{3}; FONT-FAMILY:{4}; FONT-SIZE:{5}pt", BELREDOR.Common.Modcommon.FromColor(Template.FORE_COLOR), "none", "Normal", "Normal", "Segoe UI", "10")
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    'Toolbar
    Private Sub frmMailCompose_SetMoveTabNotification(className As String, newTabCount As Integer, containsMoreTab As Boolean, containsNewTab As Boolean) Handles Me.SetMoveTabNotification
        ' Passes the host's tab counts on to the move-tab control so it can show them.
        Try

            ctrlSvMoveTab.NewTabCount = newTabCount
            ctrlSvMoveTab.ContainsMoreTab = containsMoreTab

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The header image and move-tab control show only in single-window view, and the close label
    ''' follows _defaultView. The title padding is 6 in single view and 7 otherwise. Announcements
    ''' also get a narrower, left-aligned icon.
    ''' </summary>
    Private Sub ToggleHeaderControls()
        Try

            Dim IsSingle = PLUGIN_HOST.GetSingleWindowView

            lblHeaderImage.Visible = IsSingle

            ctrlSvMoveTab.Visible = IsSingle

            lblHeaderClose.Visible = _defaultView

            If IsMail() Then
                lblHeaderImage.Image = My.Resources.c_mail_1


            Else
                lblHeaderImage.Image = My.Resources.announcement_s


            End If
            If IsSingle Then
                lblHeaderTitle.Padding = New Padding(6, 0, 0, 0)
            Else
                lblHeaderTitle.Padding = New Padding(7, 0, 0, 0)
            End If
            If IsAnnouncement() Then
                lblOMicon.ImageAlign = ContentAlignment.MiddleLeft
                lblOMicon.Padding = New Padding(4, 0, 0, 0)
                lblOMicon.Width = 24
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Moving to the next tab is handed to the plugin host, and any error is only logged.
    ''' </summary>
    Private Sub ctrlSvMoveTab_GoToNextTab() Handles ctrlSvMoveTab.GoToNextTab
        Try
            PLUGIN_HOST.MoveToNextTab()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    'New; Draft
    Public Sub New(ByVal msgid As String, ByVal tablename As String, ByVal mailsent As Boolean, ByVal newtab As Boolean)

        ' Opens a new mail or a draft straight from the given values, with no log lookup, so this
        ' path is always mail.
        MyBase.New()


        Me.InitializeComponent()

        SetBGColor()

        ControlsDoubleBuffered()

        _msgid = msgid
        _tablename = tablename
        ' _isSender is cleared here. The sent state comes only from the mailsent argument.
        _isSender = False
        _mailsent = mailsent
        _newtab = newtab


        MyBase.Key = String.Format("M_{0}", msgid)
        MyBase.ImageKey = "Mail"

        Me.Tag = "M"

        Me.Text = "Mail"

        Me.lblOMicon.Image = My.Resources.mail_unsel3
        Me.Icon = My.Resources.mail_32_new

        Me.SetHeaderTitle()
    End Sub

    'New Announcement Opened
    Public Sub New(ByVal messageID As String,
                   ByVal from As String,
                   ByVal fromKey As BELREDOR.Packet.Jid,
                   ByVal receivedDate As Date,
                   ByVal filesAttach As String,
                   ByVal msg As String,
                   ByVal close1 As String,
                   ByVal isApiNotification As Boolean,
                   ByVal apiColor As String,
                   ByVal txtformat As String,
                   ByVal remoteServerID As Int64)


        ' Builds a received announcement directly from the caller's values instead of reading a
        ' log entry, so the Tag, Key and icons are always set for an announcement.
        MyBase.New()


        Me.InitializeComponent()

        SetBGColor()

        ControlsDoubleBuffered()


        Me.Tag = "A"

        MyBase.Key = "Announcement"
        MyBase.ImageKey = "Announcement"
        Me.Text = "Announcement"

        Me.lblOMicon.Image = My.Resources.sound1

        Me.lblOMicon.Width = 26

        Me.Icon = My.Resources.sound
        lblSend.Image = My.Resources.announcement2

        pnlAutoClose.Visible = True
        pnlbt.Visible = True
        tbrPresetMsg.Visible = True

        _isSender = False

        _messageId = messageID
        _from = from
        _receiveddate = receivedDate

        _fileattach = filesAttach
        _rmsg = msg
        _cclose = close1
        _fromJid = fromKey
        ' _uid is derived only when a sender Jid is supplied, and is otherwise left unchanged.
        If fromKey IsNot Nothing Then
            _uid = CInt(UserID(fromKey.ToString()))
        End If
        _isApiNotify = isApiNotification
        _apiColor = apiColor
        _remoteServerID = remoteServerID

        ' Only Nothing selects the default style here. An empty string still goes through
        ' ApplyTextStyle, whereas the log-based constructor treats "" as missing.
        If txtformat IsNot Nothing Then
            _txtformat = Me.ApplyTextStyle(txtformat)
        Else
            Me.setDefaultTextFormatforAnnouncement()
        End If

        Me.SetHeaderTitle()
    End Sub

    ''' <summary>
    ''' Chooses the tab image, its file name and the plugin name by whether the form is mail or
    ''' announcement.
    ''' </summary>
    Private Sub SetTabImage()
        If IsMail() Then
            MyBase.TabImage = My.Resources.c_mail
            MyBase.TabImageName = "c_mail.png"

            MyBase.PluginName = "Mail"
        Else
            MyBase.TabImage = My.Resources.c_anno
            MyBase.TabImageName = "c_anno.png"

            MyBase.PluginName = "Announcement"
        End If


    End Sub

#End Region

End Class
