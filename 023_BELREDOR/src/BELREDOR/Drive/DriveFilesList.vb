Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports BELREDOR.Packet
Imports System.Windows.Forms
Imports System.ComponentModel
Imports BELREDOR.OMDB
Imports System.IO
Imports BELREDOR.File
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports BELREDOR.User
Imports BELREDOR


Namespace BELREDOR.Drive
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class DriveFilesList
    Inherits BELREDOR.Plugin.List

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' The browser's own context menu and drop handling are turned off, so the strips below supply
    ''' every menu. The form itself still accepts drops.
    ''' </summary>
    Friend WithEvents webDrive As BELREDOR.Common.WebBrowserEx
    ''' <summary>
    ''' All three context menus are created with the components container. They are never added to
    ''' Controls, so only components.Dispose frees them.
    ''' </summary>
    Friend WithEvents cmsDriveFile As System.Windows.Forms.ContextMenuStrip
    ''' <summary>
    ''' The caption "Open" is also used by mnuVersionOpenFile and mnuTrashOpenFile, and "Download"
    ''' by mnuDownload and its version and trash counterparts, so handlers must be matched by field
    ''' rather than by caption.
    ''' </summary>
    Friend WithEvents mnuOpen As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The file and folder items share the caption "Delete", and the two Rename items do too. Only
    ''' the item name tells them apart.
    ''' </summary>
    Friend WithEvents mnuDeleteFile As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' tssDelete is the only separator with a back color of its own, a light gray of 224 in each
    ''' channel. It separates the delete items from Sort By and Refresh.
    ''' </summary>
    Friend WithEvents tssDelete As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' mnuRefresh is the last item in cmsDriveFile, and it is the only item that sets its own back
    ''' color, fore color and Segoe UI 9 point font. The other items take these from the strip.
    ''' </summary>
    Friend WithEvents mnuRefresh As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteFolder As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' mnuAddFile, mnuAddFolder and mnuCreateFolder open cmsDriveFile as a group, and tssFolder
    ''' closes that group.
    ''' </summary>
    Friend WithEvents mnuAddFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tssFolder As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' pnlMain is the form's only direct control. It fills the client area, and it holds only
    ''' webDrive, which also fills it.
    ''' </summary>
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    ''' <summary>
    ''' The drop-down holds six entries: three sort keys (Date, Name, Size), then
    ''' ToolStripSeparator1, then the two directions.
    ''' </summary>
    Friend WithEvents mnuSortBy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSortByDate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSortByName As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVersions As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' All three context strips carry the same Name, "mnuGroupChat", so only their field tells them
    ''' apart. This strip is the only one whose Text is set, and it reuses the caption of
    ''' mnuVersionRestore.
    ''' </summary>
    Friend WithEvents cmsVersionFile As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuVersionOpenFile As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' cmsDriveFile shows a check margin and no image margin. Any item in it, this one included,
    ''' can display a check mark when its Checked state is set.
    ''' </summary>
    Friend WithEvents mnuAllowShare As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuote As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRenameFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRenameFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSortBySize As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMoveFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCreateFolder As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The trash strip has four items and adds a third item captioned "Delete", after mnuDeleteFile
    ''' and mnuDeleteFolder.
    ''' </summary>
    Friend WithEvents cmsTrashFile As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuTrashOpenFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTrashRestore As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTrashDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVersionRestore As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tssQuote As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' Ascending and descending sit after the separator in the Sort By drop-down, apart from the
    ''' sort keys.
    ''' </summary>
    Friend WithEvents mnuAscending As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The field name is spelled as shown, and its caption "Descending " ends in a space. Any code
    ''' that compares Text must include that space.
    ''' </summary>
    Friend WithEvents mnuDecending As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSharedUsers As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDownload As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVersionDownloadFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTrashDownloadFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOboDocChat As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Until they are assigned, these fields hold their language defaults: Nothing for strings and
    ''' object types, False for Booleans, 0 for Longs and DateTime.MinValue for _lastMessageDate.
    ''' </summary>
    Private _lastMessageID As String
    Private _lastMessageDate As DateTime
    Private _userKey As String
    Private _roomKey As String
    Private _searchValue As String
    Private _searchType As String
    Private IssearchType As Boolean
    Private _isAllFiles As Boolean
    Private _isMyFiles As Boolean
    Private _isSharedMeFiles As Boolean
    Private _isVersionFiles As Boolean
    Private _isMoveFile As Boolean
    Private _isTrashFiles As Boolean
    Private _subFolderOfMoveFile As String
    Private _manualSelectKey As String
    Private _lastYearMonth As String
    Private _toJID As Jid
    Private _rowID As String
    Private _createdBy As Long
    Private _fileID As Long
    Private _fileKey As String
    Private _filePath As String
    Private _fileFolder As String
    Private _remoteServerID As Long
    ''' <summary>
    ''' This field is typed to the IHTMLDocument2 COM interface from the MSHTML library, not to the
    ''' managed HtmlDocument wrapper.
    ''' </summary>
    Private _htmlDocument As mshtml.IHTMLDocument2

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes sure the base class still disposes its controls if components.Dispose
        ' throws.
        Try
            ' Managed objects are released only when disposing is True. A finalizer call passes
            ' False and must not touch them.
            If disposing AndAlso components IsNot Nothing Then
                ' Disposing the container frees cmsDriveFile, cmsVersionFile and cmsTrashFile.
                ' Each strip in turn disposes its own items and drop-down items.
                components.Dispose()
            End If
        Finally
            ' The base call disposes pnlMain and, through it, webDrive.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmsDriveFile = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAddFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCreateFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.tssFolder = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDownload = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRenameFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRenameFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMoveFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVersions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAllowShare = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSharedUsers = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuote = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOboDocChat = New System.Windows.Forms.ToolStripMenuItem()
        Me.tssQuote = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDeleteFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.tssDelete = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSortBy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSortByDate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSortByName = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSortBySize = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAscending = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDecending = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.webDrive = New BELREDOR.Common.WebBrowserEx()
        Me.cmsVersionFile = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuVersionOpenFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVersionDownloadFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVersionRestore = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsTrashFile = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuTrashOpenFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTrashDownloadFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTrashRestore = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTrashDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsDriveFile.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        Me.cmsVersionFile.SuspendLayout()
        Me.cmsTrashFile.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmsDriveFile
        '
        Me.cmsDriveFile.BackColor = System.Drawing.Color.White
        Me.cmsDriveFile.DropShadowEnabled = False
        Me.cmsDriveFile.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.cmsDriveFile.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAddFile, Me.mnuAddFolder, Me.mnuCreateFolder, Me.tssFolder, Me.mnuOpen, Me.mnuDownload, Me.mnuRenameFile, Me.mnuRenameFolder, Me.mnuMoveFile, Me.mnuVersions, Me.mnuAllowShare, Me.mnuSharedUsers, Me.mnuQuote, Me.mnuOboDocChat, Me.tssQuote, Me.mnuDeleteFile, Me.mnuDeleteFolder, Me.tssDelete, Me.mnuSortBy, Me.mnuRefresh})
        Me.cmsDriveFile.Name = "mnuGroupChat"
        Me.cmsDriveFile.ShowCheckMargin = True
        Me.cmsDriveFile.ShowImageMargin = False
        Me.cmsDriveFile.Size = New System.Drawing.Size(158, 418)
        '
        'mnuAddFile
        '
        Me.mnuAddFile.Name = "mnuAddFile"
        Me.mnuAddFile.Size = New System.Drawing.Size(157, 22)
        Me.mnuAddFile.Text = "Upload File..."
        '
        'mnuAddFolder
        '
        Me.mnuAddFolder.Name = "mnuAddFolder"
        Me.mnuAddFolder.Size = New System.Drawing.Size(157, 22)
        Me.mnuAddFolder.Text = "Upload Folder..."
        '
        'mnuCreateFolder
        '
        Me.mnuCreateFolder.Name = "mnuCreateFolder"
        Me.mnuCreateFolder.Size = New System.Drawing.Size(157, 22)
        Me.mnuCreateFolder.Text = "Create Folder"
        '
        'tssFolder
        '
        Me.tssFolder.Name = "tssFolder"
        Me.tssFolder.Size = New System.Drawing.Size(154, 6)
        '
        'mnuOpen
        '
        Me.mnuOpen.Name = "mnuOpen"
        Me.mnuOpen.Size = New System.Drawing.Size(157, 22)
        Me.mnuOpen.Text = "Open"
        '
        'mnuDownload
        '
        Me.mnuDownload.Name = "mnuDownload"
        Me.mnuDownload.Size = New System.Drawing.Size(157, 22)
        Me.mnuDownload.Text = "Download"
        '
        'mnuRenameFile
        '
        Me.mnuRenameFile.Name = "mnuRenameFile"
        Me.mnuRenameFile.Size = New System.Drawing.Size(157, 22)
        Me.mnuRenameFile.Text = "Rename"
        '
        'mnuRenameFolder
        '
        Me.mnuRenameFolder.Name = "mnuRenameFolder"
        Me.mnuRenameFolder.Size = New System.Drawing.Size(157, 22)
        Me.mnuRenameFolder.Text = "Rename"
        '
        'mnuMoveFile
        '
        Me.mnuMoveFile.Name = "mnuMoveFile"
        Me.mnuMoveFile.Size = New System.Drawing.Size(157, 22)
        Me.mnuMoveFile.Text = "Move"
        '
        'mnuVersions
        '
        Me.mnuVersions.Name = "mnuVersions"
        Me.mnuVersions.Size = New System.Drawing.Size(157, 22)
        Me.mnuVersions.Text = "Versions"
        '
        'mnuAllowShare
        '
        Me.mnuAllowShare.Name = "mnuAllowShare"
        Me.mnuAllowShare.Size = New System.Drawing.Size(157, 22)
        Me.mnuAllowShare.Text = "Shareable"
        '
        'mnuSharedUsers
        '
        Me.mnuSharedUsers.Name = "mnuSharedUsers"
        Me.mnuSharedUsers.Size = New System.Drawing.Size(157, 22)
        Me.mnuSharedUsers.Text = "Shared Users..."
        '
        'mnuQuote
        '
        Me.mnuQuote.Name = "mnuQuote"
        Me.mnuQuote.Size = New System.Drawing.Size(157, 22)
        Me.mnuQuote.Text = "Quote"
        '
        'mnuOboDocChat
        '
        Me.mnuOboDocChat.Name = "mnuOboDocChat"
        Me.mnuOboDocChat.Size = New System.Drawing.Size(157, 22)
        Me.mnuOboDocChat.Text = "Obo DocChat..."
        '
        'tssQuote
        '
        Me.tssQuote.Name = "tssQuote"
        Me.tssQuote.Size = New System.Drawing.Size(154, 6)
        '
        'mnuDeleteFile
        '
        Me.mnuDeleteFile.Name = "mnuDeleteFile"
        Me.mnuDeleteFile.Size = New System.Drawing.Size(157, 22)
        Me.mnuDeleteFile.Text = "Delete"
        '
        'mnuDeleteFolder
        '
        Me.mnuDeleteFolder.Name = "mnuDeleteFolder"
        Me.mnuDeleteFolder.Size = New System.Drawing.Size(157, 22)
        Me.mnuDeleteFolder.Text = "Delete"
        '
        'tssDelete
        '
        Me.tssDelete.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.tssDelete.Name = "tssDelete"
        Me.tssDelete.Size = New System.Drawing.Size(154, 6)
        '
        'mnuSortBy
        '
        Me.mnuSortBy.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSortByDate, Me.mnuSortByName, Me.mnuSortBySize, Me.ToolStripSeparator1, Me.mnuAscending, Me.mnuDecending})
        Me.mnuSortBy.Name = "mnuSortBy"
        Me.mnuSortBy.Size = New System.Drawing.Size(157, 22)
        Me.mnuSortBy.Text = "Sort By"
        '
        'mnuSortByDate
        '
        Me.mnuSortByDate.Name = "mnuSortByDate"
        Me.mnuSortByDate.Size = New System.Drawing.Size(139, 22)
        Me.mnuSortByDate.Text = "Date"
        '
        'mnuSortByName
        '
        Me.mnuSortByName.Name = "mnuSortByName"
        Me.mnuSortByName.Size = New System.Drawing.Size(139, 22)
        Me.mnuSortByName.Text = "Name"
        '
        'mnuSortBySize
        '
        Me.mnuSortBySize.Name = "mnuSortBySize"
        Me.mnuSortBySize.Size = New System.Drawing.Size(139, 22)
        Me.mnuSortBySize.Text = "Size"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(136, 6)
        '
        'mnuAscending
        '
        Me.mnuAscending.Name = "mnuAscending"
        Me.mnuAscending.Size = New System.Drawing.Size(139, 22)
        Me.mnuAscending.Text = "Ascending"
        '
        'mnuDecending
        '
        Me.mnuDecending.Name = "mnuDecending"
        Me.mnuDecending.Size = New System.Drawing.Size(139, 22)
        Me.mnuDecending.Text = "Descending "
        '
        'mnuRefresh
        '
        Me.mnuRefresh.BackColor = System.Drawing.Color.White
        Me.mnuRefresh.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.mnuRefresh.ForeColor = System.Drawing.Color.Black
        Me.mnuRefresh.Name = "mnuRefresh"
        Me.mnuRefresh.Size = New System.Drawing.Size(157, 22)
        Me.mnuRefresh.Text = "Refresh"
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.webDrive)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 0)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(284, 261)
        Me.pnlMain.TabIndex = 1
        '
        'webDrive
        '
        Me.webDrive.AllowWebBrowserDrop = False
        Me.webDrive.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webDrive.IsWebBrowserContextMenuEnabled = False
        Me.webDrive.Location = New System.Drawing.Point(0, 0)
        Me.webDrive.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webDrive.Name = "webDrive"
        Me.webDrive.ScriptErrorsSuppressed = True
        Me.webDrive.Size = New System.Drawing.Size(284, 261)
        Me.webDrive.TabIndex = 0
        '
        'cmsVersionFile
        '
        Me.cmsVersionFile.BackColor = System.Drawing.Color.White
        Me.cmsVersionFile.DropShadowEnabled = False
        Me.cmsVersionFile.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.cmsVersionFile.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuVersionOpenFile, Me.mnuVersionDownloadFile, Me.mnuVersionRestore})
        Me.cmsVersionFile.Name = "mnuGroupChat"
        Me.cmsVersionFile.ShowCheckMargin = True
        Me.cmsVersionFile.ShowImageMargin = False
        Me.cmsVersionFile.Size = New System.Drawing.Size(129, 70)
        Me.cmsVersionFile.Text = "Restore"
        '
        'mnuVersionOpenFile
        '
        Me.mnuVersionOpenFile.Name = "mnuVersionOpenFile"
        Me.mnuVersionOpenFile.Size = New System.Drawing.Size(128, 22)
        Me.mnuVersionOpenFile.Text = "Open"
        '
        'mnuVersionDownloadFile
        '
        Me.mnuVersionDownloadFile.Name = "mnuVersionDownloadFile"
        Me.mnuVersionDownloadFile.Size = New System.Drawing.Size(128, 22)
        Me.mnuVersionDownloadFile.Text = "Download"
        '
        'mnuVersionRestore
        '
        Me.mnuVersionRestore.Name = "mnuVersionRestore"
        Me.mnuVersionRestore.Size = New System.Drawing.Size(128, 22)
        Me.mnuVersionRestore.Text = "Restore"
        '
        'cmsTrashFile
        '
        Me.cmsTrashFile.BackColor = System.Drawing.Color.White
        Me.cmsTrashFile.DropShadowEnabled = False
        Me.cmsTrashFile.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.cmsTrashFile.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTrashOpenFile, Me.mnuTrashDownloadFile, Me.mnuTrashRestore, Me.mnuTrashDelete})
        Me.cmsTrashFile.Name = "mnuGroupChat"
        Me.cmsTrashFile.ShowCheckMargin = True
        Me.cmsTrashFile.ShowImageMargin = False
        Me.cmsTrashFile.Size = New System.Drawing.Size(129, 92)
        '
        'mnuTrashOpenFile
        '
        Me.mnuTrashOpenFile.Name = "mnuTrashOpenFile"
        Me.mnuTrashOpenFile.Size = New System.Drawing.Size(128, 22)
        Me.mnuTrashOpenFile.Text = "Open"
        '
        'mnuTrashDownloadFile
        '
        Me.mnuTrashDownloadFile.Name = "mnuTrashDownloadFile"
        Me.mnuTrashDownloadFile.Size = New System.Drawing.Size(128, 22)
        Me.mnuTrashDownloadFile.Text = "Download"
        '
        'mnuTrashRestore
        '
        Me.mnuTrashRestore.Name = "mnuTrashRestore"
        Me.mnuTrashRestore.Size = New System.Drawing.Size(128, 22)
        Me.mnuTrashRestore.Text = "Restore"
        '
        'mnuTrashDelete
        '
        Me.mnuTrashDelete.Name = "mnuTrashDelete"
        Me.mnuTrashDelete.Size = New System.Drawing.Size(128, 22)
        Me.mnuTrashDelete.Text = "Delete"
        '
        'DriveFilesList
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 261)
        Me.Controls.Add(Me.pnlMain)
        Me.Name = "DriveFilesList"
        Me.Text = "DriveFilesList"
        Me.cmsDriveFile.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        Me.cmsVersionFile.ResumeLayout(False)
        Me.cmsTrashFile.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
