' Declares the designer half of a form class that derives from BELREDOR.Plugin.Details: the
' WithEvents controls, two Win32 imports with their constants, and the private and public fields
' that the form's logic shares. The controls include panels, tool strips, context menus, two
' WebBrowser instances, file and font dialogs, image lists, Windows Forms timers, a progress bar
' and a spell-check extender. The fields hold message identifiers, storage paths, sender and user
' objects, dates, countdown parts, an HTML document reference and a public table of file workers.
' No methods or call order appear here.
Imports BELREDOR.Common.Commands
Imports BELREDOR.Common.Images
Imports BELREDOR.File
Imports OM.Packet
Imports BELREDOR.User
Imports BELREDOR.OMDB.OMDB
Imports BELREDOR.Plugin
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Timers
Imports BELREDOR.Common.Resources
Imports OM.Resources
Imports mshtml
Imports NHunspellExtender
Imports BELREDOR.Common
Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmAddMail
    Inherits BELREDOR.Plugin.Details

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Each WithEvents field lets methods with a Handles clause bind to it, so assigning a new
    ''' control to one of these fields moves those handlers to the new instance.
    ''' </summary>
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
    Friend WithEvents tsMailDisplay As System.Windows.Forms.ToolStrip
    Friend WithEvents pnlDisplay As System.Windows.Forms.Panel
    Friend WithEvents pnldisl As System.Windows.Forms.Panel
    Friend WithEvents sfdAttach As System.Windows.Forms.SaveFileDialog
    Friend WithEvents fdMail As System.Windows.Forms.FontDialog
    Friend WithEvents pnlCompose As System.Windows.Forms.Panel
    Friend WithEvents imlfiles As System.Windows.Forms.ImageList
    Friend WithEvents sfdMailAttach As System.Windows.Forms.SaveFileDialog
    Friend WithEvents imlrusers As System.Windows.Forms.ImageList
    Friend WithEvents pnlAttach As System.Windows.Forms.Panel
    Friend WithEvents tbrAttach As System.Windows.Forms.ToolStripButton
    ''' <summary>
    ''' webrMail and WebPrint are separate WebBrowser controls, so loading a document into one does
    ''' not replace what the other shows.
    ''' </summary>
    Friend WithEvents webrMail As System.Windows.Forms.WebBrowser
    Friend WithEvents pnlbt As System.Windows.Forms.Panel
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents pnlAutoClose As System.Windows.Forms.Panel
    Friend WithEvents lblsec As System.Windows.Forms.Label
    Friend WithEvents chkAutoClose As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' tmrMailFile and tmraClose are Windows Forms timers, so their Tick events run on the UI
    ''' thread and may touch controls directly.
    ''' </summary>
    Friend WithEvents tmrMailFile As System.Windows.Forms.Timer
    Friend WithEvents tbrPause As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbrlbltmr As System.Windows.Forms.ToolStripLabel
    Friend WithEvents tmraClose As System.Windows.Forms.Timer
    Friend WithEvents sfdAnnounce As System.Windows.Forms.SaveFileDialog
    Friend WithEvents pnlFileReceived As System.Windows.Forms.Panel
    Friend WithEvents pnlSFiles As System.Windows.Forms.Panel
    Friend WithEvents lnkSaveAttach As System.Windows.Forms.LinkLabel
    Friend WithEvents mnuToolBar As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReply As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuForward As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlDCenter As System.Windows.Forms.Panel
    Friend WithEvents PnlTopArrow As System.Windows.Forms.Panel
    Friend WithEvents lblDArrow As System.Windows.Forms.Label
    ''' <summary>
    ''' ListViewEx and FlatTextBox are custom control types, not the standard ListView and TextBox.
    ''' </summary>
    Friend WithEvents lsvFiles As ListViewEx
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
    Friend WithEvents mnuclose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WebPrint As System.Windows.Forms.WebBrowser
    Friend WithEvents txtMail As System.Windows.Forms.TextBox
    ''' <summary>
    ''' PrintDocument raises PrintPage for each page, and a handler must set HasMorePages to get
    ''' more than one page.
    ''' </summary>
    Friend WithEvents PrintDocument1 As System.Drawing.Printing.PrintDocument
    Friend WithEvents pnlSaveAttachment As System.Windows.Forms.Panel
    Friend WithEvents pbarFileAttachment As System.Windows.Forms.ProgressBar
    Friend WithEvents tbrspellcheck As System.Windows.Forms.ToolStripButton
    ''' <summary>
    ''' The extender comes from the imported NHunspellExtender namespace and adds spell checking to
    ''' text boxes it is linked to.
    ''' </summary>
    Friend WithEvents NHunspellTextBoxExtender1 As Global.NHunspellExtender.NHunspellTextBoxExtender
    Friend WithEvents FLPanelTo As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents FLPanelUsers As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents FLPanelCCUsers As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents txtMailUser2 As FlatTextBox
    Friend WithEvents FLPanelCC As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents txtMailUserCC2 As FlatTextBox
    Friend WithEvents mnuReplyAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReceive As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuOpenfile As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCopyReceive As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPasteUsers As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlToolStripLine As System.Windows.Forms.Panel
    Friend WithEvents mnuGroupAnnouncementsSep As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuGroupAnnouncements As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents pnlHeaderTop As System.Windows.Forms.Panel
    Friend WithEvents lblHeaderImage As System.Windows.Forms.Label
    Friend WithEvents lblHeaderTitle As System.Windows.Forms.Label
    Friend WithEvents lblHeaderClose As System.Windows.Forms.Label
    Friend WithEvents ctrlSvMoveTab As BELREDOR.Common.SVMoveTab
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents tlpStatus As System.Windows.Forms.TableLayoutPanel

#Region "DLL"
    ''' <summary>
    ''' The Declare uses the ANSI entry point GetWindowLongA with 32-bit Integer arguments. Given
    ''' GWL_STYLE, it returns the window style bits, which are tested against the scroll-bar flags
    ''' below.
    ''' </summary>
    Private Declare Function GetWindowLong Lib "user32" _
                            Alias "GetWindowLongA" (ByVal Hwnd As Integer, _
                            ByVal nIndex As Integer) As Integer

    ''' <summary>
    ''' GWL_STYLE is the standard Win32 index (-16) for reading a window's style. For example,
    ''' (style And WS_VSCROLL) &lt;&gt; 0 means the vertical scroll bar style is set.
    ''' </summary>
    Private Const GWL_STYLE As Integer = (-16)
    ''' <summary>
    ''' &amp;H200000 is bit 21 and &amp;H100000 is bit 20, so one style value can be masked for each
    ''' scroll bar on its own.
    ''' </summary>
    Private Const WS_VSCROLL As Integer = &H200000
    Private Const WS_HSCROLL As Integer = &H100000

    ''' <summary>
    ''' The shell call returns an icon handle for the file named in iconPath. It takes a
    ''' StringBuilder and a ByRef index because the API may write a path and an icon index back, and
    ''' the caller owns the returned handle.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("shell32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto)> Public Shared Function ExtractAssociatedIcon(ByVal hInst As IntPtr, ByVal iconPath As System.Text.StringBuilder, ByRef index As Short) As IntPtr
    End Function
#End Region

#Region "Declaration"

    ''' <summary>
    ''' The emoji picker instance used by the compose tool strip's emotion button.
    ''' </summary>
    Private emo As Emoji
    Private _msgid As String
    Private _tablename As String
    ''' <summary>
    ''' Public, so code outside this form can reach the selected-users form.
    ''' </summary>
    Public fSelectUsers As SelectedUsersMaster
    ''' <summary>
    ''' The three font flags are public Boolean fields. They default to False until code sets them.
    ''' </summary>
    Public mail_font_underline As Boolean
    Public mail_font_italic As Boolean
    Public mail_font_bold As Boolean
    Private _ctxt As FlatTextBox
    ''' <summary>
    ''' An MSHTML COM document interface, which gives access to the document model behind a
    ''' WebBrowser.
    ''' </summary>
    Private htmlDocument As IHTMLDocument2
    ''' <summary>
    ''' Unlike the Windows Forms timers above, a System.Timers.Timer raises Elapsed on a thread-pool
    ''' thread unless SynchronizingObject is set. A handler that touches controls must then marshal
    ''' to the UI thread.
    ''' </summary>
    Private _rnotificationTimer As System.Timers.Timer
    Private _mailSentPath As String
    Private _mailInboxPath As String
    Private _fMail As frmMail
    Private _receiveddate As Date
    Private _uid As Integer
    Private _fromJid As Jid
    Private _mailsent As Boolean
    Private _currentUser As UserInfo
    Private _mldate As Date
    Private _mailreadusers As String
    ''' <summary>
    ''' A stop time kept with separate hour, minute and second parts, all of which default to zero.
    ''' </summary>
    Private _stoptime As DateTime
    Private _minutes As Long
    Private _seconds, _hours As Long
    Private _messageId As String
    Dim txtname As String
    ''' <summary>
    ''' A non-generic VB Collection, so its items come back as Object and its index starts at 1.
    ''' </summary>
    Dim _mailServersList As Collection
    Dim _view As Boolean
    ''' <summary>
    ''' A third Windows Forms timer held in code rather than declared WithEvents. Any handlers for
    ''' it must be attached with AddHandler.
    ''' </summary>
    Dim _closeTimer As System.Windows.Forms.Timer
    Private _touserkey As String
    Dim _lvw As ListViewItem
    ''' <summary>
    ''' Used to restart notifications after iphone user stop the timer
    ''' </summary>
    ''' <remarks></remarks>
    Dim _isApiNotify As Boolean
    Dim _apiColor As String
    Private _stringToPrint As String
    ''' <summary>
    ''' Starts as Nothing until code creates the list.
    ''' </summary>
    Private _downloadList As List(Of String)
    ''' <summary>
    ''' A public non-generic Hashtable, so keys and values are stored as Object and must be cast
    ''' when read.
    ''' </summary>
    Public FileWorkers As Hashtable
    ''' <summary>
    ''' A managed HtmlElement wrapper, separate from the raw MSHTML document held in htmlDocument.
    ''' </summary>
    Private _activeElement As System.Windows.Forms.HtmlElement
    Private _isSender As Boolean
    Public _newtab As Boolean
    Private _isClosingByEsc As Boolean
    ''' <summary>
    ''' Declared as Long (64-bit), unlike _uid, which is an Integer.
    ''' </summary>
    Private _remoteServerID As Long
#End Region

End Class
