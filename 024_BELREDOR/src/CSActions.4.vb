Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet.protocol.x
Imports BELREDOR.Packet
Imports BELREDOR.Protocol
Imports BELREDOR.ValvaTec
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.OMUser
Imports Google.Apis.Auth
Imports System.Web
Imports BELREDOR.IOSPushNotification


Partial Public Class CSActions

    ''' <summary>
    ''' Reads the optional nid, deviceid and ismob attributes from the bind request and takes the
    ''' numeric user id from the sender's JID. Without a sync attribute it saves the user status
    ''' straight away. With sync, only the value "1" goes on: it needs a known user, saves the
    ''' status and then sends presence. Any other sync value, such as "0", returns without saving
    ''' anything. Errors are logged and not rethrown.
    ''' </summary>
    Private Shared Sub UpdateUserResource(aServer As ApplicationServer, e As BELREDOR.Packet.protocol.iq.BindIq)
        Try
            Dim resource = e.Query.Resource
            Dim hasSync = e.HasAttribute("sync")
            Dim userid As Integer
            Dim nid As Short
            Dim deviceID As String = String.Empty
            Dim isMobile As Boolean
            'nid
            If e.HasAttribute("nid") Then
                ' TryParse leaves nid at 0 when the text is not a valid Short, for example "abc"
                ' or "40000", which is out of range.
                Short.TryParse(e.GetAttribute("nid"), nid)
            End If
            'device id 
            If e.HasAttribute("deviceid") Then
                deviceID = e.GetAttribute("deviceid")
                ' ismob is read only when deviceid is present, so a request without a device id
                ' always counts as not mobile.
                isMobile = CBitToBoolean(e.GetAttribute("ismob"))
                ' Both attributes are stripped from the request once read, so code that later
                ' handles or forwards the packet no longer sees them.
                e.RemoveAttribute("deviceid")
                e.RemoveAttribute("ismob")
            End If
            ' A non-numeric user part leaves userid at 0, and the branch without sync still saves
            ' a status for that 0.
            Integer.TryParse(e.From.User, userid)
            'monitor activation
            If hasSync Then
                Dim value = e.GetAttribute("sync")
                If value = "1" Then 'from activation page
                    Dim user = gLS.GetUser(userid)
                    If user Is Nothing Then
                        Return
                    End If
                    ' The status is saved before the presence is sent, so the stored state is in
                    ' place by the time the presence goes out.
                    SaveUserStatus(userid, "", 0, nid, deviceID, isMobile)
                    SendPresence(aServer, e.From, user, e)
                Else
                    Return
                End If
            Else
                SaveUserStatus(userid, "", 0, nid, deviceID, isMobile)
            End If

        Catch ex As Exception
            AppendFile("UpdateUserResource", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one presence from the user record: a JID in the "om" domain, a show type, the
    ''' personal message as status, and the photo key when a photo exists. When IP ranges are
    ''' enabled it can also add network attributes. The finished presence is then passed to
    ''' SendToOnlineUsers.
    ''' </summary>
    Private Shared Sub SendOnlineUserToAll(aServer As ApplicationServer, from As Jid, u As BELREDOR.CALTANIA.DTO.User,
                                           Optional activeDevice As String = "", Optional sendToCurUserToo As Boolean = False,
                                           Optional networkSessionID As String = "",
                                           Optional needConnectionCountChecking As Boolean = False)
        Try
            Dim userid = CInt(u.UserID)
            Dim domain As String = "om"
            Dim user As MultiUser = LSUserCollection.GetUserByID(userid)
            Dim p As New BELREDOR.Packet.protocol.client.Presence
            p.From = CreateJID(CStr(userid), from.Server, domain)
            ' Show is first set to undefined, so if GetUserShowType throws, the swallowed
            ' exception still leaves a presence that can be sent.
            p.Show = ShowType.undefined
            Try
                p.Show = gOnlineUser.GetUserShowType(user, u)
            Catch ex As Exception
            End Try
            p.Status = u.PersonalMessage

            'update vcard-temp photokey
            If u.UserPhoto IsNot Nothing Then
                Dim update = New BELREDOR.Packet.protocol.x.VcardUpdate
                update.Photo = u.UserPhoto.PhotoKey
                p.AddChild(update)
            End If
            Dim isTerminalClient As Boolean
            'Here is the ip-restriction check
            If gIsEnabledIPRange Then
                ' When needConnectionCountChecking is False the network attributes are always
                ' added. When it is True they are added only if the user has exactly one
                ' connection. A user with two open connections, or one not found in the
                ' collection, gets no nid or tclient.
                If (Not needConnectionCountChecking) OrElse (user IsNot Nothing AndAlso user.GetConnectionCount("") = 1) Then
                    Dim nid As Short = gOnlineUser.GetNetworkId(user, u, isTerminalClient)
                    p.SetAttribute("nid", CInt(nid))
                    ' The tclient bit is taken from isTerminalClient as it stands after
                    ' GetNetworkId has been called with it.
                    p.SetAttribute("tclient", CBit(isTerminalClient))
                End If
                ' The network session id does not depend on the connection-count check, but it is
                ' still added only when IP ranges are enabled.
                If Not String.IsNullOrEmpty(networkSessionID) Then
                    p.SetAttribute("nsid", networkSessionID)
                End If
            End If
            ' The broadcast is called with a user id of 0, not the id of the user being announced.
            userid = 0
            SendToOnlineUsers(aServer, userid, p)
        Catch ex As Exception
            AppendFile("SendOnlineUserToAll", ex)
        End Try
    End Sub

    Private Shared Sub UserLogout(user As BELREDOR.OMUser.User, p As BELREDOR.Packet.protocol.client.Presence)
        Dim err As String = String.Empty
        Dim username As String = p.From.Bare.ToString
        ' This lookup runs outside the Try block, so an exception from UserID reaches the caller
        ' instead of being logged here.
        Dim logoutUserID As Long = UserID(username)
        Try
            Dim nid As Short
            Dim deviceID As String = String.Empty
            Dim isMobile As Boolean
            If p.HasAttribute("nid") Then
                Short.TryParse(p.GetAttribute("nid"), nid)
            End If
            'device id 
            If p.HasAttribute("deviceid") Then
                deviceID = p.GetAttribute("deviceid")
                isMobile = CBitToBoolean(p.GetAttribute("ismob"))
                p.RemoveAttribute("deviceid")
                p.RemoveAttribute("ismob")
            End If
            If BELREDOR.ValvaTec.Constants.TRACE_LOG Then
                AppendFile("CSAction-UserLogout: " & p.ToString)
            End If

            ' The device attributes have already been removed from p at this point, so the packet
            ' is changed even when this early return is taken.
            If logoutUserID = 0 Then Return
            Dim companyID As Long
            ' A missing or non-numeric cid leaves companyID at 0.
            Long.TryParse(p.GetAttribute("cid"), companyID)
            ' Nothing gives 0 for an Integer, so the delay stays 0 unless a valid delayseconds
            ' value is supplied.
            Dim delaySeconds As Integer = Nothing
            If p.HasAttribute("delayseconds") Then
                Integer.TryParse(p.GetAttribute("delayseconds"), delaySeconds)
            End If
            ' The in-memory collections are updated first, then the status is saved with "F" and
            ' the delay, and only then is the logout presence broadcast.
            CompanyCollection.Remove(companyID, logoutUserID)
            gOnlineUser.UpdateOnline(logoutUserID, username, False)
            If BELREDOR.ValvaTec.Constants.TRACE_LOG Then
                AppendFile("CSActions UserLogout-UpdateOnline to False ID: " & CStr(logoutUserID))
            End If

            'Update database
            'save user status to db
            SaveUserStatus(CInt(logoutUserID), "F", delaySeconds, nid, deviceID, isMobile)
            'send notification to all users
            SendToOnlineUsers(user, logoutUserID, p)
            If BELREDOR.ValvaTec.Constants.TRACE_LOG Then
                AppendFile("CSActions UserLogout-SendToOnlineUsers: " & CStr(logoutUserID))
            End If

            'clear push notification
            If p.HasAttribute("clearpush") Then
                ' Only the presence of clearpush counts, not its value. With it the push entries
                ' are deleted; without it they are only updated.
                gLS.DeletePushNotification(CInt(logoutUserID))
            Else
                gLS.UpdateOnlinePushNotification(CInt(logoutUserID))
            End If
        Catch ex As Exception
            err = ex.Message
            If ex.InnerException IsNot Nothing Then
                err = err & vbCrLf & ex.InnerException.ToString
            End If
            AppendFile("*** Error in UserLogout: " & err)
        End Try
    End Sub

    Private Shared Function GetFilters(groupID As Integer) As String
        Try
            Dim grp = gLS.GetGroup(groupID)
            Dim res As String = String.Empty
            If grp IsNot Nothing AndAlso grp.RestrictionGroups IsNot Nothing Then
                ' For example, restriction groups named "A" and "B" give "A,B". A missing group, a
                ' missing list or any exception gives an empty string.
                res = String.Join(",", grp.RestrictionGroups.Select(Function(r) r.DisplayName).ToArray)
            End If
            Return res
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Shared Sub AddUserFavorite(user As BELREDOR.OMUser.User, data As String)
        Try
            ' The data is expected as "sender^target". The first part goes through UserID, and the
            ' second part must already be a number. Without a "^" the second index throws, and the
            ' Catch logs the error.
            Dim sa() As String = Split(data, "^")
            Dim fromUserID As Integer
            Integer.TryParse(CStr(UserID(sa(0))), fromUserID)
            Dim toUserID As Integer
            Integer.TryParse(sa(1), toUserID)
            ' Both ids must be positive. A value that fails to parse becomes 0, so the call is
            ' skipped without any error.
            If fromUserID > 0 And toUserID > 0 Then
                gLS.AddUserFavorite(fromUserID, toUserID)
            End If
        Catch ex As Exception
            AppendFile("*** Error in AddUserFavorite: " & ex.Message)
        End Try
    End Sub

    Private Shared Sub AddUserFavorite(user As BELREDOR.OMUser.User, pres As BELREDOR.Packet.protocol.client.Presence)
        Try
            Dim fromUserID As Integer
            ' This overload takes both ids from the user parts of the presence From and To JIDs
            ' instead of from a text payload.
            Integer.TryParse(pres.From.User, fromUserID)
            Dim toUserID As Integer
            Integer.TryParse(pres.To.User, toUserID)
            If fromUserID > 0 And toUserID > 0 Then
                gLS.AddUserFavorite(fromUserID, toUserID)
            End If
        Catch ex As Exception
            AppendFile("*** Error in AddUserFavorite: " & ex.Message)
        End Try
    End Sub

    Private Shared Sub RemoveUserFavorite(user As BELREDOR.OMUser.User, data As String)
        Try
            ' Uses the same "sender^target" format and the same checks as AddUserFavorite, but
            ' removes the favorite.
            Dim sa() As String = Split(data, "^")
            Dim fromUserID As Integer
            Integer.TryParse(CStr(UserID(sa(0))), fromUserID)
            Dim toUserID As Integer
            Integer.TryParse(sa(1), toUserID)
            If fromUserID > 0 And toUserID > 0 Then
                gLS.RemoveUserFavorite(fromUserID, toUserID)
            End If
        Catch ex As Exception
            AppendFile("*** Error in RemoveUserFavorite: " & ex.Message)
        End Try
    End Sub

    Private Shared Sub RemoveUserFavorite(user As BELREDOR.OMUser.User, pres As BELREDOR.Packet.protocol.client.Presence)
        Try
            Dim fromUserID As Integer
            Integer.TryParse(pres.From.User, fromUserID)
            Dim toUserID As Integer
            Integer.TryParse(pres.To.User, toUserID)
            If fromUserID > 0 And toUserID > 0 Then
                gLS.RemoveUserFavorite(fromUserID, toUserID)
            End If
        Catch ex As Exception
            AppendFile("*** Error in RemoveUserFavorite: " & ex.Message)
        End Try
    End Sub

    Private Shared Sub UpdateUserProfile(aServer As ApplicationServer, vIQ As BELREDOR.Packet.protocol.iq.VcardIq)
        Dim replied As Boolean = False
        Try
            Dim profileUserID As Integer = CInt(UserID(vIQ.From.Bare))
            Dim ms As New IO.MemoryStream
            Dim updateUser As New UserDetails
            ' Only EMAIL and MOBILE_PHONE set isUpdate. TITLE, USERNAME and HOSTNAME are saved,
            ' but they do not cause a broadcast on their own.
            Dim isUpdate As Boolean = False
            Dim updateError = String.Empty
            Dim isHasEmailProp As Boolean = False
            Dim deleteUser As Boolean = False

            updateUser.UserID = profileUserID
            If vIQ.Vcard.SelectSingleElement("EMAIL") IsNot Nothing Then
                updateUser.Email = vIQ.Vcard.SelectSingleElement("EMAIL").Value
                isUpdate = True
                isHasEmailProp = True
            End If
            If vIQ.Vcard.SelectSingleElement("MOBILE_PHONE") IsNot Nothing Then
                updateUser.MobilePhone = vIQ.Vcard.SelectSingleElement("MOBILE_PHONE").Value
                isUpdate = True
            End If
            If vIQ.Vcard.SelectSingleElement("TITLE") IsNot Nothing Then
                updateUser.Title = vIQ.Vcard.SelectSingleElement("TITLE").Value
            End If
            If vIQ.Vcard.SelectSingleElement("USERNAME") IsNot Nothing Then
                updateUser.SystemUserName = vIQ.Vcard.SelectSingleElement("USERNAME").Value
            End If
            If vIQ.Vcard.SelectSingleElement("HOSTNAME") IsNot Nothing Then
                updateUser.HostName = vIQ.Vcard.SelectSingleElement("HOSTNAME").Value
            End If
            Try
                ' UpdateUserDetails is called even when no field was present, and it reports a
                ' rejection through updateError.
                gLS.UpdateUserDetails(updateUser, updateError)
                'if there is an error and email was sent we remove element from vcard
                If isHasEmailProp AndAlso (Not String.IsNullOrEmpty(updateError)) Then
                    ' A rejected email is removed from the vcard, so the copy that is broadcast
                    ' and echoed back does not show it as accepted.
                    vIQ.Vcard.SelectSingleElement("EMAIL").Remove()
                End If
            Catch ex As Exception
                AppendFile("UpdateUserProfile", ex)
                updateError = ex.Message
                ' Clearing isUpdate here does not settle the result: the photo step below can set
                ' it to True again.
                isUpdate = False
            End Try
            If vIQ.Vcard IsNot Nothing AndAlso vIQ.Vcard.Photo IsNot Nothing Then
                Dim f = vIQ.Vcard.Photo.ImageFormat
                Dim photo As Photo
                Dim user = gLS.GetUser(profileUserID)

                ' Photos are stored in a Photos folder for each company under the profile path,
                ' for example Photos\12 for company 12.
                Dim pPath As String = IO.Path.Combine(gPROFILEPATH, String.Format("Photos\{0}", user.CompanyID))
                CreateDir(pPath)

                If f Is Nothing Then
                    f = Drawing.Imaging.ImageFormat.Jpeg 'Default
                End If
                'delete old profile photo
                UserProfileHelper.DeleteUserProfile(user.CompanyID.Value, profileUserID)

                If vIQ.Vcard.Photo.Image Is Nothing Then
                    'delete from DB
                    gLS.DeletePhoto(profileUserID)
                    deleteUser = True
                    isUpdate = True
                Else
                    'add photo
                    photo = New Photo
                    photo.UserID = profileUserID
                    photo.PhotoFormat = f.ToString
                    ' AddPhoto provides the PhotoKey, which is then used for both the PHOTOKEY
                    ' element and the file name.
                    gLS.AddPhoto(photo)
                    'add photokey elem
                    Dim photokeyElem As New Element("PHOTOKEY")
                    photokeyElem.Value = photo.PhotoKey
                    vIQ.Vcard.AddChild(photokeyElem)
                    'save profile photo
                    Dim path = IO.Path.Combine(pPath, String.Format("{0}.jpg", photo.PhotoKey))
                    ' The file name always ends in .jpg, while PhotoFormat stores the name of the
                    ' format that was detected, or the Jpeg default.
                    vIQ.Vcard.Photo.Image.Save(path)
                    isUpdate = True
                End If
            End If

            If isUpdate Then
                vIQ.Type = client.IqType.result
                ' The result copy is broadcast before any error is attached. So other users can
                ' see an accepted mobile number while the sender still gets an error about a
                ' rejected email.
                SendToAllUsers(aServer, profileUserID, vIQ.Clone)
            End If
            If Not String.IsNullOrEmpty(updateError) Then
                vIQ.Type = client.IqType.error
                vIQ.Error = New client.Error
                vIQ.Error.Message = updateError
            End If
            vIQ.To = vIQ.From
            aServer.Send(vIQ)
            ' Once the reply is sent, the outer Catch no longer sends a second error reply for a
            ' later failure.
            replied = True
            ' After a successful photo removal, a copy of type set is sent on as an internal
            ' message for the linked user.
            If deleteUser AndAlso String.IsNullOrEmpty(updateError) Then
                Dim internalPr As BELREDOR.Packet.protocol.iq.VcardIq = CType(vIQ.Clone, BELREDOR.Packet.protocol.iq.VcardIq)
                internalPr.Type = client.IqType.set
                PluginAction.SendInternalMessageForLinkedUser(profileUserID, internalPr)
            End If

        Catch ex As Exception
            AppendFile("UpdateUserProfile", ex)
            If Not replied Then
                Try
                    vIQ.Type = client.IqType.error
                    vIQ.Error = New client.Error
                    vIQ.Error.Message = ex.Message
                    vIQ.To = vIQ.From
                    aServer.Send(vIQ)
                Catch sendEx As Exception
                    AppendFile("UpdateUserProfile", sendEx)
                End Try
            End If
        End Try
    End Sub

    Private Shared Sub SendUserProfiles(user As ApplicationServer, vIQ As BELREDOR.Packet.protocol.iq.VcardIq)
        Try
            ' dest holds a comma-separated list of user ids. It is removed before cloning, so none
            ' of the copies carry it.
            Dim users() As String = Split(vIQ.GetAttribute("dest"), ",")
            Dim cnt As Integer = users.Count - 1
            vIQ.RemoveAttribute("dest")
            For ind As Int16 = 0 To cnt
                Dim clone As BELREDOR.Packet.protocol.iq.VcardIq = CType(vIQ.Clone, BELREDOR.Packet.protocol.iq.VcardIq)
                clone.To = CreateJID(users(ind), gASKEY, "om")
                ' Only the last copy in the list gets lastuser=1, so the receiver can tell when
                ' the batch is complete.
                If ind = cnt Then 'last user
                    clone.SetAttribute("lastuser", 1)
                End If
                SendUserProfile(user, clone)
            Next
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

End Class
