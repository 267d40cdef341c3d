' Sets up the mail list plugin form: the constructor builds the designer controls, turns on double
' buffering, assigns the plugin name, tooltip and six icons, and starts with the Inbox menu entry
' checked.
Imports BELREDOR.Common

Partial Public Class frmMail
    Inherits BELREDOR.Plugin.List

#Region "Declarations"
    Private _point As Point = New Point
#End Region

#Region "Utilities Functions"
    Private _inboxMonthCount As Int16 = 0
    Private _sentMonthCount As Int16 = 0
    Private _filterMonthCount As Int16 = 0

    Private _scrollbarToggleValue As Int16 = -1
#End Region

#Region "Properties"
#End Region

#Region "Constructor"
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.DoubleBuffered = True
        ' This runs after InitializeComponent because the controls must exist first; the three
        ' mail grids then get their own separate calls.
        DoubleBufferedToAllControls(Me)
        Moddoublebuffer.DoubleBuffered(dgvFilterMail)
        Moddoublebuffer.DoubleBuffered(dgvMailInbox)
        Moddoublebuffer.DoubleBuffered(dgvMailSent)

        Me.Name = "Mail"
        ' PluginName copies Name, so both read "Mail".
        Me.PluginName = Me.Name
        Me.ToolTipText = "Mail"
        Me.Icon = My.Resources.mail_unsel_light
        Me.DarkIcon = My.Resources.mail_unsel3
        Me.SelectedIcon = My.Resources.mail_sel4
        Me.AlertIcon = My.Resources.mailopen_unsel_light
        Me.AlertDarkIcon = My.Resources.mailopen_unsel3
        Me.SelectedAlertIcon = My.Resources.mailopen_sel3
        ' The form opens with Inbox checked and _mailsent set to False.
        mnuInbox.Checked = True
        _mailsent = False
    End Sub
#End Region

End Class
