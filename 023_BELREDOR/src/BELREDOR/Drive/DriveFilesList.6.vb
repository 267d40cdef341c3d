' Drives the drive file list shown in the webDrive browser control. It picks the target user or
' room, runs searches, refreshes the list and opens subfolders, and it turns mouse and key events
' from the page into context menus and shortcuts. A right-click in WebBrowser_MouseDown records
' the clicked row in _fileKey, _filePath, _fileFolder, _rowID, _fileID and _createdBy. The open,
' download and delete menu handlers later read those fields, so each menu action works on the last
' right-clicked item. The view flags set by AssignModeKey (_isMyFiles, _isSharedMeFiles,
' _isAllFiles) and the trash, version and move flags decide which menus appear and which fetch
' runs.
Imports mshtml

Imports BELREDOR.Common.Modcommon
Imports BELREDOR.User.UserServices

Namespace BELREDOR.Drive
Partial Public Class DriveFilesList
    Inherits BELREDOR.Plugin.List

    ''' <summary>
    ''' Builds ToJID from the UserKey and RoomKey properties. A room key takes precedence; the
    ''' current user's key is used only when both keys are empty.
    ''' </summary>
    Public Sub SetToJid()
        Try
            Dim uKey As String = UserKey
            Dim rKey As String = RoomKey
            ' If only the room key is set, uKey stays empty, but it is not used because the room
            ' branch below wins.
            If String.IsNullOrEmpty(uKey) AndAlso String.IsNullOrEmpty(rKey) Then
                uKey = GetCurrentUser.Key
            End If
            Dim sjid As BELREDOR.Packet.Jid
            If Not String.IsNullOrEmpty(rKey) Then
                sjid = New BELREDOR.Packet.Jid(rKey)
            Else
                sjid = New BELREDOR.Packet.Jid(uKey)
            End If
            ToJID = sjid
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In mode "D" the key picks a personal drive view: "M" lists the current user's files, "S"
    ''' lists files shared with the user, and any other key lists all files with an empty user key.
    ''' Any other mode treats the key as a room key. The remote server id is reset to 0 and then
    ''' taken from the chat room when a room key is set.
    ''' </summary>
    Public Sub AssignModeKey(ByVal mode As String, ByVal key As String)
        Try
            Dim uKey As String = String.Empty
            Dim rKey As String = String.Empty
            Select Case mode
                Case "D"
                    Select Case key
                        Case "M"
                            uKey = GetCurrentUser.Key
                            _isMyFiles = True
                            Exit Select
                        Case "S"
                            ' The user key becomes -1, then "@", then the server part of the
                            ' current user's JKey; this pseudo user stands for the shared-with-me
                            ' listing.
                            uKey = String.Format("-1@{0}", GetCurrentUser.JKey.Server)
                            _isSharedMeFiles = True
                            Exit Select
                        Case Else
                            _isAllFiles = True
                            Exit Select
                    End Select
                Case Else
                    rKey = key
            End Select
            _userKey = uKey
            _roomKey = rKey
            ' Resetting here means non-room views always use server id 0; room views overwrite it
            ' from the room info below.
            _remoteServerID = 0

            If Not String.IsNullOrEmpty(_roomKey) Then
                Dim roomInfo As BELREDOR.User.ChatRoomInfo = GetChatRoom(_roomKey)
                _remoteServerID = roomInfo.RemoteServerID
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the display label to a one-letter search code: "File Name" gives F, "Folder Name" gives
    ''' L and "Created By" gives C. An unknown label leaves the previous code in place. Unlike
    ''' SearchFile, this does not fetch from the server.
    ''' </summary>
    Public Sub SelectSearchMessage(ByVal type As Object, ByVal svalue As Object)
        Try
            Select Case type
                Case "File Name"
                    _searchType = "F"
                Case "Folder Name"
                    _searchType = "L"
                Case "Created By"
                    _searchType = "C"
            End Select
            _searchValue = CStr(svalue)
            IssearchType = True
            ' The page receives label and value joined by a colon, so "File Name" with "report"
            ' shows as "File Name:report".
            webDrive.Document.InvokeScript("setsearchmessage", New [String]() {CStr(type & ":" & svalue)})
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the flag is cleared; _searchType, _searchValue and the page's search message keep their
    ''' values.
    ''' </summary>
    Public Sub ClearSearchMessage()
        Try
            IssearchType = False
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With a non-empty type it sets the search code, value and flag exactly as SelectSearchMessage
    ''' does. It then clears message ids, fills _searchValue only if nothing is stored yet, and
    ''' always fetches the list.
    ''' </summary>
    Public Sub SearchFile(ByVal searchVal As String, ByVal type As String)
        Try
            If Not String.IsNullOrEmpty(type) Then
                Select Case type
                    Case "File Name"
                        _searchType = "F"
                        Exit Select
                    Case "Folder Name"
                        _searchType = "L"
                        Exit Select
                    Case "Created By"
                        _searchType = "C"
                        Exit Select
                End Select
                _searchValue = searchVal
                IssearchType = True
                webDrive.Document.InvokeScript("setsearchmessage", New [String]() {type & ":" & searchVal})
            End If
            ' Receives the current search flag, whereas RefreshFile and OpenSubFolder always pass
            ' False.
            ClearMessageIDsOnly(IssearchType)
            ' Example: with type "" and searchVal "abc" and no earlier search value, _searchValue
            ' becomes "abc" and the page hides its content menu before the fetch.
            If String.IsNullOrEmpty(_searchValue) Then
                _searchValue = searchVal
                webDrive.Document.InvokeScript("hidecontentmenu")
            End If
            GetDriveFilesFromServer()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears message ids and any pending move values before fetching, so the reload starts from an
    ''' empty selection.
    ''' </summary>
    Public Sub RefreshFile()
        Try
            ClearMessageIDsOnly(False)
            ClearMoveFileValues()
            GetDriveFilesFromServer()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' While a move is in progress, the folder is listed through the move-specific fetch and the
    ''' method returns, so the normal listing is not requested as well.
    ''' </summary>
    Public Sub OpenSubFolder(ByVal subFolder As String)
        Try
            ClearMessageIDsOnly(False)
            _subFolder = subFolder
            If _isMoveFile Then
                GetDriveFilesForMoveFromServer()
                Exit Sub
            End If
            GetDriveFilesFromServer()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub webDrive_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles webDrive.SizeChanged
        Try
            ' InvokeScript needs a loaded document, so resize events that fire before the browser
            ' is created or has a document are ignored.
            If Not Me.webDrive.Created OrElse Me.webDrive.Document Is Nothing Then
                Exit Sub
            End If
            webDrive.Document.InvokeScript("windowonresize")
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ignored during a move. It climbs from the clicked element to the row element that carries
    ''' the fid, fpath and folder attributes. A left click only deselects when empty space is hit. A
    ''' right click stores the row in the selection fields and shows the version, trash or normal
    ''' context menu, depending on the view.
    ''' </summary>
    Private Sub WebBrowser_MouseDown(ByVal pEvtObj As IHTMLEventObj)
        Try
            If _isMoveFile Then Exit Sub
            Dim isRightClick As Boolean = (pEvtObj.button = 2)
            Dim htmlElement As IHTMLElement
            Dim className As String
            Dim htmlPath As String = String.Empty
            Dim htmlFolder As String = String.Empty
            Dim isNotOwnFile As Boolean = _isSharedMeFiles
            Dim currentUserID As Long = GetCurrentUserID()

            Dim elem As IHTMLElement = pEvtObj.srcElement
            htmlElement = elem.parentElement
            className = CStr(elem.getAttribute("className", 0))
            If className Is Nothing Then
                className = String.Empty
            End If
            ' Example: clicking a "file-name" element starts at its parent and climbs two more
            ' levels, three levels above the clicked element. "file-header" climbs one more level;
            ' other classes stay at the parent.
            Select Case className
                Case "file-header"
                    htmlElement = htmlElement.parentElement
                    Exit Select
                Case "modified-time", "file-name", "sub-folder", "circle-photo", "file-size"
                    htmlElement = htmlElement.parentElement.parentElement
                    Exit Select
                Case Else
                    ' Contains is used so that a class list that includes "modified-by" among
                    ' other names still matches.
                    If className.Contains("modified-by") Then
                        htmlElement = htmlElement.parentElement
                    End If
                    Exit Select
            End Select

            Dim fileId As String = htmlElement.getAttribute("fid", 0).ToString
            htmlPath = htmlElement.getAttribute("fpath", 0).ToString
            htmlFolder = htmlElement.getAttribute("folder", 0).ToString
            ' A left click returns before any selection field is touched, so the menu handlers
            ' keep acting on the last right-clicked row.
            If Not isRightClick Then
                If String.IsNullOrEmpty(htmlPath) AndAlso String.IsNullOrEmpty(htmlFolder) Then
                    webDrive.Document.InvokeScript("deselectallfiles")
                End If
                Exit Sub
            End If
            Dim userShared As String = htmlElement.getAttribute("sharedall", 0).ToString
            Dim uKey As String
            ' In the all-files and shared views the owner comes from the row's uid. In the shared
            ' view every file already counts as not owned. In the all-files view, a positive uid
            ' other than the current user's marks the file as not owned. Other views use _userKey.
            If _isAllFiles OrElse _isSharedMeFiles Then
                uKey = htmlElement.getAttribute("uid", 0).ToString
                If _isAllFiles AndAlso Not String.IsNullOrEmpty(uKey) Then
                    Dim uid As Int64
                    ' If parsing fails, uid stays 0 and the file is not marked as someone else's.
                    Int64.TryParse(uKey, uid)
                    If uid > 0 AndAlso uid <> currentUserID Then
                        isNotOwnFile = True
                    End If
                End If
            Else
                uKey = _userKey
            End If
            Dim fKey As String = htmlElement.id
            Int64.TryParse(fileId, _fileID)
            _fileKey = fKey
            _filePath = htmlPath
            _fileFolder = htmlFolder
            ' Val reads the leading number from the attribute, so a missing or non-numeric cuid
            ' yields 0.
            _createdBy = CLng(Val(htmlElement.getAttribute("cuid", 0).ToString))
            Dim toUserRoom As String = ConvertToUserRoomKey(htmlPath)
            ' A file counts as a room file when its converted user or room key contains
            ' "conference".
            Dim isRoomPlugin As Boolean = toUserRoom.Contains("conference")
            If _isVersionFiles Then
                If Not String.IsNullOrEmpty(htmlPath) Then
                    webDrive.Document.InvokeScript("selectfile", New [String]() {fKey})
                    cmsVersionFile.Show(webDrive, New Point(pEvtObj.clientX, pEvtObj.clientY))
                Else
                    webDrive.Document.InvokeScript("deselectallfiles")
                End If
            ElseIf _isTrashFiles Then
                mnuTrashDelete.Visible = False
                ' In trash the delete item is hidden first and is shown only to an admin, or for a
                ' room file when the room permission check passes.
                If (PLUGIN_HOST.IsAmAdmin OrElse (isRoomPlugin AndAlso CheckHavePermission(toUserRoom, "", False))) Then
                    mnuTrashDelete.Visible = True
                End If
                If Not String.IsNullOrEmpty(htmlPath) Then
                    webDrive.Document.InvokeScript("selectfile", New [String]() {fKey})
                    cmsTrashFile.Show(webDrive, New Point(pEvtObj.clientX, pEvtObj.clientY))
                Else
                    webDrive.Document.InvokeScript("deselectallfiles")
                End If
            Else
                ' The menus are reset first so that visibility from the previous right-click does
                ' not carry over. Open and download appear for every file, and editing items
                ' appear only for files the user owns.
                ResetMenu()
                If Not String.IsNullOrEmpty(htmlPath) Then
                    mnuOpen.Visible = True
                    mnuDownload.Visible = True
                    If Not isNotOwnFile Then
                        mnuDeleteFile.Visible = True
                        mnuVersions.Visible = True
                        mnuRenameFile.Visible = True
                        mnuMoveFile.Visible = True
                        ' The document-chat item appears only for listed extensions. Contains
                        ' compares case-sensitively, so "a.pdf" shows the item but "a.PDF" hides
                        ' it.
                        If PLUGIN_HOST.IsOboEnabled Then
                            Dim isOboEnable As Boolean = True
                            If Not String.IsNullOrEmpty(_filePath) Then
                                Dim fileExtensions() As String = {".txt", ".csv", ".json", ".pdf", ".docx"}
                                Dim fileExtension As String = System.IO.Path.GetExtension(_filePath)
                                If Not fileExtensions.Contains(fileExtension) Then
                                    isOboEnable = False
                                End If
                            End If
                            mnuOboDocChat.Visible = isOboEnable
                        End If
                        ' In user-key views the shared-users item appears, Allow Share is ticked
                        ' when sharedall is "1", and the shared-users item stays enabled only
                        ' while Allow Share is ticked.
                        If Not String.IsNullOrEmpty(uKey) Then
                            mnuSharedUsers.Visible = True
                            If userShared.Equals("1") Then
                                mnuAllowShare.Checked = True
                            End If
                            mnuSharedUsers.Enabled = mnuAllowShare.Checked
                        Else
                            ' Room files have no user key. Here the shared-users item appears for
                            ' the file's creator or when the row's role passes the room permission
                            ' check, and quoting is offered.
                            If isRoomPlugin Then
                                Dim ucnt As Integer = CInt(Val(htmlElement.getAttribute("ucnt", 0).ToString))
                                Dim role As String = htmlElement.getAttribute("role", 0).ToString
                                If _createdBy = currentUserID OrElse CheckHavePermission(toUserRoom, role, True) Then
                                    mnuSharedUsers.Visible = True
                                End If
                            End If
                            mnuQuote.Visible = True
                        End If
                        tssQuote.Visible = True
                    End If
                    tssDelete.Visible = True
                    webDrive.Document.InvokeScript("selectfile", New [String]() {fKey})
                ElseIf Not String.IsNullOrEmpty(htmlFolder) Then
                    mnuDeleteFolder.Visible = True
                    mnuRenameFolder.Visible = True
                    tssDelete.Visible = True
                    tssQuote.Visible = True
                    mnuOboDocChat.Visible = True
                    _rowID = fKey
                    webDrive.Document.InvokeScript("selectfolder", New [String]() {ConvertToHtmlPath(htmlFolder)})
                Else
                    webDrive.Document.InvokeScript("deselectallfiles")
                End If
                ' The menu opens at the mouse's client position even when empty space was clicked
                ' and everything was deselected.
                cmsDriveFile.Show(webDrive, New Point(pEvtObj.clientX, pEvtObj.clientY))
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Alt+U (85) adds files and cancels the default action. Without Alt, a letter key A–Z (65–90)
    ''' pressed outside a textbox starts a quick search with the lowercase letter; for example, 68
    ''' sends "d". No value is assigned, so the function returns False.
    ''' </summary>
    Private Function WebBrowser_KeyDown(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Try
            If pEvtObj.altKey Then
                Select Case pEvtObj.keyCode
                    Case 85
                        AddFiles()
                        pEvtObj.returnValue = False
                End Select
            Else
                Select Case pEvtObj.keyCode
                    Case 65 To 90
                        If webDrive.Document.InvokeScript("havefocusintextbox") = "0" Then
                            webDrive.Document.InvokeScript("customsearchdrive", New [String]() {Char.ToLower(ChrW(pEvtObj.keyCode))})
                            pEvtObj.returnValue = False
                        End If
                End Select
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function

    Private Function WebBrowser_Dragstart(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Try
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function

    Private Sub webDrive_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) Handles webDrive.PreviewKeyDown
        Try
            ' Ctrl shortcuts without Alt are forwarded to the plugin host to open host panels or
            ' switch tabs. Marking the key as an input key lets it reach the control's own key
            ' handling.
            If e.Control And Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.U
                        PLUGIN_HOST.ShowUserList()

                        e.IsInputKey = True
                    Case Keys.I
                        PLUGIN_HOST.ShowPluginInformation()

                        e.IsInputKey = True
                    Case Keys.S
                        PLUGIN_HOST.ShowSettings()

                        e.IsInputKey = True
                    Case Keys.P
                        PLUGIN_HOST.ChangeReportListTab()

                        e.IsInputKey = True
                    Case Keys.M
                        PLUGIN_HOST.ChangeMailListTab()

                        e.IsInputKey = True
                    Case Keys.R
                        PLUGIN_HOST.ChangeReminderListTab()

                        e.IsInputKey = True
                    Case Keys.D
                        PLUGIN_HOST.ChangeDeskListTab()

                        e.IsInputKey = True
                    Case Keys.E
                        PLUGIN_HOST.ChangeDriveListTab()

                        e.IsInputKey = True
                    Case Keys.W
                        PLUGIN_HOST.ChangeWallListTab()

                        e.IsInputKey = True
                    Case Keys.T
                        PLUGIN_HOST.ChangeTaskListTab()

                        e.IsInputKey = True
                    Case Keys.N
                        PLUGIN_HOST.ChangeNotesListTab()

                        e.IsInputKey = True
                End Select
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passing True enables the main panel and False disables it; the argument is applied
    ''' unchanged.
    ''' </summary>
    Public Sub DisableDragControls(ByVal isEnable As Boolean)
        Try
            pnlMain.Enabled = isEnable
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adding files and folders is delegated to _fileScript.
    ''' </summary>
    Private Sub mnuAddFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAddFile.Click
        Try
            _fileScript.AddFiles()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuAddFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAddFolder.Click
        Try
            _fileScript.AddDirectory()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuCreateFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCreateFolder.Click
        Try
            ' The create-folder prompt lives in the page script, which is only asked to show it.
            webDrive.Document.InvokeScript("showcreatefolder")
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuOpen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuOpen.Click
        Try
            OpenOrDownloadFile(False)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works on the last right-clicked file. It converts the path to a file key, resolves the
    ''' owning user or room Jid, and asks the page for the file's version key. It then requests that
    ''' version with the isDownload flag, so open and download share one path.
    ''' </summary>
    Private Sub OpenOrDownloadFile(Optional ByVal isDownload As Boolean = False)
        Try
            If String.IsNullOrEmpty(_filePath) Then Exit Sub
            Dim fKey As String = ConvertToFileKey(_filePath.ToString)
            Dim userRoomJid As BELREDOR.Packet.Jid = GetUserAndRoomJKey(fKey)
            Dim versionKey As String = CStr(webDrive.Document?.InvokeScript("getversionkey", New [String]() {fKey}))
            RequestDriveFileVersionKey(fKey, userRoomJid, _filePath, versionKey, False, isDownload, _remoteServerID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuDownload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDownload.Click
        Try
            OpenOrDownloadFile(True)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A version row is opened by requesting its path directly, with no subfolder or year-month.
    ''' </summary>
    Private Sub mnuVersionOpenFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuVersionOpenFile.Click
        Try
            If String.IsNullOrEmpty(_filePath) Then Exit Sub
            RequestDownloadFile(_filePath, "", "", _remoteServerID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuVersionDownloadFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuVersionDownloadFile.Click
        Try
            If String.IsNullOrEmpty(_filePath) Then Exit Sub
            ' The download variant differs from open only by first registering a to-do entry named
            ' "DRIVEFILEDOWNLOAD_" plus the file key; for key "abc" that is
            ' "DRIVEFILEDOWNLOAD_abc".
            ToDoTask.Add("DRIVEFILEDOWNLOAD_" & ConvertToFileKey(_filePath), String.Empty, 1, Nothing)
            RequestDownloadFile(_filePath, "", "", _remoteServerID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuTrashOpenFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTrashOpenFile.Click
        Try
            If String.IsNullOrEmpty(_filePath) Then Exit Sub
            DownloadTrashFile(_filePath.ToString)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuTrashDownloadFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTrashDownloadFile.Click
        Try
            If String.IsNullOrEmpty(_filePath) Then Exit Sub
            ' Same pattern as the version download: a to-do entry is registered before the trash
            ' file is requested.
            ToDoTask.Add("DRIVEFILEDOWNLOAD_" & ConvertToFileKey(_filePath), String.Empty, 1, Nothing)
            DownloadTrashFile(_filePath.ToString)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Trash files need a subfolder, a year-month and a creator, all derived from the file key.
    ''' When the creator id is positive, the path is rewritten to that creator's room trash path
    ''' before the request. A non-numeric creator makes CLng throw, which is logged.
    ''' </summary>
    Public Sub DownloadTrashFile(ByVal filePath As String)
        Try
            Dim fKey As String = ConvertToFileKey(filePath)
            Dim subFolder As String = GetTrashFileSubFolder(fKey)
            Dim yearMonth As String = GetTrashYearMonth(fKey)
            Dim createdByUser As Long = CLng(GetTrashCreatedByUser(fKey))
            If createdByUser > 0 Then
                filePath = ConvertToRoomTrashFileByCreatedUser(filePath, createdByUser)
            End If
            RequestDownloadFile(filePath, subFolder, yearMonth, _remoteServerID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub RequestDownloadFile(ByVal fPath As String, Optional ByVal subFolder As String = "", Optional ByVal yearMonth As String = "", Optional ByVal remoteServerID As Long = 0)
        Try
            ' The current trash and version flags are passed through, so the active view decides
            ' which store the file is read from.
            Actions.RequestDownloadFile(fPath, _isTrashFiles, _isVersionFiles, subFolder, yearMonth, remoteServerID, "")
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuRefresh_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRefresh.Click
        Try
            RefreshFiles()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any value other than "desc", including an empty one, becomes "desc".
    ''' </summary>
    Private Sub SwitchOrderType()
        Try
            If _orderType = "desc" Then
                _orderType = "asc"
            Else
                _orderType = "desc"
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each sort handler sets its field, clears its menu group, ticks the chosen item, saves the
    ''' settings, and only then reloads, so the saved settings match the new order.
    ''' </summary>
    Private Sub mnuAscending_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAscending.Click
        Try
            _orderType = "asc"
            ResetOrderTypeMenu()
            mnuAscending.Checked = True
            SaveSettings()
            RefreshFiles()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuDecending_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDecending.Click
        Try
            _orderType = "desc"
            ResetOrderTypeMenu()
            mnuDecending.Checked = True
            SaveSettings()
            RefreshFiles()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuSortByDate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSortByDate.Click
        Try
            _orderBy = "date"
            ResetOrderByMenu()
            mnuSortByDate.Checked = True
            SaveSettings()
            RefreshFiles()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuSortByName_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSortByName.Click
        Try
            _orderBy = "name"
            ResetOrderByMenu()
            mnuSortByName.Checked = True
            SaveSettings()
            RefreshFiles()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuSortBySize_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSortBySize.Click
        Try
            _orderBy = "size"
            ResetOrderByMenu()
            mnuSortBySize.Checked = True
            SaveSettings()
            RefreshFiles()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the row key stored by the last right-click after a Yes/No confirmation. The owning
    ''' user or room keys are resolved from that key, and the skipped optional arguments keep their
    ''' defaults.
    ''' </summary>
    Private Sub mnuDeleteFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDeleteFile.Click
        Try
            Dim fKey As String = _fileKey
            If String.IsNullOrEmpty(fKey) Then Exit Sub
            If MsgBox(ChangeLanguageForText("Are you sure to delete the selected file?"), MsgBoxStyle.YesNo, PRODUCT_NAME) = MsgBoxResult.No Then Exit Sub

            Dim uKey As String = String.Empty
            Dim rKey As String = String.Empty
            GetUserAndRoomKey(fKey, uKey, rKey)
            SendDeleteDriveFileRequest(fKey, uKey, rKey, , , , , , _remoteServerID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The folder key names the folder, but the user and room keys are resolved from _rowID. The
    ''' request passes True in the fourth position, which the file delete leaves at its default.
    ''' </summary>
    Private Sub mnuDeleteFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDeleteFolder.Click
        Try
            Dim fKey As String = _fileFolder
            If String.IsNullOrEmpty(fKey) Then Exit Sub
            If MsgBox(ChangeLanguageForText("Are you sure to delete the selected folder?"), MsgBoxStyle.YesNo, PRODUCT_NAME) = MsgBoxResult.No Then Exit Sub

            Dim uKey As String = String.Empty
            Dim rKey As String = String.Empty
            GetUserAndRoomKey(_rowID, uKey, rKey)
            SendDeleteDriveFileRequest(fKey, uKey, rKey, True, , , , , _remoteServerID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
End Namespace
