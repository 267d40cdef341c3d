' Builds the form that composes or shows a mail or an announcement: it declares the form's state
' fields, several constructors, the header and tab-image helpers and the double-buffering setup.
' Every constructor first runs InitializeComponent, SetBGColor and ControlsDoubleBuffered, then
' picks a mode by setting Tag to "M" or "A" together with Key, ImageKey, Text and icons, and ends
' with SetHeaderTitle. The announcement paths also fill the private fields for sender, received
' date, attachments, message text and style, either from a log record or from arguments. The
' two-argument constructor decides the mode from that log record.
Imports BELREDOR.Common
Imports OM.Packet
Imports System.ComponentModel
Imports BELREDOR.User
Imports BELREDOR.File
Imports BELREDOR.OMDB.DTO


Partial Public Class frmAddMail
    Inherits BELREDOR.Plugin.Details

#Region "Def"

    Public minwin As Boolean = False
    Public dragging As Boolean = False
    Private _fileattach As String = "", _from As String = "", _tousers As String = "", _rmsg As String = "", _cclose As String = ""
    Private _cgname As String = "", _chatgroupusers As String = "", _chatgroup As String = "", _ccchatgroupusers As String = "", _ccchatgroup As String = ""
    Private ToUsers As String = "", TogUsers As String = ""
    Dim IsWindowsXPos As Boolean = False
    Public Mailusers As New Hashtable
    Private _Emails As New List(Of frmAddMail.MailUser)
    Private _removeEmails As New List(Of frmAddMail.MailUser)
    Dim userrole As String = ""
    Private _isSentAnnouncement As Boolean = False
    Private usersname As String = ""
    Private _mpriority As String = "L"
    Private _clickcc As Integer = 0

    Public ReplyClick As Boolean = False
    Public ReplyAllClick As Boolean = False
    Public ForwardClick As Boolean = False
    Public PrintClick As Boolean = False

    Private ccusers As Boolean = False
    Private colorchange As Boolean = False
    Private _displaymail As Boolean = False
    Private txtformat As String = ""

    ''' <summary>
    ''' In the constructors shown, only the announcement paths assign _messageId; the mail paths
    ''' store the id in _msgid instead.
    ''' </summary>
    Public Overloads ReadOnly Property MessgaeID() As String
        Get
            Return _messageId
        End Get
    End Property

    Dim _mailsame As Boolean = False
    Private _tusers As String = ""

    Dim _files As String = "", _afiles As String = ""
    Private _txtformat As String = ""
    Public EditMail As Boolean = False
    Public _isFormClose As Boolean = False
    Public _replymail As Boolean = False
    ''' <summary>
    ''' Holds exactly two fixed entries, "All Users" and "All Departments".
    ''' </summary>
    Dim _allUsers As String() = New String() {"All Users", "All Departments"}
#End Region


    ''' <summary>
    ''' Default constructor for composing a new mail: it marks the form as sender, uses the fixed
    ''' key "NewMail" and hides pnlbt, which the announcement paths show.
    ''' </summary>
    Sub New()
        InitializeComponent()
        SetBGColor()

        ControlsDoubleBuffered()
        Icon = My.Resources.Resources.mail_32_new
        Key = "NewMail"
        txtMailUsers.Tag = ""
        pnlbt.Visible = False
        _isSender = True
        ImageKey = "Mail"
        Me.lblOMicon.Image = My.Resources.Resources.mail_unsel3
        Me.Tag = "M"
        ' Add any initialization after the InitializeComponent() call.
        SetHeaderTitle()
    End Sub

    ''' <summary>
    ''' Passes an empty table name, so the two-argument constructor falls back to the table packed
    ''' in msgid, if there is one.
    ''' </summary>
    Sub New(msgid As String)
        Me.New(msgid, String.Empty)
    End Sub

    Dim _defaultlang As String = "en"

    Sub New(msgid As String, tablename As String)
        InitializeComponent()
        SetBGColor()
        ControlsDoubleBuffered()

        ' A packed id has the form "id|flag|table" and needs all three parts. For example,
        ' "123|S|T" gives msgid "123", sets _mailsent because the flag is "S", and sets _tablename
        ' to "T". A non-empty tablename argument still wins over the packed table.
        If msgid.Contains("|") Then
            Dim ss() As String = msgid.Split("|"c)
            msgid = ss(0)
            If ss(1).Equals("S") Then
                _mailsent = True
            End If
            _tablename = ss(2)
            If String.IsNullOrEmpty(tablename) Then tablename = _tablename
        End If

        ' The looked-up record decides the mode. No record, or IsMail true, gives a mail view
        ' keyed "M_<id>". IsMail false or unset (GetValueOrDefault yields False) gives an
        ' announcement built from the record.
        Dim mail As UserLog = DBHelper.OMLOGDB.GetAnnouncementLogforRecentTab(msgid, tablename)

        If mail Is Nothing OrElse mail.IsMail.GetValueOrDefault() Then

            _msgid = msgid
            Key = String.Format("M_{0}", msgid)
            ImageKey = "Mail"
            Me.Tag = "M"
            Text = "Mail"
            Me.lblOMicon.Image = My.Resources.Resources.mail_unsel3
            Icon = My.Resources.Resources.mail_32_new

        Else
            Me.Tag = "A"

            Key = "Announcement"
            ImageKey = "Announcement"
            Text = "Announcement"
            Me.lblOMicon.Image = My.Resources.Resources.sound1
            Icon = My.Resources.Resources.sound

            lblSend.Image = My.Resources.Resources.announcement2
            pnlAutoClose.Visible = True
            pnlbt.Visible = True
            tbrPresetMsg.Visible = True

            _messageId = msgid
            _tablename = tablename
            _from = mail.FromName
            _tousers = mail.ToName
            _isApiNotify = mail.IsApiNotify.Value
            _receiveddate = ConvertDateString(mail.CreatedTime)
            _fileattach = mail.FilesAttached
            ' A non-empty Files_Attached_Path replaces the FilesAttached value read just before
            ' it.
            If Not String.IsNullOrEmpty(mail.Files_Attached_Path) Then
                _fileattach = mail.Files_Attached_Path
            End If

            _rmsg = mail.Message
            ' For API notifications that have a title, the title is put in front of the message as
            ' a bold span followed by two line breaks.
            If _isApiNotify AndAlso Not String.IsNullOrEmpty(mail.ApiTitle) Then
                _rmsg = String.Format("<span style='font-weight:600'>{0}</span> <br /><br />{1}", mail.ApiTitle, _rmsg)
            End If

            _cclose = Nothing
            _remoteServerID = mail.RemoteServerID.Value
            ' When no user matches FromName, _fromJid and _uid keep their previous values.
            If UserServices.GetUserByName(mail.FromName) IsNot Nothing Then
                _fromJid = UserServices.GetUserByName(mail.FromName).JKey
                _uid = CInt(ModCommon.UserID(_fromJid.ToString))
            End If

            ' Both Nothing and "" count as having no stored format, so either one falls back to
            ' the default style.
            If mail.MsgFormat IsNot Nothing AndAlso Not mail.MsgFormat.Equals("") Then
                _txtformat = ApplyTextStyle(mail.MsgFormat)
            Else
                setDefaultTextFormatforAnnouncement()
            End If

        End If

        SetHeaderTitle()
    End Sub

    ''' <summary>
    ''' Checks the txtformat field rather than _txtformat. When that field is empty, _txtformat gets
    ''' a CSS-like style: fore color from Template.FORE_COLOR, no decoration, normal style and
    ''' weight, Segoe UI at 10pt.
    ''' </summary>
    Private Sub setDefaultTextFormatforAnnouncement()
        Try
            If String.IsNullOrEmpty(txtformat) Then
                _txtformat = String.Format("COLOR: {0}; TEXT-DECORATION:{1}; FONT-STYLE:{2}; FONT-WEIGHT:{3}; FONT-FAMILY:{4}; FONT-SIZE:{5}pt", _
                                           FromColor(Template.FORE_COLOR), "none", "Normal", "Normal", "Segoe UI", "10")
            End If
        Catch ex As Exception

            Func.LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Copies the host's tab counts onto ctrlSvMoveTab so it can show how many tabs are new and
    ''' whether more exist.
    ''' </summary>
    Private Sub frmAddMail_SetMoveTabNotification(className As String, newTabCount As Integer, containsMoreTab As Boolean, containsNewTab As Boolean) Handles Me.SetMoveTabNotification
        Try

            ctrlSvMoveTab.NewTabCount = newTabCount
            ctrlSvMoveTab.ContainsMoreTab = containsMoreTab

        Catch ex As Exception

            Func.LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' The header image and the move-tab control are shown only in single-window view. The title
    ''' padding is then 6 pixels, otherwise 7, and the header icon follows IsMail.
    ''' </summary>
    Private Sub ToggleHeaderControls()
        Try
            Dim _SingleTabWindow As Boolean = ModCommon.PLUGIN_HOST.GetSingleWindowView()
            lblHeaderImage.Visible = _SingleTabWindow
            ctrlSvMoveTab.Visible = _SingleTabWindow

            If IsMail() Then
                lblHeaderImage.Image = My.Resources.c_mail_1
            Else
                lblHeaderImage.Image = My.Resources.announcement_s
            End If

            If _SingleTabWindow Then
                lblHeaderTitle.Padding = New Padding(6, 0, 0, 0)
            Else
                lblHeaderTitle.Padding = New Padding(7, 0, 0, 0)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the control's request to the plugin host, which does the actual tab switch.
    ''' </summary>
    Private Sub ctrlSvMoveTab_GoToNextTab() Handles ctrlSvMoveTab.GoToNextTab
        Try
            ModCommon.PLUGIN_HOST.MoveToNextTab()

        Catch ex As Exception

            Func.LogData(ex)

        End Try
    End Sub


    ''' <summary>
    ''' Used for the recent tab. It always opens in mail mode with no database lookup, and it
    ''' records _mailsent and _newtab as given, with the form marked as receiver.
    ''' </summary>
    Sub New(msgid As String, tablename As String, mailsent As Boolean, newtab As Boolean)
        'For recent tab
        InitializeComponent()
        SetBGColor()
        ControlsDoubleBuffered()
        _msgid = msgid
        _tablename = tablename

        _isSender = False
        _mailsent = mailsent
        _newtab = newtab
        Key = String.Format("M_{0}", msgid)
        ImageKey = "Mail"
        Me.Tag = "M"
        Text = "Mail"
        Me.lblOMicon.Image = My.Resources.Resources.mail_unsel3
        Icon = My.Resources.Resources.mail_32_new

        SetHeaderTitle()
    End Sub

    ''' <summary>
    ''' Builds an announcement directly from a received notification. It always uses announcement
    ''' mode and shows the auto-close panel, pnlbt and the preset-message toolbar.
    ''' </summary>
    Sub New(messageID As String, from As String, fromKey As BELREDOR.Packet.Jid, receivedDate As DateTime, filesAttach As String, msg As String, close1 As String, isApiNotification As Boolean, apiColor As String, txtformat As String, remoteServerID As Long) 'for api notify

        InitializeComponent()
        SetBGColor()
        ControlsDoubleBuffered()

        ' Add any initialization after the InitializeComponent() call.
        Me.Tag = "A"
        Key = "Announcement"
        ImageKey = "Announcement"
        Text = "Announcement"
        Me.lblOMicon.Image = My.Resources.Resources.sound1
        Icon = My.Resources.Resources.sound

        lblSend.Image = My.Resources.Resources.announcement2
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
        ' With no sender key, _uid is left unchanged.
        If fromKey IsNot Nothing Then
            _uid = CInt(ModCommon.UserID(fromKey.ToString))
        End If
        _isApiNotify = isApiNotification
        _apiColor = apiColor
        _remoteServerID = remoteServerID

        ' Only Nothing selects the default style here. An empty string is still passed to
        ' ApplyTextStyle, unlike the record path above, which treats "" as missing.
        If Not txtformat Is Nothing Then
            _txtformat = ApplyTextStyle(txtformat)
        Else
            setDefaultTextFormatforAnnouncement()
        End If

        SetHeaderTitle()
    End Sub

    ''' <summary>
    ''' Picks the tab image, its file name and PluginName from IsMail, so Tag must already be set
    ''' before this runs.
    ''' </summary>
    Private Sub SetTabImage()
        If IsMail() Then
            TabImage = My.Resources.c_mail
            TabImageName = "c_mail.png"
            PluginName = "Mail"
        Else
            TabImage = My.Resources.c_anno
            TabImageName = "c_anno.png"
            PluginName = "Announcement"
        End If
    End Sub

    ''' <summary>
    ''' Dobule buffer Controls to decrease UI flickering
    ''' </summary>
    Private Sub ControlsDoubleBuffered()
        Try
            Me.DoubleBuffered = True
            ' After the recursive pass over all child controls, the grid, flow panels, user text
            ' boxes and main panels are each double-buffered again explicitly through
            ' Moddoublebuffer.
            DoubleBufferedToAllControls(Me)
            Moddoublebuffer.DoubleBuffered(dgvUsers)
            Moddoublebuffer.DoubleBuffered(FLPanelTo)
            Moddoublebuffer.DoubleBuffered(FLPanelCC)
            Moddoublebuffer.DoubleBuffered(txtMailUser2)
            Moddoublebuffer.DoubleBuffered(txtMailUserCC2)
            Moddoublebuffer.DoubleBuffered(pnlDisplay)
            Moddoublebuffer.DoubleBuffered(pnldisl)
            Moddoublebuffer.DoubleBuffered(pnlAttach)
            Moddoublebuffer.DoubleBuffered(pnlBottom)
            Moddoublebuffer.DoubleBuffered(pnlAutoClose)
            Moddoublebuffer.DoubleBuffered(pnlCompose)
            Moddoublebuffer.DoubleBuffered(pnlSubject)
            Moddoublebuffer.DoubleBuffered(pnlToolBar)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


End Class
