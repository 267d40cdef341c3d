' Routes roster, notification and offline-message packets between users and the application
' servers that host them. Roster events build a RosterIq and pass it to one of the
' SendToAllUsers-style wrappers. Each wrapper fills a SendAllUserArg for the core overload. That
' overload picks the recipients, groups their keys by server key and sends one packed packet per
' server, with a "dest" list of user IDs. Offline messages are appended to timestamped text files
' in a per-user folder under gOFFLINEPATH, then later replayed to the user's application server
' and deleted. Most methods log exceptions with Func.AppendFile instead of rethrowing them.
Imports System.IO
Imports System.Text

Imports BELREDOR
Imports BELREDOR.Packet
Imports BELREDOR.CALTANIA
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.ValvaTec
Imports BELREDOR.Packet.protocol.iq
Imports System.Text.RegularExpressions

Partial Public Class CSActions

#Region "notification section"
  ''' <summary>
  ''' Looks up the application server from the JID's server part and asks it to sign that user off
  ''' as inactive; nothing is sent when no server is registered. The "sid" attribute is added only
  ''' when a session ID is given.
  ''' </summary>
  Private Shared Sub SendSignoffInactiveUser(ByVal toJid As Jid, Optional ByVal sessionID As String = "")
    Try
      Dim selApp As ApplicationServer = ASCollection.GetApplicationServer(toJid.Server)
      If selApp Is Nothing Then Return
      Dim pres As New BELREDOR.Packet.protocol.client.Message With {.Type = MessageType.headline, .to = toJid}
      pres.SetAttribute("mt", Commands.MESSAGE_TYPE.NOTIFICATION)
      pres.SetAttribute("cmd", Commands.NO_SIGNOFF_INACTIVE_USER)
      If Not String.IsNullOrEmpty(sessionID) Then pres.SetAttribute("sid", sessionID)
      selApp.Send(pres)

    Catch ex As Exception
      Func.AppendFile(ex)
    End Try
  End Sub
#End Region

#Region "Event Roster"
  Private Shared Sub DeleteUserToAll(ByVal user As OMUser.User, ByVal m As BELREDOR.Packet.protocol.client.Message)
    Try

      ' The body holds user IDs separated by "^", so "12^15" yields two remove items and two
      ' sign-off notices.
      Dim tmp() As String = Split(m.Body, "^")
      ' "cid" names the company whose users receive the removal roster; it is passed as the
      ' companyID of SendToAllUsers.
      Dim cid As String = m.GetAttribute("cid")

      Dim roster As New RosterIq With {.Type = BELREDOR.Packet.protocol.client.IqType.set}

      For Each sUID As String In tmp
        Dim s As New BELREDOR.Packet.protocol.iq.RosterItem With {.Subscription = BELREDOR.Packet.protocol.iq.SubscriptionType.remove}
        s.Jid = CreateJID(sUID)
        roster.Query.AddChild(s)
        ' Each removed user is also signed off on its own server before the combined roster is
        ' broadcast.
        SendSignoffInactiveUser(s.Jid)
      Next

      SendToAllUsers(cid, roster)
    Catch ex As Exception
      Func.AppendFile("DeleteUserToAll", ex)
    End Try
  End Sub

  Private Shared Sub UpdateGroupToAll(ByVal user As OMUser.User, ByVal m As BELREDOR.Packet.protocol.client.Message)
    Try
      Dim gID As Long
      ' A body that fails to parse leaves gID at 0.
      Integer.TryParse(m.Body, gID)
      Dim tmpList As DTO.User() = gLS.GetUserListByGroup(gID)

      ' The first user returned is treated as the admin whose server also receives the full
      ' roster.
      If tmpList.Count <= 0 Then Return
      Dim adminUs As DTO.User = tmpList(0)

      Dim roster As New RosterIq With {.Type = BELREDOR.Packet.protocol.client.IqType.set}
      For Each sUs As DTO.User In tmpList
        Dim s As New BELREDOR.Packet.protocol.iq.RosterItem With {.Name = sUs.DisplayName, .Subscription = BELREDOR.Packet.protocol.iq.SubscriptionType.both}
        ' The JID uses UserKey when present and falls back to UserID otherwise.
        s.Jid = CreateJID(CStr(IIf(String.IsNullOrEmpty(sUs.UserKey), sUs.UserID, sUs.UserKey)), "om")
        s.AddGroup(sUs.GroupName)
        If sUs.UserPhoto IsNot Nothing AndAlso Not String.IsNullOrEmpty(sUs.UserPhoto.PhotoKey) Then s.SetAttribute("pk", sUs.UserPhoto.PhotoKey)
        roster.Query.AddChild(s)
      Next

      Dim server As String = ServerKey(adminUs.UserKey)
      ' roster.to is set only when the admin's server is registered, so an unregistered server
      ' leaves cid at 0 below.
      If Not String.IsNullOrEmpty(server) AndAlso ASCollection.CheckApplicationServerExists(server) Then
        roster.to = CreateJID(adminUs.UserKey)
        ASCollection.GetApplicationServer(server).Send(XmppPack(Commands.MESSAGE_TYPE.UPDATE_ROSTER, roster))
      End If
      Dim cid As Long = 0
      If roster.to IsNot Nothing Then cid = roster.to.User
      ' With no admin target the roster goes to online users; otherwise it goes to the
      ' favorite-user list of the admin's ID. A Clone is passed because SendToAllUsers overwrites
      ' "dest" and To on the element it sends.
      If cid = 0 Then
        SendToOnlineUsers(user, cid, roster.Clone)
      Else
        SendToAllUsers(user, cid, roster.Clone)
      End If

    Catch ex As Exception
      Func.AppendFile("UpdateUserToAll", ex)
    End Try
  End Sub
#End Region

#Region "Send to Iq users"
  Private Shared Sub SendToAllUsers(ByVal companyID As Long, ByVal data As Element)
    Try
      ' UserType is left at its default value, so the recipients come from whichever Select branch
      ' that value matches in the core overload.
      SendToAllUsers(New SendAllUserArg With {.CompanyID = companyID, .Data = data, .MessageType = Commands.MESSAGE_TYPE.NOTIFICATION})
    Catch ex As Exception
      Func.AppendFile(ex)
    End Try
  End Sub

  Private Shared Sub SendToAllUsers(ByVal user As OMUser.User, ByVal userID As Long, ByVal data As Element)
    Try
      SendToAllUsers(New SendAllUserArg With {.UserID = userID, .Data = data, .UserType = AllUserType.FavoriteUsers, .MessageType = Commands.MESSAGE_TYPE.UPDATE_ROSTER})
    Catch ex As Exception
      Func.AppendFile(ex)
    End Try
  End Sub

  Private Shared Sub SendToOnlineUsers(ByVal user As OMUser.User, ByVal userID As Long, ByVal data As Element)
    SendToOnlineUsers(user, 0, userID, data)
  End Sub

  ''' <summary>
  ''' No IDs are set, so the recipients come from the data's own comma-separated "dest" attribute,
  ''' or from online users when it is absent.
  ''' </summary>
  Private Shared Sub SendToMultipleUsers(ByVal user As OMUser.User, ByVal data As Element)
    Try
      SendToAllUsers(New SendAllUserArg With {.Data = data, .UserType = AllUserType.SelectedUsers, .MessageType = Commands.MESSAGE_TYPE.PROTOCOL_IQ_BULK})
    Catch ex As Exception
      Func.AppendFile(ex)
    End Try
  End Sub

  Private Shared Sub SendToOnlineUsers(ByVal user As OMUser.User, ByVal companyID As Long, ByVal userID As Long, ByVal data As Element)
    Try
      SendToAllUsers(New SendAllUserArg With {.CompanyID = companyID, .UserID = userID, .Data = data, .UserType = AllUserType.OnlineUsers, .MessageType = Commands.MESSAGE_TYPE.PROTOCOL_IQ_BULK})
    Catch ex As Exception
      Func.AppendFile(ex)
    End Try
  End Sub

  Private Shared Sub SendToDeniedUsers(ByVal user As OMUser.User, ByVal userID As Long, ByVal data As Element)
    Try
      SendToAllUsers(New SendAllUserArg With {.UserID = userID, .Data = data, .UserType = AllUserType.DeniedUsers, .MessageType = Commands.MESSAGE_TYPE.UPDATE_ROSTER})
    Catch ex As Exception
      Func.AppendFile(ex)
    End Try
  End Sub

  Private Shared Sub SendToAdminUsers(ByVal user As OMUser.User, ByVal companyID As Long, ByVal data As Element)
    Try
      SendToAllUsers(New SendAllUserArg With {.CompanyID = companyID, .Data = data, .UserType = AllUserType.AdminUsers, .MessageType = Commands.MESSAGE_TYPE.PROTOCOL_IQ_ADMIN})
    Catch ex As Exception
      Func.AppendFile(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Resolves the recipient list for args.UserType and groups the user keys by ServerKey. It then
  ''' sends args.Data once per server, with "dest" set to that server's user IDs joined by ";". The
  ''' same element is changed for every server, so after the call "dest" and To hold the values of
  ''' the last group sent.
  ''' </summary>
  Private Shared Sub SendToAllUsers(ByVal args As SendAllUserArg)
    Try
      Dim users As DTO.User()
      Dim user As DTO.User
      Dim multiSUser As New Collection
      Dim cmUser As Collection
      Dim sKey As String
      Dim userKey As String
      Dim onlineIDs As Long() = gOnlineUser.GetOnlineUserIDs
      Select Case args.UserType
        Case AllUserType.FavoriteUsers
          users = gLS.GetUsersByFavoriteUser(args.UserID, onlineIDs).ToArray
        Case AllUserType.OnlineUsers
          users = gOnlineUser.GetOnlineUserList(args.CompanyID, args.UserID, onlineIDs)
          ' "localserveronly" keeps only users with no remote server, meaning RemoteServerID is 0
          ' or Nothing.
          If args.Data.HasAttribute("localserveronly") Then
            users = users.Where(Function(ou) ou.RemoteServerID = 0 OrElse ou.RemoteServerID Is Nothing).ToArray()
          End If
        Case AllUserType.SelectedUsers
          Dim dest As String = args.Data.GetAttribute("dest")
          If Not String.IsNullOrEmpty(dest) Then
            Dim strUserIDs As String() = Split(dest, ",")
            ' Long.Parse throws on any non-numeric entry; the outer Catch logs it and nothing is
            ' sent.
            Dim userIDs As Long() = strUserIDs.Select(Function(val) Long.Parse(val)).ToArray()
            users = gLS.GetSelectedUserList(args.CompanyID, userIDs, onlineIDs)
          Else
            users = gOnlineUser.GetOnlineUserList(args.CompanyID, args.UserID, onlineIDs)
          End If
        Case AllUserType.DeniedUsers
          users = gLS.GetUsersByDeniedUser(args.UserID, onlineIDs).ToArray
        Case AllUserType.AdminUsers
          users = gLS.GetAdminUserList(args.CompanyID).ToArray
        Case Else
          users = gLS.GetUserList(args.CompanyID)
      End Select
      For Each user In users
        Try
          ' Users without a key are skipped. The outer Collection is keyed by server key and holds
          ' an inner Collection keyed by user key, so a repeated user is added once. For example,
          ' keys a and b on server S1 and c on S2 give two groups.
          If String.IsNullOrEmpty(user.UserKey) = False Then
            userKey = user.UserKey
            sKey = ServerKey(userKey)
            If multiSUser.Contains(sKey) = False Then
              cmUser = New Collection
              cmUser.Add(userKey, userKey)
              multiSUser.Add(cmUser, sKey)
            Else
              If multiSUser(sKey).Contains(userKey) = False Then multiSUser(sKey).Add(userKey, userKey)
            End If
          End If
        Catch ex As OutOfMemoryException
          Func.AppendFile("SendToAllUsers1-OutOfMemory-" & users.Count & "-" & userKey, ex)
        Catch ex As Exception
          Func.AppendFile("SendToAllUsers1", ex)
        End Try
      Next
      Dim usFav As New StringBuilder


      For Each cmUser In multiSUser
        Try
          usFav = New StringBuilder
          If cmUser.Count > 0 Then
            ' VB Collection indices start at 1, so the first member's key gives the group's
            ' server.
            sKey = ServerKey(cmUser(1).ToString)
            For Each userKey In cmUser
              Try
                usFav.AppendFormat("{0};", UserID(userKey))
              Catch ex As Exception
                Func.AppendFile("SendToAllUsers2", ex)
              End Try
            Next

            If usFav.Length > 0 Then
              ' Drops the trailing ";", so IDs 7 and 9 become "7;9".
              usFav.Remove(usFav.Length - 1, 1)
              args.Data.SetAttribute("dest", usFav.ToString)
              ' Only these four packet types get their To set to the server JID; any other type is
              ' sent with the To it already has.
              Dim objType As Type = args.Data.GetType
              If objType = GetType(Presence) Then
                CType(args.Data, Presence).To = New Jid(sKey)
              ElseIf objType = GetType(VcardIq) Then
                CType(args.Data, VcardIq).To = New Jid(sKey)
              ElseIf objType = GetType(BELREDOR.Packet.protocol.client.Message) Then
                CType(args.Data, BELREDOR.Packet.protocol.client.Message).To = New Jid(sKey)
              ElseIf objType = GetType(RosterIq) Then
                CType(args.Data, RosterIq).To = New Jid(sKey)
              End If
              ' Groups whose server is not registered are dropped without a log entry.
              If ASCollection.CheckApplicationServerExists(sKey) Then
                ASCollection.GetApplicationServer(sKey).Send(XmppPack(args.MessageType, args.Data))
              End If
            End If
          End If
        Catch ex As Exception
          Func.AppendFile("SendToAllUsers3", ex)
        End Try
      Next

    Catch ex As Exception
      Func.AppendFile("SendToAllUsers", ex)
    End Try
  End Sub

  Private Shared Sub SendMessgeByBatch(ByVal CUser As OMUser.User, ByVal msgType As Commands.MESSAGE_TYPE, ByVal cmd As String, ByVal dest As String, ByVal msg As String, ByVal sEOM As String, Optional ByVal batchLength As Short = 20)
    Dim tmpS() As String = Split(msg, vbLf)
    Dim tmpMsg As String
    Dim frr As Integer
    Dim toRow As Integer = batchLength
    If toRow = 0 Then toRow = 20
    Dim nCount As Integer = ((UBound(tmpS) + 1) \ toRow)
    If ((UBound(tmpS) + 1) Mod toRow) = 0 Then nCount -= 1
    If nCount > 0 Then
      For frr = 0 To nCount - 1
        tmpMsg = String.Join(vbLf, tmpS, frr * toRow, toRow)
        CUser.Send(XmppPack(msgType, dest, cmd & tmpMsg & sEOM))
      Next
      ' After the loop frr equals nCount, so this chunk runs from the first unsent line through
      ' the last.
      tmpMsg = String.Join(vbLf, tmpS, (frr * toRow), UBound(tmpS) - (frr * toRow) + 1)
      CUser.Send(XmppPack(msgType, dest, cmd & tmpMsg & sEOM))
      Return
    End If
    ' A message of at most batchLength lines (nCount 0) goes out in one packet with the original
    ' text.
    CUser.Send(XmppPack(msgType, dest, cmd & msg & sEOM))
  End Sub

#End Region

#Region "Offline Message"
  Private Shared Sub SaveOfflineMsg(ByVal userId As String, ByVal m As Element)
    Try
      Dim bufWr As Byte() = Func.StringToBytes(m.ToString)
      ' _lock serializes folder creation and appends across threads.
      SyncLock _lock
        Dim dir As String = Path.Combine(gOFFLINEPATH, userId)
        If Not Directory.Exists(dir) Then
          Directory.CreateDirectory(dir)
        End If

        Using wrfile As FileStream = File.OpenWrite(Path.Combine(dir, String.Format("om{0}.txt", Now.ToString("ddMMyyyyhhmmss"))))
          ' OpenWrite does not truncate, so seeking to the end appends. Messages saved in the same
          ' second, or at the same 12-hour clock time (hh), share one file.
          wrfile.Position = wrfile.Length
          wrfile.Write(bufWr, 0, bufWr.Length)
        End Using
      End SyncLock
    Catch ex As Exception
      Func.AppendFile(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Returns the matching folder path followed by LF. It returns an empty string when no folder
  ''' matches or the listing fails. Names are compared ordinally and case-sensitively.
  ''' </summary>
  Shared Function GetOfflineUserDirectory(ByVal userid As String) As String
    Dim sb As New StringBuilder
    Dim d As DirectoryInfo
    Try
      Dim tmp As New DirectoryInfo(gOFFLINEPATH)
      For Each d In tmp.GetDirectories
        If d.Name.Equals(userid) Then
          sb.Append(Path.Combine(gOFFLINEPATH, d.Name)).Append(vbLf)
        End If
      Next
    Catch ex As Exception
      Func.AppendFile("GetOfflineUserDirectory: " & ex.Message)
    End Try
    Return sb.ToString
  End Function

  Private Shared Sub CheckOfflineMsgForLU(ByVal oMessage As OfflineMessage)
    Try
      Dim dir As String = GetOfflineUserDirectory(oMessage.UserID)
      If String.IsNullOrEmpty(dir) Then Return
      ' The trailing LF leaves an empty last entry, which Directory.Exists skips.
      Dim sd As String() = Split(dir, vbLf)
      For Each dir In sd
        If Directory.Exists(dir) Then
          SendOfflineMessage(dir, oMessage.AServer)
        End If
      Next
    Catch ex As Exception
      Func.AppendFile("CheckOfflineMsgForLU: " & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Replays every .txt file in the folder to the application server u, deleting each file after it
  ''' is read and then the folder itself. A failure partway leaves the unread files for a later
  ''' call, while files already sent are gone.
  ''' </summary>
  Private Shared Sub SendOfflineMessage(ByVal path As String, ByVal u As OMUser.User)
    Dim d As DirectoryInfo
    Dim buf() As Byte
    Dim xstr As String
    Dim esM As BELREDOR.Packet.protocol.client.Message
    Dim rtr As Match
    Dim lengthFile As Long
    Try
      d = New DirectoryInfo(path)
      Dim fis As FileInfo() = d.GetFiles("*.txt")
      ' The recipient key combines u.Key with the folder name, which is the user ID the messages
      ' were saved under.
      Dim cUser As String = FormatUserKey(u.Key, d.Name)
      For Each fi As FileInfo In fis
        Using rStream As FileStream = fi.OpenRead
          lengthFile = rStream.Length
          If lengthFile > 0 Then
            ReDim buf(lengthFile - 1)
            rStream.Read(buf, 0, lengthFile)
            xstr = Func.BytesToString(buf)
            ' Singleline lets "." span newlines, so multi-line message elements are matched. The
            ' lazy match splits a file of several appended messages into one match each.
            Dim regC As New Regex("<message .*?></message>", RegexOptions.Singleline)
            Dim ms As MatchCollection = regC.Matches(xstr)
            For Each rtr In ms
              esM = DeSerializeElement(rtr.Value)
              CType(u, ApplicationServer).Send(XmppPack(Commands.MESSAGE_TYPE.MESSAGE, cUser, esM))
              ' For a stored error message, a delivered receipt carrying the original Id is sent
              ' back to the sender's server. It has From and To swapped and a "ut" UTC timestamp.
              If esM.Type = MessageType.error Then
                Dim usID As String = esM.From.Bare.ToString
                Dim FromApp As ApplicationServer = ASCollection.GetApplicationServer(ServerKey(usID))
                Dim mackMsg As New BELREDOR.Packet.protocol.client.Message With {.From = esM.To, .To = esM.From, .XEvent = New BELREDOR.Packet.protocol.x.Event With {.Delivered = True, .Id = esM.Id}}
                mackMsg.SetAttribute("ut", CStr(Now.ToUniversalTime))
                If FromApp IsNot Nothing Then FromApp.Send(XmppPack(Commands.MESSAGE_TYPE.MESSAGE, usID, mackMsg))
              End If
            Next
          End If
        End Using
        ' The Using block has closed the stream before Delete runs.
        fi.Delete()
      Next
      ' The recursive delete removes the folder even if files other than .txt remain.
      IO.Directory.Delete(path, True)
    Catch ex As Exception
      Func.AppendFile("SendOfflineMessage: " & ex.Message)
    End Try
  End Sub
