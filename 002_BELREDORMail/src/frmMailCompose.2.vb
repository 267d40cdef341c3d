' Holds the state of a compose-mail form that the host reaches through the IMailForm interface,
' plus a constructor that sets the form up. Fields track the recipient and group strings, the
' reply, reply-all, forward and print flags, and message options. The constructor builds the
' designer controls first and then sets the form's key, icons, tag and header.
Imports BELREDOR.Plugin

Partial Public Class frmMailCompose
    Inherits BELREDOR.Plugin.Details
    Implements BELREDOR.Plugin.IMailForm

    Public minwin As Boolean = False

    Public dragging As Boolean = False

    Public _isFormClose As Boolean = False

    Public _replymail As Boolean = False

    Dim usersname As String = ""
    Dim _cgname As String = ""
    Dim _chatgroupusers As String = ""
    Dim _chatgroup As String = ""
    Dim _ccchatgroupusers As String = ""
    Dim _ccchatgroup As String = ""

    Dim ToUsers As String = ""
    Dim TogUsers As String = ""

    Dim IsWindowsXPos As Boolean = False
    Public Mailusers As New Hashtable
    Private _Emails As New List(Of MailUser)
    Private _removeEmails As New List(Of MailUser)
    Dim userrole As String = ""

    Private _fileattach As String = ""
    Private _from As String = ""
    Private _isSentAnnouncement As Boolean = False
    Private _tousers As String = ""
    Private _rmsg As String = ""
    Private _cclose As String = ""
    Private Shadows _mailsame As Boolean = False

    Private _mpriority As String = "L"

    Private _files As String = ""
    Private _afiles As String = ""
    ''' <summary>
    ''' Read-only through the interface, so callers can read the message id but can't set it through
    ''' this property.
    ''' </summary>
    Public ReadOnly Property MessgaeID() As String Implements Plugin.IMailForm.MessgaeID
        Get
            Return _messageId
        End Get

    End Property

    Private _clickcc As Integer = 0

    Public ReplyClick As Boolean = False
    Public ReplyAllClick As Boolean = False
    Public ForwardClick As Boolean = False
    Public PrintClick As Boolean = False


    Private ccusers As Boolean = False
    Private colorchange As Boolean = False

    Private _displaymail As Boolean = False
    Private _txtformat As String = ""
    Private txtformat As String = ""
    Dim _tusers As String = ""

    Public EditMail As Boolean = False
    ''' <summary>
    ''' Returns True for every instance, whatever EditMail or the reply flags hold.
    ''' </summary>
    Public ReadOnly Property IsCompose As Boolean Implements Plugin.IMailForm.IsCompose
        Get
            Return True
        End Get
    End Property
    Private _defaultlang As String = "en"

    Private _allUsers() As String = {"All Users", "All Departments"}


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetBGColor()
        ' Every step from here on runs after InitializeComponent, because txtMailUsers, pnlbt and
        ' lblOMicon exist only once that call has created them.
        ControlsDoubleBuffered()
        Me.Icon = My.Resources.Resources.mail_32_new
        Key = "NewMail"
        txtMailUsers.Tag = ""
        ' The pnlbt panel starts hidden on every new form.
        pnlbt.Visible = False
        _isSender = True
        ImageKey = "Mail"
        lblOMicon.Image = My.Resources.Resources.mail_unsel3
        Me.Tag = "M"
        SetHeaderTitle()
    End Sub


End Class
