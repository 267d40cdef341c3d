' Designer-side half of a partial form class that derives from BELREDOR.Plugin.List and shows mail
' in grid views. It declares its controls WithEvents, so handlers elsewhere in the class can bind
' to their events: inbox, sent and filter grids, a search panel, a context menu of mail actions,
' loading indicators and timers. Dispose releases the designer's component container before the
' base class disposes. A region of fields holds per-form state and constants used for drawing rows
' as cards, along with slim scroll bars.
Imports BELREDOR.UI.Control
Imports BELREDOR.Packet.PacketMail
Imports BELREDOR.File
Imports BELREDOR.User
Imports System.Timers
Imports BELREDOR.Mail.Classes
Imports BELREDOR
Imports BELREDOR.Packet
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports System.Threading
Imports BELREDOR.Mail.Converter
Imports NAudio.Wave
Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMail

    Inherits BELREDOR.Plugin.List

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base class still disposes even if disposing the
        ' component container throws.
        Try
            ' Components are released only on an explicit Dispose call (disposing is True), not
            ' when the form is finalized, and only if a container was ever created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents mnuViewMail As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteMail As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlMailbtn As System.Windows.Forms.Panel
    Friend WithEvents lblMailSent As BELREDOR.Common.PillDropDownLabel
    Friend WithEvents mnuInboxMail As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuInbox As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSent As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlSearchMail As System.Windows.Forms.Panel
    Friend WithEvents dgvMailSent As System.Windows.Forms.DataGridView
    Friend WithEvents dgvMailInbox As System.Windows.Forms.DataGridView
    Friend WithEvents lblMail1 As System.Windows.Forms.Label
    Friend WithEvents dgvFilterMail As System.Windows.Forms.DataGridView
    ''' <summary>
    ''' The two Windows Forms timers raise Tick on the UI thread, so their handlers can touch
    ''' controls directly.
    ''' </summary>
    Friend WithEvents TmrIncrease As System.Windows.Forms.Timer
    Friend WithEvents TmrDecrease As System.Windows.Forms.Timer
    Friend WithEvents pnlSearch As System.Windows.Forms.Panel
    Friend WithEvents lblCloseSearch As System.Windows.Forms.Label
    Friend WithEvents txtSearch As FlatTextBox
    Friend WithEvents lblLoading As System.Windows.Forms.Label
    Friend WithEvents lblMore As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents mnuOpeninnewtab As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPrintMail As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReplymail As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReplyAllMail As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuForwardMail As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblHideScrollbar As System.Windows.Forms.Label
    Friend WithEvents lblSettings As System.Windows.Forms.Label
    Friend WithEvents tlpMail As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents picBottomLoading As System.Windows.Forms.PictureBox

#Region " Variables "

    ''' <summary>
    ''' Shared, so one value is seen by every open instance of this form, unlike the per-instance
    ''' fields that follow.
    ''' </summary>
    Shared _mailsent As Boolean = False
    Private _mailSentPath As String
    Private _mailInboxPath As String
    Private _currentUser As UserInfo

    Private _sentLoaded As Boolean
    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a thread-pool thread, so any UI work in its handler
    ''' has to be marshalled back to the form's thread.
    ''' </summary>
    Private _tmrPrevMail As System.Timers.Timer

    Private currentuserimage As Image

    Private _newSearchValue As String

    ' Custom scroll bar timer
    Private _scrollbarTimer As Windows.Forms.Timer

    ' Keyboard detection
    Private _parentPluginKey As Keys
    ''' <summary>
    ''' Stored together with _parentPluginKey, so the key and its timestamp are kept as a pair.
    ''' </summary>
    Private _parentPluginKeyTime As DateTime

    ' ── Card-style grid rendering ────────────────────
    Private Const ROW_HEIGHT As Integer = 74
    ''' <summary>
    ''' Card geometry is fixed at compile time, so changing any of these values moves every drawn
    ''' card wherever the constants are used.
    ''' </summary>
    Private Const CARD_MARGIN_X As Integer = 8
    Private Const CARD_MARGIN_Y As Integer = 4
    Private Const CARD_SCROLL_GUTTER As Integer = 8
    Private Const CARD_INSET_LEFT As Integer = 12
    Private Const CARD_INSET_RIGHT As Integer = 16
    Private Const CARD_RADIUS As Integer = 6
    Private Const AVATAR_SIZE As Integer = 36
    Private Const UNREAD_RAIL_WIDTH As Integer = 3

    ' ── Priority mark ─────────────────────────────
    Private Const PRIORITY_BADGE_SIZE As Integer = 14
    ''' <summary>
    ''' Badge size and corner radius go together, so a badge stays rounded rather than circular as
    ''' long as the radius is below half the size.
    ''' </summary>
    Private Const PRIORITY_BADGE_RADIUS As Integer = 4
    Private Const PRIORITY_MARK_SPACING As Integer = 6

    ''' <summary>
    ''' Each slim scroll bar is a separate instance, so every grid keeps its own scroll state.
    ''' </summary>
    Private _slimScrollInbox As SlimGridScrollBar
    Private _slimScrollSent As SlimGridScrollBar
    Private _slimScrollFilter As SlimGridScrollBar
#End Region

End Class
