' Sets up the window that composes or shows a mail or an announcement, picking the mode in the
' constructors. Each mode sets Tag, Key, icons and the private fields that the rest of the class
' reads later. The reply constructor runs the parameterless constructor first, then fills the
' subject, recipient boxes and a quoted body from an open frmMailDisplay. The message-id
' constructors either look up a log record to choose the mode or are told it directly.
' Announcement data comes either from that record or from explicit arguments, and every
' designer-initialising constructor ends with SetHeaderTitle.
Imports System.Collections.Generic
Imports System.Drawing.Imaging
Imports System.Media
Imports System.Management
Imports System.Web
Imports System.Security

Imports Microsoft.VisualBasic

Imports BELREDOR.Common.Modcommon
Imports BELREDOR.Common.Func
Imports OM.Packet
Imports BELREDOR.Plugin
Imports BELREDOR.User.UserServices
Imports BELREDOR.OMDB
Imports System.Text
Imports BELREDOR.Common
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB.LogDBHelper

Partial Public Class frmMailCompose
    Inherits Details
    Implements IMailForm



    ''' <summary>
    ''' Recipient lookup table owned by this form; reply mode clears it before rebuilding the
    ''' recipient boxes, so no entries from a previous state carry over.
    ''' </summary>
    Private _mailUserTable As New Hashtable

