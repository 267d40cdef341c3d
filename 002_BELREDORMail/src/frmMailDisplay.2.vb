' Defines part of a mail display form that plugs into the host as a Plugin.Details window and
' reports itself through IMailForm as a viewer, never a compose form. Its fields hold the form's
' controls, audio playback state for two backends (a DirectShow graph or NAudio output), and the
' addressing, attachment, priority and reply state of the displayed mail. The parameterless
' constructor builds the controls first, then applies colours, buffering, icons, keys and the
' header title. The message-id constructor passes the id on to a two-argument overload with an
' empty second value.
Imports System.Dynamic
Imports BELREDOR
Imports BELREDOR.File.OMFile
Imports BELREDOR.OMDB.OMDB
Imports BELREDOR.Mail.MailFunctions
Imports BELREDOR.Mail.MailCommonFunctions
Imports BELREDOR.Plugin
Imports BELREDOR.Common.SVMoveTab
Imports BELREDOR.Common.DataControl
Imports BELREDOR.User.UserFunctions
Imports BELREDOR.Packet.PacketMethods
Imports BELREDOR.Common.OMBrowserFunctions
Imports BELREDOR.Common.ColorFunctions
Imports NHunspellExtender
Imports BELREDOR.Packet.PacketFunctions
Imports BELREDOR.Common.CommonFunctions
Imports System.ComponentModel
Imports BELREDOR.Common.OMFileDetails
Imports BELREDOR.FileFunctions
Imports BELREDOR.Common.OMMenu
Imports BELREDOR.Mail.MailForm

Partial Public Class frmMailDisplay
    Inherits Plugin.Details
    Implements Plugin.IMailForm

    ''' <summary>
    ''' Controls are declared WithEvents so that handlers with Handles clauses elsewhere in the
    ''' class are attached when these fields are assigned.
    ''' </summary>
    Friend WithEvents pnllsvccusers As System.Windows.Forms.Panel
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents mnuHistory As ContextMenuStrip
    Friend WithEvents mnuToday As ToolStripMenuItem
    Friend WithEvents mnuYesterday As ToolStripMenuItem
    Friend WithEvents mnuLast3days As ToolStripMenuItem
    Friend WithEvents mnuLast7Days As ToolStripMenuItem
    Friend WithEvents mnuLast1Month As ToolStripMenuItem
    Friend WithEvents mnuLast3Months As ToolStripMenuItem
    Friend WithEvents mnuAllHistory As ToolStripMenuItem
    Friend WithEvents pnlLine As Panel
    Friend WithEvents pnlccLine As Panel
    Friend WithEvents lsvFiles As ListViewEx
    Friend WithEvents mnuclose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WebPrint As System.Windows.Forms.WebBrowser
    Friend WithEvents PrintDocument1 As System.Drawing.Printing.PrintDocument
    Friend WithEvents pnlSaveAttachment As System.Windows.Forms.Panel
    Friend WithEvents pbarFileAttachment As System.Windows.Forms.ProgressBar
    Friend WithEvents FLPanelUsers As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents FLPanelCCUsers As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents mnuReplyAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReceive As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuOpenfile As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCopyReceive As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelectAll As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents lblnotifyRemind As Label
    Friend WithEvents pnlToolStripLine As Panel
    Friend WithEvents mnuGroupAnnouncementsSep As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuGroupAnnouncements As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAutoPlayAnnouncement As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlHeader As Panel
    Friend WithEvents pnlHeaderTop As Panel
    Friend WithEvents lblHeaderImage As Label
    Friend WithEvents lblHeaderTitle As Label
    Friend WithEvents lblHeaderClose As Label
    Friend WithEvents ctrlSvMoveTab As BELREDOR.Common.SVMoveTab
    Friend WithEvents lblStatus As Label
    Friend WithEvents tlpStatus As TableLayoutPanel

    ''' <summary>
    ''' -1 means no audio item is current, so the first valid index is 0.
    ''' </summary>
    Private _audioCurrentIndex As Integer = -1
    Private _audioStopping As Boolean = False
    ' DirectShow Audio
    Private _dsGraph As Object = Nothing
    ''' <summary>
    ''' Only the control and event interfaces are strongly typed. The graph itself is held as
    ''' Object.
    ''' </summary>
    Private _dsControl As IDirectShowMediaControl = Nothing
    Private _dsEvent As IDirectShowMediaEvent = Nothing
    ''' <summary>
    ''' These two flags record which backend is active. Both start False, so neither backend is
    ''' assumed until playback sets one.
    ''' </summary>
    Private _usingDirectShow As Boolean = False
    ' NAudio Audio
    Private _nAudioOutput As NAudio.Wave.WaveOutEvent = Nothing
    Private _nAudioReader As NAudio.Wave.MediaFoundationReader = Nothing
    Private _usingNAudio As Boolean = False

    ''' <summary>
    ''' These flags are Public, so code outside the form can read and set them directly.
    ''' </summary>
    Public minwin, dragging, _isFormClose, _replymail As Boolean
    Private usersname As String = "", _cgname As String = "", _chatgroupusers As String = "", _chatgroup As String = ""
    Private _ccchatgroupusers As String = "", _ccchatgroup As String = ""
    Private ToUsers As String = "", TogUsers As String = "", IsWindowsXPos As Boolean = False
    Public Mailusers As New Hashtable
    Private _Emails As New List(Of MailUser)
    Private _removeEmails As New List(Of MailUser)
    Private userrole As String = "", _fileattach As String = "", _from As String = "", _isSentAnnouncement As Boolean = False
    Private _tousers As String = "", _rmsg As String = "", _cclose As String = "", _mailsame As Boolean = False
    ''' <summary>
    ''' Priority starts as "L". _messageId has no initializer, so it stays Nothing until it is
    ''' assigned.
    ''' </summary>
    Private _mpriority As String = "L", _files As String = "", _afiles As String = "", _messageId As String
    Private _clickcc As Integer = 0, _displaymail As Boolean = False, _txtformat As String = ""
    Public ReplyClick As Boolean = False, ReplyAllClick As Boolean = False, ForwardClick As Boolean = False
    Public PrintClick As Boolean = False
    Private ccusers As Boolean = False, txtformat As String = "", colorchange As Boolean = False
    Private _tusers As String = "", _defaultlang As String = "en", _isSender As Boolean
    Public EditMail As Boolean = False
    ''' <summary>
    ''' These two labels are the group entries for all users and all departments.
    ''' </summary>
    Private _allUsers As String() = {"All Users", "All Departments"}

    ''' <summary>
    ''' Always False, because this form only displays mail and never composes it.
    ''' </summary>
    Public ReadOnly Property IsCompose As Boolean Implements Plugin.IMailForm.IsCompose
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The property name matches the IMailForm member as spelled there. It returns Nothing until
    ''' _messageId is set.
    ''' </summary>
    Public ReadOnly Property MessgaeID As String Implements Plugin.IMailForm.MessgaeID
        Get
            Return _messageId
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' These calls must come after InitializeComponent, because they act on controls that it
        ' creates.
        SetBGColor()
        ControlsDoubleBuffered()
        Me.Icon = My.Resources.mail_32_new
        MyBase.Key = "NewMail"
        ' This constructor marks the form as opened by the sender.
        _isSender = True
        MyBase.ImageKey = "Mail"
        Me.lblOMicon.Image = My.Resources.mail_unsel3
        Me.Tag = "M"
        SetHeaderTitle()
    End Sub

    Public Sub New(ByVal msgid As String)
        ' Passes an empty string as the second argument, so callers with only a message id share
        ' the full constructor's setup.
        Me.New(msgid, "")
    End Sub

End Class
