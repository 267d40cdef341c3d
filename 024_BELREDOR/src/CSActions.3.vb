Imports BELREDOR.ValvaTec
Imports BELREDOR.CALTANIA.DTO
Imports System.Net.Http
Imports BELREDOR.IOSPushNotification
Imports BELREDOR.ValvaTec.Commands
Imports BELREDOR.CALTANIA
Imports BELREDOR.Packet.protocol.stream
Imports BELREDOR.Plugin

Partial Public Class CSActions

    ''' <summary>
    ''' Handles one login request and always answers the connection named by dest. The request's
    ''' attributes and its Base64 text are read first. Remote-screen request types are answered and
    ''' returned early. Then come the client version check, the IP range check, user validation
    ''' through gLS, two-way authentication, the company user limit and device bookkeeping. Last, it
    ''' builds the caret-delimited login response. It returns True only after that response is sent;
    ''' every rejection sends an IQ error and returns False.
    ''' </summary>
    Public Shared Function Login_Process(aServer As ApplicationServer, e As BELREDOR.Packet.protocol.stream.Auth) As Boolean
        Dim ret As Boolean
        Dim oUser As BELREDOR.CALTANIA.DTO.User = Nothing
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
        Dim photoKey As String = String.Empty
        Dim displayName As String = String.Empty
        ' First holds the null-separated fields of the request text; it is later reused for the
        ' parts of the os attribute, so the request fields are not available after the version
        ' check.
        Dim aData As String() 'Return value is an array of strings.
        Dim loginName As String
        Dim from, data, dest, hostip4, hostip, company, department, email, deviceInfo, accessKey As String
        dest = String.Empty
        data = String.Empty
        hostip4 = String.Empty
        hostip = String.Empty
        Dim isSync As Boolean = e.HasAttribute("sync")
        Dim strID As String = String.Empty
        company = String.Empty
        department = String.Empty
        email = String.Empty
        Dim oClientSettings As New ClientSettings
        Dim mobileKey As String = e.GetAttribute("mobilekey")
        ' Starts as True so every client passes when IP range checking is off; when it is on, it
        ' holds the IsValidIP result, where True means the address passed.
        Dim isInvalidIPRange As Boolean = True
        Dim ipID As Long
        ' Passed into GetValidateUser and later decides whether the signed-in user is announced to
        ' others through UpdateUserToAll.
        Dim isSaveToDB As Boolean = True
        Dim aCount As Int16
        Dim splitData As String
        Dim osInfo As String = e.GetAttribute("os")
        Dim rsPluginID As String = String.Empty
        Dim cadType As String
        Dim invalidError As String = String.Empty
        Dim deviceID As String = String.Empty
        Dim deviceName As String = String.Empty
        Dim hostID As String = String.Empty
        Dim uid As Long
        Dim isOldAccessKeyValidation As Boolean
        Dim isNewUser As Boolean

        Try
            If e.HasAttribute("dest") Then
                dest = e.GetAttribute("dest")
            End If

            If e.HasAttribute("hostip") Then
                hostip = e.GetAttribute("hostip")
            End If

            If e.HasAttribute("hostip4") Then
                hostip4 = e.GetAttribute("hostip4")
            End If

            If e.HasAttribute("company") Then
                company = e.GetAttribute("company")
            End If

            If e.HasAttribute("department") Then
                department = e.GetAttribute("department")
            End If

            If e.HasAttribute("email") Then
                email = e.GetAttribute("email")
            End If

            ' Set from the notwowayauth attribute; when true, the two-way authentication step
            ' below is skipped even if it is configured.
            Dim notTwoWayAuth As Boolean
            If e.HasAttribute("notwowayauth") Then
                notTwoWayAuth = BELREDOR.ValvaTec.Func.CBitToBoolean(e.GetAttribute("notwowayauth"))
            End If

            Dim isTwoWayAuthCode As Boolean
            ' Marks the second round of a two-way login, where the client returns after receiving
            ' a code; it also opens the uid-only path when the text has fewer than two fields.
            If e.HasAttribute("twowayauthcode") AndAlso BELREDOR.ValvaTec.Func.CBitToBoolean(e.GetAttribute("twowayauthcode")) Then
                isTwoWayAuthCode = True
            End If

            If e.HasAttribute("deviceid") Then
                deviceID = e.GetAttribute("deviceid")
            End If

            If e.HasAttribute("deviceinfo") Then
                deviceInfo = e.GetAttribute("deviceinfo")
            End If

            Dim keepMeSignedIn As Boolean
            If e.HasAttribute("keepmesignedin") Then
                keepMeSignedIn = BELREDOR.ValvaTec.Func.CBitToBoolean(e.GetAttribute("keepmesignedin"))
            End If

            Dim isSSO As Boolean
            If e.HasAttribute("sso") Then
                isSSO = BELREDOR.ValvaTec.Func.CBitToBoolean(e.GetAttribute("sso"))
                If Constants.gTrace Then
                    TraceLog.Write(e.ToString)
                    TraceLog.Write("isSSO: " & isSSO)
                End If
            End If

            ' The text splits on null characters: field 1 is the login name, field 2 the from
            ' value and field 3 the request type. Fields 4 to 8 are read only by remote-screen
            ' requests, and field 0 is not read. For example, three fields give aCount 3, a login
            ' name from field 1 and from taken from field 2.
            data = e.TextBase64
            If (Not String.IsNullOrEmpty(data)) Then
                aData = Split(data, vbNullChar)
                aCount = aData.Length

                If aCount > 1 Then
                    loginName = aData(1)
                    from = If(aCount > 2, aData(2), String.Empty)

                    If aCount > 3 Then
                        splitData = aData(3)
                        If String.IsNullOrEmpty(splitData) = False Then
                            cadType = splitData
                            ' RSU returns only when the identification check fails; on success it
                            ' falls through to the ordinary login below.
                            If cadType = "RSU" Then
                                deviceName = String.Empty
                                If Not IsValidIdentificationName(aData, deviceName) Then
                                    aServer.Send(XmppPack(MESSAGE_TYPE.IQ_RESULT, dest, CAD.IQ_ERROR, String.Format("CE||{0}", deviceName)))
                                    Return ret
                                End If
                            ElseIf cadType = "RS" OrElse cadType = "RST" OrElse cadType = "RSC" Then
                                invalidError = String.Empty
                                If Not IsValidIdentificationName(aData, invalidError) Then
                                    aServer.Send(XmppPack(MESSAGE_TYPE.IQ_RESULT, dest, CAD.IQ_ERROR, String.Format("CE||{0}", invalidError)))
                                Else
                                    If cadType = "RS" Then
                                        ' Joins fields 7 and 8 with "^", using empty text for a
                                        ' missing field; a request with exactly eight fields
                                        ' yields field 7 followed by a bare "^".
                                        aServer.Send(XmppPack(MESSAGE_TYPE.IQ_RESULT, dest, CAD.REMOTE_SCREEN_RESPONSE, String.Format("{0}{1}{2}", If(aCount > 7, aData(7), String.Empty), "^", If(aCount > 8, aData(8), String.Empty))))
                                    ElseIf cadType = "RSC" Then
                                        'check plugin 
                                        If aCount > 7 Then
                                            rsPluginID = aData(7)
                                        End If
                                        If aCount > 8 Then
                                            hostID = aData(8)
                                        End If
                                        ' Field 7 is the plugin's server id and field 8 the host
                                        ' id; the request is refused when that pair is not found
                                        ' for the remote-server plugin.
                                        If Not PluginAction.IsRemoteServerExists(RSActions.GetRSPluginID(), rsPluginID, hostID) Then
                                            invalidError = "Server deleted/changed in Remote Server"
                                            aServer.Send(XmppPack(MESSAGE_TYPE.IQ_RESULT, dest, CAD.IQ_ERROR, String.Format("CE||{0}", invalidError)))
                                            Return ret
                                        End If

                                        ' The host id is passed as both of the first two
                                        ' identifiers before the accept reply is sent.
                                        PluginAction.ReconnectRemoteServer(RSActions.GetRSPluginID(), hostID, hostID, True)
                                        aServer.Send(XmppPack(MESSAGE_TYPE.IQ_RESULT, dest, CAD.REMOTE_SCREEN_REQUEST_ACCEPT))
                                    Else
                                        aServer.Send(XmppPack(MESSAGE_TYPE.IQ_RESULT, dest, CAD.REMOTE_SCREEN_REQUEST_ACCEPT))
                                    End If
                                End If
                                Return ret
                            End If
                        End If
                    End If

                    'OS^Version
                    If String.IsNullOrEmpty(osInfo) = False Then
                        ' The os attribute has the form "platform^version", for example
                        ' "win^2.1.0"; only the "win" platform is version-checked, and other
                        ' platforms pass.
                        aData = Split(osInfo, "^")
                        If (aData(0) = "win") Then
                            If aData.Length > 1 AndAlso String.IsNullOrEmpty(aData(1)) = False Then
                                If Not String.IsNullOrEmpty(gClientLatestVersion) Then
                                    ' Both strings go through System.Version, so a value that does
                                    ' not parse throws and ends in the Catch below, which sends no
                                    ' reply.
                                    Dim ver1 As Version = New Version(aData(1))
                                    Dim ver2 As Version = New Version(gClientLatestVersion)
                                    Dim isEqual As Boolean = OnlineServerClientVersion.IsEqualOrLatestVersion(ver1, ver2)
                                    If Not isEqual Then
                                        aServer.Send(XmppPack(MESSAGE_TYPE.IQ_RESULT, dest, CAD.IQ_ERROR, String.Format("CE||You are using old version V{0}. Please update to latest version V{1}", aData(1), gClientLatestVersion)))
                                        Return ret
                                    End If
                                End If
                            Else
                                ' A Windows client that sends no version is refused whenever a
                                ' latest version is configured.
                                If Not String.IsNullOrEmpty(gClientLatestVersion) Then
                                    aServer.Send(XmppPack(MESSAGE_TYPE.IQ_RESULT, dest, CAD.IQ_ERROR, String.Format("CE||You are using old version. Please update to latest version V{0}", gClientLatestVersion)))
                                    Return ret
                                End If
                            End If
                        End If
                    End If

                    ' The IPv4 address is preferred and the other host address is used only when
                    ' hostip4 is empty; ipID is handed to the check and later returned as the nid
                    ' attribute and as a response field.
                    If gIsEnabledIPRange Then
                        If Not String.IsNullOrEmpty(hostip4) Then
                            isInvalidIPRange = IPRangeHelper.IsValidIP(hostip4, ipID, 0, loginName)
                        Else
                            isInvalidIPRange = IPRangeHelper.IsValidIP(hostip, ipID, 0, loginName)
                        End If
                    End If

                    ' The replacement runs after the IP check, so IsValidIP receives the login
                    ' name exactly as sent.
                    loginName = Func.ReplaceFromData(loginName)
                    from = Func.ReplaceFromData(from)

                    If isInvalidIPRange AndAlso Not String.IsNullOrEmpty(loginName) Then
                        ' Taken before validation, so a user that GetValidateUser creates during
                        ' this call still counts as new when the sign-in is announced.
                        isNewUser = gLS.GetUserID(loginName) = 0
                        oUser = gLS.GetValidateUser(loginName, from, aServer.Key, hostip4, hostip, Not isSync, company, department, email, isSaveToDB, ipID, gOnlineUser.IsSaveToDB, isTwoWayAuthCode, 0, deviceID, isOldAccessKeyValidation, isSSO)
                    End If

                ElseIf isTwoWayAuthCode Then
                    ' A missing or non-numeric uid leaves uid at 0, so nothing is validated and
                    ' the request falls into the "A" error below.
                    Long.TryParse(e.GetAttribute("uid"), uid)
                    If uid > 0 Then
                        oUser = gLS.GetValidateUser(String.Empty, String.Empty, aServer.Key, hostip4, hostip, Not isSync, company, department, email, isSaveToDB, ipID, gOnlineUser.IsSaveToDB, isTwoWayAuthCode, uid, "", False, isSSO)
                    End If
                End If
            End If

            ' Validation is skipped when the IP check fails, so oUser is Nothing here and this
            ' check must come before the null-user branch to send "IP" rather than "A".
            If gIsEnabledIPRange AndAlso isInvalidIPRange = False Then
                aServer.Send(XmppPack(MESSAGE_TYPE.IQ_RESULT, dest, CAD.IQ_ERROR, "IP"))
                Return ret
            End If

            If (oUser Is Nothing) Then
                Dim attemptCount As Long
                ' Records a failed attempt; SaveDeviceInfo fills uid from the login name through
                ' its ByRef userID, so the attempt-count test below also works on the password
                ' path.
                SaveDeviceInfo(Nothing, loginName, dest, deviceInfo, hostip4, False, deviceID, hostID, True, attemptCount, uid)
                aServer.Send(XmppPack(MESSAGE_TYPE.IQ_RESULT, dest, CAD.IQ_ERROR, "A"))
                ' Sends a notification on every third counted failure, for example on counts 3 and
                ' 6, and only for a known user id.
                If uid > 0 AndAlso attemptCount Mod 3 = 0 Then
                    SendLoginAttemptNotification(aServer, uid, deviceInfo, hostip4)
                End If

                Return ret
            End If

            'twoWayAuth
            If isTwoWayAuthCode = False AndAlso notTwoWayAuth = False Then
                If Not String.IsNullOrEmpty(gTwoWayAuthentication) Then
                    Dim isAuth As Boolean
                    Dim randomCode As String = String.Empty
                    Select Case gTwoWayAuthentication
                        Case "A"
                            If oUser.Role = "A" OrElse oUser.Role = "M" Then
                                isAuth = True
                            End If
                        Case Else
                            isAuth = True
                    End Select

                    If isAuth Then
                        If String.IsNullOrEmpty(oUser.Email) Then
                            aServer.Send(XmppPack(MESSAGE_TYPE.IQ_RESULT, dest, CAD.IQ_ERROR, "CE||Email required. Please contact your administrator"))
                            Return ret
                        End If

                        ' The error reply carries the email, the generated code and authData.
                        ' authData has the form "UserID||deviceID||details||bit", for example
                        ' "42||dev1||…||1" when keep-me-signed-in was set.
                        randomCode = SendAuthenticateCode(oUser)
                        Dim authData As String = String.Format("{0}||{1}||{2}||{3}", oUser.UserID, deviceID, ConvertFromDeviceDetails(deviceInfo), BELREDOR.ValvaTec.Func.CBit(keepMeSignedIn))
                        aServer.Send(XmppPack(MESSAGE_TYPE.IQ_RESULT, dest, CAD.IQ_ERROR, "CE||Required Two Way Authentication", oUser.Email, randomCode, authData))
                        Return ret
                    End If
                End If
            End If

            ' The connection that asked is the user's while its answer is on its way (a dropped attempt's notice then
            ' leaves his seat: CSActions.ProcessData).
            Dim waiting = UnauthUserCollection.GetUser(dest)
            ' Records the validated user on the connection still waiting for its answer.
            If waiting IsNot Nothing Then waiting.User_Id = oUser.UserID
            If oUser.CompanyID > 0 Then
                ' Add returns False when the company's user list cannot take this user; the
                ' license and current count are logged before the "E" error. Returning Nothing
                ' from this Boolean function yields False.
                If Not CompanyCollection.Add(oUser.CompanyID, oUser.UserID) Then
                    Func.AppendFile(String.Format("User Limit Exceeded ({0})", oUser.CompanyID))
                    Dim objCompany As CompanyDetail = CompanyCollection.GetCompanyDetail(oUser.CompanyID)
                    If objCompany IsNot Nothing Then
                        Func.AppendFile(String.Format("User Licenese: {0}, UsersCount: {1}", objCompany.UserLicense, objCompany.UserList.Count))
                    End If
                    aServer.Send(XmppPack(MESSAGE_TYPE.IQ_RESULT, dest, CAD.IQ_ERROR, "E"))
                    Return Nothing
                End If
            End If

            Dim isFailed As Boolean
            Dim loginAttempCount As Long
            Dim MobileClient As Boolean
            Dim newDeviceFlag As Boolean
            ' Saves device details for the successful login. deviceID and hostID go in ByRef as
            ' the device id and access key, so both may be generated or replaced here and are
            ' echoed in the response. hostID carries the access key created for keep-me-signed-in.
            SaveDeviceInfo(oUser, loginName, dest, deviceInfo, hostip4, keepMeSignedIn, deviceID, hostID, isFailed, loginAttempCount, , isOldAccessKeyValidation, MobileClient, newDeviceFlag)
            If newDeviceFlag Then
                SendNewDeviceLoginNotification(aServer, oUser.UserID, deviceInfo, hostip4, dest)
            End If

            ' Read before UserKey is reassigned below: the old key tells which application server
            ' holds the earlier session, and that server is sent "S" for it.
            Dim userAppServerKey = ServerKey(oUser.UserKey)
            If userAppServerKey.Equals(aServer.Key) = False AndAlso ASCollection.CheckApplicationServerExists(userAppServerKey) Then
                ASCollection.GetApplicationServer(userAppServerKey).Send(XmppPack(MESSAGE_TYPE.IQ_RESULT, oUser.UserKey, CAD.IQ_ERROR, "S"))
            End If

            ' From here on the user's key points to this server and this user id.
            oUser.UserKey = FormatUserKey(aServer.Key, oUser.UserID)

            If oUser.UserPhoto IsNot Nothing AndAlso String.IsNullOrEmpty(oUser.UserPhoto.PhotoKey) = False Then
                photoKey = oUser.UserPhoto.PhotoKey
            End If

            If (Constants.TRACE_LOG) Then
                BELREDOR.ValvaTec.Func.AppendFile("Login_Process:" & oUser.UserID & "," & oUser.DisplayName & "," & dest)
            End If

            If isSaveToDB Then
                ' The update text is "DisplayName^UserID@ ^GroupName^", and the photo key and
                ' "^0^" are appended only for the new-user call.
                Dim txt As String = oUser.DisplayName & "^" & String.Format("{0}@ ", oUser.UserID) & "^" & oUser.GroupName & "^"
                UpdateUserToAll(aServer, txt, False)
                ' A user the directory sign-in has just made is new to the company's signed-in users.
                If isNewUser Then APICSRouter.Process(ClientProcessType.UpdateUser, oUser.CompanyID, txt & photoKey & "^0^", "")
            End If

            ' The response fields have no names, so their order and count must stay in step with
            ' whatever reads them. Text fields go through PresenceReplaceData, presumably so that
            ' stray separators do not shift later fields.
            With sb
                .Append(oUser.CompanyID).Append("^")
                .Append(oUser.UserID).Append("^")
                .Append(oUser.UserKey).Append("^")
                .Append(PresenceReplaceData(oUser.LoginName)).Append("^")
                .Append(PresenceReplaceData(oUser.DisplayName)).Append("^") 'Login User display Name
                .Append(PresenceReplaceData(oUser.GroupName)).Append("^") 'Login User group Name
                .Append(oUser.Gender).Append("^")             'Login User gender 
                .Append(PresenceReplaceData(oUser.Email)).Append("^")     'Login User email 
                .Append(oUser.MobilePhone).Append("^")        'Login User Mobile Phone
                .Append(PresenceReplaceData(oUser.PersonalMessage)).Append("^")
                ' An empty field that holds its position in the sequence.
                .Append("^")
                .Append(PresenceReplaceData(gCOMPANYNAME)).Append("^")
                .Append(oUser.Role).Append("^")
                .Append(Func.CBit(oUser.BlockFile)).Append("^")

                ' The push key is written only when the user has one and it passes
                ' IsValidRegisterKey; no separator follows it, so the client-settings text comes
                ' straight after.
                If oUser.PushNotifications IsNot Nothing Then
                    If IsValidRegisterKey(oUser.UserID, oUser.PushNotifications) Then
                        .Append(ASActions.GetPushNotificationsKey(oUser.PushNotifications))
                    End If
                End If

                ' Besides returning text, this call fills oClientSettings; every later
                ' oClientSettings flag depends on it running first.
                .Append(CatchFile.ReadClientSettings(oUser.CompanyID, oUser, oClientSettings))

                .AppendFormat("{0}{1}", "^", UTCFormatDate(Now))
                .AppendFormat("{0}{1}", "^", My.Application.Info.Version.ToString)  'Server Version
                ' Company log paths are loaded on first need, so IsSaveFile and IsSaveLog below
                ' see populated data.
                If CompanyLogCollection.GetCompanyLogsCount = 0 Then
                    CompanyLogCollection.ProcessCompanyLogPath(GetCompanyLogPath)
                End If

                .AppendFormat("{0}{1}", "^", Func.CBit(CompanyLogCollection.IsSaveFile(oUser.CompanyID)))
                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.BuzzMessage))
                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.PreviousGroupChatMessage))
                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.ServerLessCommunication))

                .AppendFormat("{0}{1}", "^", Func.CBit(CompanyLogCollection.IsSaveLog(oUser.CompanyID)))
                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.AcknowledgementMessage))
                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.DisallowPaste))
                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.CreateChatRoom))
                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.EditDeleteMessage))

                .AppendFormat("{0}{1}", "^", Func.CBit(gIsEnabledIPRange))
                .AppendFormat("{0}{1}", "^", ipID)
                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.HideUserProfile))
                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.DisplayAllUsersTab))
                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.ChatWindowBackground))

                .AppendFormat("{0}{1}", "^", Func.CBit(gIsSSLVoip))
                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.RecordVoice))

                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.DisableExit))
                .AppendFormat("{0}{1}", "^", Func.CBit(gIsSSLWebApi))
                .AppendFormat("{0}{1}", "^", LSConfigure.ListenWebAPIServerPort)
                .AppendFormat("{0}{1}", "^", Func.CBit(oUser.IsManagerForAll))
                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.LogAndFileStorageInLocal))

                ' These may be the values SaveDeviceInfo generated rather than what the client
                ' sent.
                .AppendFormat("{0}{1}", "^", deviceID)
                .AppendFormat("{0}{1}", "^", hostID)

                .AppendFormat("{0}{1}", "^", PresenceReplaceData(oUser.Notes))

                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.DonotFileAutoDownload))
                .AppendFormat("{0}{1}", "^", oClientSettings.EditDeleteMinutes)
                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.DisablePersonalMessage))
                .AppendFormat("{0}{1}", "^", oUser.CustomDepartmentNames)
                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.CreateGroupchat))

                .AppendFormat("{0}{1}", "^", GetCurrentOffset())
                .AppendFormat("{0}{1}", "^", Func.CBit(oClientSettings.EnableWorkflow))
                .AppendFormat("{0}{1}", "^", photoKey)
            End With
            Dim aPack As BELREDOR.Packet.protocol.Element = XmppPack(MESSAGE_TYPE.IQ_RESULT, dest, CAD.LOGIN_RESPONSE, sb.ToString)
            ' Echoes request attributes back so the client can match this response to its request.
            If (isSync) Then
                aPack.SetAttribute("sync", "1")
            End If

            If String.IsNullOrEmpty(mobileKey) = False Then
                aPack.SetAttribute("mobilekey", mobileKey)
            End If

            aPack.SetAttribute("nid", ipID)

            If oUser.RemoteServerID > 0 Then
                aPack.SetAttribute("rsid", oUser.RemoteServerID.ToString)
            End If

            ' Set only for devices SaveDeviceInfo recognised as mobile.
            If MobileClient Then
                aPack.SetAttribute("ismob", Func.CBit(MobileClient))
            End If

            aServer.Send(aPack)
            ret = True

        Catch ex As Exception
            ' Any exception is logged and the method returns False without replying to the client.
            AppendLog("*** Error in Login_Process", ex)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Stores or updates one device record for a user. It works out the user id, the access key,
    ''' the device id and the mobile flag, and passes them back through the ByRef parameters. The
    ''' record goes to gLS.AddDeviceInfo, and the stored login attempt count is read back
    ''' afterwards.
    ''' </summary>
    Private Shared Sub SaveDeviceInfo(user As User, userName As String, dest As String, deviceInfo As String,
                                      clientHostIP4 As String, isKeepMeSignedIn As Boolean, ByRef deviceID As String,
                                      ByRef accessKey As String, Optional isFailedAttempt As Boolean = False,
                                      Optional ByRef loginAttemptCount As Long = 0, Optional ByRef userID As Long = 0,
                                      Optional isOldAccessKeyValidation As Boolean = False, Optional ByRef isMobileClient As Boolean = False,
                                      Optional ByRef isNewDevice As Boolean = False)
        Try
            Dim attemptCount As Short
            ' A failed attempt is sent with count 1 and a success with count 0; the running total
            ' comes back from AddDeviceInfo through objFromDB.
            attemptCount = IIf(isFailedAttempt, 1, 0)

            ' Without a user object the id comes from the login name; because userID is ByRef, the
            ' caller receives it either way.
            If user Is Nothing Then
                If Not String.IsNullOrEmpty(userName) Then
                    userID = gLS.GetUserID(userName)
                End If
            Else
                userID = user.UserID
            End If

            ' With no known user, nothing is stored and the ByRef outputs keep their incoming
            ' values.
            If userID = 0 Then Exit Sub

            If isKeepMeSignedIn Then
                ' The access key is the SHA-1 hash of the connection id dest, so it is tied to
                ' this connection.
                accessKey = BELREDOR.Packet.util.Hash.Sha1Hash(dest)
            End If

            Dim objDeviceInfoDetails As DeviceInfoDetails

            If Not String.IsNullOrEmpty(deviceInfo) Then
                ' The IP reported by the client is replaced with the server-side address before
                ' the details are serialized again and stored.
                objDeviceInfoDetails = ToClassObject(Of DeviceInfoDetails)(deviceInfo)
                If objDeviceInfoDetails IsNot Nothing Then
                    objDeviceInfoDetails.IP = clientHostIP4
                    deviceInfo = ToObjectToString(objDeviceInfoDetails)
                    If String.IsNullOrEmpty(deviceID) Then
                        ' The current time is part of the hashed text, so two calls with the same
                        ' details give different device ids.
                        deviceID = BELREDOR.Packet.util.Hash.Sha1Hash(objDeviceInfoDetails.UserName & objDeviceInfoDetails.HostName & objDeviceInfoDetails.OS & objDeviceInfoDetails.Processor & Now.ToString())
                    End If
                    If (isFailedAttempt = False) AndAlso IsMobileDeviceInfo(objDeviceInfoDetails.Device) Then
                        isMobileClient = True
                    End If
                End If
                ' Applies when the details could not be parsed: the raw text is hashed instead.
                If String.IsNullOrEmpty(deviceID) Then
                    deviceID = BELREDOR.Packet.util.Hash.Sha1Hash(deviceInfo)
                End If
            ElseIf String.IsNullOrEmpty(accessKey) AndAlso String.IsNullOrEmpty(deviceID) Then
                objDeviceInfoDetails = New DeviceInfoDetails
                objDeviceInfoDetails.IP = clientHostIP4
                objDeviceInfoDetails.HostName = clientHostIP4
                If String.IsNullOrEmpty(deviceID) Then
                    deviceID = BELREDOR.Packet.util.Hash.Sha1Hash(clientHostIP4)
                End If
                deviceInfo = ToObjectToString(objDeviceInfoDetails)
            End If

            If String.IsNullOrEmpty(deviceID) = False Then
                Dim objFromDB As New BELREDOR.CALTANIA.DTO.DeviceInfo() With
                    {
                        .UserID = userID,
                        .DeviceID = deviceID,
                        .DeviceInfo = deviceInfo,
                        .AccessKey = accessKey,
                        .LoginAttemptCount = attemptCount,
                        .IsMobile = isMobileClient
                    }

                ' AddDeviceInfo also sets isNewDevice and may fill objFromDB with stored values,
                ' which the lines below read.
                gLS.AddDeviceInfo(objFromDB, isOldAccessKeyValidation, isNewDevice)
                ' When the client sent no details, the stored details decide the mobile flag. A
                ' null IsMobile is computed once and written back through UpdateIsMobileDevice.
                If String.IsNullOrEmpty(deviceInfo) AndAlso String.IsNullOrEmpty(objFromDB.DeviceInfo) = False Then
                    objDeviceInfoDetails = ToClassObject(Of DeviceInfoDetails)(objFromDB.DeviceInfo)
                    If objDeviceInfoDetails IsNot Nothing AndAlso (isFailedAttempt = False) Then
                        If objFromDB.IsMobile Is Nothing AndAlso IsMobileDeviceInfo(objDeviceInfoDetails.Device) Then
                            isMobileClient = True
                            gLS.UpdateIsMobileDevice(userID, deviceID, isMobileClient)
                        Else
                            If objFromDB.IsMobile Is Nothing Then
                                objFromDB.IsMobile = False
                                gLS.UpdateIsMobileDevice(userID, deviceID, objFromDB.IsMobile)
                            End If
                            isMobileClient = objFromDB.IsMobile
                        End If
                    End If
                End If

                ' After the store call this holds the stored count, which Login_Process tests for
                ' every third failure.
                loginAttemptCount = objFromDB.LoginAttemptCount
            End If

        Catch ex1 As Exception
            AppendLog(ex1)
        End Try
    End Sub

    Private Shared Function IsMobileDeviceInfo(ByVal device As String) As Boolean
        Try
            ' Exact, case-sensitive match, so "android" or "iOS" do not count as mobile.
            Return {"Android", "IOS"}.Contains(device)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Checks the remote-screen fields of a login request against the remote-server plugin's
    ''' settings. Field 4 is the plugin id, field 5 the identification name and field 6 the access
    ''' key. On failure it returns False and puts the reason in errorMessage.
    ''' </summary>
    Private Shared Function IsValidIdentificationName(aData() As String, ByRef errorMessage As String) As Boolean
        Try
            Dim isValid As Boolean = True
            Dim pluginID, identification, accessKey As String
            pluginID = String.Empty : identification = String.Empty : accessKey = String.Empty

            Dim aCount As Int16 = aData.Length
            If aCount > 4 Then
                pluginID = aData(4)
            End If

            If aCount > 5 Then
                identification = aData(5)
            End If

            If aCount > 6 Then
                accessKey = aData(6)
            End If

            If identification Is Nothing Then identification = String.Empty
            If accessKey Is Nothing Then accessKey = String.Empty

            ' Checks run in a fixed order and the first failure wins: plugin id, identification
            ' name, plugin enabled, stored identification name, name match, then access key.
            If String.IsNullOrEmpty(pluginID) Then
                errorMessage = "PluginID is required!"
                Return False
            ElseIf String.IsNullOrEmpty(identification) Then
                errorMessage = "Identification Name is required!"
                Return False
            ElseIf Not PluginAction.IsChatPluginEnabled(pluginID) Then
                errorMessage = "Remote Server plugin is not enabled!"
                Return False
            Else
                Dim objRemoteServerDetails As RemoteServerDetails = PluginAction.GetRemoteServerDetails(pluginID)
                Dim remoteIdentificationName As String = objRemoteServerDetails.IdentificationName
                If remoteIdentificationName Is Nothing Then remoteIdentificationName = String.Empty

                If String.IsNullOrEmpty(remoteIdentificationName) Then
                    errorMessage = "Remote Identification Name is required!"
                    isValid = False
                ElseIf identification.Trim <> remoteIdentificationName.Trim Then
                    errorMessage = "Identification Name is mismatched!"
                    isValid = False
                End If

                ' Keys are compared only when either side has one. With both empty the check
                ' passes. A client key with no stored key is "Remote AccessKey is required!", and
                ' a stored key with an empty client key is "AccessKey is mismatched!".
                If isValid AndAlso (String.IsNullOrEmpty(accessKey) = False OrElse String.IsNullOrEmpty(objRemoteServerDetails.AccessKey) = False) Then
                    If String.IsNullOrEmpty(objRemoteServerDetails.AccessKey) Then
                        errorMessage = "Remote AccessKey is required!"
                        isValid = False
                    ElseIf accessKey.Trim <> objRemoteServerDetails.AccessKey.Trim Then
                        errorMessage = "AccessKey is mismatched!"
                        isValid = False
                    End If
                End If
            End If

            Return isValid

        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Function
End Class
