' Declares the designer-built controls, native API imports and private state of a mail window that
' inherits BELREDOR.Plugin.Details and implements BELREDOR.Plugin.IMailForm. Dispose releases the
' designer component container before handing off to the base class. The control fields are
' declared WithEvents, so handlers elsewhere in the class can attach to them with Handles clauses.
' The remaining fields hold per-window state for the rest of the partial class: timers, paths,
' dates, the HTML document, download and worker collections, and the recipient text box in use.
Imports Microsoft.Win32
Imports OM.Chat.Source
Imports BELREDOR.Common
Imports BELREDOR.File
Imports BELREDOR.OMDB.ChatsManager
Imports BELREDOR.OMDB.FileManager
Imports BELREDOR.OMDB.MailsManager
Imports OM.Packet
Imports BELREDOR.User
Imports BELREDOR.User.UserManager
Imports BELREDOR.Common.Settings
Imports System.Windows.Forms.HtmlDocument
Imports mshtml

Imports System.Threading
Imports System.Text
Imports BELREDOR.OMDB
Imports System.Timers
Imports System.Management
Imports System.Runtime.InteropServices

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMailCompose
	Inherits BELREDOR.Plugin.Details
	Implements BELREDOR.Plugin.IMailForm

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		' Try/Finally makes the base Dispose run even if disposing the component container throws.
		Try
			' Components are released only on an explicit Dispose call (disposing is True) and
			' only if the designer created a container.
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			' The same disposing flag goes to the base class, so it can decide for itself which
			' resources to release.
			MyBase.Dispose(disposing)
		End Try
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	Friend WithEvents ofdMail As System.Windows.Forms.OpenFileDialog
	Friend WithEvents mnuMail As System.Windows.Forms.ContextMenuStrip
	Friend WithEvents mnuAllusers As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuToGroup As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuChatGroups As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuSelectUsers As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents pnlTop As System.Windows.Forms.Panel
	Friend WithEvents pnlcenter As System.Windows.Forms.Panel
	Friend WithEvents pnlccenter As System.Windows.Forms.Panel
	Friend WithEvents PnlhtmMail As System.Windows.Forms.Panel
	Friend WithEvents pnlhtml As System.Windows.Forms.Panel
	Friend WithEvents pnlToolBar As System.Windows.Forms.Panel
	Friend WithEvents tsMailCompose As System.Windows.Forms.ToolStrip
	Friend WithEvents tbrEmotion As System.Windows.Forms.ToolStripDropDownButton
	Friend WithEvents tbrPresetMsg As System.Windows.Forms.ToolStripButton
	Friend WithEvents tbrFont As System.Windows.Forms.ToolStripButton
	Friend WithEvents tbrPriority As System.Windows.Forms.ToolStripButton
	Friend WithEvents sfdAttach As System.Windows.Forms.SaveFileDialog
	Friend WithEvents fdMail As System.Windows.Forms.FontDialog
	Friend WithEvents pnlCompose As System.Windows.Forms.Panel
	Friend WithEvents imlrusers As System.Windows.Forms.ImageList
	Friend WithEvents imlfiles As System.Windows.Forms.ImageList
	Friend WithEvents pnlAttach As System.Windows.Forms.Panel
	Friend WithEvents tbrAttach As System.Windows.Forms.ToolStripButton
	Friend WithEvents pnlbt As System.Windows.Forms.Panel
	Friend WithEvents pnlBottom As System.Windows.Forms.Panel
	Friend WithEvents pnlAutoClose As System.Windows.Forms.Panel
	Friend WithEvents lblsec As System.Windows.Forms.Label
	Friend WithEvents chkAutoClose As System.Windows.Forms.CheckBox
	Friend WithEvents lblAttach As System.Windows.Forms.Label
	Friend WithEvents pnlTopAttach As System.Windows.Forms.Panel
	Friend WithEvents pnlLsvAttach As System.Windows.Forms.Panel
	''' <summary>
	''' Declared with the ListViewEx type, not the standard ListView.
	''' </summary>
	Friend WithEvents lsvAttach As ListViewEx
	Friend WithEvents pnlto As System.Windows.Forms.Panel
	Friend WithEvents pnltxtto As System.Windows.Forms.Panel
	Friend WithEvents txtMailUsers As System.Windows.Forms.TextBox
	Friend WithEvents lblSend As System.Windows.Forms.Label
	Friend WithEvents lblTo As System.Windows.Forms.Label
	Friend WithEvents mnuCopyMail As System.Windows.Forms.ContextMenuStrip
	Friend WithEvents mnuPasteMail As System.Windows.Forms.ContextMenuStrip
	Friend WithEvents mnuCopyUsers As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents pnlSubject As System.Windows.Forms.Panel
	Friend WithEvents pnlTxSub As System.Windows.Forms.Panel
	Friend WithEvents txtSubject As System.Windows.Forms.TextBox
	Friend WithEvents lblSubject As System.Windows.Forms.Label
	Friend WithEvents pnlCC As System.Windows.Forms.Panel
	Friend WithEvents pnltxtcc As System.Windows.Forms.Panel
	Friend WithEvents txtCCusers As System.Windows.Forms.TextBox
	Friend WithEvents lblCc As System.Windows.Forms.Label
	Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Friend WithEvents mnuPresetMsg As System.Windows.Forms.ContextMenuStrip
	Friend WithEvents dgvUsers As System.Windows.Forms.DataGridView
	Friend WithEvents mnuMailSend As System.Windows.Forms.ContextMenuStrip
	Friend WithEvents mnuCutSend As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuCopySend As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuPasteSend As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuDeleteSend As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents mnuSelectAllSend As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents pnltxtAutoclose As System.Windows.Forms.Panel
	Friend WithEvents txtClose As System.Windows.Forms.TextBox
	Friend WithEvents mnuRemoveMailfile As System.Windows.Forms.ContextMenuStrip
	Friend WithEvents mnuRemoveFile As System.Windows.Forms.ToolStripMenuItem
	''' <summary>
	''' Unlike the other controls this field is Public, so code outside the assembly can reach the
	''' text box as well.
	''' </summary>
	Public WithEvents txtMail As System.Windows.Forms.TextBox
	Friend WithEvents tbrspellcheck As System.Windows.Forms.ToolStripButton
	Friend WithEvents NHunspellTextBoxExtender1 As NHunspellExtender.NHunspellTextBoxExtender
	Friend WithEvents FLPanelTo As System.Windows.Forms.FlowLayoutPanel
	''' <summary>
	''' Declared with the FlatTextBox type, the same type as _ctxt further down.
	''' </summary>
	Friend WithEvents txtMailUser2 As FlatTextBox
	Friend WithEvents FLPanelCC As System.Windows.Forms.FlowLayoutPanel
	Friend WithEvents txtMailUserCC2 As FlatTextBox
	Friend WithEvents mnuPasteUsers As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents pnlToolStripLine As System.Windows.Forms.Panel
	Friend WithEvents pnlHeader As System.Windows.Forms.Panel
	Friend WithEvents lblHeaderImage As System.Windows.Forms.Label
	Friend WithEvents lblHeaderTitle As System.Windows.Forms.Label
	Friend WithEvents lblHeaderClose As System.Windows.Forms.Label
	Friend WithEvents ctrlSvMoveTab As BELREDOR.Common.SVMoveTab
	Friend WithEvents lblStatus As System.Windows.Forms.Label
	Friend WithEvents tlpStatus As System.Windows.Forms.TableLayoutPanel

