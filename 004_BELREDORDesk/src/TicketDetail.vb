' Shows one ticket inside a plugin detail form whose content is a web page in webTicket, which the
' form drives through InvokeScript calls. The constructor stores the ticket ID as the form key and
' can take an already-fetched response. Initiate registers the form in CollectionHelper under that
' key and picks up the main form. Load prepares the browser document and styling before any script
' call. It then either replays the stored response through OnMessageReceived or asks DeskActions
' for the ticket detail. OpenTicket reuses the same form for another ticket by moving its
' registration to the new key and requesting again.
Imports BELREDOR.Common.Template, BELREDOR.Common.Modchat, BELREDOR.Packet.DeskPacket
Imports System.Runtime.InteropServices
Imports BELREDOR.Common.Func, BELREDOR.Common.Modscriptinterface, BELREDOR.Common, BELREDOR.Common.Moddownload
Imports BELREDOR.Common.Packetsendqueue, BELREDOR.Packet, System.Text.RegularExpressions
Imports BELREDOR.Common.Modular
Imports System.ComponentModel
Imports System.Text


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class TicketDetail
    Inherits BELREDOR.Plugin.Details

#Region "Declaration"
    Dim _isDoubleClicked As Boolean
    Dim _doubleClickTime As Date
    Dim _mousePosition As Point

    Dim close_inactive_chat_min As Integer = 0
    Dim _chatcloseinterval As Integer = 0

    Dim _ticketID As String
    Dim _entityID As String
    Dim _visitorID As String
    Dim _ticketCode As String
    ''' <summary>
    ''' Holds a response passed to the constructor; Load consumes it once and then sets it to
    ''' Nothing.
    ''' </summary>
    Dim _defualtTicketResponse As Object
    Dim _currentStatus As String
    Dim _mergedwith As String
    Dim _pageNo As Short
    Dim _src As String
    Dim undodesk As Boolean = False

    Dim _isClosingByEsc As Boolean
    Dim _fromEmail As String
    Dim _toEmail As String
    Dim _firstMessageID As String

    Dim _departmentID As String
    Dim _assignee As String

    Dim _appUrl As String
    Dim _cannedResponseID As String
    Dim _followers As List(Of String)

    Dim _scrollTop As Long
    Dim _cUpdateOn As Date

    Dim _cc As List(Of SendTicketEmail)

    Dim _htmlDocument As mshtml.IHTMLDocument2

    Dim _typingInterval As Short = -1

    Dim _unreadMessageIds As New List(Of String)
    Dim _fMain As Main
    Dim _fTicket As TicketList
    Dim _cannedResponse As CannedResponse
    Dim _activeElement As HtmlElement
    Dim _deskScript As New DeskScriptHelper(Me)
    Dim _improveForm As ImproveReplyForm
    Dim _isReceivedVisitorDetails As Boolean
    Dim prevchattime As String = ""
    Dim prevusername As String = ""

    Public IsNewTab As Boolean
    Public OtherTicketsCount As Short
    Public LastManualSelectTab As String

    Dim _prevreplyid As String = ""
    ''' <summary>
    ''' Reply entries for the ticket on display; OpenTicket clears them so replies from the previous
    ''' ticket do not carry over.
    ''' </summary>
    Dim _htmlReplies As New List(Of TicketHtmlReply)
    Dim _viewHtml As ViewHtml
    Dim _isStartOboReply As Boolean
