' Sets up the mail plugin form. Its constructor turns on double buffering for the form and its
' three mail grids, registers the plugin name, tooltip and icon sets on the base class, and starts
' with the inbox menu item checked. The fields hold per-view counters, row indexes and fonts
' created once per form.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports NAudio.Wave
Imports BELREDOR.Common
Imports BELREDOR.File
Imports BELREDOR.OMDB
Imports BELREDOR.Packet
Imports BELREDOR.Plugin
Imports BELREDOR.User

Partial Public Class frmMail
    Inherits List

#Region " Controls "

#End Region

#Region " Variable Declaration "

    Private _delimiter As String = "<D<"
    Private _unreadmail As String = String.Empty
    Private _point As New Point
    Private _delete As Boolean = False

    'Index Variable to Show Succesfully Message while resending to the Add Response
    Private _rindex As Integer = -1
    ''' <summary>
    ''' Starts at -1, which lies outside any valid grid row index.
    ''' </summary>
    Private _rowindex As Integer = -1
    Private opacitydeletemail As Boolean = False
    Private filtermail As Boolean = False

    ''' <summary>
    ''' Each counter is kept per view (inbox, sent, filter) and starts at zero.
    ''' </summary>
    Private _inboxMonthCount As Short = 0
    Private _sentMonthCount As Short = 0
    Private _filterMonthCount As Short = 0

    Private _scrollbarToggleValue As Short = -1

    ''' <summary>
    ''' These fonts are ReadOnly and built once per form instance, so every use shares the same
    ''' objects.
    ''' </summary>
    Private ReadOnly _cardSenderFont As Font = New Font("Segoe UI", 9, FontStyle.Regular)
    Private ReadOnly _cardSenderBoldFont As Font = New Font("Segoe UI", 9, FontStyle.Bold)
    Private ReadOnly _cardSubjectFont As Font = New Font("Segoe UI", 9.75!, FontStyle.Regular)
    Private ReadOnly _cardSubjectBoldFont As Font = New Font("Segoe UI", 9.75!, FontStyle.Bold)
    Private ReadOnly _cardPreviewFont As Font = New Font("Segoe UI", 8.25!, FontStyle.Regular)
    Private ReadOnly _cardDateFont As Font = New Font("Segoe UI", 8.25!, FontStyle.Regular)
    Private ReadOnly _icoAttachment As Image = My.Resources.attachment
#End Region

#Region "Form Load"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
        Moddoublebuffer.DoubleBuffered(dgvFilterMail)
        Moddoublebuffer.DoubleBuffered(dgvMailInbox)
        Moddoublebuffer.DoubleBuffered(dgvMailSent)

        ' Name must be set first, because the next line copies it into PluginName.
        Me.Name = "Mail"
        MyBase.PluginName = Name
        ToolTipText = "Mail"
        ' Each icon has a light, dark and selected form, plus alert variants.
        MyBase.Icon = My.Resources.mail_unsel_light
        MyBase.DarkIcon = My.Resources.mail_unsel3
        MyBase.SelectedIcon = My.Resources.mail_sel4
        MyBase.AlertIcon = My.Resources.mailopen_unsel_light
        MyBase.AlertDarkIcon = My.Resources.mailopen_unsel3
        MyBase.SelectedAlertIcon = My.Resources.mailopen_sel3
        mnuInbox.Checked = True

        _mailsent = False

    End Sub

#End Region

#Region "Form Function"

#End Region

End Class
