' Shared helpers behind a web API that change users, groups and chat rooms through gLS and then
' announce most changes with APICSRouter.Process and a command name such as "UPDATEUSER", plus
' readers for request headers and a routine that sends a file from one user to another user or to
' a chat room. The save and delete functions catch every exception and return its message in the
' error field of a WebApiSaveReposnse instead of throwing. The save functions load the stored
' record when the incoming ID is above zero, or start a new DTO, and copy the request fields onto
' it before storing it. The file routine first copies the source into a company file-log folder
' under a hashed name and checks the size limit. It then either stores offline copies for
' recipients or sends an SI IQ to them, and finally echoes the IQ to the sender's connection,
' raises a delivered event and writes the file log.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.RegularExpressions
Imports System.Net.Http.Formatting
Imports BELREDOR.Encryption.AES
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.Packet
Imports BELREDOR.Packet.p2p
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.advanced
Imports BELREDOR.OMLS
Imports BELREDOR.Plugin
Imports BELREDOR.OMUser
Imports BELREDOR.OMSockets
Imports BELREDOR.ValvaTec
Imports System.Web.Http
Imports BELREDOR.Packet.ibb

Friend NotInheritable Class APIActions
    Public Shared Function DeleteUser(companyId As Integer, userId As Integer) As WebApiSaveReposnse
        Dim webApiSaveReposnse As New WebApiSaveReposnse
        Try

            ' The user is read before it is deleted so its key is still available for the
            ' DELETEUSER notice that follows.
            Dim u As BELREDOR.CALTANIA.DTO.User = gLS.GetUser(userId)
            gLS.DeleteUser(userId)

            Dim k = u.UserKey
            ' A user with no stored key is announced as "<id>@ ", so user 42 gives "42@ " with the
            ' trailing space kept.
            If String.IsNullOrEmpty(k) Then
                k = String.Format("{0}@ ", u.UserID)
            End If

            APICSRouter.Process("DELETEUSER", companyId, k, "")
        Catch ex As Exception
            ' On failure only the message is returned; id keeps its default value.
            webApiSaveReposnse.error = ex.Message
        End Try

        Return webApiSaveReposnse
    End Function

    Public Shared Function SaveUser(webApiUser As WebApiUser) As WebApiSaveReposnse
        Dim webApiSaveReposnse As New WebApiSaveReposnse
        Try
            Dim u As BELREDOR.CALTANIA.DTO.User = Nothing

            ' An ID of zero or less, or an ID that gLS cannot find, leads to a fresh User, which
            ' is then added rather than updated.
            If webApiUser.UserID > 0 Then
                u = gLS.GetUser(webApiUser.UserID)
            End If

            If u Is Nothing Then
                u = New BELREDOR.CALTANIA.DTO.User
            End If

            u.DisplayName = webApiUser.DisplayName
            u.Email = webApiUser.Email
            u.Role = webApiUser.Role
            u.GroupId = webApiUser.GroupId
            u.LoginName = webApiUser.LoginName
            u.MobilePhone = webApiUser.MobilePhone
            ' The request's Title is stored in the user's Notes field and is also sent as the last
            ' part of the UPDATEUSER message.
            u.Notes = webApiUser.Title
            u.CompanyID = webApiUser.CompanyID
            u.CustomDepartments = webApiUser.CustomDepartments
            u.IsManagerForAll = webApiUser.IsManagerForAll

            ' Only a user whose UserID is 0 is added and marked active; the ID returned by AddUser
            ' becomes the response id, so later steps work for new users too.
            If u.UserID = 0 Then
                u.Active = True
                webApiSaveReposnse.id = gLS.AddUser(u)
            Else
                gLS.UpdateUser(u, False)
                webApiSaveReposnse.id = u.UserID
            End If

            ' The password is set after the add or update so that a newly added user already has
            ' the id used here.
            If webApiUser.IsPasswordEdit Then
                gLS.UpdatePassword(webApiSaveReposnse.id, webApiUser.Password)
            End If

            ' The key falls back to "<id>@ " and then gets "/om" appended, so user 42 with no key
            ' becomes "42@ /om".
            Dim k = u.UserKey
            If String.IsNullOrEmpty(k) Then
                k = String.Format("{0}@ ", webApiSaveReposnse.id)
            End If
            k = String.Format("{0}/{1}", k, "om")

            Dim image = String.Empty
            ' The photo part stays empty when there is no photo or its key is empty.
            If u.UserPhoto IsNot Nothing AndAlso Not String.IsNullOrEmpty(u.UserPhoto.PhotoKey) Then
                image = u.UserPhoto.PhotoKey
            End If

            ' The group name is looked up from the request's GroupId, not from the stored user.
            Dim groupname As String = gLS.GetGroupName(CInt(webApiUser.GroupId))

            ' The UPDATEUSER payload has six caret-separated parts: display name, key, group name,
            ' photo key, the password-edit flag passed through CBit, and title.
            Dim msg As String = u.DisplayName & "^" & k & "^" & groupname & "^" & image & "^" & CBit(webApiUser.IsPasswordEdit) & "^" & webApiUser.Title

            APICSRouter.Process("UPDATEUSER", webApiUser.CompanyID, msg, "")

            ' After a password change the user is signed off using the stored UserKey, not the
            ' fallback key built above.
            If webApiUser.IsPasswordEdit Then
                CSConnection.SignoffInactiveUser(u.UserKey, "")
            End If

        Catch ex As Exception
            webApiSaveReposnse.error = ex.Message
        End Try

        Return webApiSaveReposnse
    End Function

    Public Shared Function DeleteGroup(companyId As Integer, groupId As Integer) As WebApiSaveReposnse
        Dim webApiSaveReposnse As New WebApiSaveReposnse
        Try
            ' Unlike DeleteUser, no notice is routed after a group is deleted.
            gLS.DeleteGroup(companyId, groupId)
        Catch ex As Exception
            webApiSaveReposnse.error = ex.Message
        End Try

        Return webApiSaveReposnse
    End Function

    Public Shared Function SaveGroup(webApiGroup As WebApiGroup) As WebApiSaveReposnse
        Dim webApiSaveReposnse As New WebApiSaveReposnse
        Try

            Dim Gr As BELREDOR.CALTANIA.DTO.Group = Nothing
            ' oldName is filled only for a group found in gLS, and is used later to detect a
            ' rename.
            Dim oldName As String = String.Empty

            If webApiGroup.GroupID > 0 Then
                Gr = gLS.GetGroup(webApiGroup.GroupID)
            End If

            If Gr Is Nothing Then
                Gr = New BELREDOR.CALTANIA.DTO.Group
            Else
                oldName = Gr.GroupName
            End If

            ' The request's GroupID overwrites the loaded one, so an ID above zero that gLS cannot
            ' find still goes down the update branch below.
            Gr.GroupID = webApiGroup.GroupID
            Gr.GroupName = webApiGroup.GroupName
            Gr.BlockFile = webApiGroup.BlockFile
            Gr.RemoteDesktop = webApiGroup.DesktopSharing
            Gr.VoiceChat = webApiGroup.VoiceChat
            Gr.VideoChat = webApiGroup.VideoChat
            Gr.FilterType = webApiGroup.FilterType

            ' A filter type of "GC" is stored as "GG".
            If Gr.FilterType = "GC" Then Gr.FilterType = "GG"

            Gr.HideOffline = webApiGroup.HideOffline
            Gr.CompanyID = webApiGroup.CompanyID

            ' Restrictions are rebuilt from the request on every save rather than merged with the
            ' stored ones.
            If Gr.RestrictionGroups IsNot Nothing Then
                Gr.RestrictionGroups.Clear()
            Else
                Gr.RestrictionGroups = New List(Of BELREDOR.CALTANIA.DTO.GroupRestriction)
            End If

            ' Restrictions are kept only when a filter type is set; entries that fail to parse
            ' stay 0 and are dropped, so ["3","x","0"] yields one restriction, to group 3.
            If Not String.IsNullOrEmpty(Gr.FilterType) Then
                For Each rg In webApiGroup.RestrictionGroups
                    Dim groupid As Integer
                    Integer.TryParse(rg, groupid)
                    If groupid > 0 Then
                        ' For a new group Gr.GroupID is still 0 here, so its restriction rows
                        ' carry GroupID 0.
                        Gr.RestrictionGroups.Add(New BELREDOR.CALTANIA.DTO.GroupRestriction With {.GroupID = Gr.GroupID, .RestrictionGroupID = groupid})
                    End If
                Next
            End If

            ' Hidden groups are always replaced; Val reads the leading number of each entry, so
            ' "7abc" becomes 7 and "abc" is skipped, and each row gets Type "H".
            Gr.HiddenGroups = New List(Of BELREDOR.CALTANIA.DTO.GroupRestriction)

            If webApiGroup.HiddenGroups IsNot Nothing AndAlso webApiGroup.HiddenGroups.Count > 0 Then
                Gr.HiddenGroups.AddRange((From hg In webApiGroup.HiddenGroups Where Val(hg) > 0 Select New BELREDOR.CALTANIA.DTO.GroupRestriction With {.GroupID = Gr.GroupID, .RestrictionGroupID = Val(hg), .Type = "H"}))
            End If

            If Gr.GroupID = 0 Then
                webApiSaveReposnse.id = gLS.AddGroup(Gr)
            Else
                gLS.UpdateGroup(Gr)
                webApiSaveReposnse.id = Gr.GroupID
                ' UPDATEGROUP is sent only when an existing group is renamed; new groups and
                ' unchanged names send nothing.
                If Not String.IsNullOrEmpty(oldName) AndAlso Not oldName.Equals(Gr.GroupName) Then
                    APICSRouter.Process("UPDATEGROUP", webApiGroup.CompanyID, webApiSaveReposnse.id, "")
                End If
            End If

        Catch ex As Exception
            webApiSaveReposnse.error = ex.Message
        End Try
        Return webApiSaveReposnse
    End Function

    Public Shared Function DeleteChatRoom(companyId As Long, chatroomId As Long) As WebApiSaveReposnse
        Dim webApiSaveReposnse As New WebApiSaveReposnse
        Try
            ' The room and its member list are read before deletion so the members can still be
            ' told afterwards.
            Dim ch As BELREDOR.CALTANIA.DTO.ChatRoom = gLS.GetChatRoomByRoomID(chatroomId)

            Dim chatroomusers As New System.Text.StringBuilder
            Dim cru As BELREDOR.CALTANIA.DTO.ChatRoomUser

            If ch IsNot Nothing AndAlso ch.ChatRoomUserList IsNot Nothing Then

                For Each cru In ch.ChatRoomUserList
                    chatroomusers.AppendFormat("{0},", cru.UserKey)
                Next

                ' Drops the trailing comma, turning "k1,k2," into "k1,k2".
                If chatroomusers.Length > 1 Then chatroomusers.Remove(chatroomusers.Length - 1, 1)

            End If


            gLS.DeleteChatRoomByChatRoomID(chatroomId, companyId)

            ''send notif to all members
            If ch IsNot Nothing AndAlso chatroomusers.Length > 0 Then
                APICSRouter.Process("CHATROOMDELETE", companyId, ch.RoomKey, chatroomusers.ToString)
            End If

        Catch ex As Exception
            webApiSaveReposnse.error = ex.Message
        End Try
        Return webApiSaveReposnse
    End Function

    Public Shared Function SaveChatRoom(webApiChatRoom As WebApiChatRoom) As WebApiSaveReposnse
        Dim webApiSaveReposnse As New WebApiSaveReposnse
        Try
            Dim ch As BELREDOR.CALTANIA.DTO.ChatRoom = Nothing
            ' isNew becomes False for any ID above zero, even when gLS finds no room for it.
            Dim isNew As Boolean = True

            If webApiChatRoom.ChatRoomID > 0 Then
                ch = gLS.GetChatRoomByRoomID(webApiChatRoom.ChatRoomID)
                isNew = False
            End If

            If ch Is Nothing Then
                ch = New BELREDOR.CALTANIA.DTO.ChatRoom
            End If

            ch.ChatRoomID = webApiChatRoom.ChatRoomID
            ch.RoomKey = webApiChatRoom.RoomKey
            ch.RoomName = webApiChatRoom.RoomName
            ch.LeaveRoom = webApiChatRoom.LeaveRoom
            ch.AdminOnlyChat = webApiChatRoom.AdminOnlyChat
            ch.CompanyID = webApiChatRoom.CompanyID
            ch.UpdatedDate = Now
            ' AddChatRoom is called for both new and existing rooms; the response id comes from
            ' the room it returns, while the key is the request's RoomKey.
            Dim chatroom = gLS.AddChatRoom(ch)
            webApiSaveReposnse.id = chatroom.ChatRoomID
            webApiSaveReposnse.key = ch.RoomKey

            Dim xmlCXData = New System.Text.StringBuilder
            Dim memberids = New System.Text.StringBuilder

            ' UserIDs is expected as "id;isAdmin" pairs joined by "|"; every entry needs both
            ' parts, because pars(1) is read unconditionally and an error there ends the whole
            ' save with that message.
            Dim xUsers() = webApiChatRoom.UserIDs.Split("|".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

            For Each xusr In xUsers
                Dim pars() = xusr.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                ' For "5;true|9;false" the loop builds "5|key5|A;9|key9|M;" for storage and "5,9"
                ' as the member list; IDs that do not parse above zero are skipped.
                Dim isAdmin As String = "M"
                If pars(1).ToLower = "true" Then
                    isAdmin = "A"
                End If
                Dim userID = 0L
                Dim userKey As String = ""
                Long.TryParse(pars(0), userID)
                If userID > 0 Then
                    userKey = gLS.GetUserKey(userID)

                    xmlCXData.AppendFormat("{0}|{1}|{2};", userID, userKey, isAdmin)
                    memberids.AppendFormat("{0},", userID)
                End If
            Next

            Dim chatroomusers As String = String.Empty

            ''remove
            If memberids.Length > 1 Then
                memberids.Remove(memberids.Length - 1, 1)

                If Not isNew Then
                    ' Current members are read before AddChatRoomUser writes the new list, so they
                    ' reflect the membership before this save.
                    Dim members = gLS.GetChatRoomUser(webApiChatRoom.RoomKey)

                    Dim existing() = memberids.ToString.Split(",")
                    Dim tadd As New System.Text.StringBuilder

                    For Each m In members
                        ''user key exist, dont remove it.
                        If Not existing.Contains(CStr(m.UserID.Value)) Then
                            tadd.AppendFormat("{0},", m.UserKey)
                        End If
                    Next

                    If tadd.Length > 1 Then
                        tadd.Remove(tadd.Length - 1, 1)
                        chatroomusers = tadd.ToString
                    End If
                End If

            End If

            gLS.AddChatRoomUser(webApiSaveReposnse.id, xmlCXData.ToString)

            ' CHATROOMUPDATE carries the keys of removed members, which is empty for new rooms or
            ' when nobody was removed.
            APICSRouter.Process("CHATROOMUPDATE", webApiChatRoom.CompanyID, webApiChatRoom.RoomKey, chatroomusers)

        Catch ex As Exception
            webApiSaveReposnse.error = ex.Message
        End Try
        Return webApiSaveReposnse
    End Function

    Public Shared Function GetCompanyIDFromHttpRequest(req As HttpRequestMessage) As Long
        Dim companyid As Long
        ' A missing or non-numeric CID header gives company 0.
        Long.TryParse(GetHeaderValueFromHttpRequest(req, "CID"), companyid)
        Return companyid
    End Function

    Public Shared Function GetAPITitleFromHttpRequest(req As HttpRequestMessage) As String
        Return GetHeaderValueFromHttpRequest(req, "APITitle")
    End Function

    ''' <summary>
    ''' Returns the first value when a header is repeated, and an empty string when it is absent.
    ''' </summary>
    Public Shared Function GetHeaderValueFromHttpRequest(req As HttpRequestMessage, messageType As String) As String
        Dim res = String.Empty
        If req.Headers.Contains(messageType) Then
            res = req.Headers.GetValues(messageType).First
        End If
        Return res
    End Function

    Public Shared Sub SendFileToUserOrRoom(userID As Long, fileFullPath As String, Optional toUID As Long = 0, Optional roomKey As String = "", Optional sessionID As String = "", Optional checkExceedLimit As Boolean = True, Optional fromDisplayName As String = "", Optional ByRef errorMessage As String = "", Optional replyMessageID As String = "")
        Try

            ' The sender's connection is taken from the given session when one is named, otherwise
            ' the default one; fromDisplayName is replaced by the stored name whenever the sender
            ' is found.
            Dim fromObjectConnection As XmppConnection = Nothing
            Dim fromRoomKey As String = String.Empty
            Dim fromUser As MultiUser = LSUserCollection.GetUserByID(userID)

            If fromUser IsNot Nothing Then
                fromDisplayName = fromUser.Display_Name

                If Not String.IsNullOrEmpty(sessionID) Then
                    fromObjectConnection = fromUser.GetConnection(sessionID)
                Else
                    fromObjectConnection = fromUser.GetConnection
                End If
            End If

            Dim toJID As Jid
            Dim toUsername As String

            'This method is only capable to send bin file to 1 user or 1 chatroom only

            'Determine the jid of the sender
            'Determine if sender send the request to a chatroom
            Dim isToChatRoom As Boolean = False
            Dim isConference As Boolean = False
            ' A recipient ID above zero selects a direct send, otherwise roomKey is used, and
            ' rooms whose key contains "conference." take the conference path. For a direct send
            ' the folder name toUsername is the sender's ID.
            If toUID > 0 Then
                toJID = CreateJID(toUID, gASKEY, "om")
                toUsername = userID
            Else
                toJID = CreateJID(roomKey)
                fromRoomKey = roomKey
                toUsername = roomKey

                isToChatRoom = True

                If roomKey.Contains("conference.") Then
                    isConference = True
                End If

            End If


            Dim fileName As String = fileFullPath

            '' *** find respective toJID which is a singleMulti or MultiUser ***
            Dim toObj = ASActions.GetXUser(toJID.Bare, True)

            Dim fromJid = CreateJID(userID, gASKEY, "om")
            Dim siIQ As SIIq = Nothing

            Dim fromServer As SApplicationServer = SASCollection.GetApplicationServer(gASKEY)

            ' A recipient that GetXUser cannot resolve is treated as offline in the direct-send
            ' branch.
            Dim toServerIsNothing As Boolean = toObj Is Nothing

            Dim filedesc As String = String.Empty

            'got "" due to ascii special chars, so whole thing still gets quotes
            ''remove double quotes at the start n beginning
            If fileName.StartsWith("""") AndAlso fileName.EndsWith("""") Then
                fileName = fileName.Trim(CChar(""""))
                fileFullPath = fileName
            End If

            'remove paths
            If fileName.Contains("/") OrElse fileName.Contains("\") Then
                fileName = IO.Path.GetFileName(fileName)
            End If

            ' Keeps only the file name and shortens its base name to 50 characters.
            fileName = GetTrimFileName(fileName)

            ' A new SIID per call makes the hash, and so the stored names, unique for each send.
            Dim SIID As String = Guid.NewGuid.ToString
            Dim fhash = SSActions.BuildHash(SIID, fromJid, toJID)


            Dim fullPath As String = String.Empty
            Dim filePath As String = String.Empty
            ' The log copy goes to file log folder / company / dated folder / toUsername /
            ' "<hash>_<name>"; any existing copy is deleted first because File.Copy fails on an
            ' existing target.
            Dim fDir = IO.Path.Combine(CompanyLogCollection.GetCompanyFileLog(gCOMPANYID), gCOMPANYID, gIStoreLog.GetDirName(Now), toUsername)
            If Not IO.Directory.Exists(fDir) Then IO.Directory.CreateDirectory(fDir)
            fullPath = IO.Path.Combine(fDir, String.Format("{0}_{1}", fhash, fileName))
            filePath = fullPath


            If IO.File.Exists(fullPath) Then IO.File.Delete(fullPath)

            IO.File.Copy(fileFullPath, fullPath)

            Dim fi As New IO.FileInfo(fullPath)


            ' The size check runs on the log copy; on excess the copy is deleted, the message is
            ' returned through errorMessage and nothing is sent.
            If checkExceedLimit = True AndAlso Actions.IsExceedFileSizeLimit(fi.Length) Then
                If IO.File.Exists(fullPath) Then IO.File.Delete(fullPath)
                errorMessage = "File size is beyond the limit set"
                Return
            End If


            If isToChatRoom Then
                ''saving to offline
                Dim rll = filedesc
                If isConference Then
                    rll = ChatRoom.GetChatRoomUsersWithStatus(fromRoomKey, fromJid.Bare)
                End If

                Dim rmls = rll.Split(";")

                Dim filepaths As New List(Of String)
                Dim fileto As New List(Of String)


                Dim OCPath As String = IO.Path.Combine(gOFFLINEPATH, gCOMPANYID)
                Dim fromJidorRoom As Jid = Nothing

                If isConference Then
                    ' For a conference the sender appears as the room with the sender's bare JID
                    ' as resource; otherwise the display name is the resource and fromRoomKey is
                    ' cleared.
                    fromJidorRoom = CreateJID(fromRoomKey, fromJid.Bare)
                Else
                    fromJidorRoom = CreateJID(fromRoomKey, fromDisplayName)
                    fromRoomKey = String.Empty
                End If

                ' Conference entries look like "jid|F"; those flagged F get offline copies and the
                ' rest are sent live. Other entries look like "id-0", get "@" and the server key
                ' appended, and "0" marks an offline copy.
                If isConference Then
                    For Each m In rmls
                        If Not String.IsNullOrEmpty(m) Then
                            Dim d = m.Split("|")
                            If d(1).Equals("F") Then
                                filepaths.Add(d(0))
                            Else
                                fileto.Add(d(0))
                            End If

                        End If
                    Next
                Else
                    For Each m In rmls
                        If Not String.IsNullOrEmpty(m) Then
                            Dim d = m.Split("-")
                            d(0) = String.Format("{0}@{1}", d(0), gASKEY)
                            If d(1).Equals("0") Then
                                filepaths.Add(d(0))
                            Else
                                fileto.Add(d(0))
                            End If
                        End If
                    Next
                End If


                If filepaths.Count > 0 Then

                    '*** saving offline also saves no suffuxes under File folder

                    ''save the original file first to file folder
                    ''set the chatroom  path
                    Dim offlineFilePath As String = SSActions.SaveOfflineFileInfo(gCOMPANYID, IIf(isConference, fromRoomKey, userID), New OfflineFileInfo With {.FromKey = fromJidorRoom.Bare, .FromResource = fromJidorRoom.Resource, .FromDisplayname = fromDisplayName, .IsSilentMode = False, .CustomFolder = "", .MessageID = "", .SIID = SIID, .IsChatRoom = isConference, .EncKey = "", .Filename = fileName, .OrginalHash = fhash, .FileDescription = "", .ReplyMessageID = replyMessageID}, True)

                    Dim filedescFilename = String.Format("{0}@D@{1}.txt", SIID, IO.Path.GetFileNameWithoutExtension(fileName))

                    For Each m In filepaths
                        Dim key = SUserID(m)


                        fDir = IO.Path.Combine(OCPath, key, "File")
                        If Not IO.Directory.Exists(fDir) Then IO.Directory.CreateDirectory(fDir)
                        ' Each offline member gets its own copy named "<SIID>@D@<name>" in their
                        ' File folder, alongside a matching "<SIID>@D@<base>.txt" info file.
                        fullPath = IO.Path.Combine(fDir, String.Format("{0}@D@{1}", SIID, fileName))

                        'Copy file/image to file directory, so that ofline user can download
                        IO.File.Copy(fileFullPath, fullPath)

                        Dim fileInfopath As String = SSActions.GetFileInfoPath(gCOMPANYID, key)
                        If Not IO.Directory.Exists(fileInfopath) Then IO.Directory.CreateDirectory(fileInfopath)

                        'Copy the OfflineFileInfo to OfflineFileInfo path, user will download the file according to path specified in offline file info
                        Dim [of] As String = IO.Path.Combine(fileInfopath, filedescFilename)
                        IO.File.Copy(offlineFilePath, [of])

                        SSActions.SendRequestToFindOnlineUser(gCOMPANYID, roomKey, fullPath, False, fhash, Nothing, False, "")

                    Next

                    DeleteFile(offlineFilePath)

                End If

                If fileto.Count > 0 Then

                    Dim toServer As SApplicationServer

                    For Each m In fileto
                        toJID = CreateJID(m)
                        ' Each live member is reached through the server found from its own JID;
                        ' members whose server is not found are skipped.
                        toServer = SASCollection.GetApplicationServer(ServerKey(m))

                        ' siIQ is cleared before each send; if it is still Nothing after all
                        ' sends, one is built below from offline info.
                        siIQ = Nothing
                        If Not toServer Is Nothing Then
                            SSActions.SendSiIq(toServer, fromJidorRoom, toJID, filePath, fileName, fi.Length, gCOMPANYID, "", isConference, "", fhash, siIQ, "", "", "", "", False, False, True, "", False, "", False, False, "", False, "", "", "", False, "", "", 0L, "", "", False, False, False, "", False, 0L, "", False, False, replyMessageID)
                        End If
                    Next
                End If
                ' The fallback uses the last assigned toJID and fullPath, so siIQ has a value for
                ' the echo to the sender further down.
                If siIQ Is Nothing Then
                    Dim offlfinfo As New OfflineFileSIInfo
                    offlfinfo.FromJid = fromJidorRoom
                    offlfinfo.ToJid = toJID
                    offlfinfo.Filename = fileName
                    offlfinfo.FullPath = fullPath
                    offlfinfo.FileLength = fi.Length
                    offlfinfo.ChatRoom = isConference
                    offlfinfo.CompanyID = CInt(gCOMPANYID)
                    offlfinfo.OrginalHash = fhash
                    offlfinfo.SessionID = sessionID
                    offlfinfo.ChatroomKey = fromRoomKey
                    offlfinfo.ReplyMessageID = replyMessageID

                    Dim offline As String = String.Empty
                    siIQ = SSActions.GetSiIq(offlfinfo, offline)
                End If
            Else

                ''
                '' file to single user
                ''

                'If corresponding user is offline, save file and file info under offline path
                If toServerIsNothing Then

                    ''save the original file first to file folder
                    Dim offlineFullPath As String = SSActions.SaveOfflineFileInfo(gCOMPANYID, toUID, New OfflineFileInfo With {.FromKey = fromJid.Bare, .FromResource = "om", .FromDisplayname = fromDisplayName, .IsSilentMode = False, .CustomFolder = "", .MessageID = "", .SIID = SIID, .IsChatRoom = isConference, .EncKey = "", .Filename = fileName, .OrginalHash = fhash, .IsRetryFile = False, .FileDescription = "", .ReplyMessageID = replyMessageID}, True)


                    ''create filedesc.tmp and copy it into the OfflineFileInfo path
                    Dim fileInfopath As String = SSActions.GetFileInfoPath(gCOMPANYID, toJID.User)
                    If Not IO.Directory.Exists(fileInfopath) Then IO.Directory.CreateDirectory(fileInfopath)

                    Dim filedescFilename = String.Format("{0}@D@{1}.txt", SIID, IO.Path.GetFileNameWithoutExtension(fileName))

                    Dim [of] As String = IO.Path.Combine(fileInfopath, filedescFilename)
                    IO.File.Move(offlineFullPath, [of])

                    ''copy file to file dir
                    fullPath = IO.Path.Combine(gOFFLINEPATH, gCOMPANYID, toUID, "File", String.Format("{0}@D@{1}", SIID, fileName))
                    IO.File.Copy(fileFullPath, fullPath)
                End If

                ' An offline recipient gets a find-online request and an IQ built from offline
                ' info; an online one gets an IQ sent through the sender's own server, pointing at
                ' the log copy.
                If toServerIsNothing Then
                    SSActions.SendRequestToFindOnlineUser(gCOMPANYID, toUID, fullPath, False, fhash, fromJid, False, "")
                    Dim offline As String = String.Empty
                    siIQ = SSActions.GetSiIq(New OfflineFileSIInfo With {.FromJid = fromJid, .ToJid = toJID, .Filename = fileName, .FullPath = fullPath, .FileLength = fi.Length, .ChatRoom = False, .CompanyID = CInt(gCOMPANYID), .OrginalHash = fhash, .SessionID = sessionID, .ChatroomKey = fromRoomKey, .ReplyMessageID = replyMessageID}, offline)
                Else


                    SSActions.SendSiIq(fromServer, fromJid, toJID, fullPath, fileName, fi.Length, gCOMPANYID, sessionID, False, "", fhash, siIQ, fromRoomKey, "", "", "", False, False, True, "", False, "", False, False, "", False, "", "", "", False, "", "", 0L, "", "", False, False, False, "", False, 0L, "", False, False, replyMessageID)


                End If

            End If


            If Not fromObjectConnection Is Nothing Then
                ' The IQ is echoed to the sender unless a direct send has the same user on both
                ' ends; room sends are always echoed.
                If siIQ.From.User <> siIQ.To.User OrElse isToChatRoom Then
                    fromObjectConnection.Send(siIQ)
                End If
            End If

            ASActions.SendDeliveredEvent(fromUser, fhash, toJID, fromJid, True, False)

            SIHandler.WriteFileLog(gCOMPANYID, fromObjectConnection, fromUser, toObj, siIQ, isToChatRoom, isConference, False, filedesc, toServerIsNothing, False, userID, fromDisplayName)

        Catch ex As Exception
            ' Failures are logged and swallowed; errorMessage is set only for the size limit.
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Function GetTrimFileName(ByVal filename As String, Optional ByVal postAppend As String = "") As String
        Try

            ' Only base names longer than 50 characters change: a 60-character "name.pdf" with
            ' postAppend "2" becomes its first 50 characters plus "(2).pdf". Shorter names are
            ' returned as given and postAppend is ignored.
            If Not System.IO.Path.GetFileNameWithoutExtension(filename).Length <= 50 Then

                If Not String.IsNullOrEmpty(postAppend) Then postAppend = String.Format("({0})", postAppend)
                filename = String.Format("{0}{1}{2}", Left(System.IO.Path.GetFileNameWithoutExtension(filename), 50), postAppend, System.IO.Path.GetExtension(filename))

            End If

        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try

        Return filename
    End Function


End Class
