' Answers client requests for profile and contact data. SendUserProfile answers a vCard IQ with
' the target user's fields, skipping any field the request already carries. UserProfile,
' CustomGroupProfile and SearchUser each take a caret-separated request string. They look users up
' through gLS, attach online status from gOnlineUser and send back caret-delimited text packets.
' RosterUsers wraps its arguments in a FavoriteUserArg and passes them to the RosterUsers overload
' that takes that argument object. Every handler catches its own exceptions and logs them with
' AppendFile, so a failing request never reaches the caller.
Imports System.Text
Imports Microsoft.VisualBasic.FileIO
Imports BELREDOR
Imports BELREDOR.ValvaTec
Imports System.Net.IPNetwork
Imports System.Web
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.OMLS
Imports BELREDOR.OMLS.Controllers
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Web.Hosting
Imports System.Net.Http

Partial Public Class CSActions

    ''' <summary>
    ''' Finds the target user from the request's To JID, a room occupant name or a "uname"
    ''' attribute. It then builds a result IQ whose vCard holds the user's fields, and sends it. The
    ''' reply is sent even when the user is not found, with "err" set.
    ''' </summary>
    Private Shared Sub SendUserProfile(ByVal user As ApplicationServer, ByVal vIQ As BELREDOR.Packet.protocol.iq.VcardIq)
        ' Made before anything can fail, so a failure below still answers the request.
        Dim viq2 As New BELREDOR.Packet.protocol.iq.VcardIq
        Try
            ' A request without To asks for the sender's own profile. The To set here also becomes
            ' the reply's From further down.
            If vIQ.To Is Nothing Then vIQ.To = vIQ.From
            Dim UserID As Integer = modCommon.UserID(vIQ.To)

            Dim node As BELREDOR.Packet.protocol.Element
            Dim u As BELREDOR.CALTANIA.DTO.User
            Dim photoPath As String
            Dim photofile As String = String.Empty
            Dim hasNickName, hasGender, hasGroupName, hasMobilePhone, hasEmail, hasNotes, hasPhotoKey, hasPhoto, hasSystemUserName, hasHostName, hasUserStatus, hasHostIP As Boolean
            Dim thirdUserID As Long = 0
            Dim groupName As String = String.Empty
            Dim remoteUserName As String = String.Empty
            ' A zero UserID with "conference." in the bare JID marks a room occupant. The JID
            ' resource is that occupant's display name; it is used to find the user and is kept in
            ' groupName for the later room-specific steps.
            If UserID = 0 AndAlso vIQ.To IsNot Nothing AndAlso vIQ.To.Bare.Contains("conference.") Then
                groupName = vIQ.To.Resource
                UserID = gLS.GetUserIDByDisplayName(groupName)
            ElseIf vIQ.HasAttribute("uname") Then
                Dim uu As BELREDOR.CALTANIA.DTO.User = gLS.GetUser(vIQ.GetAttribute("uname"))
                If uu IsNot Nothing Then
                    UserID = uu.UserID
                    vIQ.To = CreateJID(uu.UserKey)
                End If
                viq2.SetAttribute("uname", vIQ.GetAttribute("uname"))
            End If

            ' The reply keeps the request Id and swaps To and From. This comes after the "uname"
            ' rewrite so that From reflects the resolved user.
            viq2.Id = vIQ.Id
            viq2.To = vIQ.From
            viq2.From = vIQ.To
            viq2.Type = BELREDOR.Packet.protocol.client.IqType.result
            If vIQ.HasAttribute("sid") Then
                viq2.SetAttribute("sid", vIQ.GetAttribute("sid"))
            End If

            If vIQ.HasAttribute("thirduser") Then
                viq2.SetAttribute("thirduser", 1)
                viq2.SetAttribute("rsid", vIQ.GetAttribute("rsid"))
            End If

            ' With both "pluginid" and "iname" present, "iname" is echoed as "iname2". thirdUserID
            ' takes UserID's value only when the existence check returns True; a nonzero
            ' thirdUserID later allows "remoteusername" to be sent.
            If vIQ.HasAttribute("pluginid") AndAlso vIQ.HasAttribute("iname") Then
                viq2.SetAttribute("iname2", vIQ.GetAttribute("iname"))
                If PluginAction.CheckUserExistsByIdenticationName(vIQ.GetAttribute("pluginid"), vIQ.GetAttribute("iname"), UserID) Then
                    thirdUserID = UserID
                End If
            End If

            ' For a room occupant, the name comes from gLS first, with MUCCollection as the
            ' fallback when that is empty. Otherwise a positive UserID is looked up directly. When
            ' neither applies, remoteUserName stays empty.
            If Not String.IsNullOrEmpty(groupName) Then
                remoteUserName = gLS.GetRemoteUserName(groupName)
                If String.IsNullOrEmpty(remoteUserName) Then
                    remoteUserName = MUCCollection.GetUserLoginName(vIQ.To.Bare, groupName, "")
                End If
            ElseIf UserID > 0 Then
                remoteUserName = gLS.GetRemoteUserNameByUserID(UserID)
            End If

            ' Any recognised tag in the request's vCard suppresses the matching field in the
            ' reply. For example, a request containing NICKNAME and PHOTO gets neither a nickname
            ' nor a photo back. TITLE is the tag tied to the user's Notes.
            node = vIQ.Vcard.FirstChild
            If node IsNot Nothing Then
                For Each item As BELREDOR.Packet.protocol.Element In node.ChildNodes
                    Select Case item.TagName
                        Case "NICKNAME"
                            hasNickName = True
                        Case "GENDER"
                            hasGender = True
                        Case "GROUPNAME"
                            hasGroupName = True
                        Case "MOBILE_PHONE"
                            hasMobilePhone = True
                        Case "EMAIL"
                            hasEmail = True
                        Case "TITLE"
                            hasNotes = True
                        Case "PHOTOKEY"
                            hasPhotoKey = True
                        Case "PHOTO"
                            hasPhoto = True
                        Case "USERNAME"
                            hasSystemUserName = True
                        Case "HOSTNAME"
                            hasHostName = True
                        Case "HOSTIP"
                            hasHostIP = True
                        Case "USERSTATUS"
                            hasUserStatus = True
                    End Select
                Next
            End If

            ' groupName is passed along so the lookup can take room context into account. A
            ' Nothing result produces only the "err" attribute on an otherwise empty vCard.
            u = gLS.GetActiveUser(UserID, groupName)
            If u IsNot Nothing Then
                ' For a room occupant, the original room JID is kept in "gckey". From then moves
                ' to the user's own JID so the client can tell both apart.
                If Not String.IsNullOrEmpty(groupName) Then
                    'Include copy of gckey if request profile of user in MUC Room
                    viq2.SetAttribute("gckey", vIQ.To.ToString)
                    'Reset the From JID
                    viq2.From = CreateJID(u.UserKey)
                End If
                ' Photos are stored per company, as
                ' <gPROFILEPATH>\Photos\<CompanyID>\<PhotoKey>.jpg.
                photoPath = Path.Combine(gPROFILEPATH, String.Format("Photos\{0}", u.CompanyID))
                viq2.Type = BELREDOR.Packet.protocol.client.IqType.result
                ' NICKNAME, GENDER and GROUPNAME are added whenever they are not suppressed, even
                ' if empty. The fields after them are added only when they have a value.
                If Not hasNickName Then
                    node = New BELREDOR.Packet.protocol.Element("NICKNAME")
                    node.Value = u.DisplayName
                    viq2.Vcard.AddChild(node)
                End If
                If Not hasGender Then
                    node = New BELREDOR.Packet.protocol.Element("GENDER")
                    node.Value = u.Gender
                    viq2.Vcard.AddChild(node)
                End If
                If Not hasGroupName Then
                    node = New BELREDOR.Packet.protocol.Element("GROUPNAME")
                    node.Value = u.GroupName
                    viq2.Vcard.AddChild(node)
                End If
                If Not hasMobilePhone AndAlso u.MobilePhone IsNot Nothing AndAlso u.MobilePhone.Length > 0 Then
                    node = New BELREDOR.Packet.protocol.Element("MOBILE_PHONE")
                    node.Value = u.MobilePhone
                    viq2.Vcard.AddChild(node)
                End If
                If Not hasEmail AndAlso u.Email IsNot Nothing AndAlso u.Email.Length > 0 Then
                    node = New BELREDOR.Packet.protocol.Element("EMAIL")
                    node.Value = u.Email
                    viq2.Vcard.AddChild(node)
                End If
                If Not hasNotes AndAlso u.Notes IsNot Nothing AndAlso u.Notes.Length > 0 Then
                    node = New BELREDOR.Packet.protocol.Element("TITLE")
                    node.Value = u.Notes
                    viq2.Vcard.AddChild(node)
                End If
                If Not hasSystemUserName AndAlso Not String.IsNullOrEmpty(u.SystemUserName) Then
                    node = New BELREDOR.Packet.protocol.Element("USERNAME")
                    node.Value = u.SystemUserName
                    viq2.Vcard.AddChild(node)
                End If
                If Not hasHostName AndAlso Not String.IsNullOrEmpty(u.HostName) Then
                    node = New BELREDOR.Packet.protocol.Element("HOSTNAME")
                    node.Value = u.HostName
                    viq2.Vcard.AddChild(node)
                End If

                ' USERSTATUS works the other way round: it is added only when the request carried
                ' it, and only for an offline user, as "F". An online user gets no USERSTATUS
                ' element.
                If hasUserStatus AndAlso Not u.IsOnline Then
                    node = New BELREDOR.Packet.protocol.Element("USERSTATUS")
                    node.Value = "F"
                    viq2.Vcard.AddChild(node)
                End If
                ' HOSTIP prefers the IPv6 address, and HOSTIP4 also carries the IPv4 address when
                ' one exists. With both set, HOSTIP holds the v6 value and HOSTIP4 the v4 value.
                ' With only v4 set, both elements hold the v4 address.
                If Not hasHostIP Then
                    If Not String.IsNullOrEmpty(u.HostIP) OrElse Not String.IsNullOrEmpty(u.HostIP6) Then
                        node = New BELREDOR.Packet.protocol.Element("HOSTIP")
                        If Not String.IsNullOrEmpty(u.HostIP6) Then
                            node.Value = u.HostIP6
                        Else
                            node.Value = u.HostIP
                        End If
                        viq2.Vcard.AddChild(node)
                        If Not String.IsNullOrEmpty(u.HostIP) Then
                            node = New BELREDOR.Packet.protocol.Element("HOSTIP4")
                            node.Value = u.HostIP
                            viq2.Vcard.AddChild(node)
                        End If
                    End If
                End If
                If Not hasPhotoKey AndAlso u.UserPhoto IsNot Nothing AndAlso Not String.IsNullOrEmpty(u.UserPhoto.PhotoKey) Then
                    node = New BELREDOR.Packet.protocol.Element("PHOTOKEY")
                    node.Value = u.UserPhoto.PhotoKey
                    viq2.Vcard.AddChild(node)
                End If
                ' Without a UserPhoto, photofile stays empty, File.Exists returns False and the
                ' photo step is skipped. This also guarantees u.UserPhoto is not Nothing inside
                ' that step.
                If u.UserPhoto IsNot Nothing Then
                    photofile = Path.Combine(photoPath, String.Format("{0}.jpg", u.UserPhoto.PhotoKey))
                End If

                ' A photo is embedded only when the request carried neither USERSTATUS nor PHOTO
                ' and the file exists on disk.
                If Not hasUserStatus AndAlso Not hasPhoto AndAlso IO.File.Exists(photofile) Then
                    Dim photo As New BELREDOR.Packet.protocol.iq.Photo
                    Dim imgFormat As ImageFormat = Nothing
                    If u.UserPhoto.PhotoFormat IsNot Nothing Then
                        ' The format is picked by substring, tested in the order gif, bmp, png.
                        ' Anything else, or a missing format, falls back to Jpeg. For example,
                        ' "image/png" gives Png and "jpeg" gives Jpeg.
                        Select Case True
                            Case u.UserPhoto.PhotoFormat.Contains("gif")
                                imgFormat = ImageFormat.Gif
                            Case u.UserPhoto.PhotoFormat.Contains("bmp")
                                imgFormat = ImageFormat.Bmp
                            Case u.UserPhoto.PhotoFormat.Contains("png")
                                imgFormat = ImageFormat.Png
                            Case Else
                                imgFormat = ImageFormat.Jpeg
                        End Select
                    End If
                    If imgFormat Is Nothing Then
                        imgFormat = ImageFormat.Jpeg
                    End If
                    ' ReadAllBytes closes the file before the image is decoded, so the decoded
                    ' image reads from memory rather than holding the file open.
                    photo.SetImage(Image.FromStream(New System.IO.MemoryStream(IO.File.ReadAllBytes(photofile))), imgFormat)
                    viq2.Vcard.AddChild(photo)
                End If
            Else
                viq2.SetAttribute("err", "User not found")
            End If

            ' "remoteusername" is sent when a plugin identity matched a found user, or when a
            ' remote name was resolved. Whenever the user was found, its LoginName replaces the
            ' earlier name.
            If (thirdUserID > 0 AndAlso u IsNot Nothing) OrElse Not String.IsNullOrEmpty(remoteUserName) Then
                If u IsNot Nothing Then remoteUserName = u.LoginName
                viq2.SetAttribute("remoteusername", remoteUserName)
            End If
            ' A "pluginid2" attribute on the request comes back under the name "pluginid".
            If vIQ.HasAttribute("pluginid2") Then
                viq2.SetAttribute("pluginid", vIQ.GetAttribute("pluginid2"))
            End If
            user.Send(viq2)
        Catch ex As Exception
            AppendFile("*** Error in SendUserProfile: " & ex.Message)
            ' The request is still answered: what was read so far, with the error in "err" (as for a user not found).
            If viq2.To IsNot Nothing Then
                viq2.SetAttribute("err", ex.Message)
                Try
                    user.Send(viq2)
                Catch sendEx As Exception
                    AppendFile("*** Error in SendUserProfile: " & sendEx.Message)
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Expects data as "packetId^userId". It answers with one CONTACT_PROFILE packet: a marker
    ''' character (code 37), the caret-separated user fields and the online status, ended by ";".
    ''' </summary>
    Private Shared Sub UserProfile(ByVal user As BELREDOR.OMUser.User, ByVal data As String)
        Try
            If String.IsNullOrEmpty(data) Then Exit Sub

            Dim sPacketIDs() As String = Split(data, "^")
            Dim UserID As Integer
            Dim sb2 As StringBuilder = New StringBuilder()
            ' A non-numeric id leaves UserID at 0. A lookup that returns Nothing ends the call
            ' without any reply.
            Integer.TryParse(sPacketIDs(1), UserID)
            Dim gUser As BELREDOR.CALTANIA.DTO.User = gLS.GetUser(UserID)
            If gUser Is Nothing Then Exit Sub
            Dim mUserUserID As MultiUser = LSUserCollection.GetUserByID(UserID)
            Dim strData As String = String.Empty
            ' The status is worked out from both the live session entry and the stored user, and
            ' is appended last.
            strData = gOnlineUser.GetOnlineUserStatus(mUserUserID, gUser)
            With sb2
                .Append(Convert.ToChar(37))
                .Append(gUser.UserID).Append("^")
                .Append(gUser.UserKey).Append("^")
                .Append(gUser.LoginName).Append("^")
                .Append(gUser.DisplayName).Append("^")
                .Append(gUser.GroupName).Append("^")
                .Append(gUser.Email).Append("^")
                .Append(gUser.MobilePhone).Append("^")
                .Append(gUser.PersonalMessage).Append("^")
                .Append(strData)
                .Append(";")
            End With
            user.Send(XmppPack(Commands.CAM.CONTACT_PROFILE, sPacketIDs(0), sb2.ToString))
        Catch ex As Exception
            AppendFile("*** Error in UserProfile: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' data fields: [0] packet id, [1] passed to the batch sender, [2] two comma lists joined by
    ''' "||", [3] echoed on every line. For example, "p^b^5,7||9^g" gives full lines (id, key, name,
    ''' group, status) for users 5 and 7, and a status-only line for user 9.
    ''' </summary>
    Private Shared Sub CustomGroupProfile(ByVal user As BELREDOR.OMUser.User, ByVal data As String)
        Try
            If String.IsNullOrEmpty(data) Then Exit Sub

            Dim sPacketIDs() As String = Split(data, "^")
            Dim sUserLists() As String = Split(sPacketIDs(2), "||")
            Dim listUser As BELREDOR.CALTANIA.DTO.User() = Nothing
            Dim listUserStatus As BELREDOR.CALTANIA.DTO.User() = Nothing
            Dim sb As New StringBuilder()
            ' The session list is read once. Each user is matched in it with FirstOrDefault, so a
            ' user without a session gets Nothing as mUser.
            Dim mUsers As MultiUser() = LSUserCollection.GetMultiUsers()

            If Not String.IsNullOrEmpty(sUserLists(0)) Then
                listUser = gLS.GetUserList(sUserLists(0).Split(","))
            End If
            ' The status-only list is read only when "||" is present in field [2].
            If sUserLists.Length > 1 Then
                listUserStatus = gLS.GetUserStatusList(sUserLists(1).Split(","))
            End If

            With sb
                If listUser IsNot Nothing Then
                    For Each item As BELREDOR.CALTANIA.DTO.User In listUser
                        Dim mUser As MultiUser
                        Dim strData As String = String.Empty
                        mUser = (From u As MultiUser In mUsers Where u.User_Id = item.UserID).FirstOrDefault
                        strData = gOnlineUser.GetOnlineUserStatus(mUser, item)
                        .Append(sPacketIDs(0)).Append("^")
                        .Append(sPacketIDs(3)).Append("^")
                        .Append(item.UserID).Append("^")
                        .Append(item.UserKey).Append("^")
                        .Append(item.DisplayName).Append("^")
                        .Append(item.GroupName).Append("^")
                        .Append(strData).Append(vbLf)
                    Next
                End If

                If listUserStatus IsNot Nothing Then
                    For Each item As BELREDOR.CALTANIA.DTO.User In listUserStatus
                        Dim mUser As MultiUser
                        Dim strData As String = String.Empty
                        mUser = (From u As MultiUser In mUsers Where u.User_Id = item.UserID).FirstOrDefault
                        strData = gOnlineUser.GetOnlineUserStatus(mUser, item)

                        .Append(sPacketIDs(0)).Append("^")
                        .Append(sPacketIDs(3)).Append("^")
                        .Append(item.UserID).Append("^")
                        .Append(strData).Append(vbLf)
                    Next
                End If
            End With

            ' The final vbLf is removed so that no empty record is left at the end. The records
            ' are then sent in batches through SendMessgeByBatch with ";" as the separator.
            If sb.Length > 0 Then
                sb.Remove(sb.Length - 1, 1)
                SendMessgeByBatch(user, Commands.MESSAGE_TYPE.STATUS, Convert.ToChar(39), sPacketIDs(1), sb.ToString, ";", 30)
            End If
        Catch ex As Exception
            AppendFile("*** Error in CustomGroupProfile: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' data fields: [0] the requester, turned into a user id; [1] the search text; [2] echoed back.
    ''' Matches go out through SendUsers with the header "count||[2]^".
    ''' </summary>
    Private Shared Sub SearchUser(ByVal user As BELREDOR.OMUser.User, ByVal data As String)
        Try
            If String.IsNullOrEmpty(data) Then Exit Sub

            Dim sPacketIDs() As String = data.Split("^")
            Dim UserID As Integer
            Integer.TryParse(modCommon.UserID(sPacketIDs(0)), UserID)
            Dim listUser As List(Of BELREDOR.CALTANIA.DTO.User)
            listUser = gLS.SearchUser(UserID, sPacketIDs(1))
            If listUser.Count > 0 Then
                SendUsers(user, Commands.CAD.SEARCH_USER, sPacketIDs(0), listUser, String.Format("{0}||{1}{2}", listUser.Count, sPacketIDs(2), "^"))
            Else
                ' With no matches, a single CONTACT_PROFILE packet carries a marker character
                ' (code 34) and then "0||[2];". For example, [2]="abc" gives the marker followed
                ' by "0||abc;".
                user.Send(XmppPack(Commands.CAM.CONTACT_PROFILE, sPacketIDs(0), String.Format("{0}{1}||{2}{3}", Convert.ToChar(34), listUser.Count, sPacketIDs(2), ";")))
            End If
        Catch ex As Exception
            AppendFile("*** Error in SearchUser: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Packs the server connection and the roster IQ into a FavoriteUserArg and passes it to the
    ''' overload that takes that argument object.
    ''' </summary>
    Public Shared Sub RosterUsers(ByVal user As ApplicationServer, ByVal iq As BELREDOR.Packet.protocol.iq.RosterIq)
        RosterUsers(New FavoriteUserArg() With {.User = user, .IQ = iq})
    End Sub
End Class
