Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports BELREDOR.Common.Commands
Imports BELREDOR.Common.ImgOperations
Imports BELREDOR.Common
Imports System.IO
Imports System.Text
Imports OM.Packet.protocol
Imports BELREDOR.User
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports BELREDOR.File
Imports BELREDOR.Plugin
Imports BELREDOR.OMDB
Imports Newtonsoft.Json

Namespace BELREDOR.Drive
Partial Public Class DriveFilesList
    Inherits BELREDOR.Plugin.List

    ''' <summary>
    ''' Renders the reply to a drive operation as one HTML list item for the page's addexistingfile
    ''' script. Replies that report success end inside the Select Case, mostly by updating the page
    ''' directly. Failures and name conflicts fall through to the shared HTML build below. The
    ''' choice of buttons, icon and display name depends on cmd, the dtype attribute and the flags
    ''' set in each case.
    ''' </summary>
    Public Sub ProcessFileAlreadyExists(ByVal msg As client.Message, ByVal cmd As CAD)
        Try
            ' Replies carrying drivemodifyfile are ignored completely, so nothing is added to the
            ' page for them.
            If msg.HasAttribute("drivemodifyfile") Then Return
            Dim type As String = msg.GetAttribute("dtype")
            Dim key As String = msg.GetAttribute("hash")
            Dim hash As String = msg.GetAttribute("orghash")
            Dim criticalErr As Boolean
            Dim isFolder As Boolean
            Dim isTrashRestore As Boolean
            Dim btnDiv As String = String.Empty
            Dim err As String = msg.GetAttribute("err")
            Dim body As String = msg.Body
            Dim roomKey = String.Empty
            Dim fileID As Long

            ' fileID stays 0 when rsid is missing or not numeric, and that 0 is what gets written
            ' into the button handlers.
            If msg.HasAttribute("rsid") Then Long.TryParse(msg.GetAttribute("rsid"), fileID)
            ' The new-name value is HTML-encoded before it is placed as an attribute on the li, so
            ' quotes in a file name cannot break the markup.
            If msg.HasAttribute("nfname") Then btnDiv = $" nfname='{System.Net.WebUtility.HtmlEncode(msg.GetAttribute("nfname"))}' "

            ' For SaveExistingFile the body holds the error text and the display name comes from
            ' the last segment of the filename attribute. Setting criticalErr forces the single Ok
            ' button path later on.
            If cmd = CAD.SaveExistingFile Then
                criticalErr = True
                err = msg.Body
                body = Path.GetFileName(msg.GetAttribute("filename"))
            End If

            ' Each case either returns once the operation is known to have succeeded, or sets
            ' isFolder, isTrashRestore, criticalErr, key and body so the shared rendering can show
            ' the failure or conflict.
            Select Case type
                Case "sharedusers"
                    Return
                ' On success the body is DriveFile JSON. The icon flag is "1" whenever
                ' SharedUserCount > 0 and "0" otherwise; for example, a count of 3 gives "1" and a
                ' count of 0 gives "0". The role is then pushed separately.
                Case "addsharedusers", "addshareduser", "addnewsharedusers"
                    If msg.HasAttribute("err") Then
                        MsgBox(msg.GetAttribute("err"), , PRODUCT_NAME)
                    Else
                        Dim fileKey = msg.Id
                        Dim jsonDeserialize As DriveFile = JsonConvert.DeserializeObject(Of DriveFile)(msg.Body)
                        webDrive.Document.InvokeScript("togglesharedusericon", {fileKey, CStr(IIf(jsonDeserialize.SharedUserCount > 0, 1, 0))})
                        webDrive.Document.InvokeScript("setuserrole", {fileKey, jsonDeserialize.Role})
                    End If
                    Return
                ' ProcessRenameFile handles the whole success path. A False result, from an err
                ' attribute or a caught exception, falls through here and is reported as a
                ' critical error.
                Case "renamefile", "renamefolder"
                    isFolder = type.Equals("renamefolder")
                    If ProcessRenameFile(msg) Then Return
                    criticalErr = True
                ' A successful move needs no dialog; the list is simply refreshed.
                Case "movefile"
                    criticalErr = msg.HasAttribute("err")
                    If Not criticalErr Then
                        RefreshFile()
                        Return
                    End If
                ' For trash restores the row key is derived from the body path. With alreadyexists
                ' the error is cleared so the Keep Both/Replace/Cancel prompt appears. Without it,
                ' success just removes the row from the trash list.
                Case "restore"
                    isTrashRestore = True
                    key = ModCommon.ConvertToFileKey(msg.Body)
                    If msg.HasAttribute("alreadyexists") Then
                        err = String.Empty
                        body = Path.GetFileName(msg.Body)
                    Else
                        criticalErr = msg.HasAttribute("err")
                        If Not criticalErr Then
                            webDrive.Document.InvokeScript("removedrivefile", {key})
                            Return
                        End If
                    End If
                ' On failure, the folder row matching the folder key of the body is removed
                ' through removefirstdrivefolder before the error is shown.
                Case "createfolder"
                    criticalErr = msg.HasAttribute("err")
                    If criticalErr Then
                        webDrive.Document.InvokeScript("removefirstdrivefolder", {ModCommon.ConvertToFolderKey(msg.Body)})
                        isFolder = True
                    Else
                        Return
                    End If
                ' A successful version restore only hides the versions panel by passing "0" to
                ' toggleversions.
                Case "versionrestore"
                    criticalErr = msg.HasAttribute("err")
                    If Not criticalErr Then
                        webDrive.Document.InvokeScript("toggleversions", {"0"})
                        Return
                    End If
            End Select
            Dim sb As New StringBuilder()
            Dim message As String = ModCommon.ChangeLanguageForText("File already exists")

            Dim btnEvent As String
            ' Both CreateExistingFile and any critical error get an Ok button wired to
            ' removeexistingfile, and only this branch recomputes the displayed name. All other
            ' cases get a cancel handler that carries hash and fileID.
            If cmd = CAD.CreateExistingFile OrElse criticalErr Then
                btnEvent = "removeexistingfile(this)"
                ' A row counts as a folder if a case above already flagged it or if the folder
                ' attribute is exactly "1".
                If isFolder OrElse (msg.HasAttribute("folder") AndAlso msg.GetAttribute("folder").Equals("1")) Then
                    isFolder = True
                    ' The display name's source differs by type. Renames take the last segment of
                    ' the folder attribute, moves and version restores take fname, and the rest
                    ' take the body.
                    If type = "renamefile" OrElse type = "renamefolder" Then
                        body = Path.GetFileName(msg.GetAttribute("folder"))
                    ElseIf type = "movefile" OrElse type = "versionrestore" Then
                        body = msg.GetAttribute("fname")
                    Else
                        body = msg.Body
                    End If
                Else
                    If type = "restore" Then
                        body = Path.GetFileName(msg.Body)

                    Else
                        If cmd <> CAD.SaveExistingFile Then
                            body = msg.GetAttribute("fname")
                        End If
                        ' For chatroom trash items, a file key may be embedded in the name. It is
                        ' stripped only when ConvertToFileKeyFromFileName yields a positive
                        ' integer; for example, a key of "42" strips it, while a non-numeric or
                        ' zero key leaves the name unchanged.
                        If cmd = CAD.CreateExistingFile AndAlso msg.HasAttribute("trash") Then
                            ' This is Chatroom files in Trash
                            If msg.From.Bare.Contains("conference") Then
                                Dim vkey As Long = 0
                                Dim fkey As String = ModCommon.ConvertToFileKeyFromFileName(body)
                                Integer.TryParse(fkey, vkey)
                                If vkey > 0 Then
                                    body = ModCommon.ConvertToFileNameOnly(body)
                                End If

                            End If
                        End If
                    End If
                End If
            Else
                btnEvent = $"actionexistingfile(this,'{hash}','cancel',{fileID})"
            End If
            Dim imgPath As String
            ' Folders use the embedded folder image, and everything else gets an icon chosen from
            ' the display name's extension.
            If isFolder Then
                imgPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.folder_26, "folder_26.png")
            Else
                imgPath = HtmlHelper.GetExtensionImgString(body)
            End If
            ' The sender's bare address becomes the fkey attribute, or stays empty when there is
            ' no sender.
            If msg.From IsNot Nothing Then roomKey = msg.From.Bare
            sb.AppendFormat("<li id='{0}' fkey='{1}' {2}>", key, System.Net.WebUtility.HtmlEncode(roomKey), btnDiv)
            sb.AppendFormat("<div class='img-name'><img src='{1}' /><span class='file-name'>{0}</span></div>", System.Net.WebUtility.HtmlEncode(body), imgPath)

            ' With an error the heading switches to "Drive" and only the translated error text and
            ' one Ok button are shown. Without an error the conflict prompt with three choices is
            ' built.
            If Not String.IsNullOrEmpty(err) Then
                message = ModCommon.ChangeLanguageForText("Drive")
                sb.AppendFormat("<span>{0}</span>", System.Net.WebUtility.HtmlEncode(ModCommon.ChangeLanguageForText(err)))
                sb.Append("<div class='btn-container'>")
                sb.AppendFormat("<button class='btn btn-closed' type='button' onclick=""{0}"">Ok</button>", btnEvent)
                sb.Append("</div>")
            Else
                sb.AppendFormat("<span>{0}</span>", ModCommon.ChangeLanguageForText("A file With this name already exists. What would you like to do?"))
                sb.Append("<div class='btn-container'>")
                ' The trash variant also passes the row key, so its script handlers receive key
                ' and fileID in addition to hash and the chosen action.
                If isTrashRestore Then
                    sb.AppendFormat("<button class='btn btn-success' onclick=""trashactionexistingfile(this,'{0}','keep','{4}',{5})"">{1}</button><button class='btn btn-success' onclick=""trashactionexistingfile(this,'{0}','replace','{4}',{5})"">{2}</button><button class='btn btn-closed' type='button' onclick=""trashactionexistingfile(this,'{0}','cancel','{4}',{5})"">{3}</button>", hash, ModCommon.ChangeLanguageForText("Keep Both"), ModCommon.ChangeLanguageForText("Replace"), ModCommon.ChangeLanguageForText("Cancel"), key, fileID)
                Else
                    sb.AppendFormat("<button class='btn btn-success' onclick=""actionexistingfile(this,'{0}','keep',{4})"">{1}</button><button class='btn btn-success' onclick=""actionexistingfile(this,'{0}','replace',{4})"">{2}</button><button class='btn btn-closed' type='button' onclick=""actionexistingfile(this,'{0}','cancel',{4})"">{3}</button>", hash, ModCommon.ChangeLanguageForText("Keep Both"), ModCommon.ChangeLanguageForText("Replace"), ModCommon.ChangeLanguageForText("Cancel"), fileID)
                End If
                sb.Append("</div>")
            End If
            sb.Append("</li>")
            ' The finished markup and the heading text chosen above are handed to the page
            ' together in one call.
            webDrive.Document.InvokeScript("addexistingfile", {sb.ToString(), message})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the message id in _manualSelectKey, which is shared with the rest of the class, before
    ''' asking the page to select the menu identified by tasktype and that id.
    ''' </summary>
    Private Sub ProcessSelectMenuAutomatically(ByVal msg As client.Message)
        Try
            Dim type As String = msg.GetAttribute("tasktype")
            _manualSelectKey = msg.Id
            webDrive.Document.InvokeScript("selectmenubyid", {type, msg.Id})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when the reply has no err. A folder rename passes the folder path and its
    ''' folder key to the page, and a file rename first stores the new name in OMDB under msg.Id. If
    ''' an exception is caught, the function ends with the default value False.
    ''' </summary>
    Private Function ProcessRenameFile(ByVal msg As client.Message) As Boolean
        Try
            Dim err As String = msg.GetAttribute("err")
            If String.IsNullOrEmpty(err) Then
                Dim subFolder = String.Empty
                Dim hash = String.Empty
                If msg.HasAttribute("folder") Then
                    subFolder = msg.GetAttribute("folder")
                    hash = ModCommon.ConvertToFolderKey(subFolder)
                Else
                    ModCommon.OMDB.UpdateDriveFileName(msg.Id, msg.Body)
                End If
                webDrive.Document.InvokeScript("updatefilename", {msg.Id, msg.Body, subFolder, hash})
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Event handlers are detached when the form closes so nothing is attached to a closed form.
    ''' </summary>
    Private Sub DriveFilesList_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            RemoveHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The work is posted with BeginInvoke so that the browser document is only touched on the
    ''' form's UI thread. The row is built with index 0, and the row id written back through ByRef
    ''' is discarded because Nothing is passed.
    ''' </summary>
    Public Sub InsertFile(ByVal sFile As DriveFile, Optional ByVal isDirectory As Boolean = False)
        Try
            BeginInvoke(
                Sub()
                    Try
                        Dim row = GetDriveFileHtml(sFile, Nothing, 0)
                        ' Local image paths found in the row are registered with addimageforupload
                        ' before the row itself is inserted.
                        Dim imgArr As String() = HtmlHelper.GetLocalImagPath(row)
                        If imgArr IsNot Nothing AndAlso imgArr.Length > 0 Then
                            For Each imgpath As String In imgArr
                                webDrive.Document.InvokeScript("addimageforupload", {imgpath, "dragimg", False})
                            Next
                        End If
                        ' Directories are inserted under their own SubFolder together with the
                        ' move-mode flag, while files go into the currently open _subFolder.
                        If isDirectory Then
                            webDrive.Document.InvokeScript("insertDirectory", {row, sFile.SubFolder, _isMoveFile})
                        Else
                            webDrive.Document.InvokeScript("insertFile", {row, _subFolder})
                        End If
                    Catch ex As Exception
                        LogData(ex)
                    End Try
                End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Dumps the whole page body to the console for inspection.
    ''' </summary>
    Private Sub PrintHtml()
        Try
            Console.WriteLine(webDrive.Document.Body.InnerHtml)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds one file-row div from a DriveFile. rowID receives FileKey. For folders it falls back
    ''' to the lowercased folder key, and in multi-folder search it is prefixed with rowIndx, for
    ''' example "2_abc". Returns Nothing if building fails.
    ''' </summary>
    Private Function GetDriveFileHtml(ByVal sFile As DriveFile, ByRef rowID As String, Optional ByVal rowIndx As Short = 0, Optional ByVal remoteServerID As Long = 0) As String
        Try
            Dim fileBuilder As New StringBuilder()
            Dim classText As String = String.Empty
            Dim tText As String = String.Empty
            Dim sbAttributes As String = String.Empty
            Dim name As String = sFile.FileName
            Dim photoPath As String = String.Empty
            Dim userInfo As UserInfo
            Dim uName As String = String.Empty
            Dim isFolder As Boolean
            ' Rows need distinct prefixed ids only when searching across all files, where the same
            ' folder can appear more than once.
            Dim enableMultiFolder As Boolean = IsSearchFiles() AndAlso _isAllFiles
            Dim addClass As String = String.Empty

            ' For remote servers, a record without a role that was created by the current user is
            ' treated as role "O".
            If remoteServerID > 0 AndAlso String.IsNullOrEmpty(sFile.Role) AndAlso sFile.CreatedName = UserServices.GetCurrentUserDisplayName() Then
                sFile.Role = "O"
            End If

            ' The shared-with-me view shows the creator and all other views show the last
            ' modifier. Remote records use the stored names, while local ones look up the
            ' UserInfo.
            If _isSharedMeFiles Then
                If remoteServerID > 0 Then
                    uName = sFile.CreatedName
                Else
                    userInfo = UserServices.GetUser(sFile.CreatedBy)
                End If
            Else
                If remoteServerID > 0 Then
                    uName = sFile.ModifiedName
                Else
                    userInfo = UserServices.GetUser(sFile.ModifiedBy)
                End If
            End If
            If userInfo IsNot Nothing Then uName = userInfo.Name
            ' In My Files, outside the versions view, the name is cleared and the shared_file icon
            ' is used with a " hide" class. That class is removed only when SharedUserCount > 0
            ' and IsSharedAll is set.
            If _isMyFiles AndAlso Not _isVersionFiles Then
                photoPath = String.Empty
                uName = String.Empty
                addClass = " hide"
                photoPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.shared_file, "shared_file.png")
            ElseIf userInfo IsNot Nothing OrElse Not String.IsNullOrEmpty(uName) Then
                photoPath = UserServices.GetUserPhotoPath(userInfo, uName)
            End If
            ' sharedCount stays 0 unless the record reports a positive count, and that value is
            ' written to the ucnt attribute.
            Dim sharedCount As Integer
            If sFile.SharedUserCount > 0 Then
                sharedCount = sFile.SharedUserCount
                If sFile.IsSharedAll Then
                    addClass = String.Empty
                End If
            End If

            Dim extImg As String
            ' A record with SubFolder set and an empty FileName is a folder row. Its click handler
            ' passes "mf" in move mode and "f" otherwise.
            If Not String.IsNullOrEmpty(sFile.SubFolder) AndAlso String.IsNullOrEmpty(sFile.FileName) Then
                'This is a folder
                name = IO.Path.GetFileName(sFile.SubFolder)
                classText = "folder-row"
                tText = $" onclick='togglesearchfile(""{IIf(_isMoveFile, "mf", "f")}"",""{ModCommon.ConvertToHtmlPath(sFile.SubFolder)}"", this)' "
                extImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.folder_26, "folder_26.png")
            Else
                tText = $" onclick='selectfile(""{sFile.FileKey}"")' "
                extImg = HtmlHelper.GetExtensionImgString(sFile.FileName)
            End If
            ' Despite its name, utcDate holds ModifiedDate converted to local time, and every
            ' displayed date below uses it.
            Dim utcDate As Date = sFile.ModifiedDate.ToLocalTime

            ' In all-files and shared-with-me views a row carries rkey when it belongs to a room
            ' and uid otherwise.
            If _isAllFiles OrElse _isSharedMeFiles Then
                If Not String.IsNullOrEmpty(sFile.RoomKey) Then
                    sbAttributes = String.Format(" rkey='{0}'", sFile.RoomKey)
                Else
                    sbAttributes = String.Format(" uid='{0}'", sFile.UserID)
                End If
            End If

            If sFile.UserID > 0 Then sbAttributes &= String.Format(" sharedall='{0}' ", CBit(sFile.IsSharedAll))

            sbAttributes &= String.Format(" cuid='{0}'", sFile.CreatedBy)
            sbAttributes &= String.Format(" ucnt='{0}'", sharedCount)

            sbAttributes &= String.Format(" role='{0}'", sFile.Role)
            sbAttributes &= String.Format(" dt='{0}'", UTCFormatDate5(utcDate))
            rowID = sFile.FileKey

            ' Outside the versions view FilePath is rebuilt as owner, FileKey and FileName, where
            ' the owner is UserID when positive and RoomKey otherwise. For example, UserID 7, key
            ' "abc" and "a.txt" give 7\abc\a.txt. A double-click sends this path and VersionKey to
            ' window.external.DownloadFile.
            If Not String.IsNullOrEmpty(sFile.FileName) Then
                If Not _isVersionFiles Then
                    sFile.FilePath = IO.Path.Combine(IIf(sFile.UserID > 0, sFile.UserID, sFile.RoomKey), sFile.FileKey, sFile.FileName)
                End If
                sbAttributes &= String.Format(" fpath=""{0}"" vkey='{1}'", System.Net.WebUtility.HtmlEncode(sFile.FilePath), System.Net.WebUtility.HtmlEncode(sFile.VersionKey))
                tText &= $" ondblclick=""window.external.DownloadFile('{EscapeSingleQuotes(ModCommon.ConvertToHtmlPath(sFile.FilePath))}', '{sFile.VersionKey}')"""
                If _isAllFiles Then
                    sbAttributes &= String.Format(" subfolder='{0}'", System.Net.WebUtility.HtmlEncode(sFile.SubFolder))
                End If
            ElseIf Not String.IsNullOrEmpty(sFile.SubFolder) Then
                isFolder = True
                sbAttributes &= String.Format(" folder='{0}'", System.Net.WebUtility.HtmlEncode(sFile.SubFolder))
                If String.IsNullOrEmpty(rowID) Then rowID = ModCommon.ConvertToFolderKey(sFile.SubFolder)
                rowID = rowID.ToLower
                If enableMultiFolder Then rowID = $"{CStr(rowIndx)}_{rowID}"
            End If
            ' Trash rows get a four-digit year and two-digit month attribute.
            If _isTrashFiles Then
                sbAttributes &= $" yearmonth='{sFile.ModifiedDate.ToString("yyyy-MM")}'"
            End If
            fileBuilder.AppendFormat("<div class='file-row {1}' id='{0}' draggable='true' {2} {3}>", rowID, classText, tText, sbAttributes)
            fileBuilder.Append("<div class='photo-container'>")
            fileBuilder.Append("<div class='fileextension'>")
            fileBuilder.AppendFormat("<img src='{0}' />", extImg)
            fileBuilder.Append("</div>")
            fileBuilder.Append("</div>")
            Dim groupView As String = String.Empty
            Dim breadCrumbsParent As String = String.Empty
            ' A breadcrumb appears in all-files, trash and search views, but never in move mode.
            ' It needs a subfolder or a room key, and in trash a room key alone does not count.
            If (_isAllFiles OrElse _isTrashFiles OrElse IsSearchFiles()) AndAlso Not _isMoveFile Then
                If Not String.IsNullOrEmpty(sFile.SubFolder) OrElse (Not String.IsNullOrEmpty(sFile.RoomKey) AndAlso Not _isTrashFiles) Then

                    ' Add group view to breadcrumbs
                    breadCrumbsParent = GetBreadCrumbsWithParent(sFile.RoomKey, sFile.SubFolder, sFile.FileName)
                    If Not String.IsNullOrEmpty(breadCrumbsParent) Then breadCrumbsParent = String.Format("<span class='sub-folder' title='{0}'>{0}</span>", System.Net.WebUtility.HtmlEncode(breadCrumbsParent))
                    ' Folder results in a search that do have a breadcrumb get the nobpadding
                    ' class on their container.
                    If Not String.IsNullOrEmpty(breadCrumbsParent) AndAlso IsSearchFiles() AndAlso String.IsNullOrEmpty(sFile.FileName) Then
                        groupView = "nobpadding"
                    End If
                End If
            End If
            fileBuilder.AppendFormat("<div class='message-container {0}'>", groupView)
            fileBuilder.Append("<div class='file-header'>")
            fileBuilder.AppendFormat("<span class='file-name'>{0}</span>", System.Net.WebUtility.HtmlEncode(name))
            fileBuilder.Append("<span class='file-progress'></span>")
            fileBuilder.Append("</div>")
            ' The separator is prepended only when something precedes the item. If a size is
            ' shown, the role and date get " · " in front; if there is no size, the first item
            ' shown has none.
            Dim middot As String = String.Empty

            fileBuilder.AppendFormat("<div class='modified-by {0}'>", IIf(Not String.IsNullOrEmpty(breadCrumbsParent), "all", String.Empty))
            If sFile.FileSize > 0 Then
                fileBuilder.AppendFormat("<span class='file-size'>{0}</span>", Func.HRSize(sFile.FileSize))
                middot = " &#183; "
            End If
            If Not isFolder AndAlso Not _isMyFiles AndAlso Not _isVersionFiles Then
                Dim roleDesc = GetRoleDescription(sFile.Role, sFile.RoomKey, sFile.CreatedBy, sFile.CreatedName)
                If Not String.IsNullOrEmpty(roleDesc) Then
                    fileBuilder.AppendFormat("<span class='file-role'>{1}{0}</span>", roleDesc, middot)
                    middot = " &#183; "
                End If
            End If
            ' Dates use year and month name in trash, the full format for versions and the short
            ' format elsewhere.
            If Not isFolder Then
                Dim mdt As String
                If _isTrashFiles Then
                    mdt = utcDate.ToString("yyyy-MMM")
                ElseIf _isVersionFiles Then
                    mdt = ToFullDateTimeFormat(utcDate)
                Else
                    mdt = ToShortDateTimeFormat(utcDate)
                End If
                fileBuilder.AppendFormat("<span class='modified-time'>{1}{0}</span>", mdt, middot)
            End If
            If Not String.IsNullOrEmpty(breadCrumbsParent) Then
                fileBuilder.Append(breadCrumbsParent)
            End If
            ' The user photo is added only for files that resolved a photo path, with the name as
            ' tooltip and the possible hide class.
            If Not isFolder AndAlso Not String.IsNullOrEmpty(photoPath) Then
                fileBuilder.AppendFormat("<img title=""{0}"" class='circle-photo {2}' src='{1}'>", System.Net.WebUtility.HtmlEncode(uName), photoPath, addClass)
            End If
            fileBuilder.Append("</div>")
            fileBuilder.Append("</div>")
            fileBuilder.Append("</div>")
            Return fileBuilder.ToString
        Catch ex As Exception
            LogData(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Joins the chat room name with the subfolder path, turning each "\" into " &gt; ". The room
    ''' name is left out in trash, and in search it is used only when IsAllFiles is set. For
    ''' example, room "Team" with "A\B" gives "Team &gt; A &gt; B". Without a room the result is
    ''' just "A &gt; B". If an exception is caught, Nothing is returned.
    ''' </summary>
    Private Function GetBreadCrumbsWithParent(ByVal roomKey As String, subFolder As String, ByVal fileName As String) As String
        Try
            Dim resultText As String = String.Empty
            Dim isSearch = IsSearchFiles()

            If Not String.IsNullOrEmpty(roomKey) AndAlso Not _isTrashFiles Then
                If IsAllFiles OrElse Not isSearch Then resultText = UserServices.GetChatRoomName(roomKey)
            End If
            If Not String.IsNullOrEmpty(subFolder) Then
                ' For folder rows in a search, the parent directory is shown instead, so "A\B"
                ' displays as "A". A top-level folder "A" yields an empty path, which leaves only
                ' the room name.
                If String.IsNullOrEmpty(fileName) Then
                    If isSearch Then
                        subFolder = IO.Path.GetDirectoryName(subFolder)
                    End If
                End If

                ' The ">" between room and path is added only when both parts are non-empty, and
                ' Trim removes the spaces left when one part is missing.
                resultText = $"{resultText} {IIf(Not String.IsNullOrEmpty(resultText) AndAlso Not String.IsNullOrEmpty(subFolder), ">", "")} {subFolder.Replace("\", " > ")}".Trim
            End If
            Return resultText
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Pending UI messages are processed first, then the request is sent with the current paging
    ''' cursor, filters, ordering and remote server.
    ''' </summary>
    Public Sub GetDriveFilesFromServer()
        Try
            Application.DoEvents()
            SendDriveFileRequest(_lastMessageID, _lastMessageDate, _noOfRows, _userKey, _roomKey, _searchValue, _searchType, _subFolder, _orderBy, _orderType, _remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The move-target listing pages with _lastMessageID only and uses _toJID and _subFolder as the
    ''' destination context.
    ''' </summary>
    Public Sub GetDriveFilesForMoveFromServer()
        Try
            Application.DoEvents()
            SendDriveFileMoveRequest(_toJID, _lastMessageID, _noOfRows, _subFolder, _remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Trash listing pages by _lastMessageID together with _lastYearMonth, so both must be reset
    ''' before starting a new listing.
    ''' </summary>
    Public Sub GetDriveTrashFilesFromServer()
        Try
            Application.DoEvents()
            SendDriveTrashFileRequest(_toJID, _lastMessageID, _lastYearMonth, _noOfRows, _remoteServerID)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the selected view, keys and remote server, then clears the paging and view flags
    ''' through ClearMessageIDsOnly.
    ''' </summary>
    Public Sub ClearValues()
        Try
            _userKey = String.Empty
            _roomKey = String.Empty
            _subFolder = String.Empty
            _isAllFiles = False
            _isMyFiles = False
            _isSharedMeFiles = False
            _remoteServerID = 0
            ClearMessageIDsOnly()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Passing True keeps the current search text and type. Everything else, including the paging
    ''' cursor and the version and trash flags, is always reset.
    ''' </summary>
    Public Sub ClearMessageIDsOnly(Optional ByVal IssType As Boolean = False)
        Try
            If Not IssType Then
                _searchType = String.Empty
                _searchValue = String.Empty
            End If
            _lastMessageID = String.Empty
            ' The date cursor is reset to a fixed starting value, so the next request begins a
            ' fresh listing rather than continuing the previous one.
            _lastMessageDate = New Date(599266080000000000)
            _lastYearMonth = String.Empty
            _isVersionFiles = False
            _isTrashFiles = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Leaves move mode and forgets the target address and target subfolder.
    ''' </summary>
    Private Sub ClearMoveFileValues()
        Try
            _isMoveFile = False
            _toJID = Nothing
            _subFolderOfMoveFile = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The trash flag is saved first because ClearValues clears it through ClearMessageIDsOnly, and
    ''' it is restored after AssignModeKey. In trash mode SetToJid must run before the trash listing
    ''' is requested. The mode and key are saved after the request has been sent.
    ''' </summary>
    Public Sub ChangeRoom(ByVal mode As String, ByVal key As String)
        Try
            Dim isTrash As Boolean = _isTrashFiles
            ClearValues()
            AssignModeKey(mode, key)
            _isTrashFiles = isTrash

            If _isTrashFiles Then
                SetToJid()
                GetDriveTrashFilesFromServer()
            Else
                GetDriveFilesFromServer()
            End If
            SaveModeAndKeySettings(mode, key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
End Namespace