#End Region

    Public ReadOnly Property TicketID() As String
        Get
            Return _ticketID
        End Get
    End Property

    Public ReadOnly Property VisitorID() As String
        Get
            Return _visitorID
        End Get
    End Property

    Public ReadOnly Property TicketCode() As String
        Get
            Return _ticketCode
        End Get
    End Property

    Public ReadOnly Property FromEmail() As String
        Get
            Return _fromEmail
        End Get
    End Property

    Public ReadOnly Property Source() As String
        Get
            Return _src
        End Get
    End Property

    Public Property CannedResponseID() As String
        Get
            Return _cannedResponseID
        End Get
        Set(ByVal value As String)
            _cannedResponseID = value
        End Set
    End Property


    ''' <summary>
    ''' Key and _ticketID are both set to the ticket ID, so the collection lookup and the detail
    ''' request use the same value.
    ''' </summary>
    Public Sub New(ByVal ticketID As String, Optional ByVal ticketResponse As Object = Nothing)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        MyBase.Key = ticketID
        _ticketID = ticketID
        _defualtTicketResponse = ticketResponse
        SetTabImage()
        Me.DoubleBuffered = True
        ' Double buffering is set on the form itself and then on every child control through the
        ' shared helper.
        BELREDOR.Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)

    End Sub


    Private Sub SetTabImage()
        MyBase.TabImage = My.Resources.desk33
        MyBase.TabImageName = "desk33.png"
        MyBase.PluginName = "OutputDesk"
    End Sub

    Private Sub TicketDetail_Initiate() Handles Me.Initiate
        Try
            ' The existence check keeps Initiate from registering the same key twice if the form
            ' is already in the collection.
            If Not CollectionHelper.CheckDeskExists(MyBase.Key) Then _
                                                CollectionHelper.AddDesk(MyBase.Key, Me)
            ' TryCast gives Nothing when the list form is not a Main, so _fMain may be Nothing
            ' afterwards.
            _fMain = TryCast(MyBase._listForm, Main)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TicketDetail_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try


            'Set Properties
            Me.KeyPreview = True
            Me.AllowDrop = True

            'Set Components Theme
            SetBGColor()

            ' The document, stylesheet and handlers are set up first, because the script calls
            ' further down need the loaded page.
            BrowserControlDocumentWrite()
            AssignStyleSheet(webTicket)
            AddOperatorsToCollection()
            AddMessageHandler()

            SetTemplateColor()

            ' With a stored response, no request is sent; clearing it afterwards stops a later
            ' Load from showing stale data again.
            If _defualtTicketResponse IsNot Nothing Then
                'This case arises when refresh page request.
                OnMessageReceived(_defualtTicketResponse)
                _defualtTicketResponse = Nothing
            Else
                'Request for ticket detail
                ToggleTicketLoadingStatus(True)
                DeskActions.RequestTicketDetail(_ticketID, "")
            End If

            ' All of these script calls share one Try, so if one of them throws, the calls after
            ' it are skipped and only a log entry is left.
            Me.webTicket.Document.InvokeScript("hideeditsubjectimg")
            Me.webTicket.Document.InvokeScript("hiderepltab", New String() {"F", "0"})
            Me.webTicket.Document.InvokeScript("setScrollListener")
            ToDoQueueTask.DoTask(_ticketID)
            SetVisitorWidth()
            ' The signature setting goes to the page as a one-element string array through CBit.
            Me.webTicket.Document.InvokeScript("showsignature", New String() {CBit(DCLIENT.IsSignature)})

            Me.webTicket.Document.InvokeScript("copydesks")

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetFocusToSendbox()
        Try
            ' The Nothing check skips focusing when the browser has no document yet.
            If Me.webTicket.Document IsNot Nothing Then Me.webTicket.Document.InvokeScript("focusreplybox")

        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Change the ticket id and request for ticket detail
    ''' </summary>
    Public Sub OpenTicket(ticketID As String)
        Try
            ' The old key is removed before _ticketID and Key change; otherwise the collection
            ' would keep an entry under the previous ticket ID that still points to this form.
            CollectionHelper.DeleteDesk(MyBase.Key)
            _ticketID = ticketID
            MyBase.Key = ticketID
            _htmlReplies.Clear()

            CollectionHelper.AddDesk(MyBase.Key, Me)
            ToggleTicketLoadingStatus(True)
            ' The page subject is updated to the new key before the detail request, so it shows
            ' the new ticket while loading.
            Me.webTicket.Document.InvokeScript("ChangeSubjectTicketID", New String() {MyBase.Key})
            Me.webTicket.Document.InvokeScript("hidemergeticketpopup")
            DeskActions.RequestTicketDetail(_ticketID, "")

        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub


    ''' <summary>
    ''' Toggle the html class in document body class on choosing the ticket to show loading image
    ''' </summary>
    ''' <param name="val">Ticket detail is loading or not</param>
    Private Sub ToggleTicketLoadingStatus(ByVal val As Boolean)
        Try
            Me.webTicket.Document.InvokeScript("toggleloadingstatus", New String() {CBit(val)})

        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

    Private Sub ToggleTicketProcessingStatus(ByVal val As Boolean)
        Try
            Me.webTicket.Document.InvokeScript("toggleprocessingstatus", New String() {CBit(val)})
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub


    ''' <summary>
    ''' Decide the document body class
    ''' </summary>
    Private Sub SetTemplateColor()

        ' ResumeLayout sits outside the Try, so layout resumes even when the script call throws
        ' and is logged.
        SuspendLayout()
        Try
            ' A dark theme in single-window view gives "desk dark-theme single-view". A light
            ' theme in single-window view gives " single-view" with a leading space. A light theme
            ' otherwise gives an empty class.
            Dim _class As String = "desk dark-theme"
            If Not IS_DARK_THEME Then _class = ""
            If DeskModule.PLUGIN_HOST.GetSingleWindowView() Then
                _class &= " single-view"
            End If
            Me.webTicket.Document.InvokeScript("setbodyclassname", New String() {_class})


        Catch ex As Exception
            LogData(ex)
        End Try
        ResumeLayout()


    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Designer components are released only during explicit disposal, not during
            ' finalization.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Because this is in Finally, the base form is always disposed, even if disposing the
            ' components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TicketDetail))
        Me.pnlReceiveContainer = New System.Windows.Forms.Panel()
        Me.webTicket = New BELREDOR.Common.WebBrowserEx()
        Me.TmrChatclose = New System.Windows.Forms.Timer(Me.components)
        Me.mnuTicket = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuPasteMessage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCopyMessage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImproveReply = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDownloadFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditMessage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteMessage = New System.Windows.Forms.ToolStripMenuItem()
        Me.TmrAutoCopy = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlTitlebar.SuspendLayout()
        Me.pnlReceiveContainer.SuspendLayout()
        Me.mnuTicket.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Location = New System.Drawing.Point(32, 0)
        Me.lblTitle.Size = New System.Drawing.Size(342, 25)
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(374, 0)
        Me.lblMin.Size = New System.Drawing.Size(38, 25)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(412, 0)
        Me.lblMax.Size = New System.Drawing.Size(38, 25)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = Global.BELREDOR.Desk.My.Resources.Resources.desk_18_n1_2
        Me.lblOMicon.Size = New System.Drawing.Size(32, 25)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(450, 0)
        Me.lblClose.Size = New System.Drawing.Size(75, 25)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Size = New System.Drawing.Size(525, 25)
        '
        'pnlReceiveContainer
        '
        Me.pnlReceiveContainer.Controls.Add(Me.webTicket)
        Me.pnlReceiveContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlReceiveContainer.Location = New System.Drawing.Point(0, 25)
        Me.pnlReceiveContainer.Name = "pnlReceiveContainer"
        Me.pnlReceiveContainer.Size = New System.Drawing.Size(525, 376)
        Me.pnlReceiveContainer.TabIndex = 24
        '
        'webTicket
        '
        Me.webTicket.AllowWebBrowserDrop = False
        Me.webTicket.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webTicket.IsWebBrowserContextMenuEnabled = False
        Me.webTicket.Location = New System.Drawing.Point(0, 0)
        Me.webTicket.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webTicket.Name = "webTicket"
        Me.webTicket.ScriptErrorsSuppressed = True
        Me.webTicket.Size = New System.Drawing.Size(525, 376)
        Me.webTicket.TabIndex = 2
        '
        'TmrChatclose
        '
        Me.TmrChatclose.Interval = 60000
        '
        'mnuTicket
        '
        Me.mnuTicket.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuTicket.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPasteMessage, Me.mnuCopyMessage, Me.mnuImproveReply, Me.mnuDownloadFile, Me.mnuEditMessage, Me.mnuDeleteMessage})
        Me.mnuTicket.Name = "mnuChatSend"
        Me.mnuTicket.Size = New System.Drawing.Size(210, 154)
        '
        'mnuPasteMessage
        '
        Me.mnuPasteMessage.Name = "mnuPasteMessage"
        Me.mnuPasteMessage.Size = New System.Drawing.Size(209, 30)
        Me.mnuPasteMessage.Text = "Paste"
        '
        'mnuCopyMessage
        '
        Me.mnuCopyMessage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCopyMessage.Name = "mnuCopyMessage"
        Me.mnuCopyMessage.Size = New System.Drawing.Size(209, 30)
        Me.mnuCopyMessage.Text = "Copy"
        Me.mnuCopyMessage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCopyMessage.Name = "mnuCopyMessage"
        Me.mnuCopyMessage.Size = New System.Drawing.Size(209, 30)
        Me.mnuCopyMessage.Text = "Copy"
        '
        'mnuImproveReply
        '
        Me.mnuImproveReply.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuImproveReply.Name = "ImproveReply"
        Me.mnuImproveReply.Size = New System.Drawing.Size(209, 30)
        Me.mnuImproveReply.Text = "Improve Reply"
        '
        'mnuDownloadFile
        '
        Me.mnuDownloadFile.Name = "mnuDownloadFile"
        Me.mnuDownloadFile.Size = New System.Drawing.Size(209, 30)
        Me.mnuDownloadFile.Text = "Download"
        '
        'mnuEditMessage
        '
        Me.mnuEditMessage.Name = "mnuEditMessage"
        Me.mnuEditMessage.Size = New System.Drawing.Size(209, 30)
        Me.mnuEditMessage.Text = "Edit Message"
        '
        'mnuDeleteMessage
        '
        Me.mnuDeleteMessage.Name = "mnuDeleteMessage"
        Me.mnuDeleteMessage.Size = New System.Drawing.Size(209, 30)
        Me.mnuDeleteMessage.Text = "Delete Message"
        '
        'TmrAutoCopy
        '
        Me.TmrAutoCopy.Interval = 2000
        '
        'TicketDetail
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(525, 401)
        Me.Controls.Add(Me.pnlReceiveContainer)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "TicketDetail"
        Me.Text = "Desk"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlReceiveContainer, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlReceiveContainer.ResumeLayout(False)
        Me.mnuTicket.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    ''' <summary>
    ''' Declared WithEvents so that handler methods can use Handles clauses on the browser's events.
    ''' </summary>
    Friend WithEvents webTicket As BELREDOR.Common.WebBrowserEx
    Friend WithEvents pnlReceiveContainer As System.Windows.Forms.Panel
    Friend WithEvents mnuTicket As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCopyMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImproveReply As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents mnuPasteMessage As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The interval is set to 60000 ms, one minute per tick, in InitializeComponent.
    ''' </summary>
    Friend WithEvents TmrChatclose As System.Windows.Forms.Timer
    Friend WithEvents mnuDownloadFile As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The interval is set to 2000 ms in InitializeComponent.
    ''' </summary>
    Friend WithEvents TmrAutoCopy As System.Windows.Forms.Timer

End Class
