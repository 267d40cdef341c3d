' Builds the drive plugin's file list view by writing a generated HTML page into a WebBrowser
' control, injecting styles and script into it, and exposing a script helper so the page can call
' back into .NET. On load the steps run in a fixed order: the page is written before styles and
' script are injected, then handlers are added, values reset, the current user key read, settings
' loaded, files requested from the server, menu texts translated, and finally the page's scrollbar
' script is invoked. The properties expose the view's state from fields, and every step logs its
' exception instead of rethrowing it.
Namespace BELREDOR.Drive
Partial Public Class DriveFilesList
    Inherits BELREDOR.Plugin.List

#Region "Controls"
#End Region

#Region "Members"
    ''' <summary>
    ''' The helper is built with this list as its owner and becomes the page's ObjectForScripting in
    ''' BrowserControlDocumentWrite, so script in the page calls into it.
    ''' </summary>
    Private _fileScript As New DriveFileScriptHelper(Me)
    Private _noOfRows As Short = 15
    Private _subFolder As String = String.Empty
    Private _orderBy As String = String.Empty
    Private _orderType As String = String.Empty

#End Region

#Region "Properties"
    Public ReadOnly Property UserKey() As String
        Get
            Return _userKey
        End Get
    End Property

    Public ReadOnly Property RoomKey() As String
        Get
            Return _roomKey
        End Get
    End Property

    Public ReadOnly Property SubFolder() As String
        Get
            Return _subFolder
        End Get
    End Property

    Public ReadOnly Property IsAllFiles() As Boolean
        Get
            Return _isAllFiles
        End Get
    End Property

    Public ReadOnly Property IsVersionFiles() As Boolean
        Get
            Return _isVersionFiles
        End Get
    End Property

    ''' <summary>
    ''' IsTrashFiles and ToJID are the only writable properties here; the rest just return their
    ''' backing field.
    ''' </summary>
    Public Property IsTrashFiles() As Boolean
        Get
            Return _isTrashFiles
        End Get
        Set(ByVal value As Boolean)
            _isTrashFiles = value
        End Set
    End Property

    Public ReadOnly Property IsMoveFile() As Boolean
        Get
            Return _isMoveFile
        End Get
    End Property

    Public Property ToJID() As Packet.Jid
        Get
            Return _toJID
        End Get
        Set(ByVal value As Packet.Jid)
            _toJID = value
        End Set
    End Property

    ''' <summary>
    ''' Returns _fileKey; there is no separate field for the key of a file being moved.
    ''' </summary>
    Public ReadOnly Property MovingFileKey() As String
        Get
            Return _fileKey
        End Get
    End Property

    Public ReadOnly Property RemoteServerID() As Long
        Get
            Return _remoteServerID
        End Get
    End Property

#End Region

#Region "Constructor"
    ''' <summary>
    ''' InitializeComponent must run first because the icon and name setters act on the initialized
    ''' control; Name is set before PluginName copies it, so the plugin name is "Drive".
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.Icon = My.Resources.drive_unsel_light
        Me.DarkIcon = My.Resources.drive_unsel
        Me.SelectedIcon = My.Resources.drive_sel
        Me.Name = "Drive"
        Me.PluginName = Me.Name
        Me.DoubleBuffered = True
        Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)
    End Sub
#End Region