#Region " API "

	''' <summary>
	''' The ANSI alias with Integer parameters returns a 32-bit window value, so a window handle
	''' must first be converted to Integer before it is passed in.
	''' </summary>
	Private Declare Function GetWindowLong _
				   Lib "user32" _
				   Alias "GetWindowLongA" _
				   (ByVal Hwnd As Integer, _
					ByVal nIndex As Integer) As Integer

	' Windows style constants
	Private Const GWL_STYLE As Integer = (-16)
	''' <summary>
	''' Testing the value GetWindowLong returns for GWL_STYLE with And against this bit shows
	''' whether the window has a vertical scroll bar. For example, (style And WS_VSCROLL) &lt;&gt; 0
	''' means the bar is present.
	''' </summary>
	Private Const WS_VSCROLL As Integer = &H200000
	Private Const WS_HSCROLL As Integer = &H100000

	''' <summary>
	''' The path is a StringBuilder because the shell can write the icon source file back into the
	''' buffer and update index. The returned handle is an icon the caller must release.
	''' </summary>
	<DllImport("shell32.dll", CharSet:=CharSet.Auto)> _
	Public Shared Function ExtractAssociatedIcon(ByVal hInst As IntPtr, ByVal iconPath As System.Text.StringBuilder, ByRef index As Short) As IntPtr
	End Function

#End Region

#Region " Members "

	Private _msgid As String
	Private _tablename As String

	Private emo As Emoji
#End Region

#Region " Properties "
	Public fSelectUsers As SelectedUsersMaster
	Public mail_font_underline As Boolean
	Public mail_font_italic As Boolean
	Public mail_font_bold As Boolean

	''' <summary>
	''' COM interop interface from mshtml, so members are reached through the interop layer rather
	''' than the managed HtmlDocument wrapper.
	''' </summary>
	Private htmlDocument As IHTMLDocument2

	Private _slimScrollBody As SlimGridScrollBar
	Private _slimScrollTo As SlimGridScrollBar
	Private _slimScrollCC As SlimGridScrollBar

	''' <summary>
	''' A System.Timers.Timer raises Elapsed on a thread-pool thread, so any handler that touches
	''' controls must marshal the call back to the UI thread.
	''' </summary>
	Private _rnotificationTimer As System.Timers.Timer

	Private _mailSentPath As String
	Private _mailInboxPath As String

	''' <summary>The list form this window acts on, read where it acts (Details._listForm: the list shown once the one it was given was closed).</summary>
	Private ReadOnly Property _fMail As frmMail
		Get
			' TryCast yields Nothing when _listForm is missing or is not a frmMail, so every use
			' must check for Nothing first.
			Return TryCast(_listForm, frmMail)
		End Get
	End Property

	''' <summary>
	''' An unassigned Date field holds Date.MinValue, so a date that was never set cannot be told
	''' apart from that value.
	''' </summary>
	Private _receiveddate As Date

	Private _uid As Integer
	Private _fromJid As Jid
	''' <summary>
	''' Starts as False until code in the class assigns it.
	''' </summary>
	Private _mailsent As Boolean

	Private _currentUser As UserInfo

	Private _mldate As Date

	Private _mailreadusers As String

	Private _stoptime As Date
	Private _minutes As Long
	Private _seconds As Long
	Private _hours As Long
	Private _messageId As String

	Private txtname As String
	Private _ctxt As FlatTextBox


	''' <summary>
	''' A Visual Basic Collection is indexed from 1, not 0, and stores items as Object.
	''' </summary>
	Private _mailServersList As Collection

	Private _view As Boolean

	''' <summary>
	''' Unlike _rnotificationTimer, a Windows Forms timer ticks on the UI thread, so its handler may
	''' update controls directly.
	''' </summary>
	Private _closeTimer As System.Windows.Forms.Timer
	Private _touserkey As String


	Private _lvw As ListViewItem
	Private _isApiNotify As Boolean
	Private _apiColor As String
	Private _stringToPrint As String
	''' <summary>
	''' Nothing until assigned, so it must be created before any item is added.
	''' </summary>
	Private _downloadList As List(Of String)
	''' <summary>
	''' Public and untyped, so values come back as Object and must be cast, and code outside the
	''' class can change its contents.
	''' </summary>
	Public FileWorkers As Hashtable

	''' <summary>
	''' Holds a managed HtmlElement, separate from the COM document held in htmlDocument.
	''' </summary>
	Private _activeElement As HtmlElement

	Private _isSender As Boolean

	''' <summary>
	''' A Public field that any caller can set at any time, so code in the class cannot assume its
	''' value stays fixed.
	''' </summary>
	Public _newtab As Boolean

	Private _isClosingByEsc As Boolean

	''' <summary>
	''' Long, so it can hold identifiers wider than 32 bits.
	''' </summary>
	Private _remoteServerID As Long

#End Region
End Class
