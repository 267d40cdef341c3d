' Shows a mail message as a form that derives from the plugin Details base and implements
' IMailForm. It keeps per-form flags and strings for recipients, chat groups, attachments,
' priority and reply, reply-all or forward state. It reports itself as not a compose form and
' exposes its message id. The parameterless constructor builds the controls before styling them.
' The string constructor passes the id on with an empty second argument.
Partial Public Class frmMailDisplay
    Inherits BELREDOR.Plugin.Details
    Implements BELREDOR.Plugin.IMailForm

#Region "Audio"

#End Region


#Region "Normal Variable"
    Public minwin As Boolean = False
    Public dragging As Boolean = False
    Public _isFormClose As Boolean = False
    Public _replymail As Boolean = False

    Private usersname As String = ""
    Private _cgname As String = ""
    Private _chatgroupusers As String = ""
    Private _chatgroup As String = ""
    Private _ccchatgroupusers As String = ""
    Private _ccchatgroup As String = ""
    Private ToUsers As String = ""
    Private TogUsers As String = ""
    Private IsWindowsXPos As Boolean = False
    Private userrole As String = ""
    Private _fileattach As String = ""
    Private _from As String = ""
    Private _isSentAnnouncement As Boolean = False
    Private _tousers As String = ""
    Private _rmsg As String = ""
    Private _cclose As String = ""
    Private _mailsame As Boolean = False
    ''' <summary>
    ''' Priority starts as "L" until something sets it.
    ''' </summary>
    Private _mpriority As String = "L"
    Private _files As String = ""
    Private _afiles As String = ""
    Private _clickcc As Integer = 0
    Public ReplyClick As Boolean = False
    Public ReplyAllClick As Boolean = False
    Public ForwardClick As Boolean = False

    Private ccusers As Boolean = False
    Private colorchange As Boolean = False
    Private _displaymail As Boolean = False
    Private _txtformat As String = ""
    Private txtformat As String = ""
    Private _tusers As String = ""
    Private _defaultlang As String = "en"
#End Region

    Private _isSender As Boolean
    ''' <summary>
    ''' Two fixed labels for addressing everyone: "All Users" and "All Departments".
    ''' </summary>
    Private _allUsers As String() = New String() {"All Users", "All Departments"}

    Public ReadOnly Property IsCompose() As Boolean Implements BELREDOR.Plugin.IMailForm.IsCompose
        Get
            ' Always False for this form, so code working through IMailForm can tell it apart from
            ' a compose form.
            Return False
        End Get
    End Property

    Public ReadOnly Property MessgaeID() As String Implements BELREDOR.Plugin.IMailForm.MessgaeID
        Get
            Return _messageId
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' InitializeComponent must run first, since these calls and the icon setup below use
        ' controls it creates.
        SetBGColor()
        ControlsDoubleBuffered()
        Me.Icon = My.Resources.mail_32_new
        Me.Key = "NewMail"
        ' Only this constructor marks the form as the sender's.
        _isSender = True
        Me.ImageKey = "Mail"
        Me.lblOMicon.Image = My.Resources.mail_unsel3
        Me.Tag = "M"
        SetHeaderTitle()
    End Sub

    Public Sub New(ByVal msgid As String)
        Me.New(msgid, "")
    End Sub

End Class