#End Region

  ''' <summary>
  ''' Answers a last-status query with a headline notification back to the sender, with From and To
  ''' swapped and "sid" echoed. The body is "date^status" when a status date exists, otherwise
  ''' empty. Exceptions are ignored and no return value is assigned, so the result is always False.
  ''' </summary>
  Public Shared Function UserLastStatus(ByVal user As ApplicationServer, ByVal m As BELREDOR.Packet.protocol.client.Message) As Boolean
    Try
      Dim uid As Long = UserID(m.To.Bare)
      Dim uss As DTO.UserStatus = gLS.GetUserLastStatus(uid)
      Dim result As String = String.Empty
      If uss IsNot Nothing Then
        If uss.StatusDate.HasValue Then
          result = String.Format("{0}^{1}", UTCFormatDate(uss.StatusDate.Value.ToLocalTime.ToUniversalTime), uss.Status)
        End If
      End If
      Dim cmr As New BELREDOR.Packet.protocol.client.Message With {.Type = MessageType.headline}
      cmr.SetAttribute("mt", Commands.MESSAGE_TYPE.NOTIFICATION)
      cmr.SetAttribute("cmd", Commands.NO_RECOVER_LAST_STATUS)
      cmr.From = m.To
      cmr.To = m.From
      cmr.Body = result
      If m.HasAttribute("sid") Then cmr.SetAttribute("sid", m.GetAttribute("sid"))
      user.Send(cmr)
    Catch ex As Exception

    End Try

  End Function

End Class