#Region "Reply Mail"
#End Region

    ''' <summary>
    ''' replyMode 0 means reply, 1 reply all, and 2 forward. Any other value also gets the forward
    ''' subject prefix and heading, but none of the three click flags is set.
    ''' </summary>
    Public Sub New(ByVal source As frmMailDisplay, ByVal replyMode As Integer)
        Me.New()
        Try
            Dim keyPrefix As String = "ReplyMail_"
            Dim keyGuid As Guid = Guid.NewGuid()
            ' Makes the key unique per window by using the first 8 hex characters of a new GUID,
            ' giving keys like "ReplyMail_" plus 8 characters.
            Me.Key = keyPrefix & keyGuid.ToString("N").Substring(0, 8)

            If _currentUser Is Nothing Then
                _currentUser = GetCurrentUser()
            End If

            ' Reply all counts as a reply, so isReply covers modes 0 and 1, and isReplyAll narrows
            ' it to mode 1.
            Dim isReply As Boolean = replyMode = 0 OrElse replyMode = 1
            Dim isReplyAll As Boolean = replyMode = 1
            Dim subjectPrefix As String = If(isReply, ModCommon.ChangeLanguageForText("RE:"), ModCommon.ChangeLanguageForText("FWD:"))
            ' Old prefixes are removed before the new one is added, so replying to "RE: Hi" gives
            ' "RE: Hi" rather than "RE: RE: Hi"; Trim drops the trailing space when the subject is
            ' empty.
            Dim plainSubject As String = StripReplyPrefixes(source.lblSubjd.Text)
            txtSubject.Text = (subjectPrefix & " " & plainSubject).Trim()

            If isReply Then
                _mailUserTable.Clear()

                ' Walks backwards because RemoveAt shifts later indexes; a forward loop would skip
                ' the control after each removal. Only MailUsers boxes are removed, so other
                ' controls in the panel stay.
                For toIndex As Integer = FLPanelTo.Controls.Count - 1 To 0 Step -1
                    If TypeOf FLPanelTo.Controls(toIndex) Is MailUsers Then
                        FLPanelTo.Controls.RemoveAt(toIndex)
                    End If
                Next

                For ccIndex As Integer = FLPanelCC.Controls.Count - 1 To 0 Step -1
                    If TypeOf FLPanelCC.Controls(ccIndex) Is MailUsers Then
                        FLPanelCC.Controls.RemoveAt(ccIndex)
                    End If
                Next

                txtMailUsers.Text = ""
                txtCCusers.Text = ""

                ' Label texts may end with a ";" separator, which is trimmed so the name matches
                ' what AddMailUserBox expects.
                Dim senderName As String = source.lblSender.Text.Trim().TrimEnd(";"c)
                AddMailUserBox(senderName, False)

                ' Reply all adds the original To labels as To recipients and the CC labels as CC
                ' recipients, on top of the sender added above.
                If isReplyAll Then
                    For Each toControl As Control In source.FLPanelUsers.Controls
                        If TypeOf toControl Is Label Then
                            Dim toName As String = DirectCast(toControl, Label).Text.Trim().TrimEnd(";"c)
                            AddMailUserBox(toName, False)
                        End If
                    Next

                    For Each ccControl As Control In source.FLPanelCCUsers.Controls
                        If TypeOf ccControl Is Label Then
                            Dim ccName As String = DirectCast(ccControl, Label).Text.Trim().TrimEnd(";"c)
                            AddMailUserBox(ccName, True)
                        End If
                    Next
                End If

                ' The text boxes are rebuilt from the boxes actually present in the panels, so
                ' they reflect whatever AddMailUserBox accepted, not the raw label list. For
                ' example, two boxes "a" and "b" give "a;b;".
                Dim toBuilder As New StringBuilder()
                Dim ccBuilder As New StringBuilder()

                For Each toBox As Control In FLPanelTo.Controls
                    If TypeOf toBox Is MailUsers Then
                        toBuilder.Append(DirectCast(toBox, MailUsers).uname & ";")
                    End If
                Next

                For Each ccBox As Control In FLPanelCC.Controls
                    If TypeOf ccBox Is MailUsers Then
                        ccBuilder.Append(DirectCast(ccBox, MailUsers).uname & ";")
                    End If
                Next

                txtMailUsers.Text = toBuilder.ToString()
                txtCCusers.Text = ccBuilder.ToString()
            End If

            ' Three blank lines come first, and the caret is later set to position 0, so the user
            ' types above the quoted block.
            Dim body As New StringBuilder()
            body.AppendLine()
            body.AppendLine()
            body.AppendLine()
            body.AppendLine("-----" & ModCommon.ChangeLanguageForText(If(isReply, "Original Message Details", "Forward Message Details")) & "-----")
            body.AppendLine(ModCommon.ChangeLanguageForText("Sent Date:") & " " & source.lblSenton1.Text)
            If Not String.IsNullOrEmpty(source.lblSender.Text) Then
                body.AppendLine(ModCommon.ChangeLanguageForText("From:") & " " & source.lblSender.Text)
            End If

            ' Names are joined as "x; y; " and then the trailing space and ";" are trimmed, so the
            ' line reads "To: x; y"; the line is left out when there are no labels.
            Dim toNames As String = ""
            For Each toLabel As Control In source.FLPanelUsers.Controls
                If TypeOf toLabel Is Label Then
                    toNames = toNames & DirectCast(toLabel, Label).Text.Trim().TrimEnd(";"c) & "; "
                End If
            Next
            If toNames.Length > 0 Then
                body.AppendLine(ModCommon.ChangeLanguageForText("To:") & " " & toNames.TrimEnd().TrimEnd(";"c))
            End If

            Dim ccNames As String = ""
            For Each ccLabel As Control In source.FLPanelCCUsers.Controls
                If TypeOf ccLabel Is Label Then
                    ccNames = ccNames & DirectCast(ccLabel, Label).Text.Trim().TrimEnd(";"c) & "; "
                End If
            Next
            If ccNames.Length > 0 Then
                body.AppendLine(ModCommon.ChangeLanguageForText("CC:") & " " & ccNames.TrimEnd().TrimEnd(";"c))
            End If

            body.AppendLine(ModCommon.ChangeLanguageForText("Subject:") & " " & source.lblSubjd.Text)
            body.AppendLine()

            ' Reading the browser document can throw; that failure is swallowed so the quote still
            ' appears without the original body text.
            Try
                If source.webrMail.Document IsNot Nothing AndAlso source.webrMail.Document.Body IsNot Nothing Then
                    body.Append(source.webrMail.Document.Body.InnerText)
                End If
            Catch ex As Exception
            End Try

            txtMail.Text = body.ToString()
            txtMail.SelectionStart = 0
            txtMail.SelectionLength = 0

            ' These flags record which action opened the form; only one click flag can be true at
            ' a time.
            _replymail = isReply
            ReplyClick = replyMode = 0
            ReplyAllClick = replyMode = 1
            ForwardClick = replyMode = 2
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes reply and forward prefixes repeatedly, without regard to case, so "RE: fwd: Hello"
    ''' becomes "fwd: Hello" and then "Hello". Each pass restarts the scan after one removal. A null
    ''' subject becomes an empty string, and on an error the trimmed input is returned unchanged.
    ''' </summary>
    Private Function StripReplyPrefixes(ByVal subject As String) As String
        Try
            Dim result As String = If(subject, String.Empty).Trim()
            Dim prefixes As New List(Of String) From {"RE:", "FWD:", "FW:"}
            Dim replyPrefix As String = ModCommon.ChangeLanguageForText("RE:")
            Dim forwardPrefix As String = ModCommon.ChangeLanguageForText("FWD:")

            ' Localized prefixes are added only when they differ from the English ones, so both
            ' languages are stripped without duplicate checks.
            If Not String.IsNullOrEmpty(replyPrefix) AndAlso Not prefixes.Contains(replyPrefix) Then
                prefixes.Add(replyPrefix)
            End If
            If Not String.IsNullOrEmpty(forwardPrefix) AndAlso Not prefixes.Contains(forwardPrefix) Then
                prefixes.Add(forwardPrefix)
            End If

            Dim removed As Boolean = True
            While removed
                removed = False
                For Each prefix As String In prefixes
                    ' The empty check matters: StartsWith("") is always true, and with an empty
                    ' prefix the loop would never end.
                    If Not String.IsNullOrEmpty(prefix) AndAlso result.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                        result = result.Substring(prefix.Length).Trim()
                        removed = True
                        Exit For
                    End If
                Next
            End While

            Return result
        Catch ex As Exception
            LogData(ex)
            Return If(subject, String.Empty).Trim()
        End Try
    End Function

    ''' <summary>
    ''' Message id with no table name; the two-argument constructor handles the rest.
    ''' </summary>
    Public Sub New(ByVal msgid As String)
        Me.New(msgid, "")
    End Sub
    ''' <summary>
    ''' msgid may carry "id|flag|table". A flag of "S" marks the mail as sent, and the third part
    ''' overrides both _tablename and the tablename argument used in the lookup below.
    ''' </summary>
    Public Sub New(ByVal msgid As String, ByVal tablename As String)
        ' This call is required by the designer.
        InitializeComponent()
        Me.SetBGColor()
        Me.ControlsDoubleBuffered()

        ' Add any initialization after the InitializeComponent() call.

        If (msgid.Contains("|")) Then
            Dim splitVal As String() = msgid.Split("|"c)
            msgid = splitVal(0)
            If splitVal(1).Equals("S") Then
                _mailsent = True
            End If

            _tablename = splitVal(2)
            tablename = splitVal(2)

        End If

        ' If no log record is found, the form falls back to mail mode. Only a record whose IsMail
        ' is false switches it to announcement mode.
        Dim msg As UserLog = DBHelper.OMLOGDB.GetAnnouncementLogforRecentTab(msgid, tablename)
        If If(msg Is Nothing, True, msg.IsMail) Then
            _msgid = msgid
            Me.Key = String.Format("M_{0}", msgid)
            Me.ImageKey = "Mail"
            Me.Tag = "M"
            Me.Text = "Mail"
            lblOMicon.Image = My.Resources.mail_unsel3
            MyBase.Icon = My.Resources.mail_32_new
        Else

            Me.Tag = "A"
            Me.Key = "Announcement"
            Me.ImageKey = "Announcement"
            Me.Text = "Announcement"

            lblOMicon.Image = My.Resources.sound1
            lblOMicon.Width = 26
            MyBase.Icon = My.Resources.sound
            lblSend.Image = My.Resources.announcement2
            pnlAutoClose.Visible = True
            pnlbt.Visible = True
            tbrPresetMsg.Visible = True
            _messageId = msgid
            _tablename = tablename

            _from = msg.FromName
            _tousers = msg.ToName
            _isApiNotify = msg.IsApiNotify
            _receiveddate = ConvertDateString(msg.CreatedTime)
            _fileattach = msg.FilesAttached

            ' A stored attachment path, when present, replaces the FilesAttached value.
            If Not (String.IsNullOrEmpty(msg.Files_Attached_Path)) Then
                _fileattach = msg.Files_Attached_Path
            End If

            _rmsg = msg.Message

            ' API notifications with a title get that title in bold above the message as HTML
            ' markup.
            If _isApiNotify AndAlso Not String.IsNullOrEmpty(msg.ApiTitle) Then
                _rmsg = String.Format("<span style='font-weight:600'>{0}</span> <br /><br />{1}", msg.ApiTitle, _rmsg)
            End If

            _cclose = Nothing
            _remoteServerID = msg.RemoteServerID

            ' The sender's Jid and numeric user id are set only when the sender name resolves to a
            ' user; otherwise they keep their previous values.
            If Not GetUserByName(msg.FromName) Is Nothing Then
                _fromJid = GetUserByName(msg.FromName).JKey
                _uid = CInt(ModCommon.UserID(_fromJid.ToString()))
            End If

            ' A stored format string is converted with ApplyTextStyle; a null or empty one falls
            ' back to the default announcement style.
            If Not msg.MsgFormat Is Nothing AndAlso Not msg.MsgFormat.Equals("") Then
                _txtformat = ApplyTextStyle(msg.MsgFormat)
            Else
                setDefaultTextFormatforAnnouncement()
            End If

        End If
        SetHeaderTitle()

    End Sub
    ''' <summary>
    ''' Builds a CSS-style string (template foreground color, no decoration, normal style and
    ''' weight, Segoe UI at 10pt). It is used only when the txtformat member is null or empty, so a
    ''' format that is already set is kept.
    ''' </summary>
    Private Sub setDefaultTextFormatforAnnouncement()
        Try
            If txtformat Is Nothing OrElse txtformat = "" Then
                _txtformat = String.Format("COLOR: {0}; TEXT-DECORATION:{1}; FONT-STYLE:{2}; FONT-WEIGHT:{3}; FONT-FAMILY:{4}; FONT-SIZE:{5}pt",
                                                    FromColor(Template.FORE_COLOR),
                                                    "none",
                                                    "Normal",
                                                   "Normal",
                                                   "Segoe UI",
                                                   "10"
                                                   )
            End If
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Passes the host's new-tab count and overflow flag to the move-tab control so it can show its
    ''' notification state.
    ''' </summary>
    Private Sub frmMailCompose_SetMoveTabNotification(ByVal className As String, ByVal newTabCount As Integer, ByVal containsMoreTab As Boolean, ByVal containsNewTab As Boolean) Handles Me.SetMoveTabNotification
        Try
            ctrlSvMoveTab.NewTabCount = newTabCount
            ctrlSvMoveTab.ContainsMoreTab = containsMoreTab
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The header image and the move-tab control appear only in single-window view, while the close
    ''' label follows _defaultView instead. Announcements also get a narrower icon, aligned to the
    ''' left.
    ''' </summary>
    Private Sub ToggleHeaderControls()
        Try
            Dim isSingleWindowMode As Boolean = PLUGIN_HOST.GetSingleWindowView
            lblHeaderImage.Visible = isSingleWindowMode
            ctrlSvMoveTab.Visible = isSingleWindowMode
            lblHeaderClose.Visible = _defaultView

            If IsMail() Then
                lblHeaderImage.Image = My.Resources.c_mail_1
            Else
                lblHeaderImage.Image = My.Resources.announcement_s
            End If

            If isSingleWindowMode Then
                ' Title padding differs by one pixel between single-window and tabbed view.
                lblHeaderTitle.Padding = New Padding(6, 0, 0, 0)
            Else
                lblHeaderTitle.Padding = New Padding(7, 0, 0, 0)
            End If


            If (IsAnnouncement()) Then
                lblOMicon.ImageAlign = ContentAlignment.MiddleLeft
                lblOMicon.Padding = New Padding(4, 0, 0, 0)
                lblOMicon.Width = 24
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the plugin host to switch to the next tab; errors are logged rather than passed up.
    ''' </summary>
    Private Sub ctrlSvMoveTab_GoToNextTab()
        Try
            PLUGIN_HOST.MoveToNextTab()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Opens a mail directly in mail mode without a database lookup; the caller supplies the sent
    ''' flag and whether it opens in a new tab.
    ''' </summary>
    Public Sub New(ByVal msgid As String, ByVal tablename As String, ByVal mailsent As Boolean, ByVal newtab As Boolean)
        ' This call is required by the designer.
        InitializeComponent()
        Me.SetBGColor()

        Me.ControlsDoubleBuffered()
        ' Add any initialization after the InitializeComponent() call.

        _msgid = msgid
        _tablename = tablename
        _isSender = False
        _mailsent = mailsent
        _newtab = newtab
        Me.Key = String.Format("M_{0}", msgid)
        Me.ImageKey = "Mail"
        Me.Tag = "M"
        Me.Text = "Mail"

        lblOMicon.Image = My.Resources.mail_unsel3
        MyBase.Icon = My.Resources.mail_32_new

        SetHeaderTitle()

    End Sub

    ''' <summary>
    ''' Opens an announcement from explicit values instead of a log record; close1 is stored as the
    ''' auto-close value.
    ''' </summary>
    Public Sub New(ByVal messageID As String, ByVal from As String, ByVal fromKey As BELREDOR.Packet.Jid, ByVal receivedDate As DateTime, ByVal filesAttach As String, ByVal msg As String, ByVal close1 As String, ByVal isApiNotification As Boolean, ByVal apiColor As String, ByVal txtformat As String, ByVal remoteServerID As Long)
        ' This call is required by the designer.
        InitializeComponent()
        Me.SetBGColor()

        Me.ControlsDoubleBuffered()
        ' Add any initialization after the InitializeComponent() call.

        Me.Tag = "A"
        Me.Key = "Announcement"
        Me.ImageKey = "Announcement"
        Me.Text = "Announcement"
        lblOMicon.Image = My.Resources.sound1
        lblOMicon.Width = 26
        MyBase.Icon = My.Resources.sound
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
        ' The numeric user id is taken from the Jid only when one is given; with a null fromKey it
        ' keeps its previous value.
        If Not fromKey Is Nothing Then
            _uid = CInt(ModCommon.UserID(fromKey.ToString))
        End If

        _isApiNotify = isApiNotification
        _apiColor = apiColor
        _remoteServerID = remoteServerID

        ' Only a null txtformat triggers the default style; an empty string is still passed to
        ' ApplyTextStyle.
        If Not txtformat Is Nothing Then
            _txtformat = ApplyTextStyle(txtformat)
        Else
            setDefaultTextFormatforAnnouncement()
        End If
        SetHeaderTitle()
    End Sub

    ''' <summary>
    ''' Picks the tab icon, its file name and the plugin name from the current mode, so it should
    ''' run after the constructors have set the mode.
    ''' </summary>
    Private Sub SetTabImage()
        '' SetTabImage
        If IsMail() Then
            MyBase.TabImage = My.Resources.c_mail
            MyBase.TabImageName = "c_mail.png"
            Me.PluginName = "Mail"
        Else
            MyBase.TabImage = My.Resources.c_anno
            MyBase.TabImageName = "c_anno.png"
            Me.PluginName = "Announcement"
        End If
    End Sub

End Class
