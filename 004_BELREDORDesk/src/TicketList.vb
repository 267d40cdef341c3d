' Declares the controls, constants and state fields of a ticket-list window built on Windows
' Forms, along with its disposal logic and two Win32 window functions. Dispose releases the
' designer's component container before handing off to the base Form. The menu, label, panel,
' header-image and search-box fields are WithEvents, so event handlers can bind to them through
' Handles clauses. The public tab indices can be read and changed by code outside the form.
Imports System.ComponentModel
Imports System.Windows
Imports BELREDOR.Common
Imports BELREDOR.Desk.Resources.Languages
Imports OM.Packet.Common
Imports BELREDOR.Desk.Common
Imports BELREDOR.User

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class TicketList
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes sure the base disposal still runs if disposing the container
        ' throws.
        Try
            ' The container is released only on an explicit Dispose call (disposing is True). The
            ' null check covers the case where no container was ever created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' This runs on both the explicit and the finalizer path, so the base Form always
            ' releases its own resources.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents mnuRefresh As ToolStripMenuItem
    Friend WithEvents lblMoreTabs As Label
    Friend WithEvents mnuTabs As ContextMenuStrip
    Friend WithEvents mnuPending As ToolStripMenuItem
    Friend WithEvents mnuMentions As ToolStripMenuItem
    Friend WithEvents mnuClosed As ToolStripMenuItem
    Friend WithEvents mnuSpam As ToolStripMenuItem
    Friend WithEvents mnuTrash As ToolStripMenuItem
    Friend WithEvents mnuProgress As ToolStripMenuItem
    Friend WithEvents lblSettings As Label
    Friend WithEvents mnuTicketSignout As ToolStripMenuItem
    Friend WithEvents ttsRefreshSep As ToolStripSeparator
    Friend WithEvents flpDeskIconTab As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents himgOpen As HeaderImage
    Friend WithEvents himgProgress As HeaderImage
    Friend WithEvents himgPending As HeaderImage
    Friend WithEvents lblHideScrollbar As Label
    Friend WithEvents mnuNewTicket As ToolStripMenuItem
    Friend WithEvents tssNewTicketSep As ToolStripSeparator
    Friend WithEvents mnuNewTicketInList As ToolStripMenuItem
    Friend WithEvents pnlGridContainer As Panel
    Friend WithEvents lblTicketHistory As Label
    Friend WithEvents lblTicketHistoryBack As Label
    Friend WithEvents lblConnectionStatus As System.Windows.Forms.Label
    Friend WithEvents mnuTicketSignin As ToolStripMenuItem
    Friend WithEvents pnlTicketSearchBox As System.Windows.Forms.Panel
    Friend WithEvents lblSubTitle As System.Windows.Forms.Label
    Friend WithEvents txtSearch As FlatTextBox
    Friend WithEvents picBottomLoading As PictureBox

#Region "Declaration"

    Public Const DEFAULT_FONT As String = "Segoe UI"

    Private _isDefaultView As Boolean
    Private pos As Point
    Private _newSearchValue As String
    Private _tabWidth As Integer
    ''' <summary>
    ''' These are public fields with no range checks here, so any bounds on the tab indices must be
    ''' enforced by the code that sets them.
    ''' </summary>
    Public TabStartIndex As Integer
    Public TabLastIndex As Integer
    Public TabActiveIndex As Integer
    Private _scrollbarTimer As Timer
    Private _slimScrollTicket As SlimGridScrollBar
    Private _slimScrollFilterTicket As SlimGridScrollBar
    Private _isShowingTicketHistory As Boolean
    Private _tSearch As TicketSearch
    Private Const ROW_INSET_LEFT As Integer = 8
    Private Const ROW_INSET_RIGHT As Integer = 12
    ''' <summary>
    ''' With a thumb width of 4 inside a strip width of 8, the strip is 4 units wider than the
    ''' thumb.
    ''' </summary>
    Private Const SLIM_BAR_THUMB_WIDTH As Integer = 4
    Private Const SLIM_BAR_STRIP_WIDTH As Integer = 8

    ''' <summary>
    ''' This maps to the Win32 ShowWindow function, where flags is the show command. It returns True
    ''' if the window was visible before the call.
    ''' </summary>
    Protected Declare Function ShowWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal flags As Integer) As Boolean
    ''' <summary>
    ''' hWndInsertAfter is declared as Integer, so special values such as -1 for topmost can be
    ''' passed directly. uFlags matches Win32's unsigned flag type, and the function returns False
    ''' on failure.
    ''' </summary>
    Protected Declare Function SetWindowPos Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean
#End Region

End Class