#Region "Form Events"
    Private Sub DriveFilesList_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' KeyPreview lets the form receive key events before the focused child control does.
            Me.KeyPreview = True
            ' The page must exist before AssignStyleSheet, which dereferences Document.DomDocument
            ' and the head element.
            BrowserControlDocumentWrite()
            AssignStyleSheet(webDrive)
            AddHandlers()
            ClearValues()
            ' The user key is set after ClearValues and before LoadSettings and the server
            ' request, so those run with it available.
            _userKey = User.UserServices.GetCurrentUser.Key
            LoadSettings()
            GetDriveFilesFromServer()
            ChangeLanguage()
            ' setcustomscrollbar comes from the script injected by AssignStyleSheet, so this call
            ' only works after that injection; it passes the current scrollbar theme name.
            CType(webDrive, WebBrowser).Document.InvokeScript("setcustomscrollbar", New String() {Common.Func.GetCustomScrollbarTheme})
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub BrowserControlDocumentWrite()
        Try
            ' The page is written only once; later calls skip the write and only set
            ' ObjectForScripting if it is still missing.
            If CType(webDrive, WebBrowser).Document Is Nothing Then
                ' Only the header goes inside the file-main div; the file container,
                ' already-exists, create-folder and rename sections follow it as siblings in the
                ' body.
                Dim htmlText As String = String.Format("<html><body><div id='file-main' class='file-main'>{0}</div>{1}{2}{3}{4}</body></html>", GetHeaderHtml(), GetFileContainerHtml(), GetFileAlreadyExistsHtml(), GetCreateFolderHtml(), GetRenameHtml())
                ' Navigating to about:blank gives the control an empty document that
                ' Document.Write can then fill.
                CType(webDrive, WebBrowser).Navigate("about:blank")
                CType(webDrive, WebBrowser).Document.Write(htmlText)
            End If
            If CType(webDrive, WebBrowser).ObjectForScripting Is Nothing Then CType(webDrive, WebBrowser).ObjectForScripting = _fileScript
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub AssignStyleSheet(ByVal wBrowser As Windows.Forms.WebBrowser)
        Try
            Dim bName As String = wBrowser.Name
            Dim styleSheet As mshtml.IHTMLStyleSheet2
            ' The base sheet is created at index 0, so sheets added later, such as the dark theme,
            ' follow it and can override its rules.
            styleSheet = CType(CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            styleSheet.cssText = HtmlHelper.GetStyles() + vbCrLf + BELREDOR.Common.Func.GetCustomScrollbarMinCSS
            ' Takes the first head element; if none exists the indexing throws and the exception
            ' is caught and logged.
            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim s As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim element As mshtml.IHTMLScriptElement = CType(s.DomElement, mshtml.IHTMLScriptElement)
            ' The page script is the helper JS followed by the custom scrollbar JS, joined by a
            ' line break.
            element.text = HtmlHelper.GetJS + vbCrLf + BELREDOR.Common.Func.GetCustomScrollbarJS(True)
            head.AppendChild(s)
            AppendStyleSheet(wBrowser)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub AppendStyleSheet(ByVal wBrowser As Windows.Forms.WebBrowser)
        Try
            If wBrowser.Document Is Nothing Then Exit Sub
            Dim cssName As String = String.Empty
            If Common.Template.IS_DARK_THEME = True Then
                cssName = "dark-theme"
            End If
            ' An empty class name is sent for the light theme, so the body class is set on every
            ' call, not only in dark mode.
            wBrowser.Document.InvokeScript("setbodyclassname", New String() {cssName})
            Dim document As mshtml.IHTMLDocument2 = CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2)
            Dim styleSheet As mshtml.IHTMLStyleSheet2
            ' The new sheet goes at the end of styleSheets so its rules come after the earlier
            ' ones; in light theme it is still created but left empty.
            styleSheet = CType(document.createStyleSheet("", document.styleSheets.length), mshtml.IHTMLStyleSheet2)
            If Common.Template.IS_DARK_THEME = True Then styleSheet.cssText = HtmlHelper.GetThemeCss()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ChangeLanguage()
        Try
            ' With no languages loaded the menu texts keep their designer values.
            If PLUGIN_HOST.LanguageCount = 0 Then Exit Sub
            ' Each menu item's current text is the input to ChangeLanguageForText and is replaced
            ' by its result.
            mnuAddFile.Text = ChangeLanguageForText(mnuAddFile.Text)
            mnuAddFolder.Text = ChangeLanguageForText(mnuAddFolder.Text)
            mnuCreateFolder.Text = ChangeLanguageForText(mnuCreateFolder.Text)
            mnuOpen.Text = ChangeLanguageForText(mnuOpen.Text)
            mnuDownload.Text = ChangeLanguageForText(mnuDownload.Text)
            mnuRenameFile.Text = ChangeLanguageForText(mnuRenameFile.Text)
            mnuRenameFolder.Text = ChangeLanguageForText(mnuRenameFolder.Text)
            mnuMoveFile.Text = ChangeLanguageForText(mnuMoveFile.Text)
            mnuVersions.Text = ChangeLanguageForText(mnuVersions.Text)
            mnuAllowShare.Text = ChangeLanguageForText(mnuAllowShare.Text)
            mnuSharedUsers.Text = ChangeLanguageForText(mnuSharedUsers.Text)
            mnuQuote.Text = ChangeLanguageForText(mnuQuote.Text)
            mnuDeleteFile.Text = ChangeLanguageForText(mnuDeleteFile.Text)
            mnuDeleteFolder.Text = ChangeLanguageForText(mnuDeleteFolder.Text)
            mnuSortBy.Text = ChangeLanguageForText(mnuSortBy.Text)
            mnuRefresh.Text = ChangeLanguageForText(mnuRefresh.Text)
            mnuSortByDate.Text = ChangeLanguageForText(mnuSortByDate.Text)
            mnuSortByName.Text = ChangeLanguageForText(mnuSortByName.Text)
            mnuSortBySize.Text = ChangeLanguageForText(mnuSortBySize.Text)
            mnuAscending.Text = ChangeLanguageForText(mnuAscending.Text)
            mnuDecending.Text = ChangeLanguageForText(mnuDecending.Text)
            mnuVersionOpenFile.Text = ChangeLanguageForText(mnuVersionOpenFile.Text)
            mnuVersionDownloadFile.Text = ChangeLanguageForText(mnuVersionDownloadFile.Text)
            mnuVersionRestore.Text = ChangeLanguageForText(mnuVersionRestore.Text)
            mnuTrashOpenFile.Text = ChangeLanguageForText(mnuTrashOpenFile.Text)
            mnuTrashDownloadFile.Text = ChangeLanguageForText(mnuTrashDownloadFile.Text)
            mnuTrashRestore.Text = ChangeLanguageForText(mnuTrashRestore.Text)
            mnuTrashDelete.Text = ChangeLanguageForText(mnuTrashDelete.Text)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

End Class
End Namespace
